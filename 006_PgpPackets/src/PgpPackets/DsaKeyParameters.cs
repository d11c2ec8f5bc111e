/*
 * Immutable holder for a DSA public value y with domain numbers p, q and g, which DsaKeyFactory
 * copies into a public key; no argument is checked, so nulls are kept as given.
 */
namespace PgpPackets {
	/// <summary>
	/// Describes a DSA public key
	/// </summary>
	internal sealed class DsaKeyParameters : AsymmetricParameters {
		private BigNumber publicValue = null;
		private BigNumber prime = null;
		private BigNumber subPrime = null;
		private BigNumber generator = null;
    
		public DsaKeyParameters(BigNumber y, BigNumber p, BigNumber q, BigNumber g) {
			publicValue = y;
			prime = p;
			subPrime = q;
			generator = g;
		}

		public BigNumber PublicValue() {
			return publicValue;
		}

		public BigNumber Prime() {
			return prime;
		}

		public BigNumber SubPrime() {
			return subPrime;
		}

		public BigNumber Generator() {
			return generator;
		}
	}
}
