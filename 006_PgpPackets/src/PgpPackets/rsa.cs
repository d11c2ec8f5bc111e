/*
 * Chooses a private key algorithm object from a name and defines the parameter holders passed to
 * such objects. CreateNamed maps "RSA" to OM and "DSA" to Of, handing over the optional encryption
 * algorithm name, and Create does the same with none. The holder classes only store the big
 * numbers given to their constructors.
 */
using System;
using System.Security.Cryptography;
using System.Linq;

namespace PgpPackets {
	// Base for private key algorithms, created from an algorithm name.
	internal abstract class PrivateKeyAlgorithm {
		/**
		 * Create a generator suitable for signing. 
		 **/
		public abstract CryptoKey CreateSigner(AsymmetricParameters pk) ;

		public abstract IPrivateKeyData CreateVerifier(AsymmetricParameters pk) ;
		
		protected string AlgorithmName=null;
		
		protected PrivateKeyAlgorithm(string algorithm ) {
		  AlgorithmName = algorithm;
    }

		public static PrivateKeyAlgorithm Create(string algorithm) {
			return CreateNamed(algorithm, null);
		}
		
		/** 
		 * Create the algorithm for "RSA" or "DSA"; any other name throws.
		 */
		public static PrivateKeyAlgorithm CreateNamed(string algorithm, string encryptionAlgorithm) {
			// Names are matched exactly and case-sensitively, so "rsa" reaches the exception; a
			// null name throws before any match.
			if (algorithm.Equals("RSA"))
				return new OM(encryptionAlgorithm);

			if (algorithm.Equals("DSA"))
				return new Of(encryptionAlgorithm);

			throw new System.Exception("Unknown private key algorithm: " + algorithm);
		}
  }

	internal sealed class PrimePair:AsymmetricParameters {
		private BigNumber first=null;
		private BigNumber second=null;
		public PrimePair(BigNumber x, BigNumber w) {
			first = x;
			second = w;
		}
		public BigNumber GetFirstPrime() {return first;}
		public BigNumber GetSecondPrime() {return second;}
	}

	internal class ValuePair:AsymmetricParameters {
		private BigNumber left=null;
		private BigNumber right=null;
		public ValuePair(BigNumber n, BigNumber e) {
			left = n;
			right = e;
		}
		public BigNumber GetLeftValue() {return left;}
		public BigNumber GetRightValue() {return right;}
	}

	internal sealed class PrivateKeyParts:ValuePair {
		private BigNumber prime1=null;
		private BigNumber prime2=null;
		private BigNumber exponent1=null;
		private BigNumber exponent2=null;
		private BigNumber coefficient=null;
		private BigNumber privateExponent=null;

		/// <summary>
		/// Arguments come in the order n, p, e, q, dp, dq, u, d, not the order the fields are
		/// listed, and n with e go to the ValuePair base.
		/// </summary>
		public PrivateKeyParts(BigNumber n, BigNumber p, BigNumber e, BigNumber q, BigNumber dp, BigNumber dq, BigNumber u, BigNumber d) : 
            base(n, e) {
			prime1 = p;
			prime2 = q;
			exponent1 = dp;
			exponent2 = dq;
			coefficient = u;
			privateExponent = d;
		}

		public BigNumber GetPrime1() {return prime1;}
		public BigNumber GetPrime2() {return prime2;}
		public BigNumber GetExponent1() {return exponent1;}
		public new BigNumber GetRightValue() {return exponent2;}
        public BigNumber GetCoefficient() { return coefficient; }
        public BigNumber GetPrivateExponent() { return privateExponent; }
	}
}
