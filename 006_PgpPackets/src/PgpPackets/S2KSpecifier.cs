/*
 * Holds OpenPGP string-to-key parameters and turns a passphrase into key bytes with them.
 * ReadHeader parses the type, hash id, salt and count from bytes, and WriteHeader emits the same
 * fields in the same order. DeriveKey hashes the salt and passphrase up to the wanted bit length,
 * and ToString describes the fields. Which fields apply depends on s2kType: a salt for 1 or more,
 * and a count only for 3.
 */
namespace PgpPackets {
using System;

using System.Windows.Forms;

using nsoftware.MeltaBex;

    /*
     * S2K building blocks.  For saving to keyring, 3 and 65536 are the best choices...
     */
    internal sealed class S2KSpecifier : KeyBase {

      private int s2kType;
      private int hashAlgorithm;
      private ByteBuffer2 salt = new ByteBuffer2();
      private int encodedCount;

      // Set up a version for storing, with sane options.
      public S2KSpecifier() {
        s2kType = 3;
        hashAlgorithm = 2;  // SHA-1
        // This value decodes to (16 + 0) << (6 + 6) = 65536 bytes hashed per pass in DeriveKey.
        encodedCount = 96; // 6 << 4 + 0
        salt.j();
        ArmorUtil.o(salt, 8);
      }

      public int ReadHeader(byte[] data, int offset) {
        // Returns the number of bytes consumed: type 3 gives 1 + 1 + 8 + 1 = 11, and type 0 gives
        // 2. Each field's room is checked before it is read.
        int length = 1;

        if (data == null || data.Length <= offset) throw (new PgpException(105, ArmorUtil.GetErrorMessage(105)));
        s2kType = data[offset++] & 0xFF;
        if (s2kType >= 0) {
          if (data.Length <= offset) throw (new PgpException(105, ArmorUtil.GetErrorMessage(105)));
          length++;
          hashAlgorithm = data[offset++] & 0xFF;
        }

        if (s2kType >= 1) {
          if (data.Length - offset < 8) throw (new PgpException(105, ArmorUtil.GetErrorMessage(105)));
          length += 8;
          salt.X(StringUtil.s(data, offset, 8), 8);
          offset += 8;
        }

        if (s2kType == 3) {
          if (data.Length <= offset) throw (new PgpException(105, ArmorUtil.GetErrorMessage(105)));
          length++;
          encodedCount = data[offset] & 0xFF;
        }

        return length;
      }

      public void WriteHeader(ByteBuffer2 output) {
        output.j((byte) ((s2kType & 0xFF)));
        if (s2kType >= 0) {
          output.j((byte) ((hashAlgorithm & 0xFF)));
        }
        if (s2kType >= 1) {
          output.k(salt.m(), salt.C());
        }
        if (s2kType == 3) {
          output.j((byte) ((encodedCount & 0xFF)));
        }
      }

      public void DeriveKey(ByteBuffer2 output, String passphrase, int bits) {
        ByteBuffer2 input = new ByteBuffer2();
        if (s2kType >= 1) { input.LP(salt); }
        ArmorUtil.EU(input, passphrase);
        ByteBuffer2 digest = new ByteBuffer2();

        // Each pass hashes j zero bytes before the input, so pass 0 has no prefix and pass 1 has
        // one zero byte, which makes the passes differ. The loop stops once 8 * digest.C() reaches
        // bits.
        for (int j = 0; 8 * digest.C() < bits; j++) {
           byte[] prefix = new byte[j];
           System.Security.Cryptography.HashAlgorithm hash = ArmorUtil.o(hashAlgorithm);
           ArmorUtil.t(hash, prefix, j);
           ArmorUtil.t(hash, input.m(), input.C());
           if (s2kType == 3) {        //if the count is larger than the password+salt length, count again...
             // remaining is the decoded count minus the one copy of input already hashed. For
             // example, 65536 with 20 input bytes leaves 65516, which is hashed as 3275 whole
             // copies and then a 16-byte tail from the start of input.
             int remaining = ((16 + (encodedCount & 0x0F)) << ((encodedCount >> 4) + 6)) - input.C();
             while (remaining > 0) {
               ArmorUtil.D(hash, input.m(), 0, input.C() > remaining ? remaining : input.C());
               remaining -= input.C();
             }
           }
           ArmorUtil.h(hash, ArmorConstants.EmptyBytes, 0);   //finish up
           ArmorUtil.C(hash, digest);
        }
        // (bits + 7) / 8 rounds up, so 128 bits takes 16 bytes and 130 takes 17; any further
        // digest bytes are dropped.
        output.k(digest.m(), (bits + 7) / 8);
      }

      public override String ToString() {
        text.j();
        text.W("Type: ");

        // Types other than 0, 1 and 3 end here with a fixed message. That includes 2, which
        // ReadHeader still parses with a salt.
        if (s2kType==0)
          text.L("Simple S2K");
        else if (s2kType==1)
          text.L("Salted S2K");
        else if (s2kType == 3)
          text.L("Iterated and Salted S2K");
        else
          return "Unknown S2K!!!";

        if (s2kType >= 0) {
          text.L(", Hash: ");
          text.L(ArmorUtil.GetHashAlgorithmName(hashAlgorithm));
        }
        if (s2kType >= 1) {
          text.L(", Salt: ");
          ArmorUtil.L(salt.m(), salt.C(), text);
        }
        if (s2kType == 3) {
          text.L(", Count: ");
          text.f(encodedCount);
          text.L(", real is: ");
          text.f((16 + (encodedCount & 0x0F)) << ((encodedCount >> 4) + 6));
        }
        return text.r();
      }

      private ByteBuffer2 text = new ByteBuffer2();
    }

}
