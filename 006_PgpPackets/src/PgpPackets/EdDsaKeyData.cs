/*
 * Holds EdDSA key bytes and a variant. Initialize turns them into EdDsaPublicKey and
 * EdDsaPrivateKey objects on the KeyBuilderBase fields and sets KeyType to 4. The full constructor
 * runs Initialize at once, while the empty one leaves that call to the caller.
 */
using System;
using System.Security.Cryptography;
namespace PgpPackets
{
    sealed class EdDsaKeyData : KeyBuilderBase
    {
        public int Variant = 0;
        public byte[] PublicKeyBytes = null;
        public byte[] PrivateKeyBytes = null;
        public string CurveName = "";
        public EdDsaKeyData() : base()
        {
        }
        public EdDsaKeyData(int variant, byte[] publicKey, byte[] privateKey, string curveName, string name) : base()
        {
            this.Variant = variant;
            this.PublicKeyBytes = publicKey;
            this.PrivateKeyBytes = privateKey;
            this.CurveName = curveName;
            Initialize(name);
        }
        /// <summary>
        /// Returns a byte-array length, taking the public key first, then the private one, and 0
        /// when neither object was built.
        /// </summary>
        public override int GetBitLength()
        {
            if (KeyPairInfo != null)
            {
                return ((EdDsaPublicKey)KeyPairInfo).PublicKeyLength();
            }
            if (KeyParameters != null)
            {
                return ((EdDsaPrivateKey)KeyParameters).PrivateKeyLength();
            }
            return 0;
        }
        /// <summary>
        /// At least one key array is required. The variant is checked outside the try, so an
        /// invalid one reports the EdDsaAlgorithm error rather than the generic validation message.
        /// </summary>
        public void Initialize(string name)
        {
            if (PrivateKeyBytes == null && PublicKeyBytes == null)
            {
                throw new PgpException("EdDsa key data contained no public or private values.");
            }
            this.KeyType = 4;
            EdDsaAlgorithm algorithm = new EdDsaAlgorithm(Variant);
            try
            {
                if (PublicKeyBytes != null)
                {
                    KeyPairInfo = new EdDsaPublicKey(PublicKeyBytes, algorithm);
                }
                if (PrivateKeyBytes != null)
                {
                    KeyParameters = new EdDsaPrivateKey(PrivateKeyBytes, PublicKeyBytes, CurveName, algorithm);
                }
            }
            catch (System.Exception)
            {
                throw new PgpException(280, "Could not validate EdDSA key data.");
            }
        }
        /// <summary>
        /// Only variants 3 and 4 have OIDs, the Ed25519 and Ed448 identifiers. Every other value,
        /// including the accepted 5 and 6, gives an empty string.
        /// </summary>
        public static string GetOid(int variant)
        {
            if (variant == 3)
            {
                return "1.3.101.112";
            }
            if (variant == 4)
            {
                return "1.3.101.113";
            }
            return "";
        }
    }
}
