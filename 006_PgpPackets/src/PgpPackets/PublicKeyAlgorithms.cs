using System;
using System.Security.Cryptography;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Agreement;
using Org.BouncyCastle.Crypto.Encodings;
using Org.BouncyCastle.Crypto.Engines;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.Security;
using BcBigInteger = Org.BouncyCastle.Math.BigInteger;

namespace PgpPackets {
	/// <summary>
	/// An arbitrary-precision integer (on System.Numerics.BigInteger) with the calls the packets
	/// make: (sign, magnitude) constructor, uh = CompareTo, C = ModInverse, H = unsigned big-endian bytes.
	/// </summary>
	internal sealed class BigNumber : IComparable {
		readonly BcBigInteger value;
		BigNumber(BcBigInteger v) { value = v; }
		public BigNumber(int sign, byte[] magnitude) { BcBigInteger v = new BcBigInteger(1, magnitude ?? new byte[0]); value = sign < 0 ? v.Negate() : v; }
		public int uh(BigNumber other) { return value.CompareTo(other.value); }
		public int CompareTo(object obj) { return uh((BigNumber)obj); }
		public BigNumber C(BigNumber m) { return new BigNumber(value.ModInverse(m.value)); }
		public byte[] H() { return value.Abs().ToByteArrayUnsigned(); }
		public override bool Equals(object obj) { return obj is BigNumber && ((BigNumber)obj).value.Equals(value); }
		public override int GetHashCode() { return value.GetHashCode(); }
	}

	/// <summary>Makes a new RSA key of KeySize bits when its parameters are first exported.</summary>
	internal sealed class RsaKeyMaker : RSA {
		RSACryptoServiceProvider rsa;
		public RsaKeyMaker() { KeySizeValue = 2048; LegalKeySizesValue = new[] { new KeySizes(512, 16384, 8) }; }
		RSACryptoServiceProvider Key { get { return rsa ?? (rsa = new RSACryptoServiceProvider(KeySizeValue)); } }
		public override int KeySize { get { return KeySizeValue; } set { if (rsa == null) KeySizeValue = value; } }
		public override RSAParameters ExportParameters(bool includePrivateParameters) { return Key.ExportParameters(includePrivateParameters); }
		public override void ImportParameters(RSAParameters parameters) { Key.ImportParameters(parameters); KeySizeValue = Key.KeySize; }
		protected override void Dispose(bool disposing) { if (disposing && rsa != null) rsa.Dispose(); base.Dispose(disposing); }
	}

	/// <summary>
	/// DSA whose new key honours KeySize (1024 to 3072 bits; the platform provider stops at 1024),
	/// made with BouncyCastle when the parameters are first exported.
	/// </summary>
	internal class DsaBase : AsymmetricAlgorithm {
		DSAParameters? key;
		public DsaBase() { KeySizeValue = 2048; LegalKeySizesValue = new[] { new KeySizes(1024, 3072, 1024) }; }
		public virtual DSAParameters ExportParameters(bool includePrivateParameters) {
			if (key == null) key = Generate(KeySizeValue);
			DSAParameters p = key.Value;
			if (!includePrivateParameters) p.X = null;
			return p;
		}
		public virtual void ImportParameters(DSAParameters parameters) { key = parameters; KeySizeValue = parameters.P.Length * 8; }
		static DSAParameters Generate(int bits) {
			SecureRandom random = new SecureRandom();
			DsaParametersGenerator gen;
			if (bits <= 1024) { gen = new DsaParametersGenerator(); gen.Init(1024, 80, random); }
			else { gen = new DsaParametersGenerator(new Org.BouncyCastle.Crypto.Digests.Sha256Digest()); gen.Init(new DsaParameterGenerationParameters(bits, 256, 80, random)); }
			Org.BouncyCastle.Crypto.Parameters.DsaParameters prm = gen.GenerateParameters();
			var kg = new DsaKeyPairGenerator();
			kg.Init(new DsaKeyGenerationParameters(random, prm));
			AsymmetricCipherKeyPair pair = kg.GenerateKeyPair();
			return new DSAParameters {
				P = prm.P.ToByteArrayUnsigned(), Q = prm.Q.ToByteArrayUnsigned(), G = prm.G.ToByteArrayUnsigned(),
				Y = ((DsaPublicKeyParameters)pair.Public).Y.ToByteArrayUnsigned(),
				X = ((DsaPrivateKeyParameters)pair.Private).X.ToByteArrayUnsigned()
			};
		}
	}

	/// <summary>ElGamal key values: t = prime p, h = generator g, o = public y, b = secret x (big-endian).</summary>
	internal sealed class ElGamalParameters {
		public byte[] t;
		public byte[] h;
		public byte[] o;
		public byte[] b;
	}

	/// <summary>
	/// ElGamal encryption as OpenPGP uses it (PKCS#1 v1.5 padding, two values): H sets the key,
	/// U encrypts into {c1, c2}, J decrypts them. A new key (KeySize bits) uses the RFC 3526 /
	/// RFC 2409 MODP group of that size.
	/// </summary>
	internal sealed class AsymmetricCipher : AsymmetricAlgorithm {
		ElGamalParameters key;
		public AsymmetricCipher() { KeySizeValue = 2048; LegalKeySizesValue = new[] { new KeySizes(1024, 4096, 1024) }; }
		public void H(ElGamalParameters parameters) { key = parameters; }
		public ElGamalParameters ExportParameters(bool includePrivateParameters) {
			if (key == null) {
				DHParameters group = KeySizeValue <= 1024 ? DHStandardGroups.rfc2409_1024 : KeySizeValue <= 2048 ? DHStandardGroups.rfc3526_2048 : KeySizeValue <= 3072 ? DHStandardGroups.rfc3526_3072 : DHStandardGroups.rfc3526_4096;
				var gen = new ElGamalKeyPairGenerator();
				gen.Init(new ElGamalKeyGenerationParameters(new SecureRandom(), new Org.BouncyCastle.Crypto.Parameters.ElGamalParameters(group.P, group.G)));
				AsymmetricCipherKeyPair pair = gen.GenerateKeyPair();
				key = new ElGamalParameters {
					t = group.P.ToByteArrayUnsigned(), h = group.G.ToByteArrayUnsigned(),
					o = ((ElGamalPublicKeyParameters)pair.Public).Y.ToByteArrayUnsigned(),
					b = ((ElGamalPrivateKeyParameters)pair.Private).X.ToByteArrayUnsigned()
				};
			}
			return new ElGamalParameters { t = key.t, h = key.h, o = key.o, b = includePrivateParameters ? key.b : null };
		}
		Org.BouncyCastle.Crypto.Parameters.ElGamalParameters Group { get { return new Org.BouncyCastle.Crypto.Parameters.ElGamalParameters(CryptoHelper.Big(key.t), CryptoHelper.Big(key.h)); } }
		public byte[][] U(byte[] plain) {
			var engine = new Pkcs1Encoding(new ElGamalEngine());
			engine.Init(true, new ParametersWithRandom(new ElGamalPublicKeyParameters(CryptoHelper.Big(key.o), Group), new SecureRandom()));
			byte[] both = engine.ProcessBlock(plain, 0, plain.Length);
			int half = both.Length / 2;
			return new[] { StringUtil.SubArray(both, 0, half), StringUtil.SubArray(both, half, both.Length - half) };
		}
		public byte[] J(byte[][] values) {
			int n = key.t.Length;
			byte[] both = new byte[2 * n];
			Buffer.BlockCopy(CryptoHelper.Fixed(CryptoHelper.Big(values[0]), n), 0, both, 0, n);
			Buffer.BlockCopy(CryptoHelper.Fixed(CryptoHelper.Big(values[1]), n), 0, both, n, n);
			var engine = new Pkcs1Encoding(new ElGamalEngine());
			engine.Init(false, new ElGamalPrivateKeyParameters(CryptoHelper.Big(key.b), Group));
			try { return engine.ProcessBlock(both, 0, both.Length); }
			catch (InvalidCipherTextException e) { throw new CryptographicException(e.Message); }
		}
	}

	/// <summary>
	/// OpenPGP ECDH (RFC 6637): y picks the curve, h makes an ephemeral key, J sets the local key,
	/// l derives the key-encryption key from the shared point and the KDF parameters.
	/// </summary>
	internal sealed class EcDhKeyAgreement : AsymmetricAlgorithm {
		int curve;
		CurveKeyPair local;
		public EcDhKeyAgreement() { KeySizeValue = 256; LegalKeySizesValue = new[] { new KeySizes(256, 521, 1) }; }
		public void y(int algorithmId) { curve = algorithmId; }
		public CurveKeyPair h(bool withPrivate) {
			CurveKeyPair k = CurveKeyPair.CreateKeyPair(curve);
			if (!withPrivate) { k.PrivateKey = null; k.PublicKeyBytes = null; }
			return k;
		}
		public void J(CurveKeyPair localKey) { local = localKey; }
		/// <summary>Hash(00 00 00 01 || Z || oid || alg || kdf params || "Anonymous Sender    " || fingerprint).</summary>
		public byte[] l(CurveKeyPair remote, string hashName, byte[] oid, byte[] algorithmId, byte[] kdfParams, byte[] senderId, byte[] fingerprint) {
			byte[] z = SharedSecret(local, remote);
			using (HashAlgorithm hash = CryptoHelper.CreateHash(hashName)) {
				byte[] counter = { 0, 0, 0, 1 };
				hash.TransformBlock(counter, 0, 4, null, 0);
				hash.TransformBlock(z, 0, z.Length, null, 0);
				hash.TransformBlock(oid, 0, oid.Length, null, 0);
				hash.TransformBlock(algorithmId, 0, algorithmId.Length, null, 0);
				hash.TransformBlock(kdfParams, 0, kdfParams.Length, null, 0);
				hash.TransformBlock(senderId, 0, senderId.Length, null, 0);
				hash.TransformFinalBlock(fingerprint, 0, fingerprint.Length);
				return hash.Hash;
			}
		}
		static byte[] SharedSecret(CurveKeyPair priv, CurveKeyPair pub) {
			if (priv.IsCurve25519Family()) {
				byte[] z = new byte[32];
				if (!Org.BouncyCastle.Math.EC.Rfc7748.X25519.CalculateAgreement(priv.PrivateKey, 0, pub.PublicKey, 0, z, 0)) throw new CryptographicException("Invalid ECDH public key.");
				return z;
			}
			var dom = CurveData.Domain(priv.AlgorithmId);
			var agreement = new ECDHBasicAgreement();
			agreement.Init(new ECPrivateKeyParameters(CryptoHelper.Big(priv.PublicKeyBytes), dom));
			var point = dom.Curve.CreatePoint(CryptoHelper.Big(pub.SignatureR), CryptoHelper.Big(pub.SignatureS));
			return CryptoHelper.Fixed(agreement.CalculateAgreement(new ECPublicKeyParameters(point, dom)), priv.GetKeySize());
		}
	}

	/// <summary>RFC 3394 AES key wrap: o wraps, B unwraps.</summary>
	internal sealed class AesKeyWrap {
		public byte[] o(byte[] kek, byte[] data, int offset, int length) {
			var w = new Rfc3394WrapEngine(new AesEngine());
			w.Init(true, new KeyParameter(kek));
			return w.Wrap(data, offset, length);
		}
		public byte[] B(byte[] kek, byte[] data, int offset, int length) {
			var w = new Rfc3394WrapEngine(new AesEngine());
			w.Init(false, new KeyParameter(kek));
			return w.Unwrap(data, offset, length);
		}
	}
}
