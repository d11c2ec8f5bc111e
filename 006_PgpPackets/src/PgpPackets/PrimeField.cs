using System;

namespace PgpPackets {

	/// <summary>
	/// Finite field of prime order.
	/// </summary>
	internal sealed class PrimeField : FiniteField {
		private BigNumber prime = null;
    
		/// <summary>
		/// Pre: P must be prime! and is the modulus of this field.
		/// </summary>
		/// <param name="p">the modulus</param>
		public PrimeField(BigNumber p) {
			bool pt000 = p == null;
			if (pt000) throw new System.NullReferenceException("P is null");
			pt000 = p.L() != 1;
			if (pt000) throw new System.ArgumentException("P is not positive");
			this.prime = p;
		}

		public int BitLength() { return prime.a(); }
    
		/// <summary>
		/// Returns the prime modulus that defines this field.
		/// </summary>
		public BigNumber Prime() { return prime; }

		/// <summary>
		/// Fields are equal when their primes are equal. GetHashCode uses the same prime, so equal
		/// fields hash alike.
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
			return this.prime.Equals(((PrimeField)object0).prime);
		}
		
		public override int GetHashCode() {
			return prime.GetHashCode();
		}
    
	}
}
