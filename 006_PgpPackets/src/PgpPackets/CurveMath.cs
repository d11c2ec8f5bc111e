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

	/// <summary>X25519 (v) and X448 (p) scalar multiplication.</summary>
	internal static class EdwardsCurveOps {
		/// <summary>X25519: output = scalar * u.</summary>
		public static void v(byte[] scalar, byte[] u, byte[] output) { Org.BouncyCastle.Math.EC.Rfc7748.X25519.ScalarMult(scalar, 0, u, 0, output, 0); }
		/// <summary>X448: output = scalar * u.</summary>
		public static void p(byte[] scalar, byte[] u, byte[] output) { Org.BouncyCastle.Math.EC.Rfc7748.X448.ScalarMult(scalar, 0, u, 0, output, 0); }

	}
}
