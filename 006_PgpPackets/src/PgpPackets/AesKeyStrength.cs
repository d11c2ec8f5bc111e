/*
 * Maps an AES strength level to sizes. Level 1, 2 or 3 gives a 16-, 24- or 32-byte key and a salt
 * half that long, and any other level throws IOException.
 */
using System.IO;
using System.Security.Cryptography;

namespace PgpPackets {
internal sealed class AesKeyStrength {
  private int keyLength = 0;
  private int saltLength = 0;

  public int GetKeyLength() {
    return keyLength;
  }

  
  public AesKeyStrength(int level) {
    if (level == 3) {
      keyLength = 32;
    }
    else if (level == 2) {
      keyLength = 24;
    }
    else if (level == 1) {
      keyLength = 16;
    }
    else {
      throw new IOException("Unknown level of AES encryption strength.");
    }

    this.saltLength = keyLength / 2;
  }

  public int GetSaltLength() {
    return this.saltLength;
  }

}
}
