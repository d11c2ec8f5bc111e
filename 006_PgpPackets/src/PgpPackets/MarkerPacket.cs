/*
 * Bodyless marker packet with tag 10; only the tag is set.
 */
namespace PgpPackets {
  internal sealed class MarkerPacket : PgpPacketBase {
    public MarkerPacket() {
      this.SetTag(10);
    }
  }
}
