/*
 * Wraps a key held as up to two key rings, a secret part and a public part. The parts are loaded
 * from keyring files or bytes through a KeyRing, found by id and then taken over by reference.
 * Read methods pick the secret part or the public part first, and most return empty values when
 * both parts are absent. Most modifying methods first propagate the primary key in each part, then
 * unlock the secret part with a passphrase from a PassphraseProvider or from the stored value, and
 * change the secret part. They then apply the same change to the public part, or copy a new public
 * part from the secret one. Status reports and progress messages go to an optional KeyRingMonitor,
 * which also helps find issuer keys when certifications are verified.
 */
using System;
using System.Security.Cryptography;
namespace PgpPackets {

	internal partial class PgpKey : KeyBase {
		/// <summary>
		/// Either part may be null; IsEmpty is true only when both are null, and
		/// GetOrCreatePublicKey fills this part from the secret part on demand.
		/// </summary>
		private KeyRing2 publicKey;
		private KeyRing2 secretKey;
		/// <summary>
		/// CreateKeyRing builds a new one on each load; FindKey throws while it is null, but
		/// FindSigningKey returns null instead.
		/// </summary>
		private KeyRing keyRing;
		private KeyRingMonitor monitor;
		/// <summary>
		/// When this is set, WriteProtectedSecret lets it replace the passphrase; when it is null,
		/// the stored passphrase buffer is used as it is.
		/// </summary>
		private PassphraseProvider passphraseProvider;
		/// <summary>
		/// Holds the value that GetUserIdText reads and SetUserId writes; WriteProtectedSecret uses
		/// it as the passphrase, or as the starting value it offers to the provider.
		/// </summary>
		private ByteBuffer2 passphrase = new ByteBuffer2();
		/// <summary>
		/// Holds the id of the last search; GetSigningKeyId returns it when the hash algorithm
		/// argument is 99.
		/// </summary>
		private ByteBuffer2 keyId = new ByteBuffer2();
		/// <summary>
		/// Reused by every Describe call, which clears it first.
		/// </summary>
		private ByteBuffer2 description = new ByteBuffer2();

		/// <summary>
		/// Creates an empty key: the checked accessors return empty values, and the unchecked
		/// GetActiveKey callers throw error 508.
		/// </summary>
		public PgpKey() {
			this.publicKey = null;
			secretKey = null;
			keyRing = null;
			monitor = null;
			this.passphraseProvider = null;
		}

		/// <summary>
		/// The one-argument constructors search with the id "*".
		/// </summary>
		public PgpKey(string path) : this(path, "*") {}
		public PgpKey(byte[] data) : this(data, "*") {}

		/// <summary>
		/// Reads pubring.gpg and secring.gpg from the given path.
		/// </summary>
		public PgpKey(string path, string id) {
			InitFromFiles(path, "pubring.gpg", "secring.gpg", id);
		}

		public PgpKey(string path, string pubFile, string secFile, string id) {
			InitFromFiles(path, pubFile, secFile, id);
		}

		public PgpKey(byte[] data, string id) {
			// A null array throws before anything is loaded, because data.Length is read first.
			InitFromBytes(data, data.Length, id);
		}

		/// <summary>Loads the key from the keyring files.</summary>
		public void InitFromFiles(string path, string pubFile, string secFile, string id) {
			keyId.Set(id);
			// A new KeyRing replaces any earlier one and receives the monitor set at this moment;
			// a later SetMonitor does not reach it.
			CreateKeyRing();
			LoadKeyRing(path, pubFile, secFile);
			PgpKey found = FindKey(id);
			if (found == null) {
				// Error 114 is raised when no key in the loaded ring matches the id.
				throw new PgpException(114, ArmorUtil.GetErrorMessage(114));
			}
			// Takes the found key's parts by reference, so this object and the ring's entry share
			// the same KeyRing2 objects.
			CopyKeysFrom(found);
		}

		/// <summary>Loads the key from a byte array.</summary>
		public void InitFromBytes(byte[] data, int length, string id) {
			keyId.Set(id);
			CreateKeyRing();
			LoadKeyRingBytes(data, length);
			PgpKey found = FindKey(id);
			if (found == null) {
				throw new PgpException(114, ArmorUtil.GetErrorMessage(114));
			}
			CopyKeysFrom(found);
		}

		public string GetSearchText() {
			return keyId.GetString();
		}

		public string ExportPublicKeyText() {
			if (IsEmpty()) return "";
			// GetActiveKey(true) prefers the secret part and returns the public part only when
			// there is no secret part; an empty key returns before this.
			KeyRing2 key = GetActiveKey(true);
			return key.GetFingerprint();
		}

		/// <summary>
		/// Wraps WritePublicKey in a new buffer; nothing is written for an empty key.
		/// </summary>
		public string ExportPublicKeyString() {
			ByteBuffer2 sb = new ByteBuffer2();
			WritePublicKey(sb);
			return sb.GetString();
		}

		public void WritePublicKey(ByteBuffer2 sb) {
			if (IsEmpty()) return;
			KeyRing2 key = GetActiveKey(true);
			key.WriteCreationTime(sb);
		}

		public string ExportSecretKeyString() {
			ByteBuffer2 sb = new ByteBuffer2();
			WriteSecretKey(sb);
			return sb.GetString();
		}

		public void WriteSecretKey(ByteBuffer2 sb) {
			if (IsEmpty()) return;
			KeyRing2 key = GetActiveKey(true);
			key.WriteExpiration(sb);
		}

		public string GetSignaturesText() {
			ByteBuffer2 sb = new ByteBuffer2();
			WriteSignatures(sb);
			return sb.GetString();
		}

		public void WriteSignatures(ByteBuffer2 sb) {
			if (IsEmpty()) return;
			KeyRing2 key = GetActiveKey(true);
			key.ExportPublicKey(sb);
		}

		public string GetRevocationsText() {
			ByteBuffer2 sb = new ByteBuffer2();
			WriteRevocations(sb);
			return sb.GetString();
		}

		public void WriteRevocations(ByteBuffer2 sb) {
			if (IsEmpty()) return;
			// The packets go into a scratch buffer so ArmorUtil.FormatKeyId can rewrite them in
			// place before they are appended. Describe, NotifySubkeyStatus and
			// WriteProtectedSecret use this output as the key id text.
			ByteBuffer2 tmp = new ByteBuffer2();
			KeyRing2 key = GetActiveKey(true);
			key.ExportKeyPackets(tmp);
			ArmorUtil.FormatKeyId(tmp);
			sb.Append(tmp.GetString(), tmp.GetLength());
		}

		public string GetUserIdText() {
			// Returns the stored passphrase buffer, which WriteProtectedSecret uses to unlock the
			// secret part.
			return passphrase.GetString();
		}

		public void SetUserId(string value) {
			// Replaces the value that WriteProtectedSecret will use, or offer to the passphrase
			// provider.
			passphrase.Set(value);
		}

		public string GetUserIdsText() {
			ByteBuffer2 sb = new ByteBuffer2();
			WriteUserIds(sb);
			return sb.GetString();
		}

		public void WriteUserIds(ByteBuffer2 sb) {
			if (IsEmpty()) return;
			KeyRing2 key = GetActiveKey(true);
			key.WriteOtherUserIds(sb);
		}

		public string GetFingerprint() {
			if (IsEmpty()) return "";
			KeyRing2 key = GetActiveKey(true);
			return key.GetAlgorithmName();
		}

		public int GetKeyLength() {
			if (IsEmpty()) return 0;
			KeyRing2 key = GetActiveKey(true);
			return key.GetKeySize();
		}

		public int GetKeyCreationTime() {
			if (IsEmpty()) return 0;
			KeyRing2 key = GetActiveKey(true);
			return key.GetKeyBitStrength();
		}

		public bool HasSecretKeyPart() {
			return (secretKey != null);
		}

		public bool HasPublicKeyPart() {
			return (this.publicKey != null);
		}

		public bool IsPublicKeyValid() {
			return (this.publicKey != null && this.publicKey.IsRevoked());
		}

		public string GetKeyInfoText() {
			ByteBuffer2 sb = new ByteBuffer2();
			WriteKeyInfo(sb);
			return sb.GetString();
		}

		public void WriteKeyInfo(ByteBuffer2 sb) {
			if (IsEmpty()) return;
			ArmorUtil.AppendNumber(GetPacketCount(), sb);
		}

		public int GetEncryptionSubkeyCount() {
			if (IsEmpty()) return 0;
			KeyRing2 key = GetActiveKey(true);
			return key.GetUsageFlags(false);
		}

		public int GetPacketCount() {
			if (IsEmpty()) return 0;
			KeyRing2 key = GetActiveKey(true);
			return key.GetPrimaryUsageFlags();
		}

		public int GetSubkeyCount() {
			if (IsEmpty()) return 0;
			// This method and the other GetActiveKey(false) callers prefer the public part and
			// fall back to the secret part.
			KeyRing2 key = GetActiveKey(false);
			return key.GetPrimaryUserIdFlags();
		}

		public string GetCertificationText() {
			ByteBuffer2 sb = new ByteBuffer2();
			WriteCertifications(sb);
			return sb.GetString();
		}

		public void WriteCertifications(ByteBuffer2 sb) {
			if (IsEmpty()) return;
			KeyRing2 key = GetActiveKey(true);
			key.WritePrimaryUserId(sb);
		}

		public void ImportKey(string id) {
			// With a monitor attached, the id is only passed to OnUserIdUpdate and no search
			// happens here. Without one, the search runs only if a key ring has been loaded;
			// otherwise the call does nothing.
			if (monitor != null) {
				monitor.OnUserIdUpdate(id);
			} else if (keyRing != null) {
				keyId.Set(id);
				PgpKey found = FindKey(id);
				if (found == null) {
					throw new PgpException(114, ArmorUtil.GetErrorMessage(114));
				}
				CopyKeysFrom(found);
			}
		}

		public string GetStatusText() {
			ByteBuffer2 sb = new ByteBuffer2();
			WriteStatus(sb);
			return sb.GetString();
		}

		public void WriteStatus(ByteBuffer2 sb) {
			// Runs when either part exists; with only a secret part, GetOrCreatePublicKey first
			// derives a public part and keeps it.
			if (!HasPublicKeyPart() && !HasSecretKeyPart()) return;
			ByteBuffer2 data = new ByteBuffer2();
			KeyRing2.ExportKeyRing(GetOrCreatePublicKey(), data);
			// The armor type argument is 1 here and 2 in WriteTrustRecords, which exports the
			// secret part instead.
			ArmorStream.EncodeArmor(sb, data.GetBytes(), data.GetLength(), 1);
		}

		public string GetTrustText() {
			ByteBuffer2 sb = new ByteBuffer2();
			WriteTrustRecords(sb);
			return sb.GetString();
		}

		public void WriteTrustRecords(ByteBuffer2 sb) {
			if (!HasSecretKeyPart()) return;
			ByteBuffer2 data = new ByteBuffer2();
			KeyRing2.ExportKeyRing(GetSecretKeyData(), data);
			ArmorStream.EncodeArmor(sb, data.GetBytes(), data.GetLength(), 2);
		}

		public byte[] GetPacketBytes() {
			ByteBuffer2 sb = new ByteBuffer2();
			WritePackets(sb);
			return sb.GetBytes();
		}

		public void WritePackets(ByteBuffer2 sb) {
			PacketList keys = new PacketList();
			// The public part goes first, then the secret part; when neither exists nothing is
			// written.
			if (HasPublicKeyPart()) {
				keys.Add(GetOrCreatePublicKey());
			}
			if (HasSecretKeyPart()) {
				keys.Add(GetSecretKeyData());
			}
			if (keys.GetCount() <= 0) return;
			KeyRing2.ExportKeyRings(keys, sb);
		}

		public void ImportKeyBytes(byte[] data) {
			ImportKeyRange(data, 0, data.Length);
		}

		public void ImportKeyRange(byte[] data, int offset, int length) {
			// A null array or a length of zero or less returns without touching the current parts.
			// Otherwise the id resets to "*" and a new key ring replaces the old one.
			if (data == null || length <= 0) return;
			keyId.Set("*");
			CreateKeyRing();
			LoadKeyRingBytes(StringUtil.Copy(data, offset, length), length);
			PgpKey found = FindKey("*");
			if (found == null) {
				throw new PgpException(114, ArmorUtil.GetErrorMessage(114));
			}
			CopyKeysFrom(found);
		}

		public void WriteKeyMaterial(ByteBuffer2 sb) {
			// Unlike most accessors, these three methods do not check IsEmpty, so on an empty key
			// GetActiveKey throws error 508.
			KeyRing2 key = GetActiveKey(true);
			key.WritePrimaryUserIdPackets(sb);
		}

		public void WriteSubkeyData(ByteBuffer2 sb) {
			KeyRing2 key = GetActiveKey(true);
			key.WritePrimaryUserIdSignatures(sb);
		}

		public void WriteHeaders(ByteBuffer2 sb) {
			KeyRing2 key = GetActiveKey(true);
			key.WritePrimaryUserIdRevocation(sb);
		}

		public bool IsPrimaryKeyRevoked() {
			// Also unchecked: throws 508 when both parts are null.
			KeyRing2 key = GetActiveKey(false);
			return key.HasRevocation();
		}

		public string GetUserIdListText() {
			ByteBuffer2 sb = new ByteBuffer2();
			WriteUserIdList(sb);
			return sb.GetString();
		}

		public void WriteUserIdList(ByteBuffer2 sb) {
			if (IsEmpty()) return;
			KeyRing2 key = GetActiveKey(false);
			key.WriteSubkeyList(sb);
		}

		public int GetUserIdCount() {
			if (IsEmpty()) return 0;
			KeyRing2 key = GetActiveKey(false);
			return key.GetRevocationReason();
		}

		public string GetTrustSignatureText() {
			ByteBuffer2 sb = new ByteBuffer2();
			WriteTrustSignatures(sb);
			return sb.GetString();
		}

		public void WriteTrustSignatures(ByteBuffer2 sb) {
			if (IsEmpty()) return;
			KeyRing2 key = GetActiveKey(false);
			key.WriteRevocationReason(sb);
		}

		/// <summary>Checks whether this object is empty or not.</summary>
		public bool IsEmpty() {
			return (secretKey == null && this.publicKey == null);
		}

		public void SetSymmetricAlgorithm(byte algorithm, OnePassSignaturePacket onePass, int hashAlgorithm) {
			SyncModifications();
			if (!HasSecretKeyPart()) {
				throw new PgpException(114, "The secret key is not available in the current key.");
			}
			// GetSigningKeyId gives the stored search id only for hashAlgorithm 99, and "*"
			// otherwise.
			GetSecretKeyData().ExportSecretKeyPacket(algorithm, onePass, GetSigningKeyId(hashAlgorithm), hashAlgorithm);
		}

		public void SignKeyWithHash(HashAlgorithm md, byte sigType, SignaturePacket signature, int hashAlgorithm, bool includeTrailer) {
			SyncModifications();
			// A null hash object returns silently, after both parts have already been synced.
			if (md == null) return;
			if (!HasSecretKeyPart()) {
				throw new PgpException(114, "The secret key is not available in the current key.");
			}
			ByteBuffer2 secpass = new ByteBuffer2();
			// Gets the passphrase, possibly through the provider, and sets it on the secret part
			// before signing.
			WriteProtectedSecret(secpass);
			GetSecretKeyData().SignHash(md, sigType, secpass.GetString(), signature, GetSigningKeyId(hashAlgorithm), hashAlgorithm, includeTrailer);
		}

		/// <summary>Verifies the signature on a public key or user ID.</summary>
		public bool VerifySignature(SignaturePacket signature, string userid, HashAlgorithm md) {
			SyncModifications();
			// Null arguments give false rather than an exception; an empty key throws 114.
			if (signature == null || md == null) return false;
			if (!HasPublicKeyPart() && !HasSecretKeyPart()) {
				throw new PgpException(114, "The public key is not available in the current key.");
			}
			// Verification runs on the public part, which is derived from the secret part if
			// needed.
			return GetOrCreatePublicKey().VerifySignature(signature, userid, md);
		}

		internal PgpKey FindSigningKey(string id) {
			// Returns null when nothing has been loaded, where FindKey would throw 508.
			if (keyRing == null) return null;
			return FindKey(id);
		}

		internal void ApplyCertification(PublicKeyEncryptedSessionPacket session) {
			SyncModifications();
			if (session == null) return;
			if (!HasSecretKeyPart()) {
				throw new PgpException(114, "The secret key is not available in the current key.");
			}
			ByteBuffer2 secpass = new ByteBuffer2();
			// The passphrase is fetched and set on the secret part before DecryptSecretKey
			// receives the session packet.
			WriteProtectedSecret(secpass);
			GetSecretKeyData().DecryptSecretKey(session, secpass.GetString());
		}

		internal void CertifyKeyWithTrust(PublicKeyEncryptedSessionPacket session, int hashAlgorithm) {
			SyncModifications();
			if (session == null) return;
			if (!HasPublicKeyPart() && !HasSecretKeyPart()) {
				throw new PgpException(114, "The public key is not available in the current key.");
			}
			// Runs on the public part; a key with only a secret part gains a derived public part
			// here.
			GetOrCreatePublicKey().EncryptSecretKey(session, GetSigningKeyId(hashAlgorithm), hashAlgorithm);
		}

		internal void SignKeyFor(string userid, PgpKey issuer, byte level, int hashAlgorithm) {
			SyncModifications();
			// Only the issuer needs a secret part; this key may hold either part.
			if (!issuer.HasSecretKeyPart()) {
				throw new PgpException(114, "The secret key is not available in the issuer key.");
			}
			ByteBuffer2 secpass = new ByteBuffer2();
			// The passphrase comes from the issuer's stored value or provider, not this key's.
			issuer.WriteProtectedSecret(secpass);
			// The signer id comes from this key's search id, not the issuer's.
			string signerId = GetSigningKeyId(hashAlgorithm);
			if (HasPublicKeyPart()) {
				GetOrCreatePublicKey().SignUserIds(issuer.GetSecretKeyData(), secpass.GetString(), level, userid, signerId, hashAlgorithm);
			}
			if (HasSecretKeyPart()) {
				GetSecretKeyData().SignUserIds(issuer.GetSecretKeyData(), secpass.GetString(), level, userid, signerId, hashAlgorithm);
				// The copy is taken after signing, so the new public part carries the signatures
				// just added to the secret part.
				if (!HasPublicKeyPart()) {
					// always generate the pub key and put it into the key
					KeyRing2 tpub = new KeyRing2();
					SetPublicKey(tpub);
					GetSecretKeyData().CopyTo(GetOrCreatePublicKey());
				}
			}
		}

		internal void NotifyUserIdStatus() {
			SyncModifications();
			// Error 508 when no monitor is attached; SetMonitor must be called before this method
			// and before NotifySubkeyStatus.
			if (monitor == null) throw new PgpException(508, "No UserIdSetMonitor, should not happen!");
			ByteBuffer2 created = new ByteBuffer2();
			ByteBuffer2 expires = new ByteBuffer2();
			ByteBuffer2 version = new ByteBuffer2();
			// Iterates the subkeys of the secret part when present, otherwise those of the public
			// part.
			PacketList subkeys = GetActiveKey(true).GetSubkeys();
			for (int i = 0; i < subkeys.GetCount(); i++) {
				TransferableSubkey subkey = (TransferableSubkey)subkeys.Get(i);
				long createTime = subkey.GetSignatureCreationTime();
				// The three buffers are reused and cleared on each pass, so each report carries
				// only this subkey's text.
				created.Clear();
				expires.Clear();
				version.Clear();
				ArmorUtil.AppendNumber(subkey.GetPrimaryKeyVersion(), version);
				// The pattern gives the day, the abbreviated month name, the four-digit year and
				// the 24-hour time.
				ArmorUtil.FormatDate(createTime, "dd-MMM-yyyy HH:mm:ss", created);
				// The expiration text is built from the key id and the creation time.
				ArmorUtil.FormatExpiration(subkey.GetKeyId(), createTime, expires);
				monitor.ReportUserId(subkey.GetPacketHex(), subkey.GetSignatureHex(), ArmorUtil.GetPublicKeyAlgorithmName(subkey.GetSignatureAlgorithm()),
					subkey.GetHashAlgorithm(), subkey.GetFingerprint(), subkey.GetPrimaryKeyVersion(),
					version.GetString(), created.GetString(), expires.GetString(), subkey.HasMarkedSubkey());
			}
		}

		internal void NotifySubkeyStatus() {
			SyncModifications();
			if (monitor == null) throw new PgpException(508, "No UserIdSetMonitor, should not happen!");
			ByteBuffer2 created = new ByteBuffer2();
			ByteBuffer2 ownerId = new ByteBuffer2();
			ByteBuffer2 issuerId = new ByteBuffer2();
			ByteBuffer2 issuerText = new ByteBuffer2();
			ByteBuffer2 issuerUserId = new ByteBuffer2();
			// Reports come from the public part when present, otherwise from the secret part.
			KeyRing2 key = GetActiveKey(false);
			PgpKey issuer;
			SignaturePacket signature;

			// First pass: each direct signature is reported with its issuer and a verification
			// state.
			PacketList revocations = key.GetDirectSignatures();
			for (int i = 0; i < revocations.GetCount(); i++) {
				ownerId.Clear();
				issuerId.Clear();
				issuerUserId.Clear();
				KeyRevocation revocation = (KeyRevocation)revocations.Get(i);
				// The issuer is looked up through the monitor first, then in this object's own key
				// ring if one is loaded.
				issuer = monitor.FindKeyRing(revocation.GetKeyIdHex());
				if (issuer == null && keyRing != null) {
					issuer = FindKey(revocation.GetKeyIdHex());
				}
				// When no issuer is found, only the raw key id is reported and the state becomes
				// 3.
				if (issuer == null) {
					issuerId.Set(revocation.GetKeyIdHex());
					revocation.SetRevocationState(3);
				} else {
					issuer.WriteCertifications(issuerUserId);
					issuer.WriteSignatures(issuerId);
					issuerText.Set(issuer.ExportPublicKeyText());
					// States 2 and 4 are kept as they are; any other state is verified again,
					// becoming 2 on success and 1 on failure.
					if (revocation.GetRevocationState() != 2 && revocation.GetRevocationState() != 4) {
						signature = revocation.GetKey();
						PublicKeyPacket keyPacket = revocation.GetSignature();
						if (GetOrCreatePublicKey().VerifyCertification(issuer.GetOrCreatePublicKey(), signature, keyPacket)) {
							revocation.SetRevocationState(2);
						} else {
							revocation.SetRevocationState(1);
						}
					}
				}
				created.Clear();
				ArmorUtil.FormatDate(revocation.GetCreationTime(), "dd-MMM-yyyy HH:mm:ss", created);
				// ownerId is rebuilt from this key's certification text on each pass.
				WriteCertifications(ownerId);
				monitor.ReportSubkey(ownerId.GetString(), issuerId.GetString(), issuerUserId.GetString(), ArmorUtil.GetPublicKeyAlgorithmName(revocation.GetKeyBits()),
					issuerText.GetString(), ArmorUtil.GetHashAlgorithmName(revocation.GetKeyAlgorithm()), created.GetString(),
					revocation.GetKeyFlags(), revocation.GetRevocationState());
			}

			// Second pass: each user id entry, then each of its signature entries.
			PacketList userIds = key.GetUserIds();
			for (int i = 0; i < userIds.GetCount(); i++) {
				TransferableKey userId = (TransferableKey)userIds.Get(i);
				string userIdText = userId.GetKeyString();
				// Entries with a primary key get one extra report, built from this key's own id
				// text and certification text, with the fixed values 19 and 2.
				if (userId.HasPrimaryKey()) {
					issuerId.Clear();
					WriteRevocations(issuerId);
					ownerId.Clear();
					WriteCertifications(ownerId);
					created.Clear();
					ArmorUtil.FormatDate(userId.GetCreationTime(), "dd-MMM-yyyy HH:mm:ss", created);
					monitor.ReportSubkey(userIdText, issuerId.GetString(), ownerId.GetString(), ArmorUtil.GetPublicKeyAlgorithmName(userId.GetKeySize()),
						key.GetFingerprint(), ArmorUtil.GetHashAlgorithmName(userId.GetKeyLifetime()), created.GetString(), 19, 2);
				}
				for (int j = 0; j < userId.GetSubkeyCount(); j++) {
					// Only entries with flag 0 are checked. The lookup and the outcomes 3, 2 or 1
					// follow the first pass, and a found issuer's certification text is stored on
					// the entry.
					if (userId.GetSubkeyFlag(j) == 0) {
						issuer = monitor.FindKeyRing(userId.GetSubkeyKeyId(j));
						if (issuer == null && keyRing != null) {
							issuer = FindKey(userId.GetSubkeyKeyId(j));
						}
						if (issuer == null) {
							userId.SetSubkeyFlag(j, 3);
						} else {
							signature = userId.GetSubkey(j);
							UserIdPacket header = userId.GetKeyHeader();
							if (GetOrCreatePublicKey().VerifyCertification(issuer.GetOrCreatePublicKey(), signature, header)) {
								userId.SetSubkeyFlag(j, 2);
							} else {
								userId.SetSubkeyFlag(j, 1);
							}
							issuerText.Set(issuer.ExportPublicKeyText());
							ownerId.Clear();
							issuer.WriteCertifications(ownerId);
							userId.SetUserId(j, ownerId.GetString());
						}
					}
					// Every entry is reported, checked or not, with its flag as it now stands.
					created.Clear();
					ArmorUtil.FormatDate(userId.GetSubkeyCreationTime(j), "dd-MMM-yyyy HH:mm:ss", created);
					monitor.ReportSubkey(userIdText, userId.GetSubkeyKeyId(j), userId.GetUserId(j), ArmorUtil.GetPublicKeyAlgorithmName(userId.GetSubkeyBits(j)),
						issuerText.GetString(), ArmorUtil.GetHashAlgorithmName(userId.GetSubkeyValidityDays(j)), created.GetString(),
						userId.GetSubkeyAlgorithm(j), userId.GetSubkeyFlag(j));
				}
			}
		}

		internal void AddSubkey(string userid, string comment, int keyLength, int algorithm, uint expiration, byte usage) {
			SyncModifications();
			if (!HasSecretKeyPart()) {
				throw new PgpException(114, "The secret key is not available in the current key.");
			}
			ByteBuffer2 secpass = new ByteBuffer2();
			WriteProtectedSecret(secpass);
			// The current public part is passed in as well, even when it is null; if it was null,
			// a public part is then copied from the updated secret part.
			GetSecretKeyData().AddSubkey(secpass.GetString(), userid, comment, keyLength, algorithm, expiration, usage, this.publicKey);
			if (!HasPublicKeyPart()) {
				KeyRing2 tpub = new KeyRing2();
				SetPublicKey(tpub);
				GetSecretKeyData().CopyTo(GetOrCreatePublicKey());
			}
		}

		internal void SetExpirationTime(uint seconds) {
			ByteBuffer2 message = new ByteBuffer2();
			SyncModifications();
			// Logged before the secret part check, so the message appears even when error 114
			// follows; for 3600 the text reads Changing expiration time to "3600 sec".
			message.Set("Changing expiration time to \"");
			message.AppendLong(seconds);
			message.Append(" sec\"");
			ReportProgress(message.GetString());
			if (!HasSecretKeyPart()) {
				throw new PgpException(114, "The secret key is not available in the current key.");
			}
			ByteBuffer2 secpass = new ByteBuffer2();
			WriteProtectedSecret(secpass);
			// The secret part is updated first and then also serves as the signing key for the
			// public part's update.
			GetSecretKeyData().SetExpirationTime(GetSecretKeyData(), secpass.GetString(), seconds);
			if (HasPublicKeyPart()) {
				GetOrCreatePublicKey().SetExpirationTime(GetSecretKeyData(), secpass.GetString(), seconds);
			} else {
				KeyRing2 tpub = new KeyRing2();
				SetPublicKey(tpub);
				GetSecretKeyData().CopyTo(GetOrCreatePublicKey());
			}
			ReportProgress("The expiration time is changed");
		}

		internal void SetPreferences(string userid, byte preference) {
			SyncModifications();
			if (!HasSecretKeyPart()) {
				throw new PgpException(114, "The secret key is not available in the current key.");
			}
			// The user id is checked after the secret part check; a failure is error 121.
			if (!ArmorUtil.IsValidUserId(userid)) {
				throw new PgpException(121, ArmorUtil.GetErrorMessage(121));
			}
			ByteBuffer2 secpass = new ByteBuffer2();
			WriteProtectedSecret(secpass);
			GetSecretKeyData().CertifyKey(GetSecretKeyData(), secpass.GetString(), preference, userid);
			if (HasPublicKeyPart()) {
				GetOrCreatePublicKey().CertifyKey(GetSecretKeyData(), secpass.GetString(), preference, userid);
			} else {
				KeyRing2 tpub = new KeyRing2();
				SetPublicKey(tpub);
				GetSecretKeyData().CopyTo(GetOrCreatePublicKey());
			}
		}

		internal void AddRevoker(PgpKey revoker, bool sensitive, byte classval, int hashAlgorithm) {
			ByteBuffer2 revokerId = new ByteBuffer2();
			SyncModifications();
			// Both keys are synced before the revoker's signature text is read as its id.
			revoker.SyncModifications();
			revoker.WriteSignatures(revokerId);
			if (!HasSecretKeyPart()) {
				throw new PgpException(114, "The secret key is not available in the current key.");
			}
			// The same revoker cannot be added twice; the check uses the secret part's IsRevoker.
			if (GetSecretKeyData().IsRevoker(revokerId.GetString())) {
				throw new PgpException(114, "This key has already been designated as a revoker");
			}
			ByteBuffer2 secpass = new ByteBuffer2();
			string signerId = GetSigningKeyId(hashAlgorithm);
			WriteProtectedSecret(secpass);
			GetSecretKeyData().AddRevoker(GetSecretKeyData(), secpass.GetString(), classval, revokerId.GetString(), sensitive, signerId, hashAlgorithm);
			if (HasPublicKeyPart()) {
				GetOrCreatePublicKey().AddRevoker(GetSecretKeyData(), secpass.GetString(), classval, revokerId.GetString(), sensitive, signerId, hashAlgorithm);
			} else {
				KeyRing2 tpub = new KeyRing2();
				SetPublicKey(tpub);
				GetSecretKeyData().CopyTo(GetOrCreatePublicKey());
			}
		}

		internal void RevokeWith(PgpKey revoker) {
			if (!(revoker.IsPublicKeyValid() && revoker.HasPublicKeyPart())) {
				throw new PgpException(508, "Not revocation cert key, should not happen!");
			}
			if (HasPublicKeyPart()) {
				// The revoker's public part is imported into each part this key holds.
				this.publicKey.ImportRevocation(revoker.GetOrCreatePublicKey());
			}
			if (HasSecretKeyPart()) {
				secretKey.ImportRevocation(revoker.GetOrCreatePublicKey());
			}
		}

		internal void AddUserId(PgpKey issuer, string reasoncode, byte sigtype, int flags, string reason, int hashAlgorithm) {
			SyncModifications();
			issuer.SyncModifications();
			// Only the issuer needs a secret part; its passphrase signs the RevokeKey change
			// applied to each part of this key.
			if (!issuer.HasSecretKeyPart()) {
				throw new PgpException(114, "The secret key is not available in the current key.");
			}
			ByteBuffer2 secpass = new ByteBuffer2();
			issuer.WriteProtectedSecret(secpass);
			string signerId = GetSigningKeyId(hashAlgorithm);
			if (HasPublicKeyPart()) {
				GetOrCreatePublicKey().RevokeKey(issuer.GetSecretKeyData(), secpass.GetString(), reasoncode, sigtype, flags, reason, signerId, hashAlgorithm);
			}
			if (HasSecretKeyPart()) {
				GetSecretKeyData().RevokeKey(issuer.GetSecretKeyData(), secpass.GetString(), reasoncode, sigtype, flags, reason, signerId, hashAlgorithm);
				if (!HasPublicKeyPart()) {
					// always generate the pub key and put it into the key
					KeyRing2 tpub = new KeyRing2();
					SetPublicKey(tpub);
					GetSecretKeyData().CopyTo(GetOrCreatePublicKey());
				}
			}
		}

		/// <summary>Creates a revocation signature on a key.</summary>
		internal void WriteRevocationCertificate(string id, ByteBuffer2 outBlock) {
			// The id must be found in either part; otherwise error 508 is raised.
			if (!CanRevoke(id)) {
				throw new PgpException(508, "Cannot generate revocation cert, should not happen!");
			}
			GetOrCreatePublicKey().WriteRevocationCertificate(id, outBlock);
		}

		/// <summary>Changes the passphrase of the secret key of this object. </summary>
		internal void ChangePassphrase(string newPassphrase, bool signatureOnly) {
			SyncModifications();
			ReportProgress("");
			if (!HasSecretKeyPart()) {
				throw new PgpException(114, "The secret key is not available in the current key.");
			}
			ByteBuffer2 secpass = new ByteBuffer2();
			WriteProtectedSecret(secpass);
			// The current passphrase is read through WriteProtectedSecret and passed along with
			// the new one; signatureOnly is passed through unchanged.
			GetSecretKeyData().UpdateSecretKeys(secpass.GetString(), newPassphrase, signatureOnly);
			ReportProgress("The passphrase is changed");
		}

		internal void WriteProtectedSecret(ByteBuffer2 sb) {
			// Callers check HasSecretKeyPart first, because GetSecretKeyData is used below without
			// a null check.
			SyncModifications();
			if (this.passphraseProvider != null) {
				sb.Set(GetUserIdText());
				// The stored value is offered in a one-element array; the provider may replace
				// element 0, and that value is then set on the secret part and written to sb.
				string[] passphrases = new string[] { sb.GetString() };
				ByteBuffer2 tmp1 = new ByteBuffer2();
				ByteBuffer2 tmp2 = new ByteBuffer2();
				// The provider receives this key's certification text and its formatted key id
				// text.
				WriteCertifications(tmp1);
				WriteRevocations(tmp2);
				this.passphraseProvider.DecryptKey(tmp1.GetString(), tmp2.GetString(), passphrases);
				GetSecretKeyData().SetPassphrase(passphrases[0]);
				sb.Set(passphrases[0]);
			} else {
				// Without a provider, the stored value is used unchanged.
				GetSecretKeyData().SetPassphrase(GetUserIdText());
				sb.Set(GetUserIdText());
			}
		}

		internal bool TryUnlock(string value) {
			SyncModifications();
			// Returns false when there is no secret part or when SetPassphrase throws any
			// exception; a successful call leaves that passphrase set.
			if (GetSecretKeyData() == null) return false;
			try {
				GetSecretKeyData().SetPassphrase(value);
			}
			catch (System.Exception) {
				return false;
			}
			return true;
		}

		internal KeyRing2 GetOrCreatePublicKey() {
			// Derives a public part by copying the secret part and keeps it; returns null only
			// when both parts are absent.
			if (this.publicKey == null && HasSecretKeyPart()) {
				this.publicKey = new KeyRing2();
				GetSecretKeyData().CopyTo(this.publicKey);
			}
			return this.publicKey;
		}

		internal void SetPublicKey(KeyRing2 pub) {
			this.publicKey = pub;
		}

		internal KeyRing2 GetSecretKeyData() {
			return secretKey;
		}

		internal void SetSecretKey(KeyRing2 sec) {
			secretKey = sec;
		}

		internal void SetMonitor(KeyRingMonitor value) {
			monitor = value;
		}

		internal void SetPassphraseProvider(PassphraseProvider value) {
			this.passphraseProvider = value;
		}

		internal bool ContainsUserId(string value) {
			// Checks the secret part first, then the public part.
			if (secretKey != null && secretKey.HasUserIdEmail(value)) return true;
			if (this.publicKey != null && this.publicKey.HasUserIdEmail(value)) return true;
			return false;
		}

		internal bool CanRevoke(string id) {
			if (secretKey != null && secretKey.ContainsKey(id)) return true;
			if (this.publicKey != null && this.publicKey.ContainsKey(id)) return true;
			return false;
		}

		internal void SyncKeys(int direction) {
			// Direction 1 copies signatures from the secret part to the public part, and 2 copies
			// them the other way; other values, or a missing part, do nothing.
			if (HasPublicKeyPart() && HasSecretKeyPart()) {
				if (direction == 1) {
					this.publicKey.CopySignaturesFrom(secretKey);
				} else if (direction == 2) {
					secretKey.CopySignaturesFrom(this.publicKey);
				}
			}
		}

		# region privates

		private KeyRing2 GetActiveKey(bool preferSecret) {
			// With preferSecret true the order is secret, then public; with false it is public,
			// then secret. Error 508 when both are null.
			if (preferSecret && secretKey != null) return secretKey;
			if (this.publicKey != null) return this.publicKey;
			if (secretKey != null) return secretKey;
			throw new PgpException(508, "No PGPKey, should not happen!");
		}

		private string GetSigningKeyId(int hashAlgorithm) {
			// 99 selects the stored search id; any other value gives "*".
			if (hashAlgorithm != 99) {
				return "*";
			}
			return GetSearchText();
		}

		private void CopyKeysFrom(PgpKey source) {
			// Copies references, so both objects then share the same KeyRing2 instances.
			this.SetSecretKey(source.secretKey);
			this.SetPublicKey(source.publicKey);
		}

		private void SyncModifications() {
			// Called at the start of most modifying and reporting methods so that each part's
			// primary key state is propagated before use.
			if (this.publicKey != null) {
				this.publicKey.PropagatePrimaryKey();
			}
			if (secretKey != null) {
				secretKey.PropagatePrimaryKey();
			}
		}

		private void ReportProgress(string message) {
			// Progress goes only to the monitor's LogMessage; without a monitor it is dropped.
			if (monitor != null) monitor.LogMessage(message);
		}
		# endregion

		internal void CreateKeyRing() {
			keyRing = new KeyRing();
			keyRing.SetCallback(monitor);
		}

		internal void LoadKeyRing(string path, string pubFile, string secFile) {
			// Requires CreateKeyRing first, otherwise error 508; the files are checked before they
			// are loaded.
			if (keyRing == null) {
				throw new PgpException(508, "keyring is null, should not happen!");
			}
			keyRing.CheckKeyringFiles(path, pubFile, secFile);
			keyRing.LoadKeyring(path, pubFile, secFile);
		}

		internal void LoadKeyRingBytes(byte[] data, int length) {
			if (keyRing == null) {
				throw new PgpException(508, "keyring is null, should not happen!");
			}
			keyRing.LoadKeyData(data, length);
		}

		internal PgpKey FindKey(string id) {
			if (keyRing == null) {
				throw new PgpException(508, "keyring is null, should not happen!");
			}
			return keyRing.FindKey(id);
		}

		public string Describe(bool extended, bool showPublic, bool showSecret) {
			// The output starts with the key id line, then the secret section, then the public
			// section, each present only when its flag is set, with CRLF line ends. For example,
			// Describe(false, false, true) on a key with only a public part gives the id line
			// followed by ">No Secret Key".
			description.Clear();
			description.Append("[KeyId: ");
			WriteRevocations(description);
			description.Append("]\r\n");

			PacketList packets;

			if (showSecret) {
				if (secretKey != null) {
					description.Append(">Secret Key:\r\n");
					packets = new PacketList();
					KeyRing2.CollectPackets(secretKey, false, packets);
					PgpPacketBase.WriteLines(description, packets, extended);
				}
				else {
					description.Append(">No Secret Key\r\n");
				}
			}
			if (showPublic) {
				if (this.publicKey != null) {
					description.Append(">Public Key:\r\n");
					packets = new PacketList();
					KeyRing2.CollectPackets(this.publicKey, false, packets);
					PgpPacketBase.WriteLines(description, packets, extended);
				}
				else {
					description.Append(">No Public Key\r\n");
				}
			}
			// The string is taken from the shared buffer, which the next call clears.
			return description.GetString();
		}

		public override string ToString() {
			return Describe(true, true, true);
		}

		/// <summary>Creates an internal key object.</summary>
		public static PgpKey CreateKey(string username, string comments, int keylen, byte keyalg, byte pass_enc_algo,
				byte pass_s2k_mode, int pass_enc_iteration, byte pass_hashalgo, int slen, int defalg,
				int defnum, uint version, bool hasrevoker, bool issubkey) {
			PgpKey outkey = new PgpKey();
			// The public ring starts empty and is filled from the generated secret ring below.
			outkey.publicKey = new KeyRing2();
			outkey.secretKey = KeyRing2.GenerateKeyRing(
							username, comments, keylen, keyalg,
							pass_enc_algo,
							pass_s2k_mode, pass_enc_iteration, pass_hashalgo,
							slen, defalg, defnum,
							version,
							hasrevoker, issubkey);
			// The comments argument becomes the stored passphrase value that WriteProtectedSecret
			// later reads.
			outkey.passphrase.Set(comments);
			outkey.secretKey.CopyTo(outkey.publicKey);
			return outkey;
		}
	}
}
