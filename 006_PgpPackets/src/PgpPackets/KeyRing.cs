/*
 * Keeps an in-memory list of PgpKey objects and moves it to and from key files, raw bytes and
 * newly generated keys. Loading clears the list, decodes ASCII armor when present, parses packets
 * with KeyRing2.ParseKeyRing and folds public and secret entries that export the same public key
 * into one PgpKey. Imports are parsed into a separate KeyRing or a single PgpKey and merged by
 * PushKey. Saving gathers public and/or secret packets per key and serializes them with
 * KeyRing2.ExportKeyRings. Log lines, parse errors and key notifications all go to the optional
 * KeyRingMonitor, so with no callback the ring runs silently.
 */
using System;
using System.IO;

namespace PgpPackets {
  internal sealed class KeyRing : KeyBase {

    #region Private Fields & Methods

    /// <summary>
    /// While null, DebugInfo, InfoMessage, NotifyKeyImported and the error forwarding in LoadData
    /// all do nothing.
    /// </summary>
    private KeyRingMonitor callback;

    /// <summary>
    /// GetKeys returns this same list, so callers see later loads, deletes and imports.
    /// </summary>
    private PacketList keys = new PacketList(); // PGP keys

    private ByteBuffer2 textBuffer = new ByteBuffer2();
    /// <summary>
    /// Passed to KeyRing2.ParseKeyRing by LoadData; rings created internally for imports start with
    /// false whatever this value is.
    /// </summary>
    private bool allowUnverified;
   

    #endregion

    #region Public methods

    internal KeyRing() {
      callback = null;
      allowUnverified = false;

      // Init PGP keylist.
      ClearKeys();
    }

    /// <summary>
    /// Replaces the whole key list. When ArmorUtil.i accepts the arguments, pathName is combined
    /// with each file name through ArmorUtil.j, and the public file loads before the secret one
    /// into the same list, so CombinePublicAndSecretKeys can attach secret parts to keys already
    /// present. A candidate that fails the Eg check or is a URI string is skipped with only a debug
    /// message. Otherwise pathName itself is read.
    /// </summary>
    public void LoadKeyring(String pathName, String publicKeyFileName, String secretKeyFileName) {

      // User can specify a directory to scan for keyring file or
      // specify keyring file directly by full path name.
      ByteBuffer2 dir = new ByteBuffer2();
      ByteBuffer2 tmpData = new ByteBuffer2();
      ByteBuffer2 tmpData1 = new ByteBuffer2();

      tmpData1.W("Starting to load keys from \"");
      tmpData1.L(pathName);
      tmpData1.L("\", secret key file name \"");
      tmpData1.L(secretKeyFileName);
      tmpData1.L("\", public key file name \"");
      tmpData1.L(publicKeyFileName);
      tmpData1.L("\"");
      DebugInfo(tmpData1.r());
      ClearKeys();

      if (ArmorUtil.i(pathName, publicKeyFileName, secretKeyFileName)) {
        // specified by directory, try to load public keys file & secret keys file
        ArmorUtil.j(pathName, publicKeyFileName, dir);

        if (ArmorUtil.Eg(dir.r()) && !ArmorUtil.IsUriString(dir.r())) {
          tmpData1.W("Starting to load all public keys from \"");
          tmpData1.L(dir.r());
          tmpData1.L("\"");
          DebugInfo(tmpData1.r());
          ArmorUtil.K(dir.r(), tmpData);
          LoadData(tmpData);
        } else {
          tmpData1.W("Public keys file \"");
          tmpData1.L(dir.r());
          tmpData1.L("\" not existed");
          DebugInfo(tmpData1.r());
        }

        ArmorUtil.j(pathName, secretKeyFileName, dir);

        if (ArmorUtil.Eg(dir.r()) && !ArmorUtil.IsUriString(dir.r())) {
          tmpData1.W("Starting to load all secret keys from \"");
          tmpData1.L(dir.r());
          tmpData1.L("\"");
          DebugInfo(tmpData1.r());
          ArmorUtil.K(dir.r(), tmpData);
          LoadData(tmpData);
        } else {
          tmpData1.W("Secret keys file \"");
          tmpData1.L(dir.r());
          tmpData1.L("\" not existed");
          DebugInfo(tmpData1.r());
        }
      } else {
        // specified by file directly
        ArmorUtil.K(pathName, tmpData);
        LoadData(tmpData);
      }

      // An empty result is only reported as a warning, never thrown.
      if (this.keys.r() <= 0) {
        InfoMessage("No key found in keyring");
      }
    }

    public void LoadKeyData(byte[] data, int len) {

      ByteBuffer2 tmpData = new ByteBuffer2();

      DebugInfo("Starting to load keys from data");
      ClearKeys();

      tmpData.X(data, len);
      this.LoadData(tmpData);
    }

    public PacketList GetKeys() {
      return keys;
    }

    public void SetCallback(KeyRingMonitor er) {
      callback = er;
    }

    public bool IsAllowUnverified() {
      return allowUnverified;
    }

    public void SetAllowUnverified(bool mode) {
      allowUnverified = mode;
    }

    /// <summary>
    /// Checks paths without touching the key list. In directory mode each resolved file is reported
    /// as OK or not existed; in single-file mode only pathName is checked. Error 115 is thrown only
    /// when both parts are unavailable, so a directory holding just one of the two files passes.
    /// </summary>
    public void CheckKeyringFiles(String pathName, String publicKeyFileName, String secretKeyFileName) {

      // User can specify a directory to scan for keyring file or
      // specify keyring file directly by full path name.
      ByteBuffer2 dir = new ByteBuffer2();
      bool needs_publicKey = false;
      bool needs_secretKey = false;
      ByteBuffer2 tmpData = new ByteBuffer2();

      tmpData.W("Starting to check keyring file \"");
      tmpData.L(pathName);
      tmpData.L("\", secret key file name \"");
      tmpData.L(secretKeyFileName);
      tmpData.L("\", public key file name \"");
      tmpData.L(publicKeyFileName);
      tmpData.L("\"");
      DebugInfo(tmpData.r());

      if (ArmorUtil.i(pathName, publicKeyFileName, secretKeyFileName)) {
        // specified by directory, try to check public keys file & secret keys file
        ArmorUtil.j(pathName, publicKeyFileName, dir);

        if (!ArmorUtil.Eg(dir.r()) || ArmorUtil.IsUriString(dir.r())) {
          needs_publicKey = true;
        }

        tmpData.W("Public keys file \"");
        tmpData.L(dir.r());
        tmpData.L("\" ");
        tmpData.L(needs_publicKey ? "not existed" : "OK");
        InfoMessage(tmpData.r());

        ArmorUtil.j(pathName, secretKeyFileName, dir);

        if (!ArmorUtil.Eg(dir.r()) || ArmorUtil.IsUriString(dir.r())) {
          needs_secretKey = true;
        }

        tmpData.W("Secret keys file \"");
        tmpData.L(dir.r());
        tmpData.L("\" ");
        tmpData.L(needs_secretKey ? "not existed" : "OK");
        InfoMessage(tmpData.r());
      } else {
        // specified by file directly
        if (!ArmorUtil.Eg(pathName)) {
          needs_secretKey = true;
          needs_publicKey = true;
        }
      }

      if (needs_publicKey && needs_secretKey) {
        throw new PgpException(115, "Invalid Keyring file path");
      }
    }

    /// <summary>
    /// In directory mode public packets go to one file (mode 1) and secret packets to the other
    /// (mode 2); otherwise both go to pathName (mode 3). IOException is rethrown as PgpException
    /// 116, so the public file may already be written when the secret one fails.
    /// </summary>
    public void SaveKeyring(String pathName, String publicKeyFileName, String secretKeyFileName) {
      
      // User can specify a directory to scan for keyring file or
      // specify keyring file directly by full path name.
      ByteBuffer2 tmpData = new ByteBuffer2();

      tmpData.W("Starting to save current keyring to \"");
      tmpData.L(pathName);
      tmpData.L("\"");
      DebugInfo(tmpData.r());

      try {
        if (ArmorUtil.i(pathName, publicKeyFileName, secretKeyFileName)) {
          // specified by directory, save public keys file & secret keys file
          ByteBuffer2 dir1 = new ByteBuffer2();
          ArmorUtil.j(pathName, publicKeyFileName, dir1);
          SaveData(dir1.r(), 1);

          ArmorUtil.j(pathName, secretKeyFileName, dir1);
          SaveData(dir1.r(), 2);
        } else {
          SaveData(pathName, 3);
        }

        DebugInfo("Finished saving current keyring");
      }
      catch (IOException ex) {
        throw new PgpException(116, "Save keyring error: " + PgpException.b(ex));
      }
    }

    /// <summary>
    /// With overwrite set and keyId empty or "*", every source key is loaded into a temporary
    /// KeyRing, checked first so a bad path throws 115, and merged through PushKey. That ring has
    /// no callback, so its loading messages and parse errors are not reported. Otherwise one PgpKey
    /// is built for keyId and merged.
    /// </summary>
    public void ImportKeyFile(String pathName, String publicKeyFileName, String secretKeyFileName, ByteBuffer2 keyId, bool overwrite) {

      // Import key with KeyId specified
      ByteBuffer2 tmpData = new ByteBuffer2();

      tmpData.W("Starting to import key \"");
      tmpData.L(keyId.r());
      tmpData.L("\" from file \"");
      tmpData.L(pathName);
      tmpData.L("\", secret key file name \"");
      tmpData.L(secretKeyFileName);
      tmpData.L("\", public key file name \"");
      tmpData.L(publicKeyFileName);
      tmpData.L("\"");
      DebugInfo(tmpData.r());

      if (overwrite && (keyId.C() == 0 || keyId.R("*"))) {
        // "Import all"
        KeyRing nkr = new KeyRing();

        nkr.CheckKeyringFiles(pathName, publicKeyFileName, secretKeyFileName);
        nkr.LoadKeyring(pathName, publicKeyFileName, secretKeyFileName);

        PacketList tmp = nkr.GetKeys();

        for (int i = 0; i < tmp.r(); i++) {
          PgpKey k = (PgpKey)tmp.W(i);
          // keyId is the caller's buffer: while it is empty or "*", it is cleared and refilled by
          // WriteCertifications of the current key, so the caller's value changes during the loop.
          if (keyId.C() == 0 || keyId.R("*")) {
            keyId.j();
            k.WriteCertifications(keyId);
          }

          PushKey(k, keyId);
        }
      } else {
        // Import the specified key.
        PgpKey k = new PgpKey();

        k.InitFromFiles(pathName, publicKeyFileName, secretKeyFileName, keyId.r());
        PushKey(k, keyId);
      }

      DebugInfo("Finished key importing");
    }

    /// <summary>
    /// Byte-array counterpart of ImportKeyFile, using LoadKeyData for the import-all path and
    /// InitFromBytes for a single key.
    /// </summary>
    public void ImportKeyData(byte[] data, int len, ByteBuffer2 keyId, bool overwrite) {

      ByteBuffer2 tmpData = new ByteBuffer2();

      tmpData.W("Starting to import key \"");
      tmpData.L(keyId.r());
      tmpData.L("\" from data (length = ");
      tmpData.f(len);
      tmpData.L(")");
      DebugInfo(tmpData.r());

      if (overwrite && (keyId.C() == 0 || keyId.R("*"))) {
        // Import all keys, overwriting the existing ones.

        KeyRing nkr = new KeyRing();

        nkr.LoadKeyData(data, len);

        PacketList tmp = nkr.GetKeys();
        for (int i = 0; i < tmp.r(); i++) {

          PgpKey k = (PgpKey)tmp.W(i);
          if (keyId.C() == 0 || keyId.R("*")) {
            keyId.j();
            k.WriteCertifications(keyId);
          }

          PushKey(k, keyId);
        }
      } else {
        // Import the specified key.
        PgpKey k = new PgpKey();

        k.InitFromBytes(data, len, keyId.r());

        PushKey(k, keyId);
      }

      DebugInfo("Finished key importing");
    }

    /// <summary>
    /// A null or empty name becomes "*" in FindKey, which deletes the first key in the list; no
    /// match throws 114.
    /// </summary>
    public void DeleteKey(String name) {

      ByteBuffer2 tmpData = new ByteBuffer2();
      tmpData.W("Starting to delete key \"");
      tmpData.L(name);
      tmpData.L("\"");
      DebugInfo(tmpData.r());

      PgpKey key = FindKey(name);
      if (key == null) throw new PgpException(114, ArmorUtil.GetErrorMessage(114));

      NotifyKeyImported(key, true, true);
      keys.Remove(key);

      DebugInfo("The key is deleted");
    }

    /// <summary>
    /// Checks run in this order, each with its own code: user id via Ey (121), password unless
    /// allowEmptyPassword (122), keyFlags containing 0x02 (124), signature hash (126), symmetric
    /// algorithm (125), public-key algorithm (109). Example: keyFlags 0x0C lacks 0x02 and fails
    /// before any algorithm is examined.
    /// </summary>
    public PgpKey CreateKey(String name, String password, int keyLength, int subKeyLength, int keyFlags,
                   String signatureHash, String keyEncAlgorithm, String pubKeyAlgorithm,
                   String eccAlgorithm, String subKeyAlgorithm, String subKeyCurve, int subPubKeyLength,
                   uint validityTime, bool algMigrationSupport, bool allowEmptyPassword) {

      bool legacyRsa = false;
      ByteBuffer2 tmpData = new ByteBuffer2();

      tmpData.W("UserId: ");
      tmpData.L(name);
      tmpData.L(", KeyLength: ");
      tmpData.f(keyLength);
      tmpData.L(", SubKeyLength: ");
      tmpData.f(subKeyLength);
      tmpData.L(", KeyFlags: ");
      tmpData.f(keyFlags);
      tmpData.L(", Signature algorithm: ");
      tmpData.L(signatureHash);
      tmpData.L(", Symmetric algorithm: ");
      tmpData.L(keyEncAlgorithm);
      tmpData.L(", Public Key algorithm: ");
      tmpData.L(pubKeyAlgorithm);
      tmpData.f(keyLength);
      tmpData.L(", ECC algorithm: ");
      tmpData.L(eccAlgorithm);
      tmpData.L(", SubKey algorithm: ");
      tmpData.L(subKeyAlgorithm);
      tmpData.L(", SubKey curve: ");
      tmpData.L(subKeyCurve);
      tmpData.L(", Validity Time: ");
      tmpData.A((long)validityTime);
      tmpData.L(" sec");
      InfoMessage(tmpData.r());

      if (!ArmorUtil.Ey(name)) {
        throw new PgpException(121, ArmorUtil.GetErrorMessage(121));
      }

      if (!allowEmptyPassword && ArmorUtil.IsNullOrEmpty(password)) {
        throw new PgpException(122, ArmorUtil.GetErrorMessage(122));
      }

      if ((keyFlags & 0x02) == 0) {
        throw new PgpException(124, "Key must support signing. KeyUsage flag must include 0x02.");
      }

      if (!ArmorUtil.K(AlgorithmTables.PreferredCiphers, 7, ArmorUtil.ParseHashAlgorithm(signatureHash))) {
        tmpData.W("Unsupported hash: ");
        tmpData.L(signatureHash);
        tmpData.L(".");
        throw new PgpException(126, tmpData.r());
      }

      if (!ArmorUtil.K(AlgorithmTables.PreferredHashes, 8, ArmorUtil.ParseSymmetricAlgorithm(keyEncAlgorithm))) {
        tmpData.W("Unsupported symmetric algorithm: ");
        tmpData.L(keyEncAlgorithm);
        tmpData.L(".");
        throw new PgpException(125, tmpData.r());
      }

      // A match on RSA-LEGACY becomes RSA for the lookup and is remembered in legacyRsa for
      // PgpKey.CreateKey.
      tmpData.W(pubKeyAlgorithm);
      tmpData.W();
      if (tmpData.R("RSA-LEGACY")) {
        pubKeyAlgorithm = "RSA";
        legacyRsa = true;
      }

      if (!ArmorUtil.K(AlgorithmTables.PublicKeyAlgorithms, 5, ArmorUtil.ParsePublicKeyAlgorithm(pubKeyAlgorithm))) {
        tmpData.W("Unsupported public key algorithm: ");
        tmpData.L(pubKeyAlgorithm);
        tmpData.L(".");
        throw new PgpException(109, tmpData.r());
      }

      // SUBKEY

      byte pka = ArmorUtil.ParsePublicKeyAlgorithm(pubKeyAlgorithm);
      // subKeyCurveOID stays 0 unless the primary algorithm id is 19 or 22, and subKeyEdDSAKey
      // stays -1 unless the subkey type is 18, 19 or 22.
      byte subKeyValueType = ArmorUtil.A(pka, subKeyAlgorithm, subPubKeyLength);

      int subKeyCurveOID = 0;
      int subKeyEdDSAKey = -1;
      if ((pka == 19) || (pka == 22)) {
        subKeyCurveOID = ArmorUtil.Es(pka, eccAlgorithm);
      }

      if ((subKeyValueType == 19) || (subKeyValueType == 22) || (subKeyValueType == 18)) {
        subKeyEdDSAKey = ArmorUtil.j(pka, eccAlgorithm, subKeyAlgorithm, subKeyCurve);
      }

      // Only CryptographicException is converted, to 124; the key is notified and appended only
      // after creation succeeds, so a failure leaves the list unchanged.
      try {
        PgpKey key = PgpKey.CreateKey(name, password, keyFlags, ArmorUtil.ParseHashAlgorithm(signatureHash), ArmorUtil.ParseSymmetricAlgorithm(keyEncAlgorithm),
            pka, subKeyCurveOID, subKeyValueType, subKeyEdDSAKey, keyLength, subKeyLength, validityTime, legacyRsa, algMigrationSupport);

        DebugInfo("The key is created");

        NotifyKeyImported(key, true, true);
        keys.Add(key);
        return key;
      }
      catch (System.Security.Cryptography.CryptographicException e) {
        throw new PgpException(e, 124, "Cannot create key.");
      }
    }

    public void ClearKeys() {
      keys.Clear();
    }

    #endregion

    #region Private methods

    /// <summary>
    /// outputData is fully built before the file is opened. Errors while writing propagate, but an
    /// IOException from IY in finally is swallowed so it cannot replace the original exception.
    /// </summary>
    private void SaveData(String pathName, int mode) {

      // mode == 1 : only save public
      // mode == 2 : only save secret
      // mode == 3 : save all
      ByteBuffer2 outputData = new ByteBuffer2();
      ByteBuffer2 tmpData = new ByteBuffer2();

      tmpData.W("Starting to save all ");
      tmpData.L(mode == 1 ? "public" : mode == 2 ? "secret" : "public and secret");
      tmpData.L(" keys to \"");
      tmpData.L(pathName);
      tmpData.L("\"");
      DebugInfo(tmpData.r());

      SaveKeys(mode, outputData);

      FileContentStream file = null;

      try {
        file = new FileContentStream(pathName);
        file.Il(outputData.m());
      }
      finally {
        if (file != null) {
          try {
            file.IY();
          }
          catch (IOException) {

          }

        }
      }
    }

    /// <summary>
    /// keyType is tested as bits, 0x01 public and 0x02 secret, so 3 selects both, with each key's
    /// public packet added before its secret one. The monitor is notified for each selected part of
    /// every key even when that part is missing, but only existing parts are exported.
    /// </summary>
    private void SaveKeys(int keyType, ByteBuffer2 output) {

      PacketList keyPackets = new PacketList();
      ByteBuffer2 tmpData = new ByteBuffer2();

      for (int i = 0; i < this.keys.r(); i++) {
        PgpKey key = (PgpKey)this.keys.W(i);

        tmpData.W("Saving key: ");
        key.WriteCertifications(tmpData);
        DebugInfo(tmpData.r());

        if ((keyType & 0x01) != 0) {
          NotifyKeyImported(key, true, false);
          if (key.HasPublicKeyPart()) {
            keyPackets.Add(key.GetOrCreatePublicKey());
          } // public
        }

        if ((keyType & 0x02) != 0) {
          NotifyKeyImported(key, false, true);
          if (key.HasSecretKeyPart()) {
            keyPackets.Add(key.GetSecretKeyData());
          }  // private
        }
      }

      // Generate and output data
      KeyRing2.ExportKeyRings(keyPackets, output);
    }

    /// <summary>
    /// Null or empty input returns at once. When ArmorUtil.EC accepts the first byte, armor blocks
    /// are parsed until data.C() reaches zero and their joined binary output replaces data, so
    /// concatenated armored blocks load as one binary stream.
    /// </summary>
    private void LoadData(ByteBuffer2 data) {

      if (data == null || data.C() <= 0) return;

      // judge the file type to set data reader
      if (ArmorUtil.EC(data.m()[0])) {
        // the input key is armored
        InfoMessage("Key file is ASCII armored, starting to decode");
        ArmorStream armor = new ArmorStream();
        ByteBuffer2 bufFileData = new ByteBuffer2();
        while (data.C() > 0) {
          armor.ParseArmor(data, true);
          bufFileData.k(armor.GetBinaryData(), armor.GetBinaryLength());
        }

        data.LP(bufFileData);
      }

      PacketList keyList = new PacketList();

      InfoMessage("Starting to decode PGP keys");

      HeaderList errors = new HeaderList();
      // Parse problems are gathered in errors, not thrown; each becomes FireError 117 only when a
      // callback is set, and the keys that did parse are still combined.
      KeyRing2.ParseKeyRing(data.m(), data.C(), keyList, allowUnverified, errors);

      if (errors.f() > 0 && callback != null) {
        int i;
        for (i = 0; i < errors.f(); i++) {
          this.callback.FireError(117, errors.t(i));
        }
      }

      InfoMessage("Starting to combine public and secret keys");
      CombinePublicAndSecretKeys(keyList);
    }

    /// <summary>
    /// A revoked entry always becomes a new PgpKey, even if a matching key exists. Any other entry
    /// looks up a key by the string its public key exports (tmpSer is cleared first so the previous
    /// export does not leak in) and sets the secret part if it has one, else the public part.
    /// </summary>
    private void CombinePublicAndSecretKeys(PacketList keyList) {

      if (keyList == null || keyList.r() <= 0) return;

      ByteBuffer2 tmpSer = new ByteBuffer2();

      for (int i = 0; i < keyList.r(); i++) {

        KeyRing2 keyTmp = (KeyRing2)keyList.W(i);

        PgpKey targetKey = null;
        if (keyTmp.IsRevoked()) {
          InfoMessage("Found a revocation certification");
          // revocation certification
          targetKey = new PgpKey();
          keys.Add(targetKey);
          targetKey.SetPublicKey(keyTmp);
        }
        else {

          tmpSer.j();
          keyTmp.ExportPublicKey(tmpSer);

          targetKey = FindKey(tmpSer.r());

          if (targetKey == null) {
            // new key, new user id/user attribute
            targetKey = new PgpKey();
            keys.Add(targetKey);
          }

          if (keyTmp.HasSecretKey()) {
            targetKey.SetSecretKey(keyTmp);
            NotifyKeyImported(targetKey, false, true);
          }
          else {
            targetKey.SetPublicKey(keyTmp);
            NotifyKeyImported(targetKey, true, false);
          }
        }//else
      }//for
    }

    /// <summary>
    /// Matches by the string WriteSignatures gives. Found with IsPublicKeyValid true: RevokeWith is
    /// applied. Found otherwise: present parts replace the existing ones and SyncKeys gets a mask,
    /// 0x03 when both were present. Not found: IsPublicKeyValid true throws 114, otherwise the key
    /// is appended.
    /// </summary>
    private void PushKey(PgpKey newKey, ByteBuffer2 keyId) {

      // Find Key with such KeyId
      // 1. NOT found, add to key list and return
      // 2. Found, do revocation or add user id (attribute)
      ByteBuffer2 tmp = new ByteBuffer2();
      newKey.WriteSignatures(tmp);
      PgpKey targetKey = FindKey(tmp.r());
      if (targetKey != null) {
        // Found the key
        if (newKey.IsPublicKeyValid()) {
          targetKey.RevokeWith(newKey);
        }
        else {
          int type = 0;
          if (newKey.HasPublicKeyPart()) {
            type |= 0x01;
            targetKey.SetPublicKey(newKey.GetOrCreatePublicKey());
          }

          if (newKey.HasSecretKeyPart()) {
            type |= 0x02;
            targetKey.SetSecretKey(newKey.GetSecretKeyData());
          }

          targetKey.SyncKeys(type);
        }//if
      }
      else {
        // Not Found
        if (newKey.IsPublicKeyValid()) {
          throw new PgpException(114, "Cannot find the key to revoke.");
        }

        // add this key to the key list
        keys.Add(newKey);
      }
    }

    private void DebugInfo(string any) {
      if (callback != null) callback.LogMessage(any);
    }

    private void InfoMessage(string any) {
      if (callback != null) callback.LogWarning(any);
    }

    private void NotifyKeyImported(PgpKey key, bool publicPart, bool secretPart) {
      if (callback != null) callback.OnKeyImported(key, publicPart, secretPart);
    }

    /// <summary>
    /// A null or empty name becomes "*", which returns the first key untested. Otherwise keys are
    /// tried in order with CanRevoke, then ContainsUserId, so an earlier key wins over a later one
    /// matching the same text; no match or an empty list gives null.
    /// </summary>
    internal PgpKey FindKey(String name) {

      ByteBuffer2 tmpData = new ByteBuffer2();

      tmpData.W("Trying find key \"");
      tmpData.L(name);
      tmpData.L("\"");
      DebugInfo(tmpData.r());

      if (keys == null || keys.r() <= 0) return null;

      if (ArmorUtil.IsNullOrEmpty(name)) name = "*";

      ByteBuffer2 temp = new ByteBuffer2();
      temp.W(name);
      if (temp.R("*")) return (PgpKey)keys.W(0);

      for (int i = 0; i < keys.r(); i++) {
        PgpKey p = (PgpKey)keys.W(i);
        if (p.CanRevoke(name) || p.ContainsUserId(name)) {

          InfoMessage("Key is found");

          return p;
        }
      }

      InfoMessage("Cannot find specified key");

      return null;
    }

    #endregion

    #region C#Methods

    /// <summary>
    /// textBuffer is cleared first so repeated calls do not accumulate; key texts are joined with
    /// no separator.
    /// </summary>
    override public String ToString() {
      int i;

      textBuffer.j();
      for (i = 0; i < keys.r(); i++) {
        PgpKey key = (PgpKey)keys.W(i);
        textBuffer.L(key.ToString());
      }

      return textBuffer.r();
    }

    #endregion
  }
}
