/*
 * Declares a sealed Asn1Primitive subtype that adds no members or behavior.
 */
namespace PgpPackets {
  internal sealed class EmptyValue : Asn1Primitive { // AttValue
    public EmptyValue() {
    }
  }
}
