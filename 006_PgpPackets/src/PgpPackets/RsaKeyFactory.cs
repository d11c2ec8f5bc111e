/*
 * Turns RSA key specifications into key objects. CreateSigner accepts only a PrimePair and yields
 * RsaPublicKey. CreateVerifier accepts only a ValuePair and yields RsaPrivateKey when the spec is
 * also PrivateKeyParts; otherwise it yields RsaPublicKeyParts, holding just the modulus and public
 * exponent. Other spec types throw. Each key keeps the numbers read from its spec, not the spec
 * itself, and equals any object of its components interface with the same numbers.
 */
using System;

namespace PgpPackets {
	/// <summary>
	/// Describes a RSA key pair
	/// </summary>
	internal sealed class RsaKeyFactory : PrivateKeyAlgorithm {

		internal RsaKeyFactory(): base(null) {}
		internal RsaKeyFactory(string sProvider) : base(sProvider) {}

		public override CryptoKey CreateSigner(AsymmetricParameters oKeySpec) {
			if (!(oKeySpec is PrimePair)) {
				throw new Exception("KeySpec must be an RSA public key spec.");
			}
			return new RsaPublicKey((PrimePair)oKeySpec);
		}

		public override IPrivateKeyData CreateVerifier(AsymmetricParameters oKeySpec) {
			if (!(oKeySpec is ValuePair)) {
				throw new Exception("KeySpec must be an RSA public key spec.");
			} else {
				// This narrower test has to come before the fallback; without it, full private
				// specs would keep only the modulus and public exponent.
				if (oKeySpec is PrivateKeyParts) {
					return new RsaPrivateKey((PrivateKeyParts) oKeySpec);
				} else {
					return new RsaPublicKeyParts((ValuePair) oKeySpec);
				}
			}
		}

		/// <summary>
		/// Describes a RSA public key
		/// </summary>
		private sealed class RsaPublicKey : RsaPublicComponents, CryptoKey, IKeyInfo, IKeyMarker {
		
			private BigNumber modulus = null;
			private BigNumber exponent = null;
        		
			internal RsaPublicKey(PrimePair ksPublicKey) {
				// The spec's first value is taken as the modulus and its second as the exponent.
				modulus = ksPublicKey.GetFirstPrime();
				exponent = ksPublicKey.GetSecondPrime();
			}

			public BigNumber Exponent() {
				return exponent;
			}

			public BigNumber Modulus() {
				return modulus;
			}

			/// <summary>
			/// Builds three parts with fresh Asn1Builder instances: the identifier for OID
			/// 1.2.840.113549.1.1.1 (rsaEncryption), then the modulus and exponent, then both parts
			/// combined.
			/// </summary>
			public byte[] EncodePublicKey() {
				Asn1Builder rsaKey = new Asn1Builder();
				rsaKey.b("1.2.840.113549.1.1.1");
				rsaKey.eA();
				byte[] algIDSeq = rsaKey.eO();

				rsaKey = new Asn1Builder();
				rsaKey.C(modulus.H(), 2);
				rsaKey.C(exponent.H(), 2);
				rsaKey.ef();
				byte[] keyData = rsaKey.eO();
				// The key bytes are shifted one place so that the first byte holds 0, the
				// unused-bit count that starts DER BIT STRING content, matching tag 3 below.
				byte[] paddedKeyData = new byte[keyData.Length + 1];
				Array.Copy(keyData, 0, paddedKeyData, 1, keyData.Length);
				paddedKeyData[0] = 0;
        			
				rsaKey = new Asn1Builder();
				rsaKey.C(algIDSeq, 48);
				rsaKey.C(paddedKeyData, 3);
				rsaKey.ef();
				return rsaKey.eO();
        			
			}

			public override int GetHashCode() {
				return base.GetHashCode();
			}

			/// <summary>
			/// Any RsaPublicComponents with an equal modulus and exponent is equal, whatever its
			/// class; null gives false.
			/// </summary>
			public override bool Equals(object obj) {
				if (!(obj is RsaPublicComponents)) {
					return false;
				}
				RsaPublicComponents pubKey = (RsaPublicComponents) obj;
				return (pubKey.Modulus().Equals(modulus) && pubKey.Exponent().Equals(exponent));
			}
		}
		
        	
		/// <summary>
		/// Public-only key for a ValuePair that is not PrivateKeyParts: the left value is the
		/// modulus and the right value the public exponent.
		/// </summary>
		private sealed class RsaPublicKeyParts : RsaKeyComponents, IPrivateKeyData, IKeyInfo, IKeyMarker {
			private BigNumber modulus = null;
			private BigNumber publicExponent = null;

			internal RsaPublicKeyParts(ValuePair oKeySpec) {
				modulus = oKeySpec.GetLeftValue();   // Modulus
				publicExponent = oKeySpec.GetRightValue();
			}

			public BigNumber PublicExponent() {
				return publicExponent;
			}

			public BigNumber Modulus() {
				return modulus;
			}

			/// <summary>
			/// Callers receive null and must handle it instead of expecting encoded bytes.
			/// </summary>
			public byte[] Encode() {
				return null;  // not supporting export PKCS#8 privatekey yet
			}

			public override int GetHashCode() {
				return base.GetHashCode();
			}
          
			/// <summary>
			/// Compares only the modulus and public exponent, against any RsaKeyComponents.
			/// </summary>
			public override bool Equals(object obj) {
				if (!(obj is RsaKeyComponents)) {
					return false;
				}
				RsaKeyComponents kpriv = (RsaKeyComponents) obj;
				return (kpriv.Modulus().Equals(modulus) && kpriv.PublicExponent().Equals(publicExponent));
			}
		}
		
          
		/// <summary>
		/// Holds all eight RSA values read from a PrivateKeyParts; none is checked for null.
		/// </summary>
		private sealed class RsaPrivateKey : RsaPrivateComponents, RsaKeyComponents, IPrivateKeyData, IKeyInfo, IKeyMarker {
			private BigNumber modulus = null;
			private BigNumber publicExponent = null;
			private BigNumber privateExponent = null;
			private BigNumber prime1 = null;
			private BigNumber prime2 = null;
			private BigNumber exponent1 = null;
			private BigNumber exponent2 = null;
			private BigNumber coefficient = null;

			internal RsaPrivateKey(PrivateKeyParts ksSourceKeySpec) {
				// Pack parameters from provided key spec into type fields
				modulus =  ksSourceKeySpec.GetLeftValue();
				publicExponent = ((ValuePair) ksSourceKeySpec).GetRightValue();
				privateExponent = ksSourceKeySpec.GetPrime1();
				prime1 = ksSourceKeySpec.GetPrime2();
				prime2 = ksSourceKeySpec.GetExponent1();
				exponent1 = ksSourceKeySpec.GetRightValue();
				exponent2 = ksSourceKeySpec.GetCoefficient();
				coefficient = ksSourceKeySpec.GetPrivateExponent();
			}

			public BigNumber PrivateExponent() {
				return privateExponent;
			}

			public BigNumber Prime1() {
				return prime1;
			}

			public BigNumber Prime2() {
				return prime2;
			}

			public BigNumber Exponent1() {
				return exponent1;
			}

			public BigNumber Exponent2() {
				return exponent2;
			}

			public BigNumber Coefficient() {
				return coefficient;
			}

			public BigNumber PublicExponent() {
				return publicExponent;
			}

			public BigNumber Modulus() {
				return modulus;
			}

			/// <summary>
			/// Builds the identifier first, then one block with the eight numbers in the order
			/// written below, then wraps both; keyData goes in with 4, the DER OCTET STRING tag.
			/// </summary>
			public byte[] EncodePkcs1() {
				Asn1Builder rsaKey = new Asn1Builder();
				rsaKey.b("1.2.840.113549.1.1.1");
				rsaKey.eA();
				byte[] algIDSeq = rsaKey.eO();
				
				rsaKey = new Asn1Builder();
				rsaKey.o(0);
				rsaKey.C(modulus.H(), 2);
				rsaKey.C(privateExponent.H(), 2);
				rsaKey.C(publicExponent.H(), 2);
				rsaKey.C(prime1.H(), 2);
				rsaKey.C(prime2.H(), 2);
				rsaKey.C(exponent1.H(), 2);
				rsaKey.C(exponent2.H(), 2);
				rsaKey.C(coefficient.H(), 2);
				rsaKey.ef();
				byte[] keyData = rsaKey.eO();

				rsaKey = new Asn1Builder();
				rsaKey.o(0);
				rsaKey.C(algIDSeq, 48);
				rsaKey.C(keyData, 4);
				rsaKey.ef();
				return rsaKey.eO();
			}
          
			public override int GetHashCode() {
				return base.GetHashCode();
			}
          
			/// <summary>
			/// Requires all eight values to match, against any RsaPrivateComponents implementation;
			/// a null or foreign object gives false.
			/// </summary>
			public override bool Equals(object obj) {
				if (!(obj is RsaPrivateComponents)) {
					return false;
				}
				RsaPrivateComponents pKey = (RsaPrivateComponents) obj;
				return (pKey.Modulus().Equals(modulus)
					&& pKey.PrivateExponent().Equals(privateExponent)
					&& pKey.PublicExponent().Equals(publicExponent)
					&& pKey.Prime1().Equals(prime1)
					&& pKey.Prime2().Equals(prime2)
					&& pKey.Exponent1().Equals(exponent1)
					&& pKey.Exponent2().Equals(exponent2)
					&& pKey.Coefficient().Equals(coefficient));
			}
		}
	}
}
