using System;

	
namespace nsoftware.MeltaBex{
  /// <summary>
  /// Event data for a log message with its level and type.
  /// </summary>
  public class CertmgrLogEventArgs : System.EventArgs {

    public int LogLevel { 
      get {return _LogLevel;}
    }

    public string Message { 
      get {return _Message;}
    }

    public string LogType { 
      get {return _LogType;}
    }

    // Variable declarations (supporting data members for above properties)
      internal string Charset = null;     //used only in string convenience methods [optional]
      internal int  _LogLevel = 0;
      internal string _Message = null;
      internal string _LogType = null;


  }
}
