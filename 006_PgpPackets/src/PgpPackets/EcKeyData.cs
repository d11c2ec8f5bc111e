/*
 * Collects an EC key's curve index, public coordinates and private value. Initialize validates
 * them and builds an EcPublicKey, an EcPrivateKey or both on the KeyBuilderBase fields. Curve
 * indexes 0, 1 and 2 stand for nistp256, nistp384 and nistp521. The static helpers convert between
 * these indexes, curve names and KeyParameters, and use -1 for a missing or unknown curve.
 */
using System;
using System.Security.Cryptography;
namespace PgpPackets
{
    sealed class EcKeyData : KeyBuilderBase
    {
        public BigNumber PublicX = null;
        public BigNumber PublicY = null;
        public BigNumber PrivateValue = null;
        /// <summary>
        /// -1 means unset, and Initialize fails until a curve index is assigned.
        /// </summary>
        public int CurveIndex = -1;
        public EcKeyData() : base()
        {
            KeyType = 3;
        }
        /// <summary>
        /// Needs a curve index and either both public coordinates or the private value, or it fails
        /// with code 280. Because all the work runs inside the try, even a PgpException from
        /// ToCurve surfaces as the generic validation message. The private key receives PublicX and
        /// PublicY as they stand, which may be null.
        /// </summary>
        public void Initialize(string name)
        {
            string message;
            if (CurveIndex == -1)
            {
                message = "EC key data contained no EC parameter.";
                throw new PgpException(280, message);
            }
            if ((PublicX == null || PublicY == null) && PrivateValue == null)
            {
                message = "EC key data contained no public or private values.";
                throw new PgpException(280, message);
            }
            try
            {
                string oid = CurveKeyPair.OidFromAlgorithmId(this.CurveIndex);
                KeyParameters curve = ToCurve(this.CurveIndex);
                if (PublicX != null && PublicY != null)
                {
                    KeyPairInfo = new EcPublicKey(PublicX, PublicY, curve, oid);
                }
                if (PrivateValue != null)
                {
                    KeyParameters = new EcPrivateKey(PrivateValue, PublicX, PublicY, curve, oid);
                }
            }
            catch (System.Exception)
            {
                message = "Could not validate EC key data.";
                throw new PgpException(280, message);
            }
        }
        /// <summary>
        /// Uses the private value first, falls back to X, and returns 0 when neither is set.
        /// </summary>
        public override int GetBitLength()
        {
            if (PrivateValue != null)
            {
                return PrivateValue.a();
            }
            if (PublicX != null)
            {
                return PublicX.a();
            }
            return 0;
        }
        /// <summary>
        /// Turns a CryptographicException from BuildCurve into PgpException 280 and keeps its
        /// message.
        /// </summary>
        public static KeyParameters ToCurve(int curveIndex)
        {
            KeyParameters curve;
            try
            {
                curve = BuildCurve(curveIndex);
            }
            catch (System.Security.Cryptography.CryptographicException ex)
            {
                throw new PgpException(280, ex.Message);
            }
            return curve;
        }
        /// <summary>
        /// Indexes 0 to 2 pass through unchanged, and any other value becomes -1 before the
        /// CurveData lookup. A null lookup result throws the unsupported-curve error.
        /// </summary>
        public static KeyParameters BuildCurve(int curveIndex)
        {
            int dataIndex = -1;
            if (curveIndex == 0)
            {
                dataIndex = 0;
            }
            else
            {
                if (curveIndex == 1)
                {
                    dataIndex = 1;
                }
                else
                {
                    if (curveIndex == 2)
                    {
                        dataIndex = 2;
                    }
                }
            }
            CurveData data = CurveData.e(dataIndex);
            if (data == null)
            {
                throw new System.Security.Cryptography.CryptographicException("Error decoding key: Unsupported EC curve.");
            }
            EcCurve curve = new EcCurve(new AlgorithmId(new BigNumber(1, data.ix)), new BigNumber(1, data.L), new BigNumber(1, data.C), null);
            KeyParameters result = new KeyParameters(curve, new EcPoint(new BigNumber(1, data.iy), new BigNumber(1, data.V)), new BigNumber(1, data.iz), data.jc);
            return result;
        }
        /// <summary>
        /// Tests the name against nistp256, nistp384 and nistp521 in that order and returns 0, 1 or
        /// 2 for the first that StringUtil.G accepts. Null or no match gives -1.
        /// </summary>
        public static int CurveIndexFromName(string name)
        {
            if (name == null)
            {
                return -1;
            }
            else
            {
                if (StringUtil.G(name, "nistp256"))
                {
                    return 0;
                }
                else
                {
                    if (StringUtil.G(name, "nistp384"))
                    {
                        return 1;
                    }
                    else
                    {
                        if (StringUtil.G(name, "nistp521"))
                        {
                            return 2;
                        }
                    }
                    return -1;
                }
            }
        }
        /// <summary>
        /// Maps 0, 1 and 2 to the three names that CurveIndexFromName accepts. -1 and any other
        /// index return null.
        /// </summary>
        public static string CurveNameFromIndex(int curveIndex)
        {
            if (curveIndex == -1)
            {
                return null;
            }
            string name;
            name = null;
            if (curveIndex == 0)
            {
                name = "nistp256";
            }
            else
            {
                if (curveIndex == 1)
                {
                    name = "nistp384";
                }
                else
                {
                    if (curveIndex == 2)
                    {
                        name = "nistp521";
                    }
                }
            }
            return name;
        }
        /// <summary>
        /// Rebuilds a CurveData from the curve's components and keeps its index only when it is 0,
        /// 1 or 2, the range BuildCurve and CurveNameFromIndex accept. A null curve or any other
        /// index gives -1.
        /// </summary>
        public static int GetCurveIndex(KeyParameters curve)
        {
            if (curve == null)
            {
                return -1;
            }
            AlgorithmId field = (AlgorithmId)curve.q().y();
            CurveData data = new CurveData(ToBytes(field.r()), ToBytes(curve.q().h()), ToBytes(curve.q().L()), ToBytes(curve.u().r()), ToBytes(curve.u().G()), ToBytes(curve.r()), curve.q().C());
            int index = data.H();
            if (index == 0)
            {
                return 0;
            }
            else
            {
                if (index == 1)
                {
                    return 1;
                }
                else
                {
                    if (index == 2)
                    {
                        return 2;
                    }
                }
            }
            return -1;
        }
        /// <summary>
        /// Passes null through, so missing curve components reach CurveData as null rather than
        /// throwing.
        /// </summary>
        protected internal static byte[] ToBytes(BigNumber value)
        {
            if (value == null)
            {
                return null;
            }
            return value.H();
        }
    }
}
