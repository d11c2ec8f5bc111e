/*
 * Pairs an Asn1Number Issuer with an Asn1Element serial number. Both are encoded in that order
 * into a separate builder and decoded in the same order.
 */
namespace PgpPackets {
  internal sealed class IssuerAndSerialNumber : AsnValue {
    internal Asn1Number Issuer = new Asn1Number();
    internal Asn1Element SerialNumber = new Asn1Element(); // serialNumber Integer

    public IssuerAndSerialNumber() {
      G = 48;
    }

    public override void Encode(Asn1Builder output) {
      Asn1Builder body = new Asn1Builder();
      this.Issuer.Encode(body);
      SerialNumber.Encode(body);
      body.t(G);
      output.D(body.eh());
    }

    /// <summary>
    /// Decoding returns as soon as a part leaves asn false, and j is reached only after both parts
    /// succeed.
    /// </summary>
    protected internal override int DecodeBody(byte[] data, int offset) {
      offset = this.Issuer.Decode(data, offset);
      if (this.Issuer.asn == false) return offset;
      offset = SerialNumber.Decode(data, offset);
      if (SerialNumber.asn == false) return offset;
      return j(data, offset);
    }
  }
}
