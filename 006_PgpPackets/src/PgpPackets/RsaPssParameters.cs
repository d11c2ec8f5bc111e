/*
 * Holds a hash algorithm, a mask generation algorithm, a salt length and a trailer value. The
 * defaults are SHA1, MGF1 with SHA1, a SaltLength r of 20 and a TrailerField r of 1. Decoding
 * reads each of four optional wrappers, keyed 160 to 163, only when m returns that value. Encode
 * leaves out the hash and mask-generation wrappers when they keep the SHA1 default, but always
 * writes the other two.
 */
namespace PgpPackets {
  internal sealed class RsaPssParameters : AsnValue {
    internal DigestAlgorithmIdentifier HashAlgorithm = new DigestAlgorithmIdentifier();
    internal MaskGenAlgorithm MaskGen = new MaskGenAlgorithm();
    internal Asn1IntegerValue SaltLength = new Asn1IntegerValue();
    internal Asn1IntegerValue TrailerField = new Asn1IntegerValue();

    public RsaPssParameters() {
      this.HashAlgorithm.S.C = "1.3.14.3.2.26"; // SHA1
      this.HashAlgorithm.l.n(false);
      SaltLength.r = 20;
      this.TrailerField.r = 1;
      G = 48;
    }

    protected internal override int DecodeBody(byte[] data, int offset) {
      AsnValue element;
      // Each wrapper is decoded as a plain AsnValue, and its s is handed to the matching field's
      // j. The checks run in the fixed order 160, 161, 162, 163, so a wrapper that appears out of
      // that order is not read.
      if (m(data, offset) == 160) {
        element = new AsnValue();
        element.D(160);
        offset = element.Decode(data, offset);
        HashAlgorithm.j(element.s);
      }
      if (m(data, offset) == 161) {
        element = new AsnValue();
        element.D(161);
        offset = element.Decode(data, offset);
        MaskGen.j(element.s);
      }
      if (m(data, offset) == 162) {
        element = new AsnValue();
        element.D(162);
        offset = element.Decode(data, offset);
        SaltLength.j(element.s);
      }
      if (m(data, offset) == 163) {
        element = new AsnValue();
        element.D(163);
        offset = element.Decode(data, offset);
        TrailerField.j(element.s);
      }
      // asn is set to true whichever wrappers were present, so an empty body leaves every field at
      // its constructor default.
      asn = true;
      return offset;
    }

    public override void Encode(Asn1Builder output) {
      Asn1Builder body = new Asn1Builder();
      Asn1Builder item;
      // A hash OID equal to SHA1 counts as the default and is not written. Any other OID is
      // encoded into its own builder, which gets t(160) before being added to body.
      if (this.HashAlgorithm != null
          && !(this.HashAlgorithm.S.C.Equals("1.3.14.3.2.26"))) {
        item = new Asn1Builder();
        this.HashAlgorithm.Encode(item);
        item.t(160);
        body.D(item.eh());
      }
      if ((MaskGen != null && MaskGen.HashAlgorithm != null)
          && !MaskGen.HashAlgorithm.S.C.Equals("1.3.14.3.2.26")) {
        item = new Asn1Builder();
        MaskGen.Encode(item);
        item.t(161);
        body.D(item.eh());
      }
      // The salt length and trailer are written every time, even at their defaults of 20 and 1.
      item = new Asn1Builder();
      SaltLength.Encode(item);
      item.t(162);
      body.D(item.eh());
      item = new Asn1Builder();
      this.TrailerField.Encode(item);
      item.t(163);
      body.D(item.eh());
      body.t(G);
      output.D(body.eh());
    }
  }
}
