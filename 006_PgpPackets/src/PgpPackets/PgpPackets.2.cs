/*
 * Models a signature packet and its subpackets. It parses a body into fields and two subpacket
 * lists, writes them back out, and passes the right bytes to a hash object for signing or
 * checking. Most getters call Complete first so parsed fields are current. Setters return early on
 * an unchanged value and otherwise end with base.StartBody. Signing and verifying share
 * ComputeHash or ComputePacketHash, and both need hashedEnd, the body offset where the hashed
 * subpacket area stops, which OnComplete or WriteBody sets. Only versions 3 and 4 are accepted;
 * version 3 keeps creation time and issuer key ID as fields, and the small subpacket classes below
 * are built by tag in CreateSubpacket.
 */
using System;
using System.Text;
using System.Security.Cryptography;

namespace PgpPackets {
/// <summary>
/// Signature packet with tag 2. A new instance starts as version 4 with type 0, public-key
/// algorithm 1, hash algorithm 2 and hashedEnd 0, and has no subpackets until they are added.
/// </summary>
internal sealed class SignaturePacket : PgpPacketBase {
    private int version;
    private int signatureType;
    private int publicKeyAlgorithm;
    private int hashAlgorithm;
    /// <summary>
    /// Read and written only for version 3. Version 4 takes creation time from subpacket 2 instead
    /// (see GetCreationTime), so this field is then ignored by the getter.
    /// </summary>
    private long creationTime;
    /// <summary>
    /// Body offset where the hashed subpacket area ends. OnComplete sets it from the read position
    /// and WriteBody from the output size. The version 4 hash covers body bytes 0 up to this offset
    /// and also writes it into the trailer.
    /// </summary>
    private int hashedEnd;
    /// <summary>
    /// Subpackets covered by the signature hash. GetReadPos returns this list, and most setters
    /// below add to it.
    /// </summary>
    private PacketList hashedSubpackets = new PacketList();
    /// <summary>
    /// Subpackets outside the hash. AddIssuerKeyId and SetEmbeddedSignature put their subpackets
    /// here.
    /// </summary>
    private PacketList unhashedSubpackets = new PacketList();
    /// <summary>
    /// Holds the first two digest bytes. SignHash stores them, and VerifyHash compares them before
    /// any public-key work.
    /// </summary>
    private ByteBuffer2 leftHash = new ByteBuffer2();
    /// <summary>
    /// Signature value. For algorithms 17, 19 and 22, SignHash splits the signature and puts the
    /// first half here and the second half in signedData2.
    /// </summary>
    private ByteBuffer2 signedData1 = new ByteBuffer2();
    private ByteBuffer2 signedData2 = new ByteBuffer2();
    /// <summary>
    /// Only the version 3 body reads and writes this field. AddIssuerKeyId also stores the ID here
    /// whatever the version is.
    /// </summary>
    private ByteBuffer2 issuerKeyId = new ByteBuffer2();
    public SignaturePacket() {
      this.SetTag(2);
      version = 4;
      signatureType = 0;
      publicKeyAlgorithm = 1;
      hashAlgorithm = 2;
      hashedEnd = 0;
      creationTime = ArmorUtil.A();
 }
    public int GetVersion()
    {
        // Complete runs first so that a parsed body has filled the field before it is read. The
        // other getters of this class follow the same pattern.
        base.Complete();
        return version;
    }
    public void SetVersion(int value)
    {
        // An unchanged value returns without validating and without calling base.StartBody.
        if (version == value)
           return;
        // The value is validated before it is assigned. A rejected version throws PgpException 108
        // and keeps the old version.
        CheckVersion(value);
        version = value;
        // Version 3 turns off the new header format. Setting version 4 later does not turn it back
        // on here.
        if (version <= 3)
           base.SetNewFormat(false);
        base.StartBody();
    }
    public int GetSignatureType()
    {
        base.Complete();
        return signatureType;
    }
    public void SetSignatureType(int value)
    {
        if (signatureType == value)
           return;
        signatureType = value;
        base.StartBody();
    }
    /// <summary>
    /// Returns publicKeyAlgorithm after base.Complete. SignHash and ToString read the algorithm
    /// through this method.
    /// </summary>
    public int Complete()
    {
        base.Complete();
        return publicKeyAlgorithm;
    }
    public void SetPublicKeyAlgorithm(int value)
    {
        if (publicKeyAlgorithm == value)
           return;
        publicKeyAlgorithm = value;
        base.StartBody();
    }
    /// <summary>
    /// Returns hashAlgorithm. Callers pass it to ArmorUtil.GetHashAlgorithmName, and
    /// ComputePacketHash passes it to ArmorUtil.o to get its hash object.
    /// </summary>
    public int IsCritical()
    {
        base.Complete();
        return hashAlgorithm;
    }
    public void SetHashAlgorithm(int value)
    {
        if (hashAlgorithm == value)
           return;
        hashAlgorithm = value;
        base.StartBody();
    }
    /// <summary>
    /// Returns the hashed list object itself, and setters such as SetKeyFlags add to it through
    /// this call.
    /// </summary>
    public PacketList GetReadPos()
    {
        base.Complete();
        return hashedSubpackets;
    }
    public PacketList GetUnhashedSubpackets()
    {
        base.Complete();
        return unhashedSubpackets;
    }
    public byte[] MarkIdle()
    {
        base.Complete();
        return leftHash.m();
    }
    /// <summary>
    /// Returns leftHash.C(). VerifyHash requires this to be exactly 2.
    /// </summary>
    public int GetBytes()
    {
        base.Complete();
        return leftHash.C();
    }
    /// <summary>
    /// SignHash calls this with the full digest and a length of 2.
    /// </summary>
    public void SetLeftHash(byte[] data, int length)
    {
        leftHash.X(data,length);
        base.StartBody();
    }
    public byte[] HasMoreBytes()
    {
        base.Complete();
        return signedData1.m();
    }
    public int GetSignedData1Length()
    {
        base.Complete();
        return signedData1.C();
    }
    public byte[] IsNewFormat()
    {
        base.Complete();
        return signedData2.m();
    }
    public int GetSignedData2Length()
    {
        base.Complete();
        return signedData2.C();
    }
    /// <summary>
    /// Returns hashedEnd after base.Complete and base.GetBytes have run. ComputeHash and
    /// ComputePacketHash use the result as the hashed length and write it into the trailer.
    /// </summary>
    public int StartBody()
    {
        base.Complete();
        base.GetBytes();
        return hashedEnd;
    }
    /// <summary>
    /// Always adds a creation-time subpacket to the hashed list. Signature classes 16 to 19 also
    /// get symmetric, hash and compression preferences, features and key server preferences. For
    /// class 19 six subpackets are added; for class 0 or 24, only the creation time.
    /// </summary>
    public void AddDefaultSubpackets(int signatureClass) {
        bool forStreaming = false;
        SignatureCreationTimeSubpacket created = (SignatureCreationTimeSubpacket)CreateSubpacket(2, forStreaming);
        created.SetTime(ArmorUtil.A());
        hashedSubpackets.Add(created);
        // Any class outside 16..19 stops here, after the creation time has been added.
        if (signatureClass > 19 || signatureClass < 16)
            return;
        PreferredSymmetricAlgorithmsSubpacket symmetric = (PreferredSymmetricAlgorithmsSubpacket)CreateSubpacket( 11, forStreaming);
        symmetric.SetBytes( ArmorUtil.f(), ArmorUtil.s());
        hashedSubpackets.Add(symmetric);
        PreferredHashAlgorithmsSubpacket hashes = (PreferredHashAlgorithmsSubpacket)CreateSubpacket( 21, forStreaming);
        hashes.SetBytes( ArmorUtil.C(), ArmorUtil.n());
        hashedSubpackets.Add(hashes);
        PreferredCompressionSubpacket compression = (PreferredCompressionSubpacket)CreateSubpacket(22, forStreaming);
        compression.SetBytes(ArmorUtil.q(), ArmorUtil.o());
        hashedSubpackets.Add(compression);
        FeaturesSubpacket features = (FeaturesSubpacket)CreateSubpacket(30, forStreaming);
        // One array is reused for two values: features gets 1, then key server preferences gets
        // 128.
        byte[] flag = new byte[1];
        flag[0] = 1;
        features.SetBytes(flag, 1);
        hashedSubpackets.Add(features);
        KeyServerPreferencesSubpacket serverPreferences = (KeyServerPreferencesSubpacket)CreateSubpacket(23, forStreaming);
        flag[0] = (byte)128;
        serverPreferences.SetBytes(flag, 1);
        hashedSubpackets.Add(serverPreferences);
    }
    /// <summary>
    /// The digest covers only this packet's own hashed data plus its trailer. VerifyHash then
    /// checks it against key.
    /// </summary>
    public bool VerifyWithHashAlgorithm(PublicKeyPacket key, System.Security.Cryptography.HashAlgorithm hash) {
        ByteBuffer2 digest = new ByteBuffer2();
        this.ComputeHash(hash, digest);
        return this.VerifyHash(key, digest.m(), digest.C());
    }
    /// <summary>
    /// key is hashed together with packet and is also the key that verifies.
    /// </summary>
    public bool VerifyWithPacket(PublicKeyPacket key, PgpPacketBase packet) {
        ByteBuffer2 digest = new ByteBuffer2();
        this.ComputePacketHash(key, packet, digest);
        return this.VerifyHash(key, digest.m(), digest.C());
    }
   /// <summary>
   /// signer verifies while key is the key hashed with packet, so a signature made by one key over
   /// another key's material can be checked.
   /// </summary>
   public bool VerifyAgainstKey(PublicKeyPacket signer, PublicKeyPacket key, PgpPacketBase packet) {
      ByteBuffer2 digest =  new ByteBuffer2();
      this.ComputePacketHash(key, packet, digest);
      return this.VerifyHash( signer, digest.m(), digest.C());
   }
   /// <summary>
   /// Sets the version, hashes this packet's own data with hash, then signs the digest with
   /// secretKey. versionThree forces version 3; otherwise the version is the secret key's GetLength
   /// value.
   /// </summary>
   public void VerifyUserIdHashed(SecretKeyPacket secretKey, string passphrase, bool versionThree, System.Security.Cryptography.HashAlgorithm hash) {
      ByteBuffer2 digest =  new ByteBuffer2();
      if (versionThree) {
         this.SetVersion(3);
      }
      else {
         this.SetVersion(((PublicKeyPacket)secretKey).GetLength());
      }
      this.ComputeHash( hash, digest);
      this.SignHash( secretKey, passphrase, digest.m(), digest.C());
   }
   /// <summary>
   /// secretKey, taken as a PublicKeyPacket, is both the hashed key and the signer. The version is
   /// set before hashing because the trailer depends on it.
   /// </summary>
   public void VerifyUserIdPacket(SecretKeyPacket secretKey, string passphrase, PgpPacketBase packet) {
      ByteBuffer2 digest =  new ByteBuffer2();
      this.SetVersion(((PublicKeyPacket)secretKey).GetLength());
      this.ComputePacketHash( (PublicKeyPacket)secretKey, packet, digest);
      this.SignHash( secretKey, passphrase, digest.m(), digest.C());
   }
   /// <summary>
   /// key is hashed with packet, but secretKey signs; this is the signing counterpart of
   /// VerifyAgainstKey.
   /// </summary>
   public void VerifyUserIdWithSigner(SecretKeyPacket secretKey, PublicKeyPacket key, string passphrase, PgpPacketBase packet) {
      ByteBuffer2 digest =  new ByteBuffer2();
      this.SetVersion(((PublicKeyPacket)secretKey).GetLength());
      this.ComputePacketHash( key, packet, digest);
      this.SignHash( secretKey, passphrase, digest.m(), digest.C());
   }
   /// <summary>
   /// Version 3 keeps the issuer key ID in the body. Version 4 reads it from subpacket 16, and
   /// returns ArmorConstants.EmptyBytes when that subpacket is absent.
   /// </summary>
   public byte[] GetIssuerKeyId() {
      if (this.GetVersion() == 3) {
         return  this.issuerKeyId.m();
      }
      IssuerSubpacket issuer =  (IssuerSubpacket)this.FindSubpacket(16);
      return issuer == null ? ArmorConstants.EmptyBytes : issuer.ResetReadPos();
   }
   /// <summary>
   /// The ID goes into unhashed subpacket 16, updating one that FindSubpacket finds in either list.
   /// It is also stored in issuerKeyId, which is what version 3 output writes.
   /// </summary>
   public void AddIssuerKeyId(byte[] keyId, int length) {
      IssuerSubpacket existing =  (IssuerSubpacket)this.FindSubpacket(16);
      if (existing == null)
      {
            IssuerSubpacket issuer = (IssuerSubpacket)CreateSubpacket(16, false);
            issuer.SetKeyId(keyId, length);
            this.GetUnhashedSubpackets().Add(issuer);
        }
      else {
         existing.SetKeyId( keyId, length);
      }

        this.issuerKeyId.X(keyId, length);
      base.StartBody();
   }
   /// <summary>
   /// Subpacket 33 goes in the hashed list and takes the packet's version at the time of this call.
   /// A later SetVersion on the packet does not update it.
   /// </summary>
   public void SetIssuerFingerprint(byte[] fingerprint, int length) {
      IssuerFingerprintSubpacket existing =  (IssuerFingerprintSubpacket)this.FindSubpacket(33);
      if (existing == null) {
         IssuerFingerprintSubpacket subpacket =  (IssuerFingerprintSubpacket)CreateSubpacket( 33, false);
         subpacket.SetVersion( this.GetVersion());
         subpacket.AppendFingerprint( fingerprint, length);
         this.GetReadPos().Add( subpacket);
      }
      else {
         existing.SetVersion( this.GetVersion());
         existing.AppendFingerprint( fingerprint, length);
      }

      base.StartBody();
   }
   /// <summary>
   /// Subpacket 32 goes in the unhashed list, or an existing one is overwritten.
   /// </summary>
   public void SetEmbeddedSignature(byte[] signature, int length) {
      EmbeddedSignatureSubpacket existing =  (EmbeddedSignatureSubpacket)this.FindSubpacket(32);
      if (existing == null) {
         EmbeddedSignatureSubpacket subpacket =  (EmbeddedSignatureSubpacket)CreateSubpacket( 32, false);
         subpacket.SetBytes( signature, length);
         this.GetUnhashedSubpackets().Add( subpacket);
      }
      else {
         existing.SetBytes( signature, length);
      }

      base.StartBody();
   }
   /// <summary>
   /// Version 3 returns the field. Version 4 with no subpacket 2 returns 0.
   /// </summary>
   public long GetCreationTime() {
      if (this.GetVersion() == 3) {
         return  this.creationTime;
      }
      SignatureCreationTimeSubpacket created =  (SignatureCreationTimeSubpacket)this.FindSubpacket( 2);
      return created == null ? (long)0 : created.IsReady();
   }
   /// <summary>
   /// Returns 0 for version 3 and when subpacket 9 is missing.
   /// </summary>
   public uint GetKeyExpiration() {
      if (this.GetVersion() == 3) {
         return  0u;
      }
      KeyExpirationSubpacket expiration =  (KeyExpirationSubpacket)this.FindSubpacket(9);
      return expiration == null ? (uint)0 : expiration.MarkIdle();
   }
   /// <summary>
   /// Zero with no existing subpacket adds nothing, and zero with an existing one writes zero into
   /// it. base.StartBody runs in every case.
   /// </summary>
   public void SetKeyExpiration(uint seconds) {
      KeyExpirationSubpacket existing =  (KeyExpirationSubpacket)this.FindSubpacket(9);
      if (existing != null || seconds == 0u) {
         if (existing != null) {
            existing.SetSeconds( seconds);
         }
      }
      else {
         KeyExpirationSubpacket expiration =  (KeyExpirationSubpacket)CreateSubpacket( 9, false);
         expiration.SetSeconds( seconds);
         this.GetReadPos().Add( expiration);
      }

      base.StartBody();
   }
   public bool HasKeyFlags() {
      // Version 3 always gives false, even though GetKeyFlags returns 15 for it.
      return this.GetVersion() != 3 && this.FindSubpacket(27) != null;
   }
   /// <summary>
   /// Returns 15 for version 3 and for a missing subpacket 27. Otherwise it returns the subpacket's
   /// first byte as a value from 0 to 255.
   /// </summary>
   public int GetKeyFlags() {
      if (this.GetVersion() == 3) {
         return  15;
      }
      KeyFlagsSubpacket flags =  (KeyFlagsSubpacket)this.FindSubpacket(27);
      return flags == null ? 15 : checked((int)flags.StartBody()[0]) & 255;
   }
   /// <summary>
   /// No version check here. A missing subpacket 30 gives 0.
   /// </summary>
   public int GetFeatures() {
      FeaturesSubpacket features =  (FeaturesSubpacket)this.FindSubpacket(30);
      return features == null ? 0 : checked((int)features.StartBody()[0]) & 255;
   }
   /// <summary>
   /// Only the low eight bits are kept, so 0x1F3 is stored as 0xF3.
   /// </summary>
   public void SetKeyFlags(int flags) {
      byte[] flagBytes = new byte[1];
      flagBytes[0] = (byte)(flags & 255);
      KeyFlagsSubpacket existing =  (KeyFlagsSubpacket)this.FindSubpacket(27);
      if (existing == null) {
         KeyFlagsSubpacket subpacket =  (KeyFlagsSubpacket)CreateSubpacket( 27, false);
         subpacket.SetBytes( flagBytes, 1);
         this.GetReadPos().Add( (PgpPacketBase)subpacket);
      }
      else {
         existing.SetBytes( flagBytes, (int)1);
      }

      base.StartBody();
   }
   /// <summary>
   /// Version 3, and a signature with no revocation key subpacket, return ArmorConstants.EmptyBytes.
   /// </summary>
   public byte[] GetRevocationKeyFingerprint() {
      if (this.GetVersion() == 3) {
         return  ArmorConstants.EmptyBytes;
      }
      RevocationKeySubpacket revocationKey =  (RevocationKeySubpacket)this.FindSubpacket(12);
      return revocationKey == null ? ArmorConstants.EmptyBytes : revocationKey.StartBody();
   }
   /// <summary>
   /// The fingerprint and SetRevocationKeySensitivity share one subpacket 12, so calling both in
   /// either order fills the same instance.
   /// </summary>
   public void SetRevocationKeyFingerprint(byte[] fingerprint, int length) {
      RevocationKeySubpacket existing =  (RevocationKeySubpacket)this.FindSubpacket(12);
      if (existing == null) {
         RevocationKeySubpacket subpacket =  (RevocationKeySubpacket)CreateSubpacket( 12, false);
         subpacket.SetFingerprint( fingerprint, length);
         this.GetReadPos().Add( subpacket);
      }
      else {
         existing.SetFingerprint( fingerprint, (int)length);
      }

      base.StartBody();
   }
   public void SetRevocationKeySensitivity(bool sensitive) {
      RevocationKeySubpacket existing =  (RevocationKeySubpacket)this.FindSubpacket(12);
      if (existing == null) {
         RevocationKeySubpacket subpacket =  (RevocationKeySubpacket)CreateSubpacket( 12, false);
         subpacket.SetSensitive( sensitive);
         this.GetReadPos().Add( (PgpPacketBase)subpacket);
      }
      else {
         existing.SetSensitive( sensitive);
      }

      base.StartBody();
   }
   /// <summary>
   /// An existing subpacket 7 is updated for either value. A new one is created only for false, so
   /// true with none present adds nothing.
   /// </summary>
   public void SetRevocable(bool revocable) {
      RevocableSubpacket existing =  (RevocableSubpacket)this.FindSubpacket(7);
      if (existing != null) {
         existing.SetBool( revocable);
      }
      else {
         if (!revocable) {
            RevocableSubpacket subpacket =  (RevocableSubpacket)CreateSubpacket( 7, false);
            subpacket.SetBool( revocable);
            this.GetReadPos().Add( (PgpPacketBase)subpacket);
         }
      }

      base.StartBody();
   }
   public int GetRevocationReasonCode() {
      if (this.GetVersion() == 3) {
         return 0;
      }
      ReasonForRevocationSubpacket reason =  (ReasonForRevocationSubpacket)this.FindSubpacket(29);
      return reason == null ? 0 : reason.GetReasonCode();
   }
   /// <summary>
   /// Code and text share one subpacket 29 with SetRevocationReason. Whichever setter runs first
   /// creates it.
   /// </summary>
   public void SetRevocationReasonCode(int code) {
      ReasonForRevocationSubpacket existing =  (ReasonForRevocationSubpacket)this.FindSubpacket(29);
      if (existing == null) {
         ReasonForRevocationSubpacket subpacket =  (ReasonForRevocationSubpacket)CreateSubpacket( 29, false);
         subpacket.SetReasonCode( code);
         this.GetReadPos().Add( (PgpPacketBase)subpacket);
      }
      else {
         existing.SetReasonCode( code);
      }

      base.StartBody();
   }
   public string GetRevocationReason() {
      // Comparing with true adds nothing; this is a version 3 check. Version 3 and a missing
      // subpacket 29 both give an empty string.
      if (this.GetVersion() == 3 == true) {
         return "";
      }
      ReasonForRevocationSubpacket reason =  (ReasonForRevocationSubpacket)this.FindSubpacket(29);
      return reason == null ? "" : reason.IsBuilding();
   }
   public void SetRevocationReason(string reason) {
      ReasonForRevocationSubpacket existing =  (ReasonForRevocationSubpacket)this.FindSubpacket(29);
      if (existing == null) {
         ReasonForRevocationSubpacket subpacket =  (ReasonForRevocationSubpacket)CreateSubpacket( 29, false);
         subpacket.SetReason( reason);
         this.GetReadPos().Add( (PgpPacketBase)subpacket);
      }
      else {
         existing.SetReason( reason);
      }

      base.StartBody();
   }

   /// <summary>
   /// Version 3 or a missing subpacket 11 writes 8 bytes of AlgorithmTables.PreferredHashes.
   /// Otherwise the subpacket's own bytes and count are written.
   /// </summary>
   public void WritePreferredSymmetric(ByteBuffer2 output) {
       if (this.GetVersion() == 3)
       {
           output.k(AlgorithmTables.PreferredHashes, 8);
           return;
       }
       PreferredSymmetricAlgorithmsSubpacket preferred;
       preferred = (PreferredSymmetricAlgorithmsSubpacket)this.FindSubpacket(11);
       if (preferred == null)
       {
           output.k(AlgorithmTables.PreferredHashes, 8);
       }
       else
       {
           output.k(preferred.StartBody(), preferred.GetBytes());
       }
   }

   /// <summary>
   /// Version 3 or a missing subpacket 21 writes 7 bytes of AlgorithmTables.PreferredCiphers.
   /// Otherwise the subpacket's bytes are written.
   /// </summary>
   public void WritePreferredHash(ByteBuffer2 output) {
      if (this.GetVersion() == 3) {
         output.k(AlgorithmTables.PreferredCiphers, 7);
         return;
      }
      PreferredHashAlgorithmsSubpacket preferred =  (PreferredHashAlgorithmsSubpacket)this.FindSubpacket(21);
      if (preferred == null) {
          output.k(AlgorithmTables.PreferredCiphers, 7);
      }
      else {
          output.k(preferred.StartBody(), preferred.GetBytes());
      }

   }

   /// <summary>
   /// Version 3 or a missing subpacket 22 writes 4 bytes of AlgorithmTables.PreferredCompressions.
   /// Otherwise the subpacket's bytes are written.
   /// </summary>
   public void WritePreferredCompression(ByteBuffer2 output) {
      if (this.GetVersion() == 3) {
          output.k(AlgorithmTables.PreferredCompressions, 4);
          return;
      }
      PreferredCompressionSubpacket preferred =  (PreferredCompressionSubpacket)this.FindSubpacket(22);
      if (preferred == null) {
          output.k(AlgorithmTables.PreferredCompressions, 4);
      }
      else {
          output.k(preferred.StartBody(), preferred.GetBytes());
      }

   }

   /// <summary>
   /// Only 3 and 4 pass. Any other value, for example 5, throws PgpException 108 with a message
   /// that includes the value.
   /// </summary>
   private void CheckVersion(int value) {
      if (value != 3 && value != 4) {
         ByteBuffer2 message =  new ByteBuffer2();
         message.W("Do not support version ");
         message.f( value);
         message.L("  signature packet");
         throw  new PgpException( 108, message.r());
      }

   }

   /// <summary>
   /// Searches the hashed area before the unhashed one, so a duplicate tag added to the unhashed
   /// list after signing cannot hide the signed one. Returns null when neither list has the tag.
   /// </summary>
   private PgpPacketBase FindSubpacket(int tag) {
      PacketList list =  this.GetReadPos();

      int i;
      for (i = 0; i < list.r(); i = checked((int)(unchecked((long)i) + 1L))) {
         PgpPacketBase subpacket = (PgpPacketBase)list.W( i);
         if (subpacket.GetTag() == tag) {
            return  subpacket;
         }
      }
        // Reached only when no hashed subpacket has the tag.
        list = this.GetUnhashedSubpackets();
        for (i = 0; i < list.r(); i = checked((int)(unchecked((long)i) + 1L))) {
            PgpPacketBase subpacket = (PgpPacketBase)list.W(i);
            if (subpacket.GetTag() == tag) {
                return subpacket;
            }
        }

      return  null;
   }
   /// <summary>
   /// Rejects before any public-key work if the digest is shorter than 2 bytes, if leftHash does
   /// not hold exactly 2, or if the first two bytes differ.
   /// </summary>
   private bool VerifyHash(PublicKeyPacket key, byte[] digest, int length) {
      CheckVersion( this.GetVersion());
      if (length < 2 || (long)this.GetBytes() != 2L) {
         return false;
      }
      if (digest[0] != this.MarkIdle()[0] || digest[1] != this.MarkIdle()[1]) {
         return false;
      }

        // The key's public key, both signature parts with their lengths, the digest, and the hash
        // algorithm name go to ArmorUtil.D, whose result is returned.
        object publicKey = key.GetPublicKey();
      bool verified = false;
      verified = ArmorUtil.D(publicKey, this.HasMoreBytes(), (int)this.GetSignedData1Length(), this.IsNewFormat(), (int)this.GetSignedData2Length(), digest, (int)length, ArmorUtil.GetHashAlgorithmName( this.IsCritical()));

      return  verified;
   }
   /// <summary>
   /// Called by the three VerifyUserId methods after they compute the digest. It stores leftHash,
   /// the signature parts and the issuer key ID.
   /// </summary>
   private void SignHash(SecretKeyPacket secretKey, string passphrase, byte[] digest, int length) {
      CheckVersion( this.GetVersion());
      // leftHash is set before signing starts, so it stays set even if extracting the key or
      // signing then throws.
      this.SetLeftHash( digest, 2);
      try {
         object keyParameters = secretKey.ExtractKeyParameters( passphrase);
         int algorithm = this.Complete();
         ByteBuffer2 signature =  new ByteBuffer2();
         ArmorUtil.y( keyParameters, digest, (int)length, ArmorUtil.GetHashAlgorithmName( this.IsCritical()), signature);
         // For algorithms 17, 19 and 22 the output is split in two. If signature.C() gives 64,
         // half is 32 and each part gets 32; for 65, the second part gets 33.
         if (algorithm != 17 && algorithm != 19 && algorithm != 22) {
            this.signedData1.X( signature.m(), signature.C());
            this.signedData2.j();
         }
         else {
            int half = signature.C() / 2;
            this.signedData1.X( signature.m(), half);
            this.signedData2.X( signature.LA( half), signature.C() - half);
         }
      }
      catch ( CryptographicException ex) {
         // Cryptographic failures become PgpException 120, with its message from
         // ArmorUtil.GetErrorMessage.
         throw  new PgpException( ex, 120, ArmorUtil.GetErrorMessage( 120));
      }

      // The issuer key ID is added only when signing did not throw.
      ByteBuffer2 keyId =  new ByteBuffer2();
      secretKey.WriteKeyId( keyId);
      this.AddIssuerKeyId( keyId.m(), keyId.C());
   }
   private void ComputeHash( System.Security.Cryptography.HashAlgorithm hash, ByteBuffer2 digest) {
      // A null hash throws PgpException 508 before the version is checked.
      if (hash == null) {
         throw  new PgpException( 508, "hash is null, should not happen!");
      }
      this.CheckVersion( this.GetVersion());

      byte[] prefix = new byte[2];

      try {
         ByteBuffer2 trailer =  new ByteBuffer2();
         // Version 4 passes hash the body bytes from 0 to hashedEnd, then bytes 4 and 255. It then
         // builds a trailer from hashedEnd as a four-byte number, so hashedEnd 40 yields a
         // four-byte trailer holding 40.
         if (this.GetVersion() == 4) {
            prefix[0] =  4;
            prefix[1] =  255;
            ArmorUtil.D( hash, base.GetBytes(), 0, this.StartBody());
            ArmorUtil.t( hash, prefix, 2);
            PgpPacketBase.WriteNumber( trailer, this.StartBody(), 4);
         }
         else if (this.GetVersion() == 3) {
            PgpPacketBase.WriteNumber( trailer, this.GetSignatureType(), 1);
            PgpPacketBase.WriteTimestamp( trailer, this.GetCreationTime());
         }

         // Both versions finish by giving the trailer to hash and collecting the result into
         // digest.
         ArmorUtil.h( hash, trailer.m(), trailer.C());
         ArmorUtil.C( hash, digest);
      }
      catch ( System.Security.Cryptography.CryptographicException ex) {
         throw  new PgpException( ex);
      }

   }

   /// <summary>
   /// Builds the digest for a signature over key material or a literal packet. The target's tag
   /// picks which bytes are given to hash and which signature types are allowed; the trailer then
   /// follows as in ComputeHash.
   /// </summary>
   private void ComputePacketHash(PublicKeyPacket key, PgpPacketBase packet, ByteBuffer2 digest) {
      this.CheckVersion(this.GetVersion());
      PgpPacketBase target = packet;

      ByteBuffer2 trailer = new ByteBuffer2();
      try {
         int[] allowedTypes = new int[5];
         byte[] prefix = new byte[2];
         // The hash object comes from ArmorUtil.o with the packet's hashAlgorithm.
         HashAlgorithm hash = ArmorUtil.o( this.IsCritical());
         // Every target except tag 11 starts with byte 153, the key body length as a two-byte
         // number, and the key body bytes.
         if (target.GetTag() != 11) {
            prefix[0] =  153;
            ArmorUtil.t(hash, prefix, (int)1);
            trailer.j();
            PgpPacketBase.WriteNumber( trailer, key.GetBodyLength(), 2);
            ArmorUtil.t( hash, trailer.m(), trailer.C());
            ArmorUtil.t( hash, key.GetBytes(), (int)key.GetBodyLength());
         }

         // Tag 13 allows signature types 16 to 19. The type is checked after the key prefix has
         // already been given to hash; a mismatch throws PgpException 111.
         if (target.GetTag() == 13) {
            allowedTypes[0] =  16;
            allowedTypes[1] =  17;
            allowedTypes[2] =  18;
            allowedTypes[3] =  19;
            prefix[0] =  180;
            this.CheckSignatureType( allowedTypes, 4);
            // Only version 4 puts 180 and a four-byte length before the target bytes. Version 3
            // gives the target bytes alone.
            if (this.GetVersion() == 4) {
               ArmorUtil.t( hash, prefix, 1);
               trailer.j();
               PgpPacketBase.WriteNumber( trailer, target.GetLength(), 4);
               ArmorUtil.t( hash, trailer.m(), trailer.C());
            }

            ArmorUtil.t( hash, target.GetBytes(), (int)target.GetLength());
         }
         else {
            // Tags 6, 14, 5 and 7 take the else branch below, tag 11 the literal branch, and any
            // other tag throws PgpException 112.
            if (target.GetTag() != 6 && target.GetTag() != 14 && target.GetTag() != 5 && target.GetTag() != 7) {
               if (target.GetTag() == 11) {
                  // A literal target allows only types 0 and 1, and skips the key prefix above.
                  allowedTypes[0] =  0;
                  allowedTypes[1] =  1;
                  LiteralDataPacket literal = (LiteralDataPacket)(target);
                  this.CheckSignatureType( allowedTypes, (int)2);
                  ArmorUtil.t( hash, literal.ResetReadPos(), literal.StartBody());
               }
               else {
                  throw  new PgpException( 112, "Unsupported signature type.");
               }
            }
            else {
               // Five types are allowed for key targets. Only 24, 25 and 40 add the target as a
               // second key with its own 153 prefix; 32 and 31 hash the primary key alone.
               allowedTypes[0] =  24;
               allowedTypes[1] =  25;
               allowedTypes[2] =  40;
               allowedTypes[3] =  32;
               allowedTypes[4] =  31;
               this.CheckSignatureType( allowedTypes, 5);
               if (this.GetSignatureType() == 24 || this.GetSignatureType() == 25 || this.GetSignatureType() == 40) {
                  prefix[0] =  153;
                  PublicKeyPacket subkey = (PublicKeyPacket)(target);
                  ArmorUtil.t( hash, prefix, 1);
                  trailer.j();
                  PgpPacketBase.WriteNumber( trailer, subkey.GetBodyLength(), 2);
                  ArmorUtil.t( hash, trailer.m(), trailer.C());
                  ArmorUtil.t( hash, subkey.GetBytes(), (int)subkey.GetBodyLength());
               }
            }
         }

         // The trailer is built as in ComputeHash; j is called on the trailer buffer before each
         // reuse in this method.
         if (this.GetVersion() == 4) {
            prefix[0] =  4;
            prefix[1] =  255;
            ArmorUtil.t( hash, base.GetBytes(), this.StartBody());
            ArmorUtil.t( hash, prefix, (int)2);
            trailer.j();
            PgpPacketBase.WriteNumber( trailer, this.StartBody(), 4);
         }
         else if (this.GetVersion() == 3) {
            trailer.j();
            PgpPacketBase.WriteNumber( trailer, this.GetSignatureType(), 1);
            PgpPacketBase.WriteTimestamp( trailer, this.GetCreationTime());
         }

         ArmorUtil.h( hash, trailer.m(), trailer.C());
         ArmorUtil.C( hash, digest);
      }
      catch ( CryptographicException ex) {
         throw  new PgpException( ex);
      }

   }

    /// <summary>
    /// Checks only the first count entries of allowed. A null array or no match throws PgpException
    /// 111.
    /// </summary>
    private void CheckSignatureType(int[] allowed, int count)
    {
        if (allowed != null)
        {
           for (int i = 0; i < count; ++i)
           {
              if (this.GetSignatureType() == allowed[i]) {
                 return;
              }
           }
        }

        throw  new PgpException( 111, "Unexpected signature type.");
    }

   /// <summary>
   /// Writes fields in the order OnComplete reads them. Version 3 puts a 5 after the version, and
   /// the timestamp and issuer key ID after the type. Version 4 puts both subpacket areas after the
   /// algorithms.
   /// </summary>
   protected internal override void WriteBody(ByteBuffer2 output) {
      this.CheckVersion(this.version);
      PgpPacketBase.WriteNumber(output, version, 1);
      if (version == 3) {
          PgpPacketBase.WriteNumber(output, 5, 1);

      }


      PgpPacketBase.WriteNumber(output, signatureType, 1);
      if (version == 3) {
          PgpPacketBase.WriteTimestamp(output, this.creationTime);
          PgpPacketBase.WriteFingerprint(output, this.issuerKeyId.m(), this.issuerKeyId.C());
      }

      PgpPacketBase.WriteNumber(output, publicKeyAlgorithm, 1);
      PgpPacketBase.WriteNumber(output, hashAlgorithm, 1);
      if (version == 4) {
          WriteSubpackets(output, this.hashedSubpackets);
         // Recorded right after the hashed area, so a later ComputeHash covers exactly the bytes
         // up to here.
         this.hashedEnd = output.C();
         WriteSubpackets(output, this.unhashedSubpackets);
      }

      output.k(this.leftHash.m(), this.leftHash.C());
      // Signature parts with zero length are not written. OnComplete reads the MPIs only while
      // bytes remain, which matches this.
      if (this.signedData1.C() > 0) {
         PgpPacketBase.WriteMpiPadded(output, this.signedData1.m(), this.signedData1.C());
      }

      if (this.signedData2.C() > 0) {
         PgpPacketBase.WriteMpiPadded(output, this.signedData2.m(), this.signedData2.C());
      }

   }

   /// <summary>
   /// Parses the body back into the fields. The subpacket lists are cleared first, so they hold
   /// only what this body contains.
   /// </summary>
   protected internal override void OnComplete() {
      this.version = this.ReadBytes(1);
      this.CheckVersion(this.version);
      // Version 3 requires the next byte to be 5; otherwise it throws PgpException 105.
      if (this.version == 3 && this.ReadBytes(1) != 5) {
         throw  new PgpException(105, "Unexpected data.");
      }

      this.signatureType = this.ReadBytes(1);
      if (this.version == 3) {
         this.creationTime = this.ReadTimestamp();
         this.issuerKeyId.j();
         this.ReadFingerprint(this.issuerKeyId);
      }

      this.publicKeyAlgorithm = this.ReadBytes(1);
      this.hashAlgorithm = this.ReadBytes(1);
      if (this.version == 4) {
         this.hashedSubpackets.Clear();
         this.ReadSubpackets(this.hashedSubpackets);
         // The read position after the hashed area becomes hashedEnd, which the hash uses later.
         this.hashedEnd = base.GetReadPos();
         this.unhashedSubpackets.Clear();
         this.ReadSubpackets(this.unhashedSubpackets);
      }

      this.leftHash.j();
      // Exactly two bytes are copied into leftHash before the signature parts.
      base.CopyBody(this.leftHash, 2);
      this.signedData1.j();
      if (base.HasMoreBytes()) {
         this.ReadMpi(this.signedData1);
      }

      this.signedData2.j();
      if (base.HasMoreBytes()) {
         this.ReadMpi(this.signedData2);
      }

   }

    /// <summary>
    /// Reads a two-byte total length, then subpackets until that many bytes are used. Each
    /// subpacket has a length, a type byte and data, and is created through CreateSubpacket.
    /// </summary>
    private void ReadSubpackets(PacketList list) {
        this.RequireBytes( 2);
        int totalLength = this.ReadBytes( 2);
        if (totalLength > 0)
        {
            this.RequireBytes( totalLength);

            int end = readPos + totalLength;
            while (readPos < end)
            {
                // The first length byte below 192, or from 224 to 254, is used directly as the
                // length.
                int length = base.GetBytes()[readPos++] & 255;

                // A first byte from 192 to 223 needs a second byte. For bytes 192 and 108, high is
                // 0 and the length is 0 + 108 + 192 = 300.
                if (length >= 192 && length <= 223)
                {
                    if (readPos >= end)
                    {
                        throw new PgpException(105, "Unexpected data.");
                    }
                    int high = (length - 192) << 8;
                    length = high + (base.GetBytes()[readPos++] & 255) + 192;
                }
                else if (length == 255)
                {
                    if (end - readPos < 4)
                    {
                        throw new PgpException(105, "Unexpected data.");
                    }
                    length = ArmorUtil.D(base.GetBytes(), readPos, 4);
                    readPos += 4;
                }

                // Zero is rejected because the length includes the type byte. A length that runs
                // past the area is also rejected with PgpException 105.
                if (length < 1 || length > end - readPos)
                {
                    throw new PgpException(105, "Unexpected data.");
                }

                byte typeByte = base.GetBytes()[readPos++];
                // The tag comes from the low seven bits of the type byte. ArmorUtil.Ey applied to
                // the type byte and 7 gives the critical argument.
                PgpPacketBase subpacket = CreateSubpacket(typeByte & 127, ArmorUtil.Ey(typeByte, 7));
                // The type byte is counted in the length, so one is subtracted before copying the
                // data.
                length = length - 1;
                subpacket.Append(StringUtil.s(base.GetBytes(), readPos, length), length);
                readPos += length;
                list.Add(subpacket);
            }
        }
    }

    /// <summary>
    /// Encodes each subpacket as its length, its type byte and its data, using the same length
    /// rules that ReadSubpackets decodes. A null list is treated as empty by the loop condition.
    /// </summary>
    private static void WriteSubpackets(ByteBuffer2 output, PacketList list)
   {
      ByteBuffer2 encoded =  new ByteBuffer2();
      ByteBuffer2 content =  new ByteBuffer2();
      int j;
      for (j = 0; list != null && j < list.r(); j = checked((int)(unchecked((long)j) + 1L))) {
         PgpPacketBase subpacket = (PgpPacketBase)list.W(j);
         // Any entry that is not a subpacket throws PgpException 106.
         if (!subpacket.IsSubpacket()) {
            throw  new PgpException( 106, ArmorUtil.GetErrorMessage( 106));
         }

         content.X( subpacket.GetBytes(), (int)subpacket.GetLength());
         // Adds one for the type byte. 299 data bytes give 300, written as 192 and 108. 8383 still
         // fits in two bytes, as 223 and 255.
         int length = content.C() + 1;
         if (length > 8383) {
            // Above 8383 the length takes the five-byte form: 255 followed by ArmorUtil.n with the
            // length and 4.
            encoded.j((byte)255);
            ArmorUtil.n( encoded, (long)length, 4);
         }
         else if (length >= 192) {
            int rest = length - 192;
            encoded.j( (byte)((rest >> 8) + 192));
            encoded.j( (byte)(rest & 255));
         }
         else {
            encoded.j((byte)(length & 255));
         }

         byte typeByte = (byte)(subpacket.GetTag() & 255);
         // A critical subpacket has 128 added to its type byte.
         if (subpacket.IsCritical()) {
            typeByte |= 128;
         }

         encoded.j( typeByte);
         encoded.k( content.m(), content.C());
      }

      // The area starts with its encoded size as a two-byte number, followed by the encoded
      // subpackets.
      PgpPacketBase.WriteNumber( output, encoded.C(), 2);
      output.k( encoded.m(), encoded.C());
   }

   /// <summary>
   /// Known tags map to their own classes and ignore critical. Any other tag gets a plain
   /// PgpPacketBase with the tag and critical set through SetTagCritical.
   /// </summary>
   private static PgpPacketBase CreateSubpacket(int tag, bool critical)
   {
      PgpPacketBase subpacket = null;
      switch(tag)
      {
        case 2:
        {
            subpacket = (PgpPacketBase)new SignatureCreationTimeSubpacket();
            break;
        }
        case 3:
        {
            subpacket = (PgpPacketBase)new SignatureExpirationSubpacket();
            break;
        }
        case 4:
        {
            subpacket = (PgpPacketBase)new ExportableSubpacket();
            break;
        }
        case 5:
        {
            subpacket = (PgpPacketBase)new TrustSignatureSubpacket();
            break;
        }
        case 6:
        {
            subpacket = (PgpPacketBase)new IssuerKeyIdSubpacket();
            break;
        }
        case 7:
        {
            subpacket = (PgpPacketBase)new RevocableSubpacket();
            break;
        }
        case 9:
        {
            subpacket = (PgpPacketBase)new KeyExpirationSubpacket();
            break;
        }
        case 10:
        {
            subpacket = (PgpPacketBase)new PlaceholderSubpacket();
            break;
        }
        case 11:
        {
            subpacket = (PgpPacketBase)new PreferredSymmetricAlgorithmsSubpacket();
            break;
        }
        case 12:
        {
            subpacket = (PgpPacketBase)new RevocationKeySubpacket();
            break;
        }
        case 16:
        {
            subpacket = (PgpPacketBase)new IssuerSubpacket();
            break;
        }
        case 20:
        {
            subpacket = (PgpPacketBase)new NotationDataSubpacket();
            break;
        }
        case 21:
        {
            subpacket = (PgpPacketBase)new PreferredHashAlgorithmsSubpacket();
            break;
        }
        case 22:
        {
            subpacket = (PgpPacketBase)new PreferredCompressionSubpacket();
            break;
        }
        case 23:
        {
            subpacket = (PgpPacketBase)new KeyServerPreferencesSubpacket();
            break;
        }
        case 24:
        {
            subpacket = (PgpPacketBase)new PreferredKeyServerSubpacket();
            break;
        }
        case 25:
        {
            subpacket = (PgpPacketBase)new PrimaryUserIdSubpacket();
            break;
        }
        case 26:
        {
            subpacket = (PgpPacketBase)new PolicyUriSubpacket();
            break;
        }
        case 27:
        {
            subpacket = (PgpPacketBase)new KeyFlagsSubpacket();
            break;
        }
        case 28:
        {
            subpacket = (PgpPacketBase)new SignersUserIdSubpacket();
            break;
        }
        case 29:
        {
            subpacket = (PgpPacketBase)new ReasonForRevocationSubpacket();
            break;
        }
        case 30:
        {
            subpacket = (PgpPacketBase)new FeaturesSubpacket();
            break;
        }
        case 31:
        {
            subpacket = (PgpPacketBase)new IntendedRecipientSubpacket();
            break;
        }
        case 32:
        {
            subpacket = (PgpPacketBase)new EmbeddedSignatureSubpacket();
            break;
        }
        case 33:
        {
            subpacket = (PgpPacketBase)new IssuerFingerprintSubpacket();
            break;
        }
        default:
        {
            subpacket = (PgpPacketBase)new PgpPacketBase();
            subpacket.SetTagCritical(tag, critical);
            break;
        }
      }

      return  subpacket;
   }

    /// <summary>
    /// Builds on the text that base.ToString leaves in body. Version 4 lists both subpacket areas;
    /// version 3 lists its creation time and its issuer key ID, with 8 passed as the length.
    /// </summary>
    public override string ToString()
    {
        base.ToString();
        body.L("\r\n\tVersion: ");
        body.f(this.GetVersion());
        body.L("\r\n\tSignature Type: ");
        body.f(this.GetSignatureType());
        body.L(", ");
        body.L(ArmorUtil.GetSignatureTypeName(this.GetSignatureType()));
        body.L("\r\n\tPublic-key Algorithm: ");
        body.L(ArmorUtil.GetPublicKeyAlgorithmName(this.Complete()));
        body.L("\r\n\tHash Algorithm: ");
        body.L(ArmorUtil.GetHashAlgorithmName(this.IsCritical()));
        if (this.GetVersion() == 4) {
            PgpPacketBase.WriteHeader("Hashed Subpacket", this.GetReadPos(), body);
            PgpPacketBase.WriteHeader("Unhashed Subpacket", this.GetUnhashedSubpackets(), body);
        }
        else if (this.GetVersion() == 3) {
            body.L("\r\n\tCreation Time: ");
            ArmorUtil.C(this.GetCreationTime(), "dd-MMM-yyyy HH:mm:ss", body);
            body.L("\r\n\tIssuer KeyId: ");
            ArmorUtil.L( this.GetIssuerKeyId(), 8, body);
        }

        body.L("\r\n\tLeft 16 bits Hash: ");
        ArmorUtil.L(this.MarkIdle(), this.GetBytes(), body);
        if (this.GetSignedData1Length() > 0) {
            body.L("\r\n\tSigned Data1: ");
            ArmorUtil.L( this.HasMoreBytes(), (int)this.GetSignedData1Length(), body);
        }

        if (this.GetSignedData2Length() > 0) {
            body.L("\r\n\tSigned Data2: ");
            ArmorUtil.L( this.IsNewFormat(), (int)this.GetSignedData2Length(), body);
        }

        return  body.r();
    }
}

/// <summary>
/// Tag 5 body made of two one-byte values, level then amount. GetTag returns level and IsReady
/// returns amount.
/// </summary>
internal sealed class TrustSignatureSubpacket : PgpPacketBase {
   private int level;
   private int amount;
   public TrustSignatureSubpacket() {
      this.SetTagCritical( 5, false);
      this.level = 0;
      this.amount = 0;
   }
   public int GetTag() {
      this.Complete();
      return this.level;
   }
   public int IsReady() {
      this.Complete();
      return this.amount;
   }
   protected internal override void WriteBody(ByteBuffer2 output) {
      PgpPacketBase.WriteNumber( output, this.level, 1);
      PgpPacketBase.WriteNumber(output, this.amount, 1);
   }
   protected internal override void OnComplete() {
      this.level = this.ReadBytes( 1);
      this.amount = this.ReadBytes( 1);
   }
   public override string ToString() {
      base.ToString();
      this.body.L("\r\n\t\t\tLevel: ");
      this.body.f( this.GetTag());
      this.body.L("\r\n\t\t\tAmount: ");
      this.body.f( this.IsReady());
      return this.body.r();
   }
}

/// <summary>
/// Tag 12 body: a class byte, an algorithm byte, then the fingerprint. OnComplete copies 20 bytes
/// for the fingerprint.
/// </summary>
internal sealed class RevocationKeySubpacket : PgpPacketBase {
   private int keyClass;
   private int algorithm;
   private ByteBuffer2 fingerprint =  new ByteBuffer2();
   public RevocationKeySubpacket() {
      this.SetTagCritical( 12, false);
      this.keyClass = 0;
      this.algorithm = 0;
   }
   public int GetKeyClass() {
      this.Complete();
      return this.keyClass;
   }
   /// <summary>
   /// An unchanged class returns before StartBody, so calling SetSensitive twice with the same
   /// value changes nothing.
   /// </summary>
   public void SetKeyClass(int value) {
      if (this.keyClass == value) {
         return;
      }

      this.keyClass = value;
      base.StartBody();
   }
   /// <summary>
   /// Sensitive selects class 192 (0x80 with the sensitive bit 0x40), otherwise class 128. This
   /// replaces the whole class byte.
   /// </summary>
   public void SetSensitive(bool sensitive) {
      this.SetKeyClass( sensitive ? 192 : 128);
   }
   public int IsBuilding() {
      this.Complete();
      return this.algorithm;
   }
   public byte[] StartBody() {
      this.Complete();
      return this.fingerprint.m();
   }
   public int GetFingerprintLength() {
      this.Complete();
      return this.fingerprint.C();
   }
   public void SetFingerprint(byte[] data, int length) {
      this.fingerprint.X( data, length);
      base.StartBody();
   }
   protected internal override void WriteBody(ByteBuffer2 output) {
      PgpPacketBase.WriteNumber( output, this.keyClass, 1);
      PgpPacketBase.WriteNumber( output, this.algorithm, 1);
      output.k(this.fingerprint.m(), this.fingerprint.C());
   }
   protected internal override void OnComplete() {
      this.keyClass = this.ReadBytes( 1);
      this.algorithm = this.ReadBytes( 1);
      this.fingerprint.j();
      this.CopyBody( this.fingerprint, 20);
   }
   public override string ToString() {
      base.ToString();
      this.body.L("\r\n\t\t\tClass: ");
      this.body.f( this.GetKeyClass());
      this.body.L("\r\n\t\t\tPublic-key Algorithm: ");
      this.body.L(ArmorUtil.GetPublicKeyAlgorithmName(this.IsBuilding()));
      this.body.L("\r\n\t\t\tFingerprint: ");
      ArmorUtil.L(this.StartBody(), this.GetFingerprintLength(), this.body);
      return  this.body.r();
   }
}

/// <summary>
/// Tag 20 body: four-byte flags, a two-byte name length, a two-byte value length, then the name and
/// value bytes.
/// </summary>
internal sealed class NotationDataSubpacket : PgpPacketBase {
   private int flags;
   private ByteBuffer2 name =  new ByteBuffer2();
   private ByteBuffer2 value =  new ByteBuffer2();
   public NotationDataSubpacket() {
      this.SetTagCritical( 20, false);
      this.flags = 0;
   }
   public int GetNotationFlags() {
      this.Complete();
      return this.flags;
   }
   public string GetNotationName() {
      this.Complete();
      return this.name.r();
   }
   public string GetNotationValue() {
      this.Complete();
      return this.value.r();
   }
   /// <summary>
   /// Name and value are encoded before anything is written, so their byte lengths can be written
   /// ahead of them.
   /// </summary>
   protected internal override void WriteBody(ByteBuffer2 output) {
      ByteBuffer2 nameBytes =  new ByteBuffer2();
      ByteBuffer2 valueBytes =  new ByteBuffer2();
      PgpPacketBase.WriteString(nameBytes, this.name.r());
      PgpPacketBase.WriteString(valueBytes, this.value.r());
      PgpPacketBase.WriteNumber(output, this.flags, 4);
      PgpPacketBase.WriteNumber(output, nameBytes.C(), 2);
      PgpPacketBase.WriteNumber(output, valueBytes.C(), 2);
      output.k(nameBytes.m(), nameBytes.C());
      output.k(valueBytes.m(), valueBytes.C());
   }
   protected internal override void OnComplete() {
      this.flags = this.ReadBytes(4);
      int nameLength = checked((int)this.ReadBytes(2));
      int valueLength = checked((int)this.ReadBytes(2));
      this.name.j();
      this.CopyBodyToStream(this.name, nameLength);
      this.value.j();
      this.CopyBodyToStream(this.value, valueLength);
   }
   public override string ToString() {
      base.ToString();
      this.body.L("\r\n\t\t\tFlags: ");
      this.body.f( this.GetNotationFlags());
      this.body.L("\r\n\t\t\tName: ");
      this.body.L(this.GetNotationName());
      this.body.L("\r\n\t\t\tValue: ");
      this.body.L(this.GetNotationValue());
      return this.body.r();
   }
}

/// <summary>
/// Tag 29 body: a one-byte reason code, then the reason text written with WriteString. OnComplete
/// reads the text with CopyBodyToStream and -1.
/// </summary>
internal sealed class ReasonForRevocationSubpacket : PgpPacketBase {
   private int reasonCode;
   private ByteBuffer2 reason =  new ByteBuffer2();
   public ReasonForRevocationSubpacket() {
      this.SetTagCritical( 29, false);
      this.reasonCode = 0;
   }
   public int GetReasonCode() {
      this.Complete();
      return this.reasonCode;
   }
   public void SetReasonCode(int code) {
      if (this.reasonCode == code) {
         return;
      }

      this.reasonCode = code;
      this.StartBody();
   }
   public string IsBuilding() {
      this.Complete();
      return this.reason.r();
   }
   /// <summary>
   /// Returns early when reason.R(text) is true, skipping reason.W and StartBody.
   /// </summary>
   public void SetReason(string text) {
      if (this.reason.R( text)) {
         return;
      }

      this.reason.W( text);
      this.StartBody();
   }
   protected internal override void WriteBody(ByteBuffer2 output) {
      PgpPacketBase.WriteNumber( output, this.reasonCode, 1);
      PgpPacketBase.WriteString( output, this.reason.r());
   }
   protected internal override void OnComplete() {
      this.reasonCode = this.ReadBytes( 1);
      this.reason.j();
      this.CopyBodyToStream( this.reason, -1);
   }
   public override string ToString() {
      base.ToString();
      this.body.L("\r\n\t\t\tCode: ");
      this.body.f( this.GetReasonCode());
      this.body.L("\r\n\t\t\tReason: ");
      this.body.L(this.IsBuilding());
      return this.body.r();
   }
}

/// <summary>
/// Tag 31 body: an algorithm byte, a hash algorithm byte, then hash bytes. GetLength, IsCritical,
/// GetFingerprint and Reset return these parts in that order.
/// </summary>
internal sealed class IntendedRecipientSubpacket : PgpPacketBase {
   private int algorithm;
   private int hashAlgorithm;
   private ByteBuffer2 hash =  new ByteBuffer2();
   public IntendedRecipientSubpacket() {
      this.SetTagCritical( 31, false);
      this.algorithm = 0;
      this.hashAlgorithm = 0;
   }
   public int GetLength() {
      this.Complete();
      return this.algorithm;
   }
   public int IsCritical() {
      this.Complete();
      return this.hashAlgorithm;
   }
   public byte[] GetFingerprint() {
      this.Complete();
      return this.hash.m();
   }
   public int Reset() {
      this.Complete();
      return this.hash.C();
   }
   protected internal override void WriteBody(ByteBuffer2 output) {
      PgpPacketBase.WriteNumber( output, this.algorithm, 1);
      PgpPacketBase.WriteNumber( output, this.hashAlgorithm, 1);
      output.k(this.hash.m(), this.hash.C());
   }
   protected internal override void OnComplete() {
      this.algorithm = this.ReadBytes( 1);
      this.hashAlgorithm = this.ReadBytes( 1);
      this.hash.j();
      this.CopyBody( this.hash, -1);
   }
   public override string ToString() {
      base.ToString();
      this.body.L("\r\n\t\t\tPublic-key Algorithm: ");
      this.body.L(ArmorUtil.GetPublicKeyAlgorithmName(this.GetLength()));
      this.body.L("\r\n\t\t\tHash Algorithm: ");
      this.body.L(ArmorUtil.GetHashAlgorithmName(this.IsCritical()));
      this.body.L("\r\n\t\t\tHash: ");
      ArmorUtil.L(this.GetFingerprint(), this.Reset(), this.body);
      return this.body.r();
   }
}

/// <summary>
/// Tag 33 body: one version byte, then the fingerprint. SignaturePacket.SetIssuerFingerprint sets
/// both parts.
/// </summary>
internal sealed class IssuerFingerprintSubpacket : ValuePacket {
   private int version;
   private ByteBuffer2 fingerprint =  new ByteBuffer2();
   public IssuerFingerprintSubpacket() {
      this.ConfigureWithHeader( 33, 4, false);
      this.version = 4;
      this.indent = 3;
   }
   public void SetVersion(int value) {
      this.version = value;
      ((PgpPacketBase)this).StartBody();
   }
   public byte[] GetBool() {
      this.Complete();
      return this.fingerprint.m();
   }
   public int GetFingerprintLength() {
      this.Complete();
      return this.fingerprint.C();
   }
   public void AppendFingerprint(byte[] data, int length) {
      this.fingerprint.X( data, length);
      ((PgpPacketBase)this).StartBody();
   }
   protected internal override void WriteBody(ByteBuffer2 output) {
      // The version is masked to its low eight bits and written as one char through output.T.
      output.T( checked((char)(this.version & 255)));
      output.k(this.fingerprint.m(), this.fingerprint.C());
   }
   protected internal override void OnComplete() {
      this.version = this.ReadBytes( 1);
      this.fingerprint.j();
      this.CopyBody( this.fingerprint, -1);
   }
   public override string ToString() {
      base.ToString();
      this.body.L("\r\n\t\t\tVersion: ");
      this.body.f( this.version);
      this.body.L("\r\n\t\t\tIssuer Fingerprint: ");
      ArmorUtil.L( this.GetBool(), this.GetFingerprintLength(), this.body);
      return this.body.r();
   }
}

/// <summary>
/// Tag 11. ToString adds ", " and a symmetric algorithm name for each stored preference byte.
/// </summary>
internal sealed class PreferredSymmetricAlgorithmsSubpacket : ValuePacket {
   public PreferredSymmetricAlgorithmsSubpacket() {
      this.ConfigureWithHeader( 11, 4, false);
      this.indent = 3;
   }
   public override string ToString() {
      base.ToString();
      byte[] arr = this.StartBody();

      for (int i = 0; i < checked((int)this.GetBytes()); i = checked((int)(unchecked((long)i) + 1L))) {
         this.body.L(", ");
         this.body.L(ArmorUtil.GetSymmetricAlgorithmName( arr[i]));
      }

      return  this.body.r();
   }
}

/// <summary>
/// Tag 21. ToString adds ", " and a hash algorithm name for each stored preference byte.
/// </summary>
internal sealed class PreferredHashAlgorithmsSubpacket : ValuePacket {
   public PreferredHashAlgorithmsSubpacket() {
      this.ConfigureWithHeader( 21, 4, false);
      this.indent = 3;
   }
   public override string ToString() {
      base.ToString();
      byte[] arr = this.StartBody();

      for (int i = 0; i < checked((int)this.GetBytes()); i = checked((int)(unchecked((long)i) + 1L))) {
         this.body.L(", ");
         this.body.L(ArmorUtil.GetHashAlgorithmName( arr[i]));
      }

      return  this.body.r();
   }
}

/// <summary>
/// Tag 22. ToString adds ", " and a compression name for each stored preference byte.
/// </summary>
internal sealed class PreferredCompressionSubpacket : ValuePacket {
   public PreferredCompressionSubpacket() {
      this.ConfigureWithHeader( 22, 4, false);
      this.indent = 3;
   }
   public override string ToString() {
      base.ToString();
      byte[] arr = this.StartBody();

      for (int i = 0; i < checked((int)this.GetBytes()); i = checked((int)(unchecked((long)i) + 1L))) {
         this.body.L(", ");
         this.body.L(ArmorUtil.GetCompressionName( arr[i]));
      }

      return  this.body.r();
   }
}

/// <summary>
/// This class and the ones after it set only a tag, the second ConfigureWithHeader argument and
/// indent 3. Their reading and writing come from ValuePacket.
/// </summary>
internal sealed class SignatureCreationTimeSubpacket : ValuePacket {
   public SignatureCreationTimeSubpacket() {
      this.ConfigureWithHeader( 2, 2, false);
      this.indent = 3;
   }
}

internal sealed class SignatureExpirationSubpacket : ValuePacket {
   public SignatureExpirationSubpacket() {
      this.ConfigureWithHeader( 3, 6, false);
      this.indent = 3;
   }
}

internal sealed class ExportableSubpacket : ValuePacket {
   public ExportableSubpacket() {
      this.ConfigureWithHeader( 4, 5, false);
      this.indent = 3;
   }
}

internal sealed class IssuerKeyIdSubpacket : ValuePacket {
   public IssuerKeyIdSubpacket() {
      this.ConfigureWithHeader( 6, 1, false);
      this.indent = 3;
   }
}

internal sealed class RevocableSubpacket : ValuePacket {
   public RevocableSubpacket() {
      this.ConfigureWithHeader( 7, 5, false);
      this.indent = 3;
   }
}

internal sealed class KeyExpirationSubpacket : ValuePacket {
   public KeyExpirationSubpacket() {
      this.ConfigureWithHeader( 9, 6, false);
      this.indent = 3;
   }
}

internal sealed class PlaceholderSubpacket : ValuePacket {
   public PlaceholderSubpacket() {
      this.ConfigureWithHeader( 10, 4, false);
      this.indent = 3;
   }
}

internal sealed class EmbeddedSignatureSubpacket : ValuePacket {
   public EmbeddedSignatureSubpacket() {
      this.ConfigureWithHeader( 32, 4, false);
      this.indent = 3;
   }
}

internal sealed class IssuerSubpacket : ValuePacket {
   public IssuerSubpacket() {
      this.ConfigureWithHeader( 16, 3, false);
      this.indent = 3;
   }
}

internal sealed class KeyServerPreferencesSubpacket : ValuePacket {
   public KeyServerPreferencesSubpacket() {
      this.ConfigureWithHeader( 23, 4, false);
      this.indent = 3;
   }
}

internal sealed class PreferredKeyServerSubpacket : ValuePacket {
   public PreferredKeyServerSubpacket() {
      this.ConfigureWithHeader( 24, 1, false);
      this.indent = 3;
   }
}

internal sealed class PrimaryUserIdSubpacket : ValuePacket {
   public PrimaryUserIdSubpacket() {
      this.ConfigureWithHeader( 25, 5, false);
      this.indent = 3;
   }
}

internal sealed class PolicyUriSubpacket : ValuePacket {
   public PolicyUriSubpacket() {
      this.ConfigureWithHeader( 26, 1, false);
      this.indent = 3;
   }
}

internal sealed class KeyFlagsSubpacket : ValuePacket {
   public KeyFlagsSubpacket() {
      this.ConfigureWithHeader( 27, 4, false);
      this.indent = 3;
   }
}

internal sealed class SignersUserIdSubpacket : ValuePacket {
   public SignersUserIdSubpacket() {
      this.ConfigureWithHeader( 28, 1, false);
      this.indent = 3;
   }
}

internal sealed class FeaturesSubpacket : ValuePacket {
   public FeaturesSubpacket() {
      this.ConfigureWithHeader( 30, 4, false);
      this.indent = 3;
   }
}
}
