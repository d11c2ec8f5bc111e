/*
 * Decodes RSA, DSA, EC and Edwards/Montgomery keys from several encodings into an
 * AsymmetricKeyStore: PKCS#8 (plain or password-protected), the "SSH2 ENCRYPTED PRIVATE" format,
 * OpenSSH public key text and blobs, openssh-key-v1 private keys, and PEM public and private keys.
 * Each decoder sets KeyFormat (1 RSA, 2 DSA, 3 EC, 4 Edwards/Montgomery) and fills only the
 * matching parameter group. Encrypted input is decrypted first, and the plaintext is then parsed
 * the same way as unencrypted input. DecodeEncryptedPkcs8 ends in DecodePrivateKeyDer,
 * DecodeSshPublicKeyText ends in DecodeSshPublicKeyBlob, and DecodePrivateKeyPem and
 * DecodePrivateKeyDer both end in ParsePrivateKeyAsn1. Failures surface as PgpException, with code
 * 271 for structure or algorithm problems and 280 for key content.
 */
namespace PgpPackets {
using System;

internal sealed partial class CertificateFactory {
public static void DecodeEncryptedPkcs8(AsymmetricKeyStore key, byte[] data, bool normalize, bool encrypted, String password) {
Asn1Builder asn = null;
String schemeOid;
Asn1Builder kdfParams;
String cipherName, kdfOid;
byte[] iv, salt;
int iterations;
String hashName;
Exception error;
try {
int keyType;
// The normalizing step runs only when the caller asks for it. It runs before both the encrypted
// and the plain paths.
if (normalize) data = EnsurePositiveEncoding(data);
if (encrypted) {
asn = new Asn1Builder(data);
// Child 1 of the outer element replaces data as the bytes to decrypt, while every algorithm
// parameter below is read from under child 0. So data no longer holds the whole structure from
// here on.
data = asn.K(0).x(1);
schemeOid = asn.K(0).K(0).eG();
// These defaults matter for PBES1 schemes, which never set iv, so a null IV reaches
// DecryptWithCipher.
kdfParams = null;
cipherName = "";
iv = null;
salt = null;
iterations = 0;
hashName = "";
// PBES2 nests a key-derivation algorithm and a cipher algorithm, each with its own parameters. The
// older schemes in the else branch carry the salt and iteration count directly.
if (schemeOid.Equals("1.2.840.113549.1.5.13")) {
kdfOid = asn.K(0).K(0).K(1).K(0).eG();
kdfParams = asn.K(0).K(0).K(1).K(0).K(1);
salt = kdfParams.eY();
iterations = kdfParams.L();
hashName = "hmacsha1";
try {
// The third KDF parameter is optional. If it is absent or cannot be read, the empty catch leaves
// the PRF as hmacsha1; only the HMAC-SHA256 OID switches it.
if (kdfParams.K(2).eG().Equals("1.2.840.113549.2.9")) hashName = "hmacsha256";
} catch (Exception) {}
Asn1Builder cipherParams;
cipherParams = asn.K(0).K(0).K(1).K(1);
cipherName = cipherParams.eG();
iv = cipherParams.eY();
// The OIDs are compared only after all fields have been extracted, so only PBKDF2 under PBES2 is
// accepted as key derivation.
if (!kdfOid.Equals("1.2.840.113549.1.5.12") || !schemeOid.Equals("1.2.840.113549.1.5.13")) {
throw new PgpException(271, "Failed to decode PKCS8 private key: Unsupported PBKDF or PBES2 algorithm.");
}
// Only three cipher OIDs map to cipher names. Any other OID is reported with its raw value in the
// message.
if (cipherName.Equals("1.2.840.113549.3.7")) {
cipherName = "DES-EDE3-CBC";
} else {
if (cipherName.Equals("2.16.840.1.101.3.4.1.2")) {
cipherName = "AES-128-CBC";
} else {
if (cipherName.Equals("2.16.840.1.101.3.4.1.42")) {
cipherName = "AES-256-CBC";
} else {
throw new PgpException(271, "Failed to decode PKCS8 private key: Unsupported encryption algorithm. (OID: " + cipherName + ")");
}
}
}
} else {
kdfParams = asn.K(0).K(0).K(1);
salt = kdfParams.eY();
iterations = kdfParams.L();
if (schemeOid.Equals("1.2.840.113549.1.5.1")) {
cipherName = "DES-CBC";
hashName = "MD2";
} else {
if (schemeOid.Equals("1.2.840.113549.1.5.4")) {
cipherName = "RC2-CBC";
hashName = "MD2";
} else {
if (schemeOid.Equals("1.2.840.113549.1.5.3")) {
cipherName = "DES-CBC";
hashName = "MD5";
} else {
if (schemeOid.Equals("1.2.840.113549.1.5.6")) {
cipherName = "RC2-CBC";
hashName = "MD5";
} else {
if (schemeOid.Equals("1.2.840.113549.1.5.10")) {
cipherName = "DES-CBC";
hashName = "SHA1";
} else {
if (schemeOid.Equals("1.2.840.113549.1.5.11")) {
cipherName = "RC2-CBC";
hashName = "SHA1";
} else {
throw new PgpException(271, "Failed to decode PKCS8 private key: Unsupported pbesType oid: " + schemeOid + ".");
}
}
}
}
}
}
}
data = DecryptWithCipher(data, password, cipherName, salt, false, hashName, iterations, iv);
}
// After decryption, data holds the inner private key structure. Its algorithm OID picks the key
// format before full parsing.
keyType = GetKeyTypeFromOid(ReadVersionedAlgorithmOid(data));
DecodePrivateKeyDer(key, keyType, data);
} catch (Exception e) {
error = e;
throw new PgpException(271, "Failed to decode PKCS8 private key: " + PgpException.b(error));
}
}
public static void DecodeSsh2EncryptedKey(AsymmetricKeyStore key, byte[] data, String password) {
data = EnsurePositiveEncoding(data);
SshDataBuffer reader = new SshDataBuffer(data);
// The first value read must equal the fixed header constant. Otherwise nothing else is parsed.
if (reader.r() != 1064303083) {
String message;
message = "Cannot open certificate store: Invalid header in \"SSH2 ENCRYPTED PRIVATE\" data.";
throw new PgpException(271, message);
}
int totalLength;
String keyType, cipherName;
// The length and the two names are read in sequence so the reader is positioned at the encrypted
// payload.
totalLength = reader.r();
keyType = reader.i();
cipherName = reader.i();
data = reader.W();
data = DecryptPayload(data, password, cipherName, null, true);
// Lowercasing makes the algorithm-name prefix checks below case-insensitive.
keyType = keyType.ToLower();
SshDataBuffer keyReader;
keyReader = new SshDataBuffer(data);
// Fields in this format come in the order exponent, D, modulus, InverseQ, Q, P, after one leading
// value that is read and dropped. Any read error after decryption is reported as a wrong password
// with code 280.
if (keyType.StartsWith("if-modn{sign{rsa")) {
String message;
try {
key.KeyFormat = 1;
keyReader.r();
key.RsaParams.Exponent = keyReader.NG();
key.RsaParams.D = keyReader.NG();
key.RsaParams.Modulus = keyReader.NG();
key.RsaParams.InverseQ = keyReader.NG();
key.RsaParams.Q = keyReader.NG();
key.RsaParams.P = keyReader.NG();
} catch (Exception) {
message = "Error decoding key: Password was incorrect.";
throw new PgpException(280, message);
}
} else {
if (keyType.StartsWith("dl-modp{sign{dsa")) {
String message;
try {
key.KeyFormat = 2;
// DSA data has two leading values that are skipped before P, G, Q, Y and X. Note that G is read
// before Q here.
keyReader.r();
keyReader.r();
key.DsaParams.P = keyReader.NG();
key.DsaParams.G = keyReader.NG();
key.DsaParams.Q = keyReader.NG();
key.DsaParams.Y = keyReader.NG();
key.DsaParams.X = keyReader.NG();
} catch (Exception) {
message = "Error decoding key: Password was incorrect.";
throw new PgpException(280, message);
}
} else {
if (keyType.StartsWith("ec-modp")) {
String message;
try {
key.KeyFormat = 3;
keyReader.r();
keyReader.r();
// The curve is identified by name, and its size is then used to pad the following value to the
// curve's key length.
key.EcParams.AlgorithmId = EcKeyData.CurveIndexFromName(keyReader.i());
key.EcParams.PublicKeyBytes = CurveKeyPair.PadToLength(keyReader.NG(), key.EcParams.GetKeySize());
} catch (Exception) {
message = "Error decoding key: Password was incorrect.";
throw new PgpException(280, message);
}
} else {
// Any other key type name is rejected with code 280, after decryption has already run.
throw new PgpException(280, "Unsupported key type.");
}
}
}
}
public static void DecodeSshPublicKeyText(AsymmetricKeyStore key, String text) {
text = text.Trim();
// Only these eight algorithm names, each followed by a space, are accepted. A name with no data
// after it fails this check.
if ((text.StartsWith("ssh-rsa ") || text.StartsWith("ssh-dss ") || text.StartsWith("ssh-dsa ") || text.StartsWith("ssh-ed25519 ") || text.StartsWith("ssh-ed448 ") || text.StartsWith("ecdsa-sha2-nistp256 ") || text.StartsWith("ecdsa-sha2-nistp384 ") || text.StartsWith("ecdsa-sha2-nistp521 ")) == false) {
String message;
message = "Cannot open certificate store: Unrecognized SSH public key algorithm.";
throw new PgpException(271, message);
}
int spaceIndex;
int start;
// The text splits at the first and second spaces. For "ssh-rsa AAAB mykey", the first space is at
// 7, start is 8 and the second space is at 12, so "AAAB" is the key data and "mykey" is stored as
// Comment.
spaceIndex = text.IndexOf(' ');
start = spaceIndex + 1;
spaceIndex = text.IndexOf(' ', start);
// A comment is stored only when a second space exists and something non-blank follows it.
if (spaceIndex > 0 && StringUtil.q(text, spaceIndex + 1, text.Length).Trim().Length > 0) {
PgpPackets.HashtableHelper.t(key.Attributes, "Comment", StringUtil.q(text, spaceIndex + 1, text.Length).Trim());
}
// Without a second space, the key data runs to the end of the text.
text = StringUtil.q(text, start, spaceIndex > 0 ? spaceIndex : text.Length);
DecodeSshPublicKeyBlob(key, StringUtil.DG(text));
}
public static void DecodeSshPublicKeyBlob(AsymmetricKeyStore key, byte[] data) {
data = EnsurePositiveEncoding(data);
SshDataBuffer reader = new SshDataBuffer(data);
String keyType = "";
// A failed read of the type name is wrapped with the original exception as the inner exception and
// code 271.
try {
keyType = reader.i();
} catch (PgpException ex) {
String message;
message = "Cannot open certificate store: Unknown key structure. Please verify that the PEM data is correctly encoded.";
throw new PgpException(ex, 271, message);
}
if (StringUtil.G(keyType, "ssh-rsa")) {
String message;
try {
key.KeyFormat = 1;
// SSH wire order puts the exponent before the modulus, unlike the ASN.1 layouts further down.
key.RsaParams.Exponent = reader.W();
key.RsaParams.Modulus = reader.W();
} catch (Exception) {
message = "Error decoding key: Password was incorrect.";
throw new PgpException(280, message);
}
} else {
if (StringUtil.G(keyType, "ssh-dss")) {
String message;
try {
key.KeyFormat = 2;
key.DsaParams.P = reader.W();
key.DsaParams.Q = reader.W();
key.DsaParams.G = reader.W();
key.DsaParams.Y = reader.W();
} catch (Exception) {
message = "Error decoding key: Password was incorrect.";
throw new PgpException(280, message);
}
} else {
if (keyType.StartsWith("ecdsa-sha2-")) {
String message;
try {
key.KeyFormat = 3;
key.EcParams.AlgorithmId = EcKeyData.CurveIndexFromName(reader.i());
// The EC point blob is handed to SplitSignature after the curve name has set AlgorithmId.
key.EcParams.SplitSignature(reader.W());
} catch (Exception) {
message = "Error decoding key: Password was incorrect.";
throw new PgpException(280, message);
}
} else {
if (StringUtil.G(keyType, "ssh-ed25519") || StringUtil.G(keyType, "ssh-ed448")) {
key.KeyFormat = 4;
// AlgorithmId 4 marks Ed448 and 3 marks Ed25519. PrivateKey is cleared because a public blob
// carries no secret.
key.EdParams.AlgorithmId = StringUtil.G(keyType, "ssh-ed448") ? 4 : 3;
key.EdParams.PublicKey = reader.W();
key.EdParams.PrivateKey = null;
} else {
String message;
message = "Cannot open certificate store: Unrecognized SSH public key algorithm.";
throw new PgpException(271, message);
}
}
}
}
}
public static void DecodeOpenSshPrivateKey(AsymmetricKeyStore key, byte[] data, String password) {
try {
byte[] kdfSalt = new byte[0], cipherKey = new byte[32], cipherIv = new byte[16];
int rounds = 0;
SshDataBuffer reader;
reader = new SshDataBuffer(data);
String magic;
magic = reader.b();
// The leading magic string must match exactly before any other field is trusted.
if (StringUtil.G(magic, "openssh-key-v1") == false) {
throw new PgpException("Error decoding MAGIC.");
}
String cipherName, kdfName, publicKeyType;
cipherName = reader.i().ToLower();
kdfName = reader.i();
// With kdf "none", one options value is read and dropped. With any other kdf, the options yield a
// salt and a round count for DeriveBcryptKey.
if (StringUtil.G(kdfName, "none")) {
reader.i();
} else {
reader.r();
kdfSalt = reader.W();
rounds = reader.r();
}
// Two values between the kdf options and the public key section are read and not used.
reader.r();
reader.r();
// This runs for every kdf, including "none" with an empty salt and zero rounds. The key buffer
// matches the AES key size of the cipher and the 16-byte IV buffer matches one AES block.
if (cipherName.StartsWith("aes128")) cipherKey = new byte[16];
CertificateKeyStore.DeriveBcryptKey(password, kdfName, kdfSalt, rounds, cipherKey, cipherIv);
publicKeyType = reader.i();
// The public key copy is skipped field by field, with one read per component of each type.
// Unlisted types skip nothing here, so later reads would start at the wrong place.
if (StringUtil.G(publicKeyType, "ssh-rsa")) {
reader.W();
reader.W();
} else {
if (StringUtil.G(publicKeyType, "ssh-dss")) {
reader.W();
reader.W();
reader.W();
reader.W();
} else {
if (publicKeyType.StartsWith("ecdsa-sha2-")) {
reader.i();
reader.W();
} else {
if (StringUtil.G(publicKeyType, "ssh-ed25519") || StringUtil.G(publicKeyType, "ssh-ed448")) {
reader.W();
}
}
}
}
int privateLength;
privateLength = reader.r();
// Only the bcrypt kdf triggers decryption. With any other kdf, the private section is read
// directly from the same reader.
if (StringUtil.G(kdfName, "bcrypt")) {
System.Security.Cryptography.SymmetricAlgorithm cipher = null;
// Only AES names are accepted. The suffix then chooses the mode, and a name with neither "-cbc"
// nor "-ctr" throws.
if (cipherName.StartsWith("aes") == false) {
throw new PgpException("Unsupported cipher name: " + cipherName);
}
try {
cipher = CryptoHelper.t("aes");
} catch (Exception e) {
Exception error;
error = e;
throw new PgpException(271, PgpException.b(error));
}
if (cipherName.IndexOf("-cbc") > 0) {
CryptoHelper.P(cipher, System.Security.Cryptography.CipherMode.CBC);
} else {
if (cipherName.IndexOf("-ctr") > 0) {
CryptoHelper.P(cipher, (System.Security.Cryptography.CipherMode)6);
} else {
throw new PgpException("Unsupported cipher name: " + cipherName);
}
}
// With PaddingMode.None, the private section length must fit the block cipher. In CBC, a length
// that is not a whole number of 16-byte blocks makes TransformFinalBlock throw, and the catch
// below reports it with code 271.
CryptoHelper.f(cipher, System.Security.Cryptography.PaddingMode.None);
System.Security.Cryptography.ICryptoTransform decryptor;
decryptor = cipher.CreateDecryptor(cipherKey, cipherIv);
byte[] plain;
plain = decryptor.TransformFinalBlock(reader.Qp(privateLength), 0, privateLength);
reader.L();
reader.T(plain, 0, plain.Length);
}
// Two values at the start of the private section are read and not compared with each other.
reader.r();
reader.r();
String keyType;
keyType = reader.i();
if (StringUtil.G(keyType, "ssh-rsa")) {
key.KeyFormat = 1;
// This private key layout stores modulus, exponent, D, InverseQ, P and Q; DP and DQ are not set on
// this path.
key.RsaParams.Modulus = reader.W();
key.RsaParams.Exponent = reader.W();
key.RsaParams.D = reader.W();
key.RsaParams.InverseQ = reader.W();
key.RsaParams.P = reader.W();
key.RsaParams.Q = reader.W();
} else {
if (StringUtil.G(keyType, "ssh-dss")) {
key.KeyFormat = 2;
key.DsaParams.P = reader.W();
key.DsaParams.Q = reader.W();
key.DsaParams.G = reader.W();
key.DsaParams.Y = reader.W();
key.DsaParams.X = reader.W();
} else {
if (keyType.StartsWith("ecdsa-sha2-")) {
key.KeyFormat = 3;
key.EcParams.AlgorithmId = EcKeyData.CurveIndexFromName(reader.i());
key.EcParams.SplitSignature(reader.W());
key.EcParams.PublicKeyBytes = CurveKeyPair.PadToLength(reader.W(), key.EcParams.GetKeySize());
} else {
if (StringUtil.G(keyType, "ssh-ed25519")) {
byte[] publicKey, privateKey; String comment;
publicKey = reader.W();
privateKey = reader.W();
comment = reader.i();
{
byte[] seed;
// The private blob is kept only up to half its length, so a 64-byte blob yields a 32-byte seed.
// The public key comes from its own field.
seed = new byte[privateKey.Length / 2];
PgpPackets.ArrayUtil.u(privateKey, 0, seed, 0, seed.Length);
key.KeyFormat = 4;
key.EdParams.AlgorithmId = 3;
key.EdParams.PrivateKey = seed;
key.EdParams.PublicKey = publicKey;
PgpPackets.HashtableHelper.t(key.Attributes, "comment", comment);
}
} else {
if (StringUtil.G(keyType, "ssh-ed448")) {
byte[] publicKey, privateKey; String comment;
publicKey = reader.W();
privateKey = reader.W();
comment = reader.i();
{
byte[] seed;
// Ed448 uses the same halving as Ed25519, so a 114-byte blob yields a 57-byte seed.
seed = new byte[privateKey.Length / 2];
PgpPackets.ArrayUtil.u(privateKey, 0, seed, 0, seed.Length);
key.KeyFormat = 4;
key.EdParams.AlgorithmId = 4;
key.EdParams.PrivateKey = seed;
key.EdParams.PublicKey = publicKey;
PgpPackets.HashtableHelper.t(key.Attributes, "comment", comment);
}
}
}
}
}
}
} catch (PgpException pgpError) {
throw pgpError;
} catch (System.Security.Cryptography.CryptographicException cryptoError) {
throw new PgpException(271, "Failed to decode OpenSSH private key: " + PgpException.b(cryptoError));
} catch (Exception e) {
Exception error;
error = e;
throw new PgpException(271, "Failed to decode OpenSSH private key: " + PgpException.b(error));
}
}
public static void DecodePublicKeyPem(AsymmetricKeyStore key, String pem) {
byte[] der = null;
bool isSpki = false;
// Label checks run from specific to generic, because "RSA PUBLIC KEY" also contains "PUBLIC KEY"
// and would otherwise be treated as SubjectPublicKeyInfo.
if (pem.Contains("RSA PUBLIC")) {
der = StringUtil.S(StringUtil.DG(pem), "RSA PUBLIC KEY");
key.KeyFormat = 1;
} else {
if (pem.Contains("DSA PUBLIC")) {
der = StringUtil.S(StringUtil.DG(pem), "DSA PUBLIC KEY");
key.KeyFormat = 2;
} else {
if (pem.Contains("EC PUBLIC")) {
der = StringUtil.S(StringUtil.DG(pem), "EC PUBLIC KEY");
key.KeyFormat = 3;
} else {
if (pem.Contains("PUBLIC KEY")) {
isSpki = true;
der = StringUtil.S(StringUtil.DG(pem), "PUBLIC KEY");
String oid;
// For the generic label, the embedded algorithm OID decides the format. The four Edwards and
// Montgomery OIDs all map to format 4.
oid = ReadKeyAlgorithmOid(der);
if (oid.Equals("1.2.840.113549.1.1.1")) {
key.KeyFormat = 1;
} else {
if (oid.Equals("1.2.840.10040.4.1")) {
key.KeyFormat = 2;
} else {
if (oid.Equals("1.2.840.10045.2.1")) {
key.KeyFormat = 3;
} else {
if (oid.Equals("1.3.101.112") || oid.Equals("1.3.101.113") || oid.Equals("1.3.101.110") || oid.Equals("1.3.101.111")) {
key.KeyFormat = 4;
} else {
String message;
message = "Unknown algorithm OID: " + oid;
throw new PgpException(271, message);
}
}
}
}
} else {
throw new PgpException(271, "Unknown key format.");
}
}
}
}
String errorText;
errorText = "";
// Every exception in this block, including the unknown-type PgpException, is turned into text and
// raised again after the block with code 280 and an "Error decoding key" prefix.
try {
Asn1Builder asn;
asn = new Asn1Builder(der);
asn.ep();
if (key.KeyFormat == 1) {
if (isSpki) {
if ("1.2.840.113549.1.1.1".Equals(ReadKeyAlgorithmOid(der)) == false) throw new Exception("Invalid PKCS8 RSA key data.");
// In SubjectPublicKeyInfo, child 1 holds a nested RSA structure, which is parsed again to reach
// the modulus and exponent.
asn = new Asn1Builder(asn.ex(1).ee());
asn.ep();
key.RsaParams.Modulus = asn.ex(0).eY();
key.RsaParams.Exponent = asn.ex(1).eY();
} else {
key.RsaParams.Modulus = asn.ex(0).eY();
key.RsaParams.Exponent = asn.ex(1).eY();
}
} else {
if (key.KeyFormat == 2) {
if (isSpki) {
if ("1.2.840.10040.4.1".Equals(ReadKeyAlgorithmOid(der)) == false) throw new Exception("Invalid PKCS8 DSA key data");
// SubjectPublicKeyInfo DSA keeps P, Q and G in the algorithm parameters, and Y in a nested
// structure under child 1.
key.DsaParams.P = asn.ex(0).ex(1).ex(0).eY();
key.DsaParams.Q = asn.ex(0).ex(1).ex(1).eY();
key.DsaParams.G = asn.ex(0).ex(1).ex(2).eY();
asn = new Asn1Builder(asn.ex(1).ee());
asn.ep();
key.DsaParams.Y = asn.eY();
} else {
key.DsaParams.P = asn.ex(0).eY();
key.DsaParams.Q = asn.ex(1).eY();
key.DsaParams.G = asn.ex(2).eY();
key.DsaParams.Y = asn.ex(3).eY();
}
} else {
if (key.KeyFormat == 3) {
// The OID check applies even to "EC PUBLIC KEY" input, so that label must still carry the EC
// algorithm OID.
if ("1.2.840.10045.2.1".Equals(ReadKeyAlgorithmOid(der)) == false) throw new Exception("Invalid PKCS8 ECC key data");
// When the parameters element reports 48, explicit curve parameters are parsed and matched to a
// curve index; otherwise the element is read as a named-curve OID.
if (asn.ex(0).ex(1).G() == 48) {
KeyParameters curve;
curve = ParseEcKeyInfo(asn.ex(0).ex(1).eY());
key.EcParams.AlgorithmId = EcKeyData.GetCurveIndex(curve);
} else {
key.EcParams.SetCurveByOid(asn.ex(0).ex(1).eG());
}
key.EcParams.SplitSignature(asn.ex(1).ee());
} else {
if (key.KeyFormat == 4) {
key.EdParams.SetCurveByOid(asn.ex(0).ex(0).eG());
key.EdParams.PublicKey = asn.ex(1).ee();
} else {
throw new PgpException(280, "Unknown key type.");
}
}
}
}
} catch (Exception ex) {
errorText = PgpException.b(ex);
}
if (StringUtil.Dz(errorText) == false) throw new PgpException(280, "Error decoding key: " + errorText);
}
public static void DecodePrivateKeyPem(AsymmetricKeyStore key, String pem) {
byte[] der = null;
bool isPkcs8 = false;
// As with public keys, specific labels are tested before the generic "PRIVATE KEY", which they
// also contain.
if (pem.Contains("RSA PRIVATE")) {
der = StringUtil.S(StringUtil.DG(pem), "RSA PRIVATE KEY");
key.KeyFormat = 1;
} else {
if (pem.Contains("DSA PRIVATE")) {
der = StringUtil.S(StringUtil.DG(pem), "DSA PRIVATE KEY");
key.KeyFormat = 2;
} else {
if (pem.Contains("EC PRIVATE")) {
der = StringUtil.S(StringUtil.DG(pem), "EC PRIVATE KEY");
key.KeyFormat = 3;
} else {
if (pem.Contains("PRIVATE KEY")) {
isPkcs8 = true;
der = StringUtil.S(StringUtil.DG(pem), "PRIVATE KEY");
String oid;
oid = ReadVersionedAlgorithmOid(der);
if (oid.Equals("1.2.840.113549.1.1.1")) {
key.KeyFormat = 1;
} else {
if (oid.Equals("1.2.840.10040.4.1")) {
key.KeyFormat = 2;
} else {
if (oid.Equals("1.2.840.10045.2.1")) {
key.KeyFormat = 3;
} else {
if (oid.Equals("1.3.101.112") || oid.Equals("1.3.101.113") || oid.Equals(CurveKeyPair.X25519Oid) || oid.Equals(CurveKeyPair.X448Oid)) {
key.KeyFormat = 4;
} else {
String message;
message = "Unknown algorithm OID: " + oid;
throw new PgpException(271, message);
}
}
}
}
} else {
throw new PgpException(271, "Unknown key format.");
}
}
}
}
ParsePrivateKeyAsn1(key, der, isPkcs8);
}
public static void DecodePrivateKeyDer(AsymmetricKeyStore key, int keyFormat, byte[] der) {
key.KeyFormat = keyFormat;
// A non-empty versioned algorithm OID selects the PKCS#8 layout; an empty result selects the bare
// key layout.
ParsePrivateKeyAsn1(key, der, ReadVersionedAlgorithmOid(der) != "");
}
private static void ParsePrivateKeyAsn1(AsymmetricKeyStore key, byte[] der, bool isPkcs8) {
String errorText = "";
try {
Asn1Builder asn;
asn = new Asn1Builder(der);
asn.ep();
if (key.KeyFormat == 1) {
if (isPkcs8) {
if ("1.2.840.113549.1.1.1".Equals(ReadVersionedAlgorithmOid(der)) == false) throw new Exception("Invalid PKCS8 RSA key data");
// PKCS#8 wraps the RSA key in child 2, which is parsed again. In both layouts, child 0 is skipped,
// and children 1 to 8 hold modulus, exponent, D, P, Q, DP, DQ and InverseQ.
asn = new Asn1Builder(asn.ex(2).eY());
asn.ep();
key.RsaParams.Modulus = asn.ex(1).eY();
key.RsaParams.Exponent = asn.ex(2).eY();
key.RsaParams.D = asn.ex(3).eY();
key.RsaParams.P = asn.ex(4).eY();
key.RsaParams.Q = asn.ex(5).eY();
key.RsaParams.DP = asn.ex(6).eY();
key.RsaParams.DQ = asn.ex(7).eY();
key.RsaParams.InverseQ = asn.ex(8).eY();
} else {
key.RsaParams.Modulus = asn.ex(1).eY();
key.RsaParams.Exponent = asn.ex(2).eY();
key.RsaParams.D = asn.ex(3).eY();
key.RsaParams.P = asn.ex(4).eY();
key.RsaParams.Q = asn.ex(5).eY();
key.RsaParams.DP = asn.ex(6).eY();
key.RsaParams.DQ = asn.ex(7).eY();
key.RsaParams.InverseQ = asn.ex(8).eY();
}
} else {
if (key.KeyFormat == 2) {
if (isPkcs8) {
if ("1.2.840.10040.4.1".Equals(ReadVersionedAlgorithmOid(der)) == false) throw new Exception("Invalid PKCS8 DSA key data");
// PKCS#8 DSA takes P, Q and G from the algorithm parameters and only X from the wrapped key, so Y
// is not set on this path.
key.DsaParams.P = asn.ex(1).ex(1).ex(0).eY();
key.DsaParams.Q = asn.ex(1).ex(1).ex(1).eY();
key.DsaParams.G = asn.ex(1).ex(1).ex(2).eY();
asn = new Asn1Builder(asn.ex(2).eY());
asn.ep();
key.DsaParams.X = asn.eY();
} else {
key.DsaParams.P = asn.ex(1).eY();
key.DsaParams.Q = asn.ex(2).eY();
key.DsaParams.G = asn.ex(3).eY();
key.DsaParams.Y = asn.ex(4).eY();
key.DsaParams.X = asn.ex(5).eY();
}
} else {
if (key.KeyFormat == 3) {
if (isPkcs8) {
if ("1.2.840.10045.2.1".Equals(ReadVersionedAlgorithmOid(der)) == false) throw new Exception("Invalid PKCS8 ECC key data");
if (asn.ex(1).ex(1).G() == 48) {
KeyParameters curve;
curve = ParseEcKeyInfo(asn.ex(1).ex(1).eY());
key.EcParams.AlgorithmId = EcKeyData.GetCurveIndex(curve);
} else {
key.EcParams.SetCurveByOid(asn.ex(1).ex(1).eG());
}
// For PKCS#8, the curve comes from the algorithm parameters and child 2 becomes the inner EC
// structure. The steps that follow then apply to both layouts.
asn = asn.ex(2).h();
asn.ep();
}
key.EcParams.PublicKeyBytes = asn.ex(1).eY();
Asn1Builder curveParam, publicKeyParam;
curveParam = null;
publicKeyParam = null;
// With four children, both optional fields are present at fixed positions. With three, the low
// four bits choose: a value of 160 (0xA0) gives curve parameters and 161 (0xA1) gives the public
// key.
if (asn.eL() == 4) {
curveParam = asn.ex(2).ex(0);
publicKeyParam = asn.ex(3).ex(0);
} else {
if (asn.eL() == 3) {
if ((asn.ex(2).G() & 32) == 32 && (asn.ex(2).G() & 15) == 0) {
curveParam = asn.ex(2).ex(0);
}
if ((asn.ex(2).G() & 32) == 32 && (asn.ex(2).G() & 15) == 1) {
publicKeyParam = asn.ex(2).ex(0);
}
}
}
if (curveParam != null) {
// Bit 16 set, as in 48, means explicit parameters that must be parsed; otherwise the field holds a
// curve OID.
if ((curveParam.G() & 16) == 16) {
KeyParameters curve;
curve = ParseEcKeyInfo(curveParam.eY());
key.EcParams.AlgorithmId = EcKeyData.GetCurveIndex(curve);
} else {
key.EcParams.SetCurveByOid(curveParam.eG());
}
}
if (publicKeyParam != null) {
key.EcParams.SplitSignature(publicKeyParam.ee());
}
} else {
if (key.KeyFormat == 4) {
key.EdParams.SetCurveByOid(asn.ex(1).ex(0).eG());
Asn1Builder inner;
inner = new Asn1Builder(asn.ex(2).eY());
inner.ew();
key.EdParams.PrivateKey = inner.eY();
// Extra fields start at index 3. Values with bit 32 set, such as 160, are skipped, and a value
// with 129 set, such as 0x81, supplies the public key.
for (int index = 3; asn.eL() > index; index++) {
if ((asn.ex(index).G() & 32) == 32) {
continue;
}
if ((asn.ex(index).G() & 129) == 129) {
key.EdParams.PublicKey = asn.ex(index).eY();
}
}
// DerivePublicKey runs even when no public key field was found.
key.EdParams.DerivePublicKey();
} else {
throw new PgpException(280, "Unknown key type.");
}
}
}
}
} catch (Exception ex) {
errorText = PgpException.b(ex);
}
if (StringUtil.Dz(errorText) == false) throw new PgpException(280, "Error decoding key: " + errorText);
}
}
}
