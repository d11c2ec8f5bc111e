/*
 * Applies AES counter mode to byte buffers in place. The constructor builds an encryptor from the
 * key and starts a 16-byte counter at 1. GenerateKeyStream encrypts the counter and then advances
 * it, and TransformData XORs one keystream block into each 16-byte data block. The same call
 * encrypts or decrypts, and the counter only moves forward.
 */
using System;
using System.IO;
using System.Security.Cryptography;

namespace PgpPackets {
internal sealed class AesCtrTransform {
  internal SymmetricAlgorithm aesAlgorithm = null;

  internal ICryptoTransform encryptor = null;

  internal byte[] counter = new byte[16];

  internal int blockSize = 16;

  public int GetBlockSize() {
    return blockSize;
  }

  /// <summary>
  /// Little-endian: byte 0 rises first, and a carry reaches the next byte only when a byte wraps to
  /// 0.
  /// </summary>
  private void IncrementCounter() {
    for(int i = 0; i < counter.Length; i++) {
	  counter[i] = (byte)((counter[i] + 1) & 0xff);
	  if(counter[i] != 0) {
		return;
	  }
    }
  }

  public byte[] GenerateKeyStream() {
	byte[] keyStream = new byte[counter.Length];
	encryptor.TransformBlock(counter, 0, 16, keyStream, 0);
	
	IncrementCounter();
	
	return keyStream;
  }

  public void TransformData(byte[] data) {
	TransformData(data, 0, data.Length);
  }

  public void TransformData(byte[] data, int offset, int count) {
	if(count % blockSize != 0) throw new IOException("EncryptData: Block size mismatch.");

	try {
	  while(count > 0) {
		byte[] keyStream = this.GenerateKeyStream();

		for(int i = 0; i < keyStream.Length; i++) {
		  data[offset + i] ^= keyStream[i];
		}

		offset += blockSize;
		count -= blockSize;
	  }
	}
	catch(Exception) { throw new IOException("EncryptData: Unable to encrypt data."); }
  }


  public AesCtrTransform(byte[] key) {
	this.aesAlgorithm = CryptoHelper.t("aes");

	CryptoHelper.P(this.aesAlgorithm, CipherMode.ECB);

	encryptor = this.aesAlgorithm.CreateEncryptor(key, new byte[blockSize]);
	
	for(int i = 1; i < counter.Length; i++) counter[i] = 0;
	counter[0] = 1;
  }
}
}
