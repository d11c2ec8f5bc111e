/*
 * An Asn1Algorithm preset to MGF1 with SHA1. The constructor links HashAlgorithm through l before
 * setting its OID.
 */
namespace PgpPackets {
  internal sealed class MaskGenAlgorithm : Asn1Algorithm {
    internal DigestAlgorithmIdentifier HashAlgorithm = new DigestAlgorithmIdentifier();

    public MaskGenAlgorithm() {
      S.C = "1.2.840.113549.1.1.8"; // MGF1
      this.l = HashAlgorithm;
      HashAlgorithm.l.n(false);
      HashAlgorithm.S.C = "1.3.14.3.2.26"; // SHA1
    }
  }
}
