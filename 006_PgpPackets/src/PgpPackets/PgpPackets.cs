/*
 * Streams an OpenPGP compressed-data packet (tag 8) in both directions, and holds key-ring entries
 * made of copied packets and signatures. In read mode, ReadByte and ReadBytes refill a shared
 * 131072-byte array through FillInputBuffer. That method pulls from a decompressor wrapped around
 * a CompressionReader, which reads raw body bytes by calling ReadFromSource across partial-length
 * chunks. In write mode, WriteByte and WriteBytes fill the same array, and FlushOutput pushes it
 * through a compressor wrapped around a CompressionWriter, whose FlushToOwner calls
 * WritePacketData to emit the tag byte and chunked body to the output sink; FinishStream must come
 * last. TransferableKey, TransferableSubkey, TransferableUserAttribute and KeyRevocation hold
 * packet copies, verify signatures against a public key packet while tracking a state integer, and
 * deep-copy through Clone.
 */
using System;
using System.Text;
using System.IO;

namespace PgpPackets {
	/// <summary>
	/// Base for streamed packets: one buffer serves either reading or writing, so an instance
	/// should be driven in only one direction. Subclasses supply FillInputBuffer,
	/// CompressPendingBytes and optionally FinishCompression.
	/// </summary>
	internal abstract class CompressionStreamBase : PgpPacketBase, IArmorReader, IArmorWriter {
		/// <summary>
		/// Bytes left in the current body chunk while reading; -1 means no bound, so ReadFromSource
		/// stops capping reads.
		/// </summary>
		private int declaredLength;
		/// <summary>
		/// Whether the chunk being read was announced with a partial-length byte, meaning another
		/// length header follows it; HasMoreBytes reports this.
		/// </summary>
		private bool partialLength;
		private IArmorReader inputSource;
		/// <summary>
		/// Stays true until the first WritePacketData call has emitted the tag byte and the
		/// packet's own header bytes, so they are written once.
		/// </summary>
		private bool headerPending;
		private IArmorWriter outputSink;

		/// <summary>
		/// In read mode bytes from readPosition up to bufferedCount are unread; in write mode
		/// bufferedCount is the number of staged bytes awaiting compression.
		/// </summary>
		protected internal int readPosition;
		protected internal int bufferedCount;
		protected internal byte[] inputBuffer = new byte[131072];

		/// <summary>
		/// New-format output staging: holds bytes not yet sent as a full 131072-byte partial chunk;
		/// FinishStream emits the remainder with a final length.
		/// </summary>
		ByteBuffer2 pendingData = new ByteBuffer2();

		public CompressionStreamBase()  {
			this.declaredLength = 0;
			partialLength = false;
			inputSource = null;
			headerPending = true;
			outputSink = null;

			this.readPosition = 0;
			bufferedCount = 0;
			pendingData.Clear();
		}

		/// <summary>
		/// Always true for this stream type, whatever SetPartialLength has stored.
		/// </summary>
		public override bool IsPartialLength()  {
			return true;
		}

		/// <summary>
		/// Any negative value collapses to -1, e.g. -5 is stored as -1, the unbounded marker
		/// ReadFromSource checks with "&gt;= 0".
		/// </summary>
		public void SetDeclaredLength(int d) {
			if (d < 0)
				d = -1;

			this.declaredLength = d;
		}

		public void SetPartialLength(bool d) {
			partialLength = d;
		}

		public void SetInputSource(IArmorReader d) {
			inputSource = d;
		}

		public void SetOutputSink(IArmorWriter d) {
			outputSink = d;
		}   

		protected internal int GetDeclaredLength() {
			return this.declaredLength;
		}

		protected internal bool HasMoreBytes() {
			return partialLength;
		}

		protected internal bool HasInputSource() {
			return (inputSource != null);
		}

		/// <summary>
		/// True once an output sink is set; WriteBody and ToString use it to tell a streamed packet
		/// from one holding its body in memory.
		/// </summary>
		protected internal bool GetReadPos() {
			return (outputSink != null);
		}

		public abstract int GetFormatVersion();

		protected internal abstract void FillInputBuffer();	

		public int GetPacketVersion() {
			return 1;
		}

		/// <summary>
		/// Refills only when the buffer is used up; a refill leaving bufferedCount at 0 means end
		/// of data and yields -1. Masking with 0xff returns bytes 0x80-0xff as 128-255, not
		/// negative values.
		/// </summary>
		public int ReadByte() {
			int d = -1;

			if (this.readPosition >= bufferedCount) {
				this.FillInputBuffer();
	
				if (bufferedCount == 0)
					return d;
			}

			d = (int)inputBuffer[this.readPosition++] & 0xff;

			return d;
		}

		/// <summary>
		/// Reads the first byte through ReadByte so that end of data at the start returns -1 rather
		/// than 0, then copies whole runs from the buffer. Trace with k=10 and 4 bytes buffered:
		/// one byte taken, k=9, p=1; run of 3 copied, k=6, p=4; refill gives 100 bytes, run of 6
		/// copied, p=10. A return below k means the data ended.
		/// </summary>
		public int ReadBytes(byte[] d, int k) {
			int p = this.ReadByte();
			if (p == -1) {
				return p;
			}

			d[0] = (byte)p;

			p = 1;
			k--;
			int u = 0;

			while (k > 0) {
				if (this.readPosition >= bufferedCount) {
					this.FillInputBuffer();

					if ((bufferedCount == 0))
						return p;
				}

				// Copies the smaller of what is still wanted and what is left in the buffer.
				u = (k < bufferedCount - this.readPosition) ? k : bufferedCount - this.readPosition;

				ArmorUtil.CopyBytes(inputBuffer, this.readPosition, d, p, u);

				k -= u;
				this.readPosition += u;
				p += u;
			}

			return p;
		}

		/// <summary>
		/// Rewinds only readPosition; bufferedCount is kept, so the bytes already buffered are read
		/// again.
		/// </summary>
		public void ResetReadPosition() {
			this.readPosition = 0;
		}

		/// <summary>
		/// Stages bytes and compresses whenever the buffer is full. With bufferedCount 131000 and
		/// k=200, 72 bytes are copied, the next pass flushes, which CompressPendingBytes resets to
		/// 0, and the last 128 bytes are copied.
		/// </summary>
		public void WriteBytes(byte[] d, int k) {
			int p  = 0;

			while ( k > 0 ) {
				if ( bufferedCount >= 131072 )	{
					this.FlushOutput();
				}

				int u = ArmorUtil.MinInt(k, (131072 - bufferedCount));

				ArmorUtil.CopyBytes( d, p, inputBuffer, bufferedCount, u );

				bufferedCount += u;
				p += u;
				k -= u;
			}
		}

		/// <summary>
		/// Flushes before storing when full, so the index never passes the 131072-byte array.
		/// </summary>
		public void WriteByte(int d) {
			if (bufferedCount >= 131072) {
				this.FlushOutput();
			}
		
			inputBuffer[bufferedCount++] = (byte)((int)d&0xff);
		}

		/// <summary>
		/// Sends staged bytes through the compressor, then flushes the sink; an output sink must
		/// have been set first.
		/// </summary>
		public void FlushOutput() {
			this.CompressPendingBytes();

			outputSink.FlushOutput();
		
			return;
		}

		protected internal abstract void CompressPendingBytes();

		/// <summary>
		/// Order matters: staged bytes go through the compressor first. Finishing the compressor
		/// then pushes its trailing output into WritePacketData, and only then is the leftover
		/// pendingData written under a non-partial length header. The flag decides whether the sink
		/// is finished too.
		/// </summary>
		public void FinishStream(bool d) {
			this.FlushOutput();
			this.FinishCompression();

			// WritePacketData keeps pendingData at or below 131072 bytes, so this last piece fits
			// one definite-length header.
			if (pendingData.Count() > 0) {
				ByteBuffer2 u = new ByteBuffer2();
				PgpPacketBase.WriteHeaderLength(u, pendingData.Count(), false);
				outputSink.WriteBytes(u.GetBuffer(), u.Count());
				outputSink.WriteBytes(pendingData.GetBuffer(), pendingData.Count());
				pendingData.Clear();
			}
	
			if (d) {
				outputSink.FinishStream(d);
			}
		}

		/// <summary>
		/// Gives the decompressor at most k raw body bytes without crossing a chunk boundary. With
		/// declaredLength 300 and k 131072, at most 300 bytes are read; once the chunk reaches 0,
		/// the next length header is read. A return of -1 marks the end of the body or of the
		/// source.
		/// </summary>
		protected internal int ReadFromSource(byte[] d, int k) {
			int u = -1;

			if (inputSource == null) {
				throw new PgpException(105, ArmorUtil.GetErrorMessage(105));
			}

			// Zero-length chunks announced as partial are skipped by reading further headers until
			// a non-empty chunk or a final length appears.
			while ( HasMoreBytes() && GetDeclaredLength() == 0 ) {
				this.ReadNextLength();
			}

			if (GetDeclaredLength() >= 0 ) {
				k = ArmorUtil.MinInt(k, GetDeclaredLength());
			}

			// After capping, a value of 0 or less means the final chunk is used up, which this
			// method reports as end of data.
			if ( k <= 0 )
				return u;

			u = inputSource.ReadBytes(d, k);

			if (u < 0)
				return u;

			if (GetDeclaredLength() >= 0) {
				SetDeclaredLength(GetDeclaredLength()  - u);

				if (GetDeclaredLength() == 0) {
					/// We're done.  We need to look ahead at the next
					/// packet and determine what to do.  This is so that
					/// we will know if this is the last partial packet.
					/// When we're done here, we will know the last length,
					/// and so we will know how to handle that packet
					this.ReadNextLength();
				}
			}


			return u;
		}

		protected internal virtual void FinishCompression() {
		}

		/// <summary>
		/// The first call writes the tag byte. In new format the packet's header bytes go into
		/// pendingData so they count toward the first chunk; in old format they are written
		/// directly. New-format data then leaves in 131072-byte partial chunks: a pendingData of
		/// 300000 emits two chunks and keeps 37856 bytes. Old-format data is passed straight to the
		/// sink.
		/// </summary>
		protected internal void WritePacketData(byte[] d, int k) {

			if (headerPending) {
				ByteBuffer2 p = new ByteBuffer2();

				WriteTagByte(p);

				outputSink.WriteBytes(p.GetBuffer(), p.Count());
				pendingData.Clear();

				if (IsNewFormat()) {
					pendingData.Append(GetBytes(), GetLength());
				} else {
					outputSink.WriteBytes(GetBytes(), GetLength());
				}

				headerPending = false;
			}

			if (IsNewFormat()) {

				pendingData.Append(d, k);

				while (pendingData.Count() > 131072) {
					ByteBuffer2 u = new ByteBuffer2();
					PgpPacketBase.WriteHeaderLength(u, 131072, true);

					outputSink.WriteBytes(u.GetBuffer(), u.Count());
					outputSink.WriteBytes(pendingData.GetBuffer(), 131072);
					pendingData.RemoveFront(131072);
				}
			}
			else
				outputSink.WriteBytes(d, k);

		}

		/// <summary>
		/// Acts only for new-format packets whose last chunk was partial and that have a source.
		/// The first length byte tells ReadPacketLength how many more bytes to read into the 5-byte
		/// array, then the full value is decoded. End of input inside a header throws 105.
		/// </summary>
		void ReadNextLength() {
			if (!IsNewFormat()) return; 
			if (!HasMoreBytes()) return; 
			if (!HasInputSource()) return; 
				
			byte[] d = new byte[5];
			int k = 0;
			k = inputSource.ReadByte();
			if (k < 0)
				throw new PgpException(105, ArmorUtil.GetErrorMessage(105));
			d[0] = (byte)k;
			int p = PgpPacketBase.ReadPacketLength(d, IsNewFormat(), true);
			for (int u = 0; u < p; u++) {
				k  = inputSource.ReadByte();
				if (k < 0)
					throw new PgpException(105, ArmorUtil.GetErrorMessage(105));
				d[u+1] = (byte)k;
			} 

			int ab = PgpPacketBase.ReadPacketLength(d, IsNewFormat(), false);
			SetDeclaredLength( ab );
			SetPartialLength( PgpPacketBase.IsPartialLengthByte( d[0] ) );
		}

		/// <summary>
		/// Bit 0x80 is always set. New format adds 0x40 and the tag in the low six bits, so tag 8
		/// gives 0xC8. Old format puts the tag's low four bits in bits 2-5 and sets length type 3,
		/// so tag 8 gives 0xA3 and the body follows with no length field.
		/// </summary>
		void WriteTagByte(ByteBuffer2 d) {
			int k = 0x80;

			if (IsNewFormat()) {   
				k |= 0x40;   
				k |= (GetTag() & 0x3f); 
				d.AppendByte((byte)((int)k&0xff));
			} else {
				k |= (GetTag() & 0xf) << 2;

				k |= 3;
				d.AppendByte((byte)((int)k&0xff));
			}
		}
	};

	


	/// <summary>
	/// Compressed-data packet with tag 8. The algorithm byte picks the stream classes in each
	/// switch below: 0 passes bytes through in streaming mode, and 1, 2 and 3 select the named
	/// streams.
	/// </summary>
	internal sealed class CompressedDataPacket : CompressionStreamBase {
	
		/// <summary>
		/// Defaults to 1. WriteBody writes it as the first body byte, and OnComplete reads it back
		/// from there.
		/// </summary>
		byte algorithm;

		/// <summary>
		/// Passed to each compressor as its block size or level; the default is 4.
		/// </summary>
		int compressionLevel;

		/// <summary>
		/// Built lazily by the first FillInputBuffer or CompressPendingBytes call, then reused for
		/// the rest of the stream, so the algorithm should not change midway.
		/// </summary>
		internal ContentStream decompressor;
		internal ContentStream compressor;

		/// <summary>
		/// Body bytes after the algorithm byte, used when the whole packet is held in memory rather
		/// than streamed.
		/// </summary>
		ByteBuffer2 data = new ByteBuffer2();

		public CompressedDataPacket()  {
			this.SetTag(8);
			algorithm = 1;
			this.compressionLevel = 4;
			decompressor = null;
			compressor = null;
		}

		/// <summary>
		/// Complete is called before the field is read; OnComplete below is where the algorithm and
		/// data are loaded from the packet bytes.
		/// </summary>
		public byte GetAlgorithm()  {
			this.Complete();
			 return algorithm;
		}

		/// <summary>
		/// StartBody is called only when the value actually changes.
		/// </summary>
		public void SetAlgorithm(byte d)  {
			if (algorithm != d) {
				algorithm = d;
				StartBody();
			} 
		}

		/// <summary>
		/// Returns data's backing buffer; pair it with IsBuilding for the count of valid bytes, as
		/// ToString does.
		/// </summary>
		public byte[] ResetReadPosition()  {
			this.Complete();
			return data.GetBuffer();
		}

		public int IsBuilding()  {
			this.Complete();
			return data.Count();
		}

		/// <summary>
		/// Replaces the whole in-memory body. This hides the base method with the same signature,
		/// so CompressionWriter casts to CompressionStreamBase to reach the streaming version.
		/// </summary>
		public void WritePacketData(byte[] d, int k)  {
			data.SetBytes(d, k);

			StartBody();
		}

		public void SetCompressionLevel(int d)   {
			this.compressionLevel = d;
		}   

		public override int GetFormatVersion()  {
			return 1;
		}

		/// <summary>
		/// Whole-packet path: the in-memory body is wrapped by the decompressor matching the
		/// algorithm. For any other algorithm it is read unwrapped, so the raw bytes are copied.
		/// Output is appended to d in reads of up to 65536 bytes until ReadRange returns 0 or less,
		/// and an IOException becomes code 132.
		/// </summary>
		public void Decompress(ByteBuffer2 d)  {
			ContentStream k = new ByteDataSource(ResetReadPosition());

			try	{
				switch (GetAlgorithm()) {
					case 1:
						k = new InflateStream(k);
						break;
					case 2:
						k = new ZlibInflateStream(k);
						break;
					case 3:
						k = new Bzip2InputStream(k, new Bzip2Crc(), 4096, 0, false);
						break;
				}

				int p = 0;
				byte[] kb = new byte[0x10000];
				while ((p = k.ReadRange(kb, 0, kb.Length)) > 0) {
					d.Append(kb,p);
				}
			} catch (System.IO.IOException kc) {
				throw new PgpException(kc, 132, "Decompress data failed.");
			}
		}

		/// <summary>
		/// A null array or a length of 0 or less leaves the packet unchanged. An algorithm outside
		/// 1-3, including 0, stores the input uncompressed.
		/// </summary>
		public void Compress(byte[] d, int k)  {
			if ((d == null) || (k <= 0))
				return;
	
			MemoryContentStream p = new MemoryContentStream();

			ContentStream kb = null;

			try {
				switch (GetAlgorithm()) {
					case 1:
						kb = new OutputFilterStream(p);
						((OutputFilterStream)kb).SetBlockSize(this.compressionLevel);
						break;
					case 2:
						kb = new ZlibOutputStream(p);
						((ZlibOutputStream)kb).SetCompressionLevel(this.compressionLevel);
						break;
					case 3:
						kb = new EncryptingOutputStream(p, this.compressionLevel, null);
						break;
					default:
						this.WritePacketData(d, k);
						return;
				}

				kb.WriteRange(d, 0, k);
				// Finish must come before ToArray so the compressor's trailing bytes are in the
				// result.
				kb.Finish();
				byte[] kc = p.ToArray();
				this.WritePacketData(kc, kc.Length);
			} catch (System.IO.IOException kd) {
				throw new PgpException(kd, 133, "Decompress data failed.");
			}
		}

		/// <summary>
		/// Resets the position and count before reading, so a read returning 0 or -1 leaves
		/// bufferedCount at 0, which ReadByte treats as the end. An algorithm outside 0-3 throws
		/// 132 when the first refill is attempted.
		/// </summary>
		protected internal override void FillInputBuffer() {
			try {
				if ((decompressor == null)) {
					CompressionReader d = new CompressionReader(this);

					switch (GetAlgorithm()) {
						case 1:
							decompressor = new InflateStream(d);
							break;
						case 2:
							decompressor = new ZlibInflateStream(d);
							break;
						case 3:
							decompressor = new Bzip2InputStream(d, new Bzip2Crc(), 4096, 0, false);
							break;
						case 0:
							decompressor = d;
							break;
						default:
							throw new PgpException(132, "Unsupported compression algorithm.");
					}
				}

				this.readPosition = 0;
				bufferedCount = 0;

				int k = decompressor.ReadRange(inputBuffer, 0, 131072);

				if (k > 0) {
			        bufferedCount = k;
				}
			} catch (System.IO.IOException p) {
				throw new PgpException(p, 132, "Decompress data failed.");
			}
		}

		/// <summary>
		/// Same lazy setup as FillInputBuffer, writing through a CompressionWriter; all staged
		/// bytes are handed over and the count returns to 0.
		/// </summary>
		protected internal override void CompressPendingBytes() {
			try {
				if (compressor == null) {
					CompressionWriter d = new CompressionWriter(this);

					switch (GetAlgorithm()) {
					    case 1:
					        compressor = new OutputFilterStream(d);
					        ((OutputFilterStream)compressor).SetBlockSize(this.compressionLevel);
					        break;
					    case 2:
					        compressor = new ZlibOutputStream(d);
					        ((ZlibOutputStream)compressor).SetCompressionLevel(this.compressionLevel);
					        break;
					    case 3:
					        compressor = new EncryptingOutputStream(d, this.compressionLevel, null);
					        break;
					    case 0:
					        compressor = d;
					        break;
					    default:
					        throw new PgpException(133, "Unsupported compression algorithm.");
					}
				}

				compressor.WriteRange(inputBuffer, 0, bufferedCount);

				bufferedCount = 0;
			} catch (System.IO.IOException k) {
				throw new PgpException(k, 133, "Decompress data failed.");
			}
		}


		/// <summary>
		/// Relies on compressor already existing; FinishStream calls FlushOutput first, which
		/// creates it.
		/// </summary>
		protected internal override void FinishCompression() {
			try {
				compressor.Finish();
			} catch (System.IO.IOException d) {
				throw new PgpException(d, 133, "Decompress data failed.");
			}
		}

		/// <summary>
		/// When an output sink is set, only the algorithm byte is written here, because the body
		/// travels through the sink. Otherwise the in-memory body must be non-empty, or error 131
		/// is thrown.
		/// </summary>
		protected internal override void WriteBody(ByteBuffer2 d) {
			PgpPacketBase.WriteNumber(d, (int)algorithm, 1);

			if (!this.GetReadPos()) {
				if ( data.Count() <= 0 ) {
					throw new PgpException(131, ArmorUtil.GetErrorMessage(131));
				}
				d.Append(data.GetBuffer(), data.Count());
			}
		}

		/// <summary>
		/// The first body byte becomes the algorithm, and the remaining body is copied into data,
		/// which is cleared first so repeated parsing does not accumulate.
		/// </summary>
		protected internal override void OnComplete()  {
			algorithm = (byte)this.ReadBytes(1);
			data.Clear();
			this.CopyBody(data, -1);
		}

		/// <summary>
		/// base.ToString is called for its effect of filling base.body; its return value is not
		/// used. Streamed packets print a placeholder, plus the remaining declared length when
		/// reading.
		/// </summary>
		public override String ToString() {
			base.ToString();
			base.body.AppendString("\r\n\tCompression Algorithm: ");
			base.body.AppendString(ArmorUtil.GetCompressionName(GetAlgorithm()));
			base.body.AppendString("\r\n\tCompressed Data: ");

			if (HasInputSource() || this.GetReadPos()) {
				base.body.AppendString("[Dynamic Data]");
				if (HasInputSource()) {
					base.body.AppendString(", len = ");
					base.body.AppendInt(GetDeclaredLength());
				}
			} else {
				ArmorUtil.AppendHex(ResetReadPosition(), this.IsBuilding(), base.body);
			}

			return base.body.ToText();
		}

	}

	
	/* #region CompressionWriter Class */
	internal sealed class CompressionWriter : ContentStream	{
		/// <summary>
		/// Collects compressor output in 131072-byte batches and hands each batch to the owning
		/// packet's streaming WritePacketData.
		/// </summary>
		protected internal int bufferCount;
		CompressedDataPacket owner = null;
		protected internal byte[] buffer = new byte[131072];
	
		internal CompressionWriter( CompressedDataPacket b) {
			this.owner = b;
		}

		/// <summary>
		/// Flushes before storing when full, keeping the index inside the array.
		/// </summary>
		public override void WriteByte(int b) {
			if ( this.bufferCount >= 131072 ) {
				this.FlushToOwner();
			}	

			this.buffer[this.bufferCount++] = (byte)((int)b&0xff);
		}

		public override void WriteBytes(byte[] b) {
			WriteRange(b, 0, b.Length);
		}

		/// <summary>
		/// Range checks include c + d &lt; 0, which catches int overflow of the end index; valid
		/// input is written one byte at a time.
		/// </summary>
		public override void WriteRange(byte[] b, int c, int d) {
			if (b == null)	{
				throw new System.NullReferenceException();
			}

			if ((c < 0) || (c > b.Length) || (d < 0)
				 || (c + d > b.Length) || (c + d < 0)) {
				throw new System.Exception();
			}

			if (d == 0) {
				return;
			}

			for (int e = 0; e < d; e++) {
				this.WriteByte(b[c + e]);
			}
		}

		public override void WriteString(string b) {
			this.WriteBytes(StringUtil.ToBytes(b));
		}

		/// <summary>
		/// Only the low byte survives the mask in WriteByte, e.g. 0x1234 is written as 0x34.
		/// </summary>
		public override void WriteLong(long b) {
			this.WriteByte((int)b);
		}

		public override void WriteChar(char b) {
			this.WriteByte((int)b);
		}

		public override void Flush() {
			this.FlushToOwner();
		}

		/// <summary>
		/// Only flushes the buffer; the owner's FinishStream performs the remaining steps.
		/// </summary>
		public override void Finish() {
			this.FlushToOwner();
		}

		/// <summary>
		/// The cast makes the call bind to the base class's streaming WritePacketData rather than
		/// CompressedDataPacket's method that replaces data. A batch of 0 bytes is still passed on,
		/// which triggers the header on a first call.
		/// </summary>
		protected internal void FlushToOwner()	{
			if (owner == null) {
				throw new PgpException(106, ArmorUtil.GetErrorMessage(106));
			}
			
			((CompressionStreamBase)owner).WritePacketData(this.buffer, this.bufferCount);
			this.bufferCount = 0;
		}
	}

	/* #endregion CompressionWriter Class */
	/* #region CompressionReader Class */
	internal sealed class CompressionReader : ContentStream	{
		/// <summary>
		/// Buffers raw packet body bytes for the decompressor; bufferPosition up to bufferLimit are
		/// unread.
		/// </summary>
		protected internal int bufferPosition;
		protected internal int bufferLimit;
		CompressedDataPacket owner = null;
		protected internal byte[] buffer = new byte[131072];
	
		internal CompressionReader( CompressedDataPacket b) {
			this.owner = b;
		}

		public override int ReadByte()	{
			int b = -1;

			if (this.bufferPosition >= bufferLimit) {
				FillBuffer();

				if (bufferLimit == 0) {
					return b;
				}
			}

			b = (int) this.buffer[this.bufferPosition++] & 0xff;

			return b;
		}

		public override int ReadBuffer(byte[] b) {
			return ReadRange(b, 0, b.Length);
		}

		/// <summary>
		/// Returns -1 only when no byte is available at the start, otherwise the count read, at
		/// least 1. An IOException after the first byte is caught, and the bytes read so far are
		/// returned.
		/// </summary>
		public override int ReadRange(byte[] b, int c, int d)	{
			if (b == null) {
				throw new System.NullReferenceException();
			}
			else	{
				if ((c < 0) || (d < 0) || (d > b.Length - c))	{
					throw new System.Exception();
				}
				else	{
					if (d == 0)	{
						return 0;
					}
					else	{
						int e = ReadByte();

						if (e == -1) {
							return -1;
						}

						b[c] = (byte)e;
						int p = 1;

						try {
							while (p < d) {
								e = ReadByte();

								if (e == -1) {
									break;
								}

								b[c + p] = (byte)e;
								p++;
							}
						} catch (System.IO.IOException) {
						}

						return p;
					}	
				}	
			}
		}

		/// <summary>
		/// ReadFromSource returns -1 at the end, so only positive counts are kept; a bufferLimit of
		/// 0 tells ReadByte the data is over.
		/// </summary>
		protected internal void FillBuffer() 	{
			if (owner == null) {
				throw new PgpException(105, ArmorUtil.GetErrorMessage(105));
			}

			this.bufferPosition = 0;
			bufferLimit = 0;

			int b = owner.ReadFromSource(this.buffer, 131072);

			if(b > 0) {
				bufferLimit = b;
			}
		}
	}

	/* #endregion CompressionReader Class */
	internal sealed class AlgorithmTables {
		/// <summary>
		/// Default preference lists: TransferableKey copies these with counts of 7, 8 and 4, equal
		/// to the array lengths, so changing a length needs the matching count updated.
		/// </summary>
		public static byte[] PreferredCiphers = { 0x02, 0x08, 0x09, 0x0a, 0x0b, 0x01, 0x03 };

		public static byte[] PublicKeyAlgorithms = { 0x01, 0x10, 0x11, 0x13, 0x16 };

		public static byte[] PreferredHashes = { 0x03, 0x02, 0x09, 0x08, 0x07, 0x04, 0x0a, 0x01 };

		public static byte[] PreferredCompressions = { 0x01, 0x02, 0x03, 0x00 };

		public static byte[] P256Oid = { 0x2a, unchecked((byte)0x86), 0x48, unchecked((byte)0xce), 0x3d, 0x03, 0x01, 0x07 };

		public static byte[] P384Oid = { 0x2b, unchecked((byte)0x81), 0x04, 0x00, 0x22 };

		public static byte[] P521Oid = { 0x2b, unchecked((byte)0x81), 0x04, 0x00, 0x23 };

		public static byte[] Ed25519Oid = { 0x2b, 0x06, 0x01, 0x04, 0x01, unchecked((byte)0xda), 0x47, 0x0f, 0x01 };

		public static byte[] Curve25519Oid = { 0x2b, 0x06, 0x01, 0x04, 0x01, unchecked((byte)0x97), 0x55, 0x01, 0x05, 0x01 };

	};

/* #region Key */

	internal sealed class TransferableKey : KeyBase, System.ICloneable {
		/// <summary>
		/// Set to 1 after construction or SetKeyHeader, to 2 after a successful check or
		/// SignPrimaryKey, and to 4 when there is no signature; VerifyUserIdSignature skips work in
		/// states 2 and 4. UpdatePrimaryKey can also store a caller-supplied value.
		/// </summary>
		private int validationState;

		UserIdPacket userId = new UserIdPacket();

		SignaturePacket primarySignature = new SignaturePacket();
		PacketList subkeys = new PacketList();
		ByteBuffer2 subkeyFlags = new ByteBuffer2();
		HeaderList userIds = new HeaderList();
		/// <summary>
		/// Scratch buffer reused by GetSubkeyKeyId; each call clears it, so earlier returned
		/// strings are unaffected only because ToText builds a new string.
		/// </summary>
		ByteBuffer2 hexBuffer = new ByteBuffer2();

		public TransferableKey() : base() {
			this.validationState = 1;
			primarySignature.Reset();
		}

		/// <summary>
		/// Resets the state to 1 so that the next verification checks the signature again.
		/// </summary>
		public void SetKeyHeader(UserIdPacket d) {
			userId.Append(((PgpPacketBase)d).GetBytes(), ((PgpPacketBase)d).GetLength());
			this.validationState = 1;
		}

		public UserIdPacket GetKeyHeader() {
			return userId;
		}

		public string GetKeyString() {
			return userId.MarkIdle();
		}

		/// <summary>
		/// With a primary signature present its WritePreferredSymmetric output is used; otherwise
		/// all 8 default bytes are appended.
		/// </summary>
		public void WritePreferredHashes(ByteBuffer2 d) {
			if (!PacketCodec.IsEmptyPacket(primarySignature)) {
				primarySignature.WritePreferredSymmetric(d);
			} else {
				d.Append(AlgorithmTables.PreferredHashes, 8);
			}
		}

		public void WritePreferredCiphers(ByteBuffer2 d) {
			if (!PacketCodec.IsEmptyPacket(primarySignature)) {
				primarySignature.WritePreferredHash(d);
			} else {
				d.Append(AlgorithmTables.PreferredCiphers, 7);
			}
		}

		public void WritePreferredCompressions(ByteBuffer2 d) {
			if (!PacketCodec.IsEmptyPacket(primarySignature)) {
				primarySignature.WritePreferredCompression(d);
			} else {
				d.Append(AlgorithmTables.PreferredCompressions, 4);
			}
		}
		   
		/// <summary>
		/// Returns the primary signature's GetKeyExpiration value as uint, or 0 when there is none.
		/// </summary>
		public uint GetKeyId() {
			return (uint)(!PacketCodec.IsEmptyPacket(primarySignature) ? primarySignature.GetKeyExpiration() : 0);
		}

		public int GetKeyVersion() {
			return (!PacketCodec.IsEmptyPacket(primarySignature) ? primarySignature.GetKeyFlags() : 0);
		}

		public int GetKeyAlgorithm() {
			return (!PacketCodec.IsEmptyPacket(primarySignature) ? primarySignature.GetFeatures() : 0);
		}

		public bool IsPrimaryKeyValid() {
			return !PacketCodec.IsEmptyPacket(primarySignature) && primarySignature.HasKeyFlags();
		}

		/// <summary>
		/// If the stored primary is newer than d, d is kept as a subkey entry with flag e.
		/// Otherwise d's bytes are appended into primarySignature and the state becomes e. With a
		/// stored creation time of 2000 and d at 1500, d goes to AddSubkey.
		/// </summary>
		public void UpdatePrimaryKey(SignaturePacket d, int e) {
			if (!PacketCodec.IsEmptyPacket(primarySignature)) {
				if (IsNewerThan(d)) {
					this.AddSubkey(d, e);
					return;
				}
			}

			this.validationState = e;

			primarySignature.Append(((PgpPacketBase)d).GetBytes(), ((PgpPacketBase)d).GetLength());
		}

		// this always act as a backup key
		public void AddSubkey(SignaturePacket d, int e) {
			SignaturePacket p = new SignaturePacket();
			p.Append(((PgpPacketBase)d).GetBytes(), ((PgpPacketBase)d).GetLength());

			subkeys.Add(p);
			subkeyFlags.AppendByte((byte)(e & 0xff));

			userIds.AddName("");
		}

		public bool IsNewerThanOther(TransferableKey d) {
			return IsNewerThan(d.primarySignature);
		}

		/// <summary>
		/// Returns false when this key has no primary and true when d is empty. The strict
		/// comparison means equal creation times give false, so UpdatePrimaryKey appends an equally
		/// old signature to the primary.
		/// </summary>
		public bool IsNewerThan(SignaturePacket d) {
			if (PacketCodec.IsEmptyPacket(primarySignature))
				return false;

			if (PacketCodec.IsEmptyPacket(d))
				return true;

			return primarySignature.GetCreationTime() > d.GetCreationTime();
		}

		// add this main key and all the backup keys to list
		public void CollectKeys(PacketList d) {
			if (!PacketCodec.IsEmptyPacket(primarySignature)) {
				d.Add( primarySignature) ;
			}

			for (int e = 0; e < subkeys.Size(); e++) {
				SignaturePacket p = (SignaturePacket)subkeys.GetAt(e);
				d.Add(p);
			}
		}

		/// <summary>
		/// On first use it fills in defaults (type 19, default subpackets, flags 15, and
		/// PreferredCiphers[0] as the hash setting) and marks the key state 2. Every call then sets
		/// the expiration p and passes d, e and the user id to VerifyUserIdPacket.
		/// </summary>
		public void SignPrimaryKey(SecretKeyPacket d, string e, uint p) {
			if (PacketCodec.IsEmptyPacket(primarySignature)) {
				primarySignature.SetSignatureType(19);
				primarySignature.AddDefaultSubpackets(19);
				primarySignature.SetKeyFlags(15);
				primarySignature.SetHashAlgorithm(AlgorithmTables.PreferredCiphers[0]);

				this.validationState = 2;
			}

			primarySignature.SetKeyExpiration(p);

			primarySignature.VerifyUserIdPacket(d, e, userId);
		}

		public bool HasPrimaryKey() {
			return !PacketCodec.IsEmptyPacket(primarySignature);
		}

		/// <summary>
		/// With no primary signature these getters fall back to the current timestamp, 1 and 2
		/// respectively.
		/// </summary>
		public long GetCreationTime() {
			return (!PacketCodec.IsEmptyPacket(primarySignature) ? primarySignature.GetCreationTime() : ArmorUtil.GetCurrentTimestamp());
		}

		public int GetKeySize() {
			return (!PacketCodec.IsEmptyPacket(primarySignature) ? primarySignature.Complete() : 1);
		}

		public int GetKeyLifetime() {
			return (!PacketCodec.IsEmptyPacket(primarySignature) ? primarySignature.IsCritical() : 2);
		}

		// subkey
		public int GetSubkeyCount() {
			return subkeys.Size();
		}

		public SignaturePacket GetSubkey(int d) {
			if (d < 0 || d >= subkeys.Size()) {
				throw new PgpException(508, "Invalid index, should not happen!");
			}

			return (SignaturePacket)subkeys.GetAt(d);
		}

		/// <summary>
		/// The stored byte widens to 0-255, so a flag set from a negative e comes back as its low
		/// byte, e.g. -1 becomes 255.
		/// </summary>
		public int GetSubkeyFlag(int d) {
			if (d < 0 || d >= subkeyFlags.Count()) {
				throw new PgpException(508, "Invalid index, should not happen!");
			}

			return subkeyFlags.GetBuffer()[d];
		}

		public void SetSubkeyFlag(int d, int e) {
			if (d < 0 || d >= subkeyFlags.Count()) {
				throw new PgpException(508, "Invalid index, should not happen!");
			}

			subkeyFlags.SetAt(d, (byte)(e & 0xff));
		}

		/// <summary>
		/// Formats the first 8 bytes of the subkey signature's issuer key id as hex.
		/// </summary>
		public string GetSubkeyKeyId(int d) {
			hexBuffer.Clear();

			SignaturePacket e = GetSubkey(d);
			ArmorUtil.AppendHex(e.GetIssuerKeyId(), 8, hexBuffer);

			return hexBuffer.ToText();
		}

		// alias
		public string GetUserId(int d) {
			if (d < 0 || d >= userIds.Size()) {
				throw new PgpException(508, "Invalid index, should not happen!");
			}

			return userIds.GetName(d);
		}

		public void SetUserId(int d, string e) {
			if (d < 0 || d >= userIds.Size()) {
				throw new PgpException(508, "Invalid index, should not happen!");
			}

			userIds.SetName(d, e);
		}

		public long GetSubkeyCreationTime(int d) {
			SignaturePacket e = GetSubkey(d);
			return e.GetCreationTime();
		}

		public int GetSubkeyAlgorithm(int d) {
			SignaturePacket e = GetSubkey(d);
			return e.GetSignatureType();
		}

		public int GetSubkeyBits(int d) {
			SignaturePacket e = GetSubkey(d);
			return e.Complete();
		}

		public int GetSubkeyValidityDays(int d) {
			SignaturePacket e = GetSubkey(d);
			return e.IsCritical();
		}

		/// <summary>
		/// A failed check throws 119 and leaves the state unchanged, so a later call tries again.
		/// </summary>
		public void VerifyUserIdSignature(PublicKeyPacket d) {
			if (this.validationState != 2 && this.validationState != 4) {
				if (PacketCodec.IsEmptyPacket(primarySignature)) {
					this.validationState = 4;
				} else {
					if (!(primarySignature.VerifyWithPacket(d, userId))) {
						throw new PgpException(119, "UserId signature is not valid!");
					}

					this.validationState = 2;
				}
			}
		}

		/// <summary>
		/// The new object has an empty primary, so UpdatePrimaryKey always takes the append path
		/// and copies the state. Subkeys are copied byte for byte, flags are copied, and user id
		/// entries keep both name and value.
		/// </summary>
		public override object Clone() {
			TransferableKey d = new TransferableKey();
			d.SetKeyHeader(this.userId);
			d.UpdatePrimaryKey(this.primarySignature, this.validationState);

			for (int e = 0; e < this.subkeys.Size(); e++) {

				SignaturePacket p = new SignaturePacket();
				SignaturePacket u = (SignaturePacket)this.subkeys.GetAt(e);
				p.Append(((PgpPacketBase)u).GetBytes(), ((PgpPacketBase)u).GetLength());
				d.subkeys.Add(p);
			}

			d.subkeyFlags.SetBytes(this.subkeyFlags.GetBuffer(), this.subkeyFlags.Count());

			for (int e = 0; e < userIds.Size(); e++) {
				d.userIds.AddEntry(userIds.GetName(e), userIds.GetValue(e));
			}

			d.hexBuffer.SetBytes(this.hexBuffer.GetBuffer(), this.hexBuffer.Count());

			return d;
		}
	}

/* #endregion */
/* #region Subkey */

	internal sealed class TransferableSubkey : KeyBase, System.ICloneable {
		/// <summary>
		/// Null until SetSignature; GetPacketHex, GetFingerprint, IsSecretKeyType and the other
		/// keyPacket readers need it set first.
		/// </summary>
		private PublicKeyPacket keyPacket;
		private int validationState;

		SignaturePacket bindingSignature = new SignaturePacket();
		PacketList signatures = new PacketList();
		ByteBuffer2 keyIdHex = new ByteBuffer2();
		ByteBuffer2 fingerprintHex = new ByteBuffer2();

		public TransferableSubkey() : base() {
			this.validationState = 1;
			bindingSignature.Reset();
			this.keyPacket = null;
		}

		/// <summary>
		/// Tag 7 picks a SecretSubkeyPacket and any other tag a PublicSubkeyPacket; b's bytes are
		/// appended into the new packet.
		/// </summary>
		public void SetSignature(PublicKeyPacket b) {
			if (b.GetTag() == 7) {
				keyPacket = new SecretSubkeyPacket();
			} else {
				keyPacket = new PublicSubkeyPacket();
			}
			keyPacket.Append(((PgpPacketBase)b).GetBytes(), ((PgpPacketBase)b).GetLength());
		}

		public PublicKeyPacket GetSignature() {
			return keyPacket;
		}

		public void SetPrimaryKey(SignaturePacket b) {
			bindingSignature.Append(((PgpPacketBase)b).GetBytes(), ((PgpPacketBase)b).GetLength());
		}

		public bool HasPrimaryKey() {
			return bindingSignature.HasKeyFlags();
		}

		public int GetPrimaryKeyVersion() {
			return bindingSignature.GetKeyFlags() ;
		}

		public bool IsSecretKeyType() {
			return keyPacket.GetTag() == 7;
		}

		/// <summary>
		/// Stores the given object itself, unlike SetPrimaryKey, which appends bytes into this
		/// object's own packet.
		/// </summary>
		public void AddSubkey(SignaturePacket b) {
			signatures.Add(b);
		}

		public void CollectKeys(PacketList b) {
			if (!PacketCodec.IsEmptyPacket(bindingSignature)) {
				b.Add(bindingSignature);
			}
			for (int d = 0; d < signatures.Size(); d++) {
				SignaturePacket e = (SignaturePacket)signatures.GetAt(d);
				b.Add(e);
			}
		}

		public void SignSubkey(SecretKeyPacket b, string d, uint f) {
			bindingSignature.SetKeyExpiration(f);
			bindingSignature.VerifyUserIdPacket(b, d, GetSignature());
		}

		/// <summary>
		/// Hex form of WriteKeyId's output; keyIdHex is cleared and reused on every call.
		/// </summary>
		public string GetPacketHex() {
			keyIdHex.Clear();

			ByteBuffer2 b = new ByteBuffer2();

			keyPacket.WriteKeyId(b);
			ArmorUtil.AppendHex(b.GetBuffer(), b.Count(), keyIdHex);

			return keyIdHex.ToText();
		}

		public void WriteSignature(ByteBuffer2 b) {
			keyPacket.WriteFingerPrint(b);
		}

		public string GetSignatureHex() {
			fingerprintHex.Clear();

			ByteBuffer2 b = new ByteBuffer2();

			keyPacket.WriteFingerPrint(b);
			ArmorUtil.AppendHex(b.GetBuffer(), b.Count(), fingerprintHex);

			return fingerprintHex.ToText();
		}

		public string GetFingerprint() {
			return ArmorUtil.GetCurveName(keyPacket.GetCurveId());
		}

		public int GetSignatureAlgorithm() {
			return keyPacket.StartBody();
		}

		public int GetHashAlgorithm() {
			return keyPacket.GetKeyBitLength();
		}

		public long GetSignatureCreationTime() {
			return keyPacket.GetCreationTime();
		}

		public uint GetKeyId() {
			return bindingSignature.GetKeyExpiration();
		}

		/// <summary>
		/// The key id written by b is compared with the first 8 bytes of each signature's issuer
		/// id, and only matching signatures are verified; any failure throws 119. Non-matching
		/// signatures are not checked, and the state becomes 2 once all checks pass.
		/// </summary>
		public void VerifySubkeys(PublicKeyPacket b) {
			if (this.validationState != 2 && this.validationState != 4) {
				if (PacketCodec.IsEmptyPacket(bindingSignature)) {
					this.validationState = 4;
				} else {

					ByteBuffer2 d = new ByteBuffer2();

					b.WriteKeyId(d);
					if (d.Matches(bindingSignature.GetIssuerKeyId(), 8)) {
						if (!(bindingSignature.VerifyWithPacket(b, this.keyPacket))) {
							throw new PgpException(119, "Subkey signature is not valid!");
						}
					}

					for (int e = 0; e < signatures.Size(); e++) {
						SignaturePacket p = (SignaturePacket)signatures.GetAt(e);
						if (d.Matches(p.GetIssuerKeyId(), 8)) {
							if (!(p.VerifyWithPacket(b, this.keyPacket))) {
								throw new PgpException(119, "Subkey signature is not valid!");
							}
						}
					}

					validationState = 2;
				}
			}
		}

		public bool HasMarkedSubkey() {
			for (int b = 0; b < signatures.Size(); b++) {
				SignaturePacket d = (SignaturePacket)signatures.GetAt(b);
				if (d.GetSignatureType() == 40) {
					return true;
				}
			}

			return false;
		}

		/// <summary>
		/// GetKeyId's value is multiplied by 1000 before being added to the creation time, and 0
		/// means no expiry. With a creation time of 1,000,000 and a value of 60, the key is expired
		/// once the current timestamp passes 1,060,000.
		/// </summary>
		public bool IsExpired() {
			long b = GetSignatureCreationTime();
			long d = GetKeyId();

			return d > 0 && ArmorUtil.GetCurrentTimestamp() > b + d * 1000L;
		}

		/// <summary>
		/// The target's list is cleared and then refilled with the same packet objects, so both
		/// subkeys share them.
		/// </summary>
		public void CopySubkeysTo(TransferableSubkey b) {
			PacketList d = b.signatures;
			PacketList f = this.signatures;
			d.Clear();
			for (int k = 0; k < f.Size(); k++) {
				d.Add((PgpPacketBase)f.GetAt(k));
			}
		}

		public override object Clone() {
			TransferableSubkey b = new TransferableSubkey();
			CopyTo(b, false);
			return b;
		}

		/// <summary>
		/// The secret packet is kept only when d is false and the source has tag 7; otherwise a
		/// public subkey packet is built from GetBytes and GetBodyLength. The binding signature is
		/// appended, and the other signatures are copied byte for byte.
		/// </summary>
		public void CopyTo(TransferableSubkey b, bool d) {
			b.validationState = this.validationState;
			if (this.keyPacket != null) {
				if (!d && this.keyPacket.GetTag() == 7) {
					b.SetSignature(this.keyPacket);
				} else {
					PublicSubkeyPacket f = new PublicSubkeyPacket();
					f.Append(this.keyPacket.GetBytes(), this.keyPacket.GetBodyLength());
					b.SetSignature(f);
				}
			}

			b.SetPrimaryKey(this.bindingSignature);
			for (int i = 0; i < signatures.Size(); i++) {
				SignaturePacket p = new SignaturePacket();
				SignaturePacket u = (SignaturePacket)this.signatures.GetAt(i);
				p.Append(((PgpPacketBase)u).GetBytes(), ((PgpPacketBase)u).GetLength());
				b.signatures.Add(p);

			}
		}
	}

/* #endregion */
	
/* #region Identity */

	internal sealed class TransferableUserAttribute : KeyBase, System.ICloneable {
		/// <summary>
		/// Copy of the attribute packet plus the signatures added over it.
		/// </summary>
		UserAttributePacket attribute = new UserAttributePacket();
		PacketList signatures = new PacketList();

		public TransferableUserAttribute()  {
			this.attribute.Reset();
		}

		internal void SetAttribute(UserAttributePacket b) {
			attribute.Append(((PgpPacketBase)b).GetBytes(), ((PgpPacketBase)b).GetLength());
		}

		public UserAttributePacket GetAttribute() {
			return attribute;
		}

		public void AddSignature(SignaturePacket b) {
			signatures.Add(b);
		}

		/// <summary>
		/// Appends the stored signature objects, not copies.
		/// </summary>
		public void CollectSignatures(PacketList b) {
			for (int d = 0; d < signatures.Size(); d++) {
				PgpPacketBase e = (PgpPacketBase)signatures.GetAt(d);
				b.Add(e);
			}
		}

		/// <summary>
		/// Deep copy: the attribute is appended into the new object's packet, and each signature is
		/// rebuilt from its bytes.
		/// </summary>
		public override object Clone() {
			TransferableUserAttribute b = new TransferableUserAttribute();

			b.SetAttribute(attribute);

			for (int d = 0; d < signatures.Size(); d++) {
				SignaturePacket e = new SignaturePacket();

				SignaturePacket f = (SignaturePacket)signatures.GetAt(d);
				e.Append(((PgpPacketBase)f).GetBytes(), ((PgpPacketBase)f).GetLength());

				b.signatures.Add(e);
			}

			return b;
		}
	}

/* #endregion */
/* #region Revocation */

	internal sealed class KeyRevocation : KeyBase, System.ICloneable {
		/// <summary>
		/// Set to 1 after SetRevocation, 2 after a successful check, 4 when there is no signature,
		/// and 0 when the issuer does not match the key given to VerifyRevocation.
		/// </summary>
		private int revocationState;
		PublicKeyPacket keyPacket = new PublicKeyPacket();
		SignaturePacket revocationSignature = new SignaturePacket();
		ByteBuffer2 fingerprintHex = new ByteBuffer2();
		ByteBuffer2 keyIdHex = new ByteBuffer2();

		public KeyRevocation() : base() {
			revocationState = 1;
			revocationSignature.Reset();
			keyPacket.Reset();
		}

		/// <summary>
		/// d may be null, which leaves keyPacket in its reset state; the signature is always
		/// appended, and the state returns to 1.
		/// </summary>
		internal void SetRevocation(PublicKeyPacket d, SignaturePacket e) {
			if (d != null) {
				this.keyPacket.Append(((PgpPacketBase)d).GetBytes(), ((PgpPacketBase)d).GetLength());
			}

			revocationSignature.Append(((PgpPacketBase)e).GetBytes(), ((PgpPacketBase)e).GetLength());
			revocationState = 1;
		}

		/// <summary>
		/// True only when the signature type is 0x20.
		/// </summary>
		public bool IsRevoked() {
			return revocationSignature.GetSignatureType() == 0x20;
		}

		public SignaturePacket GetKey() {
			return revocationSignature;
		}

		public PublicKeyPacket GetSignature() {
			return this.keyPacket;
		}

		public long GetCreationTime() {
			return (!PacketCodec.IsEmptyPacket(revocationSignature) ? revocationSignature.GetCreationTime() : (ArmorUtil.GetCurrentTimestamp()));
		}

		public int GetKeyBits() {
			return (!PacketCodec.IsEmptyPacket(revocationSignature) ? revocationSignature.Complete() : 1);
		}

		public int GetKeyAlgorithm() {
			return (!PacketCodec.IsEmptyPacket(revocationSignature) ? revocationSignature.IsCritical() : 2);
		}

		/// <summary>
		/// With no signature these getters fall back to the current timestamp, 1, 2 and 31
		/// respectively.
		/// </summary>
		public int GetKeyFlags() {
			return (!PacketCodec.IsEmptyPacket(revocationSignature) ? revocationSignature.GetSignatureType() : 31);
		}

		/// <summary>
		/// Hex of the signature's revocation key fingerprint bytes; fingerprintHex is cleared and
		/// reused on each call.
		/// </summary>
		public string GetFingerprint() {
			fingerprintHex.Clear();

			ByteBuffer2 d = new ByteBuffer2();
			d.AppendBytes(revocationSignature.GetRevocationKeyFingerprint());
			ArmorUtil.AppendHex(d.GetBuffer(), d.Count(), fingerprintHex);

			return fingerprintHex.ToText();
		}

		public int GetRevocationState() {
			return revocationState;
		}

		public void SetRevocationState(int d) {
			revocationState = d;
		}

		public string GetKeyIdHex() {
			keyIdHex.Clear();
			ArmorUtil.AppendHex(revocationSignature.GetIssuerKeyId(), 8, keyIdHex);

			return keyIdHex.ToText();
		}

		public int GetValidityDays() {
			return revocationSignature.GetRevocationReasonCode();
		}

		public void WriteKeyPacket(ByteBuffer2 d) {
			d.AppendString(revocationSignature.GetRevocationReason());
		}

		public bool IsCreatedAfter(long d) {
			return revocationSignature.GetCreationTime() > d;
		}

		/// <summary>
		/// States 2 and 4 are final, but 0 is not, so a mismatched key can be followed by another
		/// call with a different key. A matching key whose signature fails throws 119.
		/// </summary>
		public void VerifyRevocation(PublicKeyPacket d) {
			if (revocationState != 2 && revocationState != 4) {
				if (PacketCodec.IsEmptyPacket(revocationSignature)) {
					revocationState = 4;
				} else {
					ByteBuffer2 e = new ByteBuffer2();
					d.WriteKeyId(e);
					if (e.Matches(revocationSignature.GetIssuerKeyId(), 8)) {
						if (!(revocationSignature.VerifyWithPacket(d, this.keyPacket))) {
							throw new PgpException(119, "Revocation signature is not valid!");
						}
						revocationState = 2;
					} else {
						revocationState = 0;
					}
				}
			}
		}

		/// <summary>
		/// SetRevocation resets the state to 1, so the original state is restored afterward.
		/// </summary>
		public override object Clone() {
			KeyRevocation d = new KeyRevocation();
			d.SetRevocation(this.keyPacket,this.revocationSignature);
			d.SetRevocationState(this.revocationState);
			return d;
		}
	}

/* #endregion */
}
