/*
 * Holds an encryption key, an authentication key and a 2-byte password check made by a
 * Pbkdf2KeyGenerator run with 1000 iterations. It keeps them when asked again for the same
 * password, salt and key length, and the getters return the latest derivation.
 */
namespace PgpPackets {
internal sealed class KeyMaterialCache {
  internal byte[] encryptionKey = null;

  internal byte[] authKey = null;

  internal byte[] passwordVerifier = null;

  internal int keyLength = 0;

  internal byte[] salt = new byte[0];

  internal byte[] lastPassword = new byte[0];

  internal bool reuseSalt = false;

  public byte[] GetEncryptionKey() {
	return encryptionKey;
  }


  public byte[] GetAuthKey() {
    return authKey;
  }

  public byte[] GetPasswordVerifier() {
    return this.passwordVerifier;
  }


  public byte[] GetSalt() {
	return salt;
  }

  public void DeriveKeys(byte[] password, byte[] newSalt, AesKeyStrength strength) {
	if(StringUtil.a(password, lastPassword)) {
	  if(StringUtil.a(newSalt, salt)) {
		if(this.keyLength == strength.GetKeyLength()) {
		  return;
		}
	  }
	  
	}


	Pbkdf2KeyGenerator generator = new Pbkdf2KeyGenerator(password, newSalt, 1000);

	int length = strength.GetKeyLength();
	// The output is split in order into key, authentication key and check bytes, so a 32-byte key
	// asks for 2 + 64 = 66 bytes.
	byte[] derived = generator.L(2 + 2 * length);
	encryptionKey = new byte[length];
	authKey = new byte[length];
	this.passwordVerifier = new byte[2];
	
	ArrayUtil.u(derived, 0, encryptionKey, 0, length);
	ArrayUtil.u(derived, length, authKey, 0, length);
	ArrayUtil.u(derived, length * 2, this.passwordVerifier, 0, 2);
	
	lastPassword = password;
	salt = newSalt;
	this.keyLength = strength.GetKeyLength();
  }


 public void SetReuseSalt(bool value) {
	reuseSalt = value;
  }

  public void DeriveKeysWithSalt(byte[] password, AesKeyStrength strength) {
	byte[] saltBytes = null;
	// The stored salt starts empty, so reuse applies only after a derivation at the same strength;
	// otherwise saltBytes comes from CryptoHelper.n.
	if(reuseSalt && (salt.Length == strength.GetSaltLength())) {
	  saltBytes = salt;
	}
	else {
	  saltBytes = CryptoHelper.n(strength.GetSaltLength());
	}
	DeriveKeys(password, saltBytes, strength);
  }

  public KeyMaterialCache() {}
}
}
