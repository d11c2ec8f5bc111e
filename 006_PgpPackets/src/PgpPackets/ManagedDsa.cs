using System;
using System.Security.Cryptography;
using System.IO;

namespace PgpPackets {
    /// <summary>
    /// DSA signer holding the domain parameters (P, Q, G) and the key pair (Y, X). When no G is
    /// set, ExportParameters generates a fresh key pair first.
    /// </summary>
    sealed class ManagedDsa : DsaBase {
        public ManagedDsa() : this(false) {
        }

        /// <summary>
        /// Prime modulus.
        /// </summary>
        private BigNumber primeP = null;

        /// <summary>
        /// Prime order of the subgroup.
        /// </summary>
        private BigNumber primeQ = null;

        /// <summary>
        /// Generator.
        /// </summary>
        private BigNumber generatorG = null;

        /// <summary>
        /// Public key.
        /// </summary>
        private BigNumber publicY = null;

        /// <summary>
        /// Private key.
        /// </summary>
        private BigNumber privateX = null;

        /// <summary>
        /// Only changes behaviour in ImportParameters, where it turns on the key-size check against
        /// LegalKeySizesValue.
        /// </summary>
        private bool publicOnly = false;

        /// <summary>
        /// Signature format.
        /// </summary>
        private int signatureFormat = 0;

        /// <summary>
        /// Values accepted by SetSignatureFormat. Any other value makes CreateSignature throw, but
        /// only after the signature has been computed.
        /// </summary>
        private const int FormatConcatenated = 0;
        private const int FormatAsn1 = 1;

        public ManagedDsa(bool fPublicOnly) {
            publicOnly = fPublicOnly;
            // Allowed sizes are 512 to 4096 bits in steps of 64. GenerateKeyPair uses 1024 unless
            // another size is set first.
            LegalKeySizesValue = new KeySizes[] { new KeySizes(512, 4096, 64) };
            KeySizeValue = 1024;
        }

        public void SetSignatureFormat(int s) {
            signatureFormat = s;
        }

        /// <summary>
        /// Needs both G and a private key. The width of r and s is the byte length of q, so a
        /// 160-bit q gives 20 bytes each.
        /// </summary>
        public override byte[] CreateSignature(byte[] hash) {
            if (hash == null)
                throw new System.ArgumentNullException("rgbHash");
            if (generatorG == null)
                throw new CryptographicException("DSA parameters not set.");
            if (privateX == null)
                throw new CryptographicException("Cannot sign without a private key.");
            int size = this.primeQ.a() / 8;

            BigNumber k; BigNumber r; BigNumber s; byte[] rBytes; byte[] sBytes;
            // Draws a new k until r and s both encode to exactly size bytes. A value with a
            // leading zero byte would come out shorter and break the fixed split of the
            // concatenated form.
            while (true) {
                // Step 1
                do {
                    // k is drawn again whenever it equals BigNumber.wp or is not below q.
                    byte[] random = CryptoHelper.n(size);
                    k = new BigNumber(1, random);
                } while (k.Equals(BigNumber.wp) || k.uh(this.primeQ) >= 0);
                BigNumber h = new BigNumber(1, TruncateHash(hash, this.primeQ.a()));
                // Step 2
                r = generatorG.K(k, primeP).w(this.primeQ);
                // Step 3
                BigNumber kInverse = k.C(this.primeQ);
                BigNumber sum = h.j(privateX.S(r));
                s = kInverse.S(sum).w(this.primeQ);
                rBytes = CryptoHelper.M(r);
                sBytes = CryptoHelper.M(s);
                if (rBytes.Length == size && sBytes.Length == size)
                    break;
            }
            byte[] sig = null;
            // Concatenated layout is r followed by s, both size bytes. A 20-byte q gives a 40-byte
            // signature.
            if (signatureFormat == FormatConcatenated) {
                sig = new byte[rBytes.Length + sBytes.Length];
                Array.Copy(rBytes, 0, sig, 0, rBytes.Length);
                Array.Copy(sBytes, 0, sig, rBytes.Length, sBytes.Length);
            } else if (signatureFormat == FormatAsn1) {
                sig = CryptoHelper.D(rBytes, sBytes);
            } else
                throw new CryptographicException("Unknown signature format");
            return sig;
        }

        ///<summary>
        ///Creates the DSA key pair.
        ///</summary>
        private void GenerateKeyPair() {
            // qBits stays 0 when KeySizeValue is outside 512..4096 or not a multiple of 64. The
            // ranges below are then built from that 0.
            int qBits = 0;
            Random random = new SecureRandom();
            if (KeySizeValue >= 512 && KeySizeValue <= 4096 && KeySizeValue % 64 == 0) {
                // Sizes under 2048 use a 160-bit q, for example 1024 gives 160. Sizes of 2048 and
                // above use a 256-bit q.
                qBits = KeySizeValue < 2048 ? 160 : 256;
            }
            BigNumber qMin = Two.P(qBits - 1);
            BigNumber qMax = Two.P(qBits).h(BigNumber.wq);
            BigNumber pMin = Two.P(KeySizeValue - 1);
            BigNumber pMax = Two.P(KeySizeValue).h(BigNumber.wq);
            // Find the primes q and p in their bit ranges
            do {
                primeQ = CryptoHelper.t(qMin, qMax, BigNumber.wp, BigNumber.wq, random);
                primeP = CryptoHelper.t(pMin, pMax, BigNumber.wq, primeQ, random);
            } while (primeP == null);
            // h starts at 2 and goes up by one until G is greater than 1. The search stops before
            // h reaches p - 1.
            BigNumber h = Two;
            BigNumber exponent = primeP.h(BigNumber.wq).q(primeQ);
            // Find a generator g = h^((p-1)/q) mod p that is greater than 1
            while (h.uh(primeP.h(BigNumber.wq)) < 0) {
                generatorG = h.K(exponent, primeP);
                if (generatorG.uh(BigNumber.wq) > 0) {
                    break;
                }
                h = h.j(BigNumber.wq);
            }
            // x is drawn again until it is above BigNumber.wp and below q.
            privateX = new BigNumber(qBits, random);
            while (privateX.uh(BigNumber.wp) <= 0 || privateX.uh(primeQ) >= 0) {
                privateX = new BigNumber(qBits, random);
            }
            publicY = generatorG.K(privateX, primeP);
        }

        ///<summary>
        /// Exports the key and the key parameters.
        ///</summary>
        public override DSAParameters ExportParameters(bool fIncludePrivateParams) {
            // Exporting with no parameters set generates a new key pair as a side effect.
            if (generatorG == null)
                GenerateKeyPair();
            DSAParameters result = new DSAParameters();
            result.P = CryptoHelper.M(primeP);
            result.Q = CryptoHelper.M(primeQ);
            result.G = CryptoHelper.M(generatorG);
            if (publicY != null)
                result.Y = CryptoHelper.M(publicY);
            if (fIncludePrivateParams)
                result.X = CryptoHelper.M(privateX);
            return result;
        }

        ///<summary>
        ///Imports the specified key and key parameters.
        ///</summary>
        public override void ImportParameters(DSAParameters parameters) {
            BigNumber p = null;
            BigNumber q = null;
            // P and Q must be present and non-zero and G must be present. At least one of Y or X
            // is required, so a private-only key can be imported.
            if (parameters.P == null || (p = new BigNumber(1, parameters.P)).x() == 0 ||
                parameters.Q == null || (q = new BigNumber(1, parameters.Q)).x() == 0 ||
                parameters.G == null ||
                (parameters.Y == null && parameters.X == null)) {
                throw new CryptographicException("Specified DSA parameters are invalid.");
            }
            // The legal-size check only runs for public-only instances. Other instances accept any
            // size of p.
            if (publicOnly && !CryptoHelper.g(LegalKeySizesValue, p.a())) {
                CryptoHelper.s(LegalKeySizesValue);
            }
            // The key size is taken from the bit length of p, not from the size list.
            KeySizeValue = p.a();
            primeP = p;
            primeQ = q;
            generatorG = new BigNumber(1, parameters.G);
            if (parameters.Y != null) {
                publicY = new BigNumber(1, parameters.Y);
            }
            if (parameters.X != null) {
                privateX = new BigNumber(1, parameters.X);
            }
        }

        /// <summary>
        /// Signs the given hash value after checking the name of its hash algorithm.
        /// </summary>
        public byte[] SignHashByName(byte[] hash, string hashAlgorithm) {
            if (hash == null)
                throw new System.ArgumentNullException("rgbHash");
            // Names are matched exactly and are case-sensitive, and a null name is rejected. The
            // hash length is not checked against the name.
            if (hashAlgorithm != null && 
                (hashAlgorithm.Equals("SHA1")     || hashAlgorithm.Equals("1.3.14.3.2.26")      ||
                 hashAlgorithm.Equals("SHA256")   || hashAlgorithm.Equals("2.16.840.1.101.3.4.2.1") ||
                 hashAlgorithm.Equals("SHA384")   || hashAlgorithm.Equals("2.16.840.1.101.3.4.2.2") ||
                 hashAlgorithm.Equals("SHA512")   || hashAlgorithm.Equals("2.16.840.1.101.3.4.2.3") ||
                 hashAlgorithm.Equals("SHA224")   || hashAlgorithm.Equals("2.16.840.1.101.3.4.2.4") ||
                 hashAlgorithm.Equals("RIPEMD160")))
            {
                return CreateSignature(hash);
            }
            throw new CryptographicException("DSA signatures require SHA1, SHA256, SHA384, SHA512, SHA224, or RIPEMD160.");
        }

        ///<summary>
        /// Verifies the signature of the given hash value after checking the name of its hash algorithm.
        ///</summary>
        public bool VerifyHashByName(byte[] hash, string hashAlgorithm, byte[] signature) {
            // Uses the same name list as SignHashByName, so both methods must be changed together.
            if (hash == null)
                throw new System.ArgumentNullException("rgbHash");
            if (hashAlgorithm != null &&
                (hashAlgorithm.Equals("SHA1")     || hashAlgorithm.Equals("1.3.14.3.2.26")        ||
                 hashAlgorithm.Equals("SHA256")   || hashAlgorithm.Equals("2.16.840.1.101.3.4.2.1") ||
                 hashAlgorithm.Equals("SHA384")   || hashAlgorithm.Equals("2.16.840.1.101.3.4.2.2") ||
                 hashAlgorithm.Equals("SHA512")   || hashAlgorithm.Equals("2.16.840.1.101.3.4.2.3") ||
                 hashAlgorithm.Equals("SHA224")   || hashAlgorithm.Equals("2.16.840.1.101.3.4.2.4") ||
                 hashAlgorithm.Equals("RIPEMD160")))
            {
                return VerifySignature(hash, signature);
            }
            throw new CryptographicException("DSA signatures require SHA1, SHA256, SHA384, SHA512, SHA224, or RIPEMD160.");
        }

        ///<summary>
        ///Verifies the specified signature data by comparing it to the signature computed for the specified hash value.
        ///</summary>
        public override bool VerifySignature(byte[] hash, byte[] signature) {
            if (hash == null)
                throw new System.ArgumentNullException("rgbHash");
            if (signature == null)
                throw new System.ArgumentNullException("rgbSignature");
            if (generatorG == null)
                throw new CryptographicException("DSA parameters not set.");
            int qLength = (this.primeQ.a() + 7) / 8;
            // The raw format needs at least qLength bytes for r plus at least one byte for s.
            if (signature.Length < qLength)
                return false;

            byte[] rBytes = null;
            byte[] sBytes = null;

            // DER layout assumed here: byte 1 is the total length, byte 3 is the length of r, and
            // r starts at byte 4. After r come one tag byte and the length of s.
            if (IsDerSignature(signature)) {
                int totalLength = ( signature[1] );
                int pos = 3;
                rBytes = new byte[ signature[pos++] ];
                Array.Copy(signature, pos, rBytes, 0, rBytes.Length);
                pos += rBytes.Length + 1;
                int sLength = signature[pos++];
                if (sLength <= 0) return false;
                sBytes = new byte[sLength];
                Array.Copy(signature, pos, sBytes, 0, sBytes.Length);
                // The sequence length must equal both integers plus their two tag bytes and two
                // length bytes.
                if (totalLength != sBytes.Length + rBytes.Length + 4) return false;
            }
            else {
                // The raw form is split using the byte length of q. A 20-byte q
                // with a 40-byte signature gives r and s of 20 bytes each.
                rBytes = new byte[qLength];
                Array.Copy(signature, 0, rBytes, 0, qLength);
                int sLength = signature.Length - qLength;
                if (sLength <= 0) return false;
                sBytes = new byte[sLength];
                Array.Copy(signature, qLength, sBytes, 0, signature.Length - qLength);
            }

            BigNumber r = new BigNumber(1, rBytes);
            BigNumber s = new BigNumber(1, sBytes);

            //Signature is checked by verifying that 0 < r < q and 0 < s < q
            if (BigNumber.wp.uh(r) >= 0 || this.primeQ.uh(r) <= 0)
                return false;
            if (BigNumber.wp.uh(s) >= 0 || this.primeQ.uh(s) <= 0)
                return false;
            BigNumber h = new BigNumber(1, TruncateHash(hash, this.primeQ.a()));
            BigNumber w = s.C(this.primeQ);
            BigNumber u1 = h.S(w).w(this.primeQ);
            BigNumber u2 = r.S(w).w(this.primeQ);
            BigNumber v1 = generatorG.K(u1, primeP);
            BigNumber v2 = publicY.K(u2, primeP);
            // v is reduced mod p and then mod q before it is compared with r.
            BigNumber v = v1.S(v2).w(primeP).w(this.primeQ);
            return v.Equals(r);
        }

        public override string KeyExchangeAlgorithm {
            get { return null; }
        }

        public override string SignatureAlgorithm {
            get { return "http://www.w3.org/2000/09/xmldsig#dsa-sha1"; }
        }

        ~ManagedDsa() {
            // Finalizer calls Dispose(false)
            Dispose(false);
        }

        // Dispose(bool disposing) executes in two distinct scenarios.
        // If disposing equals true, the method has been called directly
        // or indirectly by a user's code. Managed and unmanaged resources
        // can be disposed.
        // If disposing equals false, the method has been called by the
        // runtime from inside the finalizer and you should not reference
        // other objects. Only unmanaged resources can be disposed.
        protected override void Dispose(bool disposing) {
        }

        // Returns true if the signature looks like a DER SEQUENCE of two INTEGERs.
        private static bool IsDerSignature(byte[] data) {
            // Checks only the tags and that each length stays inside the array. It needs at least
            // 6 bytes.
            if (data == null || data.Length < 6)
                return false;
            int pos = 0;
            if (data[pos++] != 0x30)
                return false;
            if (pos + (data[pos++] & 0xff) > data.Length)
                return false;
            if (data[pos++] != 0x02)
                return false;
            // Skips the length byte and the body of the first INTEGER.
            pos += (data[pos] & 0xff) + 1;
            if (pos >= data.Length)
                return false;
            if (data[pos++] != 0x02)
                return false;
            return pos + (data[pos] & 0xff) < data.Length;
        }

        // Keeps the leftmost qBits bits of the hash when it is longer than q.
        private static byte[] TruncateHash(byte[] hash, int qBits) {
            if (hash.Length * 8 <= qBits)
                return hash;
            int len = (qBits + 7) / 8;
            byte[] t = new byte[len];
            Array.Copy(hash, 0, t, 0, len);
            int shift = len * 8 - qBits;
            if (shift > 0) {
                for (int i = len - 1; i >= 0; i--) {
                    int high = i > 0 ? (t[i - 1] << (8 - shift)) : 0;
                    t[i] = (byte)(((t[i] & 0xff) >> shift) | high);
                }
            }
            return t;
        }

        private static BigNumber Two = BigNumber.L(2L);

        // Random source backed by a cryptographic generator, used for key generation.
        private sealed class SecureRandom : Random {
            private readonly RandomNumberGenerator rng = RandomNumberGenerator.Create();

            protected override double Sample() {
                byte[] buffer = new byte[8];
                rng.GetBytes(buffer);
                // Keeps the top 53 bits of a random 64-bit value and divides by 2^53, giving a
                // double in [0, 1).
                return (BitConverter.ToUInt64(buffer, 0) >> 11) / (double)(1UL << 53);
            }

            public override int Next() {
                // Because Sample stays below 1, the result never reaches int.MaxValue.
                return (int)(Sample() * int.MaxValue);
            }

            public override int Next(int minValue, int maxValue) {
                // The span is computed as a long so that maxValue - minValue cannot overflow int.
                return minValue + (int)(Sample() * ((long)maxValue - minValue));
            }

            public override void NextBytes(byte[] buffer) {
                rng.GetBytes(buffer);
            }
        }
    }
}
