/*
 * Wraps an EC private value with its public coordinates, curve parameters and curve OID, and
 * serialises them through EcPrivateKeyEncoder.
 */
using System.Security.Cryptography;
namespace PgpPackets
{
    sealed class EcPrivateKey : EcPrivateComponents, IPrivateKeyData, IKeyInfo, IKeyEncoder
    {
        private KeyParameters curve;
        private string oid;
        protected internal BigNumber PrivateValue = null;
        protected internal BigNumber PublicX = null;
        protected internal BigNumber PublicY = null;
        public EcPrivateKey(BigNumber privateValue, BigNumber x, BigNumber y, KeyParameters curve, string oid) : base()
        {
            this.PrivateValue = privateValue;
            this.PublicX = x;
            this.PublicY = y;
            this.curve = curve;
            this.oid = oid;
        }
        public BigNumber GetPrivateValue()
        {
            return PrivateValue;
        }
        /// <summary>
        /// The OID selects the curve, and its key size sets the padded length of the private value,
        /// X and Y. These go into PublicKeyBytes, SignatureR and SignatureS. PrivateValue, PublicX
        /// and PublicY must all be non-null here.
        /// </summary>
        public byte[] Encode()
        {
            EcPrivateKeyEncoder encoder = new EcPrivateKeyEncoder();
            encoder.k = new CurveKeyPair();
            encoder.k.SetCurveByOid(oid);
            encoder.k.PublicKeyBytes = CurveKeyPair.PadToLength(PrivateValue.H(), encoder.k.GetKeySize());
            encoder.k.SignatureR = CurveKeyPair.PadToLength(PublicX.H(), encoder.k.GetKeySize());
            encoder.k.SignatureS = CurveKeyPair.PadToLength(PublicY.H(), encoder.k.GetKeySize());
            byte[] encoded = encoder.h();
            return encoded;
        }
        public KeyParameters GetCurve()
        {
            return curve;
        }
    }
}
