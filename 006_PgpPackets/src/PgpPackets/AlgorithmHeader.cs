/*
 * Declares a sealed Asn1Algorithm subtype that adds no members of its own.
 */
namespace PgpPackets {
  internal sealed class AlgorithmHeader : Asn1Algorithm { // AttType
    public AlgorithmHeader() {
    }
  }
}
