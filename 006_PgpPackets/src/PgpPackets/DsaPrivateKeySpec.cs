/*
 * Immutable holder for a DSA private value x with domain numbers p, q and g; its PublicValue
 * accessor returns x, and DsaKeyFactory reads it from there. Arguments are stored unchecked.
 */
namespace PgpPackets {
	/// <summary>
	/// Describes a DSA private key
	/// </summary>
	internal sealed class DsaPrivateKeySpec : AsymmetricParameters {
		private BigNumber keyValue = null;
		private BigNumber prime = null;
		private BigNumber subPrime = null;
		private BigNumber generator = null;
    
		public DsaPrivateKeySpec(BigNumber x, BigNumber p, BigNumber q, BigNumber g) {
			keyValue = x;
			prime = p;
			subPrime = q;
			generator = g;
		}

		public BigNumber PublicValue() {
			return keyValue;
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
