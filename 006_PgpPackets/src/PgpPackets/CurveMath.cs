using System;
using System.Reflection;
using System.Security.Cryptography;
using Org.BouncyCastle.Asn1.X9;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.Math.EC;
using Org.BouncyCastle.Security;
using BcBigInteger = Org.BouncyCastle.Math.BigInteger;
using ECPoint = Org.BouncyCastle.Math.EC.ECPoint;
using ECCurve = Org.BouncyCastle.Math.EC.ECCurve;

namespace PgpPackets {
	/// <summary>
	/// The parameters of one curve (CurveKeyPair's curve index: 0 P-256, 1 P-384, 2 P-521,
	/// 3 the 25519 curves, 4 the 448 curves), as big-endian bytes: ix = field prime p, iz = order n,
	/// iy/V = base point x/y, L/C = coefficients a/b. i tells the field kind (24577 = prime
	/// field), u is the curve index handed to the point routines.
	/// </summary>
	internal sealed class CurveData {
		public byte[] ix, iz, iy, V, L, C;
		public int i = 24577;
		public int u;
		readonly int index;
		readonly int size;

		CurveData(int index, int size) { this.index = index; this.size = size; u = index; }

		static readonly string[] Names = { "P-256", "P-384", "P-521" };

		/// <summary>The parameters of a curve index.</summary>
		public static CurveData e(int index) {
			if (index >= 0 && index <= 2) {
				X9ECParameters x9 = ECNamedCurveTable.GetByName(Names[index]);
				int size = (x9.Curve.FieldSize + 7) / 8;
				return new CurveData(index, size) {
					ix = x9.Curve.Field.Characteristic.ToByteArrayUnsigned(), iz = x9.N.ToByteArrayUnsigned(),
					iy = x9.G.AffineXCoord.ToBigInteger().ToByteArrayUnsigned(), V = x9.G.AffineYCoord.ToBigInteger().ToByteArrayUnsigned(),
					L = x9.Curve.A.ToBigInteger().ToByteArrayUnsigned(), C = x9.Curve.B.ToBigInteger().ToByteArrayUnsigned()
				};
			}
			if (index == 3) return new CurveData(3, 32);
			if (index == 4) return new CurveData(4, 57);
			throw new CryptographicException("Unknown curve: " + index + ".");
		}
		public int H() { return index; }
		/// <summary>Bytes in one coordinate.</summary>
		public int m() { return size; }

		/// <summary>BouncyCastle domain parameters of a NIST key (CurveKeyPair.AlgorithmId 0 to 2).</summary>
		internal static ECDomainParameters Domain(int algorithmId) {
			if (algorithmId < 0 || algorithmId > 2) throw new CryptographicException("Not a NIST curve: " + algorithmId + ".");
			X9ECParameters x9 = ECNamedCurveTable.GetByName(Names[algorithmId]);
			return new ECDomainParameters(x9.Curve, x9.G, x9.N, x9.H, x9.GetSeed());
		}

		/// <summary>dst = the big-endian number in src, reduced modulo the modulus.</summary>
		public static void M(byte[] src, FieldElement modulus, ref FieldElement dst) {
			if (dst == null) dst = new FieldElement();
			dst.Value = new BcBigInteger(1, src).Mod(modulus.Value);
		}
		/// <summary>The bit length of a big-endian number.</summary>
		public static int x(byte[] value) { return new BcBigInteger(1, value).BitLength; }

		/// <summary>SEC1 encoding of a point: 04 || X || Y, or 02/03 || X when compressed.</summary>
		public static byte[] m(byte[] x, byte[] y, CurveData curve, bool ecPoint, bool compressed) {
			int n = curve.m();
			byte[] X = CryptoHelper.Fixed(new BcBigInteger(1, x), n);
			if (compressed) {
				byte[] r = new byte[1 + n];
				r[0] = (byte)(new BcBigInteger(1, y).TestBit(0) ? 3 : 2);
				Buffer.BlockCopy(X, 0, r, 1, n);
				return r;
			}
			byte[] Y = CryptoHelper.Fixed(new BcBigInteger(1, y), n);
			byte[] o = new byte[1 + 2 * n];
			o[0] = 4;
			Buffer.BlockCopy(X, 0, o, 1, n);
			Buffer.BlockCopy(Y, 0, o, 1 + n, n);
			return o;
		}
		/// <summary>Decodes a SEC1 point into x[0] and y[0].</summary>
		public static void R(byte[] blob, int offset, int length, CurveData curve, byte[][] x, byte[][] y) {
			ECDomainParameters dom = Domain(curve.H());
			byte[] enc = StringUtil.SubArray(blob, offset, length);
			ECPoint p = dom.Curve.DecodePoint(enc).Normalize();
			x[0] = CryptoHelper.Fixed(p.AffineXCoord.ToBigInteger(), curve.m());
			y[0] = CryptoHelper.Fixed(p.AffineYCoord.ToBigInteger(), curve.m());
		}
	}

	/// <summary>A big number in a prime field (or a scalar), mutable so the routines can fill it.</summary>
	internal sealed class FieldElement {
		internal BcBigInteger Value = BcBigInteger.Zero;
		static readonly SecureRandom Random = new SecureRandom();
		/// <summary>Bytes needed for the value.</summary>
		public int pj { get { return (Value.BitLength + 7) / 8; } }
		/// <summary>dst = the big-endian number in src[offset .. offset+length).</summary>
		public static void M(byte[] src, int offset, int length, FieldElement dst) { dst.Value = new BcBigInteger(1, src, offset, length); }
		/// <summary>dst = value mod modulus.</summary>
		public static void M(FieldElement value, FieldElement modulus, ref FieldElement dst) {
			if (dst == null) dst = new FieldElement();
			dst.Value = value.Value.Mod(modulus.Value);
		}
		/// <summary>Fills dst with the given number of random bytes.</summary>
		public static void r(FieldElement dst, int bytes) { byte[] b = new byte[Math.Max(1, bytes)]; Random.NextBytes(b); dst.Value = new BcBigInteger(1, b); }
		public static bool x(FieldElement value) { return value.Value.SignValue == 0; }
		/// <summary>True when 0 &lt; scalar &lt; order.</summary>
		public static bool H(FieldElement order, FieldElement scalar) { return scalar.Value.SignValue > 0 && scalar.Value.CompareTo(order.Value) < 0; }
	}

	/// <summary>Point arithmetic on the prime-field curves (s: scalar multiple, k: on-curve test, A: compare).</summary>
	internal static class CurvePointOps {
		static ECCurve Curve(FieldElement p, FieldElement a, FieldElement b, FieldElement order) {
			return new FpCurve(p.Value, a.Value, b.Value, order == null ? null : order.Value, BcBigInteger.One);
		}
		/// <summary>(rx, ry) = scalar * (bx, by) on y^2 = x^3 + a x + b over p; b follows from the base point.</summary>
		public static void s(FieldElement bx, FieldElement by, FieldElement p, FieldElement a, FieldElement scalar, int curve, ref FieldElement rx, ref FieldElement ry) {
			BcBigInteger P = p.Value;
			BcBigInteger b = by.Value.Multiply(by.Value).Subtract(bx.Value.Pow(3)).Subtract(a.Value.Multiply(bx.Value)).Mod(P);
			ECCurve c = new FpCurve(P, a.Value, b, null, null);
			ECPoint r = c.CreatePoint(bx.Value, by.Value).Multiply(scalar.Value).Normalize();
			if (r.IsInfinity) throw new CryptographicException("Point at infinity.");
			if (rx == null) rx = new FieldElement();
			if (ry == null) ry = new FieldElement();
			rx.Value = r.AffineXCoord.ToBigInteger();
			ry.Value = r.AffineYCoord.ToBigInteger();
		}
		/// <summary>True when (x, y) lies on y^2 = x^3 + a x + b over p.</summary>
		public static bool k(FieldElement x, FieldElement y, FieldElement a, FieldElement b, FieldElement p, int curve) {
			BcBigInteger P = p.Value;
			BcBigInteger l = y.Value.Multiply(y.Value).Mod(P);
			BcBigInteger r = x.Value.Pow(3).Add(a.Value.Multiply(x.Value)).Add(b.Value).Mod(P);
			return l.Equals(r);
		}
		/// <summary>Compares x and y reduced modulo m: -1, 0 or 1.</summary>
		public static int A(FieldElement x, FieldElement y, FieldElement m) {
			BcBigInteger X = x.Value, Y = y.Value;
			if (!ReferenceEquals(y, m)) { X = X.Mod(m.Value); Y = Y.Mod(m.Value); }
			return Math.Sign(X.CompareTo(Y));
		}
		/// <summary>Big-endian bytes of a fixed length.</summary>
		public static byte[] e(FieldElement value, int length) { return CryptoHelper.Fixed(value.Value, length); }

		// Binary-field (characteristic 2) curves: no such curve data exists in this build.
		public static void G(FieldElement bx, FieldElement by, FieldElement a, FieldElement b, FieldElement p, FieldElement scalar, int curve, ref FieldElement rx, ref FieldElement ry) { throw new CryptographicException("Binary-field curves are not supported."); }
		public static bool S(FieldElement x, FieldElement y, FieldElement a, FieldElement b, FieldElement p, int curve) { throw new CryptographicException("Binary-field curves are not supported."); }
		public static int H(FieldElement x, FieldElement y, FieldElement m) { throw new CryptographicException("Binary-field curves are not supported."); }
	}

	/// <summary>An Ed25519 point (extended coordinates) produced by EdwardsCurveOps.m.</summary>
	internal sealed class Ed25519State {
		internal System.Numerics.BigInteger X, Y, Z, T;
	}
	/// <summary>An Ed448 point, held in its 57-byte encoding.</summary>
	internal sealed class KeccakState {
		internal byte[] Encoded;
	}

	/// <summary>
	/// Edwards and Montgomery curve routines: Ed25519 base-point multiple (m) and encoding (J),
	/// X25519 (v) and X448 (p) scalar multiplication, Ed448 scalar load (ET), base-point multiple
	/// (yE) and encoding (EJ).
	/// </summary>
	internal static class EdwardsCurveOps {
		static readonly System.Numerics.BigInteger Q = System.Numerics.BigInteger.Pow(2, 255) - 19;
		static readonly System.Numerics.BigInteger D = Mod(-121665 * Inv(121666));
		static readonly System.Numerics.BigInteger I = System.Numerics.BigInteger.ModPow(2, (Q - 1) / 4, Q);
		static readonly System.Numerics.BigInteger By = Mod(4 * Inv(5));
		static readonly System.Numerics.BigInteger Bx = RecoverX(By, 0);

		static System.Numerics.BigInteger Mod(System.Numerics.BigInteger v) { v %= Q; return v.Sign < 0 ? v + Q : v; }
		static System.Numerics.BigInteger Inv(System.Numerics.BigInteger v) { return System.Numerics.BigInteger.ModPow(Mod(v), Q - 2, Q); }
		static System.Numerics.BigInteger RecoverX(System.Numerics.BigInteger y, int sign) {
			System.Numerics.BigInteger xx = Mod((y * y - 1) * Inv(D * y * y + 1));
			System.Numerics.BigInteger x = System.Numerics.BigInteger.ModPow(xx, (Q + 3) / 8, Q);
			if (Mod(x * x - xx) != 0) x = Mod(x * I);
			if ((int)(x % 2) != sign) x = Q - x;
			return x;
		}
		static void Add(Ed25519State p, Ed25519State q, Ed25519State r) {
			var A = Mod((p.Y - p.X) * (q.Y - q.X));
			var B = Mod((p.Y + p.X) * (q.Y + q.X));
			var C = Mod(2 * p.T * q.T * D);
			var Dd = Mod(2 * p.Z * q.Z);
			var E = B - A; var F = Dd - C; var G = Dd + C; var H = B + A;
			r.X = Mod(E * F); r.Y = Mod(G * H); r.T = Mod(E * H); r.Z = Mod(F * G);
		}
		/// <summary>point = s * B, where s is the little-endian 32-byte (clamped) scalar at the start of scalar.</summary>
		public static void m(ref Ed25519State point, byte[] scalar) {
			byte[] le = new byte[33];
			Buffer.BlockCopy(scalar, 0, le, 0, 32);
			System.Numerics.BigInteger s = new System.Numerics.BigInteger(le);
			var result = new Ed25519State { X = 0, Y = 1, Z = 1, T = 0 };
			var add = new Ed25519State { X = Bx, Y = By, Z = 1, T = Mod(Bx * By) };
			while (s > 0) {
				if (!s.IsEven) Add(result, add, result);
				Add(add, add, add);
				s >>= 1;
			}
			point = result;
		}
		/// <summary>The 32-byte encoding: y little-endian with the sign of x in the top bit.</summary>
		public static void J(byte[] output, Ed25519State point) {
			var zi = Inv(point.Z);
			var x = Mod(point.X * zi); var y = Mod(point.Y * zi);
			byte[] le = y.ToByteArray();
			Array.Clear(output, 0, 32);
			Buffer.BlockCopy(le, 0, output, 0, Math.Min(32, le.Length));
			if (!x.IsEven) output[31] |= 0x80;
		}
		/// <summary>X25519: output = scalar * u.</summary>
		public static void v(byte[] scalar, byte[] u, byte[] output) { Org.BouncyCastle.Math.EC.Rfc7748.X25519.ScalarMult(scalar, 0, u, 0, output, 0); }
		/// <summary>X448: output = scalar * u.</summary>
		public static void p(byte[] scalar, byte[] u, byte[] output) { Org.BouncyCastle.Math.EC.Rfc7748.X448.ScalarMult(scalar, 0, u, 0, output, 0); }

		/// <summary>Loads the little-endian Ed448 scalar (56 bytes) into 14 words.</summary>
		public static void ET(ref uint[] scalar, byte[] data) {
			if (scalar == null || scalar.Length < 14) scalar = new uint[14];
			for (int n = 0; n < 14; n++) scalar[n] = BitConverter.ToUInt32(data, n * 4);
		}
		/// <summary>point = scalar * B on Ed448 (BouncyCastle's base-point routine).</summary>
		public static void yE(KeccakState point, uint[] scalar) {
			byte[] k = new byte[57];
			for (int n = 0; n < 14; n++) Buffer.BlockCopy(BitConverter.GetBytes(scalar[n]), 0, k, n * 4, 4);
			byte[] r = new byte[57];
			MethodInfo mult = typeof(Org.BouncyCastle.Math.EC.Rfc8032.Ed448).GetMethod("ScalarMultBaseEncoded", BindingFlags.NonPublic | BindingFlags.Static);
			if (mult == null) throw new CryptographicException("Ed448 is not available.");
			mult.Invoke(null, new object[] { k, r, 0 });
			point.Encoded = r;
		}
		public static void EJ(byte[] output, KeccakState point) { Buffer.BlockCopy(point.Encoded, 0, output, 0, 57); }
	}

	/// <summary>SHAKE256 as a HashAlgorithm; L sets the output length in bits.</summary>
	internal sealed class ShakeHash : HashAlgorithm {
		readonly Org.BouncyCastle.Crypto.Digests.ShakeDigest shake = new Org.BouncyCastle.Crypto.Digests.ShakeDigest(256);
		int bits = 512;
		public ShakeHash() { HashSizeValue = bits; }
		public void L(int outputBits) { bits = outputBits; HashSizeValue = outputBits; }
		public override void Initialize() { shake.Reset(); }
		protected override void HashCore(byte[] array, int ibStart, int cbSize) { shake.BlockUpdate(array, ibStart, cbSize); }
		protected override byte[] HashFinal() { byte[] r = new byte[bits / 8]; shake.OutputFinal(r, 0, r.Length); return r; }
	}
}
