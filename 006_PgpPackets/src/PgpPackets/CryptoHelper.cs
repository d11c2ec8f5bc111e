using System;
using System.Security.Cryptography;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Encodings;
using Org.BouncyCastle.Crypto.Engines;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.Crypto.Signers;
using Org.BouncyCastle.Security;
using BcBigInteger = Org.BouncyCastle.Math.BigInteger;

namespace PgpPackets {
	/// <summary>
	/// The engine's crypto factory and primitives: hashes, symmetric ciphers and public-key
	/// algorithms by name, and raw sign/verify for the key objects the packets produce
	/// (RSAParameters, DSAParameters, CurveKeyPair). RSA encryption stays on
	/// System.Security.Cryptography; ciphers, DSA, ElGamal and curves that .NET lacks come from
	/// BouncyCastle. ArmorUtil.cs uses the descriptive names, other files the short ones.
	/// </summary>
	internal static class CryptoHelper {
		static readonly SecureRandom Random = new SecureRandom();

		// ---- hashes
		/// <summary>A cloneable hash by name (MD5, SHA1, RIPEMD160, SHA224, SHA256, SHA384, SHA512).</summary>
		public static HashAlgorithm CreateHash(string name) {
			switch ((name ?? "").ToUpperInvariant().Replace("-", "")) {
				case "MD5": return new LegacyHash("MD5");
				case "SHA1": return new LegacyHash("SHA1");
				case "RIPEMD160": return new LegacyHash("RIPEMD160");
				case "SHA224": return new AlternateHash();
				case "SHA256": return new DefaultHash();
				case "SHA384": return new ExtendedHash("SHA384");
				case "SHA512": return new ExtendedHash("SHA512");
				default: throw new CryptographicException("Unsupported hash algorithm: " + name);
			}
		}
		public static HashAlgorithm v(string name) { return CreateHash(name); }
		public static byte[] GetHashValue(HashAlgorithm hash) { return (byte[])hash.Hash.Clone(); }

		// ---- symmetric ciphers
		public static SymmetricAlgorithm CreateSymmetric(string name) { return new PgpBlockCipher(name); }
		/// <summary>The platform (CNG) provider is not used here; the managed cipher serves every name.</summary>
		public static SymmetricAlgorithm CreateSymmetricCng(string name, int flags) { return CreateSymmetric(name); }
		public static void SetKeySize(SymmetricAlgorithm a, int bits) { if (bits > 0) a.KeySize = bits; }
		public static void SetCipherMode(SymmetricAlgorithm a, CipherMode mode) { a.Mode = mode; }
		public static void SetPaddingMode(SymmetricAlgorithm a, PaddingMode mode) { a.Padding = mode; }
		public static void SetIV(SymmetricAlgorithm a, byte[] iv) { a.IV = iv; }
		public static void SetKey(SymmetricAlgorithm a, byte[] key) { a.Key = key; }
		public static int GetBlockSize(SymmetricAlgorithm a) { return a.BlockSize; }

		// ---- public-key algorithms
		/// <summary>
		/// An algorithm that makes a new key: RSA and DSA honour KeySize, ElGamal gives an
		/// AsymmetricCipher, ECDH an EcDhKeyAgreement.
		/// </summary>
		public static AsymmetricAlgorithm CreateAsymmetric(string name) {
			switch ((name ?? "").ToUpperInvariant()) {
				case "RSA": return new RsaKeyMaker();
				case "DSA": return new DsaBase();
				case "ELGAMAL": return new AsymmetricCipher();
				case "ECDH": return new EcDhKeyAgreement();
				default: throw new CryptographicException("Unsupported public-key algorithm: " + name);
			}
		}
		/// <summary>An algorithm for a key that is imported: RSA is the platform provider (PKCS#1 v1.5 Encrypt/Decrypt).</summary>
		public static AsymmetricAlgorithm U(string name) {
			if (string.Equals(name, "RSA", StringComparison.OrdinalIgnoreCase)) return new RSACryptoServiceProvider();
			return CreateAsymmetric(name);
		}

		/// <summary>Signs a hash value; RSA with PKCS#1 v1.5 (hashName names the DigestInfo), DSA and ECDSA give r||s.</summary>
		public static byte[] Sign(object key, byte[] hash, string hashName) {
			if (key is RSAParameters) {
				RSAParameters r = (RSAParameters)key;
				var engine = new Pkcs1Encoding(new RsaBlindedEngine());
				engine.Init(true, new ParametersWithRandom(RsaPrivate(r), Random));
				byte[] info = DigestInfo(hashName, hash);
				return engine.ProcessBlock(info, 0, info.Length);
			}
			if (key is DSAParameters) {
				DSAParameters d = (DSAParameters)key;
				var signer = new DsaSigner();
				var prm = new DsaParameters(Big(d.P), Big(d.Q), Big(d.G));
				signer.Init(true, new ParametersWithRandom(new DsaPrivateKeyParameters(Big(d.X), prm), Random));
				BcBigInteger[] rs = signer.GenerateSignature(hash);
				int n = d.Q.Length;
				return Concat(Fixed(rs[0], n), Fixed(rs[1], n));
			}
			if (key is CurveKeyPair) {
				CurveKeyPair k = (CurveKeyPair)key;
				if (!k.IsNistCurve()) throw new CryptographicException("Not an ECDSA key.");
				var dom = CurveData.Domain(k.AlgorithmId);
				var signer = new ECDsaSigner();
				signer.Init(true, new ParametersWithRandom(new ECPrivateKeyParameters(new BcBigInteger(1, k.PublicKeyBytes), dom), Random));
				BcBigInteger[] rs = signer.GenerateSignature(hash);
				int n = k.GetKeySize();
				return Concat(Fixed(rs[0], n), Fixed(rs[1], n));
			}
			throw new CryptographicException("Unsupported signing key.");
		}

		public static bool Verify(object key, byte[] signature, byte[] hash, string hashName) {
			try {
				if (key is RSAParameters) {
					RSAParameters r = (RSAParameters)key;
					var engine = new Pkcs1Encoding(new RsaBlindedEngine());
					engine.Init(false, new RsaKeyParameters(false, Big(r.Modulus), Big(r.Exponent)));
					byte[] got = engine.ProcessBlock(signature, 0, signature.Length);
					return StringUtil.AreEqual(got, DigestInfo(hashName, hash));
				}
				if (key is DSAParameters) {
					DSAParameters d = (DSAParameters)key;
					var signer = new DsaSigner();
					var prm = new DsaParameters(Big(d.P), Big(d.Q), Big(d.G));
					signer.Init(false, new DsaPublicKeyParameters(Big(d.Y), prm));
					int half = signature.Length / 2;
					return signer.VerifySignature(hash, new BcBigInteger(1, signature, 0, half), new BcBigInteger(1, signature, half, signature.Length - half));
				}
				if (key is CurveKeyPair) {
					CurveKeyPair k = (CurveKeyPair)key;
					var dom = CurveData.Domain(k.AlgorithmId);
					var point = dom.Curve.CreatePoint(new BcBigInteger(1, k.SignatureR), new BcBigInteger(1, k.SignatureS));
					var signer = new ECDsaSigner();
					signer.Init(false, new ECPublicKeyParameters(point, dom));
					int half = signature.Length / 2;
					return signer.VerifySignature(hash, new BcBigInteger(1, signature, 0, half), new BcBigInteger(1, signature, half, signature.Length - half));
				}
			} catch (InvalidCipherTextException) {
				return false;
			} catch (DataLengthException) {
				return false;
			}
			throw new CryptographicException("Unsupported verification key.");
		}

		/// <summary>Ed25519 signature (R||S, 64 bytes) over the hash value, from the key's 32-byte seed.</summary>
		public static byte[] SignEdDsa(object key, byte[] hash, string context) {
			CurveKeyPair k = key as CurveKeyPair;
			if (k == null || k.PrivateKey == null || k.PrivateKey.Length != 32) throw new CryptographicException("Not an Ed25519 private key.");
			byte[] sig = new byte[64];
			Org.BouncyCastle.Math.EC.Rfc8032.Ed25519.Sign(k.PrivateKey, 0, hash, 0, hash.Length, sig, 0);
			return sig;
		}
		public static bool VerifyEdDsa(object key, byte[] signature, byte[] hash, string context) {
			CurveKeyPair k = key as CurveKeyPair;
			if (k == null || k.PublicKey == null || k.PublicKey.Length != 32 || signature.Length != 64) return false;
			return Org.BouncyCastle.Math.EC.Rfc8032.Ed25519.Verify(signature, 0, k.PublicKey, 0, hash, 0, hash.Length);
		}

		// ---- misc
		public static byte[] ToBytes(BigNumber value) { return value.H(); }
		public static byte[] GetCurveOid(int curve) { return ArmorUtil.GetEccAlgorithmOid(curve); }
		/// <summary>The array without its first byte.</summary>
		public static byte[] h(byte[] data) { return StringUtil.SubArray(data, 1, data.Length - 1); }
		/// <summary>Fills the array with random bytes.</summary>
		public static void k(byte[] data) { Random.NextBytes(data); }

		internal static BcBigInteger Big(byte[] b) { return new BcBigInteger(1, b); }
		internal static byte[] Fixed(BcBigInteger v, int length) {
			byte[] b = v.ToByteArrayUnsigned();
			if (b.Length == length) return b;
			byte[] r = new byte[length];
			if (b.Length > length) Buffer.BlockCopy(b, b.Length - length, r, 0, length);
			else Buffer.BlockCopy(b, 0, r, length - b.Length, b.Length);
			return r;
		}
		static byte[] Concat(byte[] a, byte[] b) { byte[] r = new byte[a.Length + b.Length]; Buffer.BlockCopy(a, 0, r, 0, a.Length); Buffer.BlockCopy(b, 0, r, a.Length, b.Length); return r; }

		internal static RsaPrivateCrtKeyParameters RsaPrivate(RSAParameters r) {
			BcBigInteger n = Big(r.Modulus), e = Big(r.Exponent), d = Big(r.D), p = Big(r.P), q = Big(r.Q);
			BcBigInteger one = BcBigInteger.One;
			return new RsaPrivateCrtKeyParameters(n, e, d, p, q, d.Mod(p.Subtract(one)), d.Mod(q.Subtract(one)), q.ModInverse(p));
		}

		/// <summary>The DER DigestInfo prefix of PKCS#1 v1.5 signatures (RFC 4880 5.2.2).</summary>
		static byte[] DigestInfo(string hashName, byte[] hash) {
			string prefix;
			switch ((hashName ?? "").ToUpperInvariant().Replace("-", "")) {
				case "MD5": prefix = "3020300C06082A864886F70D020505000410"; break;
				case "RIPEMD160": prefix = "3021300906052B2403020105000414"; break;
				case "SHA1": prefix = "3021300906052B0E03021A05000414"; break;
				case "SHA224": prefix = "302D300D06096086480165030402040500041C"; break;
				case "SHA256": prefix = "3031300D060960864801650304020105000420"; break;
				case "SHA384": prefix = "3041300D060960864801650304020205000430"; break;
				case "SHA512": prefix = "3051300D060960864801650304020305000440"; break;
				default: throw new CryptographicException("Unsupported hash for RSA signature: " + hashName);
			}
			return Concat(StringUtil.FromHex(prefix), hash);
		}
	}

	/// <summary>
	/// A HashAlgorithm over a BouncyCastle digest whose running state can be copied, so a hash
	/// that covers the data so far can be finished twice (ArmorUtil.ConvertToHashAlgorithm).
	/// </summary>
	internal abstract class CloneableDigestHash : HashAlgorithm, ICloneable {
		protected IDigest digest;
		protected CloneableDigestHash(IDigest digest) { this.digest = digest; HashSizeValue = digest.GetDigestSize() * 8; }
		public override void Initialize() { digest.Reset(); }
		protected override void HashCore(byte[] array, int ibStart, int cbSize) { digest.BlockUpdate(array, ibStart, cbSize); }
		protected override byte[] HashFinal() { byte[] r = new byte[digest.GetDigestSize()]; digest.DoFinal(r, 0); return r; }
		protected abstract CloneableDigestHash Empty();
		/// <summary>A new hash object in the same running state.</summary>
		public object Clone() {
			CloneableDigestHash c = Empty();
			c.digest = (IDigest)((Org.BouncyCastle.Utilities.IMemoable)digest).Copy();
			return c;
		}
		internal static IDigest ByName(string name) {
			switch (name) {
				case "MD5": return new Org.BouncyCastle.Crypto.Digests.MD5Digest();
				case "SHA1": return new Org.BouncyCastle.Crypto.Digests.Sha1Digest();
				case "RIPEMD160": return new Org.BouncyCastle.Crypto.Digests.RipeMD160Digest();
				case "SHA224": return new Org.BouncyCastle.Crypto.Digests.Sha224Digest();
				case "SHA256": return new Org.BouncyCastle.Crypto.Digests.Sha256Digest();
				case "SHA384": return new Org.BouncyCastle.Crypto.Digests.Sha384Digest();
				case "SHA512": return new Org.BouncyCastle.Crypto.Digests.Sha512Digest();
				default: throw new CryptographicException("Unsupported hash algorithm: " + name);
			}
		}
	}
	/// <summary>SHA-256, the default signature hash.</summary>
	internal sealed class DefaultHash : CloneableDigestHash {
		public DefaultHash() : base(ByName("SHA256")) {}
		protected override CloneableDigestHash Empty() { return new DefaultHash(); }
	}
	/// <summary>SHA-224.</summary>
	internal sealed class AlternateHash : CloneableDigestHash {
		public AlternateHash() : base(ByName("SHA224")) {}
		protected override CloneableDigestHash Empty() { return new AlternateHash(); }
	}
	/// <summary>The longer SHA-2 hashes (SHA-384, SHA-512).</summary>
	internal sealed class ExtendedHash : CloneableDigestHash {
		readonly string name;
		public ExtendedHash(string name) : base(ByName(name)) { this.name = name; }
		protected override CloneableDigestHash Empty() { return new ExtendedHash(name); }
	}
	/// <summary>The older hashes (MD5, SHA-1, RIPEMD-160).</summary>
	internal sealed class LegacyHash : CloneableDigestHash {
		readonly string name;
		public LegacyHash(string name) : base(ByName(name)) { this.name = name; }
		protected override CloneableDigestHash Empty() { return new LegacyHash(name); }
	}
	/// <summary>Any other BouncyCastle digest given by the caller.</summary>
	internal sealed class CustomHash : CloneableDigestHash {
		public CustomHash(IDigest digest) : base(digest) {}
		protected override CloneableDigestHash Empty() { return new CustomHash((IDigest)((Org.BouncyCastle.Utilities.IMemoable)digest).Copy()); }
	}
}
