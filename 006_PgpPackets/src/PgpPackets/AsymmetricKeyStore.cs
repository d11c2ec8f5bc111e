/*
 * Holds one asymmetric key, chosen by KeyFormat (1 RSA, 2 DSA, 3 EC, 4 EdDSA), in the matching
 * parameter field, plus a Hashtable of named attributes such as the key name. The Export methods
 * check KeyFormat first. Private exports then check HasKeyData. Wrong-format and missing-data
 * failures throw PgpException 288. The RSA and DSA paths also call the Complete helpers, which
 * reject unusable data with code 280 and derive missing values. The DSA exports write a derived Y
 * back into DsaParams, so they change stored state. Reset returns the store to the empty format 0.
 */
using System;
using System.Security.Cryptography;
namespace PgpPackets
{
    sealed class AsymmetricKeyStore
    {
        /// <summary>
        /// Selects the live parameter field: 0 is none (the Reset value), 1 RSA, 2 DSA, 3 EC, 4
        /// EdDSA. The Is* tests, HasKeyData, GetKeySize and every Export method branch on it.
        /// </summary>
        public int KeyFormat = 0;
        public System.Security.Cryptography.RSAParameters RsaParams = default(System.Security.Cryptography.RSAParameters);
        public System.Security.Cryptography.DSAParameters DsaParams = default(System.Security.Cryptography.DSAParameters);
        public CurveKeyPair EcParams = new CurveKeyPair();
        public CurveKeyPair EdParams = new CurveKeyPair();
        /// <summary>
        /// Reset clears this same instance rather than replacing it, and GetKeyName and SetKeyName
        /// keep the key name here under the "__KEY_NAME__" entry.
        /// </summary>
        public System.Collections.Hashtable Attributes = new System.Collections.Hashtable();
        public AsymmetricKeyStore() : base()
        {
            // Reset gives every field its empty state, so a new store starts as format 0 with no
            // key data.
            Reset();
        }
        /// <summary>
        /// RSA needs a modulus plus either D or all of P, Q, DP and DQ. DSA needs P, Q, G and X. EC
        /// needs PublicKeyBytes, and EdDSA needs PrivateKey. Each array must be non-null and
        /// non-empty. Format 0 and unknown values give false.
        /// </summary>
        public bool HasKeyData()
        {
            switch (KeyFormat)
            {
                case 1:
                    return RsaParams.Modulus != null && RsaParams.Modulus.Length > 0 && (RsaParams.D != null && RsaParams.D.Length > 0 || RsaParams.P != null && RsaParams.P.Length > 0 && RsaParams.Q != null && RsaParams.Q.Length > 0 && RsaParams.DP != null && RsaParams.DP.Length > 0 && RsaParams.DQ != null && RsaParams.DQ.Length > 0);
                case 2:
                    return DsaParams.P != null && DsaParams.P.Length > 0 && DsaParams.Q != null && DsaParams.Q.Length > 0 && DsaParams.G != null && DsaParams.G.Length > 0 && DsaParams.X != null && DsaParams.X.Length > 0;
                case 3:
                    return EcParams.PublicKeyBytes != null && EcParams.PublicKeyBytes.Length > 0;
                case 4:
                    return EdParams.PrivateKey != null && EdParams.PrivateKey.Length > 0;
                default:
                    return false;
            }
        }
        public bool IsRsa()
        {
            return KeyFormat == 1;
        }
        public bool IsDsa()
        {
            return KeyFormat == 2;
        }
        public bool IsEc()
        {
            return KeyFormat == 3;
        }
        public bool IsEdDsa()
        {
            return KeyFormat == 4;
        }
        /// <summary>
        /// Only Exponent and Modulus are copied, with no presence check, and the returned struct
        /// shares the stored arrays.
        /// </summary>
        public System.Security.Cryptography.RSAParameters ExportRsaPublic()
        {
            if (KeyFormat == 1)
            {
                return new System.Security.Cryptography.RSAParameters() { Exponent = RsaParams.Exponent, Modulus = RsaParams.Modulus };
            }
            throw new PgpException(288, "Cannot export RSA parameters from a non-RSA key store.");
        }
        /// <summary>
        /// CompleteRsaParameters fills any missing DP, DQ or InverseQ in the local copy only, so
        /// RsaParams itself is left unchanged.
        /// </summary>
        public System.Security.Cryptography.RSAParameters ExportRsaPrivate()
        {
            if (KeyFormat == 1)
            {
                if (HasKeyData())
                {
                    System.Security.Cryptography.RSAParameters result = default(System.Security.Cryptography.RSAParameters);
                    result.Exponent = RsaParams.Exponent;
                    result.Modulus = RsaParams.Modulus;
                    result.P = RsaParams.P;
                    result.Q = RsaParams.Q;
                    result.DP = RsaParams.DP;
                    result.DQ = RsaParams.DQ;
                    result.InverseQ = RsaParams.InverseQ;
                    result.D = RsaParams.D;
                    result = CompleteRsaParameters(result);
                    return result;
                }
                throw new PgpException(288, "Cannot export RSA private parameters.");
            }
            throw new PgpException(288, "Cannot export RSA parameters from a non-RSA key store.");
        }
        /// <summary>
        /// If Y is absent it is derived from X and saved into DsaParams, so later calls reuse it.
        /// With neither Y nor X the call fails with code 280.
        /// </summary>
        public System.Security.Cryptography.DSAParameters ExportDsaPublic()
        {
            if (KeyFormat == 2)
            {
                System.Security.Cryptography.DSAParameters result = default(System.Security.Cryptography.DSAParameters);
                result.P = DsaParams.P;
                result.Q = DsaParams.Q;
                result.G = DsaParams.G;
                if (DsaParams.Y == null)
                {
                    if (DsaParams.X != null)
                    {
                        DsaParams = CompleteDsaParameters(DsaParams);
                    }
                    else
                    {
                        throw new PgpException(280, "DSA key data contained no public or private values.");
                    }
                }
                result.Y = DsaParams.Y;
                return result;
            }
            throw new PgpException(288, "Cannot export DSA parameters from a non-DSA key store.");
        }
        public System.Security.Cryptography.DSAParameters ExportDsaPrivate()
        {
            if (KeyFormat == 2)
            {
                if (HasKeyData())
                {
                    System.Security.Cryptography.DSAParameters result = default(System.Security.Cryptography.DSAParameters);
                    // HasKeyData has already ensured that P, Q, G and X exist, so a missing Y can
                    // be derived here and is stored back into DsaParams.
                    DsaParams = CompleteDsaParameters(DsaParams);
                    result.P = DsaParams.P;
                    result.Q = DsaParams.Q;
                    result.G = DsaParams.G;
                    result.Y = DsaParams.Y;
                    result.X = DsaParams.X;
                    return result;
                }
                throw new PgpException(288, "Cannot export DSA private parameters.");
            }
            throw new PgpException(288, "Cannot export DSA parameters from a non-DSA key store.");
        }
        /// <summary>
        /// Copies the algorithm id, curve, SignatureR and SignatureS but not PublicKeyBytes.
        /// ExportEcPrivate adds that field once HasKeyData confirms it is non-empty.
        /// </summary>
        public CurveKeyPair ExportEcPublic()
        {
            if (KeyFormat == 3)
            {
                CurveKeyPair result = new CurveKeyPair();
                result.AlgorithmId = EcParams.AlgorithmId;
                result.Curve = EcParams.Curve;
                result.SignatureR = EcParams.SignatureR;
                result.SignatureS = EcParams.SignatureS;
                return result;
            }
            throw new PgpException(288, "Cannot export ECDSA parameters from a non-ECDSA key store.");
        }
        public CurveKeyPair ExportEcPrivate()
        {
            if (KeyFormat == 3)
            {
                if (HasKeyData())
                {
                    CurveKeyPair result = new CurveKeyPair();
                    result.AlgorithmId = EcParams.AlgorithmId;
                    result.Curve = EcParams.Curve;
                    result.SignatureR = EcParams.SignatureR;
                    result.SignatureS = EcParams.SignatureS;
                    result.PublicKeyBytes = EcParams.PublicKeyBytes;
                    return result;
                }
                throw new PgpException(288, "Cannot export ECDSA private parameters.");
            }
            throw new PgpException(288, "Cannot export ECDSA parameters from a non-ECDSA key store.");
        }
        /// <summary>
        /// Requires HasPublicKey and copies the id, curve and public key. ExportEdPrivate instead
        /// requires HasPrivateKey and also copies the private key.
        /// </summary>
        public CurveKeyPair ExportEdPublic()
        {
            if (KeyFormat == 4)
            {
                if (EdParams.HasPublicKey())
                {
                    CurveKeyPair result = new CurveKeyPair();
                    result.AlgorithmId = EdParams.AlgorithmId;
                    result.Curve = EdParams.Curve;
                    result.PublicKey = EdParams.PublicKey;
                    return result;
                }
                throw new PgpException(288, "Cannot export EdDSA public parameters.");
            }
            throw new PgpException(288, "Cannot export EdDSA parameters from a non-EdDSA key store.");
        }
        public CurveKeyPair ExportEdPrivate()
        {
            if (KeyFormat == 4)
            {
                if (EdParams.HasPrivateKey())
                {
                    CurveKeyPair result = new CurveKeyPair();
                    result.AlgorithmId = EdParams.AlgorithmId;
                    result.Curve = EdParams.Curve;
                    result.PublicKey = EdParams.PublicKey;
                    result.PrivateKey = EdParams.PrivateKey;
                    return result;
                }
                throw new PgpException(288, "Cannot export EdDSA private parameters.");
            }
            throw new PgpException(288, "Cannot export EdDSA parameters from a non-EdDSA key store.");
        }
        /// <summary>
        /// RSA and DSA sizes come from the byte length of Modulus or P: add 4, divide by 8, then
        /// multiply by 8. For example, 129 bytes gives 133 / 8 = 16, and 16 * 8 = 128. Those arrays
        /// must be set or the call throws. EC and EdDSA use CurveKeyPair.GetKeySize, and format 0
        /// gives 0.
        /// </summary>
        public int GetKeySize()
        {
            if (IsRsa())
            {
                return (RsaParams.Modulus.Length + 4) / 8 * 8;
            }
            if (IsDsa())
            {
                return (DsaParams.P.Length + 4) / 8 * 8;
            }
            if (IsEc())
            {
                return EcParams.GetKeySize();
            }
            if (IsEdDsa())
            {
                return EdParams.GetKeySize();
            }
            return 0;
        }
        /// <summary>
        /// EcParams and EdParams become new objects, so references to the old ones taken from the
        /// public fields are detached from the store.
        /// </summary>
        public void Reset()
        {
            KeyFormat = 0;
            RsaParams = default(System.Security.Cryptography.RSAParameters);
            DsaParams = default(System.Security.Cryptography.DSAParameters);
            EcParams = new CurveKeyPair();
            EdParams = new CurveKeyPair();
            Attributes.Clear();
        }
        /// <summary>
        /// Fails with code 280 if there is no modulus, or if there is neither Exponent nor D. When
        /// D, Exponent, P and Q are all present, any missing DP, DQ and InverseQ are computed from
        /// D, P and Q with BigNumber. Otherwise the parameters come back unchanged. Any exception
        /// from that arithmetic is replaced by the generic validation error.
        /// </summary>
        private System.Security.Cryptography.RSAParameters CompleteRsaParameters(System.Security.Cryptography.RSAParameters parameters)
        {
            string message;
            if (parameters.Modulus == null)
            {
                message = "RSA key data contained no modulus.";
                throw new PgpException(280, message);
            }
            if (parameters.Exponent == null && parameters.D == null)
            {
                message = "RSA key data contained no public or private values.";
                throw new PgpException(280, message);
            }
            try
            {
                if (parameters.D != null)
                {
                    if (parameters.Exponent != null && parameters.P != null && parameters.Q != null)
                    {
                        BigNumber d = new BigNumber(1, parameters.D);
                        BigNumber p = new BigNumber(1, parameters.P);
                        BigNumber q = new BigNumber(1, parameters.Q);
                        if (parameters.DP == null)
                        {
                            parameters.DP = d.w(p.h(BigNumber.wq)).H();
                        }
                        if (parameters.DQ == null)
                        {
                            parameters.DQ = d.w(q.h(BigNumber.wq)).H();
                        }
                        if (parameters.InverseQ == null)
                        {
                            parameters.InverseQ = q.C(p).H();
                        }
                    }
                }
            }
            catch (System.Exception)
            {
                message = "Could not validate RSA key data.";
                throw new PgpException(280, message);
            }
            return parameters;
        }
        /// <summary>
        /// Needs P and Q (read from the stored DsaParams, which both callers pass in) and G, plus
        /// at least one of Y and X, or it fails with code 280. A missing Y is computed from G, X
        /// and P. Unlike the RSA helper, this arithmetic is not wrapped in a try.
        /// </summary>
        private System.Security.Cryptography.DSAParameters CompleteDsaParameters(System.Security.Cryptography.DSAParameters parameters)
        {
            string message;
            if (DsaParams.P == null || DsaParams.Q == null || parameters.G == null)
            {
                message = "DSA key data is missing one or more parameters.";
                throw new PgpException(280, message);
            }
            if (parameters.Y == null && parameters.X == null)
            {
                message = "DSA key data contained no public or private values.";
                throw new PgpException(280, message);
            }
            if (parameters.Y == null)
            {
                BigNumber g = new BigNumber(1, parameters.G);
                BigNumber p = new BigNumber(1, parameters.P);
                BigNumber x = new BigNumber(1, parameters.X);
                parameters.Y = g.K(x, p).H();
            }
            return parameters;
        }
        /// <summary>
        /// Returns an empty string when no name entry exists, otherwise the stored value cast to
        /// string.
        /// </summary>
        public string GetKeyName()
        {
            if (!Attributes.ContainsKey((object)"__KEY_NAME__"))
            {
                return "";
            }
            return (string)HashtableHelper.b(Attributes, "__KEY_NAME__");
        }
        /// <summary>
        /// Writes under the same "__KEY_NAME__" entry that GetKeyName reads.
        /// </summary>
        public void SetKeyName(string name)
        {
            HashtableHelper.t((System.Collections.IDictionary)Attributes, (object)"__KEY_NAME__", (object)name);
        }
    }
}
