/*
 * A set of CertificateChoice elements. CreateElement supplies a new CertificateChoice for each
 * decoded item, and Encode writes every element into one separate builder.
 */
namespace PgpPackets {
  internal sealed class CertificateSet : Asn1SetOf { // ExtendedCertificatesAndCertificates
    public CertificateSet() {
      G = 49;
    }

    public override void Encode(Asn1Builder output) {
      Asn1Builder body = new Asn1Builder();
      // Elements are encoded in list order, and one that is not an AsnValue aborts the encode with
      // PgpException 222.
      for (int i = 0; i < S.r(); i++) {
        if (!(S.W(i) is AsnValue)) throw new PgpException(222, "Type validation error in ExtendedCertificatesAndCertificates.");
        ((CertificateChoice) S.W(i)).Encode(body);
      }
      body.t(G);
      output.D(body.eh());
    }

    protected internal override AsnValue CreateElement() {
      return new CertificateChoice();
    }
  }
}
