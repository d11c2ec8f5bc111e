/*
 * Holds one key ring (a primary key packet with its direct signatures, user IDs, user attributes
 * and subkeys) and performs key operations on it. ParseKeyRing turns a packet sequence into rings
 * with a state machine, and CollectPackets writes a ring back in the same order: primary key,
 * direct signatures, user IDs with their signatures, attributes, then subkeys. Signing, encryption
 * and decryption pick a usable primary key or subkey through FindKey and reject revoked keys
 * through CheckNotRevoked. GenerateKeyRing, CreateSubkey, AddUserId and BindSubkey build new
 * secret rings, while the revocation and revoker methods append KeyRevocation entries to
 * directSignatures, which FindRevocationIndex, IsRevoker and CheckNotRevoked then read. Many
 * methods dereference primaryKey and the first user-ID entry, so they expect a parsed or generated
 * ring, not an empty one.
 */
using System;
using System.Text;
namespace PgpPackets {
	internal sealed partial class KeyRing2:KeyBase {
		/// <summary>
		/// Primary key packet; null marks an empty ring (IsEmpty). ParseKeyRing and GenerateKeyRing
		/// set it, as a SecretKeyPacket when the ring holds secret material, which HasSecretKey
		/// detects by tag 5 and the signing methods rely on when they cast it.
		/// </summary>
		private PublicKeyPacket primaryKey;
		/// <summary>
		/// Subkey entries in packet order. FindKeyIndex numbers them from 1, so entry i here is key
		/// index i+1, and parsed subkey signatures attach to the last entry.
		/// </summary>
		private PacketList subkeys=new PacketList();
		/// <summary>
		/// User-ID entries in packet order. Expiry for GetLength() 4, usage flags and the
		/// preference output all read the entry at position 0, so those queries need at least one
		/// user ID.
		/// </summary>
		private PacketList userIds=new PacketList();
		/// <summary>
		/// KeyRevocation wrappers for signatures made directly on the primary key, both revocations
		/// and revoker designations. FindRevocationIndex scans it for the first entry whose
		/// IsRevoked() is true.
		/// </summary>
		private PacketList directSignatures=new PacketList();
		/// <summary>
		/// User-attribute entries; in this file they are only filled by the parser, cloned by
		/// CopyTo and exported by CollectPackets.
		/// </summary>
		private PacketList userAttributes=new PacketList();
		/// <summary>
		/// Cache of the primary user-ID text, filled lazily by UpdateUserIdCache and reused while
		/// it is non-empty; CertifyKey forces a rebuild.
		/// </summary>
		private ByteBuffer2 primaryUserId=new ByteBuffer2();
		/// <summary>
		/// Cache of the remaining user-ID texts joined with ", ", rebuilt together with
		/// primaryUserId.
		/// </summary>
		private ByteBuffer2 otherUserIds=new ByteBuffer2();
		public KeyRing2() {
			primaryKey=null;
		}
		/// <summary>
		/// Tag 5 is the tag for which ParseKeyRing creates a SecretKeyPacket; the casts to
		/// SecretKeyPacket elsewhere are guarded by this test.
		/// </summary>
		public bool HasSecretKey() {
			return primaryKey!=null&&primaryKey.GetTag()==5;
		}
		public bool IsEmpty() {
			return primaryKey==null;
		}
		/// <summary>
		/// When the primary key's GetLength() is 4 the lifetime comes from the first user-ID
		/// entry's GetKeyId(); when it is 3 it comes from ArmorUtil.n over MarkBodyReady(); any
		/// other value leaves it 0. A zero lifetime means no expiry. Otherwise the lifetime is
		/// scaled by 1000 and added to the creation time: created 5,000 with lifetime 60 counts as
		/// expired once ArmorUtil.A() exceeds 65,000.
		/// </summary>
		public bool IsExpired() {
			long created=primaryKey.GetCreationTime();
			long lifetime=0;
			TransferableKey userId;
			if(primaryKey.GetLength()==4) {
				userId=(TransferableKey)userIds.W(0);
				lifetime=userId.GetKeyId();
			} else if(primaryKey.GetLength()==3) {
				lifetime=ArmorUtil.n(primaryKey.MarkBodyReady());
			}
			if(lifetime==0) return false;
			return ArmorUtil.A ()>created+lifetime*1000;
		}
		/// <summary>
		/// Resolves keyId with FindKeyIndex: 0 reports the primary key's IsExpired, n greater than
		/// 0 reports subkey n-1's IsExpired, and an unknown or empty keyId (-1) returns false.
		/// </summary>
		public bool IsUserIdValid(string keyId) {
			int index=FindKeyIndex (keyId);
			TransferableSubkey subkey;
			if(index==0) {
				return IsExpired ();
			} else if(index>0) {
				subkey=(TransferableSubkey)subkeys.W (index-1);
				return subkey.IsExpired ();
			}
			return false;
		}
		public bool IsRevoked() {
			return primaryKey==null&&FindRevocationIndex ()>=0;
		}
		/// <summary>
		/// Passes the primary key's GetCurveId() to ArmorUtil.GetCurveName; AddSubkey hands the
		/// result to ArmorUtil.j when it chooses a subkey curve.
		/// </summary>
		public string GetFingerprint() {
			return ArmorUtil.GetCurveName (primaryKey.GetCurveId ());
		}
		public void WriteCreationTime(ByteBuffer2 output) {
			ArmorUtil.C (primaryKey.GetCreationTime (),"dd-MMM-yyyy HH:mm:ss",output);
		}
		/// <summary>
		/// Uses the same lifetime source as IsExpired, chosen by the primary key's GetLength(), but
		/// any value other than 4 or 3 throws 508 instead of meaning no expiry.
		/// </summary>
		public void WriteExpiration(ByteBuffer2 output) {
			TransferableKey userId;
			if(primaryKey.GetLength()==4) {
				userId=(TransferableKey)userIds.W (0);
				ArmorUtil.f (userId.GetKeyId (),primaryKey.GetCreationTime (),output);
			} else if(primaryKey.GetLength ()==3) {
				ArmorUtil.f (ArmorUtil.n (primaryKey.MarkBodyReady ()),primaryKey.GetCreationTime (),output);
			} else {
				throw new PgpException(508,"Unknown version, should not happen!");
			}
		}
		/// <summary>
		/// Supplies one of the two texts FindKeyIndex matches for index 0. A ring with a revocation
		/// delegates to ExportKeyPackets; otherwise the primary key's fingerprint bytes are written
		/// through ArmorUtil.L.
		/// </summary>
		public void ExportPublicKey(ByteBuffer2 output) {
			ByteBuffer2 fingerprint=new ByteBuffer2();
			if(IsRevoked ()) {
				ExportKeyPackets (output);
			} else {
				primaryKey.WriteFingerPrint (fingerprint);
				ArmorUtil.L (fingerprint.m(),fingerprint.C(),output);
			}
		}
		/// <summary>
		/// Supplies the second text FindKeyIndex matches for index 0 and the key id in load-error
		/// messages. With a revocation present it writes that revocation's GetKeyIdHex(); otherwise
		/// the primary key's key id bytes through ArmorUtil.L.
		/// </summary>
		public void ExportKeyPackets(ByteBuffer2 output) {
			ByteBuffer2 keyId=new ByteBuffer2();
			if(IsRevoked ()) {
				KeyRevocation revocation=(KeyRevocation)directSignatures.W (FindRevocationIndex ());
				output.W(revocation.GetKeyIdHex ());
			} else {
				primaryKey.WriteKeyId (keyId);
				ArmorUtil.L (keyId.m(),keyId.C(),output);
			}
		}
		/// <summary>
		/// Reads from the user-ID cache, building it first when primaryUserId is still empty.
		/// </summary>
		public void WriteOtherUserIds(ByteBuffer2 output) {
			UpdateUserIdCache (false);
			output.L(otherUserIds.r(),otherUserIds.C());
		}
		/// <summary>
		/// Packets whose GetLength() is 3 or less are named under algorithm number 255; others use
		/// StartBody() as the algorithm number. AddSubkey parses this name back into a number with
		/// ArmorUtil.ParsePublicKeyAlgorithm.
		/// </summary>
		public string GetAlgorithmName() {
			if(primaryKey.GetLength()<=3) {
				return ArmorUtil.GetPublicKeyAlgorithmName (255);
			}
			return ArmorUtil.GetPublicKeyAlgorithmName (primaryKey.StartBody ());
		}
		public int GetKeySize() {
			return primaryKey.GetKeyBitLength ();
		}
		/// <summary>
		/// Algorithms 19 and 22 take their strength from the curve; all others report
		/// GetPrimeQLength() times 8, so 32 gives 256.
		/// </summary>
		public int GetKeyBitStrength() {
			if(primaryKey.StartBody()==19||primaryKey.StartBody()==22) {
				return ArmorUtil.GetEccKeyBits (primaryKey.GetCurveId ());
			}
			return primaryKey.GetPrimeQLength()*8;
		}
		public int GetPrimaryUsageFlags() {
			return GetUsageFlags (true);
		}
		/// <summary>
		/// ORs the first user-ID entry's GetKeyVersion() with each subkey's GetPrimaryKeyVersion()
		/// when includeSubkeys is set: 0x03 from the user ID and 0x0C from a subkey give 0x0F.
		/// GetPrimaryUsageFlags passes true, and CertifyKey uses that combined value.
		/// </summary>
		public int GetUsageFlags(bool includeSubkeys) {
			TransferableKey userId=(TransferableKey)userIds.W (0);
			int flags=userId.GetKeyVersion();
			if(includeSubkeys) {
				for(int i=0;i<subkeys.r();i++) {
					TransferableSubkey subkey=(TransferableSubkey)subkeys.W(i);
					flags|=subkey.GetPrimaryKeyVersion ();
				}
			}
			return flags;
		}
		public int GetPrimaryUserIdFlags() {
			TransferableKey userId=(TransferableKey)userIds.W (0);
			return userId.GetKeyAlgorithm ();
		}
		public void WritePrimaryUserId(ByteBuffer2 output) {
			UpdateUserIdCache (false);
			output.L(primaryUserId.r(),primaryUserId.C());
		}
		/// <summary>
		/// Each of these three methods reads the first user-ID entry; this one writes its preferred
		/// hashes, the next its preferred ciphers, the third its preferred compressions.
		/// </summary>
		public void WritePrimaryUserIdPackets(ByteBuffer2 output) {
			TransferableKey userId=(TransferableKey)userIds.W(0);
			userId.WritePreferredHashes (output);
		}
		public void WritePrimaryUserIdSignatures(ByteBuffer2 output) {
			TransferableKey userId=(TransferableKey)userIds.W (0);
			userId.WritePreferredCiphers(output);
		}
		public void WritePrimaryUserIdRevocation(ByteBuffer2 output) {
			TransferableKey userId=(TransferableKey)userIds.W (0);
			userId.WritePreferredCompressions (output);
		}
		/// <summary>
		/// Walks directSignatures, skipping entries whose IsRevoked() is true, and appends each
		/// remaining entry's GetFingerprint() after passing it through ArmorUtil.C; the ", "
		/// separator is written only when output.C() is positive.
		/// </summary>
		public void WriteSubkeyList(ByteBuffer2 output) {
			ByteBuffer2 fingerprint=new ByteBuffer2();
			for(int i=0;i<directSignatures.r();i++) {
				KeyRevocation revocation=(KeyRevocation)directSignatures.W (i);
				if(revocation.IsRevoked()) {
					continue;
				}
				if(output.C ()>0) output.L (", ");
				fingerprint.W (revocation.GetFingerprint());
				ArmorUtil.C (fingerprint);
				output.L (fingerprint.r());
			}
		}
		/// <summary>
		/// True when any direct signature reports IsRevoked(); every revocation query relies on
		/// this same first-match search.
		/// </summary>
		public bool HasRevocation() {
			return FindRevocationIndex ()>=0;
		}
		/// <summary>
		/// Returns the first revocation's GetValidityDays() as the reason code, or 0 with no
		/// revocation; CheckNotRevoked treats codes 1 and 3 differently from the rest.
		/// </summary>
		public int GetRevocationReason() {
			if(!HasRevocation ()) return 0;
			KeyRevocation revocation=(KeyRevocation)directSignatures.W (FindRevocationIndex ());
			return revocation.GetValidityDays();
		}
		/// <summary>
		/// output.j() runs before the revocation test, so it takes effect even when no revocation
		/// is written.
		/// </summary>
		public void WriteRevocationReason(ByteBuffer2 output) {
			output.j();
			if(!HasRevocation()) return;
			KeyRevocation revocation=(KeyRevocation)directSignatures.W (FindRevocationIndex ());
			revocation.WriteKeyPacket(output);
		}
		/// <summary>
		/// These getters return the ring's own list objects, so changes made through them alter
		/// this ring.
		/// </summary>
		public PacketList GetSubkeys() {
			return subkeys;
		}
		public PacketList GetUserIds() {
			return userIds;
		}
		public PacketList GetDirectSignatures() {
			return directSignatures;
		}
		/// <summary>
		/// Fills target from this ring: the primary key is rebuilt from this key's bytes, each
		/// subkey goes through TransferableSubkey.CopyTo with true, and user IDs, direct signatures
		/// and attributes through Clone. Entries are added to target's existing lists, so a fresh
		/// target gets an exact set. Exceptions in the list copies are rethrown wrapped in
		/// PgpException; the primary-key copy runs before the try.
		/// </summary>
		public void CopyTo(KeyRing2 target) {
			// The copy's primary key is a PublicKeyPacket object whatever type this ring's primary
			// key has.
			target.primaryKey=new PublicKeyPacket();
			target.primaryKey.Append(primaryKey.GetBytes(),primaryKey.GetBodyLength ());
			try {
				for(int i=0;i<subkeys.r();i++) {
					TransferableSubkey source=(TransferableSubkey)subkeys.W (i);
					TransferableSubkey copy=new TransferableSubkey();
					source.CopyTo(copy,true);
					target.subkeys.Add(copy);
				}
				for(int i=0;i<userIds.r();i++) {
					target.userIds.Add (((TransferableKey)userIds.W(i)).Clone ());
				}
				for(int i=0;i<directSignatures.r();i++) {
					target.directSignatures.Add (((KeyRevocation)directSignatures.W(i)).Clone ());
				}
				for(int i=0;i<userAttributes.r();i++) {
					target.userAttributes.Add (((TransferableUserAttribute)userAttributes.W(i)).Clone ());
				}
			} catch(Exception ex) {
				throw new PgpException(ex);
			}
		}
		public bool HasUserIdEmail(string userId) {
			return FindUserIdIndex (userId)>-1;
		}
		/// <summary>
		/// True for the primary key (index 0) or any subkey (index above 0) that FindKeyIndex
		/// matches.
		/// </summary>
		public bool ContainsKey(string keyId) {
			return FindKeyIndex (keyId)>-1;
		}
		/// <summary>
		/// Only decrypts the primary key's secret data with the passphrase; subkeys are left as
		/// they are.
		/// </summary>
		public void SetPassphrase(string passphrase) {
			if(!HasSecretKey()) throw new PgpException(508,"No secret key, should not happen!");
			SecretKeyPacket secretKey=(SecretKeyPacket)primaryKey;
			secretKey.DecryptSecretData (passphrase);
		}
		/// <summary>
		/// Re-encrypts the primary key first and then, when includeSubkeys is set, each subkey
		/// whose IsSecretKeyType() is true, each time decrypting with oldPassphrase before
		/// encrypting with newPassphrase. An exception on a later subkey leaves the keys handled
		/// before it already under newPassphrase.
		/// </summary>
		public void UpdateSecretKeys(string oldPassphrase,string newPassphrase,bool includeSubkeys) {
			if(!HasSecretKey()) throw new PgpException(508,"No secret key, should not happen!");
			SecretKeyPacket secretKey=(SecretKeyPacket)primaryKey;
			secretKey.DecryptSecretData (oldPassphrase);
			secretKey.EncryptSecretData (newPassphrase);
			if(includeSubkeys) {
				for(int i=0;i<subkeys.r();i++) {
					TransferableSubkey subkey=(TransferableSubkey)subkeys.W (i);
					if(subkey.IsSecretKeyType()) {
						SecretSubkeyPacket secretSubkey=(SecretSubkeyPacket)subkey.GetSignature();
						secretSubkey.DecryptSecretData (oldPassphrase);
						secretSubkey.EncryptSecretData (newPassphrase);
					}
				}
			}
		}
		/// <summary>
		/// Adds userId as a new user ID signed by signer's primary key. The flags are this ring's
		/// combined usage flags and the expiration is the first user-ID entry's GetKeyId();
		/// AddUserId throws when the flags lack bit 0x2. The forced cache rebuild lets the new ID
		/// take part in primary-user-ID selection.
		/// </summary>
		public void CertifyKey(KeyRing2 signer,string passphrase,byte hashAlgorithm,string userId) {
			if(signer==null||!signer.HasSecretKey()) {
				throw new PgpException(508,"No secret key, should not happen!");
			}
			TransferableKey firstUserId=(TransferableKey)userIds.W (0);
			AddUserId(userId,(SecretKeyPacket)signer.primaryKey,passphrase,GetPrimaryUsageFlags(),hashAlgorithm,firstUserId.GetKeyId());
			UpdateUserIdCache (true);
		}
		/// <summary>
		/// Needs a secret primary key, since it casts primaryKey. The subkey algorithm comes from
		/// ArmorUtil.A over the primary's algorithm, algorithmName and flags; only algorithms 18,
		/// 19 and 22 get a curve from ArmorUtil.j, all others keep -1. The primary key's
		/// IsCritical() value is passed to CreateSubkey as the symmetric algorithm.
		/// </summary>
		public void AddSubkey(string passphrase,string algorithmName,string curve,int keySize,int flags,uint expiration,byte hashAlgorithm,KeyRing2 publicRing) {
			byte primaryAlgorithm=ArmorUtil.ParsePublicKeyAlgorithm (GetAlgorithmName());
			byte algorithm=ArmorUtil.A(primaryAlgorithm,algorithmName,flags);
			int curveId=-1;
			switch(algorithm) {
				case 18:
				case 19:
				case 22:
					curveId=ArmorUtil.j(primaryAlgorithm,GetFingerprint (),algorithmName,curve);
					break;
			}
			SecretKeyPacket secretKey=(SecretKeyPacket)primaryKey;
			int symmetricAlgorithm=secretKey.IsCritical();
			TransferableSubkey subkey;
			// A CryptographicException during key generation becomes PgpException 124, with the
			// library message appended to the text.
			try {
				subkey=CreateSubkey(passphrase,symmetricAlgorithm,algorithm,curveId,keySize,expiration);
			} catch(System.Security.Cryptography.CryptographicException ex) {
				ByteBuffer2 message=new ByteBuffer2();
				message.W("Cannot create subkey. ");
				message.L(PgpException.b(ex));
				throw new PgpException(124,message.r());
			}
			// BindSubkey signs the subkey and appends it to this ring; copying afterwards gives
			// publicRing the subkey together with its binding signature.
			BindSubkey(subkey,(SecretKeyPacket)primaryKey,passphrase,flags,hashAlgorithm,expiration);
			if(publicRing!=null) {
				TransferableSubkey copy=new TransferableSubkey();
				subkey.CopyTo(copy,true);
				publicRing.subkeys.Add(copy);
			}
		}
		/// <summary>
		/// Requires signer to hold a secret key and have no revocation, since time 0 accepts no
		/// revocation of any reason. Every user ID and every subkey of this ring is then re-signed
		/// by signer's primary key with the new expiration.
		/// </summary>
		public void SetExpirationTime(KeyRing2 signer,string passphrase,uint expiration) {
			if(signer==null||!signer.HasSecretKey()) {
				throw new PgpException(508,"No secret key, should not happen!");
			}
			signer.CheckNotRevoked(0);
			SecretKeyPacket signingKey=(SecretKeyPacket)signer.primaryKey;
			if(signingKey==null) {
				throw new PgpException(128,ArmorUtil.GetErrorMessage (128));
			}
			for(int i=0;i<userIds.r();i++) {
				TransferableKey userId=(TransferableKey)userIds.W (i);
				userId.SignPrimaryKey(signingKey,passphrase,expiration);
			}
			for(int i=0;i<subkeys.r();i++) {
				TransferableSubkey subkey=(TransferableSubkey)subkeys.W (i);
				subkey.SignSubkey(signingKey,passphrase,expiration);
			}
		}
		/// <summary>
		/// Fills a one-pass signature header for the key FindKey selects with keyId and usage: hash
		/// algorithm, that key's algorithm, signature type 0 and its key id bytes. SignHash selects
		/// its key with the same FindKey call.
		/// </summary>
		public void ExportSecretKeyPacket(byte hashAlgorithm,OnePassSignaturePacket onePass,string keyId,int usage) {
			if(!HasSecretKey()) {
				throw new PgpException(508,"No secret key, should not happen!");
			}
			CheckNotRevoked(0);
			SecretKeyPacket signingKey=(SecretKeyPacket)FindKey(keyId,false,true,usage);
			if(signingKey==null) {
				throw new PgpException(128,ArmorUtil.GetErrorMessage (128));
			}
			ByteBuffer2 keyIdBuffer=new ByteBuffer2();
			onePass.SetHashAlgorithm(hashAlgorithm);
			onePass.SetPublicKeyAlgorithm((int)signingKey.StartBody());
			onePass.SetSignatureType(0);
			signingKey.WriteKeyId(keyIdBuffer);
			onePass.Append(keyIdBuffer.m(),keyIdBuffer.C());
		}
		/// <summary>
		/// Same checks and key choice as ExportSecretKeyPacket; the signature is typed 0 with
		/// default subpackets for that type, and VerifyUserIdHashed then receives the signing key,
		/// passphrase, textMode and hash.
		/// </summary>
		public void SignHash(System.Security.Cryptography.HashAlgorithm hash,byte hashAlgorithm,string passphrase,SignaturePacket signature,string keyId,int usage,bool textMode) {
			SecretKeyPacket signingKey;
			if(!HasSecretKey()) {
				throw new PgpException(508,"No secret key, should not happen!");
			}
			CheckNotRevoked (0);
			signingKey=(SecretKeyPacket)FindKey(keyId,false,true,usage);
			if(signingKey==null) {
				throw new PgpException(128,ArmorUtil.GetErrorMessage (128));
			}
			signature.SetSignatureType(0);
			signature.AddDefaultSubpackets(0);
			signature.SetHashAlgorithm((int)hashAlgorithm);
			signature.SetPublicKeyAlgorithm(signingKey.StartBody());
			signature.VerifyUserIdHashed(signingKey,passphrase,textMode,hash);
		}
		/// <summary>
		/// The revocation check uses the signature's creation time, so reason codes 1 and 3 are
		/// judged against that time (see CheckNotRevoked). Usage 99 is neither 1 nor 2, so FindKey
		/// checks no expiry; a missing key throws 128 instead of returning false.
		/// </summary>
		public bool VerifySignature(SignaturePacket signature,string keyId,System.Security.Cryptography.HashAlgorithm hash) {
			CheckNotRevoked(signature.GetCreationTime ());
			PublicKeyPacket key=FindKey(keyId,false,true,99);
			if(key==null) {
				throw new PgpException(128,ArmorUtil.GetErrorMessage (128));
			}
			bool valid=signature.VerifyWithHashAlgorithm(key,hash);
			return valid;
		}
		/// <summary>
		/// Picks an encryption-capable key. For algorithm 18 the key's KDF parameters and
		/// fingerprint go to the session; for other algorithms both buffers stay empty. The session
		/// gets the key id and algorithm before the session key is encrypted.
		/// </summary>
		public void EncryptSecretKey(PublicKeyEncryptedSessionPacket session,string keyId,int usage) {
			CheckNotRevoked (0);
			PublicKeyPacket key=FindKey (keyId,true,false,usage);
			if(key==null) {
				throw new PgpException(128,ArmorUtil.GetErrorMessage (128));
			}
			ByteBuffer2 keyIdBuffer=new ByteBuffer2();
			key.WriteKeyId (keyIdBuffer);
			session.SetKeyId (keyIdBuffer.m(),keyIdBuffer.C());
			session.SetPublicKeyAlgorithm((int)key.StartBody());
			ByteBuffer2 fingerprint=new ByteBuffer2();
			ByteBuffer2 kdfParameters=new ByteBuffer2();
			if(key.StartBody()==18) {
				kdfParameters.X (key.GetKdfParameters(),key.GetKdfParametersLength());
				key.WriteFingerPrint (fingerprint);
			}
			Object publicKey;
			try {
				publicKey=key.GetPublicKey();
				session.EncryptSessionKey (publicKey,fingerprint,kdfParameters);
			} catch(System.Security.Cryptography.CryptographicException ex) {
				throw new PgpException(ex,123,"Cannot encrypt secret key.");
			}
		}
		/// <summary>
		/// Finds the recipient by writing the session's IsReady() bytes with length 8 through
		/// ArmorUtil.L into keyId and looking that text up with FindKey for encryption use and
		/// usage 99, so expiry is not checked. Algorithm 18 adds KDF parameters and fingerprint as
		/// in EncryptSecretKey; a CryptographicException while extracting or decrypting becomes
		/// PgpException 130.
		/// </summary>
		public void DecryptSecretKey(PublicKeyEncryptedSessionPacket session,string passphrase) {
			if(!HasSecretKey()) throw new PgpException(508,"No secret key, should not happen!");
			ByteBuffer2 keyId=new ByteBuffer2();
			ArmorUtil.L (session.IsReady(),8,keyId);
			CheckNotRevoked (0);
			SecretKeyPacket secretKey=(SecretKeyPacket)FindKey(keyId.r(),true,false,99);
			if(secretKey==null) {
				throw new PgpException(128,ArmorUtil.GetErrorMessage (128));
			}
			ByteBuffer2 fingerprint=new ByteBuffer2();
			ByteBuffer2 kdfParameters=new ByteBuffer2();
			if(secretKey.StartBody()==18) {
				kdfParameters.X (secretKey.GetKdfParameters(),secretKey.GetKdfParametersLength());
				secretKey.WriteFingerPrint (fingerprint);
			}
			Object privateKey;
			try {
				privateKey=secretKey.ExtractKeyParameters(passphrase);
				session.DecryptSessionKey (privateKey,fingerprint,kdfParameters);
			} catch(System.Security.Cryptography.CryptographicException ex) {
				throw new PgpException(ex,130,"Cannot decrypt secret key.");
			}
		}
		/// <summary>
		/// Signs one user ID of this ring, or all of them when userId passes pattern.R("*"), with
		/// signer's key chosen by keyId and usage. A single userId that is not found throws 508.
		/// Each target gets a new type-16 signature over this ring's primary key and its user-ID
		/// packet, added to the entry with AddSubkey(signature, 2).
		/// </summary>
		public void SignUserIds(KeyRing2 signer,string passphrase,byte hashAlgorithm,string userId,string keyId,int usage) {
			if(signer==null||!signer.HasSecretKey()) {
				throw new PgpException(508,"No secret key, should not happen!");
			}
			signer.CheckNotRevoked (0);
			int first=0;
			int end=0;
			ByteBuffer2 pattern=new ByteBuffer2();
			pattern.W (userId);
			if(!pattern.R("*")) {
				first=FindUserIdIndex (userId);
				if(first<=-1) throw new PgpException(508,"No user id, should not happen!");
				end=first+1;
			} else {
				first=0;
				end=userIds.r ();
			}
			signer.CheckNotRevoked (0);
			SecretKeyPacket signingKey=(SecretKeyPacket)signer.FindKey(keyId,false,true,usage);
			if(signingKey==null) {
				throw new PgpException(128,ArmorUtil.GetErrorMessage (128));
			}
			while(first<end) {
				TransferableKey target=(TransferableKey)userIds.W (first);
				SignaturePacket signature=new SignaturePacket();
				signature.SetSignatureType (16);
				signature.AddDefaultSubpackets (16);
				signature.SetHashAlgorithm((int)hashAlgorithm);
				signature.SetPublicKeyAlgorithm(signingKey.StartBody());
				signature.VerifyUserIdWithSigner(signingKey,primaryKey,passphrase,(PgpPacketBase)target.GetKeyHeader());
				target.AddSubkey (signature,2);
				first++;
			}
		}
		/// <summary>
		/// Returns false instead of throwing on each failure path: null signature, a signer revoked
		/// at the signature's creation time, an issuer key id that differs from the signer's
		/// primary key id, or an exception during verification. Only signer's primary key is tried,
		/// never its subkeys.
		/// </summary>
		public bool VerifyCertification(KeyRing2 signer,SignaturePacket signature,PgpPacketBase target) {
			if(signature==null) return false;
			try {
				signer.CheckNotRevoked(signature.GetCreationTime());
			} catch(Exception) {
				return false;
			}
			ByteBuffer2 keyId=new ByteBuffer2();
			signer.primaryKey.WriteKeyId (keyId);
			if(!keyId.e(signature.GetIssuerKeyId (),keyId.C ())) return false;
			try {
				return signature.VerifyAgainstKey(signer.primaryKey,primaryKey,target);
			} catch(Exception) {
				return false;
			}
		}
		/// <summary>
		/// Re-verifies every direct signature, then every user ID, then every subkey against the
		/// current primaryKey.
		/// </summary>
		public void PropagatePrimaryKey() {
			for(int i=0;i<directSignatures.r();i++) {
				KeyRevocation revocation=(KeyRevocation)directSignatures.W (i);
				revocation.VerifyRevocation(primaryKey);
			}
			for(int i=0;i<userIds.r();i++) {
				TransferableKey userId=(TransferableKey)userIds.W (i);
				userId.VerifyUserIdSignature (primaryKey);
			}
			for(int i=0;i<subkeys.r();i++) {
				TransferableSubkey subkey=(TransferableSubkey)subkeys.W (i);
				subkey.VerifySubkeys (primaryKey);
			}
		}
		/// <summary>
		/// Refuses a ring that already has a revocation (139). The revoker may act when it contains
		/// keyId itself, or when its ExportPublicKey text is listed by IsRevoker among this ring's
		/// designated revokers; otherwise 140 is thrown.
		/// </summary>
		public void RevokeKey(KeyRing2 revoker,string passphrase,string keyId,byte hashAlgorithm,int reasonCode,string reason,string signingKeyId,int usage) {
			if(FindRevocationIndex ()>=0) {
				throw new PgpException(139,"The key is revoked already.");
			}
			revoker.CheckNotRevoked (0);
			if(revoker==null||!revoker.HasSecretKey()) {
				throw new PgpException(508,"No secret key, should not happen!");
			}
			if(!revoker.ContainsKey(keyId)) {
				ByteBuffer2 fingerprint=new ByteBuffer2();
				revoker.ExportPublicKey (fingerprint);
				if(!IsRevoker(fingerprint.r ())) {
					throw new PgpException(140,"The secret key is not revoker of target key.");
				}
			}
			SecretKeyPacket signingKey=(SecretKeyPacket)revoker.FindKey(signingKeyId,false,true,usage);
			if(signingKey==null) {
				throw new PgpException(128,ArmorUtil.GetErrorMessage (128));
			}
			SignaturePacket signature=new SignaturePacket();
			// FindKeyIndex results of 1 and above select subkey index-1 and signature type 40;
			// index 0 takes the primary-key path with type 32.
			int index=FindKeyIndex (keyId);
			bool isSubkey=index>=1;
			signature.SetSignatureType (isSubkey?40:32);
			signature.AddDefaultSubpackets (isSubkey?40:32);
			signature.SetHashAlgorithm((int)hashAlgorithm);
			signature.SetPublicKeyAlgorithm(signingKey.StartBody ());
			signature.SetRevocationReasonCode(reasonCode);
			signature.SetRevocationReason (reason);
			PgpPacketBase target=null;
			if(isSubkey) {
				TransferableSubkey subkey=(TransferableSubkey)subkeys.W(index-1);
				target=subkey.GetSignature ();
			} else {
				target=primaryKey;
			}
			// The signature covers this ring's primary key together with the target, which is the
			// subkey packet for a subkey and the primary key itself otherwise.
			signature.VerifyUserIdWithSigner (signingKey,primaryKey,passphrase,target);
			if(isSubkey) {
				TransferableSubkey subkey=(TransferableSubkey)subkeys.W (index-1);
				subkey.AddSubkey (signature);
			} else {
				// A primary revocation is stored as a KeyRevocation tied to the revoker's primary
				// key with state 2; a subkey revocation goes onto the subkey entry instead.
				KeyRevocation revocation=new KeyRevocation();
				revocation.SetRevocation(revoker.primaryKey,signature);
				revocation.SetRevocationState (2);
				directSignatures.Add(revocation);
			}
		}
		/// <summary>
		/// Throws 508 unless keyId is known and already revoked: the primary key needs a direct
		/// revocation, a subkey needs HasMarkedSubkey(). Subkey certificates always export the
		/// whole ring. The last entry of directSignatures is the one examined and exported.
		/// </summary>
		public void WriteRevocationCertificate(string keyId,ByteBuffer2 output) {
			int index=FindKeyIndex (keyId);
			bool isSubkey=index>=1;
			TransferableSubkey subkey=null;
			if(isSubkey) {
				subkey = (TransferableSubkey) subkeys.W(index - 1);
			}
			if (index<0||(!isSubkey&&!HasRevocation())||(isSubkey&&!subkey.HasMarkedSubkey())) {
				throw new PgpException(508,"Cannot generate revocation cert, should not happen!");
			}
			bool exportWhole=true;
			if(!isSubkey) {
				// A revocation issued by one of this ring's own keys is exported alone; a third-party
				// revocation is exported with the whole ring, which names the key it revokes.
				KeyRevocation revocation=(KeyRevocation)directSignatures.W (directSignatures.r()-1);
				exportWhole=!ContainsKey (revocation.GetKeyIdHex());
			}
			// ExportKeyRing collects in strict mode, so a ring without a primary key or user ID
			// throws before anything is written.
			if(exportWhole) {
				ExportKeyRing(this,output);
			} else {
				KeyRevocation revocation=(KeyRevocation)directSignatures.W (directSignatures.r()-1);
				PacketList packets=new PacketList();
				packets.Add (revocation.GetKey());
				PacketCodec.WritePackets (packets,output);
			}
		}
		/// <summary>
		/// Designates revoker, whose text ArmorUtil.EC turns into fingerprint bytes, as a revoker
		/// of this ring. Empty or already listed revokers throw 508. The type-31 signature carries
		/// the fingerprint and the sensitive flag, is marked non-revocable, is signed by signer's
		/// chosen key over this ring's primary key, and is stored in directSignatures with state 2.
		/// </summary>
		public void AddRevoker(KeyRing2 signer,string passphrase,byte hashAlgorithm,string revoker,bool sensitive,string keyId,int usage) {
			if(signer==null||!signer.HasSecretKey()) {
				throw new PgpException(508,"No secret key, should not happen!");
			}
			if(ArmorUtil.IsNullOrEmpty(revoker)) {
				throw new PgpException(508,"Revoker is empty, should not happen!");
			}
			if(IsRevoker (revoker)) {
				throw new PgpException(508,"Revoker already exist, should not happen!");
			}
			signer.CheckNotRevoked (0);
			SecretKeyPacket signingKey=(SecretKeyPacket)signer.FindKey(keyId,false,true,usage);
			if(signingKey==null) {
				throw new PgpException(128,ArmorUtil.GetErrorMessage (128));
			}
			SignaturePacket signature=new SignaturePacket();
			ByteBuffer2 fingerprint=new ByteBuffer2();
			ArmorUtil.EC(revoker,fingerprint);
			signature.SetSignatureType(31);
			signature.AddDefaultSubpackets(31);
			signature.SetHashAlgorithm((int)hashAlgorithm);
			signature.SetPublicKeyAlgorithm(signingKey.StartBody ());
			signature.SetRevocationKeyFingerprint(fingerprint.m(),fingerprint.C());
			signature.SetRevocationKeySensitivity(sensitive);
			signature.SetRevocable(false);
			signature.VerifyUserIdPacket(signingKey,passphrase,primaryKey);
			KeyRevocation revocation=new KeyRevocation();
			revocation.SetRevocation(primaryKey,signature);
			revocation.SetRevocationState (2);
			directSignatures.Add(revocation);
		}
		/// <summary>
		/// Compares fingerprint with each direct signature's GetFingerprint() through D and stops
		/// at the first match; empty input gives false. RevokeKey passes a revoker's
		/// ExportPublicKey text here.
		/// </summary>
		public bool IsRevoker(string fingerprint) {
			if(ArmorUtil.IsNullOrEmpty(fingerprint)) return false;
			ByteBuffer2 current=new ByteBuffer2();
			for(int i=0;i<directSignatures.r();i++) {
				KeyRevocation revocation=(KeyRevocation)directSignatures.W (i);
				current.W (revocation.GetFingerprint());
				if(current.D (fingerprint)) return true;
			}
			return false;
		}
		/// <summary>
		/// Takes the first revocation found in certificate and attaches its signature to this ring.
		/// With a secret primary key the new entry is tied to a PublicKeyPacket rebuilt from the
		/// same bytes, otherwise to primaryKey itself; the entry is then verified against
		/// primaryKey. A certificate without a revocation throws 508.
		/// </summary>
		public void ImportRevocation(KeyRing2 certificate) {
			int index=certificate.FindRevocationIndex ();
			if(index<0) throw new PgpException(508,"Not revocation cert key, should not happen!");
			KeyRevocation source=(KeyRevocation)certificate.directSignatures.W (index);
			KeyRevocation revocation=null;
			revocation=new KeyRevocation();
			directSignatures.Add(revocation);
			if(HasSecretKey()) {
				PublicKeyPacket publicKey=new PublicKeyPacket();
				publicKey.Append(primaryKey.GetBytes(),primaryKey.GetBodyLength ());
				revocation.SetRevocation(publicKey,source.GetKey());
			} else {
				revocation.SetRevocation(primaryKey,source.GetKey());
			}
			revocation.VerifyRevocation(primaryKey);
		}
		/// <summary>
		/// Data flows from this ring into other: other's direct signatures are cleared and refilled
		/// with this ring's KeyRevocation objects (added as they are, without the Clone that CopyTo
		/// uses), and each subkey i here copies into other's subkey i through CopySubkeysTo. other
		/// must hold at least as many subkeys, in the same order.
		/// </summary>
		public void CopySignaturesFrom(KeyRing2 other) {
			PacketList targetSignatures=other.GetDirectSignatures();
			PacketList sourceSignatures=directSignatures;
			targetSignatures.Clear();
			for(int i=0;i<sourceSignatures.r();i++) {
				targetSignatures.Add((KeyRevocation)sourceSignatures.W(i));
			}
			PacketList targetSubkeys=other.GetSubkeys ();
			PacketList sourceSubkeys=subkeys;
			for(int i=0;i<sourceSubkeys.r();i++) {
				TransferableSubkey subkey=(TransferableSubkey)subkeys.W(i);
				subkey.CopySubkeysTo((TransferableSubkey)targetSubkeys.W(i));
			}
		}
		/// <summary>
		/// Index of the first direct signature whose IsRevoked() is true, or -1 when none is.
		/// </summary>
		private int FindRevocationIndex() {
			for(int i=0;i<directSignatures.r();i++) {
				KeyRevocation revocation=(KeyRevocation)directSignatures.W (i);
				if(revocation.IsRevoked()) return i;
			}
			return -1;
		}
		/// <summary>
		/// Builds a user-ID entry with a type-19 signature carrying flags, hash algorithm and
		/// expiration, then appends it. Flags without bit 0x2 are refused with 508, and
		/// CheckNotRevoked(0) rejects any revoked ring. The user-ID caches are not touched;
		/// CertifyKey rebuilds them itself.
		/// </summary>
		private void AddUserId(String userId,SecretKeyPacket signingKey,String passphrase,int flags,byte hashAlgorithm,uint expiration) {
			if((flags&0x2)==0) {
				throw new PgpException(508,"The key cannot be used to signature, should not happen!");
			}
			CheckNotRevoked (0);
			UserIdPacket userIdPacket=new UserIdPacket();
			userIdPacket.SetUserId(userId);
			TransferableKey entry=new TransferableKey();
			entry.SetKeyHeader(userIdPacket);
			SignaturePacket signature=new SignaturePacket();
			signature.SetSignatureType (19);
			signature.AddDefaultSubpackets (19);
			signature.SetKeyFlags (flags);
			signature.SetHashAlgorithm((int)hashAlgorithm);
			signature.SetKeyExpiration(expiration);
			signature.SetPublicKeyAlgorithm(signingKey.StartBody());
			signature.VerifyUserIdPacket (signingKey,passphrase,userIdPacket);
			entry.UpdatePrimaryKey(signature,2);
			userIds.Add(entry);
		}
		/// <summary>
		/// Chooses the key for an operation. Suitability is judged by ArmorUtil.n from the key's
		/// algorithm, its flags (-1 when it has none), forEncryption and forSigning. usage 2 asks
		/// for the newest suitable key, usage 1 or 2 enforce expiry, other values such as 99 do
		/// neither. Only the specific-key path can return null; the general path throws 128 with
		/// the notes it collected.
		/// </summary>
		private PublicKeyPacket FindKey(String keyId,bool forEncryption,bool forSigning,int usage) {
			ByteBuffer2 message=new ByteBuffer2();
			message.W (keyId);
			TransferableKey firstUserId=null;
			TransferableSubkey subkey=null;
			// A non-empty keyId that fails the R("*") test names one key: a matching user ID means
			// the primary key, otherwise FindKeyIndex decides. No expiry check is made on this
			// path, and a subkey with HasMarkedSubkey() is never returned.
			if(message.C()>0&&!message.R("*")) {
				int index=HasUserIdEmail (keyId)?0:-1;
				if(index<=-1) index=FindKeyIndex (keyId);
				if(index==0) {
					if(ArmorUtil.n(primaryKey.StartBody(),-1,forEncryption,forSigning)) return primaryKey;
				} else if(index>0) {
					subkey=(TransferableSubkey)subkeys.W (index-1);
					if(!subkey.HasMarkedSubkey()) {
						if(ArmorUtil.n(subkey.GetSignatureAlgorithm(),subkey.HasPrimaryKey()?subkey.GetPrimaryKeyVersion():-1,forEncryption,forSigning)) return subkey.GetSignature();
					}
				}
				return null;
			}
			message.j ();
			firstUserId=(TransferableKey)userIds.W (0);
			// Example for usage 2: a suitable primary created at 100 and suitable subkeys created
			// at 300 and 200 yield the subkey created at 300.
			bool newest=usage==2;
			bool checkExpiry=newest||usage==1;
			bool expired=IsExpired ();
			PublicKeyPacket found=null;
			// An expired primary key fails the whole search when expiry matters, even if a subkey
			// is still valid.
			if(checkExpiry&&expired) {
				message.W (ArmorUtil.GetErrorMessage(128));
				message.L (" The primary key is expired.");
				AppendExpirationInfo (message);
				throw new PgpException(128,message.r ());
			}
			// When expiry matters an expired primary has already thrown, so reaching here means
			// the primary may be used. Outside newest mode a signing request returns it at once,
			// while a request without forSigning only remembers it and still lets the first
			// suitable subkey win.
			if(ArmorUtil.n((int)primaryKey.StartBody(),firstUserId.IsPrimaryKeyValid()?firstUserId.GetKeyVersion():-1,forEncryption,forSigning)) {
				if(newest) {
					if(!expired) found=primaryKey;
				} else {
					if(!(checkExpiry&&expired)) {
						if(forSigning) return primaryKey;
						found=primaryKey;
					}
				}
				if(found==null) {
					message.W ("The primary key is suitable but expired.");
					AppendExpirationInfo (message);
				}
			}
			for(int i=0;i<subkeys.r();i++) {
				subkey = (TransferableSubkey) subkeys.W(i);
				if (!subkey.HasMarkedSubkey()) {
					if (ArmorUtil.n(subkey.GetSignatureAlgorithm(), subkey.HasPrimaryKey() ? subkey.GetPrimaryKeyVersion() : -1, forEncryption, forSigning)) {
						// Expired subkeys are passed over, with a note that becomes part of the
						// exception text if no key is found.
						if (checkExpiry && subkey.IsExpired()) {
							message.H("The subkey %s is expired.", subkey.GetPacketHex ());
						} else {
							if (newest) {
								PublicKeyPacket candidate = subkey.GetSignature();
								if (found == null || (found != null && found.GetCreationTime() < candidate.GetCreationTime ())) {
									found = candidate;
								}
							} else {
								return subkey.GetSignature();
							}
						}
					}
				}
			}
			if(found==null) {
				throw new PgpException(128,ArmorUtil.GetErrorMessage (128)+" "+message.r ());
			}
			return found;
		}
		/// <summary>
		/// Returns at once when no revocation exists. With a nonzero time and reason code 1 or 3
		/// the key counts as revoked only when the revocation's IsCreatedAfter(time) is false; a
		/// time of 0 or any other reason code always throws 139.
		/// </summary>
		private void CheckNotRevoked(long time) {
			if(!HasRevocation ()) return;
			int reason=GetRevocationReason();
			bool revoked=false;
			if(time!=0&&(reason==1||reason==3)) {
				KeyRevocation revocation=(KeyRevocation)directSignatures.W (FindRevocationIndex ());
				revoked=!revocation.IsCreatedAfter(time);
			} else {
				revoked=true;
			}
			if(revoked) throw new PgpException(139,"The key is revoked.");
		}
		/// <summary>
		/// Signs subkey with a type-24 binding carrying flags, hash algorithm and expiration, sets
		/// it as the subkey's primary-key signature and appends the subkey to this ring. With flag
		/// 0x2 or 0x20 the subkey must be a tag-7 packet, otherwise 128 is thrown; it then makes a
		/// type-25 signature of its own, versioned by the subkey packet's GetLength(), embedded in
		/// the binding along with the primary key's fingerprint as issuer.
		/// </summary>
		private void BindSubkey(TransferableSubkey subkey,SecretKeyPacket signingKey,String passphrase,int flags,byte hashAlgorithm,uint expiration) {
			SignaturePacket binding=new SignaturePacket();
			binding.SetSignatureType(24);
			binding.AddDefaultSubpackets(24);
			binding.SetKeyFlags(flags);
			binding.SetHashAlgorithm((int)hashAlgorithm);
			binding.SetKeyExpiration(expiration);
			binding.SetPublicKeyAlgorithm(signingKey.StartBody());
			if((flags&0x2)!=0||(flags&0x20)!=0) {
				ByteBuffer2 buffer=new ByteBuffer2();
				PublicKeyPacket subkeyPacket=subkey.GetSignature();
				if(subkeyPacket.GetTag()!=7) {
					throw new PgpException(128,ArmorUtil.GetErrorMessage (128));
				}
				SecretKeyPacket secretSubkey=(SecretKeyPacket)subkeyPacket;
				SignaturePacket backSignature=new SignaturePacket();
				backSignature.SetVersion(((PublicKeyPacket)secretSubkey).GetLength());
				backSignature.SetSignatureType(25);
				backSignature.AddDefaultSubpackets(25);
				backSignature.SetPublicKeyAlgorithm(secretSubkey.StartBody());
				backSignature.SetHashAlgorithm((int)hashAlgorithm);
				buffer.j();
				subkey.WriteSignature(buffer);
				backSignature.SetIssuerFingerprint(buffer.m(),buffer.C());
				// The back signature is made with the subkey's secret key over the primary key and
				// the subkey, using the same passphrase as the primary key.
				backSignature.VerifyUserIdWithSigner(secretSubkey,(PublicKeyPacket)signingKey,passphrase,secretSubkey);
				binding.SetEmbeddedSignature(((PgpPacketBase)backSignature).GetBytes(),backSignature.GetLength());
				buffer.j();
				signingKey.WriteFingerPrint(buffer);
				binding.SetIssuerFingerprint(buffer.m(),buffer.C());
			}
			binding.VerifyUserIdPacket(signingKey,passphrase,subkey.GetSignature ());
			subkey.SetPrimaryKey(binding);
			subkeys.Add(subkey);
		}
		/// <summary>
		/// Unless forced, a non-empty primaryUserId cache is kept as is. With no user IDs both
		/// caches stay empty; with one, it becomes the primary and otherUserIds stays empty; with
		/// more, IsNewerThanOther picks the primary and the rest follow in ring order.
		/// </summary>
		private void UpdateUserIdCache(bool force) {
			if(!force&&primaryUserId.C()>0) return;
			primaryUserId.j();
			otherUserIds.j ();
			if(userIds.r()<=0) return;
			TransferableKey entry=null;
			if(userIds.r()==1) {
				entry = (TransferableKey) userIds.W(0);
				primaryUserId.W (entry.GetKeyString());
			} else {
				TransferableKey primary=null;
				// The scan starts at index 0, so every user ID may be picked as primary. The one
				// picked is left out of the others.
				for(int i=0;i<userIds.r();i++) {
					entry=(TransferableKey)userIds.W (i);
					if(primary==null||entry.IsNewerThanOther (primary)) {
						primary=entry;
					}
				}
				if (primary==null) return;
				primaryUserId.W(primary.GetKeyString());
				for(int i=0;i<userIds.r();i++) {
					entry=(TransferableKey)userIds.W(i);
					if(entry==primary) {
						continue;
					}
					if(otherUserIds.C()>0) otherUserIds.L(", ");
					otherUserIds.L (entry.GetKeyString ());
				}
			}
		}
		/// <summary>
		/// Returns the index of the first user ID that matches userId through i(userId). When
		/// userId passes the Lc("@") test, an entry whose Lc test on "&lt;userId&gt;" succeeds also
		/// matches, so "x@y" can find "Name &lt;x@y&gt;". Empty input gives -1.
		/// </summary>
		private int FindUserIdIndex(string userId) {
			if(ArmorUtil.IsNullOrEmpty(userId)) return-1;
			ByteBuffer2 bracketed=new ByteBuffer2();
			bracketed.T ('<');
			bracketed.L(userId);
			bracketed.T ('>');
			ByteBuffer2 current=new ByteBuffer2();
			current.W (userId);
			bool isEmail=current.Lc ("@")>0;
			for(int i=0;i<userIds.r();i++) {
				TransferableKey entry=(TransferableKey)userIds.W (i);
				current.W (entry.GetKeyString ());
				if(current.i(userId)) {
					return i;
				}
				if(isEmail&&current.Lc (bracketed.r())>0) {
					return i;
				}
			}
			return -1;
		}
		/// <summary>
		/// Index scheme shared by FindKey, RevokeKey, IsUserIdValid and WriteRevocationCertificate:
		/// 0 for the primary key, 1+i for subkey i, -1 when nothing matches or keyId is empty. The
		/// primary is tested against the ExportPublicKey and ExportKeyPackets texts, each subkey
		/// against GetSignatureHex() and GetPacketHex(), all through q.
		/// </summary>
		private int FindKeyIndex(string keyId) {
			if(ArmorUtil.IsNullOrEmpty(keyId)) return -1;
			ByteBuffer2 fingerprint=new ByteBuffer2();
			ExportPublicKey (fingerprint);
			ByteBuffer2 shortId=new ByteBuffer2();
			ExportKeyPackets (shortId);
			if(fingerprint.q(keyId)||shortId.q (keyId)) return 0;
			for(int i=0;i<subkeys.r();i++) {
				TransferableSubkey subkey=(TransferableSubkey)subkeys.W (i);
				fingerprint.W (subkey.GetSignatureHex());
				shortId.W (subkey.GetPacketHex());
				if(fingerprint.q(keyId)||shortId.q (keyId)) {
					return 1+i;
				}
			}
			return -1;
		}
		/// <summary>
		/// Used by ParseKeyRing for signatures that follow subkeys. Types 24 and 25 become the last
		/// subkey's primary-key signature and types 32 and 40 are added to it through AddSubkey;
		/// other types are dropped without error. Throws 119 when no primary key or no subkey
		/// precedes.
		/// </summary>
		private void AddSubkeySignature(SignaturePacket signature) {
			if(signature.GetSignatureType()==24||signature.GetSignatureType()==25||signature.GetSignatureType()==40||signature.GetSignatureType()==32) {
				if(primaryKey==null) {
					throw new PgpException(119,"Missing Primary key packet.");
				}
				if(subkeys.r()<=0) {
					throw new PgpException(119,"Missing User Id packet.");
				}
				TransferableSubkey subkey=(TransferableSubkey)subkeys.W (subkeys.r()-1);
				if(signature.GetSignatureType()==24||signature.GetSignatureType()==25) {
					subkey.SetPrimaryKey(signature);
				} else {
					subkey.AddSubkey(signature);
				}
			}
		}
		/// <summary>
		/// Attaches type 16 to 19 signatures to the last parsed user ID. When the issuer key id
		/// matches this ring's primary key id (compared over 8 units by e) the signature goes
		/// through UpdatePrimaryKey, otherwise through AddSubkey; other types are dropped.
		/// </summary>
		private void AddUserIdSignature(SignaturePacket signature) {
			if(signature.GetSignatureType()>=16&&signature.GetSignatureType()<=19) {
				if(primaryKey==null) throw new PgpException(119,"Missing Primary key packet.");
				if(userIds.r()<=0) throw new PgpException(119,"Missing User Id packet.");
				TransferableKey entry=(TransferableKey)userIds.W (userIds.r()-1);
				ByteBuffer2 keyId=new ByteBuffer2();
				primaryKey.WriteKeyId(keyId);
				if(keyId.e(signature.GetIssuerKeyId(),8)) {
					entry.UpdatePrimaryKey(signature,0);
				} else {
					entry.AddSubkey(signature,0);
				}
			}
		}
		/// <summary>
		/// Appends the fingerprint text, creation time, lifetime (plus the day count when
		/// GetLength() is 3), the current ArmorUtil.A() time and the expiry point created +
		/// lifetime*1000, the same threshold IsExpired tests.
		/// </summary>
		private void AppendExpirationInfo(ByteBuffer2 message) {
			message.L("\nFingerprint: ");
			ExportPublicKey (message);
			long created=primaryKey.GetCreationTime ();
			message.L(", CreationTime: ");
			message.v (created);
			long lifetime=0;
			if(primaryKey.GetLength()==4) {
				TransferableKey userId=(TransferableKey)userIds.W (0);
				lifetime=userId.GetKeyId();
			} else if(primaryKey.GetLength()==3) {
				int days=primaryKey.MarkBodyReady();
				lifetime=ArmorUtil.n (days);
				message.L(", KeyExpireDays: ");
				message.f (days);
			}
			message.L (", KeyExpirationTime: ");
			message.v(lifetime);
			message.L (", Now: ");
			message.v(ArmorUtil.A());
			message.L (", Expired at: ");
			message.v(created+lifetime*1000);
		}
		/// <summary>
		/// Splits a packet stream into rings with a state machine: 0 starts a ring, 1 takes direct
		/// signatures after a tag-6 or tag-5 primary, 6 handles a ring that opens with a tag-2
		/// signature, 2 demands a tag-13 user ID, 3 takes user IDs and their signatures, 4 tag-17
		/// attributes and their signatures, 5 tag-14 or tag-7 subkeys and their signatures. A
		/// packet that ends a state is re-read in the next state by stepping i back. Tag-12 packets
		/// are skipped.
		/// </summary>
		public static void ParseKeyRing(byte[] data,int length,PacketList keyRings,bool tolerant,HeaderList errors) {
			if(data==null||length<=0) return;
			PacketList packets=new PacketList();
			PacketCodec.ReadPackets (packets,data,length);
			if(packets.r()<=0) return;
			int state=0;
			KeyRing2 ring=null;
			ByteBuffer2 error=new ByteBuffer2();
			// Example: tags 6,13,2,14,2 go from state 0 to 1 with the primary key; 13 moves to
			// state 2 and is re-read as a user ID (state 3); 2 is its signature; 14 passes through
			// state 4 to 5 as a subkey; the last 2 binds to it, and the ring ends in state 5 and
			// is kept.
			for(int i=0;i<packets.r();i++) {
				PgpPacketBase packet=(PgpPacketBase)packets.W (i);
				if(packet.GetTag()==12) continue;
				try {
					switch(state) {
						case 0:
							// A ring is only stored when the next ring starts or after the loop,
							// never while it is still being filled.
							if(ring!=null) keyRings.Add (ring);
							ring=new KeyRing2();
							if(packet.GetTag()==6||packet.GetTag()==5) {
								ring.primaryKey=packet.GetTag()==6?new PublicKeyPacket():new SecretKeyPacket();
								ring.primaryKey.Append (packet.GetBytes(),packet.GetLength());
								state=1;
							} else if(packet.GetTag()==2) {
								// A leading signature leaves primaryKey null; state 6 stores it
								// and then moves straight to subkeys, skipping user IDs.
								state=6;
								i--;
							} else {
								error.W("Invalid key data. Unexpected packet type.");
								// In tolerant mode the error text alone triggers the recovery
								// below.
								if(tolerant) {
									break;
								}
								throw new PgpException(117,error.r());
							}
							break;
						case 1:
						case 6:
							if(packet.GetTag()==2) {
								KeyRevocation revocation=null;
								revocation=new KeyRevocation();
								revocation.SetRevocation(ring.primaryKey,(SignaturePacket)packet);
								ring.directSignatures.Add(revocation);
								if(state==6) {
									state=5;
								}
							} else {
								state=2;
								i--;
							}
							break;
						case 2:
						case 3:
							if(packet.GetTag()==13) {
								TransferableKey userId=null;
								userId=new TransferableKey();
								userId.SetKeyHeader((UserIdPacket)packet);
								ring.userIds.Add(userId);
								state=3;
							} else if(state!=2&&packet.GetTag()==2) {
								ring.AddUserIdSignature((SignaturePacket)packet);
							} else if(state==2) {
								error.W("Invalid key data. Expected User Id packet.");
								if(tolerant) {
									break;
								}
								throw new PgpException(117,error.r());
							} else {
								state=4;
								i--;
							}
							break;
						case 4:
							if(packet.GetTag()==17) {
								TransferableUserAttribute attribute=null;
								attribute=new TransferableUserAttribute();
								attribute.SetAttribute((UserAttributePacket)packet);
								ring.userAttributes.Add(attribute);
							} else if(packet.GetTag()==2) {
								TransferableUserAttribute lastAttribute=(TransferableUserAttribute)ring.userAttributes.W (ring.userAttributes.r()-1);
								lastAttribute.AddSignature((SignaturePacket)packet);
							} else if(packet.GetTag()==13) {
								state=3;
								i--;
							} else {
								state=5;
								i--;
							}
							break;
						case 5:
							if(packet.GetTag()==14||packet.GetTag()==7) {
								TransferableSubkey subkey=null;
								subkey=new TransferableSubkey();
								subkey.SetSignature((PublicKeyPacket)packet);
								ring.subkeys.Add(subkey);
							} else if(packet.GetTag()==2) {
								ring.AddSubkeySignature((SignaturePacket)packet);
							} else {
								state=0;
								i--;
							}
							break;
					}
				} catch(PgpException ex) {
					// Outside tolerant mode the exception propagates; otherwise its text joins the
					// error text and recovery follows.
					if(!tolerant) throw ex;
					error.L(ex.A());
				}
				// Recovery skips ahead to the next tag-6 or tag-5 packet, stepping back so state 0
				// reads it, reports the broken ring and drops it, then restarts at state 0. When
				// no further key packet exists the ring is kept and the final check below reports
				// it instead.
				if(tolerant&&error.C()>0) {
					for(i++;i<packets.r();i++) {
						packet=(PgpPacketBase)packets.W (i);
						if(packet.GetTag()==6||packet.GetTag()==5) {
							i--;
							break;
						}
					}
					if(i!=packets.r()) {
						ReportLoadError(ring,error.r(),errors);
						if(ring!=null) ring=null;
					}
					state=0;
					error.j();
				}
			}
			// A ring still in state 0 or 1, with no user ID reached, is reported in tolerant mode
			// and throws 117 otherwise.
			if(ring!=null&&state>=2) {
				keyRings.Add(ring);
			} else {
				if(tolerant) {
					ReportLoadError(ring,"Invalid key data.",errors);
				} else {
					throw new PgpException(117,"Invalid key data.");
				}
			}
		}
		public static void ExportKeyRing(KeyRing2 ring,ByteBuffer2 output) {
			PacketList packets=new PacketList();
			CollectPackets(ring,true,packets);
			PacketCodec.WritePackets(packets,output);
		}
		/// <summary>
		/// All rings are collected into one packet list and written in a single call; null or empty
		/// input writes nothing, and a strict failure on any ring aborts before writing.
		/// </summary>
		public static void ExportKeyRings(PacketList rings,ByteBuffer2 output) {
			if(rings==null||rings.r()<=0) return;
			PacketList packets=new PacketList();
			for(int i=0;i<rings.r();i++) {
				CollectPackets((KeyRing2)rings.W(i),true,packets);
			}
			PacketCodec.WritePackets(packets,output);
		}
		/// <summary>
		/// Emits packets in the order ParseKeyRing reads them: primary key, direct signatures, each
		/// user ID followed by its CollectKeys packets, each attribute with its signatures, each
		/// subkey with its CollectKeys packets. With strict false neither a primary key nor a user
		/// ID is required.
		/// </summary>
		public static void CollectPackets(KeyRing2 ring,bool strict,PacketList packets) {
			if(strict&&ring.primaryKey==null) {
// No key packet.
				throw new PgpException(118,"Invalid key structure. Key must has primary key packet.");
			}
			packets.Add(ring.primaryKey);
			for(int i=0;i<ring.directSignatures.r();i++) {
				KeyRevocation revocation=(KeyRevocation)ring.directSignatures.W (i);
				packets.Add(revocation.GetKey());
			}
			if(strict&&ring.userIds.r()<=0) {
// No user id packet.
				throw new PgpException(118,"Invalid key structure. Key must has one user id packet at least.");
			}
			for(int i=0;i<ring.userIds.r();i++) {
				TransferableKey userId=(TransferableKey)ring.userIds.W (i);
				packets.Add(userId.GetKeyHeader());
				userId.CollectKeys(packets);
			}
			for(int i=0;i<ring.userAttributes.r();i++) {
				TransferableUserAttribute attribute=(TransferableUserAttribute)ring.userAttributes.W (i);
				packets.Add (attribute.GetAttribute());
				attribute.CollectSignatures(packets);
			}
			for(int i=0;i<ring.subkeys.r();i++) {
				TransferableSubkey subkey=(TransferableSubkey)ring.subkeys.W (i);
				packets.Add(subkey.GetSignature ());
				subkey.CollectKeys(packets);
			}
		}
		/// <summary>
		/// Builds a new secret ring. The primary key gets key material from ArmorUtil.q for
		/// algorithm, keySize and curve, symmetricAlgorithm through SetCurveId, tag 3 or 4 from
		/// legacyVersion and, for legacy keys, expiration days from ArmorUtil.q(expiration);
		/// algorithms 19 and 22 also store curve. Its secret data is encrypted with passphrase
		/// before any signature is made.
		/// </summary>
		public static KeyRing2 GenerateKeyRing(String userId,String passphrase,int flags,byte hashAlgorithm,byte symmetricAlgorithm,byte algorithm,int curve,byte subkeyAlgorithm,int subkeyCurve,int keySize,
			int subkeySize,uint expiration,bool legacyVersion,bool splitRsa){
			KeyRing2 ring=new KeyRing2();
			ring.primaryKey=new SecretKeyPacket();
			Object keyMaterial=null;
			keyMaterial=ArmorUtil.q((int)algorithm,keySize,curve);
			((SecretKeyPacket)ring.primaryKey).SetPublicKey(keyMaterial);
			((SecretKeyPacket)ring.primaryKey).SetCurveId((int)symmetricAlgorithm);
			((SecretKeyPacket)ring.primaryKey).SetTag(legacyVersion?3:4);
			if(legacyVersion) {
				((SecretKeyPacket)ring.primaryKey).SetExpirationDays(ArmorUtil.q(expiration));
			}
			if(algorithm==19||algorithm==22) {
				((PublicKeyPacket)(SecretKeyPacket)ring.primaryKey).SetCurveId(curve);
			}
			((SecretKeyPacket)ring.primaryKey).EncryptSecretData (passphrase);
			// A separate subkey is only made for algorithms 17, 19 and 22, or for 1 when splitRsa
			// is set; every other algorithm keeps all flags on the primary key.
			bool separateSubkey=true;
			switch(algorithm) {
				case 17:
				case 19:
				case 22:
					break;
				default:
					if(algorithm!=1||!splitRsa) {
						separateSubkey=false;
					}
					break;
			}
			// With a subkey and flag 0x4 or 0x8 requested, those two bits move to the subkey:
			// flags 0x0F give the user ID 0x03 and the subkey 0x0C. AddUserId still demands bit
			// 0x2, so flags without it throw 508.
			if(separateSubkey&&((flags&0x4)!=0||(flags&0x8)!=0)) {
				ring.AddUserId(userId,(SecretKeyPacket)ring.primaryKey,passphrase,flags&(~0xC),hashAlgorithm,expiration);
				TransferableSubkey subkey=CreateSubkey(passphrase,symmetricAlgorithm,subkeyAlgorithm,subkeyCurve,subkeySize,expiration);
				ring.BindSubkey(subkey,(SecretKeyPacket)ring.primaryKey,passphrase,flags&0xc,hashAlgorithm,expiration);
			} else {
				ring.AddUserId(userId,(SecretKeyPacket)ring.primaryKey,passphrase,flags,hashAlgorithm,expiration);
			}
			return ring;
		}
		/// <summary>
		/// Generates an unbound secret subkey: curve is stored before ArmorUtil.q makes the key
		/// material, then algorithm, symmetricAlgorithm through SetCurveId, expiration through
		/// SetExpirationDays, and passphrase encryption. The result belongs to no ring; AddSubkey
		/// and GenerateKeyRing pass it to BindSubkey, which appends it.
		/// </summary>
		public static TransferableSubkey CreateSubkey(String passphrase,int symmetricAlgorithm,byte algorithm,int curve,int keySize,uint expiration) {
			Object keyMaterial=null;
			SecretSubkeyPacket subkeyPacket=new SecretSubkeyPacket();
			((PublicKeyPacket)subkeyPacket).SetCurveId(curve);
			keyMaterial=ArmorUtil.q((int)algorithm,keySize,curve);
			subkeyPacket.SetPublicKey(keyMaterial);
			subkeyPacket.SetAlgorithm(algorithm);
			subkeyPacket.SetCurveId (symmetricAlgorithm);
			subkeyPacket.SetExpirationDays((int)expiration);
			subkeyPacket.EncryptSecretData (passphrase);
			TransferableSubkey subkey=new TransferableSubkey();
			subkey.SetSignature(subkeyPacket);
			return subkey;
		}
		/// <summary>
		/// Adds "Failed to load key. " plus reason to errors, followed by the ring's key id when
		/// one can be written; a null or empty ring, or an exception from ExportKeyPackets, leaves
		/// the id out.
		/// </summary>
		private static void ReportLoadError(KeyRing2 ring,string reason,HeaderList errors) {
			ByteBuffer2 keyId=new ByteBuffer2();
			ByteBuffer2 message=new ByteBuffer2();
			if(ring!=null&&!ring.IsEmpty()) {
				try {
					ring.ExportKeyPackets (keyId);
				} catch(Exception) {
				}
			}
			message.W("Failed to load key. ");
			message.L (reason);
			if(keyId.C()>0) {
				message.L(" Key Id: ");
				message.L(keyId.r(),keyId.C());
			}
			errors.t(message.r(),message.C());
		}
	}
}
