/*
 * Models two kinds of packet body: a public-key encrypted session key packet (tag 1) and a public
 * key packet (tag 6) with a subkey variant (tag 14). Each class parses its body in OnComplete and
 * serializes it in WriteBody. The session packet turns a session key and its symmetric algorithm
 * into one or two encrypted values using RSA, ElGamal, or an ECDH agreement followed by AES key
 * wrap; DecryptSessionKey reverses this and checks the embedded checksum. The public key packet
 * converts its algorithm-specific numbers to and from RSAParameters, DSAParameters,
 * ElGamalParameters or CurveKeyPair objects, and derives the fingerprint and key ID from them.
 * Setters call base.StartBody after storing a value.
 */
using System;
using System.Security.Cryptography;
namespace PgpPackets
{
	/// <summary>
	/// Inside this class, unqualified Complete() and StartBody() resolve to the accessors declared
	/// here, which return the symmetric algorithm and firstEncryptedValue.C(). They do not reach
	/// the base methods, which are only called with an explicit base. prefix.
	/// </summary>
	internal sealed class PublicKeyEncryptedSessionPacket : PgpPacketBase
	{
		/// <summary>
		/// Starts at 3, and OnComplete rejects any other parsed value with error 108, so version 3
		/// is the only value this class accepts when reading.
		/// </summary>
		private int version;
		private int publicKeyAlgorithm;
		private byte symmetricAlgorithm;
		private ByteBuffer2 keyId = new ByteBuffer2();
		private ByteBuffer2 firstEncryptedValue = new ByteBuffer2();
		private ByteBuffer2 secondEncryptedValue = new ByteBuffer2();
		/// <summary>
		/// Holds the plain session key: EncryptSessionKey reads it, and DecryptSessionKey replaces
		/// it only after the checksum matches.
		/// </summary>
		private ByteBuffer2 sessionKey = new ByteBuffer2();
		/// <summary>
		/// New packets default to tag 1, version 3, public-key algorithm 1 and symmetric algorithm
		/// 3 until the setters or OnComplete change them.
		/// </summary>
		public PublicKeyEncryptedSessionPacket()
		{
			SetTag(1);
			version = 3;
			publicKeyAlgorithm = 1;
			symmetricAlgorithm = 3;
		}
		/// <summary>
		/// Returns the version field, not the tag, after base.Complete has run.
		/// </summary>
		public int GetTag()
		{
			base.Complete();
			return version;
		}
		public byte[] IsReady()
		{
			base.Complete();
			return keyId.m();
		}
		/// <summary>
		/// keyId is stored, and base.StartBody called, only when keyId.e(data, length) is false;
		/// when it is true the call changes nothing.
		/// </summary>
		public void SetKeyId(byte[] data, int length)
		{
			if(!keyId.e(data, length))
			{
				keyId.X(data, length);
				base.StartBody();
			}
		}
		public int MarkIdle()
		{
			base.Complete();
			return publicKeyAlgorithm;
		}
		public void SetPublicKeyAlgorithm(int algorithm)
		{
			if(publicKeyAlgorithm != algorithm)
			{
				publicKeyAlgorithm = algorithm;
				base.StartBody();
			}
		}
		public byte[] ResetReadPos()
		{
			base.Complete();
			return firstEncryptedValue.m();
		}
		public int StartBody()
		{
			base.Complete();
			return firstEncryptedValue.C();
		}
		/// <summary>
		/// Unlike SetKeyId and SetSessionKey, the two encrypted-value setters store and call
		/// base.StartBody unconditionally.
		/// </summary>
		public void SetFirstEncryptedValue(byte[] data, int length)
		{
			firstEncryptedValue.X(data, length);
			base.StartBody();
		}
		public byte[] GetBytes()
		{
			base.Complete();
			return secondEncryptedValue.m();
		}
		public int GetSecondEncryptedValueLength()
		{
			base.Complete();
			return secondEncryptedValue.C();
		}
		public void SetSecondEncryptedValue(byte[] data, int length)
		{
			secondEncryptedValue.X(data, length);
			base.StartBody();
		}
		/// <summary>
		/// Skips base.Complete, unlike most getters here; DecryptSessionKey also overwrites
		/// symmetricAlgorithm directly from the first decrypted byte.
		/// </summary>
		public byte Complete()
		{
			return symmetricAlgorithm;
		}
		public void SetSymmetricAlgorithm(byte algorithm)
		{
			if(symmetricAlgorithm != algorithm)
			{
				symmetricAlgorithm = algorithm;
				base.StartBody();
			}
		}
		public byte[] IsCritical()
		{
			return sessionKey.m();
		}
		public int GetSessionKeyLength()
		{
			return sessionKey.C();
		}
		public void SetSessionKey(byte[] data, int length)
		{
			if(!sessionKey.e(data, length))
			{
				sessionKey.X(data, length);
				base.StartBody();
			}
		}
		/// <summary>
		/// Recovers the session key from the encrypted values by public-key algorithm: 16 uses
		/// ElGamal over both values, RSA uses only the first value, and 18 runs an ECDH agreement
		/// and AES unwrap through WrapSessionKey. The result is then split into its parts and
		/// checked. key must be the matching parameter type, otherwise error 508 is raised.
		/// </summary>
		public void DecryptSessionKey(object key, ByteBuffer2 fingerprint, ByteBuffer2 kdfParams)
		{
			ByteBuffer2 decrypted = new ByteBuffer2();
			if(MarkIdle() == 16)
			{
				// When ArmorUtil.i() is true, ElGamal is refused with error 109 before the key
				// type is even checked.
				if(ArmorUtil.i())
					throw new PgpException(109, "ElGamal is not a FIPS compliant algorithm.");
				if(!(key is ElGamalParameters))
					throw new PgpException(508, "Mismatch key and algorithm, should not happen!");
				AsymmetricCipher elGamal = (AsymmetricCipher)CryptoHelper.U("ElGamal");
				elGamal.H((ElGamalParameters)key);
				decrypted.e(elGamal.J(new byte[][] {
					ResetReadPos(), GetBytes() }));
			}
			else if(ArmorUtil.IsRsaAlgorithm(MarkIdle()))
			{
				if(!(key is RSAParameters))
					throw new PgpException(508, "Mismatch key and algorithm, should not happen!");
				RSA rsa = (RSA)CryptoHelper.U("RSA");
				rsa.ImportParameters((RSAParameters)key);
				// Passing false to RSACryptoServiceProvider.Decrypt selects PKCS#1 v1.5 padding
				// rather than OAEP; other RSA implementations go through DecryptValue instead.
				if((rsa is RSACryptoServiceProvider))
				{
					decrypted.e(((RSACryptoServiceProvider)rsa).Decrypt(ResetReadPos(), false));
				}
				else
				{
					decrypted.e(rsa.DecryptValue(ResetReadPos()));
				}
			}
			else if(MarkIdle() == 18)
			{
				if(!(key is CurveKeyPair))
					throw new PgpException(508, "Mismatch key and algorithm, should not happen!");
				// The recipient's private key plays the local role and the ephemeral key rebuilt
				// from the first value plays the remote role, which is the reverse of the roles
				// EncryptSessionKey uses.
				CurveKeyPair privateKey = (CurveKeyPair)key,ephemeralKey = new CurveKeyPair();
				ephemeralKey.AlgorithmId = privateKey.AlgorithmId;
				// The ephemeral point is decoded with ArmorUtil.EU for Ed25519-flagged keys and
				// with SplitSignature otherwise, matching how EncryptSessionKey encoded it.
				if(ephemeralKey.IsEd25519())
				{
					ephemeralKey.PublicKey = ArmorUtil.EU(ResetReadPos());
				}
				else
				{
					ephemeralKey.SplitSignature(ResetReadPos());
				}
				// The first value carries the sender's ephemeral public point; the second value is
				// passed without its leading length byte.
				byte[] wrappedKey = new byte[GetSecondEncryptedValueLength() - 1];
				// If GetSecondEncryptedValueLength() is 41, wrappedKey receives the 40 bytes that
				// follow the leading byte.
				Array.Copy(GetBytes(), 1, wrappedKey, 0, wrappedKey.Length);
				WrapSessionKey(decrypted, false, wrappedKey, privateKey, ephemeralKey, fingerprint, kdfParams);
			}
			else
				throw new PgpException(508, "Unsupported asymmetric algorithm, should not happen!");
			// At least three bytes are needed: one for the symmetric algorithm and two for the
			// checksum, leaving a possibly empty key.
			if(decrypted.C() < 3)
				throw new PgpException(508, "Invalid session key data, should not happen!");
			// symmetricAlgorithm is updated here, before the checksum test, so it keeps the
			// decrypted value even when error 130 is raised below.
			symmetricAlgorithm = decrypted.m()[0];
			ByteBuffer2 checksum = new ByteBuffer2(),key2 = new ByteBuffer2(),computedChecksum = new ByteBuffer2();
			// Layout example: 35 decrypted bytes give byte 0 as the algorithm, bytes 1 to 32 as
			// the 32-byte key, and bytes 33 and 34 as the checksum field.
			checksum.X(decrypted.LA(decrypted.C() - 2), 2);
			key2.X(decrypted.LA(1), decrypted.C() - 3);
			ArmorUtil.v(key2.m(), key2.C(), computedChecksum);
			// A mismatch between computedChecksum and the trailing two bytes raises error 130,
			// leaving sessionKey unchanged.
			if(!computedChecksum.e(checksum.m(), checksum.C()))
			{
				throw new PgpException(130, "Invalid public key session key.");
			}
			sessionKey.LP(key2);
		}
		/// <summary>
		/// Builds the plain block from the symmetric algorithm, the session key and ArmorUtil.v's
		/// bytes, which are the same three parts DecryptSessionKey separates. It then encrypts that
		/// block for the chosen public-key algorithm and stores the result in the first and second
		/// encrypted values.
		/// </summary>
		public void EncryptSessionKey(object key, ByteBuffer2 fingerprint, ByteBuffer2 kdfParams)
		{
			ByteBuffer2 plain = new ByteBuffer2();
			// Complete() here is this class's accessor, so the first plain byte is
			// symmetricAlgorithm.
			plain.j(Complete());
			plain.k(sessionKey.m(), sessionKey.C());
			ArmorUtil.v(sessionKey.m(), sessionKey.C(), plain);
			if(MarkIdle() == 16)
			{
				if(ArmorUtil.i())
					throw new PgpException(109, "ElGamal is not a FIPS compliant algorithm.");
				if(!(key is ElGamalParameters))
					throw new PgpException(508, "Mismatch key and algorithm, should not happen!");
				AsymmetricCipher elGamal = (AsymmetricCipher)CryptoHelper.U("ElGamal");
				elGamal.H((ElGamalParameters)key);
				// ElGamal yields two values, stored in the same order DecryptSessionKey passes
				// them back.
				byte[][] values = elGamal.U(plain.m());
				SetFirstEncryptedValue(values[0], values[0].Length);
				SetSecondEncryptedValue(values[1], values[1].Length);
			}
			else if(ArmorUtil.IsRsaAlgorithm(MarkIdle()))
			{
				if(!(key is RSAParameters))
					throw new PgpException(508, "Mismatch key and algorithm, should not happen!");
				RSA rsa = (RSA)CryptoHelper.U("RSA");
				rsa.ImportParameters((RSAParameters)key);
				ByteBuffer2 encrypted = new ByteBuffer2();
				if((rsa is RSACryptoServiceProvider))
				{
					// false again selects PKCS#1 v1.5 padding, so this stays symmetric with the
					// decryption branch.
					encrypted.e(((RSACryptoServiceProvider)rsa).Encrypt(plain.m(), false));
				}
				else
				{
					encrypted.e(rsa.EncryptValue(plain.m()));
				}
				SetFirstEncryptedValue(encrypted.m(), encrypted.C());
				// RSA has no second value; WriteBody writes only the first value for RSA.
				SetSecondEncryptedValue(ArmorConstants.EmptyBytes, 0);
			}
			else if(MarkIdle() == 18)
			{
				if(!(key is CurveKeyPair))
					throw new PgpException(508, "Mismatch key and algorithm, should not happen!");
				CurveKeyPair recipientKey = (CurveKeyPair)key;
				EcDhKeyAgreement agreement = (EcDhKeyAgreement)CryptoHelper.U("ECDH");
				ByteBuffer2 wrapped = new ByteBuffer2();
				// The ephemeral key pair comes from agreement.h(true) after agreement.y has been
				// given the recipient's curve, so both keys share one curve.
				agreement.y(recipientKey.AlgorithmId);
				CurveKeyPair ephemeralKey = agreement.h(true);
				// Here the ephemeral key is local and the recipient key is remote.
				// DecryptSessionKey swaps these roles, so both sides use the same key pair.
				WrapSessionKey(wrapped, true, plain.m(), ephemeralKey, recipientKey, fingerprint, kdfParams);
				byte[] point;
				if(ephemeralKey.IsEd25519())
				{
					point = ArmorUtil.EE(ephemeralKey.PublicKey);
				}
				else
				{
					point = ephemeralKey.EncodeSignature(false);
				}
				SetFirstEncryptedValue(point, point.Length);
				// plain is reused to build the second value: a size prefix written with
				// WriteNumber(..., 1), then the wrapped bytes. This is the leading byte that
				// OnComplete keeps and that DecryptSessionKey skips.
				plain.j();
				PgpPacketBase.WriteNumber(plain, wrapped.C(), 1);
				plain.k(wrapped.m(), wrapped.C());
				SetSecondEncryptedValue(plain.m(), plain.C());
			}
			else
				throw new PgpException(508, "Unsupported asymmetric algorithm, should not happen!");
		}

	/// <summary>
	/// Writes version, key ID, and algorithm, then the encrypted values in the per-algorithm form
	/// that OnComplete reads back.
	/// </summary>
	protected internal override void WriteBody(ByteBuffer2 output)
		{
			PgpPacketBase.WriteNumber(output, version, 1);
			PgpPacketBase.WriteFingerprint(output, keyId.m(), keyId.C());
			PgpPacketBase.WriteNumber(output, publicKeyAlgorithm, 1);
			// Error 113 is raised whenever the first value is empty, whatever the algorithm.
			if(firstEncryptedValue.C() <= 0)
				throw new PgpException(113, ArmorUtil.GetErrorMessage(113));
			if(ArmorUtil.IsRsaAlgorithm(publicKeyAlgorithm))
			{
				PgpPacketBase.WriteMpiPadded(output, firstEncryptedValue.m(), firstEncryptedValue.C());
			}
			else if(publicKeyAlgorithm == 16)
			{
				PgpPacketBase.WriteMpiPadded(output, firstEncryptedValue.m(), firstEncryptedValue.C());
				PgpPacketBase.WriteMpiPadded(output, secondEncryptedValue.m(), secondEncryptedValue.C());
			}
			else if(publicKeyAlgorithm == 18)
			{
				PgpPacketBase.WriteMpiPadded(output, firstEncryptedValue.m(), firstEncryptedValue.C());
				// For algorithm 18 the second value is written raw, because it already starts with
				// its own size byte.
				output.k(secondEncryptedValue.m(), secondEncryptedValue.C());
			}
			else
			{
				ByteBuffer2 message = new ByteBuffer2();
				message.W("Unsupport public-key algorithms: ");
				message.L(ArmorUtil.GetPublicKeyAlgorithmName(publicKeyAlgorithm));
				throw new PgpException(109, message.r());
			}
		}
	/// <summary>
	/// Parses the body written by WriteBody. For algorithms other than RSA, 16 and 18, no encrypted
	/// values are read and no error is raised.
	/// </summary>
	protected internal override void OnComplete()
		{
			version = ReadBytes(1);
			if(version != 3)
				throw new PgpException(108, "Unsupport version of Public-Key Encrypted Session Key Packet.");
			keyId.j();
			ReadFingerprint(keyId);
			publicKeyAlgorithm = ReadBytes(1);
			firstEncryptedValue.j();
			secondEncryptedValue.j();
			if(ArmorUtil.IsRsaAlgorithm(publicKeyAlgorithm))
			{
				ReadMpi(firstEncryptedValue);
			}
			else if(publicKeyAlgorithm == 16)
			{
				ReadMpi(firstEncryptedValue);
				ReadMpi(secondEncryptedValue);
			}
			else if(publicKeyAlgorithm == 18)
			{
				ReadMpi(firstEncryptedValue);
				// The single byte read here is the length of the wrapped key that follows; it is
				// kept as the first byte of the second value.
				int wrappedLength = ReadBytes(1);
				secondEncryptedValue.T((char)wrappedLength);
				// CopyBody reads wrappedLength more bytes after the stored size byte;
				// DecryptSessionKey later drops that first byte.
				CopyBody(secondEncryptedValue, wrappedLength);
			}
		}
		/// <summary>
		/// The text is built in body; the result of base.ToString() is not used here. Only RSA and
		/// algorithm 16 get their fields printed, and any other algorithm gets the unsupported
		/// line.
		/// </summary>
		public override string ToString()
		{
			base.ToString();
			body.L("\r\n\tVersion: ");
			body.f(GetTag());
			body.L("\r\n\tKeyId: ");
			ArmorUtil.L(IsReady(), 8, body);
			body.L("\r\n\tPublic-key algorithm: ");
			body.L(ArmorUtil.GetPublicKeyAlgorithmName(MarkIdle()));
			body.L("\r\n\tSymmetric algorithm: ");
			body.L(ArmorUtil.GetSymmetricAlgorithmName(Complete()));
			if(ArmorUtil.IsRsaAlgorithm(MarkIdle()))
			{
				body.L("\r\n\tField1: ");
				ArmorUtil.L(ResetReadPos(), StartBody(), body);
			}
			else if(MarkIdle() == 16)
			{
				body.L("\r\n\tField1: ");
				ArmorUtil.L(ResetReadPos(), StartBody(), body);
				body.L("\r\n\tField2: ");
				ArmorUtil.L(GetBytes(), GetSecondEncryptedValueLength(), body);
			}
			else
				body.L("\r\nUnsupported public-key algorithm!!!");
			return body.r();
		}

		/// <summary>
		/// Runs the ECDH agreement between localKey and remoteKey to obtain kek, then AES-wraps
		/// (wrap true) or unwraps (wrap false) data with it and stores the outcome in output.
		/// Failures raise error 123 when wrapping and 130 when unwrapping.
		/// </summary>
		public static void WrapSessionKey(ByteBuffer2 output, bool wrap, byte[] data, CurveKeyPair localKey, CurveKeyPair remoteKey, ByteBuffer2 fingerprint, ByteBuffer2 kdfParams)
		{
			ByteBuffer2 buffer = new ByteBuffer2();
			// Bytes 2 and 3 of kdfParams select the hash and the symmetric algorithm. Only
			// symmetric values 7, 8 and 9 and hash values 8, 9 and 10 pass the checks below.
			int dataLength = data.Length,errorCode = wrap ? 123 : 130,hashAlgorithm = kdfParams.Lv(2),symAlgorithm = kdfParams.Lv(3);
			if(!(symAlgorithm == 7 || symAlgorithm == 8 || symAlgorithm == 9))
			{
				throw new PgpException(errorCode, "Unsupported KDF symmetric algorithm.");
			}
			if(!(hashAlgorithm == 8 || hashAlgorithm == 9 || hashAlgorithm == 10))
			{
				throw new PgpException(errorCode, "Unsupported KDF Hash algorithm.");
			}
			// The curve OID, the single algorithm byte 18, kdfParams, the fixed sender string and
			// the fingerprint are all passed to agreement.l together with the hash name.
			byte[] oid = ArmorUtil.GetEccAlgorithmOid(remoteKey.AlgorithmId);
			PgpPacketBase.WriteLengthPrefixed(buffer, oid);
			byte[] algorithmId = new byte[] { 18 }, senderId = StringUtil.Dt("Anonymous Sender    ");
			string hashName = ArmorUtil.GetHashAlgorithmName(hashAlgorithm);
			ByteBuffer2 kek = new ByteBuffer2();
			EcDhKeyAgreement agreement = (EcDhKeyAgreement)CryptoHelper.U("ECDH");
			agreement.J(localKey);
			kek.e(agreement.l(remoteKey, hashName, buffer.m(), algorithmId, kdfParams.m(), senderId, fingerprint.m()));
			kek.LY(ArmorUtil.GetSymmetricKeySize(symAlgorithm) / 8);
			if(wrap)
			{
				// Padding is always 1 to 8 bytes, each holding the pad count: a 35-byte input gets
				// five bytes of 5 (40 total), while a 40-byte input gets eight bytes of 8 (48
				// total).
				int padding = 8 - dataLength % 8;
				buffer.X(data, dataLength);
				for(int i = 0;i < padding;i++)
				{
					buffer.T((char)padding);
				}
				data = buffer.m();
				dataLength = buffer.C();
			}
			AesKeyWrap keyWrap = new AesKeyWrap();
			ByteBuffer2 result = new ByteBuffer2();
			try
			{
				if(wrap)
				{
					result.e(keyWrap.o(kek.m(), data, 0, dataLength));
				}
				else
					result.e(keyWrap.B(kek.m(), data, 0, dataLength));
			}
			catch(System.Exception)
			{
				buffer.j();
				buffer.A("Failed to %s AES cipher", new object[] { wrap ? "wrap" : "unwrap" });
				throw new PgpException(errorCode, buffer.r());
			}
			int resultLength = result.C();
			if(!wrap)
			{
				// The unwrapped length must exceed 8, and its last byte must be at most 16 and no
				// larger than the length; otherwise error 508 is raised.
				if(!(resultLength > 8 && result.Lv(resultLength - 1) <= 16 && !(result.Lv(resultLength - 1) > resultLength)))
				{
					throw new PgpException(508, "Invalid padded session key, should not happen!");
				}
				// Strips the padding named by the last byte: 40 bytes ending in 5 keep their first
				// 35.
				resultLength -= result.Lv(resultLength - 1);
			}
			output.X(result.m(), resultLength);
		}
	}
	/// <summary>
	/// This class declares its own SetTag, StartBody, IsReady, IsSubpacket, IsBuilding and
	/// GetLength, which return or set key fields. The base versions are reached only through base.
	/// or a cast.
	/// </summary>
	internal class PublicKeyPacket : PgpPacketBase
	{
		private int version;
		private long creationTime;
		private int expirationDays;
		protected internal byte algorithm;
		/// <summary>
		/// -1 means no curve is set; GetKeyBitLength uses this to choose between a curve-based size
		/// and a number-based size.
		/// </summary>
		protected internal int curveId;
		private ByteBuffer2 fingerprint = new ByteBuffer2();
		protected internal ByteBuffer2 modulus = new ByteBuffer2();
		protected internal ByteBuffer2 exponent = new ByteBuffer2();
		protected internal ByteBuffer2 primeP = new ByteBuffer2();
		protected internal ByteBuffer2 primeQ = new ByteBuffer2();
		protected internal ByteBuffer2 generatorG = new ByteBuffer2();
		protected internal ByteBuffer2 publicValueY = new ByteBuffer2();
		protected internal ByteBuffer2 ecPoint = new ByteBuffer2();
		/// <summary>
		/// Filled only by OnComplete for algorithm 18; no setter exists.
		/// </summary>
		protected internal ByteBuffer2 kdfParameters = new ByteBuffer2();
		/// <summary>
		/// New packets default to tag 6, version 4, algorithm 1, zero expiration days and no curve.
		/// </summary>
		public PublicKeyPacket()
		{
			base.SetTag(6);
			version = 4;
			creationTime = ArmorUtil.A();
			algorithm = 1;
			expirationDays = 0;
			curveId = -1;
		}
		public int GetLength()
		{
			Complete();
			return version;
		}
		/// <summary>
		/// Sets the version, not the tag, and validates it through ValidateVersion before storing
		/// it. Versions 3 and below also call SetNewFormat(false).
		/// </summary>
		public void SetTag(int newVersion)
		{
			if(version != newVersion)
			{
				ValidateVersion(newVersion);
				version = newVersion;
				if(version <= 3)
					SetNewFormat(false);
				base.StartBody();
			}
		}
		public long GetCreationTime()
		{
			Complete();
			return creationTime;
		}
		public int MarkBodyReady()
		{
			Complete();
			return expirationDays;
		}
		public void SetExpirationDays(int days)
		{
			if(expirationDays != days)
			{
				expirationDays = days;
				base.StartBody();
			}
		}
		public byte StartBody()
		{
			Complete();
			return algorithm;
		}
		public void SetAlgorithm(byte value)
		{
			if(algorithm != value)
			{
				algorithm = value;
				base.StartBody();
			}
		}
		/// <summary>
		/// Curve keys report CurveKeyPair.KeySizeFor(curveId) * 8. Otherwise leading zero bytes of
		/// the modulus (or of primeP when there is no modulus) are skipped. For example, a
		/// number.C() of 257 with one zero byte first gives 256 * 8 = 2048. With no numbers at all,
		/// the result is 0.
		/// </summary>
		public int GetKeyBitLength()
		{
			Complete();
			if(curveId != -1)
				return CurveKeyPair.KeySizeFor(curveId) * 8;
			else if(modulus.C() > 0 || primeP.C() > 0)
			{
				ByteBuffer2 number = modulus.C() > 0 ? modulus : primeP;
				int offset = 0;
				while(number.m()[offset] == 0)
				{
					offset++;
				}
				return (number.C() - offset) * 8;
			}
			else
				return 0;
		}
		public byte[] IsReady()
		{
			Complete();
			return modulus.m();
		}
		public int IsSubpacket()
		{
			Complete();
			return modulus.C();
		}
		public void SetModulus(byte[] data, int length)
		{
			modulus.X(data, length);
			base.StartBody();
		}
		public byte[] GetExponent()
		{
			Complete();
			return exponent.m();
		}
		public int IsBuilding()
		{
			Complete();
			return exponent.C();
		}
		public void SetExponent(byte[] data, int length)
		{
			exponent.X(data, length);
			base.StartBody();
		}
		public byte[] GetPrimeP()
		{
			Complete();
			return primeP.m();
		}
		public int GetPrimePLength()
		{
			Complete();
			return primeP.C();
		}
		public void SetPrimeP(byte[] data, int length)
		{
			primeP.X(data, length);
			base.StartBody();
		}
		public byte[] GetPrimeQ()
		{
			Complete();
			return primeQ.m();
		}
		public int GetPrimeQLength()
		{
			Complete();
			return primeQ.C();
		}
		public void SetPrimeQ(byte[] data, int length)
		{
			primeQ.X(data, length);
			base.StartBody();
		}
		public byte[] GetGeneratorG()
		{
			Complete();
			return generatorG.m();
		}
		public int GetGeneratorGLength()
		{
			Complete();
			return generatorG.C();
		}
		public void SetGeneratorG(byte[] data, int length)
		{
			generatorG.X(data, length);
			base.StartBody();
		}
		public byte[] GetPublicValueY()
		{
			Complete();
			return publicValueY.m();
		}
		public int GetPublicValueYLength()
		{
			Complete();
			return publicValueY.C();
		}
		public void SetPublicValueY(byte[] data, int length)
		{
			publicValueY.X(data, length);
			base.StartBody();
		}
		public int GetCurveId()
		{
			Complete();
			return curveId;
		}
		public void SetCurveId(int id)
		{
			curveId = id;
			base.StartBody();
		}
		public byte[] GetEcPoint()
		{
			Complete();
			return ecPoint.m();
		}
		public int GetEcPointLength()
		{
			Complete();
			return ecPoint.C();
		}
		public void SetEcPoint(byte[] data, int length)
		{
			ecPoint.X(data, length);
			base.StartBody();
		}
		public byte[] GetKdfParameters()
		{
			Complete();
			return kdfParameters.m();
		}
		public int GetKdfParametersLength()
		{
			Complete();
			return kdfParameters.C();
		}
		/// <summary>
		/// Virtual, and used as the body length in the version 4 fingerprint prefix and hash input.
		/// </summary>
		public virtual int GetBodyLength()
		{
			return base.GetLength();
		}
		/// <summary>
		/// Converts the stored fields into the key object the algorithm needs: RSAParameters for 1
		/// to 3, DSAParameters for 17, ElGamalParameters for 16, and CurveKeyPair for 18, 19 and
		/// 22. Any other algorithm raises error 109. The version is validated first.
		/// </summary>
		public object GetPublicKey()
		{
			ValidateVersion(GetLength());
			switch(StartBody())
			{
				case 1:
				case 2:
				case 3:
					return new RSAParameters
					{
						Modulus = IsReady(),
						Exponent = GetExponent()
					};
				case 17:
					return new DSAParameters
					{
						Y = GetPublicValueY(),
						P = GetPrimeP(),
						G = GetGeneratorG(),
						Q = GetPrimeQ()
					};
				case 16:
				{
					ElGamalParameters elGamal = new ElGamalParameters();
					elGamal.t = GetPrimeP();
					elGamal.h = GetGeneratorG();
					elGamal.o = GetPublicValueY();
					return elGamal;
				}
				case 18:
				case 19:
				case 22:
				{
					CurveKeyPair curveKey = new CurveKeyPair();
					curveKey.AlgorithmId = GetCurveId();
					// Curve25519-family points are decoded with ArmorUtil.EU, and other curves
					// with SplitSignature.
					if(curveKey.IsCurve25519Family())
					{
						curveKey.PublicKey = ArmorUtil.EU(GetEcPoint());
					}
					else
					{
						curveKey.SplitSignature(GetEcPoint());
					}
					return curveKey;
				}
				default:
				{
					ByteBuffer2 message = new ByteBuffer2();
					message.W("Unsupport public-key algorithms: ");
					message.L(ArmorUtil.GetPublicKeyAlgorithmName(StartBody()));
					throw new PgpException(109, message.r());
				}
			}
		}
		/// <summary>
		/// The reverse of GetPublicKey: it stores the key's numbers and then sets the matching
		/// algorithm. Each RSA key is stored as algorithm 1, whichever of 1 to 3 was set before.
		/// </summary>
		public virtual void SetPublicKey(object key)
		{
			if(key is RSAParameters)
			{
				RSAParameters rsa = (RSAParameters)key;
				// Leading zero bytes are stripped one at a time, so a 257-byte modulus starting
				// with 0 is stored as 256 bytes.
				while(rsa.Modulus[0] == 0)
				{
					byte[] trimmed = new byte[rsa.Modulus.Length - 1];
					HashtableHelper.U(rsa.Modulus, 1, trimmed, 0, trimmed.Length);
					rsa.Modulus = trimmed;
				}
				SetModulus(rsa.Modulus, rsa.Modulus.Length);
				SetExponent(rsa.Exponent, rsa.Exponent.Length);
				SetAlgorithm(1);
			}
			else if(key is DSAParameters)
			{
				DSAParameters dsa = (DSAParameters)key;
				SetPublicValueY(dsa.Y, dsa.Y.Length);
				SetPrimeP(dsa.P, dsa.P.Length);
				SetGeneratorG(dsa.G, dsa.G.Length);
				SetPrimeQ(dsa.Q, dsa.Q.Length);
				SetAlgorithm(17);
			}
			else if(key is ElGamalParameters)
			{
				ElGamalParameters elGamal = (ElGamalParameters)key;
				SetPrimeP(elGamal.t, elGamal.t.Length);
				SetGeneratorG(elGamal.h, elGamal.h.Length);
				SetPublicValueY(elGamal.o, elGamal.o.Length);
				SetAlgorithm(16);
			}
			else if(key is CurveKeyPair)
			{
				CurveKeyPair curveKey = (CurveKeyPair)key;
				// For X-curve or Ed25519 keys only the EC point is set, with algorithm 18 for
				// Ed25519 and 22 otherwise. Other curves also set curveId and use algorithm 19.
				if(curveKey.IsXCurve() || curveKey.IsEd25519())
				{
					byte[] point = ArmorUtil.EE(curveKey.PublicKey);
					SetEcPoint(point, point.Length);
					SetAlgorithm((byte)(curveKey.IsEd25519() ? 18 : 22));
				}
				else
				{
					SetCurveId(curveKey.AlgorithmId);
					byte[] point = curveKey.EncodeSignature(false);
					SetEcPoint(point, point.Length);
					SetAlgorithm(19);
				}
			}
			else
			{
				ByteBuffer2 message = new ByteBuffer2();
				message.W("Unsupport public-key algorithms: ");
				message.L(ArmorUtil.GetPublicKeyAlgorithmName(StartBody()));
				throw new PgpException(109, message.r());
			}
		}
		/// <summary>
		/// Version 4 takes the key ID from the fingerprint via fp.LW(fp.C() - 8), while versions 2
		/// and 3 take it from modulus.LA(modulus.C() - 8). Both pass 8 as the count to output.
		/// </summary>
		public void WriteKeyId(ByteBuffer2 output)
		{
			ValidateVersion(GetLength());
			if(GetLength() == 4)
			{
				ByteBuffer2 fp = new ByteBuffer2();
				WriteFingerPrint(fp);
				fp.LW(fp.C() - 8);
				output.k(fp.m(), 8);
			}
			else
			{
				Complete();
				output.k(modulus.LA(modulus.C() - 8), 8);
			}
		}
		public void WriteFingerPrint(ByteBuffer2 output)
		{
			ValidateVersion(GetLength());
			// The cached fingerprint is reused only when it is non-empty and base.IsBuilding() is
			// false; otherwise it is recomputed and stored again.
			if(!(fingerprint.C() > 0 && !base.IsBuilding()))
			{
				ByteBuffer2 data = new ByteBuffer2();
				if(GetLength() == 4)
				{
					// For version 4, the byte 153 and a two-byte body length come before the body
					// bytes in the hash input.
					data.j(153);
					PgpPacketBase.WriteNumber(data, GetBodyLength(), 2);
				}
				HashAlgorithm hash = ArmorUtil.o(GetLength() == 4 ? 2 : 1);
				try
				{
					if(GetLength() == 4)
					{
						data.k(GetBytes(), GetBodyLength());
					}
					else if(GetLength() == 2 || GetLength() == 3)
					{
						// Versions 2 and 3 hash the modulus followed by the exponent.
						data.k(IsReady(), IsSubpacket());
						data.k(GetExponent(), IsBuilding());
					}
					ArmorUtil.h(hash, data.m(), data.C());
					ArmorUtil.C(hash, fingerprint);
				}
				catch(CryptographicException ex)
				{
					throw new PgpException(ex);
				}
			}
			output.X(fingerprint.m(), fingerprint.C());
		}
		/// <summary>
		/// Only versions 2, 3 and 4 pass; anything else raises error 108.
		/// </summary>
		private void ValidateVersion(int value)
		{
			if(!(value == 2 || value == 3 || value == 4))
			{
				ByteBuffer2 message = new ByteBuffer2();
				message.W("Do not support version ");
				message.f(value);
				message.L(" public key or public-subkey packet");
				throw new PgpException(108, message.r());
			}
		}
		/// <summary>
		/// Fields are written in the order OnComplete reads them, except that the expiration days
		/// are written only for version 3.
		/// </summary>
		protected internal override void WriteBody(ByteBuffer2 output)
		{
			ValidateVersion(version);
			PgpPacketBase.WriteNumber(output, version, 1);
			PgpPacketBase.WriteTimestamp(output, creationTime);
			if(version == 3)
			{
				PgpPacketBase.WriteNumber(output, expirationDays, 2);
			}
			PgpPacketBase.WriteNumber(output, (int)algorithm, 1);
			switch(algorithm)
			{
				case 1:
				case 2:
				case 3:
					PgpPacketBase.WriteMpiPadded(output, modulus.m(), modulus.C());
					PgpPacketBase.WriteMpiPadded(output, exponent.m(), exponent.C());
					break;
				case 17:
					PgpPacketBase.WriteMpiPadded(output, primeP.m(), primeP.C());
					PgpPacketBase.WriteMpiPadded(output, primeQ.m(), primeQ.C());
					PgpPacketBase.WriteMpiPadded(output, generatorG.m(), generatorG.C());
					PgpPacketBase.WriteMpiPadded(output, publicValueY.m(), publicValueY.C());
					break;
				case 16:
					PgpPacketBase.WriteMpiPadded(output, primeP.m(), primeP.C());
					PgpPacketBase.WriteMpiPadded(output, generatorG.m(), generatorG.C());
					PgpPacketBase.WriteMpiPadded(output, publicValueY.m(), publicValueY.C());
					break;
				case 18:
				case 19:
				case 22:
					byte[] oid = ArmorUtil.GetEccAlgorithmOid(GetCurveId());
					PgpPacketBase.WriteLengthPrefixed(output, oid);
					PgpPacketBase.WriteMpiPadded(output,ecPoint.m(),ecPoint.C());
					// Algorithm 18 appends a fixed four-byte block that starts with 3; OnComplete
					// requires kdfParameters.C() to be 4 when reading it back.
					if(algorithm == 18)
					{
						byte[] kdf = new byte[4];
						kdf[0] = 3;
						kdf[1] = 1;
						kdf[2] = 8;
						kdf[3] = 9;
						output.k(kdf, 4);
					}
					break;
				default:
					ByteBuffer2 message = new ByteBuffer2();
					message.L("Unsupport public-key algorithms: ");
					message.L(ArmorUtil.GetPublicKeyAlgorithmName(algorithm));
					throw new PgpException(109, message.r());
			}
		}
	/// <summary>
	/// Reads the version, creation time and algorithm, then the algorithm's numbers in wire order:
	/// RSA n and e, DSA p, q, g, y, and ElGamal p, g, y. Curve algorithms read an OID and a point.
	/// Unlisted algorithms read nothing further.
	/// </summary>
	protected internal override void OnComplete()
		{
			
			version = ReadBytes(1);
			ValidateVersion(version);
			creationTime = ReadTimestamp();
			if(version == 2 || version == 3)
			{
				// Versions 2 and 3 carry a two-byte expiration day count, which version 4 bodies
				// omit.
				expirationDays = ReadBytes(2);
			}
			algorithm = (byte)ReadBytes(1);
			switch(algorithm)
			{
				case 1:
				case 2:
				case 3:
					modulus.j();
					exponent.j();
					ReadMpi(modulus);
					ReadMpi(exponent);
					break;
				case 17:
					primeP.j();
					primeQ.j();
					generatorG.j();
					publicValueY.j();
					ReadMpi(primeP);
					ReadMpi(primeQ);
					ReadMpi(generatorG);
					ReadMpi(publicValueY);
					break;
				case 16:
					primeP.j();
					generatorG.j();
					publicValueY.j();
					ReadMpi(primeP);
					ReadMpi(generatorG);
					ReadMpi(publicValueY);
					break;
				case 18:
				case 19:
				case 22:
					ByteBuffer2 oid = new ByteBuffer2();
					ecPoint.j();
					ReadLengthPrefixed(oid);
					ReadMpi(ecPoint);
					// The curve is identified by mapping the parsed OID through
					// ArmorUtil.GetEccAlgorithmId.
					curveId = ArmorUtil.GetEccAlgorithmId(oid.m());
					if(algorithm == 18)
					{
						// The size byte is kept as the first element of kdfParameters, followed by
						// the copied bytes.
						int kdfLength = ReadBytes(1);
						kdfParameters.j();
						kdfParameters.T((char)kdfLength);
						CopyBody(kdfParameters, kdfLength);
						if(kdfParameters.C() != 4)
						{
							throw new PgpException(145, "Invalid KDF parameters.");
						}
					}
					break;
				// Algorithms 20 and 21 are accepted, but no key fields are read for them.
				case 20:
					break;
				case 21:
					break;
			}
		}
		/// <summary>
		/// Prints the key ID and fingerprint (both computed), the version, the creation time, the
		/// expiry for versions 2 and 3, and the algorithm's numbers.
		/// </summary>
		public override string ToString()
		{
			base.ToString();
			body.L("\r\n\tKeyId: ");
			ByteBuffer2 buffer = new ByteBuffer2();
			WriteKeyId(buffer);
			ArmorUtil.L(buffer.m(), buffer.C(), body);
			body.L("\r\n\tFingerPrint: ");
			buffer.j();
			WriteFingerPrint(buffer);
			ArmorUtil.L(buffer.m(), buffer.C(), body);
			body.L("\r\n\tVersion: ");
			body.f(GetLength());
			body.L("\r\n\tCreated Time: ");
			ArmorUtil.C(GetCreationTime(), "dd-MMM-yyyy HH:mm:ss", body);
			if(GetLength() == 2 || GetLength() == 3)
			{
				body.L("\r\n\tExpire Days: ");
				body.f(MarkBodyReady());
			}
			body.L("\r\n\tAlgorithm: ");
			body.L(ArmorUtil.GetPublicKeyAlgorithmName(StartBody()));
			switch(StartBody())
			{
				case 1:
				case 2:
				case 3:
					body.L("\r\n\tn: ");
					ArmorUtil.L(IsReady(), IsSubpacket(), body);
					body.L("\r\n\te: ");
					ArmorUtil.L(GetExponent(), IsBuilding(), body);
					break;
				case 17:
					body.L("\r\n\tp: ");
					ArmorUtil.L(GetPrimeP(), GetPrimePLength(), body);
					body.L("\r\n\tq: ");
					ArmorUtil.L(GetPrimeQ(), GetPrimeQLength(), body);
					body.L("\r\n\tg: ");
					ArmorUtil.L(GetGeneratorG(), GetGeneratorGLength(), body);
					body.L("\r\n\ty: ");
					ArmorUtil.L(GetPublicValueY(), GetPublicValueYLength(), body);
					break;
				case 16:
					body.L("\r\n\tp: ");
					ArmorUtil.L(GetPrimeP(), GetPrimePLength(), body);
					body.L("\r\n\tg: ");
					ArmorUtil.L(GetGeneratorG(), GetGeneratorGLength(), body);
					body.L("\r\n\ty: ");
					ArmorUtil.L(GetPublicValueY(), GetPublicValueYLength(), body);
					break;
				case 18:
				case 19:
				case 22:
					body.L("\r\n\tCurve name: ");
					body.L(ArmorUtil.GetCurveName(GetCurveId()));
					body.L("\r\n\tEC point: ");
					ArmorUtil.L(GetEcPoint(), GetEcPointLength(), body);
					break;
				default:
					body.L("\r\n\tUnsupported public-key algorithm!!!");
					break;
			}
		return body.r();
		}
	}
	internal sealed class PublicSubkeyPacket : PublicKeyPacket
	{
		/// <summary>
		/// The cast selects PgpPacketBase.SetTag, because PublicKeyPacket.SetTag only hides it.
		/// Without the cast, SetTag(14) would be treated as a version and fail ValidateVersion with
		/// error 108.
		/// </summary>
		public PublicSubkeyPacket()
		{
			((PgpPacketBase)this).SetTag(14);
		}
	}
}
