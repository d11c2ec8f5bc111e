using System;
namespace nsoftware.MeltaBex {

  /// <summary>The event args class.
  /// 
  /// <para>The properties of this class are populated by the Error event handler.
  /// </para></summary>
  public class MimeErrorEventArgs : System.EventArgs{

    //member fields
    internal String Charset = null;
    /// <summary>
    /// Internal so only code in this assembly fills it. Subscribers read it through ErrorCode and
    /// Description.
    /// </summary>
    internal int _ErrorCode = 0;
    internal String _Description = null;

    /// <summary>Returns an error code.
    /// 
    ///</summary>
    public int ErrorCode {
      get {
        return _ErrorCode;
      }
    }

    /// <summary>Description of the error.
    /// 
    ///</summary>
    public string Description {
      get {
        return _Description;
      }
    }
  } // MimeErrorEventArgs

} // namespace nsoftware.MeltaBex
