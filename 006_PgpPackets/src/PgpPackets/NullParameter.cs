/*
 * Declares a sealed Asn1Primitive subtype that adds no members or behavior.
 */
namespace PgpPackets {
  internal sealed class NullParameter : Asn1Primitive {
    public NullParameter() {
    }
  }
}
