using System;

namespace PgpPackets {
	/// <summary>
	/// The base logic for all classes that read, edit, or write OpenPGP information.
	/// </summary>
	internal class PgpPacketBase : KeyBase {
		/// <summary>
		/// The current position within this RPacket.
		/// </summary>
		protected internal int readPos;
		protected internal ByteBuffer2 body = new ByteBuffer2();

		private bool newFormat;
		private int tag;
		private bool critical;

		private ByteBuffer2 content  = new ByteBuffer2();
		private int state;
		private bool subpacket;
		
		/// <summary>
		/// Constructor for an object.
		/// </summary>
		public PgpPacketBase() {
			this.newFormat = true;
			this.tag = 0;
			content.j();
			state = 0;
			readPos = 0;
			subpacket = false;
			critical = false;
		}

		/// <summary>
		/// Define the tag being used.
		/// </summary>
		/// <param name="tag"> The tag being used. </param>
		public void SetTag(int tag) {
			this.tag = tag;
			state = 1;
		}

		/// <summary>
		/// Define the tag of a subpacket.
		/// </summary>
		/// <param name="tag"> The type of the subpacket. </param>
		/// <param name="key"> Whether or not this subpacket is critical. </param>
		public void SetTagCritical(int tag, bool key) {
			critical = key;
			subpacket = true;
			this.SetTag(tag);
		}

		/// <summary>
		/// Get the packet this represents as a byte[].
		/// </summary>
		/// <returns>The packet as a byte[].</returns>
		public byte[] GetBytes() {
			if (this.IsBuilding()) {
				content.j();
				WriteBody(content);
				this.MarkIdle();
			}
			return content.m();
		}

		/// <summary>
		/// Get the length of this packet.
		/// </summary>
		/// <returns> The length of this packet.</returns>
		public int GetLength() {
			GetBytes();
			return content.C();
		}

		/// <summary>
		/// Add some new data (in the form of a byte[]) to the end of this packet.
		/// </summary>
		/// <param name="bytes">The byte[] to add to the packet.</param>
		/// <param name="offset">Where to start adding (0 = first index).</param>
		public void Append(byte[] bytes, int offset) {
			content.X(bytes, offset);
			MarkBodyReady();
		}

		/// <summary>
		/// Get whether or not this packet uses the new format.
		/// </summary>
		/// <returns> Whether or not this packet uses the new format. </returns>
		public bool IsNewFormat() {
			return this.newFormat;
		}

		/// <summary>
		/// Set whether or not this packet uses the new format.
		/// </summary>
		/// <param name="tl"> The new setting for the format. </param>
		public void SetNewFormat(bool tl) {
			this.newFormat = tl;
		}

		/// <summary>
		/// Get the tag of this packet.
		/// </summary>
		/// <returns> The tag of this packet. </returns>
		public int GetTag() {
			return this.tag;
		}

		/// <summary>
		/// Get whether or not this is a subpacket.
		/// </summary>
		/// <returns> Whether or not this is a subpacket. </returns>
		public bool IsSubpacket() {
			return subpacket;
		}

		/// <summary>
		/// Get whether or not this subpacket is critical.
		/// </summary>
		/// <returns> Whether or not this subpacket is critical. </returns>
		public bool IsCritical() {
			return critical;
		}

		/// <summary>
		/// Get whether or not this packet uses partial lengths. (Defaults to false.)
		/// </summary>
		/// <returns>Whether or not this packet uses partial lengths.</returns>
		public virtual bool IsPartialLength() {
			return false;
		}

		/// <summary>
		/// Cancel any current changes on this Packet.
		/// </summary>
		public void Reset() {
			content.j();
			this.MarkIdle();
			this.ResetReadPos();
		}

		/// <summary>
		/// Modify the RPacket after changing the supplied data.
		/// </summary>
		protected internal virtual void OnComplete() {

		}

		/// <summary>
		/// Write the body of this RPacket.
		/// </summary>
		/// <param name="packet">The buffer to write to.</param>
		protected internal virtual void WriteBody(ByteBuffer2 packet) {

		}

		/// <summary>
		/// Ensure that the local data is updated to the new content if the latter is newer.
		/// </summary>
		protected internal void Complete() {
			if (IsReady()) {
				this.ResetReadPos();
				this.OnComplete();
				
				this.MarkIdle();
			}
		}

		/// <summary>
		/// Indicate that there is new data added.
		/// </summary>
		protected internal void StartBody() {
			content.j();
			state = 1;
		}

		/// <summary>
		/// Indicate that the stored data is new.
		/// </summary>
		protected internal void MarkBodyReady() {
			state = 2;
		}

		/// <summary>
		/// Indicate that the stored data is up to date.
		/// </summary>
		protected internal void MarkIdle() {
			state = 0;
		}

		/// <summary>
		/// Determine whether or not there is new data added.
		/// </summary>
		/// <returns> Whether or not there is new data added. </returns>
		protected internal bool IsBuilding() {
			return state == 1;
		}

		/// <summary>
		/// Determine whether or not the stored data is new.
		/// </summary>
		/// <returns> Whether or not the stored data is new. </returns>
		protected internal bool IsReady() {
			return state == 2;
		}

		/// <summary>
		/// Get the current position within this RPacket.
		/// </summary>
		/// <returns> The current position within this RPacket. </returns>
		protected internal int GetReadPos() {
			return readPos;
		}

		/// <summary>
		/// Reset the position within this RPacket.
		/// </summary>
		protected internal void ResetReadPos() {
			readPos = 0;
		}

		/// <summary>
		/// Determine whether or not there is still data in this RPacket.
		/// </summary>
		/// <returns> Whether or not there is still data in this RPacket. </returns>
		protected internal bool HasMoreBytes() {
			return readPos < content.C();
		}

		/// <summary>
		/// Get an integer from the sequential data of this RPacket, and update position.
		/// </summary>
		/// <param name="length"> The number of bytes read. </param>
		/// <returns> The integer. </returns>
		protected internal int ReadBytes(int length) {
			if (length < 1 || length > 4) throw new PgpException(105, ArmorUtil.GetErrorMessage(105));
			this.RequireBytes(length);
			int val = length == 1 ? (content.m()[readPos] & 0xff) : ArmorUtil.D(content.m(), readPos, length);
			readPos += length;
			return val;
		}

		/// <summary>
		/// Add an int to the packet.
		/// </summary>
		/// <param name="packet"> The packet to add the value to. </param>
		/// <param name="value"> The value to be added. </param>
		/// <param name="length"> The number of bytes to write. </param>
		protected internal static void WriteNumber(ByteBuffer2 packet, int value, int length) {
			if (length < 1 || length > 4) throw new PgpException(106, ArmorUtil.GetErrorMessage(106));
			if (length == 1) {
					packet.j((byte) (value & 0xFF));
			} else {
				ArmorUtil.n(packet, value, length);
			}
		}

		/// <summary>
		/// Read a timestamp from this RPacket, in milliseconds.
		/// </summary>
		protected internal long ReadTimestamp() {
			this.RequireBytes(4);
			long val = ArmorUtil.D(content.m(), readPos, 4);
			readPos += 4;
			return val * 1000;
		}

		/// <summary>
		/// Add a timestamp, given in milliseconds, to the packet.
		/// </summary>
		/// <param name="packet"> The packet to add the timestamp to. </param>
		protected internal static void WriteTimestamp(ByteBuffer2 packet, long tim) {
			WriteNumber(packet, (int) (tim / 1000), 4);
		}

		/// <summary>
		/// Read the next length-prefixed byte array from this RPacket.
		/// </summary>
		/// <param name="b"> The byte array to contain the data. </param>
		protected internal void ReadLengthPrefixed(ByteBuffer2 b) {
			this.RequireBytes(1);
			int len = this.ReadBytes(1);
			this.RequireBytes(len);
			b.k(content.LA(readPos), len);
			readPos += len;
		}

		/// <summary>
		/// Add a byte[] to the packet.
		/// </summary>
		/// <param name="packet">The packet to add the byte[] to.</param>
		/// <param name="b">The byte[] to add.</param>
		protected internal static void WriteLengthPrefixed(ByteBuffer2 packet, byte[] b) {
			if (b == null || b.Length == 0) throw new PgpException(106, ArmorUtil.GetErrorMessage(106));
			int len = b.Length;
			WriteNumber(packet, len, 1);
			packet.k(b, len);
		}

		/// <summary>
		/// Read the next multiprecision integer from this RPacket.
		/// </summary>
		/// <param name="b"> The byte array to contain the data. </param>
		protected internal void ReadMpi(ByteBuffer2 b) {
			ReadMpiTrimmed(b, true);
		}

		/// <summary>
		/// Read the next multiprecision integer from this RPacket.
		/// </summary>
		/// <param name="b"> The byte array to contain the data. </param>
		/// <param name="strip"> Whether or not to strip off leading zeroes. </param>
		protected internal void ReadMpiTrimmed(ByteBuffer2 b, bool strip) {
			this.RequireBytes(2);
			int bytes = (this.ReadBytes(2) + 7) / 8;
			
			this.RequireBytes(bytes);
			ByteBuffer2 k = new ByteBuffer2();
			k.X(content.LA(readPos), bytes);
			
			while (strip && k.C() > 0 && k.m()[0] == 0) k.LW(1);
			
			b.k(k.m(), k.C());
			
			readPos += bytes;
		}

		/// <summary>
		/// Add the bit count of an MPI to the packet.
		/// </summary>
		/// <param name="packet">The packet to add the bit count to.</param>
		/// <param name="o">The MPI to count.</param>
		/// <param name="lenBytes">The length of the MPI in bytes, the amount of zero-bytes to assume in o.</param>
		protected internal static void WriteMpiBitCount(ByteBuffer2 packet, byte[] o, int lenBytes)  {
			if (o == null) throw new PgpException(106, ArmorUtil.GetErrorMessage(106));
			
			int firstBit = lenBytes * 8;
			int i = 0;
			
			for (int j = -1; i < lenBytes && j < 0; i++) {
				for (j = 7; j >= 0 && !(ArmorUtil.Ey(o[i], j)); j--, firstBit--);
			}
			WriteNumber(packet,firstBit,2);
		}

		protected internal static void WriteMpiPadded(ByteBuffer2 packet, byte[] o, int lenBytes) {
			if (o == null) throw new PgpException(106, ArmorUtil.GetErrorMessage(106));
			int firstBit = lenBytes * 8;

			int i = 0;

			for (int j = -1; i < lenBytes && j < 0; i++) {
				for (j = 7; j >= 0 && !(ArmorUtil.Ey(o[i], j)); j--, firstBit--);
			}
			WriteNumber(packet, firstBit, 2);
			i -= 1;
			packet.P(StringUtil.s(o, i, lenBytes - i));
		}

		/// <summary>
		/// Read the next good length of data from this RPacket.
		/// </summary>
		/// <param name="b"> The byte array to contain the data. </param>
		/// <param name="size"> The length of data to read. </param>
		protected internal void CopyBody(ByteBuffer2 b, int size) {
			if (size < 0) size = content.C() - readPos;
			this.RequireBytes(size);
			b.k(content.LA(readPos), size);
			readPos += size;
		}

		/// <summary>
		/// Read the next good length of data from this RPacket.
		/// </summary>
		/// <param name="b"> The byte array to contain the data. </param>
		/// <param name="size"> The length of data to read. </param>
		protected internal void CopyBodyToStream(ByteBuffer2 b, int size) {
			if (size < 0) size = content.C() - readPos;
			this.RequireBytes(size);
			ArmorUtil.r(b, content.m(), readPos, size);
			readPos += size;
		}

		/// <summary>
		/// Add a String to the packet.
		/// </summary>
		/// <param name="packet">The packet to add the String to.</param>
		/// <param name="str">The String to add.</param>
		protected internal static void WriteString(ByteBuffer2 packet, string str) {
			ArmorUtil.EU(packet, str);
		}

		/// <summary>
		/// Read the next 8-byte length of data from this RPacket, to refer to a key ID.
		/// </summary>
		/// <param name="b"> The byte array to contain the data. </param>
		protected internal void ReadFingerprint(ByteBuffer2 b) {
			CopyBody(b, 8);
		}

		/// <summary>
		/// Add the next 8-byte length of data to the packet, to refer to a key ID.
		/// </summary>
		/// <param name="packet">The packet to add the key ID to.</param>
		/// <param name="d"> The byte array to add. </param>
		protected internal static void WriteFingerprint(ByteBuffer2 packet, byte[] d, int len) {
			if (d == null || len != 8) throw new PgpException(106, ArmorUtil.GetErrorMessage(106));
			packet.k(d, len);
		}

		/// <summary>
		/// Read an S2K specifier from this RPacket.
		/// </summary>
		/// <param name="b"> The specifier to contain the data. </param>
		protected internal void ReadInto(S2KSpecifier b) {
			this.RequireBytes(2);
			readPos += b.ReadHeader(content.m(), readPos);
		}

		/// <summary>
		/// Add an S2K specifier to the packet.
		/// </summary>
		/// <param name="packet">The packet to add the specifier to.</param>
		/// <param name="alg">The specifier being added.</param>
		protected internal static void WriteTo(ByteBuffer2 packet, S2KSpecifier alg) {
			if (alg == null ) throw new PgpException(106, ArmorUtil.GetErrorMessage(106));
			alg.WriteHeader(packet);
		}

		/// <summary>
		/// Make sure that the next n bytes can be read.
		/// </summary>
		/// <param name="size"> The number of bytes to ensure at least. </param>
		protected internal void RequireBytes(int size) {
			if (readPos + size > content.C()) throw new PgpException(105, ArmorUtil.GetErrorMessage(105));
		}

		/// <summary>
		/// Used to help print out lists of Packets.
		/// </summary>
		/// <param name="buf"> The buffer to append the list to. </param>
		/// <param name="plist"> The List to print out. </param>
		public static void WriteLines(ByteBuffer2 buf, PacketList plist, bool noDump) {
			for (int i = 0; plist != null && i < plist.r(); i++) {
				PgpPacketBase p = (PgpPacketBase) plist.W(i);
				buf.L(noDump ? p.ToString() : p.Describe());
				buf.L("\r\n");
			}
		}

		/// <summary>
		/// Determine whether or not the first byte is indicative of a length of extended size.
		/// </summary>
		/// <param name="b"> The first byte of the length header. </param>
		/// <returns> Whether or not it is extended size. </returns>
		public static bool IsPartialLengthByte(byte b) {
			int c = b & 0xFF;
			return (c > 223) && (c < 255);
		}
	
		/// <summary>
		/// Figure out the length of data from the length header of an element.
		/// </summary>
		/// <param name="header"> The header itself. </param>
		/// <param name="opsLength"> Whether or not the header is one-pass signature length. </param>
		/// <param name="extLength"> Whether or not the header refers to extended length. </param>
		/// <returns> The length of the data. </returns>
		public static int ReadPacketLength(byte[] header, bool opsLength, bool extLength) {
			int blen = header[0] & 0xFF;
			if (opsLength) {
				return IsPartialLengthByte(header[0]) ? (extLength?0:1<< (blen&31)) : (blen >= 192 && blen <= 223) ? (extLength?1:((blen - 192) << 8) + (header[1] & 0xff) + 192) : (blen == 0xff) ? (extLength?4:ArmorUtil.D(header, 1, 4)) : (extLength?0:blen);
			} else {
				int len = header[0] & 0xFF & 0x03;
				if (len < 3) {
							len += (len == 2) ? 2 : 1;
							return extLength ? len : ArmorUtil.D(header, 1, len);
				}
			}
			return -1;
		}

		/// <summary>
		/// Add the length of a Packet onto another StringBuffer, in an extended length form.
		/// </summary>
		/// <param name="packet"> The length buffer to add the length to. </param>
		/// <param name="len"> The length of the Packet. </param>
		/// <param name="opsLength"> Whether or not this is for one-pass lengths. </param>
		public static void WriteHeaderLength(ByteBuffer2 packet, int len, bool opsLength) {
			if (opsLength && len >= 131072) {
				packet.j((byte)0xf1);
			} else if (len > 8383) {
				packet.j((byte) 0xff);
				ArmorUtil.n(packet, len, 4);
			} else if (len >= 192) {
				len -= 192;
				packet.j((byte) ((len >> 8) + 192));
				packet.j((byte) (len & 0xff));
			} else {
				packet.j((byte) (len & 0xff));
			}
		}

		/// <summary>
		/// Append a list of packets to the buffer, under a field name.
		/// </summary>
		/// <param name="fieldName"> The name of the header field to go with it. </param>
		/// <param name="vector"> The list to loop through. </param>
		/// <param name="p"> The buffer to contain the data from it. </param>
		protected internal static void WriteHeader(string fieldName, PacketList vector, ByteBuffer2 p) {
			if (vector != null && vector.r() > 0) {
				p.L("\r\n\t");
				p.L(fieldName);
				p.L(": ");
				for (int i = 0; i < vector.r(); i++) {
					PgpPacketBase build = (PgpPacketBase) vector.W(i);
					p.L("\r\n\t\t");
					p.L(build.ToString());
				}
			}
		}

		/// <summary>
		/// Describe this packet as a string.
		/// </summary>
		/// <returns>The description of this packet.</returns>
		public string Describe() {
			ByteBuffer2 s2 = new ByteBuffer2();
			s2.X(GetBytes(), this.GetLength());
			
			body.j();
			body.W(subpacket ? "subpacket type:\t" : "packet tag:\t");
			body.f(this.tag);
			body.L(",\t");
			if (subpacket) {
				body.L("critical:\t");
				body.L(critical ? "True" : "False");
				body.L(",\t");
			}
			body.L(subpacket ? ArmorUtil.GetSubpacketTypeName(this.tag) : ArmorUtil.GetPacketTypeName(this.tag));
			body.L(",\tlen: ");
			body.f(s2.C());
			return body.r();
		}

		public override string ToString() {
			return Describe();
		}
	}
}
