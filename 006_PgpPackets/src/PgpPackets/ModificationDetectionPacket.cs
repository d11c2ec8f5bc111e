/*
 * Modification detection packet, tag 19, holding its value as bytes.
 */
namespace PgpPackets {
  internal sealed class ModificationDetectionPacket : ValuePacket {
    public ModificationDetectionPacket() {
      Configure(19, 4);
    }
  }
}
