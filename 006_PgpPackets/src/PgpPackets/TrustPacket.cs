/*
 * Trust packet, tag 12, whose value is stored as bytes.
 */
namespace PgpPackets {

  internal sealed class TrustPacket : ValuePacket {
    public TrustPacket() {
      Configure(12, 4);
    }
  }
}
