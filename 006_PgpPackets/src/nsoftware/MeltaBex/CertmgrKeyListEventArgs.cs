using System;

	
namespace nsoftware.MeltaBex{
  /// <summary>
  /// Event data describing one key container, its key type, algorithm and key length.
  /// </summary>
  public class CertmgrKeyListEventArgs : System.EventArgs {

    public string KeyContainer { 
      get {return _KeyContainer;}
    }

    public int KeyType { 
      get {return _KeyType;}
    }

    public string AlgId { 
      get {return _AlgId;}
    }

    public int KeyLen { 
      get {return _KeyLen;}
    }

    // Variable declarations (supporting data members for above properties)
      internal string Charset = null;     //used only in string convenience methods [optional]
      internal string _KeyContainer = null;
      internal int  _KeyType = 0;
      internal string _AlgId = null;
      internal int  _KeyLen = 0;


  }
}
