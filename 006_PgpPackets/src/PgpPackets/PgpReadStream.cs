/*
 * Presents packet data from a PacketChannel as a forward-only readable stream. PgpReadStream hands
 * a BufferedPullStream to ContentStream. Reads are served from the 131072-byte data array, and
 * RefillBuffer reloads it through pending and channel.BN. The fields position and available are
 * shared by ReadNextByte, Read and RefillBuffer. Writing, seeking and flushing throw PgpException.
 */
namespace PgpPackets {
using System.IO;
using System.Security;
using System.Security.Cryptography;

using System.Windows.Forms;

using nsoftware.MeltaBex;

    // input.
    internal sealed class PgpReadStream : ContentStream {
      public PgpReadStream(PacketChannel channel) : base(new BufferedPullStream(channel)) {
      }
    }

    internal sealed class BufferedPullStream : System.IO.Stream {
      public int ReadNextByte() {
        int value = -1;
        // Once every buffered byte is used, refill; if available is still zero after the refill,
        // the channel gave nothing and -1 is returned.
        if (position >= available) {
          RefillBuffer();
          if (available == 0) return value;
        }
        // The mask keeps a data byte in 0..255, so it can never equal the -1 end marker.
        value = data[position++] & 0xFF;
        return value;
      }

      public override int Read(byte[] buffer, int offset, int count) {
        // The first byte comes from ReadNextByte, so a call with nothing left returns -1 and
        // leaves buffer untouched.
        int i = ReadNextByte();
        if (i == -1) {
          return i;
        }
        buffer[offset] = (byte)i;
        i = 1;
        count--;
        int chunk;
        while (count > 0) {
          if (position >= available) {
            RefillBuffer();
            if (available == 0) return i;
          }
          // Copy the smaller of what is still wanted and what is left in data. For example, 10
          // wanted with 3 left copies 3, and the next pass refills.
          chunk = count < available - position ? count : available - position;
          ArmorUtil.w(data, position, buffer, i + offset, chunk);
          count -= chunk;
          position += chunk;
          i += chunk;
        }
        return i;
      }

      public int ComputeLength() {
        return 0;
      }

      // Stubs.
      public override void Flush() {
        throw (new PgpException(508, "Not implemented"));
      }

      public override long Seek(long offset, System.IO.SeekOrigin origin) {
        throw (new PgpException(508, "Not implemented"));
      }

      public override void SetLength(long value) {
        throw (new PgpException(508, "Not implemented"));
      }

      public override void Write(byte[] buffer, int offset, int count) {
        throw (new PgpException(508, "Not implemented"));
      }

      public override bool CanRead {
        get { return true; }
      }

      public override bool CanSeek {
        get { return false; }
      }

      public override bool CanWrite {
        get { return false; }
      }

      public override long Length {
        get { return ComputeLength(); }
      }

      public override long Position {
        get { return 0; }
        set { }
      }

      internal BufferedPullStream(PacketChannel channel) {
        position = 0;
        available = 0;
        this.channel = channel;
      }

      internal void RefillBuffer() {
        // Both counters are reset first, so an empty channel leaves available at zero, which both
        // readers take as end of data.
        position = 0;
        available = 0;
        // channel.BN is called only when pending.C() is zero or less; otherwise the data pending
        // already holds is used.
        if (pending.C() <= 0) {
          channel.BN(pending);
        }
        if (pending.C() > 0) {
          available = pending.C();
          // Capped at the length of data, so the copy cannot overrun the array.
          if (available >= 131072) {
            available = 131072;
          }
          ArmorUtil.w(pending.m(), 0, data, 0, available);
          pending.LW(available);
        }
      }

      private int position;
      private int available;
      private PacketChannel channel;
      private ByteBuffer2 pending = new ByteBuffer2();
      private byte[] data = new byte[131072];
    }
}
