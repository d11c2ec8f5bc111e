/*
 * Holds a version, an embedded Certificate and implicitly tagged attributes, written in that order
 * into a separate builder.
 */
namespace PgpPackets
{
  internal sealed class ExtendedCertificateInfo : AsnValue {
    internal Asn1Number Version = new Asn1Number();
    internal Certificate Cert = new Certificate();
    internal Asn1ImplicitTagged Attributes = new Asn1ImplicitTagged();

    public ExtendedCertificateInfo() {
      G = 48;
    }

    public override void Encode(Asn1Builder output) {
      Asn1Builder body = new Asn1Builder();
      this.Version.Encode(body);
      // If Cert carries EncodedBytes, those bytes are emitted in place of its fields.
      Cert.Encode(body);

      Attributes.Encode(body);
      body.t(G);
      output.D(body.eh());
    }

    /// <summary>
    /// Attributes is always decoded here, with no presence probe, and a false asn from it stops
    /// decoding before j.
    /// </summary>
    protected internal override int DecodeBody(byte[] data, int offset) {
      offset = Version.Decode(data, offset);
      if (Version.asn == false) return offset;
      offset = Cert.Decode(data, offset);
      if (Cert.asn == false) return offset;
      offset = Attributes.Decode(data, offset);
      if (Attributes.asn == false) return offset;
      return j(data, offset);
    }
  }
}
