/*
 * Static helpers for an OpenPGP packet library, shared by the rest of the code. They map numeric
 * algorithm, curve, packet and subpacket ids to names and back, and build hash, symmetric and
 * asymmetric primitives through CryptoHelper, with optional FIPS limits. They also lay out
 * DSA/ECDSA/EdDSA signature bytes and handle armor text lines, file paths and checksums. All state
 * is static and process-wide: FIPS flags, a product name and lazily filled default preference
 * lists, all set up in the static constructor. The Parse* methods and the Get*Name tables use one
 * numbering, so the ids they produce feed straight into the Create*, Select* and Validate*
 * methods.
 */
namespace PgpPackets {
  using System;

internal sealed partial class ArmorUtil
{
	/// <summary>
	/// Platform path separator from FileHandle; AppendDirectory adds it when a directory has
	/// neither a trailing backslash nor a trailing slash.
	/// </summary>
	private static char separatorChar;
	/// <summary>
	/// User ID pattern: a name with no parentheses or angle brackets, then an optional
	/// whitespace-led "(comment)", then an optional whitespace-led "&lt;local@domain&gt;" with
	/// exactly one @.
	/// </summary>
	private static KeyCacheType userIdPattern;
	/// <summary>
	/// When true, or on UWP, CreateSymmetricAlgorithm builds the AES ids through
	/// CryptoHelper.CreateSymmetricCng instead of CreateSymmetric.
	/// </summary>
	private static bool nonFipsAllowed;
	/// <summary>
	/// Product name text, set in the static constructor and replaceable through SetProductName.
	/// </summary>
	private static ByteBuffer2 productName;
	/// <summary>
	/// These three buffers start empty and are filled from AlgorithmTables on the first Get* call
	/// that finds them empty.
	/// </summary>
	private static ByteBuffer2 symmetricDefaults;
	private static ByteBuffer2 hashDefaults;
	private static ByteBuffer2 compressionDefaults;
	/// <summary>
	/// When true, CreateHashAlgorithm, CreateSymmetricAlgorithm and the ElGamal branch of
	/// GenerateKeyPair throw for ids outside their allowed sets.
	/// </summary>
	private static bool fipsMode;
	/// <summary>
	/// Public and writable; TrimBuffer keeps twice this many trailing bytes, so the default of 4
	/// keeps 8.
	/// </summary>
	public static int BufferTrimFactor;
	/// <summary>
	/// Public 256-entry table filled once in the static constructor; because it is a shared array,
	/// a write to any entry is seen by every caller.
	/// </summary>
	public static int[] Crc24Table;
	/// <summary>
	/// Runs once before the first use of any member, so every buffer exists before the product name
	/// is written into productName at the end.
	/// </summary>
	static ArmorUtil()
	{
		separatorChar = FileHandle.GetSeparatorChar();
		userIdPattern = new KeyCacheType("^([^\\(\\)<>]{1,})(\\s+\\([^\\(\\)]+\\))?(\\s+<[^<>@]+@[^<>@]+>)?$");
		nonFipsAllowed = false;
		productName = new ByteBuffer2();
		symmetricDefaults = new ByteBuffer2();
		hashDefaults = new ByteBuffer2();
		compressionDefaults = new ByteBuffer2();
		fipsMode = false;
		BufferTrimFactor = 4;
		Crc24Table = new int[]
		{
			0, 8801531, 9098509, 825846, 9692897, 1419802, 1651692, 10452759, 10584377, 2608578, 2839604, 11344079, 3303384, 11807523, 12104405, 4128302,
			12930697, 4391538, 5217156, 13227903, 5679208, 13690003, 14450021, 5910942, 6606768, 14844747, 15604413, 6837830, 16197969, 7431594, 8256604, 16494759,
			840169, 9084178, 8783076, 18463, 10434312, 1670131, 1434117, 9678590, 11358416, 2825259, 2590173, 10602790, 4109873, 12122826, 11821884, 3289031,
			13213536, 5231515, 4409965, 12912278, 5929345, 14431610, 13675660, 5693559, 6823513, 15618722, 14863188, 6588335, 16513208, 8238147, 7417269, 16212302,
			1680338, 10481449, 9664223, 1391140, 9061683, 788936, 36926, 8838341, 12067563, 4091408, 3340262, 11844381, 2868234, 11372785, 10555655, 2579964,
			14478683, 5939616, 5650518, 13661357, 5180346, 13190977, 12967607, 4428364, 8219746, 16457881, 16234863, 7468436, 15633027, 6866552, 6578062, 14816117,
			1405499, 9649856, 10463030, 1698765, 8819930, 55329, 803287, 9047340, 11858690, 3325945, 4072975, 12086004, 2561507, 10574104, 11387118, 2853909,
			13647026, 5664841, 5958079, 14460228, 4446803, 12949160, 13176670, 5194661, 7454091, 16249200, 16476294, 8201341, 14834538, 6559633, 6852199, 15647388,
			3360676, 11864927, 12161705, 4185682, 10527045, 2551230, 2782280, 11286707, 9619101, 1346150, 1577872, 10379115, 73852, 8875143, 9172337, 899466,
			16124205, 7357910, 8182816, 16421083, 6680524, 14918455, 15678145, 6911546, 5736468, 13747439, 14507289, 5968354, 12873461, 4334094, 5159928, 13170435,
			4167245, 12180150, 11879232, 3346363, 11301036, 2767959, 2532769, 10545498, 10360692, 1596303, 1360505, 9604738, 913813, 9157998, 8856728, 92259,
			16439492, 8164415, 7343561, 16138546, 6897189, 15692510, 14936872, 6662099, 5986813, 14488838, 13733104, 5750795, 13156124, 5174247, 4352529, 12855018,
			2810998, 11315341, 10498427, 2522496, 12124823, 4148844, 3397530, 11901793, 9135439, 862644, 110658, 8912057, 1606574, 10407765, 9590435, 1317464,
			15706879, 6940164, 6651890, 14889737, 8145950, 16384229, 16161043, 7394792, 5123014, 13133629, 12910283, 4370992, 14535975, 5997020, 5707818, 13718737,
			2504095, 10516836, 11329682, 2796649, 11916158, 3383173, 4130419, 12143240, 8893606, 129117, 876971, 9121104, 1331783, 9576124, 10389322, 1625009,
			14908182, 6633453, 6925851, 15721184, 7380471, 16175372, 16402682, 8127489, 4389423, 12891860, 13119266, 5137369, 13704398, 5722165, 6015427, 14517560
		};
		productName.Set("BribeNex OpenPGP 2020");
	}
	public static string GetProductName()
	{
		return productName.GetString();
	}
	public static void SetProductName(string val)
	{
		productName.Set(val);
	}
	/// <summary>
	/// Lazy default: while the buffer is empty, the first 8 entries of the AlgorithmTables array
	/// are loaded, so a caller-supplied list set through AppendSymmetricDefaults takes precedence.
	/// </summary>
	public static byte[] GetSymmetricDefaults()
	{
		if (symmetricDefaults.GetLength() <= 0)
		{
			symmetricDefaults.SetBytes(AlgorithmTables.PreferredHashes, 8);
		}
		return symmetricDefaults.GetBytes();
	}
	/// <summary>
	/// Calls the getter first so that the count reflects the lazily loaded default, not an empty
	/// buffer.
	/// </summary>
	public static int CountSymmetricDefaults()
	{
		ArmorUtil.GetSymmetricDefaults();
		return symmetricDefaults.GetLength();
	}
	/// <summary>
	/// Writes into the shared buffer; once it is non-empty, GetSymmetricDefaults no longer loads
	/// its default list.
	/// </summary>
	public static void AppendSymmetricDefaults(byte[] buffer, int length)
	{
		symmetricDefaults.SetBytes(buffer, length);
	}
	/// <summary>
	/// Same lazy scheme as the symmetric list, loading the first 7 entries of the AlgorithmTables
	/// array.
	/// </summary>
	public static byte[] GetHashDefaults()
	{
		if (hashDefaults.GetLength() <= 0)
		{
			hashDefaults.SetBytes(AlgorithmTables.PreferredCiphers, 7);
		}
		return hashDefaults.GetBytes();
	}
	public static int CountHashDefaults()
	{
		ArmorUtil.GetHashDefaults();
		return hashDefaults.GetLength();
	}
	public static void AppendHashDefaults(byte[] buffer, int length)
	{
		hashDefaults.SetBytes(buffer, length);
	}
	/// <summary>
	/// Same lazy scheme, loading the first 4 entries of the AlgorithmTables array.
	/// </summary>
	public static byte[] GetCompressionDefaults()
	{
		if (compressionDefaults.GetLength() <= 0)
		{
			compressionDefaults.SetBytes(AlgorithmTables.PreferredCompressions, 4);
		}
		return compressionDefaults.GetBytes();
	}
	public static int CountCompressionDefaults()
	{
		ArmorUtil.GetCompressionDefaults();
		return compressionDefaults.GetLength();
	}
	public static void AppendCompressionDefaults(byte[] buffer, int length)
	{
		compressionDefaults.SetBytes(buffer, length);
	}
	public static bool IsFipsMode()
	{
		return ArmorUtil.fipsMode;
	}
	public static void SetFipsMode(bool val)
	{
		ArmorUtil.fipsMode = val;
	}
	public static bool IsNonFipsAllowed()
	{
		return ArmorUtil.nonFipsAllowed;
	}
	public static void SetNonFipsAllowed(bool val)
	{
		ArmorUtil.nonFipsAllowed = val;
	}
	/// <summary>
	/// Keeps only the last BufferTrimFactor*2 bytes. With the default factor, a 20-byte buffer
	/// loses its first 12 bytes; a buffer of 8 bytes or fewer is left unchanged.
	/// </summary>
	public static void TrimBuffer(ByteBuffer2 byteStream)
	{
		int num = ArmorUtil.BufferTrimFactor * 2;
		if (byteStream.GetLength() > num)
		{
			byteStream.RemoveFromStart(byteStream.GetLength() - num);
		}
	}
	/// <summary>
	/// Multiplies in long, then casts to uint, which keeps only the low 32 bits in an unchecked
	/// context. For example, 2 days gives 172800 and a negative input wraps.
	/// </summary>
	public static uint DaysToSeconds(int days)
	{
		return (uint)((long)days * 86400L);
	}
	/// <summary>
	/// Rounds up to whole days: 86400 s gives 1, 90000 s gives 1 + 1 = 2, and 0 gives 0.
	/// </summary>
	public static int SecondsToDays(uint seconds)
	{
		uint num = seconds / 86400u;
		int num2;
		if (seconds % 86400u == 0u)
		{
			num2 = 0;
		}
		else
		{
			num2 = 1;
		}
		return (int)num + num2;
	}
	public static void HashBlock(System.Security.Cryptography.HashAlgorithm hashAlgorithm, byte[] data, int length)
	{
		ArmorUtil.HashBlockRange(hashAlgorithm, data, 0, length);
	}
	/// <summary>
	/// Here length is an end index, not a count: bytes start..length-1 are fed to the hash. For
	/// example, start 4 and length 10 hash 6 bytes. Nothing happens on a null hash, null data or
	/// length &lt;= start.
	/// </summary>
	public static void HashBlockRange(System.Security.Cryptography.HashAlgorithm hashAlgorithm, byte[] data, int start, int length)
	{
		if (!(hashAlgorithm == null | data == null | length <= start))
		{
			// TransformBlock needs an output buffer; the copy written here is never read.
			byte[] array = new byte[length - start];
			hashAlgorithm.TransformBlock(data, start, length - start, array, 0);
		}
	}
	/// <summary>
	/// Finalizes the hash, so a sequence of HashBlock calls must end with this call before the
	/// digest is read. Null data is treated as empty input, and a null hash is ignored.
	/// </summary>
	public static void FinishHash(System.Security.Cryptography.HashAlgorithm hashAlgorithm, byte[] data, int length)
	{
		if (hashAlgorithm == null)
		{
			return;
		}
		if (data == null)
		{
			data = ClientConstants.EmptyBytes;
			length = 0;
		}
		hashAlgorithm.TransformFinalBlock(data, 0, length);
	}
	/// <summary>
	/// Appends the digest that CryptoHelper.GetHashValue returns for the algorithm, so FinishHash
	/// should have run first.
	/// </summary>
	public static void AppendHashValue(System.Security.Cryptography.HashAlgorithm hashAlgorithm, ByteBuffer2 hash)
	{
		hash.AppendBytes(CryptoHelper.GetHashValue(hashAlgorithm));
	}
	/// <summary>
	/// In FIPS mode only ids 2, 8, 9, 10 and 11 (SHA1, SHA256, SHA384, SHA512, SHA224 in
	/// GetHashAlgorithmName) pass. The name from GetHashAlgorithmName is then given to
	/// CryptoHelper.CreateHash, and any CryptographicException is wrapped in a PgpException.
	/// </summary>
	public static System.Security.Cryptography.HashAlgorithm CreateHashAlgorithm(int hashAlgorithm)
	{
		if (ArmorUtil.fipsMode && hashAlgorithm != 2 && hashAlgorithm != 8 && hashAlgorithm != 9 && hashAlgorithm != 10 && hashAlgorithm != 11)
		{
			ByteBuffer2 message = new ByteBuffer2();
			message.Set(ArmorUtil.GetHashAlgorithmName(hashAlgorithm));
			message.Append(" is not a FIPS compliant algorithm.");
			throw new PgpException(126, message.GetString());
		}
		try
		{
			return CryptoHelper.CreateHash(ArmorUtil.GetHashAlgorithmName(hashAlgorithm));
		}
		catch (System.Security.Cryptography.CryptographicException innerException)
		{
			throw new PgpException(innerException);
		}
	}
	/// <summary>
	/// Returns the result of Clone() for the five known hash wrapper types. Any exception,
	/// including the one raised for an unknown type, leaves this method as a PgpException.
	/// </summary>
	public static System.Security.Cryptography.HashAlgorithm ConvertToHashAlgorithm(System.Security.Cryptography.HashAlgorithm algorithm)
	{
		try
		{
			if (algorithm is CustomHash)
			{
				return (System.Security.Cryptography.HashAlgorithm)((CustomHash)(object)algorithm).Clone();
			}
			if (algorithm is DefaultHash)
			{
				return (System.Security.Cryptography.HashAlgorithm)((DefaultHash)(object)algorithm).Clone();
			}
			if (algorithm is ExtendedHash)
			{
				return (System.Security.Cryptography.HashAlgorithm)((ExtendedHash)(object)algorithm).Clone();
			}
			if (algorithm is AlternateHash)
			{
				return (System.Security.Cryptography.HashAlgorithm)((AlternateHash)(object)algorithm).Clone();
			}
			if (algorithm is LegacyHash)
			{
				return (System.Security.Cryptography.HashAlgorithm)((LegacyHash)(object)algorithm).Clone();
			}
			throw new PgpException(126, "Cannot create hash algorithm.");
		}
		catch (System.Exception innerException)
		{
			throw new PgpException(innerException);
		}
	}
	/// <summary>
	/// Assembles one signature byte string from the two components publicKeyData and signatureData.
	/// RSA and other keys use the plain concatenation. For DSA and non-X curves the buffer is
	/// rebuilt so that each half is left-padded with '\0' to a fixed width. ElGamal is refused.
	/// </summary>
	public static bool VerifySignature(object publicKey, byte[] publicKeyData, int publicKeyDataLength, byte[] signatureData, int signatureDataLength, byte[] hash, int hashLength, string padding)
	{
		ByteBuffer2 signature = new ByteBuffer2();
		signature.AppendBytes(publicKeyData, publicKeyDataLength);
		signature.AppendBytes(signatureData, signatureDataLength);
		if (publicKey is ElGamalParameters)
		{
			throw new PgpException(134, "Could not create asymmetric algorithm: \"ElGamal\" signature not supported.");
		}
		if (publicKey is System.Security.Cryptography.DSAParameters)
		{
			System.Security.Cryptography.DSAParameters dSAParameters = (System.Security.Cryptography.DSAParameters)publicKey;
			// The hash must be at least as long as Q; a longer hash is cut to its first Q bytes.
			// For example, a 20-byte Q with a 32-byte hash uses 20 bytes, and hashLength becomes
			// 20.
			if (dSAParameters.Q.Length > hashLength)
			{
				throw new PgpException(120, "Incorrect hash size for DSA.  Requires a " + dSAParameters.Q.Length * 8 + " bit or larger hash.");
			}
			if (dSAParameters.Q.Length < hashLength)
			{
				hashLength = dSAParameters.Q.Length;
				hash = StringUtil.SubArray(hash, 0, hashLength);
			}
			// With hashLength 20, a 19-byte first part gets one '\0' before it, and the second
			// part is padded until the total reaches 40.
			signature.Clear();
			while (publicKeyDataLength + signature.GetLength() < hashLength)
			{
				signature.AppendChar('\0');
			}
			signature.AppendBytes(publicKeyData, publicKeyDataLength);
			while (signatureDataLength + signature.GetLength() < hashLength * 2)
			{
				signature.AppendChar('\0');
			}
			signature.AppendBytes(signatureData, signatureDataLength);
		}
		else
		{
			if (publicKey is CurveKeyPair)
			{
				CurveKeyPair keyPair = (CurveKeyPair)publicKey;
				// GetEccKeyBits throws for ids outside 0–3. For id 1 it gives 384 bits, so a hash
				// shorter than 48 bytes is rejected. Unlike CreateSignature, the hash is not
				// shortened here.
				int num = ArmorUtil.GetEccKeyBits(keyPair.AlgorithmId) / 8;
				if (num > hashLength)
				{
					throw new PgpException(120, "Incorrect hash size for ECDSA.  Requires a " + num * 8 + " bit or larger hash.");
				}
				signature.Clear();
				// Pad width comes from the key pair's own size, not from the hash length, giving
				// two fixed-width halves of GetKeySize() bytes each.
				int sizeInBytes = keyPair.GetKeySize();
				while (publicKeyDataLength + signature.GetLength() < sizeInBytes)
				{
					signature.AppendChar('\0');
				}
				signature.AppendBytes(publicKeyData, publicKeyDataLength);
				while (signatureDataLength + signature.GetLength() < sizeInBytes * 2)
				{
					signature.AppendChar('\0');
				}
				signature.AppendBytes(signatureData, signatureDataLength);
				// X curves are checked with VerifyEdDsa and no padding string, using the padded
				// buffer and the full hash.
				if (keyPair.IsXCurve())
				{
					return CryptoHelper.VerifyEdDsa(publicKey, signature.GetBytes(), hash, "");
				}
			}
		}
		// RSA, DSA and non-X curve keys all end here. Only RSA reaches it with the original
		// unpadded concatenation.
		return CryptoHelper.Verify(publicKey, signature.GetBytes(), hash, padding);
	}
	/// <summary>
	/// Signs a precomputed hash and appends the result to encoded. The DSA and ECC length rules
	/// match VerifySignature, so both sides truncate the hash the same way. ElGamal is refused, and
	/// unknown key objects go to CryptoHelper.Sign.
	/// </summary>
	public static void CreateSignature(object privateKey, byte[] hash, int hashLength, string padding, ByteBuffer2 encoded)
	{
		if (privateKey is ElGamalParameters)
		{
			throw new PgpException(134, "Could not create asymmetric algorithm: \"ElGamal\" signature not supported.");
		}
		if (privateKey is System.Security.Cryptography.DSAParameters)
		{
			System.Security.Cryptography.DSAParameters dSAParameters = (System.Security.Cryptography.DSAParameters)privateKey;
			if (dSAParameters.Q.Length > hashLength)
			{
				ByteBuffer2 message = new ByteBuffer2();
				message.Set("Incorrect hash size for DSA.  Requires a ");
				message.AppendInt(dSAParameters.Q.Length * 8);
				message.Append(" bit or larger hash.");
				throw new PgpException(120, message.GetString());
			}
			if (dSAParameters.Q.Length < hashLength)
			{
				hash = StringUtil.SubArray(hash, 0, dSAParameters.Q.Length);
				hashLength = dSAParameters.Q.Length;
			}
		}
		else
		{
			if (privateKey is CurveKeyPair)
			{
				CurveKeyPair keyPair = (CurveKeyPair)privateKey;
				int num = ArmorUtil.GetEccKeyBits(keyPair.AlgorithmId) / 8;
				if (num > hashLength)
				{
					ByteBuffer2 message2 = new ByteBuffer2();
					message2.AppendFormat("Incorrect hash size for ECDSA.  Requires a %d bit or larger hash.", new object[] { num * 8 });
					throw new PgpException(120, message2.GetString());
				}
				// Non-X curves use only the leftmost num bytes of a longer hash; X curves keep the
				// whole hash and return early through SignEdDsa.
				if (!keyPair.IsXCurve() && num < hashLength)
				{
					hash = StringUtil.SubArray(hash, 0, num);
					hashLength = num;
				}
				if (keyPair.IsXCurve())
				{
					encoded.AppendBytes(CryptoHelper.SignEdDsa(privateKey, hash, ""));
					return;
				}
			}
		}
		encoded.AppendBytes(CryptoHelper.Sign(privateKey, hash, padding));
	}
	/// <summary>
	/// For DSA, ECDSA and EdDSA keys it makes sure the digest has at least keyLength bits. It keeps
	/// the requested hash if that is enough, otherwise it takes the first long-enough hash in the
	/// order SHA1, SHA224, SHA256, SHA384, SHA512. Other key types, or no match, return the request
	/// unchanged.
	/// </summary>
	public static byte SelectHashAlgorithm(string algorithm, int keyLength, byte hashAlgorithm)
	{
		byte b = 1;
		try
		{
			// An unparsable name leaves b at 1 (RSA), so no hash substitution happens.
			b = ArmorUtil.ParsePublicKeyAlgorithm(algorithm);
		}
		catch (PgpException)
		{
		}
		if (b == 17 || b == 19 || b == 22)
		{
			if (ArmorUtil.GetHashDigestBits(hashAlgorithm) >= keyLength)
			{
				return hashAlgorithm;
			}
			// For example, keyLength 256 with SHA1 requested: 160 and 224 bits are too short, and
			// 256 >= 256 returns 8. An unknown requested id makes GetHashDigestBits throw before
			// this point.
			if (ArmorUtil.GetHashDigestBits(2) >= keyLength)
			{
				return 2;
			}
			if (ArmorUtil.GetHashDigestBits(11) >= keyLength)
			{
				return 11;
			}
			if (ArmorUtil.GetHashDigestBits(8) >= keyLength)
			{
				return 8;
			}
			if (ArmorUtil.GetHashDigestBits(9) >= keyLength)
			{
				return 9;
			}
			if (ArmorUtil.GetHashDigestBits(10) >= keyLength)
			{
				return 10;
			}
		}
		return hashAlgorithm;
	}
	/// <summary>
	/// In FIPS mode only ids 7, 8, 9 (AES) and 2 (TripleDES) pass. The key size is then set from
	/// GetSymmetricKeySize, so id 9 gets 256 bits.
	/// </summary>
	public static System.Security.Cryptography.SymmetricAlgorithm CreateSymmetricAlgorithm(int symmetricAlgorithm)
	{
		if (ArmorUtil.fipsMode && symmetricAlgorithm != 7 && symmetricAlgorithm != 8 && symmetricAlgorithm != 9 && symmetricAlgorithm != 2)
		{
			ByteBuffer2 message = new ByteBuffer2();
			message.Set(ArmorUtil.GetSymmetricAlgorithmName(symmetricAlgorithm));
			message.Append(" is not a FIPS compliant algorithm.");
			throw new PgpException(125, message.GetString());
		}
		try
		{
			System.Security.Cryptography.SymmetricAlgorithm symmetricAlgorithm2;
			bool flag;
			// flag selects CreateSymmetric. The CNG factory is used only for AES ids, and only
			// when nonFipsAllowed or IsUwp holds; in every other case the generic factory is used.
			if (nonFipsAllowed || ClientConstants.IsUwp)
			{
				flag = symmetricAlgorithm != 7 && symmetricAlgorithm != 8 && symmetricAlgorithm != 9;
			}
			else
			{
				flag = true;
			}
			if (!flag)
			{
				symmetricAlgorithm2 = CryptoHelper.CreateSymmetricCng(ArmorUtil.GetSymmetricAlgorithmName(symmetricAlgorithm), 4);
			}
			else
			{
				symmetricAlgorithm2 = CryptoHelper.CreateSymmetric(ArmorUtil.GetSymmetricAlgorithmName(symmetricAlgorithm));
			}
			// An id missing from GetSymmetricKeySize yields 0 here, which is passed on to
			// CryptoHelper.SetKeySize unchanged.
			CryptoHelper.SetKeySize(symmetricAlgorithm2, ArmorUtil.GetSymmetricKeySize(symmetricAlgorithm));
			return symmetricAlgorithm2;
		}
		catch (System.Security.Cryptography.CryptographicException innerException)
		{
			throw new PgpException(innerException);
		}
	}
	public static void SetCipherMode(System.Security.Cryptography.SymmetricAlgorithm algorithm, System.Security.Cryptography.CipherMode cipherMode)
	{
		CryptoHelper.SetCipherMode(algorithm, cipherMode);
	}
	public static void SetPaddingMode(System.Security.Cryptography.SymmetricAlgorithm algorithm, System.Security.Cryptography.PaddingMode paddingMode)
	{
		CryptoHelper.SetPaddingMode(algorithm, paddingMode);
	}
	public static void SetInitializationVector(System.Security.Cryptography.SymmetricAlgorithm algorithm, byte[] iv, int blockSize)
	{
		CryptoHelper.SetIV(algorithm, iv);
	}
	public static void SetSymmetricKey(System.Security.Cryptography.SymmetricAlgorithm algorithm, byte[] key, int keyLength)
	{
		CryptoHelper.SetKey(algorithm, key);
	}
	public static int GetBlockSize(System.Security.Cryptography.SymmetricAlgorithm algorithm)
	{
		return CryptoHelper.GetBlockSize(algorithm);
	}
	/// <summary>
	/// Returns a boxed RSAParameters or DSAParameters, an ElGamalParameters or a CurveKeyPair.
	/// VerifySignature and CreateSignature later tell these apart with type tests. RSA covers ids
	/// 1–3; unsupported ids throw 109.
	/// </summary>
	public static object GenerateKeyPair(int publicKeyAlgorithm, int keyLength, int oidIndex)
	{
		object result = null;
		if (ArmorUtil.IsRsaAlgorithm(publicKeyAlgorithm))
		{
			System.Security.Cryptography.RSA rSA = (System.Security.Cryptography.RSA)CryptoHelper.CreateAsymmetric("RSA");
			rSA.KeySize = keyLength;
			// Passing true exports the private components as well, so the returned object is a
			// full key pair.
			System.Security.Cryptography.RSAParameters rSAParameters = rSA.ExportParameters(true);
			result = rSAParameters;
		}
		else
		{
			if (publicKeyAlgorithm == 17)
			{
				DsaBase dsa = (DsaBase)CryptoHelper.CreateAsymmetric("DSA");
				dsa.KeySize = keyLength;
				System.Security.Cryptography.DSAParameters dSAParameters = dsa.ExportParameters(true);
				result = dSAParameters;
			}
			else
			{
				if (publicKeyAlgorithm == 16)
				{
					// ElGamal is refused in FIPS mode before any key work is done.
					if (ArmorUtil.fipsMode)
					{
						throw new PgpException(109, "ElGamal is not a FIPS compliant algorithm.");
					}
					AsymmetricCipher elGamal = (AsymmetricCipher)CryptoHelper.CreateAsymmetric("ElGamal");
					elGamal.KeySize = keyLength;
					ElGamalParameters elGamalParameters = elGamal.ExportParameters(true);
					result = elGamalParameters;
				}
				else
				{
					if (publicKeyAlgorithm == 19 || publicKeyAlgorithm == 22 || publicKeyAlgorithm == 18)
					{
						// For the curve algorithms keyLength is not used, and oidIndex alone
						// selects the curve. The key is made by CurveKeyPair (the CNG engine
						// CngEcDsaAlgorithm.cs is not part of this build).
						CurveKeyPair privateKey = CurveKeyPair.CreateKeyPair(oidIndex);
						result = privateKey;
					}
					else
					{
						ByteBuffer2 message = new ByteBuffer2();
						message.Set("Unsupported public key algorithm: ");
						message.AppendInt(publicKeyAlgorithm);
						message.Append(".");
						throw new PgpException(109, message.GetString());
					}
				}
			}
		}
		return result;
	}
	public static byte[] GetPublicKeyBytes(BigNumber value)
	{
		return CryptoHelper.ToBytes(value);
	}
	public static void AppendEncodedInt(ByteBuffer2 objID, int index)
	{
		objID.AppendBytes(CryptoHelper.GetCurveOid(index));
	}
	/// <summary>
	/// Requires the 64 (0x40) lead byte and returns the rest, so a 33-byte input yields 32 bytes.
	/// Any other lead byte throws 109, and an empty array fails on the index.
	/// </summary>
	public static byte[] StripEdDsaPrefix(byte[] encoded)
	{
		if (encoded[0] != 64)
		{
			throw new PgpException(109, "Unsupported EdDSA point format.");
		}
		return StringUtil.SubArray(encoded, 1, encoded.Length - 1);
	}
	/// <summary>
	/// Inverse of StripEdDsaPrefix: returns a new array one byte longer, with 64 (0x40) in front.
	/// </summary>
	public static byte[] AddEdDsaPrefix(byte[] point)
	{
		byte[] array = new byte[point.Length + 1];
		array[0] = 64;
		ArrayUtil.Copy(point, 0, array, 1, point.Length);
		return array;
	}
	public static long GetCurrentTimestamp()
	{
		return ArmorUtil.ToTimestamp(DateFormatter.Now());
	}
	/// <summary>
	/// Sums the first length bytes modulo 65536 and appends the sum big-endian. For example, 0xFF
	/// and 0x02 sum to 257 and give 0x01 0x01. A null buffer appends 0x00 0x00.
	/// </summary>
	public static void AppendChecksum16(byte[] buffer, int length, ByteBuffer2 checksum)
	{
		int num = 0;
		for (int i = 0; buffer != null && i < length; i++)
		{
			num += ((int)buffer[i] & 255);
			num %= 65536;
		}
		checksum.AppendByte((byte)((num & 65280) >> 8));
		checksum.AppendByte((byte)(num & 255));
	}
	public static bool IsValidUserId(string data)
	{
		return userIdPattern.IsMatch(data);
	}
	/// <summary>
	/// FromTimestamp and ToTimestamp convert between the library's timestamp units and DateTime
	/// ticks through TimeUtils.
	/// </summary>
	private static DateFormatter FromTimestamp(long timestamp)
	{
		return new DateFormatter(new System.DateTime(TimeUtils.ToDateTimeTicks(timestamp)));
	}
	private static long ToTimestamp(DateFormatter dateTime)
	{
		return TimeUtils.FromDateTimeTicks(dateTime.ToDateTime().Ticks);
	}
	public static int SafeLength(byte[] array)
	{
		return (array == null) ? 0 : array.Length;
	}
	/// <summary>
	/// True when bit 7 of the byte is clear.
	/// </summary>
	public static bool IsSingleOctetLength(byte tag)
	{
		return ((int)tag & 128) == 0;
	}
	/// <summary>
	/// Reads the tag field of an OpenPGP packet header: with bit 6 set (new format) it is the low 6
	/// bits, so 0xC2 gives 2; otherwise (old format) it is bits 5–2, so 0x88 gives 2.
	/// </summary>
	public static int GetPacketTagLength(byte tag)
	{
		bool flag = ArmorUtil.IsBitSet(tag, 6);
		if (flag)
		{
			return (int)tag & 63;
		}
		return ((int)tag & 60) >> 2;
	}
	/// <summary>
	/// Only keyFile is examined: the result is true for a null, empty or URI-form keyFile.
	/// </summary>
	public static bool IsNullOrUri(string keyFile, string signature, string armorHeaders)
	{
		return ArmorUtil.IsNullOrEmpty(keyFile) || ArmorUtil.IsUriString(keyFile);
	}
	/// <summary>
	/// Resolves the path to use: with no keyFile it uses signature; with a URI keyFile it uses
	/// signature when signature is absolute, otherwise keyFile joined with signature; in any other
	/// case it uses keyFile itself.
	/// </summary>
	public static void AppendFilePath(string keyFile, string signature, ByteBuffer2 formattedKeyFile)
	{
		if (ArmorUtil.IsNullOrEmpty(keyFile))
		{
			formattedKeyFile.Set(signature);
		}
		else
		{
			if (ArmorUtil.IsUriString(keyFile))
			{
				if (ArmorUtil.IsAbsolutePath(signature))
				{
					formattedKeyFile.Set(signature);
				}
				else
				{
					ArmorUtil.AppendFilePathComponent(keyFile, signature, formattedKeyFile);
				}
			}
			else
			{
				formattedKeyFile.Set(keyFile);
			}
		}
	}
	/// <summary>
	/// Treats a leading backslash or slash, or a colon at index 1 as in "C:", as absolute. An empty
	/// string is not absolute.
	/// </summary>
	public static bool IsAbsolutePath(string data)
	{
		ByteBuffer2 path = new ByteBuffer2();
		path.Set(data);
		if (path.GetLength() == 0)
		{
			return false;
		}
		if (path.StartsWith("\\") || path.StartsWith("/"))
		{
			return true;
		}
		return path.IndexOf(':') == 1;
	}
	public static bool IsUriString(string data)
	{
		return new FileHandle(data).IsUri();
	}
	public static bool IsUncPath(string data)
	{
		return new FileHandle(data).IsUnc();
	}
	public static void DeleteFileIfExists(string file)
	{
		if (System.IO.File.Exists(file))
		{
			System.IO.File.Delete(file);
		}
	}
	/// <summary>
	/// Copies keyFile and adds separatorChar unless it already ends in "\" or "/"; an empty keyFile
	/// stays empty.
	/// </summary>
	public static void AppendDirectory(string keyFile, ByteBuffer2 formattedKeyFile)
	{
		formattedKeyFile.Set(keyFile);
		if (formattedKeyFile.GetLength() == 0)
		{
			return;
		}
		if (!formattedKeyFile.EndsWith("\\") && !formattedKeyFile.EndsWith("/"))
		{
			formattedKeyFile.AppendChar(separatorChar);
		}
	}
	/// <summary>
	/// Clears the output, then writes the directory with a trailing separator followed by keyFile,
	/// so "dir" and "a.asc" become "dir" + separatorChar + "a.asc".
	/// </summary>
	public static void AppendFilePathComponent(string data, string keyFile, ByteBuffer2 formattedKeyFile)
	{
		formattedKeyFile.Clear();
		ArmorUtil.AppendDirectory(data, formattedKeyFile);
		formattedKeyFile.Append(keyFile);
	}
	/// <summary>
	/// Appends the whole file to outputStream in 4096-byte reads until Read returns 0 or less. A
	/// read IOException becomes PgpException 115, and bytes already appended stay in the buffer.
	/// </summary>
	public static void ReadKeyFile(string keyFile, ByteBuffer2 outputStream)
	{
		int num = 0;
		byte[] array = new byte[4096];
		FileDataSource source = null;
		try
		{
			source = new FileDataSource(keyFile);
			while ((num = source.Read(array)) > 0)
			{
				outputStream.AppendBytes(array, num);
			}
		}
		catch (System.IO.IOException ex)
		{
			throw new PgpException(115, "Read key file error: " + PgpException.GetMessage(ex));
		}
		finally
		{
			// Close errors are swallowed so that they never replace the read result or the earlier
			// exception.
			if (source != null)
			{
				try
				{
					source.Close();
				}
				catch (System.IO.IOException)
				{
				}
			}
		}
	}
	public static int GetStringLength(string data)
	{
		if (ArmorUtil.IsNullOrEmpty(data))
		{
			return 0;
		}
		return data.Length;
	}
	/// <summary>
	/// Removes only CR and LF from both ends, one character at a time; spaces and tabs are kept.
	/// </summary>
	public static void TrimLineEnds(ByteBuffer2 value)
	{
		while (value.StartsWith("\r") || value.StartsWith("\n"))
		{
			value.RemoveFromStart(1);
		}
		while (value.EndsWith("\r") || value.EndsWith("\n"))
		{
			value.SetSubstring(0, value.GetLength() - 1);
		}
	}
	/// <summary>
	/// Converts every bare LF into CRLF while copying, so "a\nb\r\nc" becomes "a\r\nb\r\nc". A lone
	/// CR is copied as it is.
	/// </summary>
	public static void AppendArmorLines(byte[] bytes, int length, ByteBuffer2 value)
	{
		for (int num = 0; num < length; num++)
		{
			char c = (char)bytes[num];
			if (c == '\n' && (num == 0 || bytes[num - 1] != 13))
			{
				value.AppendChar('\r');
			}
			value.AppendChar(c);
		}
	}
	/// <summary>
	/// Runs SplitIntoLines with trim on and no carry buffer, so trailing spaces and tabs are
	/// removed from every line, including the last.
	/// </summary>
	public static void WrapTextLines(ByteBuffer2 value, ByteBuffer2 output)
	{
		ArmorUtil.SplitIntoLines(value.GetBytes(), value.GetLength(), true, output, null);
	}
	/// <summary>
	/// Copies text line by line, dropping trailing spaces and tabs before each CR or LF and
	/// emitting each break character. formattedHeaders, when given, holds a partial line carried
	/// between calls: it is put in front of this buffer, and it receives any unfinished tail when
	/// trim is off.
	/// </summary>
	public static void SplitIntoLines(byte[] buffer, int length, bool trim, ByteBuffer2 output, ByteBuffer2 formattedHeaders)
	{
		int num = 0;
		int num2 = 0;
		byte[] array = null;
		// The carried text goes first, so the line it began is finished by the first break in
		// buffer.
		if (formattedHeaders != null && formattedHeaders.GetLength() > 0)
		{
			array = new byte[length];
			ArrayUtil.Copy(buffer, 0, array, 0, length);
			length += formattedHeaders.GetLength();
			buffer = new byte[length];
			ArrayUtil.Copy(formattedHeaders.GetBytes(), 0, buffer, 0, formattedHeaders.GetLength());
			ArrayUtil.Copy(array, 0, buffer, formattedHeaders.GetLength(), array.Length);
		}
		for (int i = 0; i < length; i++)
		{
			char c = (char)buffer[i];
			if (c == '\r' || c == '\n')
			{
				// num marks the start of the current line and num2 the end of its last non-blank
				// character. A line that is all blanks has num2 <= num and contributes only its
				// break.
				if (num2 > num)
				{
					array = new byte[num2 - num];
					ArrayUtil.Copy(buffer, num, array, 0, array.Length);
					output.AppendBytes(array);
				}
				output.AppendChar(c);
				num = i + 1;
			}
			else
			{
				if (c != ' ' && c != '\t')
				{
					num2 = i + 1;
				}
			}
		}
		// After the last break: with trim on, the tail is emitted without trailing blanks, so "ab
		// \ncd " gives "ab\ncd". With trim off, the tail "cd " is stored in formattedHeaders, and
		// is lost when that buffer is null.
		if (num < length)
		{
			array = new byte[length - num];
			ArrayUtil.Copy(buffer, num, array, 0, array.Length);
			if (trim)
			{
				int num3 = array.Length - 1;
				while (num3 >= 0 && (array[num3] == 32 || array[num3] == 9))
				{
					num3--;
				}
				output.AppendBytes(array, num3 + 1);
				return;
			}
			if (formattedHeaders != null)
			{
				formattedHeaders.SetBytes(array);
			}
		}
		else
		{
			// The input ended on a break, so no partial line is carried forward.
			if (formattedHeaders != null)
			{
				formattedHeaders.Clear();
			}
		}
	}
	public static bool IsNullOrEmpty(string value)
	{
		return value == null || value.Length <= 0;
	}
	/// <summary>
	/// Puts the fixed text for the code in front of the detail, separated by a space; an unknown
	/// code yields a leading space.
	/// </summary>
	public static string FormatErrorMessage(int errorCode, string errorMessage)
	{
		return ArmorUtil.GetErrorMessage(errorCode) + " " + errorMessage;
	}
	/// <summary>
	/// Returns fixed text for known codes and "" for any other, including 109, 115, 126 and 144,
	/// which this file throws.
	/// </summary>
	public static string GetErrorMessage(int errorCode)
	{
		switch (errorCode)
		{
		case 105:
			return "Cannot decode PGP Packet.";
		case 106:
			return "Cannot encode PGP Packet.";
		case 107:
			return "Unknown PGP Packet tag.";
		case 112:
			return "Feature not supported.";
		case 113:
			return "Secret data was not encrypted.";
		case 101:
			return "Cannot decode ASCII Armor data.";
		case 102:
			return "Unknown ASCII Armor data type.";
		case 103:
			return "Checksum failed.";
		case 104:
			return "Unknown ASCII Armor header.";
		case 114:
			return "Cannot find the key.";
		case 121:
			return "Invalid UserId.";
		case 122:
			return "Invalid passphrase.";
		case 123:
			return "Data encryption failed.";
		case 120:
			return "Cannot create signature.";
		case 128:
			return "Invalid key usage.";
		case 129:
			return "Component is busy.";
		case 111:
			return "Internal error.";
		case 131:
			return "Data is not compressed.";
		case 141:
			return "No input data.";
		case 130:
			return "Cannot decrypt data.";
		}
		return "";
	}
	/// <summary>
	/// Writes data into a fresh array of length bytes with StringUtil.WriteLong and appends that
	/// array.
	/// </summary>
	public static void AppendLongBytes(ByteBuffer2 dataString, long data, int length)
	{
		byte[] array = new byte[length];
		StringUtil.WriteLong(data, array, 0, length);
		dataString.AppendBytes(array);
	}
	public static int ReadUnsigned(byte[] bytes, int index, int length)
	{
		return StringUtil.ReadInt(bytes, index, length);
	}
	public static void AppendEncodedBytes(ByteBuffer2 dataString, byte[] bytes, int index, int length)
	{
		dataString.Append(StringUtil.BytesToString(bytes, index, length));
	}
	public static void AppendDecodedString(ByteBuffer2 dataString, string value)
	{
		dataString.AppendBytes(StringUtil.StringToBytes(value));
	}
	public static void AppendFileName(string file, ByteBuffer2 fileName)
	{
		fileName.Set(System.IO.Path.GetFileName(file));
	}
	/// <summary>
	/// Bit 0 is the least significant bit, so IsBitSet(0x40, 6) is true.
	/// </summary>
	public static bool IsBitSet(byte value, int bit)
	{
		return (value & (1 << bit)) != 0;
	}
	public static void CopyBytes(byte[] source, int sourceOffset, byte[] destination, int destinationOffset, int length)
	{
		HashtableHelper.Copy(source, sourceOffset, destination, destinationOffset, length);
	}
	public static int MinInt(int value1, int value2)
	{
		if (value1 >= value2)
		{
			return value2;
		}
		return value1;
	}
	/// <summary>
	/// Key length in bits for each symmetric id; Plaintext (0) and unknown ids give 0.
	/// </summary>
	public static int GetSymmetricKeySize(int symmetricAlgorithm)
	{
		switch (symmetricAlgorithm)
		{
		case 0:
			return 0;
		case 1:
			return 128;
		case 2:
			return 192;
		case 3:
			return 128;
		case 4:
			return 128;
		case 7:
			return 128;
		case 8:
			return 192;
		case 9:
			return 256;
		case 10:
			return 256;
		default:
			return 0;
		}
	}
	/// <summary>
	/// Scans only the first count entries; a null array or a count of 0 or less returns false.
	/// </summary>
	public static bool ContainsByte(byte[] array, int count, byte value)
	{
		if (array == null || count <= 0)
		{
			return false;
		}
		for (int i = 0; i < count; i++)
		{
			if (array[i] == value)
			{
				return true;
			}
		}
		return false;
	}
	/// <summary>
	/// ASCII letters and digits only; any other character, including accented letters, returns
	/// false.
	/// </summary>
	public static bool IsAlphanumeric(char value)
	{
		if (value >= 'a' && value <= 'z')
		{
			return true;
		}
		if (value >= 'A' && value <= 'Z')
		{
			return true;
		}
		if (value >= '0' && value <= '9')
		{
			return true;
		}
		return false;
	}
	/// <summary>
	/// Compares the bytes against the known curve OIDs and returns ids 0, 1, 2, 3 or 5 (there is no
	/// 4). No match returns -1, while GetEccAlgorithmOid throws 144 for an unknown id.
	/// </summary>
	public static int GetEccAlgorithmId(byte[] magicBytes)
	{
		if (StringUtil.AreEqual(AlgorithmTables.P256Oid, magicBytes))
		{
			return 0;
		}
		if (StringUtil.AreEqual(AlgorithmTables.P384Oid, magicBytes))
		{
			return 1;
		}
		if (StringUtil.AreEqual(AlgorithmTables.P521Oid, magicBytes))
		{
			return 2;
		}
		if (StringUtil.AreEqual(AlgorithmTables.Ed25519Oid, magicBytes))
		{
			return 3;
		}
		if (StringUtil.AreEqual(AlgorithmTables.Curve25519Oid, magicBytes))
		{
			return 5;
		}
		return -1;
	}
	public static byte[] GetEccAlgorithmOid(int cipherType)
	{
		if (cipherType == 0)
		{
			return AlgorithmTables.P256Oid;
		}
		if (cipherType == 1)
		{
			return AlgorithmTables.P384Oid;
		}
		if (cipherType == 2)
		{
			return AlgorithmTables.P521Oid;
		}
		if (cipherType == 3)
		{
			return AlgorithmTables.Ed25519Oid;
		}
		if (cipherType == 5)
		{
			return AlgorithmTables.Curve25519Oid;
		}
		throw new PgpException(144, "Unknown ecc algorithm: " + cipherType + ".");
	}
	/// <summary>
	/// Bit counts for ids 0–3 only, which the signature code divides by 8: 0→32, 1→48, 2→64, 3→32
	/// bytes. Any other id, including 5, throws 144.
	/// </summary>
	public static int GetEccKeyBits(int hashAlgorithm)
	{
		if (hashAlgorithm == 0)
		{
			return 256;
		}
		if (hashAlgorithm == 1)
		{
			return 384;
		}
		if (hashAlgorithm == 2)
		{
			return 512;
		}
		if (hashAlgorithm == 3)
		{
			return 256;
		}
		throw new PgpException(144, "Unknown algorithm: " + hashAlgorithm + ".");
	}
	/// <summary>
	/// Display name for a signature type byte; unlisted values give a fixed fallback text.
	/// </summary>
	public static string GetSignatureTypeName(int signatureType)
	{
		switch (signatureType)
		{
		case 0:
			return "Signature of a binary document";
		case 1:
			return "Signature of a canonical text document";
		case 2:
			return "Standalone signature";
		case 16:
			return "Generic certification of a User ID and Public-Key packet";
		case 17:
			return "Persona certification of a User ID and Public-Key packet";
		case 18:
			return "Casual certification of a User ID and Public-Key packet";
		case 19:
			return "Positive certification of a User ID and Public-Key packet";
		case 24:
			return "Subkey Binding Signature";
		case 25:
			return "Primary Key Binding Signature";
		case 31:
			return "Signature directly on a key";
		case 32:
			return "Key revocation signature";
		case 40:
			return "Subkey revocation signature";
		case 48:
			return "Certification revocation signature";
		case 64:
			return "Timestamp signature";
		case 80:
			return "Third-Party Confirmation signature";
		default:
			return "Unsupported Signature Type!!!";
		}
	}
	/// <summary>
	/// Display name for a packet tag, such as the value GetPacketTagLength returns; unlisted tags
	/// give a fixed fallback.
	/// </summary>
	public static string GetPacketTypeName(int type)
	{
		switch (type)
		{
		case 1:
			return "Public-Key Encrypted Session Key Packet";
		case 2:
			return "Signature Packet";
		case 3:
			return "Symmetric-Key Encrypted Session Key Packet";
		case 4:
			return "One-Pass Signature Packet";
		case 5:
			return "Secret-Key Packet";
		case 6:
			return "Public-Key Packet";
		case 7:
			return "Secret-Subkey Packet";
		case 8:
			return "Compressed Data Packet";
		case 9:
			return "Symmetrically Encrypted Data Packet";
		case 10:
			return "Marker Packet (Obsolete Literal Packet)";
		case 11:
			return "Literal Data Packet";
		case 12:
			return "Trust Packet";
		case 13:
			return "User ID Packet";
		case 14:
			return "Public-Subkey Packet";
		case 17:
			return "User Attribute Packet";
		case 18:
			return "Symmetrically Encrypted Integrity Protected Data Packet";
		case 19:
			return "Modification Detection Code Packet";
		default:
			return "UNKNOWN Packet!!!";
		}
	}
	/// <summary>
	/// Display name for a subpacket type; ids 11, 21 and 22 here are the preference lists that
	/// GetPreferenceNames expands.
	/// </summary>
	public static string GetSubpacketTypeName(int type)
	{
		switch (type)
		{
		case 2:
			return "Signature Creation Time";
		case 3:
			return "Signature Expiration Time";
		case 4:
			return "Exportable Certification";
		case 5:
			return "Trust Signature";
		case 6:
			return "Regular Expression";
		case 7:
			return "Revocable";
		case 9:
			return "Key Expiration Time";
		case 10:
			return "Placeholder for backward compatibility";
		case 11:
			return "Preferred Symmetric Algorithms";
		case 12:
			return "Revocation Key";
		case 16:
			return "Issuer";
		case 20:
			return "Notation Data";
		case 21:
			return "Preferred Hash Algorithms";
		case 22:
			return "Preferred Compression Algorithms";
		case 23:
			return "Key Server Preferences";
		case 24:
			return "Preferred Key Server";
		case 25:
			return "Primary User ID";
		case 26:
			return "Policy URI";
		case 27:
			return "Key Flags";
		case 28:
			return "Signer's User ID";
		case 29:
			return "Reason for Revocation";
		case 30:
			return "Features";
		case 31:
			return "Signature Target";
		case 32:
			return "Embedded Signature";
		case 33:
			return "Issuer Fingerprint";
		default:
			return "UNKNOWN Subpacket!!!";
		}
	}
	/// <summary>
	/// Case-insensitive inverse of GetHashAlgorithmName. An empty name returns the first entry of
	/// AlgorithmTables.PreferredCiphers, and an unknown name throws 126.
	/// </summary>
	public static byte ParseHashAlgorithm(string name)
	{
		if (ArmorUtil.IsNullOrEmpty(name))
		{
			return AlgorithmTables.PreferredCiphers[0];
		}
		ByteBuffer2 value = new ByteBuffer2();
		value.Set(name);
		value.ToUpper();
		if (value.EqualsString("MD5"))
		{
			return 1;
		}
		if (value.EqualsString("SHA1"))
		{
			return 2;
		}
		if (value.EqualsString("RIPEMD160"))
		{
			return 3;
		}
		if (value.EqualsString("SHA256"))
		{
			return 8;
		}
		if (value.EqualsString("SHA384"))
		{
			return 9;
		}
		if (value.EqualsString("SHA512"))
		{
			return 10;
		}
		if (value.EqualsString("SHA224"))
		{
			return 11;
		}
		throw new PgpException(126, "Unknown hash: " + name + ".");
	}
	public static bool IsRsaAlgorithm(int algorithm)
	{
		switch (algorithm)
		{
		case 1:
		case 2:
		case 3:
			return true;
		}
		return false;
	}
	/// <summary>
	/// Case-insensitive inverse of GetPublicKeyAlgorithmName. An empty name gives 1 (RSA),
	/// "RSA-Legacy" gives 255, and an unknown name throws 109.
	/// </summary>
	public static byte ParsePublicKeyAlgorithm(string name)
	{
		if (ArmorUtil.IsNullOrEmpty(name))
		{
			return 1;
		}
		ByteBuffer2 value = new ByteBuffer2();
		value.Set(name);
		value.ToUpper();
		if (value.EqualsString("RSA"))
		{
			return 1;
		}
		if (value.EqualsString("RSA-LEGACY"))
		{
			return 255;
		}
		if (value.EqualsString("RSA ENCRYPT-ONLY"))
		{
			return 2;
		}
		if (value.EqualsString("RSA SIGN-ONLY"))
		{
			return 3;
		}
		if (value.EqualsString("ELGAMAL"))
		{
			return 16;
		}
		if (value.EqualsString("DSA"))
		{
			return 17;
		}
		if (value.EqualsString("ECDH"))
		{
			return 18;
		}
		if (value.EqualsString("ECDSA"))
		{
			return 19;
		}
		if (value.EqualsString("EDDSA"))
		{
			return 22;
		}
		throw new PgpException(109, "Unknown public-key algorithm: " + name + ".");
	}
	/// <summary>
	/// Chooses a subkey algorithm from the primary algorithm and the key-flag bits, or checks an
	/// explicit usage name against those bits. Incompatible combinations throw 144.
	/// </summary>
	public static byte GetSubkeyAlgorithm(byte keyAlgorithm, string usage, int usageFlags)
	{
		// Flag bits as labelled in AppendKeyFlags: 2 is signing, 32 is authentication, and 4 or 8
		// is encryption.
		bool flag = (usageFlags & 2) != 0;
		bool flag2 = (usageFlags & 32) != 0;
		bool flag3 = (usageFlags & 12) != 0 || (usageFlags & 4) != 0 || (usageFlags & 8) != 0;
		// Without an explicit name: signing or authentication combined with encryption forces RSA.
		// An RSA primary gives RSA. A DSA primary gives DSA for signing or authentication and
		// ElGamal otherwise. An ECDSA/EdDSA primary gives ECDH for encryption and otherwise keeps
		// its own id. Any other primary falls through and ends as RSA.
		if (ArmorUtil.IsNullOrEmpty(usage))
		{
			if (flag || flag2)
			{
				if (flag3)
				{
					return 1;
				}
			}
			if (ArmorUtil.IsRsaAlgorithm(keyAlgorithm))
			{
				return 1;
			}
			if (keyAlgorithm == 17)
			{
				if (flag2 || flag)
				{
					return 17;
				}
				return 16;
			}
			else
			{
				if (keyAlgorithm == 19 || keyAlgorithm == 22)
				{
					if (flag3)
					{
						return 18;
					}
					return keyAlgorithm;
				}
			}
		}
		// An explicit name is checked by algorithm only (usage 0). For example, "DSA" combined
		// with the encryption bit throws 144.
		byte result = ArmorUtil.ParsePublicKeyAlgorithm(usage);
		if (!ArmorUtil.IsValidKeyUsage(result, 0, flag3, flag || flag2))
		{
			ByteBuffer2 message = new ByteBuffer2();
			message.SetFormat("Provided subkey options are incompatible: Usage - 0x%02X, Algorithm - %s", new object[] { usageFlags, usage });
			throw new PgpException(144, message.GetString());
		}
		return result;
	}
	/// <summary>
	/// With usage &gt; 0 the requested roles are checked against the usage bits. With usage 0 the
	/// algorithm decides: encryption is refused for ids 3, 17, 19 and 22, and signing for ids 2, 16
	/// and 18.
	/// </summary>
	public static bool IsValidKeyUsage(int algorithm, int usage, bool encrypt, bool sign)
	{
		if (usage > 0)
		{
			if (encrypt && (usage & 4) == 0 && (usage & 8) == 0)
			{
				return false;
			}
			if (sign && (usage & 2) == 0)
			{
				return false;
			}
		}
		else
		{
			if (encrypt)
			{
				switch (algorithm)
				{
				case 3:
				case 17:
				case 19:
				case 22:
					return false;
				}
			}
			if (sign)
			{
				switch (algorithm)
				{
				case 2:
				case 16:
				case 18:
					return false;
				}
			}
		}
		return true;
	}
	/// <summary>
	/// Allowed curve ids: ECDSA 0–2, EdDSA 3 or 4, ECDH 0–2, 5 or 6; every other pair is false.
	/// </summary>
	public static bool IsValidEccUsage(int algorithm, int usage)
	{
		if ((algorithm == 19 && (usage == 0 || usage == 1 || usage == 2)) || (algorithm == 22 && (usage == 3 || usage == 4)) || (algorithm == 18 && (usage == 5 || usage == 6 || usage == 0 || usage == 1 || usage == 2)))
		{
			return true;
		}
		return false;
	}
	/// <summary>
	/// Works out the subkey curve id. An explicit subkeyCurve wins and is checked against
	/// subkeyAlgorithm when one is given. Without it, the named subkey algorithm or else the
	/// primary algorithm supplies a default. Ending at -1 throws 144.
	/// </summary>
	public static int GetCurveId(byte algorithm, string curve, string subkeyAlgorithm, string subkeyCurve)
	{
		int num = -1;
		if (!ArmorUtil.IsNullOrEmpty(subkeyCurve))
		{
			num = ArmorUtil.ParseCurveName(subkeyCurve);
			if (!ArmorUtil.IsNullOrEmpty(subkeyAlgorithm) && !ArmorUtil.IsValidEccUsage(ArmorUtil.ParsePublicKeyAlgorithm(subkeyAlgorithm), num))
			{
				num = -1;
			}
		}
		else
		{
			// With only a subkey algorithm named, ECDSA gives 0 and EdDSA gives 3. ECDH uses the
			// primary curve name, or 0 when none is given.
			if (!ArmorUtil.IsNullOrEmpty(subkeyAlgorithm))
			{
				byte publicKeyAlgorithm = ArmorUtil.ParsePublicKeyAlgorithm(subkeyAlgorithm);
				if (publicKeyAlgorithm == 19)
				{
					return 0;
				}
				if (publicKeyAlgorithm == 22)
				{
					return 3;
				}
				if (publicKeyAlgorithm == 18)
				{
					if (ArmorUtil.IsNullOrEmpty(curve))
					{
						return 0;
					}
					num = ArmorUtil.ParseCurveName(curve);
				}
			}
			else
			{
				// With neither subkey option, an ECDSA primary defaults to 0, an EdDSA primary to
				// 5, and any other primary returns 0 directly. An unknown curve name becomes -1
				// and throws.
				if (algorithm == 19)
				{
					if (ArmorUtil.IsNullOrEmpty(curve))
					{
						return 0;
					}
					num = ArmorUtil.ParseCurveName(curve);
				}
				else
				{
					if (algorithm == 22)
					{
						if (ArmorUtil.IsNullOrEmpty(curve))
						{
							return 5;
						}
						num = ArmorUtil.ParseCurveName(curve);
					}
					else
					{
						return 0;
					}
				}
			}
		}
		if (num == -1)
		{
			ByteBuffer2 message = new ByteBuffer2();
			message.SetFormat("Provided subkey options are incompatible: Algorithm - %s, Curve - %s", new object[] { subkeyAlgorithm, subkeyCurve });
			throw new PgpException(144, message.GetString());
		}
		return num;
	}
	/// <summary>
	/// Only ECDSA (curves 0–2, default 0) and EdDSA (curve 3, default 3) pass; any other algorithm
	/// keeps -1 and throws 144. For example, "secp384r1" with EdDSA is rejected.
	/// </summary>
	public static int ValidateCurve(byte algorithm, string curve)
	{
		int publicKeyCurve = -1;
		if (algorithm == 19)
		{
			if (ArmorUtil.IsNullOrEmpty(curve))
			{
				return 0;
			}
			publicKeyCurve = ArmorUtil.ParseCurveName(curve);
		}
		else
		{
			if (algorithm == 22)
			{
				if (ArmorUtil.IsNullOrEmpty(curve))
				{
					return 3;
				}
				publicKeyCurve = ArmorUtil.ParseCurveName(curve);
			}
		}
		if (algorithm == 19)
		{
			if (publicKeyCurve == 0 || publicKeyCurve == 1 || publicKeyCurve == 2)
			{
				return publicKeyCurve;
			}
		}
		else
		{
			if (publicKeyCurve == 3)
			{
				return publicKeyCurve;
			}
		}
		ByteBuffer2 message = new ByteBuffer2();
		message.Set("The curve '");
		message.Append(curve);
		message.Append("' is unsupported for PublicKeyAlgorithm '");
		message.Append(ArmorUtil.GetPublicKeyAlgorithmName(algorithm));
		message.Append("'.");
		throw new PgpException(144, message.GetString());
	}
	/// <summary>
	/// Case-insensitive curve name to id, using the numbering of GetEccAlgorithmId; an unknown name
	/// returns -1 instead of throwing.
	/// </summary>
	public static int ParseCurveName(string name)
	{
		ByteBuffer2 value = new ByteBuffer2();
		value.Set(name);
		value.ToLower();
		if (value.EqualsString("secp256r1"))
		{
			return 0;
		}
		if (value.EqualsString("secp384r1"))
		{
			return 1;
		}
		if (value.EqualsString("secp521r1"))
		{
			return 2;
		}
		if (value.EqualsString("ed25519"))
		{
			return 3;
		}
		if (value.EqualsString("curve25519"))
		{
			return 5;
		}
		return -1;
	}
	/// <summary>
	/// Inverse of ParseCurveName, which lowercases its input, so these mixed-case names round-trip.
	/// An unknown id gives "".
	/// </summary>
	public static string GetCurveName(int curve)
	{
		if (curve == 0)
		{
			return "secp256r1";
		}
		if (curve == 1)
		{
			return "secp384r1";
		}
		if (curve == 2)
		{
			return "secp521r1";
		}
		if (curve == 3)
		{
			return "Ed25519";
		}
		if (curve == 5)
		{
			return "Curve25519";
		}
		return "";
	}
	/// <summary>
	/// Case-insensitive, with the aliases 3DES and CAST. An empty name returns the first entry of
	/// AlgorithmTables.PreferredHashes, and an unknown name throws 109.
	/// </summary>
	public static byte ParseSymmetricAlgorithm(string name)
	{
		if (ArmorUtil.IsNullOrEmpty(name))
		{
			return AlgorithmTables.PreferredHashes[0];
		}
		ByteBuffer2 value = new ByteBuffer2();
		value.Set(name);
		value.ToUpper();
		if (value.EqualsString("PLAINTEXT"))
		{
			return 0;
		}
		if (value.EqualsString("IDEA"))
		{
			return 1;
		}
		if (value.EqualsString("TRIPLEDES") || value.EqualsString("3DES"))
		{
			return 2;
		}
		if (value.EqualsString("CAST5") || value.EqualsString("CAST"))
		{
			return 3;
		}
		if (value.EqualsString("BLOWFISH"))
		{
			return 4;
		}
		if (value.EqualsString("AES128"))
		{
			return 7;
		}
		if (value.EqualsString("AES192"))
		{
			return 8;
		}
		if (value.EqualsString("AES256"))
		{
			return 9;
		}
		if (value.EqualsString("TWOFISH"))
		{
			return 10;
		}
		throw new PgpException(109, "Unknown symmetric algorithm: " + name + ".");
	}
	/// <summary>
	/// time is treated as seconds after timeStamp and scaled by 1000 before the sum is formatted,
	/// so time 3600 adds 3,600,000. A zero time appends nothing.
	/// </summary>
	public static void AppendCreationTime(uint time, long timeStamp, ByteBuffer2 info)
	{
		if (time != 0u)
		{
			ArmorUtil.AppendFormattedTime(timeStamp + (long)time * 1000L, "dd-MMM-yyyy HH:mm:ss", info);
		}
	}
	public static void AppendFormattedTime(long ticks, string format, ByteBuffer2 value)
	{
		value.Append(DateFormatter.Format(ArmorUtil.FromTimestamp(ticks).ToDateTime(), format));
	}
	/// <summary>
	/// Appends the hex text of StringUtil.Slice(8, key, true); only key is passed on.
	/// </summary>
	public static void AppendArmoredBytes(byte[] key, int length, ByteBuffer2 value)
	{
		value.Append(StringUtil.ToHex(StringUtil.Slice(8, key, true)));
	}
	/// <summary>
	/// Decodes the hex text, passes it through StringUtil.Slice(8, ...) and appends the resulting
	/// bytes.
	/// </summary>
	public static void AppendEncodedString(string hex, ByteBuffer2 value)
	{
		value.AppendBytes(StringUtil.Slice(8, StringUtil.FromHex(hex)));
	}
	public static string GetLiteralFormatName(int literalFormat)
	{
		switch (literalFormat)
		{
		case 98:
			return "Binary";
		case 116:
			return "Text";
		case 117:
			return "UTF8";
		case 108:
			return "Local";
		default:
			return "Unsupported Literal Format!!!";
		}
	}
	/// <summary>
	/// Appends a comma-separated label for each set flag; bits 4 and 8 share one label. For
	/// example, flags 3 give "Certifying other Certificates, Signing Emails and Files".
	/// </summary>
	public static void AppendKeyFlags(int keyFlags, ByteBuffer2 value)
	{
		int count = value.GetLength();
		if ((keyFlags & 1) != 0)
		{
			value.Append("Certifying other Certificates, ");
		}
		if ((keyFlags & 2) != 0)
		{
			value.Append("Signing Emails and Files, ");
		}
		if ((keyFlags & 4) != 0 || (keyFlags & 8) != 0)
		{
			value.Append("Encrypting Emails and Files, ");
		}
		if ((keyFlags & 16) != 0)
		{
			value.Append("Split Key, ");
		}
		if ((keyFlags & 32) != 0)
		{
			value.Append("Authenticate against Servers, ");
		}
		if ((keyFlags & 128) != 0)
		{
			value.Append("Group Key, ");
		}
		// The trailing ", " is cut only when this call added text, so any earlier content of value
		// is never shortened.
		if (value.GetLength() > count)
		{
			value.SetSubstring(0, value.GetLength() - 2);
		}
	}
	/// <summary>
	/// Digest size in bits for each supported hash id; any other id throws 126, whose message
	/// carries the fallback name.
	/// </summary>
	public static int GetHashDigestBits(int hashAlgorithm)
	{
		switch (hashAlgorithm)
		{
		case 1:
			return 128;
		case 2:
			return 160;
		case 3:
			return 160;
		case 8:
			return 256;
		case 9:
			return 384;
		case 10:
			return 512;
		case 11:
			return 224;
		default:
			throw new PgpException(126, "Unknown hash: " + ArmorUtil.GetHashAlgorithmName(hashAlgorithm) + ".");
		}
	}
	/// <summary>
	/// Names used both for display and as the key given to CryptoHelper.CreateHash, so changing a
	/// name changes which primitive is built.
	/// </summary>
	public static string GetHashAlgorithmName(int hashAlgorithm)
	{
		switch (hashAlgorithm)
		{
		case 1:
			return "MD5";
		case 2:
			return "SHA1";
		case 3:
			return "RIPEMD160";
		case 8:
			return "SHA256";
		case 9:
			return "SHA384";
		case 10:
			return "SHA512";
		case 11:
			return "SHA224";
		default:
			return "Unsupported Hash Algorithm!!!";
		}
	}
	public static string GetPublicKeyAlgorithmName(int publicKeyAlgorithm)
	{
		switch (publicKeyAlgorithm)
		{
		case 1:
			return "RSA";
		case 2:
			return "RSA Encrypt-Only";
		case 3:
			return "RSA Sign-Only";
		case 16:
			return "ElGamal";
		case 17:
			return "DSA";
		case 18:
			return "ECDH";
		case 19:
			return "ECDSA";
		case 22:
			return "EdDSA";
		case 255:
			return "RSA-Legacy";
		default:
			return "Unsupported public-key Algorithm!!!";
		}
	}
	/// <summary>
	/// Case-insensitive, with NONE and UNCOMPRESSED both giving 0. An empty name returns the first
	/// entry of AlgorithmTables.PreferredCompressions, and an unknown name throws 109.
	/// </summary>
	public static byte ParseCompressionAlgorithm(string name)
	{
		if (ArmorUtil.IsNullOrEmpty(name))
		{
			return AlgorithmTables.PreferredCompressions[0];
		}
		ByteBuffer2 value = new ByteBuffer2();
		value.Set(name);
		value.ToUpper();
		if (value.EqualsString("NONE") || value.EqualsString("UNCOMPRESSED"))
		{
			return 0;
		}
		if (value.EqualsString("ZIP"))
		{
			return 1;
		}
		if (value.EqualsString("ZLIB"))
		{
			return 2;
		}
		if (value.EqualsString("BZIP2"))
		{
			return 3;
		}
		throw new PgpException(109, "Unknown compression algorithm: " + name + ".");
	}
	public static string GetCompressionName(int compressionAlgorithm)
	{
		switch (compressionAlgorithm)
		{
		case 0:
			return "Uncompressed";
		case 1:
			return "ZIP";
		case 2:
			return "ZLIB";
		case 3:
			return "BZip2";
		default:
			return "UNKNOWN Compression Algorithm!!!";
		}
	}
	/// <summary>
	/// These names also feed CryptoHelper.CreateSymmetric and CreateSymmetricCng, so they act as
	/// keys, not just display text.
	/// </summary>
	public static string GetSymmetricAlgorithmName(int symmetricKeyAlgorithm)
	{
		switch (symmetricKeyAlgorithm)
		{
		case 0:
			return "Plaintext";
		case 1:
			return "IDEA";
		case 2:
			return "TripleDES";
		case 3:
			return "CAST5";
		case 4:
			return "Blowfish";
		case 7:
			return "AES128";
		case 8:
			return "AES192";
		case 9:
			return "AES256";
		case 10:
			return "Twofish";
		default:
			return "UNKNOWN Symmetric-Key Algorithm!!!";
		}
	}
	/// <summary>
	/// type is a subpacket id: 11, 21 or 22 expand every byte through the symmetric, hash or
	/// compression name table, joined by ", ". Any other type returns "", an empty array gives "",
	/// and a null array throws.
	/// </summary>
	public static string GetPreferenceNames(int type, byte[] preferenceData)
	{
		ByteBuffer2 names = new ByteBuffer2();
		int num = preferenceData.Length;
		switch (type)
		{
		case 11:
			for (int i = 0; i < num; i++)
			{
				names.Append(ArmorUtil.GetSymmetricAlgorithmName(preferenceData[i]));
				names.Append((i == num - 1) ? "" : ", ");
			}
			break;
		case 21:
			for (int i = 0; i < num; i++)
			{
				names.Append(ArmorUtil.GetHashAlgorithmName(preferenceData[i]));
				names.Append((i == num - 1) ? "" : ", ");
			}
			break;
		case 22:
			for (int i = 0; i < num; i++)
			{
				names.Append(ArmorUtil.GetCompressionName(preferenceData[i]));
				names.Append((i == num - 1) ? "" : ", ");
			}
			break;
		default:
			return "";
		}
		return names.GetString();
	}
}
}
