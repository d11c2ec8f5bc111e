/*
 * Holds an EC public point with its curve and OID, compares keys by point and OID, and serialises
 * the point with its OID through PrivateKeyEncoder.
 */
using System;
using System.Security.Cryptography;
namespace PgpPackets
{
    sealed class EcPublicKey : EcPublicComponents, CryptoKey, IKeyInfo, IKeyEncoder
    {
        private EcPoint publicPoint;
        private KeyParameters curve;
        private string oid;
        public EcPublicKey(BigNumber x, BigNumber y, KeyParameters curve, string oid) : base()
        {
            this.publicPoint = new EcPoint(x, y);
            this.curve = curve;
            this.oid = oid;
        }
        public EcPoint GetPublicPoint()
        {
            return publicPoint;
        }
        /// <summary>
        /// X and Y are padded to the key size of the curve named by the OID. EncodeSignature(false)
        /// then joins them into the point bytes, which go to the encoder together with the OID.
        /// </summary>
        public byte[] Encode()
        {
            CurveKeyPair keyPair = new CurveKeyPair();
            keyPair.SetCurveByOid(oid);
            keyPair.SignatureR = CurveKeyPair.PadToLength(publicPoint.X().H(), keyPair.GetKeySize());
            keyPair.SignatureS = CurveKeyPair.PadToLength(publicPoint.Y().H(), keyPair.GetKeySize());
            byte[] point = keyPair.EncodeSignature(false);
            PrivateKeyEncoder encoder = new PrivateKeyEncoder();
            encoder.E = oid;
            encoder.asp = point;
            byte[] encoded = encoder.h();
            return encoded;
        }
        public KeyParameters GetCurve()
        {
            return curve;
        }
        /// <summary>
        /// Two keys are equal only when both coordinates and the OID match. The curve parameters
        /// are not compared.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (!(obj is EcPublicKey))
            {
                return false;
            }
            EcPublicKey other = (EcPublicKey)obj;
            return publicPoint.X().Equals((object)other.publicPoint.X()) && publicPoint.Y().Equals((object)other.publicPoint.Y()) && oid.Equals(other.oid);
        }
        public override int GetHashCode()
        {
            return base.GetHashCode();
        }
    }
}
