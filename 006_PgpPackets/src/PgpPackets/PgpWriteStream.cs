/*
 * Collects written bytes in pending and passes them to a PacketChannel through channel.Bl, behind
 * a write-only stream that ContentStream wraps. Write appends and flushes once pending.C() reaches
 * 131072. Flush sends only when something is held, and Close flushes and then calls channel.Bl one
 * last time.
 */
namespace PgpPackets {
using System.IO;
using System.Security;
using System.Security.Cryptography;

using System.Windows.Forms;

using nsoftware.MeltaBex;

    // output.
    internal sealed class PgpWriteStream : ContentStream {
      public PgpWriteStream(PacketChannel channel) : base(new BufferedPushStream(channel)) {
      }

    }

    internal sealed class BufferedPushStream : System.IO.Stream {
      public override void Write(byte[] buffer, int offset, int count)
      {
        pending.k(StringUtil.s(buffer, offset, count), count);
        // Small writes build up until the threshold, so channel.Bl is not called for each Write.
        if (pending.C() >= 131072) {
          Flush();    // flush buffer.
        }
      }

    public override void Flush() {
      // Flush this buffer to the next one up...
      if (pending.C() > 0) {
        channel.Bl(pending);
        pending.j();
      }
    }

    public override void Close() {
      Flush();
      // The last channel.Bl call is made even when nothing was buffered, and it comes after
      // pending.j().
      pending.j();
      channel.Bl(pending);      // and close cause teh client won't (but really should.)
    }

    // Stubs.
    public override int Read(byte[] buffer, int offset, int count) {
      // Read throws, matching CanRead returning false.
      throw (new PgpException(508, "Not implemented"));
    }

    public override long Seek(long offset, System.IO.SeekOrigin origin) {
      throw (new PgpException(508, "Not implemented"));
    }

    public override void SetLength(long value) {
      throw (new PgpException(508, "Not implemented"));
    }

    public override bool CanRead {
      get { return false; }
    }

    public override bool CanSeek {
      get { return false; }
    }

    public override bool CanWrite {
      get { return true; }
    }

    public override long Length {
      get { return 0; }
    }

    public override long Position {
      get { return 0; }
      set { }
    }

      internal BufferedPushStream(PacketChannel channel) {
        this.channel = channel;
      }

      private PacketChannel channel;
      private ByteBuffer2 pending = new ByteBuffer2();
    }
}
