/*
 * Declares a sealed Asn1Algorithm subtype with no added members or behavior.
 */
namespace PgpPackets {
  internal sealed class SignatureAlgorithm : Asn1Algorithm {
    public SignatureAlgorithm() {
    }
  }
}
