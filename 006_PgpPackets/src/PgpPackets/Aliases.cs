using System;

namespace PgpPackets {
	/// <summary>ArmorStream as a packet sink (IArmorWriter names its Flush and FinishWriting so).</summary>
	internal sealed partial class ArmorStream {
		public void FlushOutput() { Flush(); }
		public void FinishStream(bool finishSink) { FinishWriting(finishSink); }
	}

	/// <summary>The engine's side of the Progress-event data channel and of read progress.</summary>
	internal sealed partial class PgpProcessor {
		public void BV(long bytes) { ReportBytes(bytes); }
		public void BN(ByteBuffer2 buffer) { OnProgressRead(buffer); }
		public void Bl(ByteBuffer2 buffer) { OnProgressWrite(buffer); }
	}

	internal sealed partial class KeyRing2 {
		/// <summary>True when the key (or subkey) with this ID has expired.</summary>
		public bool o(string keyId) { return IsUserIdValid(keyId); }
	}

	internal partial class PgpKey {
		/// <summary>
		/// The code page of the Key.Encoded string: ISO-8859-1, one character per byte, so binary
		/// and armored keys both survive the string form.
		/// </summary>
		public int GetCodePage() { return 28591; }
	}

	/// <summary>A small growable byte buffer (D = length, r = append a byte, o = append bytes, t = the bytes).</summary>
	internal sealed class ByteBuffer {
		readonly System.IO.MemoryStream data = new System.IO.MemoryStream();
		public int D() { return (int)data.Length; }
		public void r(byte value) { data.WriteByte(value); }
		public void o(byte[] bytes) { if (bytes != null) data.Write(bytes, 0, bytes.Length); }
		public byte[] t() { return data.ToArray(); }
	}
}
