/*
 * Turns DSA key specifications into key objects. CreateSigner wraps a DsaKeyParameters as a public
 * key and CreateVerifier wraps a DsaPrivateKeySpec as a private key; each throws for any other
 * spec type. Both key classes copy the value and the p, q and g numbers into their own
 * DsaDomainParameters, encode themselves with Asn1Builder, and equal any object of the matching
 * components interface that has the same numbers.
 */
using System;

namespace PgpPackets {
	internal sealed class DsaKeyFactory : PrivateKeyAlgorithm {

		internal DsaKeyFactory(): base(null) {}
		internal DsaKeyFactory(string sProvider) : base(sProvider) {}

		/// <summary>
		/// Only the runtime type is checked; a null spec also fails the is test and throws.
		/// </summary>
		public override CryptoKey CreateSigner(AsymmetricParameters oKeySpec) {
			if (!(oKeySpec is DsaKeyParameters)) {
				throw new Exception("KeySpec must be a DSA public key spec.");
			}
			return new DsaPublicKey((DsaKeyParameters)oKeySpec);
		}

		public override IPrivateKeyData CreateVerifier(AsymmetricParameters oKeySpec) {
			if (!(oKeySpec is DsaPrivateKeySpec)) {
				throw new Exception("KeySpec must be a DSA public key spec.");
			}
			return new DsaPrivateKey((DsaPrivateKeySpec)oKeySpec);
		}

		/// <summary>
		/// Immutable p, q, g holder, one per key, so keys keep no reference to the spec they came
		/// from.
		/// </summary>
		private sealed class DsaDomainParameters : DsaParameterSet {
			private BigNumber prime = null;
			private BigNumber subPrime = null;
			private BigNumber generator = null;

			internal DsaDomainParameters(BigNumber p, BigNumber q, BigNumber g) {
				prime = p;
				subPrime = q;
				generator = g;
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



		private sealed class DsaPublicKey : DsaPublicComponents, IDsaKey, CryptoKey, IKeyInfo {
			private BigNumber publicValue = null;
			private DsaParameterSet parameters = null;
        
			internal DsaPublicKey(DsaKeyParameters ksPublicKey) {
				publicValue = ksPublicKey.PublicValue();
				parameters = new DsaDomainParameters(
					ksPublicKey.Prime(),
					ksPublicKey.SubPrime(),
					ksPublicKey.Generator()
				);
			}

			public BigNumber PublicValue() {
				return publicValue;
			}

			public DsaParameterSet Parameters() {
				return parameters;
			}

			/// <summary>
			/// Builds the encoding in stages, each with a fresh Asn1Builder: first p, q and g, then
			/// the id-dsa identifier with those parameters, then the public value, and last the
			/// identifier block together with the key bytes.
			/// </summary>
			public byte[] EncodePublicKey() {
				Asn1Builder q = new Asn1Builder();
				q.C(parameters.Prime().H(), 2);
				q.C(parameters.SubPrime().H(), 2);
				q.C(parameters.Generator().H(), 2);
				byte[] algParams = q.eO();
        			
				q = new Asn1Builder();
				q.b("1.2.840.10040.4.1");
				q.C(algParams, 48);
				byte[] algIDSequence = q.eO();
        			
				q = new Asn1Builder();
				q.C(publicValue.H(), 2);
				byte[] keydata = q.eO();
				// A new array starts zero-filled, so copying at offset 1 leaves a leading 0, the
				// unused-bit count that opens DER BIT STRING content; 3 below is that tag and 48
				// is SEQUENCE.
				byte[] paddedKeydata = new byte[keydata.Length + 1];
				Array.Copy(keydata, 0, paddedKeydata, 1, keydata.Length);
				keydata[0] = 0;
				q = new Asn1Builder();
				q.C(algIDSequence, 48);
				q.C(paddedKeydata, 3);
				q.ef();
				return q.eO();
			}
       
			public override int GetHashCode() {
				return base.GetHashCode();
			}
       
			/// <summary>
			/// Accepts any DsaPublicComponents, not only this class, and compares p, q, g and the
			/// public value; a null or another type gives false.
			/// </summary>
			public override bool Equals(object obj) {
				if (!(obj is DsaPublicComponents)) {
					return false;
				}
				DsaPublicComponents kpub = (DsaPublicComponents) obj;
				DsaParameterSet pSpec = kpub.Parameters();
				return (pSpec.Prime().Equals(parameters.Prime())
					&& pSpec.SubPrime().Equals(parameters.SubPrime())
					&& pSpec.Generator().Equals(parameters.Generator())
					&& kpub.PublicValue().Equals(publicValue));
			}
		}


		private sealed class DsaPrivateKey : DsaKeyComponents, IDsaKey, IPrivateKeyData, IKeyInfo {
			private BigNumber keyValue = null;
			private DsaParameterSet parameters = null;
    
			internal DsaPrivateKey(DsaPrivateKeySpec ksPrivateKey) {
				keyValue = ksPrivateKey.PublicValue();
				parameters = new DsaDomainParameters(
					ksPrivateKey.Prime(),
					ksPrivateKey.SubPrime(),
					ksPrivateKey.Generator()
				);
			}

			public BigNumber PublicValue() {
				return keyValue;
			}

			public DsaParameterSet Parameters() {
				return parameters;
			}

			/// <summary>
			/// Same staging as the public encoding, except that the key value block is passed with
			/// 4, the DER OCTET STRING tag, with no padded bit string.
			/// </summary>
			public byte[] EncodePrivateKey() {
				Asn1Builder temp = new Asn1Builder();
				temp.C(parameters.Prime().H(), 2);
				temp.C(parameters.SubPrime().H(), 2);
				temp.C(parameters.Generator().H(), 2);
				byte[] algParams = temp.eO();
				temp = new Asn1Builder();
				temp.b("1.2.840.10040.4.1");   // ANSI X9.57 id-dsa
				temp.C(algParams, 48);
				byte[] algIDSequence = temp.eO();
				temp = new Asn1Builder();
				temp.C(keyValue.H(), 2);
				byte[] keydata = temp.eO();
				
				temp = new Asn1Builder();
				temp.o(0);
				temp.C(algIDSequence, 48);
				temp.C(keydata, 4);
				temp.ef();
				return temp.eO();
			}
        	
			public override int GetHashCode() {
				return base.GetHashCode();
			}
        
			/// <summary>
			/// Matches any DsaKeyComponents whose three domain numbers and value equal this key's.
			/// </summary>
			public override bool Equals(object obj) {
				if (!(obj is DsaKeyComponents)) {
					return false;
				}
				DsaKeyComponents kpriv = (DsaKeyComponents) obj;
				DsaParameterSet pspec = kpriv.Parameters();
				return (pspec.Prime().Equals(parameters.Prime())
					&& pspec.SubPrime().Equals(parameters.SubPrime())
					&& pspec.Generator().Equals(parameters.Generator())
					&& kpriv.PublicValue().Equals(keyValue));
			}
		}
	}
}
