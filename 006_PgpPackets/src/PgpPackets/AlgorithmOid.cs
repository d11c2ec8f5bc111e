/*
 * Declares a sealed Asn1Algorithm subtype with no added members or behavior.
 */
namespace PgpPackets {
  internal sealed class AlgorithmOid : Asn1Algorithm {
    public AlgorithmOid() {
    }
  }
}
