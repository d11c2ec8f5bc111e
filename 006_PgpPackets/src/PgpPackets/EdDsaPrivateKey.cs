/*
 * Keeps EdDSA private and public key bytes, a curve name and the variant, and encodes them with
 * the OID that EdDsaKeyData.GetOid picks from the variant.
 */
using System.Security.Cryptography;
namespace PgpPackets
{
    sealed class EdDsaPrivateKey : IPrivateKeyData, IKeyInfo
    {
        private byte[] privateKey;
        private byte[] publicKey;
        private string curveName;
        private EdDsaAlgorithm algorithm;
        public EdDsaPrivateKey(byte[] privateKey, byte[] publicKey, string curveName, EdDsaAlgorithm algorithm) : base()
        {
            this.algorithm = algorithm;
            this.privateKey = privateKey;
            this.publicKey = publicKey;
            this.curveName = curveName;
        }
        public int PrivateKeyLength()
        {
            return (privateKey == null) ? 0 : privateKey.Length;
        }
        /// <summary>
        /// The public key may be null when the key data held only private bytes, and it is passed
        /// to the encoder as is.
        /// </summary>
        public byte[] Encode()
        {
            EdDsaPrivateKeyEncoder encoder = new EdDsaPrivateKeyEncoder();
            encoder.c = EdDsaKeyData.GetOid(algorithm.GetAlgorithm());
            encoder.atc = privateKey;
            encoder.L = publicKey;
            return encoder.h();
        }
        public byte[] GetPrivateKey()
        {
            return privateKey;
        }
        public EdDsaAlgorithm GetAlgorithm()
        {
            return algorithm;
        }
    }
}
