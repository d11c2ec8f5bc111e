/*
 * Holds a fixed run of nine leading fields, an Asn1Number followed by eight DsaPublicKeyValue
 * items, then an optional Asn1TaggedSet of attributes. Decoding walks the nine items in order and
 * stops at the first whose asn stays false. After that it decides once whether Attributes is
 * present by comparing the next value m returns with 0x30. Presence is stored through Attributes.n
 * and read back through Attributes.t on both encode and decode.
 */
namespace PgpPackets
{
  internal sealed class CertificateRequestInfo : AsnValue {
    internal Asn1Number FirstItem = new Asn1Number();
    internal DsaPublicKeyValue SecondItem = new DsaPublicKeyValue();
    internal DsaPublicKeyValue ThirdItem = new DsaPublicKeyValue();
    internal DsaPublicKeyValue FourthItem = new DsaPublicKeyValue();
    internal DsaPublicKeyValue FifthItem = new DsaPublicKeyValue();
    internal DsaPublicKeyValue SixthItem = new DsaPublicKeyValue();
    internal DsaPublicKeyValue SeventhItem = new DsaPublicKeyValue();
    internal DsaPublicKeyValue EighthItem = new DsaPublicKeyValue();
    internal DsaPublicKeyValue NinthItem = new DsaPublicKeyValue();
    internal Asn1TaggedSet Attributes = new Asn1TaggedSet();

    /// <summary>
    /// Ensures CheckAttributes runs at most once per instance, so later DecodeBody calls reuse the
    /// first decision.
    /// </summary>
    private bool attributesChecked = false;
    public CertificateRequestInfo() {
      G = 48;
    }

    public override void Encode(Asn1Builder output) {
      Asn1Builder body = new Asn1Builder();
      FirstItem.Encode(body);
      SecondItem.Encode(body);
      ThirdItem.Encode(body);
      FourthItem.Encode(body);
      FifthItem.Encode(body);
      SixthItem.Encode(body);
      SeventhItem.Encode(body);
      EighthItem.Encode(body);
      NinthItem.Encode(body);
      // Attributes is written only when t is true, and each such write calls D with 0xA0 just
      // before Encode.
      if (Attributes.t()) {
        Attributes.D(0xA0);
        Attributes.Encode(body);
      }
      body.t(G);
      output.D(body.eh());
    }

    protected internal override int DecodeBody(byte[] data, int offset) {
      offset = FirstItem.Decode(data, offset);
      if (FirstItem.asn == false) return offset;
      offset = SecondItem.Decode(data, offset);
      if (SecondItem.asn == false) return offset;
      offset = ThirdItem.Decode(data, offset);
      if (ThirdItem.asn == false) return offset;
      offset = FourthItem.Decode(data, offset);
      if (FourthItem.asn == false) return offset;
      offset = FifthItem.Decode(data, offset);
      if (FifthItem.asn == false) return offset;
      offset = SixthItem.Decode(data, offset);
      if (SixthItem.asn == false) return offset;
      offset = SeventhItem.Decode(data, offset);
      if (SeventhItem.asn == false) return offset;
      offset = EighthItem.Decode(data, offset);
      if (EighthItem.asn == false) return offset;
      offset = NinthItem.Decode(data, offset);
      if (NinthItem.asn == false) return offset;
      if (attributesChecked == false) {
        // If the nine items end exactly at the end of data, the probe is skipped and
        // attributesChecked stays false, so a later call can still probe.
        if (offset >= data.Length) return j(data, offset);
        CheckAttributes(data, offset);
      }
      if (Attributes.t()) {
        offset = Attributes.Decode(data, offset);
      }
      return j(data, offset);
    }
    private void CheckAttributes(byte[] data, int offset) {
      // Only 0x30 turns Attributes on. Any other value leaves its setting untouched, and the
      // constructor does not change that setting either.
      if (m(data, offset) == 0x30) { // 48
        Attributes.n(true);
      }
      attributesChecked = true;
    }    
  }
}
