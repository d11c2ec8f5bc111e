using System;
using System.IO;
using System.IO.Compression;
using Org.BouncyCastle.Utilities.Bzip2;

namespace PgpPackets {
	/// <summary>Raw deflate (OpenPGP "ZIP", RFC 1951) decompression of another ContentStream.</summary>
	internal sealed class InflateStream : ContentStream {
		public InflateStream(ContentStream source) : base(new DeflateStream(source, CompressionMode.Decompress, false)) {}
	}

	/// <summary>zlib (RFC 1950) decompression (BouncyCastle's zlib).</summary>
	internal sealed class ZlibInflateStream : ContentStream {
		public ZlibInflateStream(ContentStream source) : base(new Org.BouncyCastle.Utilities.Zlib.ZInputStream(source)) {}
	}

	/// <summary>The CRC state handed to Bzip2InputStream; BZip2 streams check their own CRCs, so it holds nothing.</summary>
	internal sealed class Bzip2Crc {}

	/// <summary>BZip2 decompression of another ContentStream ("BZh" header included).</summary>
	internal sealed class Bzip2InputStream : ContentStream {
		public Bzip2InputStream(ContentStream source, Bzip2Crc crc, int bufferSize, int flags, bool concatenated) : base(new CBZip2InputStream(source)) {}
	}

	/// <summary>zlib (RFC 1950) compression into another ContentStream (BouncyCastle's zlib); made at the first write so SetCompressionLevel applies.</summary>
	internal sealed class ZlibOutputStream : ContentStream {
		readonly ContentStream target;
		Org.BouncyCastle.Utilities.Zlib.ZOutputStream z;
		int level = 6;
		public ZlibOutputStream(ContentStream target) { this.target = target; }
		public void SetCompressionLevel(int level) { this.level = level; }
		Org.BouncyCastle.Utilities.Zlib.ZOutputStream Z { get { return z ?? (z = new Org.BouncyCastle.Utilities.Zlib.ZOutputStream(target, Math.Max(0, Math.Min(9, level)), false)); } }
		public override void WriteByte(int value) { Z.WriteByte((byte)value); }
		public override void Write(byte[] buffer, int offset, int count) { Z.Write(buffer, offset, count); }
		public override void Flush() { if (z != null) z.Flush(); }
		public override void Finish() { Z.Finish(); target.Flush(); }
		protected override void Dispose(bool disposing) { if (disposing) { Finish(); Z.Dispose(); } base.Dispose(disposing); }
	}

	/// <summary>The sink side of a filter stream (OutputFilterStream, EncryptingOutputStream).</summary>
	internal abstract class OutputChannel {
		public abstract void Write(byte[] buffer, int offset, int count);
		/// <summary>Flushes what was written.</summary>
		public abstract void XR();
		/// <summary>Closes the sink.</summary>
		public abstract void Xw();
		/// <summary>Marks the data as complete.</summary>
		public abstract void Xd(bool finished);
	}

	/// <summary>Writer that a stream reports finished blocks to.</summary>
	internal interface IArchiveWriter {}

	/// <summary>An OutputChannel that writes into a ContentStream.</summary>
	internal sealed class ChainedStream : OutputChannel {
		readonly ContentStream target;
		public ChainedStream(ContentStream target, IArchiveWriter writer) { this.target = target; }
		public override void Write(byte[] buffer, int offset, int count) { if (count > 0) target.WriteRange(buffer, offset, count); }
		public override void XR() { target.Flush(); }
		public override void Xw() { target.Close(); }
		public override void Xd(bool finished) {}
	}

	/// <summary>Adapts an OutputChannel to a Stream for the compressors.</summary>
	sealed class ChannelStream : Stream {
		readonly OutputChannel channel;
		public ChannelStream(OutputChannel channel) { this.channel = channel; }
		public override void Write(byte[] buffer, int offset, int count) { channel.Write(buffer, offset, count); }
		public override void Flush() { channel.XR(); }
		public override bool CanRead { get { return false; } }
		public override bool CanSeek { get { return false; } }
		public override bool CanWrite { get { return true; } }
		public override long Length { get { throw new NotSupportedException(); } }
		public override long Position { get { throw new NotSupportedException(); } set { throw new NotSupportedException(); } }
		public override int Read(byte[] buffer, int offset, int count) { throw new NotSupportedException(); }
		public override long Seek(long offset, SeekOrigin origin) { throw new NotSupportedException(); }
		public override void SetLength(long value) { throw new NotSupportedException(); }
	}

	/// <summary>
	/// The BZip2 block compressor behind EncryptingOutputStream: blocks of blockSize x 100 kB
	/// (1 to 9), written to the pipeline's channel.
	/// </summary>
	internal sealed class CipherBlockProcessor {
		readonly int blockSize;
		EncryptingOutputStream owner;
		public CipherBlockProcessor(int blockSize) { this.blockSize = Math.Max(1, Math.Min(9, blockSize <= 0 ? 9 : blockSize)); }
		public void XE(EncryptingOutputStream owner) { this.owner = owner; }
		internal Stream Open(OutputChannel channel) { return new CBZip2OutputStreamLeaveOpen(new ChannelStream(channel), blockSize); }
	}

	/// <summary>
	/// The compressing pipe of a filter stream: raw deflate (level set by r), or BZip2 when a
	/// CipherBlockProcessor is given. IX/L write data, q writes a byte, e flushes, XJ finishes.
	/// </summary>
	internal sealed class TransformPipeline {
		readonly OutputChannel channel;
		readonly CipherBlockProcessor processor;
		Stream compressor;
		int level = 6;
		bool done;

		public TransformPipeline(OutputChannel channel) { this.channel = channel; }
		public TransformPipeline(OutputChannel channel, CipherBlockProcessor processor) { this.channel = channel; this.processor = processor; }

		/// <summary>The compression level (0 stores, 1 to 3 fast, higher best).</summary>
		public void r(int level) { this.level = level; }
		Stream Compressor {
			get {
				if (done) throw new IOException("The stream is finished.");
				if (compressor == null) {
					if (processor != null) compressor = processor.Open(channel);
					else compressor = new DeflateStream(new ChannelStream(channel), level <= 0 ? CompressionLevel.NoCompression : level <= 3 ? CompressionLevel.Fastest : CompressionLevel.Optimal, true);
				}
				return compressor;
			}
		}
		public void IX(byte[] data, int offset, int count) { if (count > 0) Compressor.Write(data, offset, count); }
		public void L(byte[] data, int count) { IX(data, 0, count); }
		public void q(int value) { Compressor.WriteByte((byte)value); }
		public void e() { if (compressor != null) compressor.Flush(); }
		/// <summary>Compresses what is left and writes the end of the compressed data.</summary>
		public void XJ() {
			if (done) return;
			Stream c = Compressor;
			c.Dispose();
			done = true;
		}
	}
}
