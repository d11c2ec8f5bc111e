/*
 * Wraps an ExtendedCertificateInfo, a SignatureAlgorithm and an IntegerValue signature. Encode
 * writes all three in that order into a separate builder before passing the result to output.
 */
namespace PgpPackets
{
  internal sealed class ExtendedCertificate : AsnValue {
    internal ExtendedCertificateInfo Info = new ExtendedCertificateInfo();
    internal SignatureAlgorithm SigAlgorithm = new SignatureAlgorithm();
    internal IntegerValue Signature = new IntegerValue();

    public ExtendedCertificate() {
      G = 48;
    }

    public override void Encode(Asn1Builder output) {
      Asn1Builder body = new Asn1Builder();
      Info.Encode(body);
      SigAlgorithm.Encode(body);
      Signature.Encode(body);
      body.t(G);
      output.D(body.eh());
    }

    /// <summary>
    /// Each part is decoded from where the last one ended. The first part whose asn stays false
    /// stops decoding and returns its offset; j runs only after all three succeed.
    /// </summary>
    protected internal override int DecodeBody(byte[] data, int offset) {
      offset = Info.Decode(data, offset);
      if (Info.asn == false) return offset;
      offset = SigAlgorithm.Decode(data, offset);
      if (SigAlgorithm.asn == false) return offset;
      offset = Signature.Decode(data, offset);
      if (Signature.asn == false) return offset;
      return j(data, offset);
    }
  }
}
