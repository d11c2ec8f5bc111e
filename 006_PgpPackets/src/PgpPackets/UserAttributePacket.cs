/*
 * User attribute packet, tag 17; adds only its tag.
 */
namespace PgpPackets {
  internal sealed class UserAttributePacket : PgpPacketBase {

    public UserAttributePacket() {
      this.SetTag(17);
    }
  }

}
