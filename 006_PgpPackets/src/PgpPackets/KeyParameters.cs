using System;
using System.Security.Principal;
using nsoftware.MeltaBex;
using nsoftware.Sys.Internal.Public;

namespace PgpPackets {
	/// <summary>
	/// Holds elliptic curve domain parameters.
	/// </summary>
	internal sealed class KeyParameters {
		private EcCurve curve = null;
		private EcPoint generator = null;
		private BigNumber order = null;
		private int cofactor = 0;
    
		/// <summary>
		/// A null curve, base point or order throws. The order is kept only when n.L() is exactly
		/// 1, and the cofactor must be 1 or more.
		/// </summary>
		public KeyParameters(EcCurve curve, EcPoint g, BigNumber n, int h) {
			bool pt000 = curve == null;
			if (pt000) throw new System.NullReferenceException("Curve is null");

			pt000 = g == null;
			if (pt000) throw new System.NullReferenceException("G is null");

			pt000 = n == null;
			if (pt000) throw new System.NullReferenceException("N is null");

			pt000 = n.L() != 1;
			if (pt000) throw new System.ArgumentException("N is not positive");

			pt000 = h <= 0;
			if (pt000) throw new System.ArgumentException("H is not positive");

			this.curve = curve;
			this.generator = g;
			this.order = n;
			this.cofactor = h;
		}
    
		/// <summary>
		/// Returns the elliptic curve.
		/// </summary>
		public EcCurve Curve() { return curve; }

		/// <summary>
		/// Returns the affine coordinate base point.
		/// </summary>
		public EcPoint Generator() {
			return generator;
		}

		/// <summary>
		/// Returns the order of the base point.
		/// </summary>
		public BigNumber Order() {
			return order;
		}
    
	}
}
