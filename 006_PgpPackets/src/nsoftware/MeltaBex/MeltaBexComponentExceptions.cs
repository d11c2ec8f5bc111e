using System;
using System.Runtime.Serialization;

namespace nsoftware.MeltaBex {
  /// <summary>The exception the Openpgp component throws; Code is the engine's error code.</summary>
  [Serializable]
  public class MeltaBexOpenpgpException : MeltaBexException {
    internal MeltaBexOpenpgpException(PgpPackets.PgpException e) : base(e.GetMessage(), e) {}
    public MeltaBexOpenpgpException(string message) : base(message) {}
    protected MeltaBexOpenpgpException(SerializationInfo si, StreamingContext sc) : base(si, sc) {}
  }

  /// <summary>The exception the Keymgr component throws; Code is the engine's error code.</summary>
  [Serializable]
  public class MeltaBexKeymgrException : MeltaBexException {
    internal MeltaBexKeymgrException(PgpPackets.PgpException e) : base(e.GetMessage(), e) {}
    public MeltaBexKeymgrException(string message) : base(message) {}
    protected MeltaBexKeymgrException(SerializationInfo si, StreamingContext sc) : base(si, sc) {}
  }
}
