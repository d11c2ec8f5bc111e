using System;

namespace PgpPackets {
	/// <summary>
	/// Affine coordinate.
	/// </summary>
	internal sealed class EcPoint {
		private BigNumber affineX = null;
		private BigNumber affineY = null;

		/// <summary>
		/// This is the only instance with null coordinates, since the private constructor is used
		/// for it alone.
		/// </summary>
		public static readonly EcPoint Infinity = new EcPoint();

		private EcPoint() {
			affineX = affineY = null;
		}

		/// <summary>
		/// Constructor taking x and y as BigIntegers.
		/// <para>This method does not check whether the point is actually on the elliptic curve or not.</para>
		/// </summary>
		/// <param name="x">affine x coordinate as a nonnull BigInteger</param>
		/// <param name="y">affine y coordinate as a nonnull BigInteger</param>
		public EcPoint(BigNumber x, BigNumber y) {
			// The non-short-circuit | evaluates both tests; a null in either coordinate throws.
			bool pt00 = x == null | y == null;
			if (pt00) {
				throw new System.NullReferenceException("Affine coordinate x or y is null");
			}

			this.affineX = x;
			this.affineY = y;
		}

		/// <summary>
		/// Returns the affine x coordinate.
		/// </summary>
		public BigNumber X() {
			return affineX;
		}

		/// <summary>
		/// Returns the affine y coordinate.
		/// </summary>
		public BigNumber Y() {
			return affineY;
		}

		public override bool Equals(Object object0) {
			if (object.ReferenceEquals(null, object0))
				return false;
			if (object.ReferenceEquals(this, object0))
				return true;

			// the point at infinity equals only itself
			if (object.ReferenceEquals(this, Infinity))
				return false;

			// The class is sealed, so this check rejects only objects that are not points.
			if (object0.GetType() != this.GetType())
				return false;

			return this.affineX.Equals(((EcPoint)object0).affineX) && affineY.Equals(((EcPoint)object0).affineY);
		}

		/// <summary>
		/// Infinity hashes to 0, which keeps its null coordinates from being read.
		/// </summary>
		public override int GetHashCode() {
			if (Equals(Infinity))
				return 0;
			return affineX.GetHashCode() << 5 + affineY.GetHashCode();
		}
	}
}
