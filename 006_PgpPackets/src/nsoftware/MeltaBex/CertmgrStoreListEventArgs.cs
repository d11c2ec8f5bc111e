using System;

	
namespace nsoftware.MeltaBex{
  /// <summary>
  /// Event data naming one certificate store.
  /// </summary>
  public class CertmgrStoreListEventArgs : System.EventArgs {

    public string CertStore { 
      get {return _CertStore;}
    }

    // Variable declarations (supporting data members for above properties)
      internal string Charset = null;     //used only in string convenience methods [optional]
      internal string _CertStore = null;


  }
}
