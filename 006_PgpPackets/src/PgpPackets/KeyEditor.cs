/*
 * Wraps a keyring and one current key behind a command API for listing, importing, creating,
 * signing, revoking and exporting keys. Most public operations pack their arguments into an object
 * array and call Dispatch, which switches on an operation number to a private Do method and, if a
 * PgpException escapes, reports it to listeners before rethrowing. The Do methods mostly act on
 * currentKey, which SetCurrentKey always replaces with a non-null key wired back to this editor as
 * monitor and passphrase provider. Settings live in fields that Config reads and writes by name,
 * and they feed key creation, signing and revocation. Listing clears listOutput, and the Print
 * methods then append tab-separated rows that the call returns; log text and events go to the
 * owning KeyManager, if there is one, filtered by logLevel.
 */
using System.Text;

namespace PgpPackets
{
	using System.IO;
	/// <summary>
	/// Acts as its own KeyRingMonitor. It is handed to the keyring and to the current key, so the
	/// overrides near the end receive their callbacks and turn them into log text, owner events and
	/// list rows.
	/// </summary>
	internal sealed class KeyEditor : KeyRingMonitor
	{
		/// <summary>
		/// Never null once the constructor has run, because SetCurrentKey swaps a null argument for
		/// a fresh empty PgpKey.
		/// </summary>
		private PgpKey currentKey;
		/// <summary>
		/// Path given to the last LoadKeyring call, or empty after InitDefaults and DoReset.
		/// </summary>
		private ByteBuffer2 keyringPath = new ByteBuffer2();
		private KeyRing keyRing = new KeyRing();
		/// <summary>
		/// Collects the tab-separated rows written by AppendListLine during a listing call; each
		/// listing operation clears it first and then returns its text.
		/// </summary>
		private ByteBuffer2 listOutput = new ByteBuffer2();
		/// <summary>
		/// Holds the armored revocation certificate from the last DoRevokeKey. It is cleared at the
		/// start of each revoke, so it is empty if that revoke fails.
		/// </summary>
		private ByteBuffer2 revocationOutput = new ByteBuffer2();
		private ByteBuffer2 signatureHashAlgorithm = new ByteBuffer2();
		private ByteBuffer2 keyEncryptionAlgorithm = new ByteBuffer2();
		private ByteBuffer2 publicKeyAlgorithm = new ByteBuffer2();
		private ByteBuffer2 subkeyAlgorithm = new ByteBuffer2();
		private ByteBuffer2 curve = new ByteBuffer2();
		private ByteBuffer2 subkeyCurve = new ByteBuffer2();
		/// <summary>
		/// Base names joined to the keyring path when the keyring is loaded, saved or imported
		/// into. LoadKeyring compares them against their defaults.
		/// </summary>
		private ByteBuffer2 publicKeyringFile = new ByteBuffer2();
		private ByteBuffer2 secretKeyringFile = new ByteBuffer2();
		private ByteBuffer2 revocationReason = new ByteBuffer2();
		/// <summary>
		/// Key length passed to key creation. It also stands in for the subkey length when
		/// subkeyLength is 0.
		/// </summary>
		private int publicKeyLength;
		/// <summary>
		/// Zero means "use publicKeyLength": CreateKey and AddSubkey pick publicKeyLength whenever
		/// this is not positive.
		/// </summary>
		private int subkeyLength;
		private int keyUsage;
		private int subkeyUsage;
		/// <summary>
		/// Validity period in days. It is turned into seconds by ArmorUtil.DaysToSeconds before it
		/// reaches key or subkey creation.
		/// </summary>
		private int keyValidityTime;
		/// <summary>
		/// Log threshold checked by the Log and On overrides: 1 passes LogMessage, 2 adds
		/// LogWarning and packet and key dumps, and 3 adds OnError text and the fuller dump forms.
		/// </summary>
		private int logLevel;
		private bool importAllKeys;
		/// <summary>
		/// When true, DoCreateKey and SelectSignatureHash may replace the configured signature hash
		/// with one picked by ArmorUtil.SelectHashAlgorithm.
		/// </summary>
		private bool autoSelectHash;
		private bool createRsaSubkeyForEncrypt;
		private bool allowEmptyPassword;
		/// <summary>
		/// Passed as the second argument to currentKey.ChangePassphrase by DoSetPassphrase.
		/// </summary>
		private bool passphraseFlag;
		/// <summary>
		/// Passed to the revocation call in DoRevokeKey together with revocationReason.
		/// </summary>
		private int revocationCode;
		/// <summary>
		/// Exposed through GetSignatureClass and SetSignatureClass and the KeySelectionMethod
		/// setting. It is passed to the signing calls in DoSignUserId, DoRevokeKey and
		/// DoAddRevoker.
		/// </summary>
		private int keySelectionMethod;
		/// <summary>
		/// Stays null when the host is not a KeyManager, and then every Fire method and RaiseStatus
		/// does nothing.
		/// </summary>
		private KeyManager owner = null;
		/// <summary>
		/// Defaults are set before the keyring and the first key are wired to this monitor.
		/// keySelectionMethod is set last because InitDefaults does not touch it.
		/// </summary>
		public KeyEditor(object host, object settings) :
			base(settings)
		{
			if (host is KeyManager) {
				owner = (KeyManager)(host);
			}
			InitDefaults();
			keyRing.SetCallback(this);
			currentKey = new PgpKey();
			currentKey.SetMonitor(this);
			currentKey.SetPassphraseProvider(this);
			keySelectionMethod = 2;
		}
		public PgpKey GetCurrentKey()
		{
			return currentKey;
		}
		/// <summary>
		/// Both hooks are attached again on each call, so a key taken from the keyring reports back
		/// to this editor as soon as it becomes current.
		/// </summary>
		public void SetCurrentKey(PgpKey key)
		{
			currentKey = ((key != null) ? key : new PgpKey());
			currentKey.SetMonitor(this);
			currentKey.SetPassphraseProvider(this);
		}
		public string GetListOutput()
		{
			return keyringPath.GetString();
		}
		/// <summary>
		/// Keys are dropped first. If LoadKeyring on the keyring throws, the old keys are gone but
		/// keyringPath still holds the previous path, because it is only stored after a load
		/// succeeds.
		/// </summary>
		public void LoadKeyring(string path)
		{
			keyRing.ClearKeys();
			// An empty path only skips loading while both file names are still the defaults. With
			// a custom file name set, an empty path is still handed to the keyring.
			if (ArmorUtil.IsNullOrEmpty(path) && publicKeyringFile.Matches("pubring.gpg") && secretKeyringFile.Matches("secring.gpg")) {
				this.SetCurrentKey(null);
			} else {
				keyRing.LoadKeyring(path, publicKeyringFile.GetString(), secretKeyringFile.GetString());
				// Selects a key matching "*" from the loaded keyring as the new current key. If
				// none is found, SetCurrentKey falls back to an empty key.
				this.SetCurrentKey(keyRing.FindKey("*"));
			}
			keyringPath.SetString(path);
		}
		public int GetSignatureClass()
		{
			return keySelectionMethod;
		}
		public void SetSignatureClass(int value)
		{
			keySelectionMethod = value;
		}
		public int GetPrimaryKeyUsageFlags()
		{
			return currentKey.GetEncryptionSubkeyCount();
		}
		public string ListKeys()
		{
			return Dispatch(0, null);
		}
		public void ReadKeyring(string path)
		{
			Dispatch(1, new object[] { path });
		}
		public void ImportKeys(string path, string userId)
		{
			Dispatch(2, new object[] { path, userId });
		}
		public void ImportBinaryKey(byte[] data, string userId)
		{
			// The length is taken from the array here, so DoImportBinaryKey always receives the
			// whole buffer.
			int len = data.Length;
			Dispatch(16, new object[] { data, len, userId });
		}
		public void DeleteKey(string userId)
		{
			Dispatch(3, new object[] { userId });
		}
		public void CreateKey(string userId, string passphrase)
		{
			Dispatch(4, new object[] { userId, passphrase });
		}
		public void AddSubkey()
		{
			Dispatch(19, null);
		}
		public void OpenKeyring(string path)
		{
			Dispatch(14, new object[] { path });
		}
		public void AddUserId(string userId)
		{
			Dispatch(5, new object[] { userId });
		}
		public void ExportSecretKey(string path, bool armor)
		{
			Dispatch(6, new object[] { path, armor });
		}
		public void SignUserId(string userId, string issuer)
		{
			Dispatch(7, new object[] { userId, issuer });
		}
		public void SetKeyExpiration(int days)
		{
			Dispatch(8, new object[] { days });
		}
		public void SetPassphrase(string passphrase)
		{
			Dispatch(9, new object[] { passphrase });
		}
		public void ExportPublicKey(string path, bool armor)
		{
			Dispatch(10, new object[] { path, armor });
		}
		public string ListSignatures()
		{
			return Dispatch(11, null);
		}
		public string ListSubkeys()
		{
			return Dispatch(12, null);
		}
		public bool VerifyPassphrase(string passphrase)
		{
			// DoVerifyPassphrase returns "TRUE" on success and "" otherwise, so any non-empty
			// result maps to true.
			return Dispatch(15, new object[] { passphrase }).Length > 0;
		}
		public string RevokeKey(string keyId)
		{
			return Dispatch(17, new object[] { keyId });
		}
		public void AddRevoker(string userId)
		{
			Dispatch(18, new object[] { userId });
		}
		public void ResetEditor()
		{
			Dispatch(13, null);
		}
		/// <summary>
		/// Each named branch either returns the current value for a query or stores the new value
		/// and falls through to return "". A query-only name such as RawKeyData, when it is set,
		/// matches no branch and goes on to base.Config.
		/// </summary>
		protected internal override string Config(IPropertyReader setting)
		{
			if (setting.IsName("PublicKeyLength")) {
				if (setting.IsQuery()) {
					return publicKeyLength + "";
				}
				publicKeyLength = setting.GetIntValue();
			} else if (setting.IsName("DSAPublicSubKeyLength")) {
				if (setting.IsQuery()) {
					return subkeyLength + "";
				}
				subkeyLength = setting.GetIntValue();
			} else if (setting.IsName("KeyUsage")) {
				if (setting.IsQuery()) {
					return keyUsage + "";
				}
				keyUsage = setting.GetIntValue();
			} else if (setting.IsName("SubkeyUsage")) {
				if (setting.IsQuery()) {
					return subkeyUsage + "";
				}
				subkeyUsage = setting.GetIntValue();
			} else if (setting.IsQuery() && setting.IsName("CurrentKeyPrimaryKeyUsageFlags")) {
				return GetPrimaryKeyUsageFlags() + "";
			} else if (setting.IsName("PublicKeySignatureHashAlgorithm")) {
				if (setting.IsQuery()) {
					return signatureHashAlgorithm.GetString();
				}
				signatureHashAlgorithm.SetString(setting.GetStringValue());
			} else if (setting.IsName("KeyEncryptionAlgorithm")) {
				if (setting.IsQuery()) {
					return keyEncryptionAlgorithm.GetString();
				}
				keyEncryptionAlgorithm.SetString(setting.GetStringValue());
			} else if (setting.IsName("PublicKeyAlgorithm")) {
				if (setting.IsQuery()) {
					return publicKeyAlgorithm.GetString();
				}
				publicKeyAlgorithm.SetString(setting.GetStringValue());
			} else if (setting.IsName("SubKeyAlgorithm")) {
				if (setting.IsQuery()) {
					return subkeyAlgorithm.GetString();
				}
				subkeyAlgorithm.SetString(setting.GetStringValue());
			} else if (setting.IsName("Curve")) {
				if (setting.IsQuery()) {
					return curve.GetString();
				}
				curve.SetString(setting.GetStringValue());
			} else if (setting.IsName("SubkeyCurve")) {
				if (setting.IsQuery()) {
					return subkeyCurve.GetString();
				}
				subkeyCurve.SetString(setting.GetStringValue());
			} else if (setting.IsName("KeyValidityTime")) {
				if (setting.IsQuery()) {
					return keyValidityTime + "";
				}
				keyValidityTime = setting.GetIntValue();
			} else if (setting.IsName("RawKeyData") && setting.IsQuery()) {
				ByteBuffer2 rawData = new ByteBuffer2();
				DumpRawKeyData(rawData);
				return rawData.GetString();
			} else if (setting.IsName("ImportAllKeys")) {
				if (setting.IsQuery()) {
					return importAllKeys + "";
				}
				importAllKeys = setting.GetBoolValue();
			} else if (setting.IsName("PublicKeyringFile")) {
				if (setting.IsQuery()) {
					return publicKeyringFile.GetString();
				}
				publicKeyringFile.SetString(setting.GetStringValue());
			} else if (setting.IsName("SecretKeyringFile")) {
				if (setting.IsQuery()) {
					return secretKeyringFile.GetString();
				}
				secretKeyringFile.SetString(setting.GetStringValue());
			} else if (setting.IsName("VersionHeader")) {
				if (setting.IsQuery()) {
					return ArmorUtil.GetProductName();
				}
				ArmorUtil.SetVersionHeader(setting.GetStringValue());
			} else if (setting.IsName("KeyIdLength")) {
				if (setting.IsQuery()) {
					return ArmorUtil.KeyIdLength + "";
				}
				// Any value other than 8 is stored as 4, so setting 16 gives 4. ArmorUtil is
				// accessed through its type, so this length is shared beyond this editor.
				ArmorUtil.KeyIdLength = ((setting.GetIntValue() == 8) ? 8 : 4);
			} else if (setting.IsName("KeyPreferredSymmetricAlgorithms") && setting.IsQuery()) {
				ByteBuffer2 symmetricPrefs = new ByteBuffer2();
				// Bytes written by the current key are handed to ArmorUtil.GetPreferenceNames,
				// which returns the text for the query. The two queries below follow the same
				// pattern with other write methods and table numbers.
				GetCurrentKey().WriteKeyMaterial(symmetricPrefs);
				return ArmorUtil.GetPreferenceNames(11, symmetricPrefs.GetBytes());
			} else if (setting.IsName("KeyPreferredHashAlgorithms") && setting.IsQuery()) {
				ByteBuffer2 hashPrefs = new ByteBuffer2();
				GetCurrentKey().WriteSubkeyData(hashPrefs);
				return ArmorUtil.GetPreferenceNames(21, hashPrefs.GetBytes());
			} else if (setting.IsName("KeyPreferredCompressionAlgorithms") && setting.IsQuery()) {
				ByteBuffer2 compressionPrefs = new ByteBuffer2();
				GetCurrentKey().WriteHeaders(compressionPrefs);
				return ArmorUtil.GetPreferenceNames(22, compressionPrefs.GetBytes());
			} else if (setting.IsName("LogLevel")) {
				if (setting.IsQuery()) {
					return logLevel + "";
				}
				logLevel = setting.GetIntValue();
			} else if (setting.IsName("PreferredSymmetricAlgorithms")) {
				if (setting.IsQuery()) {
					return StringUtil.JoinValues(StringUtil.ToValues(8, ArmorUtil.GetSymmetricDefaults()));
				}
				// The comma-style list is split, converted to a byte array and handed to ArmorUtil
				// with its length. The defaults change for everything that reads them through
				// ArmorUtil, not just for this editor.
				byte[] symmetricAlgorithms = StringUtil.FromValues(8, StringUtil.SplitValues(setting.GetStringValue()));
				ArmorUtil.SetPreferredSymmetricAlgorithms(symmetricAlgorithms, symmetricAlgorithms.Length);
			} else if (setting.IsName("PreferredHashAlgorithms")) {
				if (setting.IsQuery()) {
					return StringUtil.JoinValues(StringUtil.ToValues(8, ArmorUtil.GetHashDefaults()));
				}
				byte[] hashAlgorithms = StringUtil.FromValues(8, StringUtil.SplitValues(setting.GetStringValue()));
				ArmorUtil.SetPreferredHashAlgorithms(hashAlgorithms, hashAlgorithms.Length);
			} else if (setting.IsName("PreferredCompressionAlgorithms")) {
				if (setting.IsQuery()) {
					return StringUtil.JoinValues(StringUtil.ToValues(8, ArmorUtil.GetCompressionDefaults()));
				}
				byte[] compressionAlgorithms = StringUtil.FromValues(8, StringUtil.SplitValues(setting.GetStringValue()));
				ArmorUtil.SetPreferredCompressionAlgorithms(compressionAlgorithms, compressionAlgorithms.Length);
			} else if ((setting.IsName("AutoSelectDSASignatureHashAlgorithm") ||
						setting.IsName("EnsureValidDSASignatureHashAlgorithm"))) {
				if (setting.IsQuery()) {
					return autoSelectHash + "";
				}
				autoSelectHash = setting.GetBoolValue();
			} else if (setting.IsName("CreateRsaSubkeyForEncrypt")) {
				if (setting.IsQuery()) {
					return createRsaSubkeyForEncrypt + "";
				}
				createRsaSubkeyForEncrypt = setting.GetBoolValue();
			} else if (setting.IsName("AllowEmptyPassword")) {
				if (setting.IsQuery()) {
					return allowEmptyPassword + "";
				}
				allowEmptyPassword = setting.GetBoolValue();
			} else if (setting.IsName("")) {
				if (setting.IsQuery()) {
					return passphraseFlag + "";
				}
				passphraseFlag = setting.GetBoolValue();
			} else if (setting.IsName("Revoker") && setting.IsQuery()) {
				return GetCurrentKey().GetUserIdListText();
			} else if (setting.IsName("RevocationCode")) {
				if (setting.IsQuery()) {
					return GetCurrentKey().GetUserIdCount() + "";
				}
				revocationCode = setting.GetIntValue();
			} else if (setting.IsName("RevocationReason")) {
				if (setting.IsQuery()) {
					return GetCurrentKey().GetTrustSignatureText();
				}
				revocationReason.SetString(setting.GetStringValue());
			} else if (setting.IsName("UseFipsCompliantAlgorithms")) {
				if (setting.IsQuery()) {
					return ArmorUtil.IsFipsMode() + "";
				}
				ArmorUtil.SetFipsCompliant(setting.GetBoolValue());
				// Turning FIPS mode on replaces a CAST5 key encryption algorithm with AES128.
				// Turning it off again does not restore CAST5.
				if (ArmorUtil.IsFipsMode() && keyEncryptionAlgorithm.MatchesIgnoreCase("CAST5")) {
					keyEncryptionAlgorithm.SetString("AES128");
				}
			} else if (setting.IsName("ContinueOnInvalidKey")) {
				if (setting.IsQuery()) {
					return keyRing.IsAllowUnverified() + "";
				}
				keyRing.SetAllowUnverified(setting.GetBoolValue());
			} else if (setting.IsName("KeySelectionMethod")) {
				if (setting.IsQuery()) {
					return GetSignatureClass() + "";
				}
				SetSignatureClass(setting.GetIntValue());
			} else {
				return base.Config(setting);
			}

			return "";
		}
		/// <summary>
		/// Only PgpException is caught. It is reported through ReportError and then thrown again
		/// from the finally block, so callers still see it, while any other exception passes
		/// through without a report. An operation number with no case returns "".
		/// </summary>
		private string Dispatch(int operation, object[] args)
		{
			string result = "";
			PgpException error = null;
			try {
				switch (operation) {
					case 0:
						result = DoListKeys();
						break;
					case 1:
						DoSaveKeyring((string)(args[0]));
						break;
					case 14:
						LoadKeyring((string)(args[0]));
						break;
					case 2:
						DoImportKeys((string)(args[0]),
						  (string)(args[1]));
						break;
					case 16:
						DoImportBinaryKey((byte[])(args[0]),
						  (int)(args[1]),
						  (string)(args[2]));
						break;
					case 3:
						this.DoDeleteKey((string)(args[0]));
						break;
					case 4:
						DoCreateKey((string)(args[0]),
						   (string)(args[1]));
						break;
					case 19:
						DoAddSubkey();
						break;
					case 5:
						DoAddUserId((string)(args[0]));
						break;
					case 6:
						DoExportSecretKey((string)(args[0]),
						   (bool)(args[1]));
						break;
					case 7:
						DoSignUserId((string)(args[0]),
						   (string)(args[1]));
						break;
					case 8:
						DoSetKeyExpiration((int)(args[0]));
						break;
					case 9:
						DoSetPassphrase((string)(args[0]));
						break;
					case 10:
						DoExportPublicKey((string)(args[0]),
						   (bool)(args[1]));
						break;
					case 11:
						result = DoListSignatures();
						break;
					case 12:
						result = DoListSubkeys();
						break;
					case 13:
						DoReset();
						break;
					case 15:
						result = DoVerifyPassphrase((string)(args[0]));
						break;
					case 17:
						result = this.DoRevokeKey((string)(args[0]));
						break;
					case 18:
						this.DoAddRevoker((string)(args[0]));
						break;

				}
			} catch (PgpException ex) {
				error = ex;
			} finally {
				if (error != null) {
					ReportError(error.GetCode(),
					   error.GetDescription());
					throw error;
				}
			}
			return result;
		}
		private string DoListKeys()
		{
			// Clearing first makes the result hold only the rows that PrintKeyInfo appends during
			// this loop.
			listOutput.Clear();
			LogMessage("Listing keys from current keyring");
			ByteBuffer2 userId = new ByteBuffer2();
			ByteBuffer2 keyId = new ByteBuffer2();
			ByteBuffer2 fingerprint = new ByteBuffer2();
			PacketList keys = keyRing.GetKeys();
			// For each key, the three buffers are reused, cleared and refilled from the key's
			// write methods. One list row and one key dump follow per key.
			for (int i = 0; i < keys.GetCount(); i++) {
				PgpKey key = (PgpKey)(keys.GetItem(i));
				userId.Clear();
				keyId.Clear();
				fingerprint.Clear();
				key.WriteCertifications(userId);
				key.WriteRevocations(keyId);
				key.WriteSignatures(fingerprint);
				PrintKeyInfo(userId.GetString(), keyId.GetString(), fingerprint.GetString(), key.HasSecretKeyPart(), key.GetFingerprint(), key.GetKeyLength(), key.ExportPublicKeyText());
				OnKeyImported(key, true, true);
			}
			LogMessage("Finished key listing");
			return listOutput.GetString();
		}
		private void DoSaveKeyring(string path)
		{
			// Writes the keys to files under path using the configured public and secret file
			// names.
			keyRing.SaveKeyring(path, publicKeyringFile.GetString(), secretKeyringFile.GetString());
		}
		private void DoImportKeys(string path, string userId)
		{
			// The filter is passed as a buffer and read back after the import. Whatever it holds
			// then is used to pick the current key.
			ByteBuffer2 filter = new ByteBuffer2();
			filter.SetString(userId);
			keyRing.ImportKeyFile(path, publicKeyringFile.GetString(), secretKeyringFile.GetString(), filter, importAllKeys);

			SetCurrentKey(keyRing.FindKey(filter.GetString()));
			// SetCurrentKey never leaves currentKey null, so this block runs after every
			// successful import, and an empty key is dumped when nothing matched.
			if (currentKey != null) {
				LogWarning("Current key:");
				OnKeyImported(currentKey, true, true);
			}
		}
		private void DoImportBinaryKey(byte[] data, int length, string userId)
		{
			ByteBuffer2 filter = new ByteBuffer2();
			filter.SetString(userId);
			keyRing.ImportKeyData(data, length, filter, importAllKeys);

			SetCurrentKey(keyRing.FindKey(filter.GetString()));
			if (currentKey != null) {
				LogWarning("Current key:");
				OnKeyImported(currentKey, true, true);
			}
		}
		private void DoDeleteKey(string userId)
		{
			// Whether the current key is affected is worked out before the delete. If it was, a
			// key matching "*" becomes current, or an empty key if none remains.
			bool isCurrent = false;
			if (currentKey != null) {
				isCurrent = currentKey.ContainsUserId(userId) || currentKey.CanRevoke(userId);
			}
			keyRing.DeleteKey(userId);
			if (isCurrent) {
				SetCurrentKey(keyRing.FindKey("*"));
			}
		}
		private void DoCreateKey(string name, string passphrase)
		{
			ByteBuffer2 hashAlgorithm = new ByteBuffer2();
			LogMessage("Starting to create key");
			hashAlgorithm.Assign(signatureHashAlgorithm);
			// Picks a hash size for auto selection. ECC algorithm ids 19 and 22 take the size from
			// the curve. Otherwise RSA at 2048 bits or more gives 256, so the 2048 default yields
			// 256, while 1024 keeps 160. The result is then mapped through SelectHashAlgorithm and
			// turned back into a name.
			if (autoSelectHash) {
				int hashBits = 160;
				byte algorithmId = ArmorUtil.ParsePublicKeyAlgorithm(publicKeyAlgorithm.GetString());
				if (algorithmId == 19 || algorithmId == 22) {
					int curveId = ArmorUtil.GetCurveId(algorithmId, curve.GetString());
					hashBits = ArmorUtil.GetEccKeyBits(curveId);
				} else if (publicKeyLength >= 2048) {
					hashBits = 256;
				}

				hashAlgorithm.SetString(ArmorUtil.GetHashAlgorithmName(ArmorUtil.SelectHashAlgorithm(publicKeyAlgorithm.GetString(), hashBits, ArmorUtil.ParseHashAlgorithm(hashAlgorithm.GetString()))));
				// Logs only when auto selection actually changed the configured hash name,
				// compared case-insensitively.
				if (!hashAlgorithm.MatchesIgnoreCase(signatureHashAlgorithm.GetString())) {
					ByteBuffer2 message = new ByteBuffer2();
					message.SetString("Auto change signature hash algorithm to \"");
					message.Append(hashAlgorithm.GetString());
					message.Append("\"");
					LogMessage(message.GetString());
				}
			}
			// A subkeyLength of 0 falls back to publicKeyLength, so with the defaults both come
			// out as 2048. The validity time is converted from days to seconds.
			PgpKey key = keyRing.CreateKey(name,
						   passphrase,
						   publicKeyLength,
						   ((subkeyLength > 0) ? subkeyLength : publicKeyLength),
						   keyUsage,
						   hashAlgorithm.GetString(),
						   keyEncryptionAlgorithm.GetString(),
						   publicKeyAlgorithm.GetString(),
						   curve.GetString(),
						   subkeyAlgorithm.GetString(),
						   subkeyCurve.GetString(),
						   subkeyUsage,
						   ArmorUtil.DaysToSeconds(keyValidityTime),
						   createRsaSubkeyForEncrypt,
						   allowEmptyPassword);
			SetCurrentKey(key);
		}
		private void DoAddSubkey()
		{
			ByteBuffer2 message = new ByteBuffer2();
			message.SetString("Adding subkey to current key.");
			LogMessage(message.GetString());
			// The key checks run before any hash selection, so an empty key or a key without a
			// secret part fails without touching the message buffer.
			if (currentKey == null) {
				throw new PgpException(114, "The key is empty.");
			} else if (!currentKey.HasSecretKeyPart()) {
				throw new PgpException(114, "The secret key is not available in the current key.");
			} else {
				// SelectSignatureHash may overwrite the message buffer for its own logging, which
				// is harmless here because the text was already logged above.
				byte hashAlgorithm = SelectSignatureHash(message);
				currentKey.AddSubkey(subkeyAlgorithm.GetString(), subkeyCurve.GetString(), (subkeyLength > 0) ? subkeyLength : publicKeyLength, subkeyUsage, ArmorUtil.DaysToSeconds(keyValidityTime), hashAlgorithm);
				return;
			}
		}
		private void DoAddUserId(string userId)
		{
			ByteBuffer2 message = new ByteBuffer2();
			message.SetString("Adding user id \"");
			message.Append(userId);
			message.Append("\" to current key");
			LogMessage(message.GetString());
			if (currentKey == null) {
				throw new PgpException(114, "The key is empty.");
			} else if (!currentKey.HasSecretKeyPart()) {
				throw new PgpException(114, "The secret key is not available in the current key.");
			} else {
				// Hash selection runs before the user id check, so an unsupported hash (error 126)
				// is reported ahead of an invalid user id (error 121).
				byte hashAlgorithm = SelectSignatureHash(message);
				if (!ArmorUtil.IsValidUserId(userId)) throw new PgpException(121, ArmorUtil.GetErrorMessage(121));
				currentKey.SetPreferences(userId, hashAlgorithm);
				LogWarning("Current key:");
				OnKeyImported(currentKey, true, true);
				LogMessage("The user id is added to current key");
				return;
			}
		}
		private void DoExportSecretKey(string path, bool armor)
		{
			ByteBuffer2 message = new ByteBuffer2();
			message.SetString("Exporting current secret key to \"");
			message.Append(path);
			message.Append("\" ");
			message.Append(armor ? "with" : "without");
			message.Append(" ASCII armor");
			LogMessage(message.GetString());
			if (currentKey == null) {
				throw new PgpException(114, "The key is empty.");
			} else if (!currentKey.HasSecretKeyPart()) {
				throw new PgpException(114, "The secret key is not available in the current key.");
			} else {
				ByteBuffer2 output = new ByteBuffer2();
				LogWarning("Exporting current key");
				// Serializes the secret key data into output. When armor is requested, the armored
				// bytes then replace the raw ones before the whole buffer is written to path.
				KeyRing2.ExportKeyRing(currentKey.GetSecretKeyData(), output);
				OnKeyImported(currentKey, true, true);
				if (armor) {
					ByteBuffer2 armored = new ByteBuffer2();
					LogWarning("Starting ASCII armor encoding");
					// Armor kind 2 is used for secret keys here, while DoExportPublicKey and
					// DoRevokeKey use 1.
					ArmorStream.EncodeArmor(armored, output.GetBytes(), output.GetLength(), 2);
					output.Assign(armored);
					LogWarning("Finished ASCII armor encoding");
				}
				WriteToFile(path, output);
				LogMessage("Finished exporting secret key");
				return;
			}
		}
		private void DoSignUserId(string userId, string issuerUserId)
		{
			ByteBuffer2 message = new ByteBuffer2();
			message.SetString("Signing user id \"");
			message.Append(userId);
			message.Append("\" of current key by key \"");
			message.Append(issuerUserId);
			message.Append("\"");
			LogMessage(message.GetString());
			if (currentKey == null) {
				throw new PgpException(114, "The key is empty.");
			} else {
				ByteBuffer2 target = new ByteBuffer2();
				byte hashAlgorithm = SelectSignatureHash(message);
				target.SetString(userId);
				// A user id of "*" skips the existence check; any other id must belong to the
				// current key.
				if (!target.Matches("*") && !currentKey.ContainsUserId(userId)) {
					throw new PgpException(114, "The UserId does not exist in the current key.");
				} else {
					// The issuer is looked up in the keyring, can be the current key itself, and
					// must hold a secret part. It is wired to this editor like the current key so
					// that its callbacks also reach here.
					PgpKey issuer = keyRing.FindKey(issuerUserId);
					if (issuer == null || !issuer.HasSecretKeyPart()) {
						throw new PgpException(114, "The secret key is not available in the issuer key.");
					} else {
						LogWarning("Issuer key:");
						OnKeyImported(issuer, true, true);
						issuer.SetMonitor(this);
						issuer.SetPassphraseProvider(this);
						currentKey.SignKeyFor(userId, issuer, hashAlgorithm, keySelectionMethod);
						LogWarning("Current key:");
						OnKeyImported(currentKey, true, true);
						LogMessage("Finished signing user id");
						return;
					}
				}
			}
		}
		private void DoSetKeyExpiration(int days)
		{
			if (currentKey == null) {
				throw new PgpException(114, "The key is empty.");
			} else if (!currentKey.HasSecretKeyPart()) {
				throw new PgpException(114, "The secret key is not available in the current key.");
			} else {
				// The days are converted to seconds. Unlike signing operations, no signature hash
				// is selected here.
				currentKey.SetExpirationTime(ArmorUtil.DaysToSeconds(days));
				LogWarning("Current key:");
				OnKeyImported(currentKey, true, true);
				return;
			}
		}
		private void DoSetPassphrase(string passphrase)
		{
			// The empty-passphrase rule is checked first, so error 122 wins over any key problem
			// when allowEmptyPassword is false.
			if (!allowEmptyPassword && ArmorUtil.IsNullOrEmpty(passphrase)) {
				throw new PgpException(122, ArmorUtil.GetErrorMessage(122));
			} else if (currentKey == null) {
				throw new PgpException(114, "The key is empty.");
			} else if (!currentKey.HasSecretKeyPart()) {
				throw new PgpException(114, "The secret key is not available in the current key.");
			} else {
				currentKey.ChangePassphrase(passphrase, passphraseFlag);
				return;
			}
		}
		private void DoExportPublicKey(string path, bool armor)
		{
			ByteBuffer2 message = new ByteBuffer2();
			message.SetString("Exporting current public key to \"");
			message.Append(path);
			message.Append("\" ");
			message.Append(armor ? "with" : "without");
			message.Append(" ASCII armor");
			LogMessage(message.GetString());
			// A key with only a secret part still passes, because GetOrCreatePublicKey supplies
			// the public form that is serialized.
			if (currentKey == null || (!currentKey.HasPublicKeyPart() && !currentKey.HasSecretKeyPart())) {
				throw new PgpException(114, "The key is empty.");
			} else {
				ByteBuffer2 output = new ByteBuffer2();
				LogWarning("Exporting current key");
				KeyRing2.ExportKeyRing(currentKey.GetOrCreatePublicKey(), output);
				OnKeyImported(currentKey, true, true);
				if (armor) {
					ByteBuffer2 armored = new ByteBuffer2();
					LogWarning("Starting ASCII armor encoding");
					ArmorStream.EncodeArmor(armored, output.GetBytes(), output.GetLength(), 1);
					output.Assign(armored);
					LogWarning("Finished ASCII armor encoding");
				}
				WriteToFile(path, output);
				LogMessage("Finished exporting public key");
				return;
			}
		}
		private string DoListSignatures()
		{
			LogMessage("Listing signatures of current key");
			// Rows appended by PrintSignatureInfo or PrintSubkeyInfo while the key reports its
			// status are what this call returns. A key with neither a public nor a secret part
			// fails with error 114.
			if (currentKey != null && (currentKey.HasPublicKeyPart() || currentKey.HasSecretKeyPart())) {
				listOutput.Clear();
				LogWarning("Current key:");
				OnKeyImported(currentKey, true, true);
				currentKey.NotifySubkeyStatus();
				LogMessage("Finished signature listing");
				return listOutput.GetString();
			} else {
				throw new PgpException(114, "The key is empty.");
			}
		}
		private string DoListSubkeys()
		{
			LogMessage("Listing subkeys of current key");
			if (currentKey != null && (currentKey.HasPublicKeyPart() || currentKey.HasSecretKeyPart())) {
				listOutput.Clear();
				LogWarning("Current key:");
				OnKeyImported(currentKey, true, true);
				currentKey.NotifyUserIdStatus();
				LogMessage("Finished subkey listing");
				return listOutput.GetString();
			} else {
				throw new PgpException(114, "The key is empty.");
			}
		}
		private string DoVerifyPassphrase(string passphrase)
		{
			if (currentKey == null) {
				throw new PgpException(114, "The key is empty.");
			} else {
				string result = "";
				LogMessage("Starting verify passphrase of current key");
				LogWarning("Current key:");
				OnKeyImported(currentKey, true, true);
				// Returns "TRUE" when TryUnlock succeeds and "" otherwise. VerifyPassphrase only
				// tests whether the string is non-empty.
				result = (currentKey.TryUnlock(passphrase) ? "TRUE" : "");
				LogMessage("Finished verify passphrase");
				return result;
			}
		}
		private string DoRevokeKey(string keyId)
		{
			ByteBuffer2 message = new ByteBuffer2();
			message.SetString("Revoking key \"");
			message.Append(keyId);
			message.Append("\" by current key");
			LogMessage(message.GetString());
			revocationOutput.Clear();
			if (currentKey == null) {
				throw new PgpException(114, "The key is empty.");
			} else if (!currentKey.HasSecretKeyPart()) {
				throw new PgpException(114, "The secret key is not available in the current key.");
			} else {
				ByteBuffer2 target = new ByteBuffer2();
				byte hashAlgorithm = SelectSignatureHash(message);
				target.SetString(keyId);
				// An empty key id or "*" is replaced with the id that the current key writes into
				// the target buffer, and that substitution is logged.
				if (target.GetLength() <= 0 || target.Matches("*")) {
					currentKey.WriteRevocations(target);
					message.SetString("Use key id \"");
					message.Append(target.GetString());
					message.Append("\"");
					LogWarning(message.GetString());
				}
				PgpKey revokedKey = null;
				// The current key is the target when it can revoke that id; otherwise the id is
				// looked up in the keyring through FindKeyRing.
				if (currentKey.CanRevoke(target.GetString())) {
					revokedKey = currentKey;
				} else {
					revokedKey = FindKeyRing(target.GetString());
				}
				if (revokedKey == null) {
					throw new PgpException(114, "Target key is not found.");
				} else {
					LogWarning("Current key:");
					OnKeyImported(currentKey, true, true);
					// The current key is passed as the signer along with the target id, the
					// selected hash, revocationCode, revocationReason and keySelectionMethod.
					revokedKey.AddUserId(currentKey, target.GetString(), hashAlgorithm, revocationCode, revocationReason.GetString(), keySelectionMethod);
					LogWarning("Revoked key:");
					OnKeyImported(revokedKey, true, true);
					LogMessage("The key is revoked");
					ByteBuffer2 certificate = new ByteBuffer2();
					// The certificate is built from the revoked key for the same target id,
					// armored into revocationOutput, and returned as text.
					revokedKey.WriteRevocationCertificate(target.GetString(), certificate);
					ArmorStream.EncodeArmor(revocationOutput, certificate.GetBytes(), certificate.GetLength(), 1);
					return revocationOutput.GetString();
				}
			}
		}
		private void DoAddRevoker(string userId)
		{
			ByteBuffer2 message = new ByteBuffer2();
			message.SetString("Adding revoker \"");
			message.Append(userId);
			message.Append("\" to current key");
			LogMessage(message.GetString());
			if (currentKey == null) {
				throw new PgpException(114, "The key is empty.");
			} else if (!currentKey.HasSecretKeyPart()) {
				throw new PgpException(114, "The secret key is not available in the current key.");
			} else if (currentKey.ContainsUserId(userId)) {
				throw new PgpException(138, "You cannot appoint a key as its own designated revoker.");
			} else {
				byte hashAlgorithm = SelectSignatureHash(message);
				// The revoker only has to be present in the keyring; unlike the issuer in
				// DoSignUserId, no secret part is required.
				PgpKey revoker = FindKeyRing(userId);
				if (revoker == null) {
					throw new PgpException(114, "Revoker public key is not found.");
				} else {
					LogWarning("Revoker key:");
					OnKeyImported(revoker, true, true);
					currentKey.AddRevoker(revoker, false, hashAlgorithm, keySelectionMethod);
					LogWarning("Current key:");
					OnKeyImported(currentKey, true, true);
					LogMessage("The revoker is added to current key");
					return;
				}
			}
		}
		/// <summary>
		/// Clears keys, path and output buffers but does not call InitDefaults, so every setting
		/// made through Config survives a reset.
		/// </summary>
		private void DoReset()
		{
			LogMessage("Resetting");
			SetCurrentKey(null);
			keyringPath.Clear();
			keyRing.ClearKeys();
			listOutput.Clear();
			revocationOutput.Clear();
			LogMessage("Finished reset");
		}
		private void InitDefaults()
		{
			signatureHashAlgorithm.SetString("SHA256");
			keyEncryptionAlgorithm.SetString("CAST5");
			publicKeyAlgorithm.SetString("RSA");
			subkeyAlgorithm.Clear();
			curve.Clear();
			keyringPath.Clear();
			listOutput.Clear();
			revocationOutput.Clear();
			publicKeyringFile.SetString("pubring.gpg");
			secretKeyringFile.SetString("secring.gpg");
			publicKeyLength = 2048;
			subkeyLength = 0;
			keyUsage = 15;
			subkeyUsage = 12;
			keyValidityTime = 365;
			logLevel = 1;
			importAllKeys = true;
			autoSelectHash = true;
			createRsaSubkeyForEncrypt = true;
			allowEmptyPassword = false;
			passphraseFlag = false;
			revocationCode = 0;
			revocationReason.Clear();
		}
		private byte SelectSignatureHash(ByteBuffer2 message)
		{
			// Starts from the configured hash name. With autoSelectHash on, the current key's
			// fingerprint and creation time may pick a different id, and that change is logged
			// through the caller's message buffer.
			byte hashAlgorithm = ArmorUtil.ParseHashAlgorithm(signatureHashAlgorithm.GetString());
			if (autoSelectHash) {
				byte selected = ArmorUtil.SelectHashAlgorithm(currentKey.GetFingerprint(), currentKey.GetKeyCreationTime(), hashAlgorithm);
				if (selected != hashAlgorithm) {
					hashAlgorithm = selected;
					message.SetString("Auto change signature hash algorithm to \"");
					message.Append(ArmorUtil.GetHashAlgorithmName(hashAlgorithm));
					message.Append("\"");
					LogMessage(message.GetString());
				}
			}
			// The final id is looked up with ContainsByte in AlgorithmTables.PreferredCiphers. An
			// id that is not found raises error 126 naming the hash, so callers never receive it.
			if (!ArmorUtil.ContainsByte(AlgorithmTables.PreferredCiphers, 7, hashAlgorithm)) {
				message.SetString("Unsupported hash: ");
				message.Append(ArmorUtil.GetHashAlgorithmName(hashAlgorithm));
				message.Append(".");
				throw new PgpException(126, message.GetString());
			} else {
				return hashAlgorithm;
			}
		}
		/// <summary>
		/// Builds the text returned by the RawKeyData query: a keyring section, then a key section.
		/// currentKey is never null, so the key section is always present.
		/// </summary>
		private void DumpRawKeyData(ByteBuffer2 output)
		{
			output.Append("=Keyring====================\r\n");
			output.Append(keyRing.ToString());
			if (currentKey != null) {
				output.Append("=Key====================\r\n");
				output.Append(currentKey.ToString());
			}
		}
		/// <summary>
		/// Writes one row per call: each field in its own format, tabs between fields and CRLF at
		/// the end. With three fields a, b and c the row is "a\tb\tc\r\n", and an empty list adds
		/// nothing.
		/// </summary>
		private void AppendListLine(HeaderList fields)
		{
			if (fields.GetCount() > 0) {
				for (int i = 0; i < fields.GetCount(); i++) {
					listOutput.Append(fields.GetItem(i),
						fields.GetItemFormat(i));
					if (i < fields.GetCount() - 1) {
						listOutput.AppendChar('\t');
					}
				}
				listOutput.Append("\r\n");
			}
		}
		/// <summary>
		/// An IOException from opening or writing is wrapped in a PgpException, so Dispatch reports
		/// it. Errors while closing are ignored, so a failed close never hides the write result.
		/// </summary>
		private void WriteToFile(string path, ByteBuffer2 data)
		{
			FileContentStream stream = null;
			try {
				stream = new FileContentStream(path);
				stream.Write(data.GetBytes(), 0, data.GetLength());
			} catch (IOException iOException) {
				throw new PgpException(iOException);
			} finally {
				try {
					if (stream != null) {
						stream.Close();
					}
				} catch (IOException) {
				}
			}
		}
		public override PgpKey FindKeyRing(string userId)
		{
			return keyRing.FindKey(userId);
		}
		/// <summary>
		/// Makes the key matching userId current. If none matches, error 114 is reported to
		/// listeners and then thrown.
		/// </summary>
		public override void OnUserIdUpdate(string userId)
		{
			ByteBuffer2 message = new ByteBuffer2();
			message.SetString("Changing current key to \"");
			message.Append(userId);
			message.Append("\"");
			LogMessage(message.GetString());
			PgpKey key = keyRing.FindKey(userId);
			if (key == null) {
				ReportError(114,
				   ArmorUtil.GetErrorMessage(114));
				throw new PgpException(114, ArmorUtil.GetErrorMessage(114));
			} else {
				LogMessage("Finished changing key");
				SetCurrentKey(key);
				return;
			}
		}
		public override void DecryptKey(string userId, string keyId, string[] passphrases)
		{
			// Forwards straight to PrintKeyPassphraseTrial, which logs the attempt and fires the
			// passphrase event to the owner.
			PrintKeyPassphraseTrial(userId, keyId, passphrases);
		}
		public override void ReportUserId(string keyId, string fingerprint, string algorithm, int keyLength, string curveName, int keyFlags, string usage, string creationTime, string expirationTime, bool revoked)
		{
			// Passes every argument unchanged to PrintSubkeyInfo, which logs it, fires it to the
			// owner and appends a list row.
			PrintSubkeyInfo(keyId, fingerprint, algorithm, keyLength, curveName, keyFlags, usage, creationTime, expirationTime, revoked);
		}
		public override void ReportSubkey(string userId,
						 string issuerKeyId,
						 string issuerUserId,
						 string algorithm,
						 string curveName,
						 string hashAlgorithm,
						 string creationTime,
						 int signatureClass,
						 int issuer_cert_status)
		{
			// Passes every argument unchanged to PrintSignatureInfo, which logs it, fires it to
			// the owner and appends a list row.
			PrintSignatureInfo(userId, issuerKeyId, issuerUserId, algorithm, curveName, hashAlgorithm, creationTime, signatureClass, issuer_cert_status);
		}
		public override void LogMessage(string message)
		{
			if (logLevel >= 1) {
				RaiseStatus(message);
			}
		}
		public override void LogWarning(string message)
		{
			if (logLevel >= 2) {
				RaiseStatus(message);
			}
		}
		public override void OnError(string message)
		{
			if (logLevel >= 3) {
				RaiseStatus(message);
			}
		}
		/// <summary>
		/// At level 2 the packets are written in short form; at level 3 the last argument asks
		/// WriteLines for the fuller form.
		/// </summary>
		public override void OnPacketList(PacketList packets)
		{
			if (logLevel >= 2) {
				ByteBuffer2 output = new ByteBuffer2();
				PgpPacketBase.WriteLines(output,
					 packets,
					 (logLevel >= 3));
				RaiseStatus(output.GetString());
			}
		}
		public override void OnKeyPacket(PgpPacketBase packet)
		{
			if (logLevel >= 2) {
				// Level 3 sends the packet's ToString text; level 2 sends its Describe text.
				RaiseStatus((logLevel >= 3) ? packet + "" : packet.Describe() + "");
			}
		}
		public override void OnKeyImported(PgpKey key,
						  bool showUserIds,
						  bool showSubkeys)
		{
			if (logLevel >= 2) {
				// The first argument to Describe asks for the verbose form only at level 3. The
				// two flags come from the caller, and every call in this class passes true for
				// both.
				RaiseStatus(key.Describe((logLevel >= 3),
					   showUserIds,
					   showSubkeys));
			}
		}
		protected internal void PrintSignatureInfo(string userId,
							 string issuerKeyId,
							 string issuerUserId,
							 string algorithm,
							 string curveName,
							 string hashAlgorithm,
							 string creationTime,
							 int signatureClass,
							 int validityStatus)
		{
			ByteBuffer2 formattedKeyId = new ByteBuffer2();
			HeaderList fields = new HeaderList();
			ByteBuffer2 message = new ByteBuffer2();
			message.SetString("Found signature info. User id is \"");
			message.Append(userId);
			message.Append("\", issuer key id is \"");
			message.Append(issuerKeyId);
			message.Append("\", issuer user id is \"");
			message.Append(issuerUserId);
			message.Append("\", public key algorithm is \"");
			message.Append(algorithm);
			message.Append("\", curve is \"");
			message.Append(curveName);
			message.Append("\", hash algorithm is \"");
			message.Append(hashAlgorithm);
			message.Append("\", creation time is \"");
			message.Append(creationTime);
			message.Append("\", signature class is \"");
			// Only classes 16 to 19 get a name; any other value leaves the text between the quotes
			// empty. The validity switch below works the same way for 1 to 3.
			switch (signatureClass) {
				case 16:
					message.Append("Generic Signature");
					break;
				case 17:
					message.Append("Personal Signature");
					break;
				case 18:
					message.Append("Casual Signature");
					break;
				case 19:
					message.Append("Positive Signature (self-signed)");
					break;
			}
			message.Append("\", validity status is \"");
			switch (validityStatus) {
				case 1:
					message.Append("Invalid");
					break;
				case 2:
					message.Append("Valid");
					break;
				case 3:
					message.Append("Unknown (the issuer's public key could not be found)");
					break;
			}
			message.Append("\"");
			LogWarning(message.GetString());
			// The key id is copied into a buffer that FormatKeyId receives, and the buffer is read
			// back afterwards. That formatted form goes to both the event and the list row.
			formattedKeyId.SetString(issuerKeyId);
			ArmorUtil.FormatKeyId(formattedKeyId);
			FireSignatureList(userId,
			  formattedKeyId.GetString(),
			  issuerUserId,
			  algorithm,
			  curveName,
			  hashAlgorithm,
			  creationTime,
			  signatureClass,
			  validityStatus);
			// The row has nine columns in this order, with the class and status as numbers, so
			// readers of listOutput depend on this order.
			fields.AddString(userId);
			fields.AddString(formattedKeyId.GetString());
			fields.AddString(issuerUserId);
			fields.AddString(algorithm);
			fields.AddString(curveName);
			fields.AddString(hashAlgorithm);
			fields.AddString(creationTime);
			fields.AddInt(signatureClass);
			fields.AddInt(validityStatus);
			AppendListLine(fields);
		}
		public void PrintKeyInfo(string userId,
				   string keyId,
				   string fingerprint,
				   bool hasSecretKey,
				   string algorithm,
				   int keyLength,
				   string curveName)
		{
			ByteBuffer2 formattedKeyId = new ByteBuffer2();
			HeaderList fields = new HeaderList();
			ByteBuffer2 message = new ByteBuffer2();
			message.SetString("Found a key.  User id is \"");
			message.Append(userId);
			message.Append("\", key id is \"");
			message.Append(keyId);
			message.Append("\", fingerprint is \"");
			message.Append(fingerprint);
			message.Append("\", ");
			message.Append(hasSecretKey ? "has" : "no");
			message.Append(" secret key, public key algorithm is \"");
			message.Append(algorithm);
			message.Append("\", key length is \"");
			message.AppendInt(keyLength);
			message.Append("\", curve is \"");
			message.Append(curveName);
			message.Append("\"");
			LogWarning(message.GetString());
			formattedKeyId.SetString(keyId);
			ArmorUtil.FormatKeyId(formattedKeyId);
			FireKeyList(userId,
			  formattedKeyId.GetString(),
			  fingerprint,
			  hasSecretKey,
			  algorithm,
			  keyLength,
			  curveName);
			// The row has seven columns; the secret-key flag is written as the text "True" or
			// "False".
			fields.AddString(userId);
			fields.AddString(formattedKeyId.GetString());
			fields.AddString(fingerprint);
			fields.AddString(hasSecretKey ? "True" : "False");
			fields.AddString(algorithm);
			fields.AddInt(keyLength);
			fields.AddString(curveName);
			AppendListLine(fields);
		}
		public void PrintKeyPassphraseTrial(string userId, string keyId, string[] passphrases)
		{
			ByteBuffer2 formattedKeyId = new ByteBuffer2();
			ByteBuffer2 message = new ByteBuffer2();
			message.SetString("Trying passphrase for key(");
			message.Append(userId);
			message.Append(", id=");
			message.Append(keyId);
			message.Append(")");
			LogWarning(message.GetString());
			formattedKeyId.SetString(keyId);
			ArmorUtil.FormatKeyId(formattedKeyId);
			FireKeyPassphrase(userId,
			  formattedKeyId.GetString(),
			  passphrases);
		}
		public void PrintSubkeyInfo(string keyId, string fingerprint, string algorithm, int keyLength, string curveName, int keyFlags, string usage, string creationTime, string expirationTime, bool revoked)
		{
			ByteBuffer2 formattedKeyId = new ByteBuffer2();
			HeaderList fields = new HeaderList();
			ByteBuffer2 message = new ByteBuffer2();
			message.SetString("Found a subkey. Key id is \"");
			message.Append(keyId);
			message.Append("\", fingerprint is \"");
			message.Append(fingerprint);
			message.Append("\", public key algorithm is \"");
			message.Append(algorithm);
			message.Append("\", key length is \"");
			message.AppendInt(keyLength);
			message.Append("\", curve is \"");
			message.Append(curveName);
			message.Append("\", key flags is \"");
			message.AppendInt(keyFlags);
			message.Append("\", key usage is \"");
			message.Append(usage);
			message.Append("\", creation time is \"");
			message.Append(creationTime);
			message.Append("\", expiration time is \"");
			message.Append(expirationTime);
			message.Append("\", revoked is \"");
			message.Append((revoked) ? "True" : "False");
			message.Append("\"");
			LogWarning(message.GetString());
			formattedKeyId.SetString(keyId);
			ArmorUtil.FormatKeyId(formattedKeyId);
			FireSubkeyList(formattedKeyId.GetString(),
			  fingerprint,
			  algorithm,
			  keyLength,
			  curveName,
			  keyFlags,
			  usage,
			  creationTime,
			  expirationTime,
			  revoked);
			// The row has nine columns. Usage is logged and fired but is left out of the list row.
			fields.AddString(formattedKeyId.GetString());
			fields.AddString(fingerprint);
			fields.AddString(algorithm);
			fields.AddInt(keyLength);
			fields.AddString(curveName);
			fields.AddInt(keyFlags);
			fields.AddString(creationTime);
			fields.AddString(expirationTime);
			fields.AddString((revoked) ? "True" : "False");
			AppendListLine(fields);
		}
		/// <summary>
		/// Logs at level 1 as "Error[code]: description" and then fires the error to the owner, if
		/// there is one. Dispatch and OnUserIdUpdate call this before they throw.
		/// </summary>
		public void ReportError(int code,
				   string description)
		{
			ByteBuffer2 message = new ByteBuffer2();
			message.SetString("Error[");
			message.AppendInt(code);
			message.Append("]: ");
			message.Append(description);
			LogMessage(message.GetString());
			FireError(code,
					  description);
		}
		public override void FireError(int code, string description)
		{
			if (owner != null) {
				owner.FireError(code,
							  description);
			}
		}
		public void FireSignatureList(string keyid,
				   string issuerKeyId,
				   string issuerUserId,
				   string algorithm,
				   string curveName,
				   string hashAlgorithm,
				   string creationTime,
				   int signatureClass,
				   int issuer_cert_status)
		{
			if (owner != null) {
				owner.FireSignatureList(keyid,
							  issuerKeyId,
							  issuerUserId,
							  algorithm,
							  curveName,
							  hashAlgorithm,
							  creationTime,
							  signatureClass,
							  issuer_cert_status);
			}
		}
		public void FireKeyList(string userId, string keyId, string fingerprint, bool hasSecretKey, string algorithm, int keyLength, string curveName)
		{
			if (owner != null) {
				owner.FireKeyList(userId,
							 keyId,
							 fingerprint,
							 hasSecretKey,
							 algorithm,
							 keyLength,
							 curveName);
			}
		}
		public void FireKeyPassphrase(string userId, string keyId, string[] passphrases)
		{
			if (owner != null) {
				owner.FireKeyPassphrase(userId,
							   keyId,
							   passphrases);
			}
		}
		public void FireSubkeyList(string keyId,
				   string fingerprint,
				   string algorithm,
				   int keyLength,
				   string curveName,
				   int keyFlags,
				   string usage,
				   string creationTime,
				   string expirationTime,
				   bool revoked)
		{
			if (owner != null) {
				owner.FireSubkeyList(keyId,
							   fingerprint,
							   algorithm,
							   keyLength,
							   curveName,
							   keyFlags,
							   usage,
							   creationTime,
							   expirationTime,
							   revoked);
			}
		}
		/// <summary>
		/// All log output ends here and is dropped when there is no owner.
		/// </summary>
		public void RaiseStatus(string message)
		{
			if (owner != null) {
				owner.FireStatus(message);
			}
		}
	}
}
