using System;
using System.Security.Principal;
using nsoftware.Sys.Internal.Public;

namespace PgpPackets {
	/// <summary>
	/// Elliptic curve parameter field.
	/// </summary>
	internal sealed class EcCurve {
		private FiniteField field = null;
		private BigNumber a = null;
		private BigNumber b = null;
		private byte[] seed = null;
    
		/// <summary>
		/// Constructor that takes a field, its two coefficients, <tt>a</tt> and
		/// <tt>b</tt>, and an optional seed.
		/// </summary>
		public EcCurve(FiniteField field, BigNumber a, BigNumber b, byte[] seed) {
			bool pt000 = field == null;
			if (pt000) {
				throw new System.NullReferenceException("field is null");
			}
			pt000 = a == null;
			if (pt000) {
				throw new System.NullReferenceException("first coefficient is null");
			}
			pt000 = b == null;
			if (pt000) {
				throw new System.NullReferenceException("second coefficient is null");
			}

			// Check that the coefficients fit the field
			CheckElement(field, a, "first coefficient");
			CheckElement(field, b, "second coefficient");
			this.field = field;
			this.a = a;
			this.b = b;
			pt000 = seed != null;
			if (pt000) {
				this.seed = StringUtil.o(seed);
			}
		}
    
		/// <summary>
		/// Returns the field upon which the curve is defined.
		/// </summary>
		public FiniteField Field() {
			return field;
		}
    
		/// <summary>
		/// Returns the first coefficient of the elliptic curve.
		/// </summary>
		public BigNumber CoefficientA() {
			return a;
		}

		/// <summary>
		/// Returns the second coefficient of the elliptic curve.
		/// </summary>
		public BigNumber CoefficientB() {
			return b;
		}

		/// <summary>
		/// Returns the elliptic curve seed or null if the <tt>seed</tt> is null.
		/// </summary>
		public byte[] Seed() {
			return (seed == null) ? null : ((byte[]) StringUtil.o(seed));
		}
    
		/// <summary>
		/// Curves are equal when field, both coefficients and seed match. The seed test passes only
		/// when both seeds are null or are the same array object.
		/// </summary>
		public override bool Equals(Object object0) {
			bool pt000 = object.ReferenceEquals(null, object0);
			if (pt000)
				return false;
			pt000 = object.ReferenceEquals(this, object0);
			if (pt000)
				return true;

			pt000 = object0.GetType() != this.GetType();

			if (pt000)
				return false;

			EcCurve other = (EcCurve)object0;

			return this.field.Equals(other.field) && this.a.Equals(other.a)
				&& b.Equals(other.b)
				&& object.Equals(seed, other.seed);
		}

		/// <summary>
		/// Mixes shifted hashes of field, a and b with the seed length, or 0 when there is no seed.
		/// Shifts past 32 bits drop high bits without error.
		/// </summary>
		public override int GetHashCode() {
			return (((this.field.GetHashCode() << 6) + (this.a.GetHashCode() << 4)) +
				(b.GetHashCode() << 2)) + ((seed == null) ? 0: seed.Length);
		}
        
		private static void CheckElement(FiniteField field, BigNumber value0, String value_name) {

			// Only prime fields are range-checked. A coefficient over any other field type passes
			// unchecked.
			bool pt000 = field is PrimeField;
			if (pt000) {
			PrimeField ofpField = ((PrimeField)field);
			BigNumber n_p = ofpField.Prime();
			pt000 = n_p.uh(value0) != 1;
			if (pt000)
				throw new System.ArgumentException(value_name + " is too large");
			pt000 = value0.L() < 0;
			if (pt000)
				throw new System.ArgumentException(value_name + " is negative");
			}
		}
	}
}
