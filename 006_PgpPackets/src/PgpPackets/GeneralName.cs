/*
 * Converts between a string Value and one of several name encodings, keyed by the low four bits of
 * G on encode and of m's result on decode. Decoding picks a child type from those bits, decodes
 * it, and turns its contents into text. Type 7 becomes dotted IPv4, one otherName identifier
 * becomes a zero-terminated string, and every other type goes through StringUtil.DS.
 */
namespace PgpPackets {
  internal sealed class GeneralName : AsnValue { // GeneralName (aka SubjectAltName)

    internal string Value = "";
    internal int NameType = 0;
    public GeneralName() {
      G = 160;
    }

    public override void Encode(Asn1Builder output) {
      Asn1Builder body = new Asn1Builder();
      body.t(G);
      // NameType mirrors the low four bits of G; for example, a G of 0x87 gives 7. The default G
      // of 160 gives 0, which is rejected below.
      NameType = G & 15;
      switch (((int) G) & 15) {
        case 0x01: // rfc822Name
        case 0x02: // dNSName
        case 0x06: // uniformResourceIdentifier [6]
          body.q(StringUtil.DQ(Value));
          break;
        case 0x07: // iPAddress [7]
          string[] parts = StringUtil.Q(Value, ".");
          if (parts.Length != 4) {
            throw new PgpException(Value + " not supported");
          }
          byte[] bytes = new byte [4];
          bytes[0] = (byte) (int.Parse(parts[0]) & 0xFF);
          bytes[1] = (byte) (int.Parse(parts[1]) & 0xFF);
          bytes[2] = (byte) (int.Parse(parts[2]) & 0xFF);
          bytes[3] = (byte) (int.Parse(parts[3]) & 0xFF);
          body.q(bytes);
          break;
        case 0x00: // otherName [0]
        case 0x08: // registeredID [8]
        // Encode rejects types 0, 8 and any other unlisted value, even though decoding accepts
        // type 0.
        default:
          throw new PgpException("SubjectAltName:" + G + " not supported.");
      }
      output.D(body.eh());
    }

    public override int Decode(byte[] data, int offset) {
      int start;
      AsnValue element = null;
      byte[] nameBytes;
      int tag, i;
      // When no bytes remain, the offset comes back unchanged and NameType and Value are left as
      // they were.
      if(offset >= data.Length) return offset;

      start = offset;
      tag = m(data, offset) & 15;
      NameType = tag;
      switch(tag) {
      case 0x00: // otherName
        element = new OtherName(); break;
      case 0x01: // rfc822Name
      case 0x02: // dNSName 
      case 0x06:
        element = new QM(); break;
      case 0x07: // iPAddress
        element = new Asn1Primitive(); break;
      default:
        throw new PgpException(446, "Error decoding.");
      }
      // G is rebuilt from the low bits with 0x80 set, so a decoded 0xA0 comes back as 0x80.
      G = (byte) (tag | 128);

      element.D(m(data, offset));
      offset = element.Decode(data, offset);
      // If the child does not reach asn true, start is returned, so the caller sees no progress.
      if (element.asn == false) return start;

      if (tag == 0x00 && ((OtherName) element).TypeId.C.Equals("1.3.6.1.4.1.311.20.2.3")) {
        nameBytes = ((OtherName) element).Value.o.s;
        // The scan stops at the first zero byte, so for the bytes 0x61 0x62 0x00 0x63 only the
        // first two become Value.
        for(i = 0; i < nameBytes.Length && nameBytes[i] != 0x00; i++);
        Value = StringUtil.E(nameBytes, 0, i);
      } else if (tag == 0x07) {
        if (element.s.Length != 4)
          throw new PgpException(446, "Error decoding.");
        Value = (element.s[0] & 0xFF) + "." + (element.s[1] & 0xFF) + "." + (element.s[2] & 0xFF) + "." + (element.s[3] & 0xFF);
      } else {
        Value = StringUtil.DS(element.s);
      }
      ask = element.ask;
      p = element.p;
      offset = j(data, offset);
      return offset;
    }
  }
}
