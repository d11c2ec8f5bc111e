/*
 * Declares a sealed Asn1Algorithm subtype with no added members or behavior.
 */
namespace PgpPackets {
  internal sealed class DigestAlgorithmIdentifier : Asn1Algorithm {
    public DigestAlgorithmIdentifier() {
    }
  }
}
