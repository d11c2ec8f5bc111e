/*
 * Skips p bytes in DecodeBody without reading them and sets asn to true.
 */
namespace PgpPackets {
  internal sealed class SkippedElement : AsnValue {
    public SkippedElement() {
      G = 4;
    }

    protected internal override int DecodeBody(byte[] data, int offset) {
      asn = true;
      return offset + p;
    }
  }
}
