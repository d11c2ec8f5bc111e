/*
 * Models a certificate as a TbsCertificate, an algorithm and an IntegerValue signature, which are
 * encoded and decoded in that order.
 */
namespace PgpPackets {
  internal sealed class Certificate : AsnValue {
    internal TbsCertificate Tbs = new TbsCertificate();
    internal Asn1Algorithm SignatureAlgorithm = new Asn1Algorithm();
    internal IntegerValue Signature = new IntegerValue();

    /// <summary>
    /// When this is set, Encode passes these bytes to q and skips all three fields, so later edits
    /// to Tbs or Signature have no effect on the output.
    /// </summary>
    internal byte[] EncodedBytes = null;

    public Certificate() {
      G = 48;
    }

    public override void Encode(Asn1Builder output) {
      if (this.EncodedBytes != null) {
        output.q(this.EncodedBytes);
        return;
      }
      Asn1Builder body = new Asn1Builder();
      Tbs.Encode(body);
      SignatureAlgorithm.Encode(body);
      this.Signature.Encode(body);
      body.t(G);
      output.D(body.eh());
    }

    /// <summary>
    /// DecodeBody itself does not set EncodedBytes. It walks Tbs, SignatureAlgorithm and Signature
    /// in order and returns early on the first false asn.
    /// </summary>
    protected internal override int DecodeBody(byte[] data, int offset) {
      offset = Tbs.Decode(data, offset);
      if (Tbs.asn == false) return offset;
      offset = SignatureAlgorithm.Decode(data, offset);
      if (SignatureAlgorithm.asn == false) return offset;
      offset = Signature.Decode(data, offset);
      if (Signature.asn == false) {
        return offset;
      }
      return j(data, offset);
    }
  }
}
