using System;
namespace nsoftware.MeltaBex {
  /// <summary>The event args class.
  /// 
  /// <para>The properties of this class are populated by the Header event handler.
  /// </para></summary>
  public class MimeHeaderEventArgs : System.EventArgs{

    //member fields
    internal String Charset = null;
    internal int _PartIndex = 0;
    internal String _Field = null;
    /// <summary>
    /// These are the raw header bytes. Value decodes them again on every read.
    /// </summary>
    internal byte[] _ValueB = null;

    /// <summary>Index identifying a MIME part.
    /// 
    ///</summary>
    public int PartIndex {
      get {
        return _PartIndex;
      }
    }

    /// <summary>The name of the header.
    /// 
    ///</summary>
    public string Field {
      get {
        return _Field;
      }
    }

    /// <summary>The value of the header in bytes.
    /// 
    ///</summary>
    public byte[] ValueB {
      get {
        return _ValueB;
      }
    }

    /// <summary>The value of the header in string format.
    /// 
    ///</summary>
    public string Value {
      get {
        // The bytes are decoded with the Charset set by the raising code. Null or unusual charsets
        // are left to TextConverter.m.
        return PgpPackets.TextConverter.m(ValueB, Charset);
      }
    }
  } // MimeHeaderEventArgs

} // namespace nsoftware.MeltaBex
