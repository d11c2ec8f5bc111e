/*
 * Performs elliptic-curve signing, signature checks and key derivation on the one CurveKeyPair
 * held in keyPair, using one of two back ends chosen by useCng: Windows CNG through ncrypt.dll, or
 * managed field arithmetic plus EdDSA routines. Each public entry point first checks the curve
 * kind. Curves for which IsXCurve is true go to SignEdDsa or VerifyEdDsa; the others go to ECDSA
 * through CngSign/EcDsaSign or CngVerify/EcDsaVerify. Each CNG operation rebuilds a key blob from
 * keyPair, imports it, uses it and frees its handles in a finally block, so no native handle is
 * kept in a field. Call SetCurveId before ExportKey, which generates a key the first time it is
 * called.
 */
using System;
using System.Runtime.InteropServices;
using System.Security.Cryptography;

namespace PgpPackets
{
    // Internal class.
    internal sealed class CngEcDsaAlgorithm : System.Security.Cryptography.AsymmetricAlgorithm
    {
        /// <summary>
        /// The four KDF names further down are passed to NCryptDeriveKey as its KDF identifier.
        /// CngDeriveKey also compares against them to decide how many parameter buffers to build.
        /// These are assignable statics, so changing one changes both uses at once.
        /// </summary>
        public static string EcPublicKeyOid = "1.2.840.10045.2.1";
        public static string HashAlgorithmId = "HASH";
        public static string HmacAlgorithmId = "HMAC";
        public static string TlsPrfAlgorithmId = "TLS_PRF";
        public static string Sp800ConcatAlgorithmId = "SP800_56A_CONCAT";
        public static string TruncateAlgorithmId = "TRUNCATE";
        /// <summary>
        /// CNG algorithm names for the three NIST curves. GetCngAlgorithmName picks them from
        /// AlgorithmId 0, 1 and 2, the same numbering that ImportBlob and BuildCngBlob use.
        /// </summary>
        private static string EcdsaP256 = "ECDSA_P256";
        private static string EcdsaP384 = "ECDSA_P384";
        private static string EcdsaP521 = "ECDSA_P521";
        /// <summary>
        /// OpenProvider opens every provider handle in this class against this software provider by
        /// name.
        /// </summary>
        private static string ProviderName = "Microsoft Software Key Storage Provider";
        /// <summary>
        /// GenerateCngKey converts this with BitConverter.GetBytes and writes it to the Export
        /// Policy property of a new key before the key is finalized and exported.
        /// </summary>
        private static int ExportPolicyFlag = 2;
        /// <summary>
        /// Shared zero-length array. It is the default EdDSA context, and ConcatKdf uses it as
        /// OtherInfo when it is given null.
        /// </summary>
        private static byte[] EmptyBytes = new byte[0];
        /// <summary>
        /// Message texts for the length checks in the Ed25519 and Ed448 routines near the end of
        /// the class.
        /// </summary>
        private static string BadKeyLength = "Bad key parameter length";
        private static string BadPublicKeyLength = "Bad public key parameter length";
        private static string BadSignatureLength = "Bad signature parameter length";
        private static string BadHashLength = "Bad message hash length";
        private static string BadContextLength = "Bad context parameter length";

        /// <summary>
        /// Domain prefix hashed at the start of both Ed25519ctx hashes, for signing and for
        /// verifying. It is readable ASCII text followed by a flag byte of 0, which marks a message
        /// that was not prehashed.
        /// </summary>
        private static byte[] Ed25519DomNoPrehash = new byte[]{ (byte)'S', (byte)'i', (byte)'g', (byte)'E', (byte)'d', (byte)'2',
            (byte)'5', (byte)'5', (byte)'1', (byte)'9', (byte)' ', (byte)'n', (byte)'o', (byte)' ', (byte)'E', (byte)'d', (byte)'2',
            (byte)'5', (byte)'5', (byte)'1', (byte)'9', (byte)' ', (byte)'c', (byte)'o', (byte)'l', (byte)'l', (byte)'i',
            (byte)'s', (byte)'i', (byte)'o', (byte)'n', (byte)'s', (byte)'\x00' };

        /// <summary>
        /// Same text with flag byte 1. Only Ed25519phSign and Ed25519phVerify use it, and they hash
        /// a 64-byte digest in place of the message.
        /// </summary>
        private static byte[] Ed25519DomPrehash = new byte[]{ (byte)'S', (byte)'i', (byte)'g', (byte)'E', (byte)'d', (byte)'2',
            (byte)'5', (byte)'5', (byte)'1', (byte)'9', (byte)' ', (byte)'n', (byte)'o', (byte)' ', (byte)'E', (byte)'d', (byte)'2',
            (byte)'5', (byte)'5', (byte)'1', (byte)'9', (byte)' ', (byte)'c', (byte)'o', (byte)'l', (byte)'l', (byte)'i',
            (byte)'s', (byte)'i', (byte)'o', (byte)'n', (byte)'s', (byte)'\x01' };

        /// <summary>
        /// Ed448 domain prefix with flag 0. Unlike Ed25519, every Ed448 signature and check hashes
        /// a prefix and a context, even when the context is empty.
        /// </summary>
        private static byte[] Ed448DomNoPrehash = new byte[]{ (byte)'S', (byte)'i', (byte)'g', (byte)'E', (byte)'d', (byte)'4', (byte)'4',
            (byte)'8', (byte)'\x00' };

        /// <summary>
        /// Ed448 prefix with flag 1, used only by Ed448phSign and Ed448phVerify.
        /// </summary>
        private static byte[] Ed448DomPrehash = new byte[]{ (byte)'S', (byte)'i', (byte)'g', (byte)'E', (byte)'d', (byte)'4', (byte)'4',
            (byte)'8', (byte)'\x01' };

        // CNG key derivation buffer types.
        private const int KdfHashAlgorithm = 0;
        /// <summary>
        /// For the HASH and HMAC KDFs, CngDeriveKey sends tlsLabel as the data prepended to the
        /// secret and tlsSeed as the data appended after it.
        /// </summary>
        private const int KdfSecretPrepend = 1;
        private const int KdfSecretAppend = 2;
        private const int KdfHmacKey = 3;
        private const int KdfTlsPrfLabel = 4;
        private const int KdfTlsPrfSeed = 5;
        /// <summary>
        /// Types of the concatenation-KDF parameters. CngDeriveKeyConcat always sends the algorithm
        /// ID and both party infos, and adds the two supplementary types only when their arrays are
        /// non-empty.
        /// </summary>
        private const int KdfAlgorithmId = 8;
        private const int KdfPartyUInfo = 9;
        private const int KdfPartyVInfo = 10;
        private const int KdfSuppPubInfo = 11;
        private const int KdfSuppPrivInfo = 12;

        // Curve field types.
        private const int PrimeFieldType = 24577;
        /// <summary>
        /// EcDsaSign, EcDsaVerify and ComputeEcdhSecret compare CurveData.i against these two
        /// values to choose the prime-field or binary-field point routines. Any other value makes
        /// them throw "Unsupported field".
        /// </summary>
        private const int BinaryFieldType = 24578;

        /// <summary>
        /// Selects the ncrypt.dll path. The constructor sets it to false, and SetUseCng can change
        /// it between calls.
        /// </summary>
        private bool useCng;
        /// <summary>
        /// The single key that every operation reads. For NIST curves the code keeps the public
        /// point's X and Y in SignatureR and SignatureS and the private scalar in PublicKeyBytes;
        /// BuildCngBlob, ImportBlob and EcDsaSign all use the fields this way. The EdDSA routines
        /// read PublicKey and PrivateKey instead.
        /// </summary>
        private CurveKeyPair keyPair = new CurveKeyPair();
        /// <summary>
        /// With 0, EcDsaSign returns rBytes followed by sBytes. With 1, both EcDsaSign and CngSign
        /// pass r and s through CryptoHelper.D, so the two back ends give output of the same kind.
        /// </summary>
        private int signatureFormat = 0;
        /// <summary>
        /// Passed to CurveKeyPair.Verify by both ImportKey and CheckParameters, so one setting
        /// controls both checks.
        /// </summary>
        private bool fullValidation = false;
        /// <summary>
        /// When true, EcDsaSign (only with signatureFormat 1) and EcDsaVerify (only for signatures
        /// CryptoHelper.M could not decode) compare e against the order and adjust it, instead of
        /// cutting the hash to the order's bit length.
        /// </summary>
        private bool reduceHash = false;
        /// <summary>
        /// EdDSA context bytes. An empty array makes SignEdDsa and VerifyEdDsa use plain Ed25519
        /// rather than Ed25519ctx. Ed25519ctx accepts 1 to 255 bytes; the ph and Ed448 routines
        /// accept 0 to 255.
        /// </summary>
        private byte[] context = EmptyBytes;
        /// <summary>
        /// When true, SignEdDsa and VerifyEdDsa call the prehash variants with Hashed set, so the
        /// input must be a 64-byte digest. It also lets SignHash and VerifyHash accept keys for
        /// which IsXCurve is true.
        /// </summary>
        private bool pureEdDsa = false;

        /// <summary>
        /// CharSet.Unicode marshals the string arguments as UTF-16, which these ncrypt functions
        /// take. Each returns a status in which zero means success. Callers pass nonzero statuses
        /// to ThrowOnError, except NCryptVerifySignature, whose status becomes the result of the
        /// check, and NCryptFreeObject, whose status is ignored.
        /// </summary>
        [DllImport("ncrypt.dll", CharSet = CharSet.Unicode)]
        private static extern uint NCryptOpenStorageProvider(out IntPtr phProvider, string pszProviderName, int dwFlags);

        [DllImport("ncrypt.dll", CharSet = CharSet.Unicode)]
        private static extern uint NCryptCreatePersistedKey(IntPtr hProvider, out IntPtr phKey, string pszAlgId, string pszKeyName, int dwLegacyKeySpec, int dwFlags);

        [DllImport("ncrypt.dll", CharSet = CharSet.Unicode)]
        private static extern uint NCryptSetProperty(IntPtr hObject, string pszProperty, byte[] pbInput, int cbInput, uint dwFlags);

        [DllImport("ncrypt.dll", CharSet = CharSet.Unicode)]
        private static extern uint NCryptFinalizeKey(IntPtr hKey, int dwFlags);

        [DllImport("ncrypt.dll", CharSet = CharSet.Unicode)]
        private static extern uint NCryptExportKey(IntPtr hKey, IntPtr hExportKey, string pszBlobType, IntPtr pParameterList, byte[] pbOutput, int cbOutput, out int pcbResult, int dwFlags);

        [DllImport("ncrypt.dll", CharSet = CharSet.Unicode)]
        private static extern uint NCryptSignHash(IntPtr hKey, IntPtr pPaddingInfo, byte[] pbHashValue, int cbHashValue, byte[] pbSignature, int cbSignature, out int pcbResult, int dwFlags);

        [DllImport("ncrypt.dll", CharSet = CharSet.Unicode)]
        private static extern uint NCryptVerifySignature(IntPtr hKey, IntPtr pPaddingInfo, byte[] pbHashValue, int cbHashValue, byte[] pbSignature, int cbSignature, int dwFlags);

        [DllImport("ncrypt.dll", CharSet = CharSet.Unicode)]
        private static extern uint NCryptImportKey(IntPtr hProvider, IntPtr hImportKey, string pszBlobType, IntPtr pParameterList, out IntPtr phKey, byte[] pbData, int cbData, int dwFlags);

        [DllImport("ncrypt.dll", CharSet = CharSet.Unicode)]
        private static extern uint NCryptSecretAgreement(IntPtr hPrivKey, IntPtr hPubKey, out IntPtr phAgreedSecret, int dwFlags);

        /// <summary>
        /// The descriptor is passed by ref so CNG receives its address. The descriptor in turn
        /// holds the address of a pinned NativeBuffer array, and both must stay valid until this
        /// call returns.
        /// </summary>
        [DllImport("ncrypt.dll", CharSet = CharSet.Unicode)]
        private static extern uint NCryptDeriveKey(IntPtr hSharedSecret, string pwszKDF, ref NativeBufferDesc pParameterList, byte[] pbDerivedKey, int cbDerivedKey, out int pcbResult, int dwFlags);

        [DllImport("ncrypt.dll", CharSet = CharSet.Unicode)]
        private static extern uint NCryptFreeObject(IntPtr hObject);

        // Layout of NCryptBufferDesc and NCryptBuffer.
        internal struct NativeBufferDesc
        {
            /// <summary>
            /// The field order must match the native descriptor, because C# structs are laid out
            /// sequentially by default. Both callers set Version to 0. For the TRUNCATE KDF,
            /// CngDeriveKey passes the descriptor all zero, with no buffers.
            /// </summary>
            public int Version;
            public int BufferCount;
            public IntPtr Buffers;
        }

        /// <summary>
        /// One parameter entry: Size bytes of unmanaged memory at Data, tagged with one of the Kdf
        /// constants. Callers free Data only in their finally blocks, after both NCryptDeriveKey
        /// calls have read it.
        /// </summary>
        internal struct NativeBuffer
        {
            public int Size;
            public int Type;
            public IntPtr Data;
        }

        // Methods.
        public CngEcDsaAlgorithm()
        {
            useCng = false;
        }

        /// <summary>
        /// Takes effect on the next operation. No CNG handle is kept in a field, so switching back
        /// ends between calls needs no cleanup.
        /// </summary>
        public void SetUseCng(bool Value)
        {
            useCng = Value;
        }

        /// <summary>
        /// The value is read when signing, in EcDsaSign and CngSign. The verify paths accept either
        /// signature encoding whatever this is set to.
        /// </summary>
        public void SetSignatureFormat(int Value)
        {
            signatureFormat = Value;
        }

        /// <summary>
        /// Sets AlgorithmId on the current key without clearing its coordinates. Call it before
        /// ExportKey generates a key. BuildCngBlob and GetCngAlgorithmName accept only 0, 1 and 2.
        /// </summary>
        public void SetCurveId(int Value)
        {
            keyPair.AlgorithmId = Value;
        }

        /// <summary>
        /// SignHash, VerifyHash and VerifyEdDsa read the flag through this method; SignEdDsa reads
        /// the field directly.
        /// </summary>
        public bool IsPureEdDsaEnabled()
        {
            return pureEdDsa;
        }

        /// <summary>
        /// Neither XML method takes part in key handling: FromXmlString changes nothing, and
        /// ToXmlString returns an empty string whatever the argument.
        /// </summary>
        public override void FromXmlString(string xmlString)
        {
            return;
        }

        public override string ToXmlString(bool includePrivateParameters)
        {
            return "";
        }

        /// <summary>
        /// The first call on a key without a public part creates one. With useCng set, only curves
        /// for which IsNistCurve is true can be created, through GenerateCngKey; other curves
        /// throw. Without CNG, CurveKeyPair.CreateKeyPair creates it. Later calls reuse the stored
        /// key.
        /// </summary>
        public CurveKeyPair ExportKey(bool includePrivateParameters)
        {
            CurveKeyPair res;

            if (keyPair.HasPublicKey() == false)
            {
                if (useCng == true)
                {
                    if (keyPair.IsNistCurve() != false)
                    {
                        GenerateCngKey();
                    }
                    else
                    {
                        throw new PgpException("Cannot create key with CNG.");
                    }
                }
                else
                {
                    // Replaces keyPair with a new object. Only the AlgorithmId set earlier carries
                    // over.
                    keyPair = CurveKeyPair.CreateKeyPair(keyPair.AlgorithmId);
                }
            }

            // Callers receive a separate CurveKeyPair filled by CopyFrom. How much private data it
            // holds is decided by CopyFrom from includePrivateParameters.
            res = new CurveKeyPair();
            res.CopyFrom(keyPair, includePrivateParameters);

            return res;
        }

        public void ImportKey(CurveKeyPair parameters)
        {
            // Checks the incoming parameters with the current fullValidation setting before
            // anything is copied, so a failed check leaves the existing key unchanged.
            if (parameters.Verify(fullValidation) == false)
            {
                throw new System.Security.Cryptography.CryptographicException("Specified ECC parameters are invalid.");
            }

            // Copies all parts, private included, into the existing keyPair object rather than
            // replacing it.
            keyPair.CopyFrom(parameters, true);
        } // ImportParameters

        /// <summary>
        /// For curves where IsXCurve is true, the raw message goes to SignEdDsa, which hashes it as
        /// part of EdDSA. Other curves hash it with DefaultHash and sign the digest through
        /// SignHash.
        /// </summary>
        public byte[] SignData(byte[] rgb)
        {
            if (keyPair.IsXCurve() != false)
            {
                return SignEdDsa(rgb);
            }

            System.Security.Cryptography.HashAlgorithm hashAlgorithm = new DefaultHash();

            return SignHash(hashAlgorithm.ComputeHash(rgb));
        } // SignData

        /// <summary>
        /// Mirrors SignData: the raw message goes to the EdDSA check, and a DefaultHash digest goes
        /// to VerifyHash for ECDSA.
        /// </summary>
        public bool VerifyData(byte[] rgb, byte[] signature)
        {
            if (keyPair.IsXCurve() != false)
            {
                return VerifyEdDsa(rgb, signature);
            }

            System.Security.Cryptography.HashAlgorithm hashAlgorithm = new DefaultHash();

            return VerifyHash(hashAlgorithm.ComputeHash(rgb), signature);
        } // VerifyData

        /// <summary>
        /// Checks run in this order: curve kind, null hash, public X and Y present, then
        /// PublicKeyBytes present. PublicKeyBytes is the private scalar for both ECDSA back ends,
        /// which is why its absence gets the no-private-key message. Only after that is the back
        /// end chosen.
        /// </summary>
        public byte[] SignHash(byte[] hash)
        {
            if (keyPair.IsXCurve() != false)
            {
                // With pureEdDsa set, the hash is signed by a prehash EdDSA routine, which
                // requires exactly 64 bytes. Without it, EdDSA keys cannot sign a hash and the
                // call throws.
                if (IsPureEdDsaEnabled() != false)
                {
                    return SignEdDsa(hash);
                }

                throw new PgpException("PureEdDSA is not supported by signHash.");
            }

            if (hash == null)
            {
                throw new ArgumentNullException("rgbHash");
            }

            if (keyPair.SignatureR == null || keyPair.SignatureS == null)
            {
                throw new System.Security.Cryptography.CryptographicException("Specified ECC parameters are invalid.");
            }

            if (keyPair.PublicKeyBytes == null)
            {
                throw new System.Security.Cryptography.CryptographicException("Cannot sign without a private key.");
            }

            if (useCng == true)
            {
                return CngSign(hash);
            }

            return EcDsaSign(hash);
        } // SignHash

        /// <summary>
        /// Same checks as SignHash, minus the private-key check. The signature may be in a form
        /// CryptoHelper.M decodes or plain r followed by s, since both CngVerify and EcDsaVerify
        /// handle either.
        /// </summary>
        public bool VerifyHash(byte[] hash, byte[] signature)
        {
            if (keyPair.IsXCurve() != false)
            {
                if (IsPureEdDsaEnabled() != false)
                {
                    return VerifyEdDsa(hash, signature);
                }

                throw new PgpException("PureEdDSA is not supported by signHash.");
            }

            if (hash == null)
            {
                throw new ArgumentNullException("rgbHash");
            }

            if (signature == null)
            {
                throw new ArgumentNullException("rgbSignature");
            }

            if (keyPair.SignatureR == null || keyPair.SignatureS == null)
            {
                throw new System.Security.Cryptography.CryptographicException("Specified ECC parameters are invalid.");
            }

            if (useCng == true)
            {
                return CngVerify(hash, signature);
            }

            return EcDsaVerify(hash, signature);
        }

        /// <summary>
        /// DerivationFunction picks the KDF: 7 to 11 give HMAC, 12 the TLS PRF, 99 the raw secret
        /// (TRUNCATE in CNG), and anything else a plain hash. For example, 8 gives HMAC here and
        /// SHA256 from GetCngHashAlgorithmName. The CNG path refuses keys for which IsEd25519 or
        /// IsEd448 is true.
        /// </summary>
        public byte[] DeriveKeyWithAlgorithm(CurveKeyPair ke, int DerivationFunction, byte[] tlsLabel, byte[] tlsSeed, byte[] hmacKey)
        {
            if (useCng == true)
            {
                if (keyPair.IsEd25519() != false || keyPair.IsEd448() != false)
                {
                    throw new System.Security.Cryptography.CryptographicException("X25519/X448 is not supported by CNG.");
                }

                string keyType = HashAlgorithmId;

                // Worked case: 10 falls in 7 to 11, so keyType is HMAC and the hash buffer holds
                // SHA512. 3 falls through every test, so keyType stays HASH with SHA512.
                if (DerivationFunction >= 7 && DerivationFunction <= 11)
                {
                    keyType = HmacAlgorithmId;
                }
                else if (DerivationFunction == 12)
                {
                    keyType = TlsPrfAlgorithmId;
                }
                else if (DerivationFunction == 99)
                {
                    keyType = TruncateAlgorithmId;
                }

                return CngDeriveKey(ke, keyType, DerivationFunction, tlsLabel, tlsSeed, hmacKey);
            }

            return DeriveKey(ke, DerivationFunction, tlsLabel, tlsSeed, hmacKey);
        } // DeriveKeyTls

        public byte[] DeriveKeyWithKdf(CurveKeyPair ke, string hashAlgorithm, byte[] algorithmID, byte[] PartyUInfo, byte[] PartyVInfo, byte[] SuppPubInfo, byte[] SuppPrivInfo)
        {
            if (useCng == true)
            {
                // The CNG path accepts only SHA256, in any letter case, or a null or empty name;
                // anything else throws. No hash-name buffer is sent to CNG for this KDF.
                if (hashAlgorithm != null && hashAlgorithm.Length > 0 && hashAlgorithm.ToUpper().Equals("SHA256") == false)
                {
                    throw new System.Security.Cryptography.CryptographicException("Unsupported KDF Hash algorithm.");
                }

                return CngDeriveKeyConcat(ke, algorithmID, PartyUInfo, PartyVInfo, SuppPubInfo, SuppPrivInfo);
            }

            // The managed path treats a null or empty name as SHA256 and passes any other name on
            // unchanged.
            if (hashAlgorithm == null || hashAlgorithm.Length == 0)
            {
                hashAlgorithm = "SHA256";
            }

            return DeriveKeyConcat(ke, hashAlgorithm, algorithmID, PartyUInfo, PartyVInfo, SuppPubInfo, SuppPrivInfo);
        } // DeriveKeyConcat

        /// <summary>
        /// Maps a DerivationFunction code to the CNG hash name for the KDF hash buffer. Plain and
        /// HMAC codes share names, so 0 and 7 both give SHA1. Code 12 and unknown codes give an
        /// empty string; the TLS_PRF and TRUNCATE paths build no hash buffer, so the name goes
        /// unused there.
        /// </summary>
        private static string GetCngHashAlgorithmName(int Algorithm)
        {
            switch (Algorithm)
            {
                case 0:
                case 7:
                    return "SHA1";
                case 1:
                case 8:
                    return "SHA256";
                case 2:
                case 9:
                    return "SHA384";
                case 3:
                case 10:
                    return "SHA512";
                case 4:
                    return "MD2";
                case 5:
                    return "MD4";
                case 6:
                case 11:
                    return "MD5";
                case 12:
                    return "";
                default:
                    return "";
            }
        } // TlsHashAlgorithm_CNG

        /// <summary>
        /// Common precondition for every derivation: the own private key is present, the peer's
        /// public key is present, and both share the same AlgorithmId. The last check also matters
        /// to BuildCngBlob, which takes the curve digit from keyPair alone.
        /// </summary>
        private void CheckDeriveParameters(CurveKeyPair keyEx)
        {
            if (keyPair.HasPrivateKey() == false)
            {
                throw new System.Security.Cryptography.CryptographicException("Cannot compute agreement without a private key.");
            }

            if (keyEx == null || keyEx.HasPublicKey() == false)
            {
                throw new System.Security.Cryptography.CryptographicException("ECDH public key not set.");
            }

            if (keyPair.AlgorithmId != keyEx.AlgorithmId)
            {
                throw new System.Security.Cryptography.CryptographicException("This operation must be performed with the same curve.");
            }
        } // PreProcessDeriveKey

        /// <summary>
        /// Builds the NCryptBuffer list for the chosen KDF, derives through CNG, then releases
        /// every allocation and handle in finally, whether CNG succeeds or not. Layouts: HASH sends
        /// hash name, prepend and append (3 entries); HMAC adds the HMAC key (4); TLS_PRF sends
        /// label and seed (2); TRUNCATE sends none.
        /// </summary>
        private byte[] CngDeriveKey(CurveKeyPair keyEx, string keyType, int DerivationFunction, byte[] tlsLabel, byte[] tlsSeed, byte[] hmacKey)
        {
            CheckDeriveParameters(keyEx);

            // The null tests sit in the first combined check, so the 64-byte length test that
            // follows never reads the Length of a null seed.
            if (keyType == TlsPrfAlgorithmId && (tlsLabel == null ||
                tlsSeed == null || tlsSeed.Length == 0 || tlsLabel.Length == 0))
            {
                throw new System.Security.Cryptography.CryptographicException("TLSSeed and TLSLabel must be set.");
            }

            // TLS_PRF requires a seed of exactly 64 bytes. A 32-byte seed passes the first check
            // but fails here.
            if (keyType == TlsPrfAlgorithmId && tlsSeed.Length != 64)
            {
                throw new System.Security.Cryptography.CryptographicException("TLSSeed must be 64 bytes long.");
            }

            if (keyType == TlsPrfAlgorithmId && (tlsLabel == null || tlsLabel.Length == 0))
            {
                throw new System.Security.Cryptography.CryptographicException("TLSLabel must be specified.");
            }

            // Resolved even for TLS_PRF and TRUNCATE, where the empty result is never placed in a
            // buffer.
            string pHashAlgId = GetCngHashAlgorithmName(DerivationFunction);
            byte[] pbDerivedKey = null;
            uint status = 0;
            IntPtr hSecretAgree = IntPtr.Zero;
            IntPtr tlsLabelPtr = IntPtr.Zero;
            IntPtr tlsSeedPtr = IntPtr.Zero;
            IntPtr hmacKeyPtr = IntPtr.Zero;
            IntPtr algNamePtr = IntPtr.Zero;

            // A default GCHandle reports IsAllocated as false, so the finally block can tell
            // whether pinning happened before an exception.
            GCHandle handlePinnedParameterBuffer = new GCHandle();

            try
            {
                // The returned secret handle belongs to this method, which frees it last in the
                // finally block.
                hSecretAgree = CreateSecretAgreement(keyEx);

                NativeBuffer[] parameterBuffers = null;
                NativeBufferDesc sharedParameters = new NativeBufferDesc();

                if (keyType == HashAlgorithmId)
                {
                    parameterBuffers = new NativeBuffer[3];
                }
                else if (keyType == HmacAlgorithmId)
                {
                    parameterBuffers = new NativeBuffer[4];
                }
                else if (keyType == TlsPrfAlgorithmId)
                {
                    parameterBuffers = new NativeBuffer[2];
                }

                // The index i advances only past entries that were actually filled, so each layout
                // fills its array exactly: 3 entries for HASH, 4 for HMAC and 2 for TLS_PRF.
                if (keyType != TruncateAlgorithmId)
                {
                    int i = 0;

                    if (keyType != TlsPrfAlgorithmId)
                    {
                        parameterBuffers[i].Type = KdfHashAlgorithm;
                        parameterBuffers[i].Size =
                            (pHashAlgId.Length + 1) * 2;
                        // Size counts the terminating NUL in UTF-16 bytes. SHA256 has 6
                        // characters, so the size is (6 + 1) * 2 = 14.
                        algNamePtr = Marshal.StringToCoTaskMemUni(pHashAlgId);
                        parameterBuffers[i].Data = algNamePtr;
                        i++;
                    }

                    if (keyType == HmacAlgorithmId)
                    {
                        parameterBuffers[i].Type = KdfHmacKey;
                        parameterBuffers[i].Size =
                            (hmacKey == null ? 0 : hmacKey.Length);

                        // A null or empty HMAC key leaves Data as IntPtr.Zero with Size 0, and no
                        // memory is allocated for it.
                        if (hmacKey != null && hmacKey.Length > 0)
                        {
                            hmacKeyPtr = Marshal.AllocHGlobal(hmacKey.Length);
                            Marshal.Copy(hmacKey, 0, hmacKeyPtr, hmacKey.Length);
                        }

                        parameterBuffers[i].Data = hmacKeyPtr;
                        i++;
                    }

                    // This slot carries the TLS label for TLS_PRF and the prepend data for the
                    // other KDFs; both values come from tlsLabel.
                    parameterBuffers[i].Type = (keyType == TlsPrfAlgorithmId) ? KdfTlsPrfLabel : KdfSecretPrepend;
                    parameterBuffers[i].Size =
                        (tlsLabel == null ? 0 : tlsLabel.Length);

                    if (tlsLabel != null && tlsLabel.Length > 0)
                    {
                        tlsLabelPtr = Marshal.AllocHGlobal(tlsLabel.Length);
                        Marshal.Copy(tlsLabel, 0, tlsLabelPtr, tlsLabel.Length);
                    }

                    parameterBuffers[i].Data = tlsLabelPtr;
                    i++;
                    parameterBuffers[i].Type = (keyType == TlsPrfAlgorithmId) ? KdfTlsPrfSeed : KdfSecretAppend;
                    parameterBuffers[i].Size =
                        tlsSeed == null ? 0 : tlsSeed.Length;

                    if (tlsSeed != null && tlsSeed.Length > 0)
                    {
                        tlsSeedPtr = Marshal.AllocHGlobal(tlsSeed.Length);
                        Marshal.Copy(tlsSeed, 0, tlsSeedPtr, tlsSeed.Length);
                    }

                    parameterBuffers[i].Data = tlsSeedPtr;
                    i++;

                    // Pinning stops the managed array from moving while CNG reads it through the
                    // raw address taken next. The finally block unpins it.
                    handlePinnedParameterBuffer = GCHandle.Alloc(parameterBuffers, GCHandleType.Pinned);
                    sharedParameters.BufferCount = parameterBuffers.Length;
                    sharedParameters.Buffers = Marshal.UnsafeAddrOfPinnedArrayElement(parameterBuffers, 0);
                    sharedParameters.Version = 0;
                }

                // outValue1 receives the size CNG reports from the first call and then the byte
                // count it actually wrote.
                int outValue1 = 0;

                // The first call passes a null output buffer to ask for the required length. The
                // second call fills a buffer of exactly that size. A failure at either step throws
                // through ThrowOnError, and the finally block still cleans up.
                status = NCryptDeriveKey(hSecretAgree, keyType, ref sharedParameters, null, 0, out outValue1, 0);

                if (status != 0)
                {
                    ThrowOnError(status);
                }

                pbDerivedKey = new byte[outValue1];
                status = NCryptDeriveKey(hSecretAgree, keyType, ref sharedParameters, pbDerivedKey, pbDerivedKey.Length, out outValue1, 0);

                if (status != 0)
                {
                    ThrowOnError(status);
                }
            }
            finally
            {
                if (algNamePtr != IntPtr.Zero)
                {
                    Marshal.FreeCoTaskMem(algNamePtr);
                }

                if (tlsSeedPtr != IntPtr.Zero)
                {
                    Marshal.FreeHGlobal(tlsSeedPtr);
                }

                if (tlsLabelPtr != IntPtr.Zero)
                {
                    Marshal.FreeHGlobal(tlsLabelPtr);
                }

                if (hmacKeyPtr != IntPtr.Zero)
                {
                    Marshal.FreeHGlobal(hmacKeyPtr);
                }

                if (handlePinnedParameterBuffer.IsAllocated)
                {
                    handlePinnedParameterBuffer.Free();
                }

                // Freed after the unmanaged buffers. No parameter memory refers to the secret
                // handle.
                this.FreeCngObject(ref hSecretAgree);
            }

            // Only the TRUNCATE result goes through StringUtil.Ru before being returned. The HASH,
            // HMAC and TLS_PRF outputs are returned exactly as CNG wrote them.
            if (keyType == TruncateAlgorithmId)
            {
                StringUtil.Ru(pbDerivedKey);
            }

            return pbDerivedKey;
        } // CngDeriveKeyTls

        /// <summary>
        /// CNG counterpart of DeriveKeyConcat with the same input rules. AlgorithmID, PartyUInfo
        /// and PartyVInfo must be non-empty; the supplementary infos are sent only when non-empty,
        /// so BufferCount ends up between 3 and 5.
        /// </summary>
        private byte[] CngDeriveKeyConcat(CurveKeyPair keyEx, byte[] algorithmID, byte[] PartyUInfo, byte[] PartyVInfo, byte[] SuppPubInfo, byte[] SuppPrivInfo)
        {
            CheckDeriveParameters(keyEx);

            if (algorithmID == null || algorithmID.Length <= 0)
            {
                throw new System.Security.Cryptography.CryptographicException("AlgorithmID must be specified.");
            }

            if (PartyUInfo == null || PartyUInfo.Length <= 0)
            {
                throw new System.Security.Cryptography.CryptographicException("PartyUInfo must be specified.");
            }

            if (PartyVInfo == null || PartyVInfo.Length <= 0)
            {
                throw new System.Security.Cryptography.CryptographicException("PartyVInfo  must be specified.");
            }

            IntPtr hSecretAgree = IntPtr.Zero;
            IntPtr algorithmIdPtr = IntPtr.Zero;
            IntPtr partyUInfoPtr = IntPtr.Zero;
            IntPtr partyVInfoPtr = IntPtr.Zero;
            IntPtr suppPubInfoPtr = IntPtr.Zero;
            IntPtr suppPrivInfoPtr = IntPtr.Zero;
            byte[] pbDerivedKey = null;
            uint status = 0;

            // Sized for the maximum of five entries. BufferCount, not the array length, tells CNG
            // how many entries are filled.
            NativeBuffer[] parameterBuffers = new NativeBuffer[5];

            GCHandle handlePinnedParameterBuffer = new GCHandle();
            // Serves as both the write index and the final entry count handed to CNG.
            int cbBuffer = 0;

            try
            {
                // The agreement is opened before any buffer is allocated. If it throws, every
                // pointer is still zero and the finally block skips them.
                hSecretAgree = CreateSecretAgreement(keyEx);
                algorithmIdPtr = Marshal.AllocHGlobal(algorithmID.Length);
                Marshal.Copy(algorithmID, 0, algorithmIdPtr, algorithmID.Length);
                parameterBuffers[cbBuffer].Type = KdfAlgorithmId;
                parameterBuffers[cbBuffer].Size =
                    algorithmID.Length;
                parameterBuffers[cbBuffer].Data = algorithmIdPtr;
                cbBuffer++;
                partyUInfoPtr = Marshal.AllocHGlobal(PartyUInfo.Length);
                Marshal.Copy(PartyUInfo, 0, partyUInfoPtr, PartyUInfo.Length);
                parameterBuffers[cbBuffer].Type = KdfPartyUInfo;
                parameterBuffers[cbBuffer].Size =
                    PartyUInfo.Length;
                parameterBuffers[cbBuffer].Data = partyUInfoPtr;
                cbBuffer++;
                partyVInfoPtr = Marshal.AllocHGlobal(PartyVInfo.Length);
                Marshal.Copy(PartyVInfo, 0, partyVInfoPtr, PartyVInfo.Length);
                parameterBuffers[cbBuffer].Type = KdfPartyVInfo;
                parameterBuffers[cbBuffer].Size =
                    PartyVInfo.Length;
                parameterBuffers[cbBuffer].Data = partyVInfoPtr;
                cbBuffer++;

                if (SuppPubInfo != null && SuppPubInfo.Length > 0)
                {
                    suppPubInfoPtr = Marshal.AllocHGlobal(SuppPubInfo.Length);
                    Marshal.Copy(SuppPubInfo, 0, suppPubInfoPtr, SuppPubInfo.Length);
                    parameterBuffers[cbBuffer].Type = KdfSuppPubInfo;
                    parameterBuffers[cbBuffer].Size =
                        SuppPubInfo.Length;
                    parameterBuffers[cbBuffer].Data = suppPubInfoPtr;
                    cbBuffer++;
                }

                if (SuppPrivInfo != null && SuppPrivInfo.Length > 0)
                {
                    suppPrivInfoPtr = Marshal.AllocHGlobal(SuppPrivInfo.Length);
                    Marshal.Copy(SuppPrivInfo, 0, suppPrivInfoPtr, SuppPrivInfo.Length);
                    parameterBuffers[cbBuffer].Type = KdfSuppPrivInfo;
                    parameterBuffers[cbBuffer].Size =
                        SuppPrivInfo.Length;
                    parameterBuffers[cbBuffer].Data = suppPrivInfoPtr;
                    cbBuffer++;
                }

                handlePinnedParameterBuffer = GCHandle.Alloc(parameterBuffers, GCHandleType.Pinned);
                NativeBufferDesc sharedParameters = new NativeBufferDesc();
                // For example, with SuppPubInfo set and SuppPrivInfo empty, cbBuffer is 4 and the
                // zeroed fifth entry is never read.
                sharedParameters.BufferCount = cbBuffer;
                sharedParameters.Buffers = Marshal.UnsafeAddrOfPinnedArrayElement(parameterBuffers, 0);
                sharedParameters.Version = 0;

                int outValue1 = 0;

                // Same sizing call followed by a fill call as in CngDeriveKey, with the SP800-56A
                // concatenation KDF name.
                status = NCryptDeriveKey(hSecretAgree, Sp800ConcatAlgorithmId, ref sharedParameters, null, 0, out outValue1, 0);

                if (status != 0)
                {
                    ThrowOnError(status);
                }

                pbDerivedKey = new byte[outValue1];
                status = NCryptDeriveKey(hSecretAgree, Sp800ConcatAlgorithmId, ref sharedParameters, pbDerivedKey, pbDerivedKey.Length, out outValue1, 0);

                if (status != 0)
                {
                    ThrowOnError(status);
                }
            }
            finally
            {
                if (algorithmIdPtr != IntPtr.Zero)
                {
                    Marshal.FreeHGlobal(algorithmIdPtr);
                }

                if (partyUInfoPtr != IntPtr.Zero)
                {
                    Marshal.FreeHGlobal(partyUInfoPtr);
                }

                if (partyVInfoPtr != IntPtr.Zero)
                {
                    Marshal.FreeHGlobal(partyVInfoPtr);
                }

                if (suppPubInfoPtr != IntPtr.Zero)
                {
                    Marshal.FreeHGlobal(suppPubInfoPtr);
                }

                if (suppPrivInfoPtr != IntPtr.Zero)
                {
                    Marshal.FreeHGlobal(suppPrivInfoPtr);
                }

                if (handlePinnedParameterBuffer.IsAllocated)
                {
                    handlePinnedParameterBuffer.Free();
                }

                this.FreeCngObject(ref hSecretAgree);
            }

            return pbDerivedKey;
        } // CngDeriveKeyConcat

        /// <summary>
        /// Imports keyPair as a private key-agreement blob and keyEx as a public one into the same
        /// provider, then runs NCryptSecretAgreement and returns the secret handle. The caller must
        /// free that handle, which both callers do in their finally blocks. The two key handles and
        /// the provider are released here on every exit.
        /// </summary>
        private IntPtr CreateSecretAgreement(CurveKeyPair keyEx)
        {
            IntPtr hSecret = IntPtr.Zero;
            IntPtr hPrivateKey = IntPtr.Zero;
            IntPtr hPublicKey = IntPtr.Zero;
            IntPtr hProvider = IntPtr.Zero;

            try
            {
                this.ImportCngKey(keyPair.SignatureR, keyPair.SignatureS, keyPair.PublicKeyBytes, true, true, ref hPrivateKey, ref hProvider);
                // hProvider is already open at this point, so OpenProvider inside ImportCngKey
                // reuses it. The null private part is never read, because includePrivate is false.
                this.ImportCngKey(keyEx.SignatureR, keyEx.SignatureS, null, false, true, ref hPublicKey, ref hProvider);
                uint result = NCryptSecretAgreement(hPrivateKey, hPublicKey, out hSecret, 0);

                if (result != 0)
                {
                    ThrowOnError(result);
                }

                return hSecret;
            }
            finally
            {
                this.FreeCngObject(ref hProvider);
                this.FreeCngObject(ref hPublicKey);
                this.FreeCngObject(ref hPrivateKey);
            }
        } // createCNGKey

        /// <summary>
        /// Parses the ECCPRIVATEBLOB exported by GenerateCngKey. Byte 3 matches the digit position
        /// BuildCngBlob writes after the letters; '2', '4' and '6' are even, so an even value means
        /// a private blob. After an 8-byte header come X, Y and, for private blobs, the scalar,
        /// each curveFieldSize bytes long. Example: a 104-byte P-256 private blob gives (104 - 8) /
        /// 3 = 32.
        /// </summary>
        public void ImportBlob(byte[] keyBytes)
        {
            bool includePrivate = keyBytes[3] % 2 == 0;
            int curveFieldSize = (keyBytes.Length - 8) / (includePrivate ? 3 : 2);

            // Field sizes 32, 48 and 66 map to AlgorithmId 0, 1 and 2. A P-521 private blob is 8 +
            // 3 * 66 = 206 bytes. Any other size throws before keyPair is changed.
            if (curveFieldSize == 32)
            {
                keyPair.AlgorithmId = 0;
            }
            else if (curveFieldSize == 48)
            {
                keyPair.AlgorithmId = 1;
            }
            else if (curveFieldSize == 66)
            {
                keyPair.AlgorithmId = 2;
            }
            else
            {
                throw new PgpException("Invalid CNGKey");
            }

            // X goes into SignatureR, Y into SignatureS and the scalar into PublicKeyBytes.
            // BuildCngBlob later reads them back from the same fields as pbX, pbY and pbD.
            keyPair.SignatureR = new byte[curveFieldSize];
            keyPair.SignatureS = new byte[curveFieldSize];
            int dataOffset = 8;
            Array.Copy(keyBytes, dataOffset, keyPair.SignatureR, 0, keyPair.SignatureR.Length);
            dataOffset += curveFieldSize;
            Array.Copy(keyBytes, dataOffset, keyPair.SignatureS, 0, keyPair.SignatureS.Length);

            if (includePrivate == true)
            {
                keyPair.PublicKeyBytes = new byte[curveFieldSize];
                dataOffset += curveFieldSize;
                Array.Copy(keyBytes, dataOffset, keyPair.PublicKeyBytes, 0, keyPair.PublicKeyBytes.Length);
            }
        } // CngKeyToPureKey

        /// <summary>
        /// Builds the blob that ImportCngKey hands to NCryptImportKey. It holds the letters EC,
        /// then K for key agreement or S for signing, a curve digit, a field derived from keySize,
        /// then X, Y and, only for private blobs, D, each run through CurveKeyPair.PadToLength with
        /// keySize.
        /// </summary>
        private byte[] BuildCngBlob(byte[] pbX, byte[] pbY, byte[] pbD, bool includePrivate, bool forKeyAgreement)
        {
            TextAccumulator encoder = new TextAccumulator();

            encoder.II("EC");
            encoder.II(forKeyAgreement ? 'K' : 'S');

            int keySize = keyPair.GetKeySize();

            // The curve digit comes from keyPair.AlgorithmId, not from the arrays passed in. That
            // is why CreateSecretAgreement relies on CheckDeriveParameters having confirmed that
            // the peer uses the same curve. Private blobs get the even digit of each pair.
            if (keyPair.AlgorithmId == 0)
            {
                encoder.II(includePrivate ? "2" : "1");
            }
            else if (keyPair.AlgorithmId == 1)
            {
                encoder.II(includePrivate ? "4" : "3");
            }
            else if (keyPair.AlgorithmId == 2)
            {
                encoder.II(includePrivate ? "6" : "5");
            }
            else
            {
                throw new PgpException(702, "Not supported curve.");
            }

            encoder.II(StringUtil.MH(keySize, 4));
            encoder.II(CurveKeyPair.PadToLength(StringUtil.y(pbX), keySize));
            encoder.II(CurveKeyPair.PadToLength(StringUtil.y(pbY), keySize));

            // D is written only for private blobs. That keeps the length that ImportBlob's divisor
            // expects: 2 fields for public blobs, 3 for private ones.
            if (includePrivate != false)
            {
                encoder.II(CurveKeyPair.PadToLength(pbD, keySize));
            }

            return encoder.m();
        } // PureKeyToCngKey

        // Determines CNGKey type for specified curve.
        private string GetCngAlgorithmName()
        {
            // Returns an empty string for any AlgorithmId other than 0, 1 or 2. ExportKey reaches
            // GenerateCngKey only when IsNistCurve is true.
            if (keyPair.AlgorithmId == 0)
            {
                return EcdsaP256;
            }
            else if (keyPair.AlgorithmId == 1)
            {
                return EcdsaP384;
            }
            else if (keyPair.AlgorithmId == 2)
            {
                return EcdsaP521;
            }

            return "";
        }

        /// <summary>
        /// Opens the provider only while the handle is still zero. This lets one provider handle
        /// serve several ImportCngKey calls within one method, as in CreateSecretAgreement.
        /// </summary>
        private void OpenProvider(ref IntPtr hProvider)
        {
            uint result = 0;

            if (hProvider.Equals(IntPtr.Zero))
            {
                result = NCryptOpenStorageProvider(out hProvider, ProviderName, 0);

                if (result != 0)
                {
                    ThrowOnError(result);
                }
            }
        } // OpenKey

        /// <summary>
        /// Turns a nonzero CNG status into a PgpException. Four statuses get a readable message,
        /// and any other is shown in hex; for example, 0x80090009 gives "Inner Error: 0x80090009".
        /// A zero status returns normally, so callers may also call it unconditionally.
        /// </summary>
        private void ThrowOnError(uint status)
        {
            // https://docs.microsoft.com/en-us/windows/desktop/SecCNG/cng-return-values
            if (status == 0)
            {
                return;
            }
            else if (status == 0x80090026)
            {
                throw new PgpException("Inner Error: The supplied handle is invalid.");
            }
            else if (status == 0x80090028)
            {
                throw new PgpException("Inner Error: The buffer supplied to a function was too small.");
            }
            else if (status == 0x80090029)
            {
                throw new PgpException("Inner Error: The requested operation is not supported.");
            }
            else if (status == 0x80090027)
            {
                throw new PgpException("Inner Error: The parameter is incorrect.");
            }
            else
            {
                throw new PgpException("Inner Error: 0x" + Convert.ToString((long)status, 16));
            }
        } // NException

        /// <summary>
        /// Signs with a freshly imported private signing key (an S blob). CNG returns r followed by
        /// s. With signatureFormat 1, ConvertFromIeee splits that at the midpoint and passes the
        /// halves to CryptoHelper.D, matching EcDsaSign's format-1 output.
        /// </summary>
        private byte[] CngSign(byte[] hash)
        {
            byte[] res = null;
            IntPtr hProvider = IntPtr.Zero;
            IntPtr hSigningKey = IntPtr.Zero;

            this.ImportCngKey(keyPair.SignatureR, keyPair.SignatureS, keyPair.PublicKeyBytes, true, false, ref hSigningKey, ref hProvider);
            uint status = 0;
            int cbSigned = 0;

            try
            {
                // Sizing call: with a null output buffer, CNG returns the signature length in
                // cbSigned, for example 64 bytes for P-256.
                status = NCryptSignHash(hSigningKey, IntPtr.Zero, hash, hash.Length, null, 0, out cbSigned, 0);

                if (status != 0)
                {
                    ThrowOnError(status);
                }

                res = new byte[cbSigned];
                status = NCryptSignHash(hSigningKey, IntPtr.Zero, hash, hash.Length, res, res.Length, out cbSigned, 0);

                if (status != 0)
                {
                    ThrowOnError(status);
                }

                if (signatureFormat == 1)
                {
                    res = ConvertFromIeee(res);
                }
            }
            finally
            {
                this.FreeCngObject(ref hProvider);
                this.FreeCngObject(ref hSigningKey);
            }

            return res;
        } //CngSign

        /// <summary>
        /// Converts the signature to padded r followed by s first, since NCryptVerifySignature
        /// takes that layout. Any nonzero status, including a signature that does not match, gives
        /// false rather than an exception.
        /// </summary>
        private bool CngVerify(byte[] hash, byte[] signature)
        {
            signature = ConvertSignatureFormat(signature, keyPair.AlgorithmId);
            IntPtr hProvider = IntPtr.Zero;
            IntPtr hVerifyKey = IntPtr.Zero;

            try
            {
                // Imports only the public part, so the private scalar is not passed to CNG for a
                // check.
                this.ImportCngKey(keyPair.SignatureR, keyPair.SignatureS, keyPair.PublicKeyBytes, false, false, ref hVerifyKey, ref hProvider);
                uint result = NCryptVerifySignature(hVerifyKey, IntPtr.Zero, hash, hash.Length, signature, signature.Length, 0);

                return result == 0;
            }
            finally
            {
                this.FreeCngObject(ref hProvider);
                this.FreeCngObject(ref hVerifyKey);
            }
        } //CngVerify

        /// <summary>
        /// Creates a key with no name in the software provider, sets its export policy, finalizes
        /// it, exports it as ECCPRIVATEBLOB with a sizing call and a fill call, and loads the
        /// result into keyPair through ImportBlob. Both handles are freed in finally, so afterwards
        /// the key exists only in keyPair.
        /// </summary>
        private void GenerateCngKey()
        {
            uint result = 0;
            IntPtr hProvider = IntPtr.Zero;
            IntPtr hCngKey = IntPtr.Zero;

            try
            {
                this.OpenProvider(ref hProvider);

                result = NCryptCreatePersistedKey(
                    hProvider,
                    out hCngKey,
                    this.GetCngAlgorithmName(),
                    null,
                    0,
                    0);

                if (result != 0)
                {
                    ThrowOnError(result);
                }

                // The property is set between creation and NCryptFinalizeKey, the step that
                // completes the key's setup, and before the private blob is exported.
                byte[] exportPolicyValue = BitConverter.GetBytes(ExportPolicyFlag);
                result = NCryptSetProperty(
                    hCngKey,
                    "Export Policy",
                    exportPolicyValue,
                    exportPolicyValue.Length,
                    0x80000000);

                if (result != 0)
                {
                    ThrowOnError(result);
                }

                result = NCryptFinalizeKey(hCngKey, 0);

                if (result != 0)
                {
                    ThrowOnError(result);
                    return;
                }

                int outValue1 = 0;
                result = NCryptExportKey(
                    hCngKey,
                    IntPtr.Zero,
                    "ECCPRIVATEBLOB",
                    IntPtr.Zero,
                    null,
                    0,
                    out outValue1,
                    0);

                if (result != 0)
                {
                    ThrowOnError(result);
                }

                byte[] key = new byte[outValue1];

                result = NCryptExportKey(
                    hCngKey,
                    IntPtr.Zero,
                    "ECCPRIVATEBLOB",
                    IntPtr.Zero,
                    key,
                    key.Length,
                    out outValue1,
                    0);

                if (result != 0)
                {
                    ThrowOnError(result);
                }

                // Replaces the coordinates and the scalar in keyPair and sets AlgorithmId from the
                // blob size.
                this.ImportBlob(key);
            }
            finally
            {
                this.FreeCngObject(ref hProvider);
                this.FreeCngObject(ref hCngKey);
            }
        } // GenerateCNGKey

        /// <summary>
        /// Any handle already in hImportKey is freed before the import overwrites it, so a caller
        /// can reuse the same variable. includePrivate selects ECCPRIVATEBLOB or ECCPUBLICBLOB,
        /// matching the even or odd digit BuildCngBlob chose.
        /// </summary>
        private void ImportCngKey(byte[] pbX, byte[] pbY, byte[] pbD, bool includePrivate, bool forKeyAgreement, ref IntPtr hImportKey, ref IntPtr hProvider)
        {
            byte[] cngBlob = this.BuildCngBlob(pbX, pbY, pbD, includePrivate, forKeyAgreement);

            this.OpenProvider(ref hProvider);
            this.FreeCngObject(ref hImportKey);
            uint result = NCryptImportKey(hProvider, IntPtr.Zero, includePrivate ? "ECCPRIVATEBLOB" : "ECCPUBLICBLOB", IntPtr.Zero, out hImportKey, cngBlob, cngBlob.Length, 0);

            if (result != 0)
            {
                ThrowOnError(result);
            }
        }

        /// <summary>
        /// Sets the handle to zero after freeing it, so a second call, or a later finally block on
        /// the same variable, does nothing.
        /// </summary>
        private void FreeCngObject(ref IntPtr pointer)
        {
            if (pointer != IntPtr.Zero)
            {
                NCryptFreeObject(pointer);
                pointer = IntPtr.Zero;
            }
        } // freeCNGKey

        // Properties.
        public override string SignatureAlgorithm
        {
            get { return "ECDsa"; }
        }

        public override string KeyExchangeAlgorithm
        {
            // Only SignatureAlgorithm reports a name; derivation goes through
            // DeriveKeyWithAlgorithm and DeriveKeyWithKdf, not through this property.
            get { return null; }
        }

        // Destructor.
        ~CngEcDsaAlgorithm()
        {
        }

        /// <summary>
        /// Does nothing. keyPair holds managed arrays only, and no CNG handle is stored in a field.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            return;
        }

        /// <summary>
        /// Precondition for the managed path: curve parameters must exist with T() true, and the
        /// key must pass Verify with fullValidation. EcDsaSign, EcDsaVerify, DeriveKey and
        /// DeriveKeyConcat call it before any arithmetic.
        /// </summary>
        private void CheckParameters()
        {
            if (keyPair.GetCurveParameters() == null || keyPair.GetCurveParameters().T() == false)
            {
                throw new System.Security.Cryptography.CryptographicException("Invalid curve parameters");
            }

            if (keyPair.Verify(fullValidation) == false)
            {
                throw new System.Security.Cryptography.CryptographicException("The key is invalid");
            }
        } // CheckParameters

        /// <summary>
        /// Managed ECDSA signing. It loads the curve constants and the scalar from PublicKeyBytes,
        /// prepares e from the hash, draws a nonce k until r is non-zero, derives s from kInv,
        /// priv, r and e, and encodes r and s according to signatureFormat.
        /// </summary>
        private byte[] EcDsaSign(byte[] hash)
        {
            CurveData curve = keyPair.GetCurveParameters();
            byte[] n = curve.iz;
            byte[] p = curve.ix;
            byte[] d = keyPair.PublicKeyBytes;
            byte[] a = curve.L;
            byte[] b = curve.C;
            byte[] gxBytes = curve.iy;
            byte[] gyBytes = curve.V;
            int h = curve.u;
            int fieldType = curve.i;

            // Every curve constant and the scalar must be non-empty before any arithmetic. An
            // empty value throws "Bad key material" instead of producing a signature.
            if (n == null || n.Length == 0 || p == null || p.Length == 0 ||
                d == null || d.Length == 0 || a == null || a.Length == 0 ||
                b == null || b.Length == 0 || gxBytes == null || gxBytes.Length == 0 ||
                gyBytes == null || gyBytes.Length == 0)
            {
                throw new System.Security.Cryptography.CryptographicException("Bad key material.");
            }

            CheckParameters();
            FieldElement e = new FieldElement();
            FieldElement gx = new FieldElement();
            FieldElement gy = new FieldElement();
            FieldElement fa = new FieldElement();
            FieldElement fb = new FieldElement();
            FieldElement order = new FieldElement();
            FieldElement prime = new FieldElement();
            FieldElement priv = new FieldElement();
            FieldElement r = new FieldElement();
            FieldElement s = new FieldElement();
            FieldElement x1 = new FieldElement();
            FieldElement y1 = new FieldElement();
            FieldElement k = new FieldElement();
            FieldElement kInv = new FieldElement();
            FieldElement tmp = new FieldElement();
            FieldElement.M(p, 0, p.Length, prime);
            FieldElement.M(n, 0, n.Length, order);
            CurveData.M(gxBytes, prime, ref gx);
            CurveData.M(gyBytes, prime, ref gy);
            CurveData.M(a, prime, ref fa);
            CurveData.M(b, prime, ref fb);
            // m is the byte length of the order's bit count, rounded up: 256 bits give (256 + 7)
            // >> 3 = 32, and 521 bits give 66. It sets the width used for r and s and, as (m + 3)
            // >> 2, the size passed to the nonce draw.
            int m = FieldElement.n(order) + 7 >> 3;
            FieldElement.M(hash, 0, hash.Length, e);
            FieldElement.M(d, 0, d.Length, priv);

            // With signatureFormat 1 and reduceHash both set, e is adjusted against the order. In
            // every other case it goes through the bit-length cut below.
            if (signatureFormat == 1 && reduceHash == true)
            {
                if (FieldElement.H(e, order) != false)
                {
                    FieldElement.M(e, order, ref tmp);
                    FieldElement.f(ref e, tmp);
                }
            }
            else
            {
                // Truncate the hash to the bit length of the order.
                int bitDifference = (hash.Length << 3) - FieldElement.n(order);

                // For a 48-byte hash and a 256-bit order, bitDifference is 384 - 256 = 128. A hash
                // no longer than the order gives zero or less and leaves e untouched.
                if (bitDifference > 0)
                {
                    FieldElement.E(e, bitDifference);
                }
            }

            // Each pass draws a new k, so a zero r only costs one more scalar multiplication. The
            // point routine is chosen by the curve's field type on every pass.
            do
            {
                FieldElement.r(k, m + 3 >> 2);
                FieldElement.M(k, order, ref tmp);

                if (FieldElement.x(tmp) != false)
                {
                    FieldElement.r(tmp, 1u, k);
                }
                else
                {
                    FieldElement.f(ref k, tmp);
                }

                if (fieldType == PrimeFieldType)
                {
                    CurvePointOps.s(gx, gy, prime, fa, k, h, ref x1, ref y1);
                }
                else if (fieldType == BinaryFieldType)
                {
                    CurvePointOps.G(gx, gy, fa, fb, prime, k, h, ref x1, ref y1);
                }
                else
                {
                    throw new System.Security.Cryptography.CryptographicException("Unsupported field");
                }

                FieldElement.M(x1, order, ref r);

                // Ensure r is non-zero.
            }
            while (FieldElement.x(r) != false);

            // After the loop, x1 and y1 serve only as scratch space for building s, and kInv and
            // tmp are filled by FieldElement.f.
            FieldElement.f(k, order, ref tmp, ref kInv);
            FieldElement.C(priv, r, ref y1);
            FieldElement.D(y1, e, x1);
            FieldElement.C(x1, kInv, ref y1);
            FieldElement.M(y1, order, ref s);

            byte[] rBytes = CurvePointOps.e(r, m);
            byte[] sBytes = CurvePointOps.e(s, m);
            byte[] signature;

            // Format 0 places rBytes first, then sBytes. Any other value hands both to
            // CryptoHelper.D, the same call that ConvertFromIeee makes for the CNG path.
            if (signatureFormat == 0)
            {
                // Concatenate r and s with no padding.
                signature = new byte[rBytes.Length + sBytes.Length];

                Array.Copy(rBytes, 0, signature, 0, rBytes.Length);
                Array.Copy(sBytes, 0, signature, rBytes.Length, sBytes.Length);
            }
            else
            {
                signature = CryptoHelper.D(rBytes, sBytes);
            }

            return signature;
        } // ECDsaSign

        /// <summary>
        /// Managed ECDSA check. It decodes the signature or splits it as plain r followed by s,
        /// prepares e as EcDsaSign does for the matching format, checks the public key width,
        /// range-checks r and s, then combines the generator with u1 and the public point with u2.
        /// The result's x, reduced by the order, is compared with r.
        /// </summary>
        private bool EcDsaVerify(byte[] hash, byte[] signature)
        {
            CurveData curve = keyPair.GetCurveParameters();
            CheckParameters();
            SignatureParts decodedSignature = new SignatureParts();
            // A true result means r and s came out of CryptoHelper.M. The same flag later selects
            // how the hash is prepared.
            bool fRes = CryptoHelper.M(signature, decodedSignature);

            if (fRes == false)
            {
                // Signature is in P1363 format.
                int dwLength = keyPair.GetKeySize();
                // Fallback split for P-256: a 64-byte signature gives 32 bytes of r and 32 of s. A
                // signature of exactly the key size leaves remainingLength at 0 and returns false.
                // A shorter one makes Array.Copy throw.
                decodedSignature.k = new byte[dwLength];
                Array.Copy(signature, 0, decodedSignature.k, 0, dwLength);
                int remainingLength = signature.Length - dwLength;

                if (remainingLength <= 0)
                {
                    return false;
                }

                decodedSignature.I = new byte[remainingLength];

                Array.Copy(signature, dwLength, decodedSignature.I,
                    0, remainingLength);
            }

            byte[] n = curve.iz;
            byte[] p = curve.ix;
            byte[] a = curve.L;
            byte[] b = curve.C;
            byte[] gxBytes = curve.iy;
            byte[] gyBytes = curve.V;
            byte[] dQx = keyPair.SignatureR;
            byte[] dQy = keyPair.SignatureS;
            int h = curve.u;
            int fieldType = curve.i;

            // Unlike EcDsaSign, no scalar is needed here, but both public coordinates must be
            // non-empty.
            if (n == null || n.Length == 0 || p == null || p.Length == 0 ||
                a == null || a.Length == 0 || b == null || b.Length == 0
                || gxBytes == null || gxBytes.Length == 0 || gyBytes == null || gyBytes.Length == 0
                || dQx == null || dQx.Length == 0 || dQy == null || dQy.Length == 0)
            {
                throw new System.Security.Cryptography.CryptographicException("Bad key material.");
            }

            FieldElement e = new FieldElement();
            FieldElement gx = new FieldElement();
            FieldElement gy = new FieldElement();
            FieldElement fa = new FieldElement();
            FieldElement fb = new FieldElement();
            FieldElement order = new FieldElement();
            FieldElement prime = new FieldElement();
            FieldElement qx = new FieldElement();
            FieldElement qy = new FieldElement();
            FieldElement r = new FieldElement();
            FieldElement s = new FieldElement();
            FieldElement w = new FieldElement();
            FieldElement x1 = new FieldElement();
            FieldElement y1 = new FieldElement();
            FieldElement x2 = new FieldElement();
            FieldElement y2 = new FieldElement();
            FieldElement u1 = new FieldElement();
            FieldElement u2 = new FieldElement();
            FieldElement tmp = new FieldElement();

            FieldElement.M(p, 0, p.Length, prime);
            FieldElement.M(n, 0, n.Length, order);
            CurveData.M(gxBytes, prime, ref gx);
            CurveData.M(gyBytes, prime, ref gy);
            CurveData.M(a, prime, ref fa);
            CurveData.M(b, prime, ref fb);

            // Here m is the prime's byte size, not the order's, and it bounds the public
            // coordinates. For P-256, any X or Y longer than 32 bytes makes the check return
            // false.
            int m = FieldElement.n(prime) + 7 >> 3;

            // Public key length check.
            if (dQx.Length > m || dQy.Length > m)
            {
                return false;
            }

            CurveData.M(dQx, prime, ref qx);
            CurveData.M(dQy, prime, ref qy);
            FieldElement.M(hash, 0, hash.Length, e);
            FieldElement.M(decodedSignature.k, 0, decodedSignature.k.Length, r);
            FieldElement.M(decodedSignature.I, 0, decodedSignature.I.Length, s);

            // Uses fRes rather than signatureFormat to choose the hash preparation. A signature
            // that decoded through CryptoHelper.M always gets the bit-length cut.
            if (fRes == false && reduceHash == true)
            {
                if (FieldElement.H(e, order) != false)
                {
                    FieldElement.M(e, order, ref tmp);
                    FieldElement.f(ref e, tmp);
                }
            }
            else
            {
                int bitDifference = (hash.Length << 3) - FieldElement.n(order);

                if (bitDifference > 0)
                {
                    FieldElement.E(e, bitDifference);
                }
            }

            // The signature must be in the range of 1 and n - 1.
            if (FieldElement.H(r, order) != false ||
                FieldElement.H(s, order) != false ||
                FieldElement.x(r) != false ||
                FieldElement.x(s) != false)
            {
                // Out-of-range r or s returns false before any point arithmetic.
                return false;
            }

            // w, u1 and u2 are built from s, e and r with respect to the order; tmp is reused as
            // scratch space between the steps.
            FieldElement.f(s, order, ref tmp, ref w);
            FieldElement.C(w, e, ref tmp);
            FieldElement.M(tmp, order, ref u1);
            FieldElement.C(w, r, ref tmp);
            FieldElement.M(tmp, order, ref u2);

            if (fieldType == PrimeFieldType)
            {
                CurvePointOps.s(gx, gy, prime, fa, u1, h, ref x1, ref y1);
                CurvePointOps.s(qx, qy, prime, fa, u2, h, ref x2, ref y2);
                // The combined point is written into gx and gy, overwriting the generator's
                // coordinates, which are no longer needed at this point.
                CurvePointOps.i(x1, y1, x2, y2, prime, fa, h, ref gx, ref gy);
            }
            else if (fieldType == BinaryFieldType)
            {
                CurvePointOps.G(gx, gy, fa, fb, prime, u1, h, ref x1, ref y1);
                CurvePointOps.G(qx, qy, fa, fb, prime, u2, h, ref x2, ref y2);
                CurvePointOps.b(x1, y1, x2, y2, fa, prime, h, ref gx, ref gy);
            }
            else
            {
                throw new System.Security.Cryptography.CryptographicException("Unsupported field");
            }

            // Check if we have the point at infinity.
            if (gx.pj == 0)
            {
                return false;
            }

            FieldElement.M(gx, order, ref tmp);

            // The check passes only when the reduced x equals r.
            return FieldElement.V(tmp, r);
        } // ECDsaVerify

        /// <summary>
        /// Managed key derivation. For function 12 it first checks the TLS inputs. It then checks
        /// the curve and key, computes the shared secret without the cofactor, and either runs the
        /// TLS PRF for 48 bytes, returns the secret as is for 99, or calls ComputePrfHash for every
        /// other code.
        /// </summary>
        private byte[] DeriveKey(CurveKeyPair ke, int DerivationFunction, byte[] tlsLabel, byte[] tlsSeed, byte[] hmacKey)
        {
            if (DerivationFunction == 12)
            {
                if (tlsLabel == null || tlsSeed == null || tlsSeed.Length == 0 || tlsLabel.Length == 0)
                {
                    throw new System.Security.Cryptography.CryptographicException("TLSSeed and TLSLabel must be set.");
                }

                if (tlsSeed.Length != 64)
                {
                    throw new System.Security.Cryptography.CryptographicException("TLSSeed must be 64 bytes long.");
                }

                if (tlsLabel == null || tlsLabel.Length == 0)
                {
                    throw new System.Security.Cryptography.CryptographicException("TLSLabel must be specified.");
                }
            }

            CheckParameters();
            CheckDeriveParameters(ke);
            byte[] pReal;

            // NIST keys keep their scalar in PublicKeyBytes, and other curves use PrivateKey.
            // DeriveKeyConcat makes the same choice.
            if (keyPair.IsNistCurve() != false)
            {
                pReal = ComputeEcdhSecret(keyPair.PublicKeyBytes, ke, false);
            }
            else
            {
                pReal = ComputeEcdhSecret(keyPair.PrivateKey, ke, false);
            }

            byte[] pbResult;

            if (DerivationFunction == 12)
            {
                // The length 48 is passed unchanged through TlsPrf to HmacPrf.G.
                pbResult = TlsPrf(pReal, tlsLabel, tlsSeed, 48);
            }
            else if (DerivationFunction == 99)
            {
                pbResult = pReal;
            }
            else
            {
                // Codes outside 12 and 99, including unknown ones, reach ComputePrfHash, where
                // GetHashAlgorithm maps unknown codes to SHA1.
                pbResult = ComputePrfHash(DerivationFunction, tlsLabel, pReal, tlsSeed, hmacKey);
            }

            return pbResult;
        } // DeriveKeyTls

        /// <summary>
        /// Hashes the label, then the secret, then the seed, in a single pass. For codes 7 to 11,
        /// the algorithm is first keyed with hmacKey, so the result is a keyed hash of label,
        /// secret and seed; the other codes give an unkeyed hash of the same concatenation.
        /// </summary>
        protected static byte[] ComputePrfHash(int Algorithm, byte[] tlsLabel, byte[] pbSecret, byte[] tlsSeed, byte[] hmacKey)
        {
            System.Security.Cryptography.HashAlgorithm hmac = GetHashAlgorithm(Algorithm);

            if (Algorithm >= 7 && Algorithm <= 11)
            {
                ((System.Security.Cryptography.KeyedHashAlgorithm)hmac).Key = hmacKey;
            }

            // TransformBlock copies each input into the output arguments, which point back at the
            // inputs. Only the running hash state matters.
            hmac.TransformBlock(tlsLabel, 0, tlsLabel.Length, tlsLabel, 0);
            hmac.TransformBlock(pbSecret, 0, pbSecret.Length, pbSecret, 0);
            hmac.TransformFinalBlock(tlsSeed, 0, tlsSeed.Length);

            return CryptoHelper.p(hmac);
        } // DeriveKeyTlsEap

        /// <summary>
        /// Managed concatenation KDF. It applies the same input rules as CngDeriveKeyConcat plus
        /// CheckParameters, then computes one hash-length block from the shared secret and
        /// OtherInfo.
        /// </summary>
        private byte[] DeriveKeyConcat(CurveKeyPair ke, string hashAlgorithm, byte[] algorithmID, byte[] PartyUInfo, byte[] PartyVInfo, byte[] SuppPubInfo, byte[] SuppPrivInfo)
        {
            CheckParameters();
            CheckDeriveParameters(ke);

            if (algorithmID == null || algorithmID.Length <= 0)
            {
                throw new System.Security.Cryptography.CryptographicException("AlgorithmID must be specified.");
            }

            if (PartyUInfo == null || PartyUInfo.Length <= 0)
            {
                throw new System.Security.Cryptography.CryptographicException("PartyUInfo must be specified.");
            }

            if (PartyVInfo == null || PartyVInfo.Length <= 0)
            {
                throw new System.Security.Cryptography.CryptographicException("PartyVInfo  must be specified.");
            }

            byte[] pReal;

            if (keyPair.IsNistCurve() != false)
            {
                pReal = ComputeEcdhSecret(keyPair.PublicKeyBytes, ke, false);
            }
            else
            {
                pReal = ComputeEcdhSecret(keyPair.PrivateKey, ke, false);
            }

            // OtherInfo is the plain concatenation of all parts in fixed order, with no length
            // prefixes added here.
            byte[] OtherInfo = ConcatKdfInput(algorithmID, PartyUInfo, PartyVInfo, SuppPubInfo, SuppPrivInfo);
            System.Security.Cryptography.HashAlgorithm hasher = CryptoHelper.v(hashAlgorithm);
            // Passing hashSizeBytes as concatMaxLength makes ConcatKdf compute hashSizeBytes /
            // hashSizeBytes = 1 round, so the output is exactly one hash block.
            int hashSizeBytes = CryptoHelper.C(hasher) / 8;

            return ConcatKdf(pReal, hasher, hashSizeBytes, OtherInfo);
        } // DeriveKeyConcat

        // Builds the OtherInfo input of the concatenation KDF.
        protected static byte[] ConcatKdfInput(byte[] algorithmID, byte[] partyUInfo, byte[] partyVInfo, byte[] suppPubInfo, byte[] suppPrivInfo)
        {
            // A null supplementary part counts as zero bytes. Example: algorithmID of 2 bytes,
            // PartyUInfo and PartyVInfo of 4 each, and both supplements null give a 10-byte buffer
            // in that order.
            int infoLen = algorithmID.Length + partyUInfo.Length + partyVInfo.Length
                + (suppPubInfo != null ? suppPubInfo.Length : 0) + (suppPrivInfo != null ? suppPrivInfo.Length : 0);

            byte[] all_info = new byte[infoLen];
            // infoLen is reset and reused as the write offset.
            infoLen = 0;

            Array.Copy(algorithmID, 0, all_info, infoLen, algorithmID.Length);
            infoLen += algorithmID.Length;
            Array.Copy(partyUInfo, 0, all_info, infoLen, partyUInfo.Length);
            infoLen += partyUInfo.Length;
            Array.Copy(partyVInfo, 0, all_info, infoLen, partyVInfo.Length);
            infoLen += partyVInfo.Length;

            if (suppPubInfo != null)
            {
                Array.Copy(suppPubInfo, 0, all_info, infoLen, suppPubInfo.Length);
                infoLen += suppPubInfo.Length;
            }

            if (suppPrivInfo != null)
            {
                Array.Copy(suppPrivInfo, 0, all_info, infoLen, suppPrivInfo.Length);
            }

            return all_info;
        }

        /// <summary>
        /// Runs concatMaxLength / hashSizeBytes rounds, forced to at least 1, each hashing the
        /// counter, the secret and otherInfo and filling the next hashSizeBytes of the output. For
        /// example, 40 with a 32-byte hash gives one round, which fills bytes 0 to 31 of a 40-byte
        /// array.
        /// </summary>
        private static byte[] ConcatKdf(byte[] sharedSecret, System.Security.Cryptography.HashAlgorithm hasher, int concatMaxLength,
            byte[] otherInfo)
        {
            int hashSizeBytes = CryptoHelper.C(hasher) / 8;
            int counter = concatMaxLength / hashSizeBytes;

            if (counter < 1)
            {
                counter = 1;
            }

            byte[] hashOutput = new byte[concatMaxLength];

            if (otherInfo == null)
            {
                otherInfo = EmptyBytes;
            }

            for (int i = 1; i <= counter; i++)
            {
                // The counter starts at 1, and Initialize resets the hash before each round, so
                // every round begins from a fresh state.
                byte[] counterBytes = StringUtil.k(i, 4);

                hasher.Initialize();
                hasher.TransformBlock(counterBytes, 0, counterBytes.Length, counterBytes, 0);
                hasher.TransformBlock(sharedSecret, 0, sharedSecret.Length, sharedSecret, 0);
                hasher.TransformFinalBlock(otherInfo, 0, otherInfo.Length);

                byte[] current = CryptoHelper.p(hasher);

                Array.Copy(current, 0, hashOutput, (i - 1) * hashSizeBytes, hashSizeBytes);
            }

            return hashOutput;
        } // ConcatKDFCommon

        /// <summary>
        /// Puts the label before the seed when a label is given: a 13-byte label and a 64-byte seed
        /// give 77 bytes. With no label, the seed array itself is passed on.
        /// </summary>
        private static byte[] TlsPrf(byte[] secret, byte[] label, byte[] seed, int length)
        {
            byte[] labelAndSeed = seed;

            if (label != null && label.Length > 0)
            {
                labelAndSeed = new byte[seed.Length + label.Length];
                Array.Copy(label, 0, labelAndSeed, 0, label.Length);
                Array.Copy(seed, 0, labelAndSeed, label.Length, seed.Length);
            }

            return HmacPrf.G(secret, labelAndSeed, length);
        }

        /// <summary>
        /// Shared-secret computation for both managed derivations. Peers for which IsEd25519 or
        /// IsEd448 is true go to EdwardsCurveOps with 32- and 56-byte outputs. Other curves pass
        /// the peer point and the scalar to the routine for the curve's field type and return the
        /// resulting x, trimmed to the field's byte length.
        /// </summary>
        public static byte[] ComputeEcdhSecret(byte[] privateKey, CurveKeyPair peer, bool applyCofactor)
        {
            byte[] result;

            if (peer.IsEd25519() != false)
            {
                result = new byte[32];
                EdwardsCurveOps.v(privateKey, peer.PublicKey, result);
                return result;
            }

            if (peer.IsEd448() != false)
            {
                result = new byte[56];
                EdwardsCurveOps.p(privateKey, peer.PublicKey, result);
                return result;
            }

            // The peer coordinates come from SignatureR and SignatureS, the fields ImportBlob
            // fills with X and Y.
            CurveData curve = peer.GetCurveParameters();
            byte[] qxBytes = peer.SignatureR;
            byte[] qyBytes = peer.SignatureS;
            byte[] p = curve.ix;
            byte[] a = curve.L;
            byte[] b = curve.C;
            int h = curve.u;
            int fieldType = curve.i;

            FieldElement qx = new FieldElement();
            FieldElement qy = new FieldElement();
            FieldElement fa = new FieldElement();
            FieldElement fb = new FieldElement();
            FieldElement prime = new FieldElement();
            FieldElement d = new FieldElement();
            FieldElement x = new FieldElement();
            FieldElement y = new FieldElement();

            FieldElement.M(qxBytes, 0, qxBytes.Length, qx);
            FieldElement.M(qyBytes, 0, qyBytes.Length, qy);
            FieldElement.M(privateKey, 0, privateKey.Length, d);
            FieldElement.M(p, 0, p.Length, prime);
            FieldElement.M(a, 0, a.Length, fa);
            FieldElement.M(b, 0, b.Length, fb);

            // DeriveKey and DeriveKeyConcat pass false, so they skip this step. When it runs, the
            // loop goes from 2 to jc, that is jc - 1 times: three times for jc = 4.
            if (applyCofactor == true && curve.jc > 1)
            {
                // Multiply the private scalar by the cofactor.
                FieldElement original = new FieldElement();
                FieldElement.f(ref original, d);

                for (int i = 2; i <= curve.jc; i++)
                {
                    FieldElement.D(d, original, d);
                }
            }

            if (fieldType == PrimeFieldType)
            {
                CurvePointOps.s(qx, qy, prime, fa, d, h, ref x, ref y);
            }
            else if (fieldType == BinaryFieldType)
            {
                CurvePointOps.G(qx, qy, fa, fb, prime, d, h, ref x, ref y);
            }
            else
            {
                throw new System.Security.Cryptography.CryptographicException("Unsupported field");
            }

            byte[] secret = CurvePointOps.e(x, x.pj * 4);
            // fieldBytes rounds curve.j() up to whole bytes: 521 gives (521 + 7) >> 3 = 66. A
            // longer secret keeps its last fieldBytes bytes and drops the leading ones. A shorter
            // one is returned as is.
            int fieldBytes = curve.j() + 7 >> 3;

            if (secret.Length > fieldBytes)
            {
                result = new byte[fieldBytes];
                Array.Copy(secret, secret.Length - fieldBytes, result, 0, fieldBytes);
                return result;
            }

            return secret;
        }

        // Returns the hash algorithm for the specified derivation function.
        private static System.Security.Cryptography.HashAlgorithm GetHashAlgorithm(int Algorithm)
        {
            // Codes 0 to 6 give unkeyed hashes, and 7 to 11 give the keyed ones that
            // ComputePrfHash expects in that range. Any other code falls back to SHA1.
            switch (Algorithm)
            {
                case 0: return CryptoHelper.v("SHA1");
                case 7: return CryptoHelper.L("HMACSHA1");
                case 1: return CryptoHelper.v("SHA256");
                case 8: return CryptoHelper.L("HMACSHA256");
                case 2: return CryptoHelper.v("SHA384");
                case 9: return CryptoHelper.L("HMACSHA384");
                case 3: return CryptoHelper.v("SHA512");
                case 10: return CryptoHelper.L("HMACSHA512");
                case 4: return CryptoHelper.v("MD2");
                case 5: return CryptoHelper.v("MD4");
                case 6: return CryptoHelper.v("MD5");
                case 11: return CryptoHelper.L("HMACMD5");
                default: return CryptoHelper.v("SHA1");
            }
        }

        /// <summary>
        /// Picks the EdDSA variant from pureEdDsa and context and writes into a buffer of fixed
        /// size: 64 bytes for keys where IsX25519 is true and 114 where IsX448 is true. Both key
        /// parts must be present and equal in length; the inner routines then require 32 or 57
        /// bytes.
        /// </summary>
        public byte[] SignEdDsa(byte[] rgb)
        {
            if (useCng != false)
            {
                throw new System.Security.Cryptography.CryptographicException("EdDSA is not available in CNG.");
            }

            if (keyPair.PrivateKey == null || keyPair.PublicKey == null || keyPair.PrivateKey.Length != keyPair.PublicKey.Length)
            {
                throw new System.Security.Cryptography.CryptographicException("Bad key material.");
            }

            byte[] res;

            if (keyPair.IsX25519() != false)
            {
                res = new byte[64];

                if (pureEdDsa == true)
                {
                    // Hashed is true, so rgb must already be a 64-byte digest, or Ed25519phSign
                    // throws.
                    Ed25519phSign(rgb, 0, rgb.Length, true, context, keyPair.PublicKey, keyPair.PrivateKey, res);
                }
                else if (context == null || context.Length == 0)
                {
                    // An empty context selects plain Ed25519, which hashes no domain prefix at
                    // all.
                    Ed25519Sign(rgb, 0, rgb.Length, keyPair.PublicKey, keyPair.PrivateKey, res);
                }
                else
                {
                    Ed25519ctxSign(rgb, 0, rgb.Length, context, keyPair.PublicKey, keyPair.PrivateKey, res);
                }
            }
            else if (keyPair.IsX448() != false)
            {
                res = new byte[114];

                if (pureEdDsa == true)
                {
                    Ed448phSign(rgb, 0, rgb.Length, true, context, keyPair.PublicKey, keyPair.PrivateKey, res);
                }
                else
                {
                    // Ed448 has no separate form without a context: the context, possibly empty,
                    // is always hashed with the domain prefix.
                    Ed448Sign(rgb, 0, rgb.Length, context, keyPair.PublicKey, keyPair.PrivateKey, res);
                }
            }
            else
            {
                throw new System.Security.Cryptography.CryptographicException("Bad key material.");
            }

            return res;
        } // EdDSASign

        /// <summary>
        /// Wrong key or signature lengths return false here, before the inner routines, which would
        /// throw on them instead.
        /// </summary>
        public bool VerifyEdDsa(byte[] rgb, byte[] signature)
        {
            if (useCng != false)
            {
                throw new System.Security.Cryptography.CryptographicException("EdDSA is not available in CNG.");
            }

            if (keyPair.PublicKey == null || keyPair.PublicKey.Length != keyPair.GetKeySize())
            {
                return false;
            }

            if (keyPair.IsX25519() != false)
            {
                if (signature.Length != 64)
                {
                    return false;
                }

                if (pureEdDsa == true)
                {
                    return Ed25519phVerify(rgb, 0, rgb.Length, true, context, keyPair.PublicKey, signature);
                }
                else if (context == null || context.Length == 0)
                {
                    return Ed25519Verify(rgb, 0, rgb.Length, keyPair.PublicKey, signature);
                }
                else
                {
                    return Ed25519ctxVerify(rgb, 0, rgb.Length, context, keyPair.PublicKey, signature);
                }
            }
            else if (keyPair.IsX448() != false)
            {
                if (signature.Length != 114)
                {
                    return false;
                }

                // Same choice as for Ed25519, but read through IsPureEdDsaEnabled rather than the
                // field.
                if (IsPureEdDsaEnabled() != false)
                {
                    return Ed448phVerify(rgb, 0, rgb.Length, true, context, keyPair.PublicKey, signature);
                }
                else
                {
                    return Ed448Verify(rgb, 0, rgb.Length, context, keyPair.PublicKey, signature);
                }
            }

            return false;
        } // HashEdDSAVerify

        /// <summary>
        /// When CryptoHelper.M decodes the signature, r and s are padded to the curve's key size
        /// and joined; a 48-byte key size gives 96 bytes. Otherwise the input is taken to be in
        /// joined form already and is returned unchanged.
        /// </summary>
        protected static byte[] ConvertSignatureFormat(byte[] signature, int Algorithm)
        {
            SignatureParts decodedSignature = new SignatureParts();
            bool casn1DecodeRes = CryptoHelper.M(signature, decodedSignature);

            if (casn1DecodeRes != false)
            {
                // Pad r and s to the key size and concatenate them.
                int length = CurveKeyPair.KeySizeFor(Algorithm);

                decodedSignature.k = CurveKeyPair.PadToLength(decodedSignature.k, length);
                decodedSignature.I = CurveKeyPair.PadToLength(decodedSignature.I, length);

                byte[] modSign = new byte[decodedSignature.k.Length + decodedSignature.I.Length];

                Array.Copy(decodedSignature.k, 0, modSign, 0, decodedSignature.k.Length);
                Array.Copy(decodedSignature.I, 0, modSign, decodedSignature.k.Length,
                    decodedSignature.I.Length);

                return modSign;
            }

            return signature;
        } // FixDERPrefixZero

        // Encodes a concatenated r || s signature.
        protected static byte[] ConvertFromIeee(byte[] signature)
        {
            // Splits at the midpoint: a 64-byte input gives two 32-byte halves. An odd length
            // leaves the last byte out of both halves.
            byte[] pbR = new byte[signature.Length / 2];
            byte[] pbS = new byte[pbR.Length];

            Array.Copy(signature, 0, pbR, 0, pbR.Length);
            Array.Copy(signature, pbR.Length, pbS, 0, pbS.Length);

            return CryptoHelper.D(pbR, pbS);
        } // FixZeroStrip

        /// <summary>
        /// Plain Ed25519 signing. The seed is hashed with SHA-512 and clamped. The nonce hash
        /// covers the digest's second half and the message. R fills res[0..32], the challenge hash
        /// covers R, A and the message, and S is written at offset 32.
        /// </summary>
        private static void Ed25519Sign(byte[] rgb, int ibStart, int cbSize, byte[] publicKeyPoint, byte[] privKey, byte[] res)
        {
            if (privKey.Length != 32 || publicKeyPoint.Length != 32)
            {
                throw new System.Security.Cryptography.CryptographicException(BadKeyLength);
            }

            if (res.Length < 2 * 32)
            {
                throw new System.Security.Cryptography.CryptographicException(BadSignatureLength);
            }

            // See RFC 8032, Section 5.1.6.
            Ed25519State s = new Ed25519State();

            System.Security.Cryptography.HashAlgorithm hmac = CryptoHelper.v("SHA512");
            byte[] seedHashed = hmac.ComputeHash(privKey, 0, privKey.Length);

            // Pruning of bits.
            seedHashed[0] = (byte)(seedHashed[0] & 0xf8);
            // Byte 0 loses its low three bits, and byte 31 loses its top two bits and gets bit 6
            // set, so the scalar in bytes 0 to 31 has a fixed top bit.
            seedHashed[31] = (byte)((seedHashed[31] & 0x3f) | 0x40);

            // Reset before reuse, because ComputeHash has already finalized this object.
            hmac.Initialize();
            // Only bytes 32 to 63 of the digest feed the nonce hash; bytes 0 to 31 stay as the
            // scalar.
            hmac.TransformBlock(seedHashed, 32, 32, seedHashed, 32);
            hmac.TransformFinalBlock(rgb, ibStart, cbSize);

            byte[] seedInterm = CryptoHelper.p(hmac);

            EdwardsCurveOps.q(seedInterm);

            EdwardsCurveOps.m(ref s, seedInterm);
            EdwardsCurveOps.J(res, s);

            hmac.Initialize();
            // R must already be in res here, because the challenge hash covers R, then the public
            // key A, then the message, in that order.
            hmac.TransformBlock(res, 0, 32, res, 0); // R.
            hmac.TransformBlock(publicKeyPoint, 0, 32, publicKeyPoint, 0); // A.
            hmac.TransformFinalBlock(rgb, ibStart, cbSize);

            byte[] k = CryptoHelper.p(hmac);

            EdwardsCurveOps.q(k);

            // Final result.
            EdwardsCurveOps.U(res, 32, k, seedHashed, seedInterm);
        } // edDSasB

        /// <summary>
        /// Ed25519ctx: the same as Ed25519Sign, except that both hashes begin with the no-prehash
        /// prefix, the context length and the context. The context must be 1 to 255 bytes long.
        /// </summary>
        private static void Ed25519ctxSign(byte[] rgb, int ibStart, int cbSize, byte[] ctx, byte[] publicKeyPoint, byte[] privKey, byte[] res)
        {
            if (privKey.Length != 32 || publicKeyPoint.Length != 32)
            {
                throw new System.Security.Cryptography.CryptographicException(BadKeyLength);
            }

            if (ctx.Length <= 0 || ctx.Length > 255)
            {
                throw new System.Security.Cryptography.CryptographicException(BadContextLength);
            }

            if (res.Length < 2 * 32)
            {
                throw new System.Security.Cryptography.CryptographicException(BadSignatureLength);
            }

            // See RFC 8032, Section 5.1.6.
            Ed25519State s = new Ed25519State();
            System.Security.Cryptography.HashAlgorithm hmac = CryptoHelper.v("SHA512");
            byte[] seedHashed = hmac.ComputeHash(privKey);

            // Pruning of bits.
            seedHashed[0] = (byte)(seedHashed[0] & 0xf8);
            seedHashed[31] = (byte)((seedHashed[31] & 0x3f) | 0x40);

            // HASH(dom2(F, C) || prefix || M).
            hmac.Initialize();
            hmac.TransformBlock(Ed25519DomNoPrehash, 0, Ed25519DomNoPrehash.Length, Ed25519DomNoPrehash, 0); // Dom2 prefix.
            // The same ctxLen bytes are hashed again in the challenge hash, so they are computed
            // once here.
            byte[] ctxLen = StringUtil.DR(ctx.Length);

            hmac.TransformBlock(ctxLen, 0, ctxLen.Length, ctxLen, 0); // Length of context.
            hmac.TransformBlock(ctx, 0, ctx.Length, ctx, 0); // Context.
            hmac.TransformBlock(seedHashed, 32, 32, seedHashed, 32);
            hmac.TransformFinalBlock(rgb, ibStart, cbSize);

            byte[] seedInterm = CryptoHelper.p(hmac);

            EdwardsCurveOps.q(seedInterm);

            EdwardsCurveOps.m(ref s, seedInterm);
            EdwardsCurveOps.J(res, s);
            hmac.Initialize();
            hmac.TransformBlock(Ed25519DomNoPrehash, 0, Ed25519DomNoPrehash.Length, Ed25519DomNoPrehash, 0); // Dom2 prefix.
            hmac.TransformBlock(ctxLen, 0, ctxLen.Length, ctxLen, 0); // Length of context.
            hmac.TransformBlock(ctx, 0, ctx.Length, ctx, 0);
            hmac.TransformBlock(res, 0, 32, res, 0); // R.
            hmac.TransformBlock(publicKeyPoint, 0, 32, publicKeyPoint, 0); // A.
            hmac.TransformFinalBlock(rgb, ibStart, cbSize);

            byte[] k = CryptoHelper.p(hmac);

            EdwardsCurveOps.q(k);

            // Final result.
            EdwardsCurveOps.U(res, 32, k, seedHashed, seedInterm);
        } // ed25519ctx

        /// <summary>
        /// Ed25519ph: like Ed25519ctx, but with the prehash prefix, an empty context allowed, and
        /// the message replaced by its SHA-512 digest. With Hashed true, rgb must already be that
        /// 64-byte digest and is copied as is.
        /// </summary>
        private static void Ed25519phSign(byte[] rgb, int ibStart, int cbSize, bool Hashed, byte[] ctx, byte[] publicKeyPoint, byte[] privKey, byte[] res)
        {
            if (privKey.Length != 32 || publicKeyPoint.Length != 32)
            {
                throw new System.Security.Cryptography.CryptographicException(BadKeyLength);
            }

            if (ctx.Length > 255)
            {
                throw new System.Security.Cryptography.CryptographicException(BadContextLength);
            }

            if (res.Length < 2 * 32)
            {
                throw new System.Security.Cryptography.CryptographicException(BadSignatureLength);
            }

            // See RFC 8032, Section 5.1.6.
            Ed25519State s = new Ed25519State();
            System.Security.Cryptography.HashAlgorithm hmac = CryptoHelper.v("SHA512");

            // Prepare message.
            byte[] message;

            if (Hashed == true)
            {
                if (cbSize != 64)
                {
                    throw new System.Security.Cryptography.CryptographicException(BadHashLength);
                }

                message = new byte[cbSize];
                Array.Copy(rgb, ibStart, message, 0, cbSize);
            }
            else
            {
                // Reset after hashing the message, so the same object can hash the private key
                // next.
                message = hmac.ComputeHash(rgb, ibStart, cbSize);
                hmac.Initialize();
            }

            byte[] seedHashed = hmac.ComputeHash(privKey, 0, privKey.Length);

            // Pruning of bits.
            seedHashed[0] = (byte)(seedHashed[0] & 0xf8);
            seedHashed[31] = (byte)((seedHashed[31] & 0x3f) | 0x40);

            // HASH(dom2(F, C) || prefix || PH(M)).
            hmac.Initialize();
            hmac.TransformBlock(Ed25519DomPrehash, 0, Ed25519DomPrehash.Length, Ed25519DomPrehash, 0); // Dom2 prefix.
            byte[] ctxLen = StringUtil.DR(ctx.Length);

            hmac.TransformBlock(ctxLen, 0, ctxLen.Length, ctxLen, 0); // Length of context.
            hmac.TransformBlock(ctx, 0, ctx.Length, ctx, 0); // Context.
            hmac.TransformBlock(seedHashed, 32, 32, seedHashed, 32);
            hmac.TransformFinalBlock(message, 0, message.Length);

            byte[] seedInterm = CryptoHelper.p(hmac);
            EdwardsCurveOps.q(seedInterm);
            EdwardsCurveOps.m(ref s, seedInterm);
            EdwardsCurveOps.J(res, s);
            hmac.Initialize();
            hmac.TransformBlock(Ed25519DomPrehash, 0, Ed25519DomPrehash.Length, Ed25519DomPrehash, 0); // Dom2 prefix.
            hmac.TransformBlock(ctxLen, 0, ctxLen.Length, ctxLen, 0); // Length of context.
            hmac.TransformBlock(ctx, 0, ctx.Length, ctx, 0);
            hmac.TransformBlock(res, 0, 32, res, 0); // R.
            hmac.TransformBlock(publicKeyPoint, 0, 32, publicKeyPoint, 0); // A.
            hmac.TransformFinalBlock(message, 0, message.Length);

            byte[] k = CryptoHelper.p(hmac);
            EdwardsCurveOps.q(k);

            // Final result.
            EdwardsCurveOps.U(res, 32, k, seedHashed, seedInterm);
        } // ed25519ph

        /// <summary>
        /// Recomputes the challenge from R, A and the message, combines it with the decoded public
        /// key and S, re-encodes the resulting point, and compares it with the signature's R byte
        /// by byte.
        /// </summary>
        private static bool Ed25519Verify(byte[] rgb, int ibStart, int cbSize, byte[] publicKeyPoint, byte[] res)
        {
            if (publicKeyPoint.Length != 32)
            {
                throw new System.Security.Cryptography.CryptographicException(BadPublicKeyLength);
            }

            if (res.Length != 64)
            {
                throw new System.Security.Cryptography.CryptographicException(BadSignatureLength);
            }

            // Refer to Section 5.1.7 of RFC 8032.
            Ed25519State a = new Ed25519State();
            EdPointState d = new EdPointState();
            System.Security.Cryptography.HashAlgorithm hmac = CryptoHelper.v("SHA512");

            // If the 3 most significant bits of res[63] are
            // set, fail.
            if (((res[63] & 0xe0) != 0) ||
                EdwardsCurveOps.A(ref a, publicKeyPoint) == false)
            {
                return false;
            }

            byte[] sBytes = new byte[32];

            // S is the second 32 bytes of the signature; the first 32 are R.
            Array.Copy(res, 32, sBytes, 0, 32);

            hmac.TransformBlock(res, 0, 32, res, 0); // R.
            hmac.TransformBlock(publicKeyPoint, 0, 32, publicKeyPoint, 0); // A.
            hmac.TransformFinalBlock(rgb, ibStart, cbSize);

            byte[] k = CryptoHelper.p(hmac);
            EdwardsCurveOps.q(k);
            EdwardsCurveOps.D(ref d, k, a, sBytes);

            byte[] Rpoint = new byte[32];

            EdwardsCurveOps.V(Rpoint, d);

            // Check if same R.
            for (int i = 0; i < 32; i++)
            {
                if (Rpoint[i] != res[i])
                {
                    return false;
                }
            }

            return true;
        } // edDSAVerify

        /// <summary>
        /// Same steps as Ed25519Verify, with the prefix, context length and context hashed ahead of
        /// R. An empty context throws here, matching the rule in Ed25519ctxSign.
        /// </summary>
        private static bool Ed25519ctxVerify(byte[] rgb, int ibStart, int cbSize, byte[] ctx, byte[] publicKeyPoint, byte[] res)
        {
            if (publicKeyPoint.Length != 32)
            {
                throw new System.Security.Cryptography.CryptographicException(BadPublicKeyLength);
            }

            if (res.Length != 64)
            {
                throw new System.Security.Cryptography.CryptographicException(BadSignatureLength);
            }

            if (ctx.Length == 0 || ctx.Length > 255)
            {
                throw new System.Security.Cryptography.CryptographicException(BadContextLength);
            }

            Ed25519State a = new Ed25519State();
            EdPointState d = new EdPointState();
            System.Security.Cryptography.HashAlgorithm hmac = CryptoHelper.v("SHA512");

            // If the 3 most significant bits of res[63] are
            // set, fail.
            if (((res[63] & 0xe0) != 0) ||
                EdwardsCurveOps.A(ref a, publicKeyPoint) == false)
            {
                return false;
            }

            byte[] sBytes = new byte[32];

            Array.Copy(res, 32, sBytes, 0, 32);
            byte[] ctxLen = StringUtil.DR(ctx.Length);

            hmac.TransformBlock(Ed25519DomNoPrehash, 0, Ed25519DomNoPrehash.Length, Ed25519DomNoPrehash, 0); // Dom2 prefix.
            hmac.TransformBlock(ctxLen, 0, ctxLen.Length, ctxLen, 0); // Length of context.
            hmac.TransformBlock(ctx, 0, ctx.Length, ctx, 0); // Context.
            hmac.TransformBlock(res, 0, 32, res, 0); // R.
            hmac.TransformBlock(publicKeyPoint, 0, 32, publicKeyPoint, 0); // A.
            hmac.TransformFinalBlock(rgb, ibStart, cbSize);

            byte[] k = CryptoHelper.p(hmac);
            EdwardsCurveOps.q(k);
            EdwardsCurveOps.D(ref d, k, a, sBytes);

            byte[] Rpoint = new byte[32];

            EdwardsCurveOps.V(Rpoint, d);

            // Check if same R.
            for (int i = 0; i < 32; i++)
            {
                if (Rpoint[i] != res[i])
                {
                    return false;
                }
            }

            return true;
        } // ed25519ctxVerify

        /// <summary>
        /// The public key and the top bits of S are checked before the message is prepared. The
        /// challenge hash then uses the prehash prefix and the 64-byte digest.
        /// </summary>
        private static bool Ed25519phVerify(byte[] rgb, int ibStart, int cbSize, bool Hashed, byte[] ctx, byte[] publicKeyPoint, byte[] res)
        {
            if (publicKeyPoint.Length != 32)
            {
                throw new System.Security.Cryptography.CryptographicException(BadPublicKeyLength);
            }

            if (res.Length != 64)
            {
                throw new System.Security.Cryptography.CryptographicException(BadSignatureLength);
            }

            if (ctx.Length > 255)
            {
                throw new System.Security.Cryptography.CryptographicException(BadContextLength);
            }

            Ed25519State a = new Ed25519State();
            EdPointState d = new EdPointState();

            // If the 3 most significant bits of res[63] are
            // set, fail.
            if (((res[63] & 0xe0) != 0) ||
                EdwardsCurveOps.A(ref a, publicKeyPoint) == false)
            {
                return false;
            }

            System.Security.Cryptography.HashAlgorithm hmac = CryptoHelper.v("SHA512");

            // Prepare message.
            byte[] message;

            if (Hashed == true)
            {
                if (cbSize != 64)
                {
                    throw new System.Security.Cryptography.CryptographicException(BadHashLength);
                }

                message = new byte[cbSize];
                Array.Copy(rgb, ibStart, message, 0, cbSize);
            }
            else
            {
                message = hmac.ComputeHash(rgb, ibStart, cbSize);
                hmac.Initialize();
            }

            byte[] sBytes = new byte[32];

            Array.Copy(res, 32, sBytes, 0, 32);
            byte[] ctxLen = StringUtil.DR(ctx.Length);

            hmac.TransformBlock(Ed25519DomPrehash, 0, Ed25519DomPrehash.Length, Ed25519DomPrehash, 0); // Dom2 prefix.
            hmac.TransformBlock(ctxLen, 0, ctxLen.Length, ctxLen, 0); // Length of context.
            hmac.TransformBlock(ctx, 0, ctx.Length, ctx, 0);
            hmac.TransformBlock(res, 0, 32, res, 0); // R.
            hmac.TransformBlock(publicKeyPoint, 0, 32, publicKeyPoint, 0); // A.
            hmac.TransformFinalBlock(message, 0, message.Length);

            byte[] k = CryptoHelper.p(hmac);
            EdwardsCurveOps.q(k);
            EdwardsCurveOps.D(ref d, k, a, sBytes);

            byte[] Rpoint = new byte[32];
            EdwardsCurveOps.V(Rpoint, d);

            // Check if same R.
            for (int i = 0; i < 32; i++)
            {
                if (Rpoint[i] != res[i])
                {
                    return false;
                }
            }

            return true;
        } // ed25519phVerify

        /// <summary>
        /// Ed448 signing with ShakeHash. The 57-byte seed is hashed; the first 57 output bytes are
        /// clamped into the scalar and the next 57 act as the nonce prefix. Every hash begins with
        /// the Ed448 prefix and the context, and res ends with 57 bytes of R, 56 of S and a zero
        /// byte.
        /// </summary>
        private static void Ed448Sign(byte[] rgb, int ibStart, int cbSize, byte[] ctx, byte[] publicKeyPoint, byte[] privKey, byte[] res)
        {
            if (privKey.Length != 57 || publicKeyPoint.Length != 57)
            {
                throw new System.Security.Cryptography.CryptographicException(BadKeyLength);
            }

            if (ctx.Length > 255)
            {
                throw new System.Security.Cryptography.CryptographicException(BadContextLength);
            }

            if (res.Length != 114)
            {
                throw new System.Security.Cryptography.CryptographicException(BadSignatureLength);
            }

            // See RFC 8032, Section 5.2.6.
            KeccakState s = new KeccakState();
            ShakeHash hmac = new ShakeHash();
            hmac.L(912); // SHAKE256

            byte[] seedHashed = hmac.ComputeHash(privKey, 0, 57);

            // Pruning of bits.
            seedHashed[0] = (byte)(seedHashed[0] & 0xfc);
            // Byte 0 loses its low two bits, and byte 55 gets its top bit set.
            seedHashed[55] = (byte)(seedHashed[55] | 0x80);

            uint[] pointReduced = new uint[14];

            EdwardsCurveOps.ET(ref pointReduced, seedHashed);
            // L(912) is called again after each Initialize, so every hash in this routine is set
            // up the same way before use.
            hmac.Initialize();
            hmac.L(912);
            hmac.TransformBlock(Ed448DomNoPrehash, 0, Ed448DomNoPrehash.Length, Ed448DomNoPrehash, 0);
            byte[] ctxLen = StringUtil.DR(ctx.Length);

            hmac.TransformBlock(ctxLen, 0, ctxLen.Length, ctxLen, 0);
            hmac.TransformBlock(ctx, 0, ctx.Length, ctx, 0);
            // Reads bytes 57 to 113 of seedHashed, so the key hash must produce at least 114
            // bytes.
            hmac.TransformBlock(seedHashed, 57, 57, seedHashed, 57);
            hmac.TransformFinalBlock(rgb, ibStart, cbSize);

            byte[] seedIntermediate = CryptoHelper.p((System.Security.Cryptography.HashAlgorithm)hmac);
            uint[] exponentReduced = new uint[14];

            EdwardsCurveOps.ht(ref exponentReduced, seedIntermediate, seedIntermediate.Length);
            EdwardsCurveOps.yE(s, exponentReduced);
            EdwardsCurveOps.EJ(res, s);
            hmac.Initialize();
            hmac.L(912);
            hmac.TransformBlock(Ed448DomNoPrehash, 0, Ed448DomNoPrehash.Length, Ed448DomNoPrehash, 0);
            hmac.TransformBlock(ctxLen, 0, ctxLen.Length, ctxLen, 0);
            hmac.TransformBlock(ctx, 0, ctx.Length, ctx, 0);
            // The first 57 bytes of res are hashed as R, so they must already be written at this
            // point.
            hmac.TransformBlock(res, 0, 57, res, 0); // R.
            hmac.TransformBlock(publicKeyPoint, 0, 57, publicKeyPoint, 0); // A.
            hmac.TransformFinalBlock(rgb, ibStart, cbSize);

            byte[] k = CryptoHelper.p((System.Security.Cryptography.HashAlgorithm)hmac);
            uint[] signature = new uint[14];

            EdwardsCurveOps.ht(ref signature, k, k.Length);

            // Final result.
            EdwardsCurveOps.L(ref exponentReduced, 14, signature, 14, pointReduced, 14, -1);

            byte[] signatureSorted = new byte[56];

            EdwardsCurveOps.hh(ref signatureSorted, exponentReduced, 56);
            // S fills bytes 57 to 112, and byte 113 is set to zero, giving 57 + 56 + 1 = 114
            // bytes. Ed448Verify rejects a signature whose last byte is not zero.
            Array.Copy(signatureSorted, 0, res, 57, 56);
            res[113] = 0;
        } // ed448sb

        /// <summary>
        /// Prehash Ed448: the same as Ed448Sign, but with the prehash prefix. When Hashed is false,
        /// the message is first hashed through ShakeHash after L(512); when Hashed is true, rgb
        /// must be exactly 64 bytes and is copied as is.
        /// </summary>
        private static void Ed448phSign(byte[] rgb, int ibStart, int cbSize, bool Hashed, byte[] ctx, byte[] publicKeyPoint, byte[] privKey, byte[] res)
        {
            if (privKey.Length != 57 || publicKeyPoint.Length != 57)
            {
                throw new System.Security.Cryptography.CryptographicException(BadKeyLength);
            }

            if (ctx.Length > 255)
            {
                throw new System.Security.Cryptography.CryptographicException(BadContextLength);
            }

            if (res.Length != 114)
            {
                throw new System.Security.Cryptography.CryptographicException(BadSignatureLength);
            }

            KeccakState s = new KeccakState();
            ShakeHash hmac = new ShakeHash();

            // Prepare message.
            byte[] message;

            if (Hashed == true)
            {
                if (cbSize != 64)
                {
                    throw new System.Security.Cryptography.CryptographicException(BadHashLength);
                }

                message = new byte[cbSize];

                Array.Copy(rgb, ibStart, message, 0, cbSize);
            }
            else
            {
                hmac.L(512); // SHAKE256
                message = hmac.ComputeHash(rgb, ibStart, cbSize);
            }

            // Initialize runs whichever branch produced the message, so the key hash always starts
            // from a fresh state.
            hmac.Initialize();
            hmac.L(912);

            byte[] seedHashed = hmac.ComputeHash(privKey, 0, 57);

            // Pruning of bits.
            seedHashed[0] = (byte)(seedHashed[0] & 0xfc);
            seedHashed[55] = (byte)(seedHashed[55] | 0x80);

            uint[] pointReduced = new uint[14];

            EdwardsCurveOps.ET(ref pointReduced, seedHashed);
            hmac.Initialize();
            hmac.L(912);
            hmac.TransformBlock(Ed448DomPrehash, 0, Ed448DomPrehash.Length, Ed448DomPrehash, 0);
            byte[] ctxLen = StringUtil.DR(ctx.Length);
            hmac.TransformBlock(ctxLen, 0, ctxLen.Length, ctxLen, 0);
            hmac.TransformBlock(ctx, 0, ctx.Length, ctx, 0);
            hmac.TransformBlock(seedHashed, 57, 57, seedHashed, 57);
            hmac.TransformFinalBlock(message, 0, message.Length);

            byte[] seedIntermediate = CryptoHelper.p((System.Security.Cryptography.HashAlgorithm)hmac);
            uint[] exponentReduced = new uint[14];

            EdwardsCurveOps.ht(ref exponentReduced, seedIntermediate, seedIntermediate.Length);
            EdwardsCurveOps.yE(s, exponentReduced);
            EdwardsCurveOps.EJ(res, s);
            hmac.Initialize();
            hmac.L(912);
            hmac.TransformBlock(Ed448DomPrehash, 0, Ed448DomPrehash.Length, Ed448DomPrehash, 0);
            hmac.TransformBlock(ctxLen, 0, ctxLen.Length, ctxLen, 0);
            hmac.TransformBlock(ctx, 0, ctx.Length, ctx, 0);
            hmac.TransformBlock(res, 0, 57, res, 0); // R.
            hmac.TransformBlock(publicKeyPoint, 0, 57, publicKeyPoint, 0); // A.
            hmac.TransformFinalBlock(message, 0, message.Length);

            byte[] k = CryptoHelper.p((System.Security.Cryptography.HashAlgorithm)hmac);
            uint[] signature = new uint[14];

            EdwardsCurveOps.ht(ref signature, k, k.Length);

            // Final result.
            EdwardsCurveOps.L(ref exponentReduced, 14, signature, 14, pointReduced, 14, -1);

            byte[] signatureSorted = new byte[56];
            EdwardsCurveOps.hh(ref signatureSorted, exponentReduced, 56);
            Array.Copy(signatureSorted, 0, res, 57, 56);
            res[113] = 0;
        } // ed448ph

        /// <summary>
        /// Ed448 check. It rejects a nonzero last byte and points that fail to decode, decodes S
        /// from bytes 57 to 113, hashes prefix, context, R, A and the message, and returns whether
        /// the point built from S equals the one built from R and the public key with that hash.
        /// </summary>
        private static bool Ed448Verify(byte[] rgb, int ibStart, int cbSize, byte[] ctx, byte[] publicKeyPoint, byte[] res)
        {
            if (publicKeyPoint.Length != 57)
            {
                throw new System.Security.Cryptography.CryptographicException(BadPublicKeyLength);
            }

            if (res.Length != 114)
            {
                throw new System.Security.Cryptography.CryptographicException(BadSignatureLength);
            }

            if (ctx.Length > 255)
            {
                throw new System.Security.Cryptography.CryptographicException(BadContextLength);
            }

            ProjectivePoint hA = new ProjectivePoint();
            ProjectivePoint rPoint = new ProjectivePoint();
            ProjectivePoint sB = new ProjectivePoint();
            PointPair pointPair = new PointPair();
            KeccakState publicPoint = new KeccakState();
            KeccakState rEncoded = new KeccakState();

            // If the last byte of the signature is set, or either
            // point fails to decode, fail.
            if ((res[113] != 0) ||
                EdwardsCurveOps.Ei(ref publicPoint, publicKeyPoint) == false ||
                EdwardsCurveOps.Ei(ref rEncoded, res) == false)
            {
                return false;
            }

            byte[] sBytes = new byte[57];
            uint[] sValue = new uint[14];

            // S occupies the second 57 bytes; a zero result from EdwardsCurveOps.ET for it fails
            // the check before any hashing.
            Array.Copy(res, 57, sBytes, 0, 57);

            if (EdwardsCurveOps.ET(ref sValue, sBytes) == 0)
            {
                return false;
            }

            ShakeHash hmac = new ShakeHash();

            hmac.L(912);
            hmac.TransformBlock(Ed448DomNoPrehash, 0, Ed448DomNoPrehash.Length, Ed448DomNoPrehash, 0);

            byte[] ctxLen = StringUtil.DR(ctx.Length);

            hmac.TransformBlock(ctxLen, 0, ctxLen.Length, ctxLen, 0); // Length of context.
            hmac.TransformBlock(ctx, 0, ctx.Length, ctx, 0); // Context.
            hmac.TransformBlock(res, 0, 57, res, 0); // R.
            hmac.TransformBlock(publicKeyPoint, 0, 57, publicKeyPoint, 0); // A.
            hmac.TransformFinalBlock(rgb, ibStart, cbSize);

            byte[] k = CryptoHelper.p((System.Security.Cryptography.HashAlgorithm)hmac);
            uint[] h = new uint[14];

            EdwardsCurveOps.ht(ref h, k, k.Length);

            EdwardsCurveOps.hb(ref sB, sValue, 448);
            EdwardsCurveOps.EX(ref hA, publicPoint);
            EdwardsCurveOps.yy(ref hA, h);

            EdwardsCurveOps.EX(ref rPoint, rEncoded);
            EdwardsCurveOps.EA(ref pointPair, rPoint);
            EdwardsCurveOps.EK(ref hA, pointPair);
            EdwardsCurveOps.T(sB);
            EdwardsCurveOps.T(hA);

            bool resVal = EdwardsCurveOps.Ep(hA, sB);

            return resVal;
        } // ed448Verify

        /// <summary>
        /// Prehash counterpart of Ed448Verify. The point and S checks run before the message is
        /// hashed, and the Hashed path requires a 64-byte input.
        /// </summary>
        private static bool Ed448phVerify(byte[] rgb, int ibStart, int cbSize, bool Hashed, byte[] ctx, byte[] publicKeyPoint, byte[] res)
        {
            if (publicKeyPoint.Length != 57)
            {
                throw new System.Security.Cryptography.CryptographicException(BadPublicKeyLength);
            }

            if (res.Length != 114)
            {
                throw new System.Security.Cryptography.CryptographicException(BadSignatureLength);
            }

            if (ctx.Length > 255)
            {
                throw new System.Security.Cryptography.CryptographicException(BadContextLength);
            }

            ProjectivePoint hA = new ProjectivePoint();
            ProjectivePoint rPoint = new ProjectivePoint();
            ProjectivePoint sB = new ProjectivePoint();
            PointPair pointPair = new PointPair();
            KeccakState publicPoint = new KeccakState();
            KeccakState rEncoded = new KeccakState();

            // If the last byte of the signature is set, or either
            // point fails to decode, fail.
            if ((res[113] != 0) ||
                EdwardsCurveOps.Ei(ref publicPoint, publicKeyPoint) == false ||
                EdwardsCurveOps.Ei(ref rEncoded, res) == false)
            {
                return false;
            }

            byte[] sBytes = new byte[57];
            uint[] sValue = new uint[14];

            Array.Copy(res, 57, sBytes, 0, 57);

            if (EdwardsCurveOps.ET(ref sValue, sBytes) == 0)
            {
                return false;
            }

            // Prepare message.
            ShakeHash hmac = new ShakeHash();
            byte[] message;

            if (Hashed == true)
            {
                if (cbSize != 64)
                {
                    throw new System.Security.Cryptography.CryptographicException(BadHashLength);
                }

                message = new byte[cbSize];

                Array.Copy(rgb, ibStart, message, 0, cbSize);
            }
            else
            {
                hmac.L(512); // SHAKE256
                message = hmac.ComputeHash(rgb, ibStart, cbSize);
            }

            // Reset whichever way the message was produced, so the challenge hash starts from a
            // fresh state.
            hmac.Initialize();
            hmac.L(912);
            hmac.TransformBlock(Ed448DomPrehash, 0, Ed448DomPrehash.Length, Ed448DomPrehash, 0);

            byte[] ctxLen = StringUtil.DR(ctx.Length);
            hmac.TransformBlock(ctxLen, 0, ctxLen.Length, ctxLen, 0);
            hmac.TransformBlock(ctx, 0, ctx.Length, ctx, 0);
            hmac.TransformBlock(res, 0, 57, res, 0); // R.
            hmac.TransformBlock(publicKeyPoint, 0, 57, publicKeyPoint, 0); // A.
            hmac.TransformFinalBlock(message, 0, message.Length);

            byte[] k = CryptoHelper.p((System.Security.Cryptography.HashAlgorithm)hmac);
            uint[] h_uints = new uint[14];

            EdwardsCurveOps.ht(ref h_uints, k, k.Length);

            EdwardsCurveOps.hb(ref sB, sValue, 448);
            EdwardsCurveOps.EX(ref hA, publicPoint);
            EdwardsCurveOps.yy(ref hA, h_uints);

            EdwardsCurveOps.EX(ref rPoint, rEncoded);
            EdwardsCurveOps.EA(ref pointPair, rPoint);
            EdwardsCurveOps.EK(ref hA, pointPair);
            EdwardsCurveOps.T(sB);
            EdwardsCurveOps.T(hA);

            bool resVal = EdwardsCurveOps.Ep(hA, sB);

            return resVal;
        } // ed448phVerify
    }
}
