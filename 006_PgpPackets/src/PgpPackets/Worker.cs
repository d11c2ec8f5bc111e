/*
 * Defines an internal KeyBase subclass carrying an index, a pending PacketList and a ByteBuffer2
 * journal.
 */
using System;
using System.Security;
using nsoftware.MeltaBex;

namespace PgpPackets {
/**
 * Used internally.
 **/

internal sealed class Worker : KeyBase
{
  public int Index;
  public PacketList Pending = new PacketList();
  public ByteBuffer2 Journal = new ByteBuffer2();
  public Worker()
  {
    // Index is reset to zero; Pending and Journal already get new instances from their field
    // initializers.
    this.Index = 0;
  }
}
}
