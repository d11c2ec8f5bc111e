using System;
using System.IO;

namespace PgpPackets {
	/// <summary>
	/// The engine's stream: a System.IO.Stream with java-style calls (reads return -1 at the end
	/// of data). It either wraps another stream or is subclassed. Openpgp.SetInputStream and
	/// SetOutputStream wrap any other stream in one.
	/// Short names: X = ReadRange, IN = ReadBuffer, B = WriteRange, Il = WriteByte/WriteBytes,
	/// IS = Flush, IY = Close, Id = length of the data.
	/// </summary>
	public class ContentStream : Stream {
		readonly Stream inner;

		internal ContentStream() {}
		/// <summary>A ContentStream over another stream (which it closes when it is closed).</summary>
		public ContentStream(Stream inner) { this.inner = inner; }


		// ---- reading
		public virtual int ReadRange(byte[] buffer, int offset, int count) {
			if (count <= 0) return 0;
			if (inner != null) {
				int r = inner.Read(buffer, offset, count);
				return r <= 0 ? -1 : r;
			}
			int n = 0;
			while (n < count) {
				int b = ReadByte();
				if (b < 0) break;
				buffer[offset + n++] = (byte)b;
			}
			return n == 0 ? -1 : n;
		}
		public virtual int ReadBuffer(byte[] buffer) { return ReadRange(buffer, 0, buffer.Length); }
		internal int X(byte[] buffer, int offset, int count) { return ReadRange(buffer, offset, count); }
		internal int IN(byte[] buffer) { return ReadBuffer(buffer); }
		public override int ReadByte() {
			if (inner != null) return inner.ReadByte();
			throw new NotSupportedException("This stream cannot be read.");
		}
		public override int Read(byte[] buffer, int offset, int count) { int r = ReadRange(buffer, offset, count); return r < 0 ? 0 : r; }

		// ---- writing
		public virtual void WriteByte(int value) {
			if (inner != null) { inner.WriteByte((byte)value); return; }
			throw new NotSupportedException("This stream cannot be written.");
		}
		public override void WriteByte(byte value) { WriteByte((int)value); }
		public virtual void WriteRange(byte[] buffer, int offset, int count) { Write(buffer, offset, count); }
		public virtual void WriteBytes(byte[] buffer) { WriteRange(buffer, 0, buffer.Length); }
		public virtual void WriteString(string text) { WriteBytes(StringUtil.ToBytes(text)); }
		public virtual void WriteLong(long value) { WriteByte((int)value); }
		public virtual void WriteChar(char value) { WriteByte((int)value); }
		public override void Write(byte[] buffer, int offset, int count) {
			if (inner != null) { inner.Write(buffer, offset, count); return; }
			for (int i = 0; i < count; i++) WriteByte((int)buffer[offset + i]);
		}
		internal void B(byte[] buffer, int offset, int count) { WriteRange(buffer, offset, count); }
		internal void Il(int value) { WriteByte(value); }
		internal void Il(byte[] buffer) { WriteBytes(buffer); }
		/// <summary>Ends what was written (compressors write their trailer); by default the stream is closed.</summary>
		public virtual void Finish() { Close(); }

		public override void Flush() { if (inner != null) inner.Flush(); }
		internal void IS() { Flush(); }
		internal void IY() { Close(); }
		/// <summary>The number of bytes the stream holds, -1 when unknown.</summary>
		internal virtual long Id() { return inner != null && inner.CanSeek ? inner.Length - inner.Position : -1; }

		protected override void Dispose(bool disposing) {
			if (disposing && inner != null) inner.Dispose();
			base.Dispose(disposing);
		}

		public override bool CanRead { get { return inner == null || inner.CanRead; } }
		public override bool CanSeek { get { return false; } }
		public override bool CanWrite { get { return inner == null || inner.CanWrite; } }
		public override long Length { get { long n = Id(); if (n < 0) throw new NotSupportedException(); return n; } }
		public override long Position { get { throw new NotSupportedException(); } set { throw new NotSupportedException(); } }
		public override long Seek(long offset, SeekOrigin origin) { throw new NotSupportedException(); }
		public override void SetLength(long value) { throw new NotSupportedException(); }
	}

	/// <summary>Reads a byte array (the InputMessage).</summary>
	internal sealed class ByteDataSource : ContentStream {
		public ByteDataSource(byte[] data) : base(new MemoryStream(data ?? new byte[0], false)) {}
	}

	/// <summary>Reads a file (InputFile, key files).</summary>
	internal sealed class FileDataSource : ContentStream {
		public FileDataSource(string path) : base(new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read)) {}
		/// <summary>Reads into the whole buffer: the count read, -1 at the end.</summary>
		public int Read(byte[] buffer) { return ReadBuffer(buffer); }
	}

	/// <summary>Writes a file (OutputFile, saved keyrings); the file is created or replaced.</summary>
	internal sealed class FileContentStream : ContentStream {
		public FileContentStream(string path) : base(new FileStream(path, FileMode.Create, FileAccess.Write, FileShare.None)) {}
	}

	/// <summary>Collects what is written in memory (OutputMessage); G/ToArray give the bytes.</summary>
	internal sealed class MemoryContentStream : ContentStream {
		readonly MemoryStream memory;
		public MemoryContentStream() : this(new MemoryStream()) {}
		MemoryContentStream(MemoryStream m) : base(m) { memory = m; }
		public byte[] ToArray() { return memory.ToArray(); }
		public byte[] G() { return ToArray(); }
	}
}
