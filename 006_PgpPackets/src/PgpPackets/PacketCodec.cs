/*
 * Turns OpenPGP tag bytes into packet objects, splits byte arrays or armor streams into packets,
 * and writes packet lists back as tagged, length-prefixed bytes. CreatePacket is the factory both
 * readers share. The slice reader parses a whole buffer, joining partial-length chunks into one
 * body per packet. The stream reader handles one packet per call and can leave the rest of a
 * streamed body in the reader. The writers pick new- or old-format headers per packet.
 */
using System.Text;

namespace PgpPackets {
  // Creates PGP packets from their tags, parses them from data and writes them back.

  internal sealed class PacketCodec {
    /// <summary>
    /// Only values 1 to 19 from GetPacketTagLength give a packet; others return null, which both
    /// readers turn into 107. Values 15 and 16 fall to a plain PgpPacketBase carrying that tag.
    /// </summary>
    public static PgpPacketBase CreatePacket(byte tag) {

      bool newFormat = ArmorUtil.Ey(tag, 6);
      int t = ArmorUtil.GetPacketTagLength(tag);

      if (t <= 0 || t >= 20) return null;

      PgpPacketBase packet = null;

      switch (t) {
        case 1:
          packet = new PublicKeyEncryptedSessionPacket();
          break;

        case 11:
          packet = new LiteralDataPacket();
          break;

        case 8:
          packet = new CompressedDataPacket();
          break;

        case 3:
          packet = new SymmetricKeyEncryptedSessionKeyPacket();
          break;

        case 4:
          packet = new OnePassSignaturePacket();
          break;

        case 9:
          packet = new SymmetricDataPacket();
          break;

        case 18:
          packet = new IntegrityProtectedDataPacket();
          break;

        case 5:
          packet = new SecretKeyPacket();
          break;

        case 7:
          packet = new SecretSubkeyPacket();
          break;

        case 14:
          packet = new PublicSubkeyPacket();
          break;

        case 6:
          packet = new PublicKeyPacket();
          break;

        case 2:
          packet = new SignaturePacket();
          break;

        case 17:
          packet = new UserAttributePacket();
          break;

        case 12:
          packet = new TrustPacket();
          break;

        case 10:
          packet = new MarkerPacket();
          break;

        case 19:
          packet = new ModificationDetectionPacket();
          break;

        case 13:
          packet = new UserIdPacket();
          break;

        default:
          packet = new PgpPacketBase();
          packet.SetTag(t);
          break;
      }

      packet.SetNewFormat(newFormat);

      return packet;
    }

    public static bool IsEmptyPacket(PgpPacketBase packet) {
      return packet.GetLength() <= 0;
    }

    public static void ReadPackets(PacketList packets, byte[] data, int length) {
      ReadPacketsFromSlice(packets, data, 0, length);
    }

    /// <summary>
    /// Parses every packet in data from offset up to end; nothing is added when data is null or the
    /// Es check against end fails. Any header or length running past end throws 105.
    /// </summary>
    public static void ReadPacketsFromSlice(PacketList packets, byte[] data, int offset, int length) {
      // Parse each packet in the block and add it to the list.

      // Because (start + length) will be used in many places, it is calculated once as "end".
      int end = offset + length;

      if (data == null || ArmorUtil.Es(data) < end) return;

      ByteBuffer2 tmpData = new ByteBuffer2();
      byte[] header = new byte[5];

      while (offset < end) {
        tmpData.j();

        // The first byte is the tag.
        byte tag = data[offset++];

        bool hasTagBit = ArmorUtil.Ey(tag, 7);

        if (!hasTagBit)
          throw new PgpException(105, ArmorUtil.GetErrorMessage(105));

        // Create a packet of the specified type.
        PgpPacketBase packet = CreatePacket(tag);

        if (packet == null) {
          throw new PgpException(107, ArmorUtil.GetErrorMessage(107));
        }

        // One pass per body chunk: a new-format partial-length byte repeats the loop, and all
        // chunks collect in tmpData for a single Append.
        do {
          if (packet.IsNewFormat() && offset >= end)
            throw new PgpException(105, ArmorUtil.GetErrorMessage(105));

          // Old format keeps the length type in the tag, so the tag itself is fed to
          // ReadPacketLength.
          header[0] = packet.IsNewFormat() ? data[offset++] : tag;

          // With true, ReadPacketLength gives how many length bytes follow header[0]; with false,
          // after they are copied, the body length.
          int headerLength = PgpPacketBase.ReadPacketLength(header, packet.IsNewFormat(), true);
          // Rejects length headers that would overflow the 5-byte header array or run past the end
          // of the data. An old-format packet of indeterminate length (-1) has no length bytes.
          if ((headerLength < 0 && packet.IsNewFormat()) || headerLength >= header.Length || headerLength > end - offset)
            throw new PgpException(105, ArmorUtil.GetErrorMessage(105));

          int idx;
          // Get the remaining packet length.
          for (idx = 0; idx < headerLength; idx++) {
            header[idx + 1] = data[offset++];
          }

          int dataLength = PgpPacketBase.ReadPacketLength(header, packet.IsNewFormat(), false); // will be -1 for unknown length

          // An old-format packet of indeterminate length takes every byte up to end, so it must be
          // last in the slice.
          if (!packet.IsNewFormat() && dataLength < 0) {
            tmpData.P(StringUtil.s(data, offset, end - offset));
            offset = end;
          }
          else {
            // Example: with 40 bytes left and 50 declared, 105 is thrown instead of reading past
            // the slice.
            if (dataLength < 0 || dataLength > end - offset)
              throw new PgpException(105, ArmorUtil.GetErrorMessage(105));

            tmpData.P(StringUtil.s(data, offset, dataLength));

            // Move attention to new packet.
            offset += dataLength;
          }

          // If this packet has partial body length.
        } while (packet.IsNewFormat() && PgpPacketBase.IsPartialLengthByte(header[0]));

        packet.Append(tmpData.m(), tmpData.C());

        packets.Add(packet);
      }
    }

    // Parse one packet from the data source.
    public static void ReadPacketsFromStream(IArmorReader reader, PacketList packets) {
      // The packet is added before its body is read, so a later exception leaves it in the list
      // without a body. A first byte of 0 or a failed read adds nothing.
      PgpPacketBase packet = null;
      int hdrByte = 0;// -1 indicates that reading failed

      hdrByte = reader.ReadByte();

      if (hdrByte > 0) {
        byte[] hdrBytes = new byte[5];
        byte[] buffer = new byte[1024 * 128];

        bool needsDivide = false;

        ByteBuffer2 body = new ByteBuffer2();

        byte tag = (byte)(hdrByte & 0xFF);
        bool hasTagBit = ArmorUtil.Ey(tag, 7);

        if (!hasTagBit) throw new PgpException(105, ArmorUtil.GetErrorMessage(105));

        // Create packet by type.
        packet = CreatePacket(tag);
        if (packet == null) {
          throw new PgpException(107, ArmorUtil.GetErrorMessage(107));
        }

        packets.Add(packet);

        do {
          if (packet.IsNewFormat()) {
            // Read the first length byte.
            hdrByte = reader.ReadByte();
            if (hdrByte < 0) throw new PgpException(105, ArmorUtil.GetErrorMessage(105));

            hdrBytes[0] = (byte)hdrByte;
          }
          else {
            hdrBytes[0] = tag;
          }

          // Get header length.
          int hdrLen = PgpPacketBase.ReadPacketLength(hdrBytes, packet.IsNewFormat(), true);

          // Get raw data length from header.
          int l;
          for (l = 0; l < hdrLen; l++) {
            // read the remaining packet header bytes
            hdrByte = reader.ReadByte();
            if (hdrByte < 0) throw new PgpException(105, ArmorUtil.GetErrorMessage(105));


            hdrBytes[l + 1] = (byte)hdrByte;
          }

          int dataLen = PgpPacketBase.ReadPacketLength(hdrBytes, packet.IsNewFormat(), false);

          if (packet.IsPartialLength()) {

            // Packets with IsPartialLength must derive from CompressionStreamBase or this cast
            // throws. Only the start of the body is read here; the reader and a declared remaining
            // length are kept on the packet.
            CompressionStreamBase streamPacket = (CompressionStreamBase)packet;
            bool isLastFixedLengthPartialPacket = false;
            streamPacket.SetInputSource(reader);

            if (packet.IsNewFormat()) {
              isLastFixedLengthPartialPacket = PgpPacketBase.IsPartialLengthByte(hdrBytes[0]);
              streamPacket.SetPartialLength(isLastFixedLengthPartialPacket);
            }

            if (packet.GetTag() == 11) {
              LiteralDataPacket literalPacket = (LiteralDataPacket)packet;
              if (isLastFixedLengthPartialPacket) {

                int nConsumed = body.C();
                // read literal packet head
                if (nConsumed == 0) {
                  hdrByte = reader.ReadBytes(buffer, streamPacket.GetFormatVersion());
                  if (hdrByte != streamPacket.GetFormatVersion())
                    throw new PgpException(105, ArmorUtil.GetErrorMessage(105));
                  body.k(buffer, streamPacket.GetFormatVersion());
                }
                else {
                  hdrByte = 0;
                }

                int dataSize = literalPacket.GetHeaderLength(body.m());
                int restSize = streamPacket.GetFormatVersion() + dataSize;
                // Example: a 512-byte partial chunk with an 8-byte name gives restSize 2 + 12 = 14
                // and epd 498, so 498 is declared and only the 12 header bytes are read now. A
                // chunk shorter than restSize makes epd negative, and needsDivide keeps the loop
                // going.
                int epd = nConsumed + dataLen - restSize;
                if (epd < 0) {
                  needsDivide = true;
                  dataLen -= hdrByte;
                }
                else {
                  needsDivide = false;
                  streamPacket.SetDeclaredLength(epd);
                  dataLen = dataSize;
                }
              }
              else {
                hdrByte = reader.ReadBytes(buffer, streamPacket.GetFormatVersion());
                if (hdrByte < streamPacket.GetFormatVersion())
                  throw new PgpException(105, ArmorUtil.GetErrorMessage(105));

                // Example: dataLen 100 and an 8-byte name declare 100 - 2 - 12 = 86 bytes, then
                // read the 12 header bytes.
                streamPacket.SetDeclaredLength(dataLen - streamPacket.GetFormatVersion() - literalPacket.GetHeaderLength(buffer));
                dataLen = literalPacket.GetHeaderLength(buffer);
                body.k(buffer, streamPacket.GetFormatVersion());
              }
            }
            else {
              streamPacket.SetDeclaredLength(dataLen - streamPacket.GetFormatVersion());
              dataLen = streamPacket.GetFormatVersion();
            }

            while (dataLen > 0) {
              hdrByte = reader.ReadBytes(buffer,
                  (int)(dataLen != -1 && dataLen < (1024 * 128) ? dataLen : (1024 * 128)));
              if (hdrByte <= 0) {
                throw new PgpException(105, ArmorUtil.GetErrorMessage(105));
              }

              body.k(buffer, hdrByte);

              dataLen -= hdrByte;
            }
          }
          else {
            // Read all packages's head and data.
            while (dataLen > 0 || dataLen == -1) {
              // A declared length must be read in full or 105 is thrown; an unknown length (-1)
              // reads until the reader returns nothing.
              hdrByte = reader.ReadBytes(buffer,
                  (int)(dataLen != -1 && dataLen < (1024 * 128) ? dataLen : (1024 * 128)));
              if (hdrByte > 0) {
                body.k(buffer, hdrByte);

                if (dataLen != -1) dataLen -= hdrByte;
              }
              else {
                if (dataLen == -1) {
                  break;
                }

                throw new PgpException(105, ArmorUtil.GetErrorMessage(105));
              }
            }
          }

          // Continue while the packet is split or has a partial body length.
        } while (needsDivide || !packet.IsPartialLength() && packet.IsNewFormat() &&
                  PgpPacketBase.IsPartialLengthByte(hdrBytes[0]));

        packet.Append(body.m(), body.C());
      }
    }

    /////
    // This set of functions is used to encode PGP packets into a sequence of bytes.
    /////

    public static void WritePackets(PacketList packets, ByteBuffer2 output) {
      if (packets == null) return;

      WritePacketRange(packets, 0, packets.r(), output);
    }

    /// <summary>
    /// New format writes 0x80 | 0x40 | (tag &amp; 0x3F) then WriteHeaderLength; old format writes
    /// 0x80 | ((tag &amp; 0x0F) &lt;&lt; 2) plus a length type chosen by body size.
    /// </summary>
    public static void WritePacketRange(PacketList packets, int start, int end, ByteBuffer2 output) {
      ByteBuffer2 tmpData = new ByteBuffer2();

      // Generate packets.
      for (int i = start; (packets != null) && (i < end); i++) {
        PgpPacketBase packet = (PgpPacketBase)packets.W(i);

        // this is the tag octet
        int tmp = 0x80;

        tmpData.X(packet.GetBytes(), packet.GetLength());

        if (packet.IsNewFormat()) {
          tmp |= 0x40;
          tmp |= packet.GetTag() & 0x3F;

          output.j((byte)(tmp & 0xFF));

          PgpPacketBase.WriteHeaderLength(output, tmpData.C(), false);
        }
        else {
          int keyLengthOctets = 0;

          tmp |= ((packet.GetTag() & 0x0F) << 2);

          // Example: tag 2 with a 300-byte body exceeds 0xff, so the tag byte is 0x89 with two
          // length octets; 70000 bytes would use four.
          if (tmpData.C() > 0xffff) // 4-OctKeyLength
          {
            tmp |= 0x02;
            keyLengthOctets = 4;
          }
          else if (tmpData.C() > 0xff) // 2-OctKeyLength
          {
            tmp |= 0x01;
            keyLengthOctets = 2;
          }
          else {
            keyLengthOctets = 1;
          }

          output.j((byte)(tmp & 0xFF));

          ArmorUtil.n(output, (long)tmpData.C(), keyLengthOctets);
        }

        // Key data
        output.k(tmpData.m(), tmpData.C());
      }
    }
  }
}
