/*
 * Decodes data in the Unix compress (.Z) LZW format, checking its three header bytes and then
 * turning variable-width codes into bytes written to the output stream. CodeBitBuffer holds the
 * bytes taken from the input together with a bit cursor. Decode refills the buffer only at
 * code-group boundaries, and calls AlignTo and Compact whenever the code width grows or a clear
 * code resets the dictionary. Each decoded string is reported to the listener with a percentage
 * before it is written.
 */
using PgpPackets;
using System;

namespace PgpPackets
{
	internal sealed class LzwDecoder
	{
		public static void Decode(ContentStream input, ContentStream output, IProgressListener2 listener, long totalLength)
		{
			// Counts the two magic bytes and the flags byte (3 after the header) plus every byte
			// later filled from the input; it is used for the percentage.
			long bytesRead = 1;
			int value = input.IH();

			if (value < 0) {
				throw new PgpException(102, "Unable to read magic number");
			}
			bytesRead += 1;
			// The magic number is big-endian: bytes 0x1F, 0x9D give 0x1F00 + 0x9D = 0x1F9D.
			int magic = (value & 0xFF) << 8;
			value = input.IH();
			if (value < 0) {
				throw new PgpException(102, "Unable to read magic number");
			}
			magic += value & 0xFF;
			if (magic != 0x1F9D) {
				throw new PgpException(102, "Invalid input magic number.");
			}
			bytesRead += 1;

			int flags = input.IH();
			if (flags < 0) {
				throw new PgpException(102, "Unable to read header");
			}
			// Bit 7 selects block mode and the low five bits give the maximum code width, e.g.
			// flags 0x90 means block mode with 16-bit codes.
			bool blockMode = (flags & 0x80) > 0;
			int maxBits = flags & 0x1F;
			if (maxBits > 16) {
				throw new PgpException(102, "Data compressed with " + maxBits + " but can only handle 16.");
			}
			if (maxBits < 9) {
				throw new PgpException(102, "Data compressed with " + maxBits + " but requires at least 9.");
			}
			if ((flags & 0x20) > 0) {
				throw new PgpException(102, "Header extension bit set");
			}
			if ((flags & 0x40) > 0) {
				throw new PgpException(102, "Header bit 6 set");
			}

			int codeBits = 9, maxCode = 0x1FF;
			bool moreInput = true;
			byte[] previous = null;
			// Sized for every code of the maximum width, e.g. 65536 for 16 bits. Codes 0 to 255
			// are never stored; literals are built as they occur.
			byte[][] dictionary = new byte[1 << maxBits][];
			// In block mode, code 0x100 is reserved as the clear code, so the first free code is
			// 0x101.
			int nextCode = blockMode ? 0x101 : 0x100;
			CodeBitBuffer bits = new CodeBitBuffer();

			while (true)
			{
				// Once every code of the current width is in use, the width grows, e.g. maxCode
				// goes from 0x1FF to 0x3FF at 10 bits.
				if (nextCode > maxCode && codeBits < maxBits)
				{
					// Codes are consumed in groups of codeBits bytes (eight codes), so the cursor
					// skips to the end of the current group before the width changes.
					bits.AlignTo(codeBits);
					bits.Compact();
					++codeBits;
					maxCode = ((1 + maxCode) * 2) - 1;
				}
				if (moreInput && bits.IsAtBlockBoundary(codeBits))
				{
					int read = bits.FillFrom(input);
					bytesRead += read > 0 ? read : 0;
					moreInput = read > 0;
				}
				// Decoding ends when input is exhausted and fewer bits than one code remain.
				if (!moreInput && bits.GetAvailableBits() < codeBits)
				{
					break;
				}
				int code = bits.ReadBits(codeBits);
				if (blockMode && code == 0x100)
				{
					bits.AlignTo(codeBits);
					bits.Compact();
					dictionary = new byte[1 << maxBits][];
					nextCode = 0x101;
					codeBits = 9;
					maxCode = 0x1FF;
					previous = null;
					continue;
				}
				// A code may equal nextCode, since it can refer to the entry being defined, but it
				// may not exceed it.
				if (code >= dictionary.Length || (code > 0xFF && code > nextCode))
				{
					throw new PgpException(102, "Invalid code in compressed data.");
				}
				byte[] entry = null;
				if (code > 0xFF && dictionary[code] != null && dictionary[code].Length > 0)
				{
					entry = dictionary[code];
				}
				else
				{
					if (previous != null && code > 0xFF && (dictionary[code] == null || dictionary[code].Length == 0))
					{
						// A code that is not yet defined decodes to the previous string plus that
						// string's own first byte.
						entry = Append(previous, previous[0]);
					}
					else
					{
						entry = new byte[] { (byte)code };
					}
				}
				if (listener != null)
				{
					int percent = 0;
					if (totalLength != 0)
					{
						// The percentage is computed in long arithmetic, e.g. 500 bytes read of
						// 1000 gives 50.
						percent = (int)((100L * bytesRead) / totalLength);
					}
					listener.p(entry, "", bytesRead, percent);
				}
				if (output != null)
				{
					output.Il(entry);
				}
				if (previous != null && nextCode < dictionary.Length)
				{
					// Each new entry is the previous string plus the first byte of the current
					// one. No entries are added once the table is full.
					dictionary[nextCode++] = Append(previous, entry[0]);
				}
				previous = entry;
			}
		}

		private static byte[] Append(byte[] source, byte value)
		{
			byte[] result = new byte[source.Length + 1];
			for (int index = 0; index < source.Length; ++index)
			{
				result[index] = source[index];
			}
			result[source.Length] = value;
			return result;
		}
	}

	internal sealed class CodeBitBuffer
	{
		/// <summary>
		/// FillFrom leaves the last byte of the buffer unfilled.
		/// </summary>
		internal byte[] Buffer = new byte[65536];
		internal int BitPosition = 0;
		internal int ByteCount = 0;

		public CodeBitBuffer()
		{
		}

		public void Compact()
		{
			// Consumed whole bytes are dropped and the cursor is rebased, e.g. BitPosition 83 with
			// ByteCount 40 becomes 3 with 30.
			int consumed = BitPosition / 8;
			ByteCount -= consumed;
			ArrayUtil.u(Buffer, consumed, Buffer, 0, ByteCount);
			BitPosition %= 8;
		}

		public bool IsAtBlockBoundary(int codeBits)
		{
			// The limit is the last whole group of codeBits bytes, e.g. 20 bytes at 9 bits gives a
			// limit of 144 bits.
			int limit = (ByteCount - (ByteCount % codeBits)) << 3;
			return BitPosition >= limit;
		}

		public int FillFrom(ContentStream input)
		{
			Compact();
			// The return value is added to ByteCount only when it is positive; a zero or negative
			// value is returned unchanged, and Decode treats it as end of input.
			int read = input.X(Buffer, ByteCount, Buffer.Length - ByteCount - 1);
			if (read <= 0)
			{
				return read;
			}
			ByteCount += read;
			return read;
		}

		public int GetAvailableBits()
		{
			int remaining = ByteCount - BitPosition / 8;
			// For example, ByteCount 10 with BitPosition 19 leaves 8 bytes × 8 − 3 = 61 bits.
			return remaining * 8 - BitPosition % 8;
		}

		public int ReadBits(int count)
		{
			int offset = BitPosition / 8;
			// Three bytes are combined little-endian, shifted by the bit offset and masked to
			// count bits; this covers up to 16 bits at any offset of 0 to 7.
			int value = (int)(((((Buffer[offset] & 0xFF) | ((Buffer[offset + 1] & 0xFF) << 8)) | ((Buffer[offset + 2] & 0xFF) << 16)) >> BitPosition % 8) & ~(-1 << count));
			BitPosition += count;
			return value;
		}

		public void AlignTo(int codeBits)
		{
			int blockBits = codeBits * 8;
			// Rounds BitPosition up to a multiple of codeBits × 8 bits, e.g. 100 at 9 bits becomes
			// 144; exact multiples, 0 included, stay unchanged.
			BitPosition = (BitPosition - 1 + blockBits) - ((BitPosition - 1 + blockBits) % blockBits);
		}
	}
}
