/*
 * Wraps EdDSA public key bytes with their variant, encodes them with the variant's OID through
 * SubjectPublicKeyEncoder, and compares keys by their bytes.
 */
using System.Security.Cryptography;
namespace PgpPackets
{
    sealed class EdDsaPublicKey : CryptoKey, IKeyInfo
    {
        private byte[] publicKey;
        private EdDsaAlgorithm algorithm;
        public EdDsaPublicKey(byte[] publicKey, EdDsaAlgorithm algorithm) : base()
        {
            this.algorithm = algorithm;
            this.publicKey = publicKey;
        }
        public int PublicKeyLength()
        {
            return (publicKey == null) ? 0 : publicKey.Length;
        }
        public byte[] Encode()
        {
            SubjectPublicKeyEncoder encoder = new SubjectPublicKeyEncoder();
            encoder.l = EdDsaKeyData.GetOid(algorithm.GetAlgorithm());
            encoder.M = publicKey;
            return encoder.h();
        }
        public EdDsaAlgorithm GetAlgorithm()
        {
            return algorithm;
        }
        public byte[] GetPublicKey()
        {
            return publicKey;
        }
        /// <summary>
        /// Equality looks only at the public key bytes, through ByteBuffer.l, so keys with equal
        /// bytes but different variants compare equal.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (!(obj is EdDsaPublicKey))
            {
                return false;
            }
            EdDsaPublicKey other = (EdDsaPublicKey)obj;
            return ByteBuffer.l(GetPublicKey(), other.GetPublicKey());
        }
        public override int GetHashCode()
        {
            return base.GetHashCode();
        }
    }
}
