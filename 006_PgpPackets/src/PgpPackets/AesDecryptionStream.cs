/*
 * Decrypts and authenticates an AES-encrypted payload read from another ContentStream. The
 * constructor reads the salt and the 2-byte password check, takes keys from the KeyMaterialCache
 * and rejects a wrong password. Read and ReadByte then go through FillBuffer. FillBuffer reads
 * ciphertext, adds it to the keyed hash, checks the 10-byte trailing code on the last chunk and
 * decrypts in place.
 */
using System;
using System.IO;
using System.Security.Cryptography;

namespace PgpPackets {
internal sealed class AesDecryptionStream : ContentStream {
  internal ContentStream baseStream;


  internal byte[] salt = null;

  internal byte[] passwordVerifier = new byte[2];

  internal byte[] encryptionKey = null;

  internal byte[] authKey = null;

  internal AesCtrTransform ctrCipher = null;

  internal AesKeyStrength keyParams = null;

  

  internal byte[] buffer = new byte[16000];

  internal int bufferPos = 0;

  internal int bufferEnd = 0;
  internal bool atEnd = false;

  /// <summary>
  /// Total length including the 10-byte footer, so the payload ends at streamEnd - 10.
  /// </summary>
  internal long streamEnd = 0; 

  internal long position = 0; 

  internal byte[] authCode = null;

  internal KeyedHashAlgorithm hmac = null;

  private int RoundUp(int value, int multiple) {
    return (value + (multiple - 1)) / multiple * multiple;
  }


  /// <summary>
  /// Returns how many bytes are ready at bufferPos, up to wanted, or -1 once the payload is
  /// exhausted. Reads are 1024 bytes, or more rounded up to the block size for big requests, and
  /// stop before the footer. For example, streamEnd 500, position 18 and nothing buffered give
  /// toRead 500 - 10 - 18 = 472, marked as the last chunk.
  /// </summary>
  private int FillBuffer(int wanted) { 
	// A fully consumed buffer restarts at 0, and its 16000-byte length is a whole number of
	// 16-byte blocks.
	if(this.bufferPos == buffer.Length) {
	  this.bufferPos = 0;
	  bufferEnd = 0;
	}

	int start = bufferEnd; 
	int available = bufferEnd - this.bufferPos; 

	if(available >= wanted) return wanted; 
	
	if(atEnd) {
	  if(available > 0) { return available; }
	  return -1; 
	}

	
	int toRead = 0; 
	bool lastChunk = false; 

	if(bufferEnd < buffer.Length) {
	  toRead = 1024;

	  if(wanted > toRead + available) toRead = RoundUp(wanted - available, ctrCipher.GetBlockSize());
	  if(toRead > buffer.Length - bufferEnd) toRead = buffer.Length - bufferEnd;

	  if(position + available + 10L + toRead >= streamEnd) {
		toRead = (int)(streamEnd - available - 10L - position);
		lastChunk = true;
	  }
	}


	while(toRead > 0) {
	  int read = baseStream.Read(buffer, bufferEnd, toRead);
	  if(read == -1) throw new IOException("Unexpected EOF; AES footer not found.");
	  
	  toRead -= read;
	  bufferEnd += read;
	}
	

	int decryptLength = bufferEnd - start;
	if(lastChunk) {
	  atEnd = true;
	  // The final partial block is XORed as a full block, so 472 becomes 480.
	  decryptLength = RoundUp(decryptLength, ctrCipher.GetBlockSize());

	  for(int m = 0; m < 10; m++) {
		int value = baseStream.ReadByte();
		if(value == -1) throw new IOException("Unexpected end of AES data: could not read footer.");

		this.authCode[m] = (byte)value;
	  }
	}




	
	try {
	  // The MAC covers ciphertext, so it must run before the in-place decryption below.
	  hmac.TransformBlock(buffer, start, bufferEnd - start, buffer, start);

	  if(lastChunk) {
		hmac.TransformFinalBlock(ClientConstants.zh, 0, 0);
		byte[] mac = CryptoHelper.p(hmac);
		// Only the first 10 bytes of the computed value are compared.
		for(int m = 0; m < this.authCode.Length; m++) {
		  if(this.authCode[m] != mac[m]) throw new IOException("Authentication code mismatch in AES block.");
		}
	  }
	}
	catch(Exception ex) {
	  throw new IOException(PgpException.b(ex));
	}

	ctrCipher.TransformData(buffer, start, decryptLength);

	
	available = bufferEnd - this.bufferPos;
	if(available >= wanted) return wanted;
	return available;
  }



  public override int ReadByte() {
	if(FillBuffer(1) == -1) return -1; 
	// Every byte before the footer has already been returned.
	if(position + 10L == streamEnd) return -1; 
	position++;
	return buffer[this.bufferPos++];
  }

  public override int Read(byte[] dest, int offset, int count) {
	if(count == 0) return 0;


	int available = FillBuffer(count);
	if(available == -1) return -1;

	ArrayUtil.u(buffer, this.bufferPos, dest, offset, available);
	this.bufferPos += available;
	position += available;
	return available;
  }



  public AesDecryptionStream(ContentStream input, byte[] password, int strength, long length, KeyMaterialCache cache) {
	try {
	  baseStream = input;

	  this.authCode = new byte[10];

	  this.keyParams = new AesKeyStrength(strength);

	  this.salt = new byte[this.keyParams.GetSaltLength()];
	  input.Read(this.salt, 0, this.keyParams.GetSaltLength());
	  input.Read(passwordVerifier, 0, 2);	  

	  cache.DeriveKeys(password, this.salt, this.keyParams);

	  encryptionKey = cache.GetEncryptionKey();
	  authKey = cache.GetAuthKey();
	  byte[] verifier = cache.GetPasswordVerifier();

	  if(!StringUtil.a(verifier, passwordVerifier)) throw new PgpException(105, "The password is missing or incorrect.");

	  ctrCipher = new AesCtrTransform(encryptionKey);

	  hmac = CryptoHelper.L("hmacsha1");
	  CryptoHelper.U(hmac, authKey);
	  hmac.Initialize();
	}
	catch(CryptographicException) { throw new PgpException(199, "Error creating keys.");
	}

	streamEnd = length;
	// The salt and check bytes already read count toward the position.
	position = this.salt.Length + 2;
  }
}
}
