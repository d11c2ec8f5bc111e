/*
 * A set of DigestAlgorithmIdentifier values. Decoding creates each element through CreateElement,
 * and Encode writes them all in list order into one separate builder.
 */
namespace PgpPackets {
  internal sealed class DigestAlgorithmSet : Asn1SetOf { // DigestAlgorithmIdentifiers
    public DigestAlgorithmSet() {
      G = 49;
    }

    public override void Encode(Asn1Builder output) {
      Asn1Builder body = new Asn1Builder();
      for (int i = 0; i < S.r(); i++) {
        // An element of any other type aborts with PgpException 222 before anything reaches the
        // output.
        if (!(S.W(i) is DigestAlgorithmIdentifier)) throw new PgpException(222, "Type validation error in DigestAlgorithmIdentifiers.");
        ((DigestAlgorithmIdentifier) S.W(i)).Encode(body);
      }
      body.t(G);
      output.D(body.eh());
    }

    protected internal override AsnValue CreateElement() {
      return new DigestAlgorithmIdentifier();
    }
  }
}
