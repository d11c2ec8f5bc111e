using System;

	
namespace nsoftware.MeltaBex{
  /// <summary>
  /// Event data carrying an error code and its description.
  /// </summary>
  public class CertmgrErrorEventArgs : System.EventArgs {

    public int ErrorCode { 
      get {return _ErrorCode;}
    }

    public string Description { 
      get {return _Description;}
    }

    // Variable declarations (supporting data members for above properties)
      internal string Charset = null;     //used only in string convenience methods [optional]
      internal int  _ErrorCode = 0;
      internal string _Description = null;


  }
}
