using System;
namespace nsoftware.MeltaBex {

  /// <summary>The event args class.
  /// 
  /// <para>The properties of this class are populated by the Progress event handler.
  /// </para></summary>
  public class MimeProgressEventArgs : System.EventArgs{

    //member fields
    internal String Charset = null;
    /// <summary>
    /// Set only by code in this assembly. Subscribers see it read-only through PercentDone.
    /// </summary>
    internal int _PercentDone = 0;

    /// <summary>The percent completion of the given task.
    /// 
    ///</summary>
    public int PercentDone {
      get {
        return _PercentDone;
      }
    }
  } // MimeProgressEventArgs

} // namespace nsoftware.MeltaBex
