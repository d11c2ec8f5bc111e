/*
 * Gathers certificates and keys from several store formats into one list of entries, and lets
 * callers pick one by alias and then read its certificate, raw bytes or key parameters.
 * CertificateStore holds StoreEntry objects and a selected index that every accessor reads through
 * GetCurrentEntry, so SelectAlias must run before the accessors when an entry other than the
 * default is wanted. Pkcs12Loader walks a PKCS#12 bundle, decrypts its encrypted parts with PBES2
 * or the PKCS#12 PBE schemes, and pairs certificates with private keys through their localKeyId
 * attributes. CertificateChain reads the certificate set of a PKCS#7 SignedData blob and orders it
 * by issuer and subject links. Pkcs11Store reads and writes a text form made of a library path
 * line and a 14-element DER block. RsaKeyBuilder and DsaKeyBuilder turn numeric key components
 * into key objects through a named or default algorithm provider.
 */
using System;
using System.Collections;
namespace PgpPackets {
/// <summary>
/// Entries are kept in load order, and selectedIndex picks one of them. Every Has/Get/Export
/// accessor below resolves the entry anew on each call, so results change after SelectAlias or
/// Reset.
/// </summary>
internal sealed class CertificateStore {
  private StoreEntry GetCurrentEntry() {
    // A selectedIndex below zero, including the initial -1, or at or above entries.r() falls back
    // to W(0). When the store is empty it falls back to null, so callers must handle a null entry.
    if(selectedIndex < 0 || selectedIndex >= entries.r()) return entries.r() > 0 ? (StoreEntry)entries.W(0) : null;
    return (StoreEntry)entries.W(selectedIndex);
  }
  /// <summary>
  /// The sources are checked in a fixed order: KeyBag, Chain, Pkcs11Store, then the plain
  /// Certificate. An entry with several fields set yields the first one, which differs from the
  /// order GetActiveKey uses.
  /// </summary>
  public CertificateEntry CurrentCertificate() {
    StoreEntry entry = GetCurrentEntry();
    if(entry == null) return null;
    if(entry.KeyBag != null) {
      return entry.KeyBag.Certificate;
    }
    if(entry.Chain != null) {
      return entry.Chain.LeafCertificate;
    }
    if(entry.Pkcs11Store != null) {
      return entry.Pkcs11Store.Pkcs11Certificate;
    }
    return entry.Certificate;
  }
  public void SelectAlias(string alias) {
    // selectedIndex is cleared before any checks. A null, empty or "*" alias, or an empty store,
    // therefore leaves the default (entry 0) in effect.
    selectedIndex = -1;
    selectedAlias = alias;
    if((alias == null) || alias.Length == 0 || alias.Equals("*") || entries.r() == 0) return;
    // With exactly one entry, selectedIndex stays -1. Instead, the current certificate of that
    // entry's bag and chain is replaced by the certificate that matches the alias.
    if(entries.r() == 1) {
      if(((StoreEntry)entries.W(0)).KeyBag != null) {
        Pkcs12Loader bag = ((StoreEntry)entries.W(0)).KeyBag;
        int index = CertificateFactory.FindCertificateIndex(bag.CertBags, alias);
        if(index >= 0) {
          // CertBags and CertLocalKeyIds are appended together in ParseSafeContents, so the same
          // index gives the matching certificate's localKeyId. When that id is present, the paired
          // key is imported into the bag's existing PrivateKey.
          bag.Certificate = new CertificateEntry((CertificateChoice)bag.CertBags.W(index));
          if(!StringUtil.Dz((string)bag.CertLocalKeyIds.W(index))) {
            CertificateFactory.ImportPemKey(bag.PrivateKey, bag.GetPrivateKeyByAttribute((string)bag.CertLocalKeyIds.W(index)));
          }
        } else throw new PgpException(271, "No certificate in the store matches the given subject.");
      }
      // One entry can hold both a KeyBag and a Chain, so both are updated. A miss in either one
      // throws.
      if(((StoreEntry)entries.W(0)).Chain != null) {
        CertificateChain chain = ((StoreEntry)entries.W(0)).Chain;
        int index = CertificateFactory.FindCertificateIndex(chain.ChainCertificates, alias);
        if(index >= 0) chain.LeafCertificate = new CertificateEntry((CertificateChoice)chain.ChainCertificates.W(index));
        else throw new PgpException(271, "No certificate in the store matches the given subject.");
      }
    }
    else {
      // Each populated field adds exactly one slot, and entries that hold a Key or a Pkcs11Store
      // without a certificate add null. The position found is then stored as an entry index, so it
      // lines up with entries when each entry has exactly one field set.
      PacketList candidates = new PacketList();
      int i;
      for(i = 0; i < entries.r(); i++) {
        StoreEntry entry = (StoreEntry)entries.W(i);
        if(entry.KeyBag != null) {
          candidates.Add((object)entry.KeyBag.Certificate.Structure);
        }
        if(entry.Chain != null) {
          candidates.Add((object)entry.Chain.LeafCertificate.Structure);
        }
        if(entry.Certificate != null) {
          candidates.Add((object)entry.Certificate.Structure);
        }
        if(entry.Key != null) {
          candidates.Add((object)null);
        }
        if(entry.Pkcs11Store != null) {
          candidates.Add((object)(entry.Pkcs11Store.Pkcs11Certificate == null ? null : entry.Pkcs11Store.Pkcs11Certificate.Structure));
        }
      }
      selectedIndex = CertificateFactory.FindCertificateIndex(candidates, alias);
      // Error 271 is used for every "no match" outcome in this method.
      if(selectedIndex < 0) throw new PgpException(271, "No certificate in the store matches the given subject.");
    }
  }
  public byte[] GetKeyBundleBytes() {
    // RawData of the bag is the bundle data as ParseBundle stored it, after any conversion it
    // applied.
    return (GetCurrentEntry().KeyBag == null) ? ClientConstants.zh : GetCurrentEntry().KeyBag.RawData;
  }
  public byte[] GetCertificateBytes() {
    // When no certificate is found on any path, the result is ClientConstants.zh rather than null.
    return (CurrentCertificate() == null) ? ClientConstants.zh : CurrentCertificate().GetEncoded();
  }
  public byte[] GetEncodedKey() {
    // encodedKey holds whatever LoadWithPassword kept: the file contents when the data named a
    // path, otherwise the given bytes.
    return encodedKey;
  }
  /// <summary>
  /// keySize stays -1 until LoadWithPassword copies it from the value CertificateFactory.G reports.
  /// </summary>
  public int GetKeySize() {
    return keySize;
  }
  public bool IsEmpty() {
    return entries.r() == 0;
  }
  public bool HasPrivateKey() {
    return GetCurrentEntry() != null && GetCurrentEntry().KeyBag != null;
  }
  public bool HasCertificateChain() {
    return GetCurrentEntry() != null && GetCurrentEntry().Chain != null;
  }
  public bool HasCertificate() {
    return GetCurrentEntry() != null && GetCurrentEntry().Certificate != null;
  }
  public bool HasPublicKey() {
    return GetCurrentEntry() != null && GetCurrentEntry().Key != null;
  }
  public bool HasPkcs11Store() {
    return GetCurrentEntry() != null && GetCurrentEntry().Pkcs11Store != null;
  }
  /// <summary>
  /// All three checks go through GetActiveKey, so they test the same key that the Export methods
  /// below read.
  /// </summary>
  public bool CanExportRsa() {
    return GetActiveKey() != null && GetActiveKey().IsRsa();
  }
  public bool CanExportDsa() {
    return GetActiveKey() != null && GetActiveKey().IsDsa();
  }
  public bool CanExportEcdsa() {
    return GetActiveKey() != null && GetActiveKey().HasKeyData();
  }
  public System.Security.Cryptography.RSAParameters ExportRsaParameters() {
    // Each export method checks its matching CanExport method first and throws 288 when no active
    // key of that kind exists.
    if(!CanExportRsa()) throw new PgpException(288, "Cannot export RSA key.");
    return GetActiveKey().ExportRsaPublic();
  }
  public System.Security.Cryptography.RSAParameters ExportRsaPrivateParameters() {
    if(!CanExportRsa()) throw new PgpException(288, "Cannot export RSA key.");
    return GetActiveKey().ExportRsaPrivate();
  }
  public System.Security.Cryptography.DSAParameters ExportDsaParameters() {
    if(!CanExportDsa()) throw new PgpException(288, "Cannot export DSA key.");
    return GetActiveKey().ExportDsaPublic();
  }
  public System.Security.Cryptography.DSAParameters ExportDsaPrivateParameters() {
    if(!CanExportDsa()) throw new PgpException(288, "Cannot export DSA key.");
    return GetActiveKey().ExportDsaPrivate();
  }
  /// <summary>
  /// Keys are searched in the order Key, KeyBag.PrivateKey, chain leaf key, certificate key, then
  /// Pkcs11Store key. When a KeyBag exists, its PrivateKey is returned even if it is still null,
  /// and the later sources are not tried; EnsurePrivateKey can fill it first.
  /// </summary>
  public AsymmetricKeyStore GetActiveKey() {
    if(HasPublicKey()) {
      return GetCurrentEntry().Key;
    }
    if(HasPrivateKey()) {
      return GetCurrentEntry().KeyBag.PrivateKey;
    }
    if(HasCertificateChain()) {
      return GetCurrentEntry().Chain.LeafCertificate.Key;
    }
    if(HasCertificate()) {
      return GetCurrentEntry().Certificate.Key;
    }
    if(HasPkcs11Store()) {
      return GetCurrentEntry().Pkcs11Store.Key;
    }
    return null;
  }
  /// <summary>
  /// Reset returns the store to the state of its field initializers, so a following load starts
  /// from no entries and no selection.
  /// </summary>
  public void Reset() {
    entries.Clear();
    selectedAlias = "";
    encodedKey = ClientConstants.zh;
    storePath = "";
    storeName.j();
    selectedIndex = -1;
  }
  public void LoadFromText(string text) {
    // Text input goes through StringUtil.Dt and is then loaded with an empty password.
    LoadFromBytes(StringUtil.Dt(text));
  }
  public void LoadFromBytes(byte[] data) {
    LoadWithPassword(data, "");
  }
  /// <summary>
  /// The one-element arrays serve as out parameters for CertificateFactory.G, which fills the store
  /// and reports the key size and whether data named a file.
  /// </summary>
  public void LoadWithPassword(byte[] data, string password) {
    int[] keySizeOut;
    bool[] isPathOut;
    int[] sizeBuffer = new int[1];
    keySizeOut = sizeBuffer;
    bool[] pathBuffer = new bool[1];
    isPathOut = pathBuffer;
    CertificateFactory.G(this, data, password, storeName, isPathOut, keySizeOut);
    keySize = keySizeOut[0];
    // When G reports a path, the data is turned into a path string and the file bytes are read. In
    // that case encodedKey holds the file contents, not the path.
    if(isPathOut[0]) {
      storePath = StringUtil.DK(data);
      encodedKey = CertificateFactory.ReadFileBytes(storePath);
    }
    else {
      encodedKey = data;
    }
  }
  /// <summary>
  /// Entries are added without checking for duplicates, so the same alias can match more than one
  /// entry.
  /// </summary>
  public void AddEntry(StoreEntry entry) {
    entries.Add((object)entry);
  }
  public void AddKey(AsymmetricKeyStore key) {
    StoreEntry entry = new StoreEntry();
    entry.Key = key;
    entries.Add((object)entry);
  }
  /// <summary>
  /// Only entries with a Key are compared, using a case-sensitive Equals on GetKeyName. The method
  /// returns after acting on the first match, and it does nothing when no entry matches.
  /// </summary>
  public void RemoveByAlias(string alias) {
    int i;
    for(i = 0; i < entries.r(); i++) {
      StoreEntry entry = (StoreEntry)entries.W(i);
      if(entry.Key != null && entry.Key.GetKeyName().Equals(alias)) {
        entries.n(i);
        return;
      }
    }
  }
  /// <summary>
  /// The lookup uses the same rules as RemoveByAlias: Key entries only, exact name match, first hit
  /// wins, and null when none matches.
  /// </summary>
  public AsymmetricKeyStore FindKeyByAlias(string alias) {
    int i;
    for(i = 0; i < entries.r(); i++) {
      StoreEntry entry = (StoreEntry)entries.W(i);
      if(entry.Key != null && entry.Key.GetKeyName().Equals(alias)) return entry.Key;
    }
    return null;
  }
  /// <summary>
  /// For each entry, only the first populated source in the order KeyBag, Chain, Certificate,
  /// Pkcs11Store contributes. Bag and chain certificates are each wrapped in a new
  /// CertificateEntry, which builds a new key, while the plain and PKCS#11 certificates are
  /// returned as the objects already stored.
  /// </summary>
  public PacketList GetCertificates() {
    PacketList result = new PacketList();
    int i;
    for(i = 0; i < entries.r(); i++) {
      StoreEntry entry = (StoreEntry)entries.W(i);
      if(entry.KeyBag != null) {
        int j;
        for(j = 0; j < entry.KeyBag.CertBags.r(); j++) {
          result.Add((object)new CertificateEntry((CertificateChoice)entry.KeyBag.CertBags.W(j)));
        }
      }
      else if(entry.Chain != null) {
        int j;
        for(j = 0; j < entry.Chain.ChainCertificates.r(); j++) {
          result.Add((object)new CertificateEntry((CertificateChoice)entry.Chain.ChainCertificates.W(j)));
        }
      }
      else if(entry.Certificate != null) {
        result.Add((object)entry.Certificate);
      }
      else if(entry.Pkcs11Store != null && entry.Pkcs11Store.Pkcs11Certificate != null) {
        result.Add((object)entry.Pkcs11Store.Pkcs11Certificate);
      }
    }
    return result;
  }
  public string GetStoreName() {
    return storeName.r();
  }
  public void EnsurePrivateKey() {
    // A key is built only when the current entry has a bag. BuildPrivateKey itself keeps any
    // existing key.
    if(HasPrivateKey()) GetCurrentEntry().KeyBag.BuildPrivateKey();
  }
  /// <summary>
  /// entries holds StoreEntry objects. selectedAlias is recorded by SelectAlias but matching is
  /// done against entries, not against this value.
  /// </summary>
  private PacketList entries = new PacketList();
  private string selectedAlias = "";
  private byte[] encodedKey = ClientConstants.zh;
  private string storePath = "";
  private ByteBuffer2 storeName = new ByteBuffer2();
  /// <summary>
  /// The value -1 means that no explicit selection has been made, and GetCurrentEntry then uses
  /// entry 0.
  /// </summary>
  private int selectedIndex = -1;
  private int keySize = -1;
}
/// <summary>
/// Several fields can be set on one entry. Readers in CertificateStore test them in their own
/// orders, so which one wins depends on the accessor.
/// </summary>
internal sealed class StoreEntry {
  public AsymmetricKeyStore Key = null;
  public CertificateEntry Certificate = null;
  public Pkcs12Loader KeyBag = null;
  public CertificateChain Chain = null;
  public Pkcs11Store Pkcs11Store = null;
  public byte[] RawData = ClientConstants.zh;
}
/// <summary>
/// Certificate data and key data are kept in parallel lists. CertBags, CertLocalKeyIds and
/// CertFriendlyNames share indexes, and PrivateKeys, KeyLocalKeyIds and KeyFriendlyNames share
/// indexes.
/// </summary>
internal sealed class Pkcs12Loader {
  public void ParseBundle(byte[] data, string password) {
    // Null or empty input returns at once and leaves every field at its default, with no
    // exception.
    if((data == null) || data.Length == 0) return;
    if(!StringUtil.DE(data)) {
      data = StringUtil.j(1, data);
    }
    // The passphrase is kept in a field because DecryptContent reads it from there and
    // DecryptWithFallback swaps it temporarily.
    passphrase = password;
    ContentInfo info = new ContentInfo();
    info.j(data);
    AuthenticatedSafe safe = new AuthenticatedSafe();
    // Only outer content of type DataContent fills the safe. For any other type, the loop sees no
    // items and the Certificate check below throws.
    if(info.C.s.o is DataContent) {
      safe.j(((DataContent)info.C.s.o).s);
    }
    int r;
    for(r = 0; r < safe.u(); r++) {
      Asn1ContentInfo current = (Asn1ContentInfo)safe.v(r);
      // Plain data items are parsed directly. For the IssuerAndSerialNumber branch, the algorithm
      // OID, its parameters and the ciphertext are read from SerialNumber and decrypted first.
      if(current.s.o is DataContent) {
        ParseSafeContents(((DataContent)current.s.o).s);
      }
      else if(current.s.o is IssuerAndSerialNumber) {
        IssuerAndSerialNumber encrypted = (IssuerAndSerialNumber)current.s.o;
        string oid = encrypted.SerialNumber.r.S.C;
        AsnValue iv = encrypted.SerialNumber.r.l;
        byte[] content = DecryptWithFallback(encrypted.SerialNumber.y.s, oid, iv);
        ParseSafeContents(content);
      }
    }
    RawData = data;
    // The first certificate bag becomes Certificate, and a bundle with no certificate bags is
    // rejected.
    Certificate = (CertBags.r() == 0) ? null : new CertificateEntry((CertificateChoice)CertBags.W(0));
    if(Certificate == null) throw new PgpException("error");
    // The first certificate whose localKeyId matches a key bag supplies PrivateKey, and later
    // matches are ignored. If none matches, PrivateKey stays null until BuildPrivateKey is called.
    for(r = 0; r < CertLocalKeyIds.r(); r++) {
      if(!StringUtil.Dz(GetPrivateKeyByAttribute((string)CertLocalKeyIds.W(r)))) {
        PrivateKey = new AsymmetricKeyStore();
        CertificateFactory.ImportPemKey(PrivateKey, GetPrivateKeyByAttribute((string)CertLocalKeyIds.W(r)));
        break;
      }
    }
  }
  public void BuildPrivateKey() {
    // This does nothing when a key already exists or no key bags were parsed. Otherwise the first
    // key bag in document order is imported.
    if(PrivateKey != null || PrivateKeys.r() <= 0) return;
    PrivateKey = new AsymmetricKeyStore();
    CertificateFactory.ImportPemKey(PrivateKey, (string)PrivateKeys.W(0));
  }
  /// <summary>
  /// Only certificate bags whose certificate type OID is 1.2.840.113549.1.9.22.1 (PKCS#9
  /// x509Certificate) are kept. The three certificate lists are appended in the same step, so their
  /// indexes stay aligned.
  /// </summary>
  private void ParseSafeContents(byte[] data) {
    CertificateSequence bags = new CertificateSequence();
    bags.j(data);
    int r;
    for(r = 0; r < bags.u(); r++) {
      SafeBagEntry current = (SafeBagEntry)bags.v(r);
      if(current.q.o is CertificateBagValue) {
        CertificateBagValue current2 = (CertificateBagValue)current.q.o;
        if(current2.r.C.Equals("1.2.840.113549.1.9.22.1")) {
          CertificateChoice current3 = new CertificateChoice();
          current3.j(((global::CertificateBag)current2.l.o).s);
          // In PKCS#9, 1.2.840.113549.1.9.21 is localKeyId and 1.2.840.113549.1.9.20 is
          // friendlyName. An attribute that is missing is stored as "", so the positions still
          // line up.
          CertLocalKeyIds.Add((object)GetAttribute(current.o.S, "1.2.840.113549.1.9.21"));
          CertFriendlyNames.Add((object)GetAttribute(current.o.S, "1.2.840.113549.1.9.20"));
          CertBags.Add((object)current3);
        }
      }
      else if(current.q.o is EncryptedKeyInfo) {
        KeyLocalKeyIds.Add((object)GetAttribute(current.o.S, "1.2.840.113549.1.9.21"));
        KeyFriendlyNames.Add((object)GetAttribute(current.o.S, "1.2.840.113549.1.9.20"));
        // Key bags are decrypted while parsing. The re-encoded key goes through StringUtil.d with
        // the "PRIVATE KEY" label and then StringUtil.Dn, and the resulting string is what
        // ImportPemKey later receives.
        PrivateKeys.Add((object)StringUtil.Dn(StringUtil.d(DecryptPrivateKey((EncryptedKeyInfo)current.q.o), "PRIVATE KEY")));
      }
    }
  }
  /// <summary>
  /// Only the first value of an attribute is read. A localKeyId needs value tag 4 (DER OCTET
  /// STRING) and a friendlyName needs tag 30 (DER BMPString). A match with another tag does not
  /// return, so the loop continues, and the method returns "" when nothing qualifies.
  /// </summary>
  private string GetAttribute(PacketList attributes, string oid) {
    int r;
    for(r = 0; r < attributes.r(); r++) {
      Attribute current = (Attribute)attributes.W(r);
      if(current.r.C.Equals(oid)) {
        AsnValue value = current.q.v(0);
        byte[] s = value.s;
        if(oid.Equals("1.2.840.113549.1.9.21") && value.G == 4) {
          return "" + StringUtil.v((byte[])s, 0, s.Length);
        }
        else {
          if(oid.Equals("1.2.840.113549.1.9.20") && value.G == 30) {
            string r2 = StringUtil.b(s, "UTF-16BE");
            // Trailing NUL characters are stripped one at a time. For example, "key\0\0" becomes
            // "key", and a name made only of NULs becomes "".
            while((r2.Length > 0) && (r2[r2.Length - 1] == '\0')) {
              r2 = StringUtil.q(r2, 0, r2.Length - 1);
            }
            return r2;
          }
        }
      }
    }
    return "";
  }
  /// <summary>
  /// A passphrase of "" or "\0" is treated as an empty password that might have been encoded either
  /// way. If the first result fails Asn1Builder.eL, decryption is retried with the other form, and
  /// the retry is kept only if it passes.
  /// </summary>
  private byte[] DecryptWithFallback(byte[] data, string algorithmOid, AsnValue parameters) {
    byte[] result = DecryptContent(data, algorithmOid, parameters);
    // Any other passphrase, or a first result that passes eL, returns at once. An exception from
    // the first attempt is not caught here and propagates.
    if(!(passphrase.Equals("") || passphrase.Equals("\0")) || Asn1Builder.eL(result)) return result;
    string saved = passphrase;
    try {
      // For example, "" is retried as "\0" and "\0" as "". Retry failures are swallowed, and
      // finally restores the caller's passphrase either way.
      passphrase = (passphrase.Equals("")) ? "\0" : "";
      byte[] current = DecryptContent(data, algorithmOid, parameters);
      if(Asn1Builder.eL(current)) result = current;
    }
    catch(Exception) {
    }
    finally {
      passphrase = saved;
    }
    return result;
  }
  private byte[] DecryptContent(byte[] data, string algorithmOid, AsnValue parameters) {
    // The OID 1.2.840.113549.1.5.13 is PBES2. Its parameters hold a key-derivation part (salt,
    // iteration count, PRF) and an encryption scheme part (cipher OID and IV).
    if(algorithmOid.Equals("1.2.840.113549.1.5.13")) {
      Asn1Builder pbes2 = new Asn1Builder(parameters.s);
      Asn1Builder kdf = pbes2.K(0).K(1);
      byte[] salt = kdf.eY();
      int count = kdf.L();
      string prf = kdf.h().eG();
      Asn1Builder scheme = pbes2.K(1);
      string algorithm = scheme.eG();
      byte[] iv = scheme.eY();
      // Only HMAC-SHA256 (1.2.840.113549.2.9) is accepted as the PRF. Any other PRF OID throws 271
      // with the OID in the message.
      if(prf.Equals("1.2.840.113549.2.9")) {
        prf = "hmacsha256";
      }
      else {
        throw new PgpException(271, "Cannot open certificate store: The specified hash algorithm is not supported for PBES2, oid=" + prf);
      }
      // The cipher OIDs are mapped to AES-256-CBC, AES-128-CBC and DES-EDE3-CBC. Any other cipher
      // throws 271.
      if(algorithm.Equals("2.16.840.1.101.3.4.1.42")) {
        algorithm = "AES-256-CBC";
      }
      else if(algorithm.Equals("2.16.840.1.101.3.4.1.2")) {
        algorithm = "AES-128-CBC";
      }
      else if(algorithm.Equals("1.2.840.113549.3.7")) {
        algorithm = "DES-EDE3-CBC";
      }
      else {
        throw new PgpException(271, "Cannot open certificate store: The specified encryption algorithm is not supported for PBES2, oid=" + algorithm);
      }
      return CertificateFactory.DecryptWithCipher(data, passphrase, algorithm, salt, false, prf, count, iv);
    }
    // These are the PKCS#12 PBE OIDs, which set the derived key length. For example, 192 bits
    // gives 24 key bytes, 128 gives 16 and 40 gives 5. An unknown OID keeps 0 and ends up
    // returning ClientConstants.zh.
    int keyBits = 0;
    if(algorithmOid.Equals("1.2.840.113549.1.12.1.1")) {
      keyBits = 128;
    }
    else if(algorithmOid.Equals("1.2.840.113549.1.12.1.2")) {
      keyBits = 40;
    }
    else if(algorithmOid.Equals("1.2.840.113549.1.12.1.3")) {
      keyBits = 192;
    }
    else if(algorithmOid.Equals("1.2.840.113549.1.12.1.4")) {
      keyBits = 128;
    }
    else if(algorithmOid.Equals("1.2.840.113549.1.12.1.5")) {
      keyBits = 128;
    }
    else if(algorithmOid.Equals("1.2.840.113549.1.12.1.6")) {
      keyBits = 40;
    }
    byte[] rgbSalt = parameters.h();
    PbeParameters si = new PbeParameters();
    si.j(rgbSalt);
    PbeKeyDeriver deriver = new PbeKeyDeriver();
    deriver.h(si.l.s);
    // Key and IV derivation use SHA-1 with the salt and si.M.r from the PBE parameters.
    deriver.M("SHA1");
    deriver.f(passphrase);
    try {
      byte[] key = deriver.u(si.M.r, keyBits / 8);
      // The IV is always 8 bytes, which matches the 64-bit block of both 3DES and RC2.
      byte[] initVector = deriver.p(si.M.r, 8);
      System.Security.Cryptography.ICryptoTransform ic = null;
      // The first two OIDs are the RC4 variants and are handed to PbeDecryptor.b with the derived
      // key only.
      if(algorithmOid.Equals("1.2.840.113549.1.12.1.1") || algorithmOid.Equals("1.2.840.113549.1.12.1.2")) {
        return PbeDecryptor.b(data, key);
      }
      else if(algorithmOid.Equals("1.2.840.113549.1.12.1.3") || algorithmOid.Equals("1.2.840.113549.1.12.1.4")) {
        System.Security.Cryptography.SymmetricAlgorithm tripleDes = CryptoHelper.t("3des");
        CryptoHelper.f(tripleDes, System.Security.Cryptography.PaddingMode.PKCS7);
        CryptoHelper.P(tripleDes, System.Security.Cryptography.CipherMode.CBC);
        ic = tripleDes.CreateDecryptor(key, initVector);
        return ic.TransformFinalBlock(data, 0, data.Length);
      }
      else if(algorithmOid.Equals("1.2.840.113549.1.12.1.5") || algorithmOid.Equals("1.2.840.113549.1.12.1.6")) {
        System.Security.Cryptography.SymmetricAlgorithm rc2 = CryptoHelper.t("rc2");
        CryptoHelper.f(rc2, System.Security.Cryptography.PaddingMode.PKCS7);
        CryptoHelper.P(rc2, System.Security.Cryptography.CipherMode.CBC);
        // The RC2 effective key size is set to keyBits, so the 40-bit variant uses 40 effective
        // bits and not the provider default.
        CryptoHelper.v(rc2, keyBits);
        ic = rc2.CreateDecryptor(key, initVector);
        return ic.TransformFinalBlock(data, 0, data.Length);
      }
      return ClientConstants.zh;
    }
    catch(Exception x) {
      // Any failure during derivation or decryption, including a padding error from a wrong
      // password, is reported as 271 with the original exception kept as the inner one.
      throw new PgpException(x, 271, "Cannot open certificate store: The specified password is not correct.");
    }
  }
  /// <summary>
  /// KeyLocalKeyIds and PrivateKeys share indexes. The first exact match wins, and "" is returned
  /// when there is none.
  /// </summary>
  public string GetPrivateKeyByAttribute(string localKeyId) {
    int r;
    for(r = 0; r < KeyLocalKeyIds.r(); r++) {
      string current = (string)KeyLocalKeyIds.W(r);
      if(current.Equals(localKeyId)) return (string)PrivateKeys.W(r);
    }
    return "";
  }
  /// <summary>
  /// The decrypted bytes are parsed as a three-part key structure and then rebuilt per algorithm.
  /// Any parse failure becomes error 500.
  /// </summary>
  private byte[] DecryptPrivateKey(EncryptedKeyInfo info) {
    byte[] r = null;
    if(info != null) {
      string oid = info.I.S.C;
      AsnValue iv = info.I.l;
      r = DecryptWithFallback(info.X.s, oid, iv);
    }
    RawAttribute be = new RawAttribute();
    try {
      be.j(r);
    }
    catch(Exception) {
      throw new PgpException(500, "Private key could not be parsed.");
    }
    // keyAlgorithmOid is written only here and keeps the last key's OID.
    keyAlgorithmOid = be.SecondElement.S.C;
    // For RSA (1.2.840.113549.1.1.1), a new structure is built with version 0 and only the
    // algorithm OID copied. For DSA (1.2.840.10040.4.1) and EC (1.2.840.10045.2.1), the whole
    // algorithm element is reused, so its parameters carry over.
    if(keyAlgorithmOid.Equals("1.2.840.113549.1.1.1")) {
      byte[] rsa_data = StringUtil.o((byte[])be.ThirdElement.s);
      be = new RawAttribute();
      be.FirstElement.r = 0;
      be.SecondElement.S.C = keyAlgorithmOid;
      be.ThirdElement.s = rsa_data;
      return StringUtil.o(be.h());
    }
    else if(keyAlgorithmOid.Equals("1.2.840.10040.4.1")) {
      byte[] dsa_data = StringUtil.o((byte[])be.ThirdElement.s);
      RawAttribute dsa = new RawAttribute();
      dsa.FirstElement.r = 0;
      dsa.SecondElement = be.SecondElement;
      dsa.ThirdElement.s = dsa_data;
      return StringUtil.o(dsa.h());
    }
    else if(keyAlgorithmOid.Equals("1.2.840.10045.2.1")) {
      byte[] ec_data = StringUtil.o((byte[])be.ThirdElement.s);
      RawAttribute ec = new RawAttribute();
      ec.FirstElement.r = 0;
      ec.SecondElement = be.SecondElement;
      ec.ThirdElement.s = ec_data;
      return StringUtil.o(ec.h());
    }
    else if(keyAlgorithmOid.Equals("1.3.101.112") || keyAlgorithmOid.Equals("1.3.101.113")) {
      byte[] eddsa_data = StringUtil.o((byte[])be.ThirdElement.s);
      RawAttribute eddsa = new RawAttribute();
      eddsa.FirstElement.r = 1;
      eddsa.SecondElement = be.SecondElement;
      eddsa.ThirdElement.s = eddsa_data;
      // When the input has no public key, one is derived from the private key for the curve named
      // by the OID and encoded under tag 129, a context-specific [1] primitive tag.
      if(be.RawBytes == null || be.RawBytes.Length == 0) {
        CurveKeyPair current = new CurveKeyPair();
        current.SetCurveByOid(be.SecondElement.S.C);
        Asn1Builder current2 = new Asn1Builder((byte[])eddsa_data);
        current.PrivateKey = current2.eY();
        current.DerivePublicKey();
        Asn1Builder current3 = new Asn1Builder();
        current3.r(current.PublicKey, 129);
        be.RawBytes = current3.eO();
      }
      eddsa.RawBytes = be.RawBytes;
      return StringUtil.o(eddsa.h());
    }
    // Any other key algorithm OID returns null.
    return null;
  }
  public PacketList CertBags = new PacketList();
  public PacketList CertLocalKeyIds = new PacketList();
  public PacketList CertFriendlyNames = new PacketList();
  public PacketList PrivateKeys = new PacketList();
  public PacketList KeyLocalKeyIds = new PacketList();
  public PacketList KeyFriendlyNames = new PacketList();
  public byte[] RawData = ClientConstants.zh;
  public CertificateEntry Certificate = null;
  public AsymmetricKeyStore PrivateKey = null;
  private string passphrase = "";
  private string keyAlgorithmOid = "";
}
internal sealed class CertificateChain {
  /// <summary>
  /// Input must be PKCS#7 SignedData, otherwise error 271 is thrown. After sorting, the certificate
  /// at position 0 becomes LeafCertificate, or null when the set is empty.
  /// </summary>
  public void LoadCertificates(byte[] data) {
    Asn1ContentInfo r = new Asn1ContentInfo();
    r.j(data);
    if(!(r.s.o is SignedDataContent)) throw new PgpException(271, "Blob is not a correct PKCS7 structure.");
    SignedDataContent c = (SignedDataContent)r.s.o;
    int d;
    for(d = 0; d < c.Certificates.u(); d++) {
      ChainCertificates.Add((object)c.Certificates.v(d));
    }
    SortChain(ChainCertificates);
    this.RawData = data;
    LeafCertificate = (ChainCertificates.r() == 0) ? null : new CertificateEntry((CertificateChoice)ChainCertificates.W(0));
  }
  private void SortChain(PacketList certificates) {
    // Zero or one certificate needs no ordering.
    if(certificates.r() <= 1) return;
    PacketList ordered = new PacketList();
    CertificateChoice d = (CertificateChoice)certificates.W(0);
    certificates.n(0);
    ordered.Add((object)d);
    // Starting from the first certificate, each step looks for a candidate whose issuer DN equals
    // the subject DN of the certificate last found, which is one level further from the root. Each
    // one found is placed with M(d, 0), and the walk stops at the first step with no match.
    while(true) {
      CertificateChoice current = FindLinkedCertificate(d, certificates, true);
      if(current != null) {
        d = current;
        ordered.M(d, 0);
      }
      else {
        break;
      }
    }
    // The root-ward walk starts from the last element of ordered.
    d = (CertificateChoice)ordered.W(ordered.r() - 1);
    // Then, from the back, walks toward the root by looking for the issuer of the last
    // certificate added. Certificates that link to neither end are dropped.
    while(true) {
      CertificateChoice current2 = FindLinkedCertificate(d, certificates, false);
      if(current2 != null) {
        d = current2;
        ordered.Add((object)d);
      }
      else {
        break;
      }
    }
    // The list given by the caller is refilled in place, so ChainCertificates itself ends up in
    // chain order.
    certificates.Clear();
    int r;
    for(r = 0; r < ordered.r(); r++) {
      certificates.Add(ordered.W(r));
    }
  }
  /// <summary>
  /// With searchSubordinate true, the method looks for a candidate issued by the given certificate;
  /// with false, it looks for the certificate's issuer. Names are compared as exact strings from
  /// ToDistinguishedName, the first match in list order wins, and n(r) is applied to that candidate
  /// before it is returned.
  /// </summary>
  private CertificateChoice FindLinkedCertificate(CertificateChoice certificate, PacketList candidates, bool searchSubordinate) {
    string issuer = CertificateFactory.ToDistinguishedName(certificate.CertificateValue.p.Y.o);
    string subject = CertificateFactory.ToDistinguishedName(certificate.CertificateValue.p.ass.o);
    int r;
    if(searchSubordinate) {
      for(r = 0; r < candidates.r(); r++) {
        CertificateChoice current = (CertificateChoice)candidates.W(r);
        string current2 = CertificateFactory.ToDistinguishedName(current.CertificateValue.p.Y.o);
        if(subject.Equals(current2)) {
          candidates.n(r);
          return current;
        }
      }
    }
    else {
      for(r = 0; r < candidates.r(); r++) {
        CertificateChoice current3 = (CertificateChoice)candidates.W(r);
        string current4 = CertificateFactory.ToDistinguishedName(current3.CertificateValue.p.ass.o);
        if(issuer.Equals(current4)) {
          candidates.n(r);
          return current3;
        }
      }
    }
    return null;
  }
  public PacketList ChainCertificates = new PacketList();
  public byte[] RawData = ClientConstants.zh;
  public CertificateEntry LeafCertificate = null;
}
/// <summary>
/// Both constructors fill Key from the certificate's p.T through WritePublicKey. Each construction
/// therefore creates a new key object, even for the same certificate.
/// </summary>
internal sealed class CertificateEntry {
  public CertificateChoice Structure = null;
  public AsymmetricKeyStore Key = null;
  public CertificateEntry(CertificateChoice structure) {
    Structure = structure;
    Key = new AsymmetricKeyStore();
    CertificateFactory.WritePublicKey(Key, Structure.CertificateValue.p.T);
  }
  public CertificateEntry(byte[] encoded) {
    Structure = new CertificateChoice();
    Key = new AsymmetricKeyStore();
    Structure.j(encoded);
    CertificateFactory.WritePublicKey(Key, Structure.CertificateValue.p.T);
  }
  public byte[] GetEncoded() {
    // With no structure, the result is ClientConstants.zh.
    return (Structure == null) ? ClientConstants.zh : Structure.GetEncoded();
  }
}
internal sealed class CertificateBag {
  public int Version;
  public string EncryptionOid;
  public string SubjectName;
  public string IssuerName;
  public string ValidityText;
  public byte[] RawContent;
  public byte[] Signature;
  /// <summary>
  /// Optional elements are recognized by their DER tag: 2 is INTEGER, 23 is UTCTime, 48 is SEQUENCE
  /// and 160 is context [0] constructed. index advances only when an element is present, so every
  /// later position depends on which optional elements came before it.
  /// </summary>
  public void Parse(byte[] data) {
    Asn1Builder asn1 = new Asn1Builder(data);
    asn1.ep();
    Asn1Builder tbs = asn1.ex(0);
    RawContent = tbs.v();
    int index = 0;
    if(tbs.ex(index).G() == 2) {
      Version = tbs.ex(index++).L(0);
    }
    SignatureAlgorithm algId = new SignatureAlgorithm();
    algId.IN(tbs.ex(index++).v(), 0);
    EncryptionOid = algId.S.C;
    DistinguishedName name = new DistinguishedName();
    name.j(tbs.ex(index++).v());
    // The name is converted to a distinguished-name string and then normalized, so it matches the
    // form other callers produce with NormalizeDistinguishedName.
    SubjectName = CertificateFactory.NormalizeDistinguishedName(CertificateFactory.ToDistinguishedName(name));
    Utf8Reader target_from = new Utf8Reader();
    target_from.j(tbs.ex(index++).v());
    IssuerName = target_from.t();
    if(tbs.ex(index).G() == 23) {
      Utf8Reader target_until = new Utf8Reader();
      target_until.j(tbs.ex(index++).v());
      ValidityText = target_until.t();
    }
    if(tbs.ex(index).G() == 48) {
      Asn1Builder badks = tbs.ex(index++);
      int r;
      // Each item of the sequence adds its first sub-element's bytes to CertificateBytes and its
      // second sub-element's text to FriendlyNames. Both lists stay index-aligned.
      for(r = 0; r < badks.eL(); r++) {
        Asn1Builder badk = badks.ex(r);
        byte[] badkBytes = badk.ex(0).x(0);
        this.CertificateBytes.Add((object)badkBytes);
        Utf8Reader oidStr = new Utf8Reader(StringUtil.DS(badk.ex(1).x(0)));
        string des = oidStr.t();
        FriendlyNames.Add((object)des);
        if(badk.eL() > 2) {
          byte[] auth_name = badk.ex(2).x(0);
        }
      }
    }
    if(tbs.ex(index).G() == 160) {
      byte[] attributes = tbs.ex(index++).x(0);
    }
    byte[] pubk = asn1.ex(1).x(0);
    // Signature is taken from the third top-level element, after the element at position 1.
    Signature = asn1.ex(2).ee();
  }
  public PacketList CertificateBytes = new PacketList();
  public PacketList FriendlyNames = new PacketList();
}
internal sealed class Pkcs11Store {
  /// <summary>
  /// The expected input is a first line holding the library path, followed by a PEM block labelled
  /// "SECURITY KEY". That block must decode to a DER sequence of exactly 14 elements, which are
  /// stored in StoreAttributes under fixed names.
  /// </summary>
  public void ParsePkcs11Text(string text, string password) {
    try {
      // Line endings are normalized first, so CRLF or CR input still splits at the first line
      // break.
      text = text.Replace("\r\n", "\n").Replace("\r", "\n");
      int newline = text.IndexOf("\n");
      if(newline < 0) throw new PgpException(202, "Invalid PKCS#11 certificate store: PKCS#11 Cryptoki library missed.");
      string libraryPath = StringUtil.q(text, 0, newline);
      string pemText = StringUtil.q(text, newline + 1, text.Length);
      byte[] keyData = CertificateFactory.ReadPemBlock(pemText, "SECURITY KEY");
      Asn1Builder qc = new Asn1Builder(keyData);
      qc.ep();
      if(qc.eL() != 14) throw new PgpException(202, "Invalid PKCS#11 certificate store");
      HashtableHelper.t((IDictionary)StoreAttributes, (object)"PKCS11_DLL_PATH", (object)libraryPath);
      HashtableHelper.t((IDictionary)StoreAttributes, (object)"PKCS11_SLOT_ID", (object)qc.ex(0).L());
      HashtableHelper.t((IDictionary)StoreAttributes, (object)"PKCS11_SLOT_DESC", (object)qc.ex(1).eY());
      HashtableHelper.t((IDictionary)StoreAttributes, (object)"PKCS11_MANUFACTURER_ID", (object)qc.ex(2).eY());
      HashtableHelper.t((IDictionary)StoreAttributes, (object)"PKCS11_HARDWARE_VERSION", (object)qc.ex(3).eY());
      HashtableHelper.t((IDictionary)StoreAttributes, (object)"PKCS11_FIRMWARE_VERSION", (object)qc.ex(4).eY());
      HashtableHelper.t((IDictionary)StoreAttributes, (object)"PKCS11_TOKEN_LABEL", (object)qc.ex(5).eY());
      HashtableHelper.t((IDictionary)StoreAttributes, (object)"PKCS11_TOKEN_MANUFACTURER_ID", (object)qc.ex(6).eY());
      HashtableHelper.t((IDictionary)StoreAttributes, (object)"PKCS11_TOKEN_MODEL", (object)qc.ex(7).eY());
      HashtableHelper.t((IDictionary)StoreAttributes, (object)"PKCS11_SERIAL_NUMBER", (object)qc.ex(8).eY());
      string pub_pem = StringUtil.Dn(qc.ex(9).eY());
      HashtableHelper.t((IDictionary)StoreAttributes, (object)"PKCS11_PUBLIC_KEY_PEM", (object)pub_pem);
      HashtableHelper.t((IDictionary)StoreAttributes, (object)"PKCS11_KEY_ID", (object)qc.ex(10).eY());
      HashtableHelper.t((IDictionary)StoreAttributes, (object)"PKCS11_CERT_NAME", (object)StringUtil.DK(qc.ex(11).eY()));
      // The two handle values are stored as text turned into numbers and cast to ulong.
      // ExportPkcs11Text writes them back as decimal strings.
      HashtableHelper.t((IDictionary)StoreAttributes, (object)"PKCS11_PRIVATE_KEY_HANDLE", (object)(ulong)StringUtil.DJ(StringUtil.Dn(qc.ex(12).eY())));
      HashtableHelper.t((IDictionary)StoreAttributes, (object)"PKCS11_PUBLIC_KEY_HANDLE", (object)(ulong)StringUtil.DJ(StringUtil.Dn(qc.ex(13).eY())));
      // When the public PEM is a certificate, the certificate's own key object is shared as Key.
      // Otherwise the PEM is imported as a bare key, and Pkcs11Certificate stays null.
      if(pub_pem.StartsWith("-----BEGIN CERTIFICATE-----")) {
        Pkcs11Certificate = new CertificateEntry(StringUtil.S(StringUtil.DG(pub_pem), "CERTIFICATE"));
        Key = Pkcs11Certificate.Key;
      }
      else {
        Key = new AsymmetricKeyStore();
        CertificateFactory.ImportPemKey(Key, pub_pem);
      }
      Key.Attributes = StoreAttributes;
    }
    catch(Exception q) {
      // Every exception, including the 202 errors thrown above, is rewrapped as 202 with the inner
      // message appended.
      throw new PgpException(202, "Failed to parse PKCS11 certificate: " + PgpException.b(q));
    }
  }
  /// <summary>
  /// The method writes the same 14 elements in the order ParsePkcs11Text reads them. It needs every
  /// attribute present with the type that parser stored, because each value is cast directly.
  /// </summary>
  public string ExportPkcs11Text(string password) {
    string libraryPath = (string)HashtableHelper.b(StoreAttributes, "PKCS11_DLL_PATH");
    Asn1Builder qc = new Asn1Builder();
    qc.eQ();
    qc.o((int)HashtableHelper.b(StoreAttributes, "PKCS11_SLOT_ID"));
    qc.j((byte[])HashtableHelper.b(StoreAttributes, "PKCS11_SLOT_DESC"));
    qc.j((byte[])HashtableHelper.b(StoreAttributes, "PKCS11_MANUFACTURER_ID"));
    qc.j((byte[])HashtableHelper.b(StoreAttributes, "PKCS11_HARDWARE_VERSION"));
    qc.j((byte[])HashtableHelper.b(StoreAttributes, "PKCS11_FIRMWARE_VERSION"));
    qc.j((byte[])HashtableHelper.b(StoreAttributes, "PKCS11_TOKEN_LABEL"));
    qc.j((byte[])HashtableHelper.b(StoreAttributes, "PKCS11_TOKEN_MANUFACTURER_ID"));
    qc.j((byte[])HashtableHelper.b(StoreAttributes, "PKCS11_TOKEN_MODEL"));
    qc.j((byte[])HashtableHelper.b(StoreAttributes, "PKCS11_SERIAL_NUMBER"));
    qc.j(StringUtil.Dt((string)HashtableHelper.b(StoreAttributes, "PKCS11_PUBLIC_KEY_PEM")));
    qc.j((byte[])HashtableHelper.b(StoreAttributes, "PKCS11_KEY_ID"));
    qc.j(StringUtil.Dt((string)HashtableHelper.b(StoreAttributes, "PKCS11_CERT_NAME")));
    qc.j(StringUtil.Dt(((ulong)HashtableHelper.b(StoreAttributes, "PKCS11_PRIVATE_KEY_HANDLE")).ToString()));
    qc.j(StringUtil.Dt(((ulong)HashtableHelper.b(StoreAttributes, "PKCS11_PUBLIC_KEY_HANDLE")).ToString()));
    qc.eB();
    // Lines are joined with "\n", so output read back by ParsePkcs11Text splits at the same point.
    return "" + libraryPath + "\n-----BEGIN SECURITY KEY-----\n" + StringUtil.x(qc.eO()) + "\n-----END SECURITY KEY-----";
  }
  public CertificateEntry Pkcs11Certificate = null;
  public AsymmetricKeyStore Key = null;
  public System.Collections.Hashtable StoreAttributes = new System.Collections.Hashtable();
}
/// <summary>
/// Subclasses set KeyType (1 for RSA, 2 for DSA). KeyPairInfo receives what CreateSigner returns
/// for the public parts, and KeyParameters receives what CreateVerifier returns for the private
/// parts.
/// </summary>
internal abstract class KeyBuilderBase {
  public abstract int GetBitLength();
  public IPrivateKeyData GetKeyParameters() {
    return KeyParameters;
  }
  public CryptoKey GetKeyPairInfo() {
    return KeyPairInfo;
  }
  public int GetKeyType() {
    return KeyType;
  }
  protected internal static PrivateKeyAlgorithm CreateAlgorithm(string algorithm, string provider) {
    // A non-empty provider selects a named implementation. A null or empty provider uses the
    // default one.
    if((provider != null) && provider.Length > 0) {
      return PrivateKeyAlgorithm.CreateNamed(algorithm, provider);
    }
    else {
      return PrivateKeyAlgorithm.Create(algorithm);
    }
  }
  protected internal IPrivateKeyData KeyParameters = null;
  protected internal CryptoKey KeyPairInfo = null;
  protected internal int KeyType = 0;
}
internal sealed class RsaKeyBuilder : KeyBuilderBase {
  public RsaKeyBuilder() {
    KeyType = 1;
  }
  /// <summary>
  /// Modulus is required, together with at least one exponent. Public-only input leaves
  /// KeyParameters null, and private-only input leaves KeyPairInfo null.
  /// </summary>
  public void BuildRsaKey(string provider) {
    if(Modulus == null) {
      string message = "RSA key data contained no modulus.";
      throw new PgpException(280, message);
    }
    if(PublicExponent == null && PrivateExponent == null) {
      string message = "RSA key data contained no public or private values.";
      throw new PgpException(280, message);
    }
    try {
      PrivateKeyAlgorithm algorithm = KeyBuilderBase.CreateAlgorithm("RSA", provider);
      if(PublicExponent != null) {
        KeyPairInfo = algorithm.CreateSigner(new PrimePair(Modulus, PublicExponent));
      }
      if(PrivateExponent != null) {
        // The full CRT form is used only when the public exponent and both primes are present. Dp,
        // Dq and QInv are computed from PrivateExponent and the primes only when they were not
        // supplied, and given values are kept.
        if(PublicExponent != null && Prime1 != null && Prime2 != null) {
          if(Dp == null) {
            Dp = PrivateExponent.w(Prime1.h(BigNumber.wq));
          }
          if(Dq == null) {
            Dq = PrivateExponent.w(Prime2.h(BigNumber.wq));
          }
          if(QInv == null) {
            QInv = Prime2.C(Prime1);
          }
          this.KeyParameters = algorithm.CreateVerifier(new PrivateKeyParts(Modulus, PublicExponent, PrivateExponent, Prime1, Prime2, Dp, Dq, QInv));
        }
        else {
          // Without the primes or the public exponent, the private key is built from the modulus
          // and private exponent alone.
          this.KeyParameters = algorithm.CreateVerifier(new ValuePair(Modulus, PrivateExponent));
        }
      }
    }
    catch(Exception) {
      // Any provider failure becomes 280, and the original exception is not kept.
      string message = "Could not validate RSA key data.";
      throw new PgpException(280, message);
    }
  }
  public override int GetBitLength() {
    // A builder with no modulus reports 0 bits.
    return (Modulus != null) ? Modulus.a() : 0;
  }
  public BigNumber Modulus = null;
  public BigNumber PublicExponent = null;
  public BigNumber PrivateExponent = null;
  public BigNumber Prime1 = null;
  public BigNumber Prime2 = null;
  public BigNumber Dp = null;
  public BigNumber Dq = null;
  public BigNumber QInv = null;
}
internal sealed class DsaKeyBuilder : KeyBuilderBase {
  public DsaKeyBuilder() {
    KeyType = 2;
  }
  public void BuildDsaKey(string provider) {
    // The domain parameters Prime, SubPrime and Generator are all required, plus at least one of
    // the public and private values.
    if(Prime == null || SubPrime == null || Generator == null) {
      string message = "DSA key data is missing one or more parameters.";
      throw new PgpException(280, message);
    }
    if(PublicValue == null && PrivateValue == null) {
      string message = "DSA key data contained no public or private values.";
      throw new PgpException(280, message);
    }
    // A missing public value is computed from the generator, private value and prime before the
    // try block. Private-only input therefore also reaches the CreateSigner branch.
    if(PublicValue == null) {
      PublicValue = Generator.K(PrivateValue, Prime);
    }
    try {
      PrivateKeyAlgorithm algorithm = KeyBuilderBase.CreateAlgorithm("DSA", provider);
      if(PublicValue != null) {
        KeyPairInfo = algorithm.CreateSigner(new DsaKeyParameters(PublicValue, Prime, SubPrime, Generator));
      }
      if(PrivateValue != null) {
        this.KeyParameters = algorithm.CreateVerifier(new DsaPrivateKeyParameters(PrivateValue, Prime, SubPrime, Generator));
      }
    }
    catch(Exception) {
      // As in the RSA builder, any provider failure is reported as 280 without the inner
      // exception.
      string message = "Could not validate DSA key data.";
      throw new PgpException(280, message);
    }
  }
  public override int GetBitLength() {
    // The bit length is taken from Prime, and it is 0 when Prime is not set.
    return (Prime != null) ? Prime.a() : 0;
  }
  public BigNumber PrivateValue = null;
  public BigNumber Prime = null;
  public BigNumber SubPrime = null;
  public BigNumber Generator = null;
  public BigNumber PublicValue = null;
}
}
