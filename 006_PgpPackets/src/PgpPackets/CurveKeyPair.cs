/*
 * Holds one elliptic-curve key of seven kinds, chosen by AlgorithmId 0–6 and mapped to and from
 * curve OIDs, and creates, derives, encodes, decodes and checks it. Prime-curve keys (ids 0–2)
 * keep their scalar in PublicKeyBytes and their public point in SignatureR and SignatureS. Those
 * keys are worked with FieldElement and CurvePointOps routines over the CurveData that
 * GetCurveParameters caches in Curve. Ids 3–6 keep raw byte strings in PrivateKey and PublicKey,
 * derived through BouncyCastle or EdwardsCurveOps. The type tests, sizes and derivations all
 * dispatch on AlgorithmId, so it must be set, directly or through SetCurveByOid, before the other
 * instance methods are used.
 */
using System;
using System.Security;
using System.Security.Cryptography;

namespace PgpPackets {
    sealed class CurveKeyPair {
        // ECC OIDs
        public static string P256Oid = "1.2.840.10045.3.1.7";
        public static string P384Oid = "1.3.132.0.34";
        public static string P521Oid = "1.3.132.0.35";
        /// <summary>
        /// AlgorithmIdFromOid and OidFromAlgorithmId read these fields at call time, and they pair
        /// the ids as 3 Ed25519, 4 Ed448, 5 X25519 and 6 X448, not in the order the fields are
        /// declared.
        /// </summary>
        public static string X25519Oid = "1.3.101.110";
        public static string X448Oid = "1.3.101.111";
        public static string Ed25519Oid = "1.3.101.112";
        public static string Ed448Oid = "1.3.101.113";

        /// <summary>
        /// Both base-point arrays are shared by every instance, are filled once by the static
        /// constructor and are passed to EdwardsCurveOps by the X25519 and X448 derivations.
        /// </summary>
        private static byte[] X25519BasePoint; // The u coordinate of the X25519 base point.
        private static byte[] X448BasePoint; // The u coordinate of the X448 base point.

        /// <summary>
        /// HasPrivateKey tests this field for every id outside 3–6, so CopyFrom with bKeys false
        /// leaves a prime-curve copy with no private key.
        /// </summary>
        public byte[] PublicKeyBytes = null; // The private scalar of a prime curve key.
        public byte[] SignatureR = null; // The X coordinate of the prime curve public point.
        public byte[] SignatureS = null; // The Y coordinate of the prime curve public point.
        public CurveData Curve = null; // The elliptical curve parameter specification.
        public byte[] PublicKey = null; // The public key of an Edwards or Montgomery curve key.
        public byte[] PrivateKey = null; // The private key of an Edwards or Montgomery curve key.
        /// <summary>
        /// Drives every Is* test, MapToCurveIndex, KeySizeFor and the OID mapping; a value outside
        /// 0–6 gets -1 from the index and size lookups and an empty string from the OID lookup.
        /// </summary>
        public int AlgorithmId = 0; // The key type: 0=P-256, 1=P-384, 2=P-521, 3=Ed25519, 4=Ed448, 5=X25519, 6=X448, -1=unknown.

        // CurveKeyPair: Empty constructor.
        public CurveKeyPair() {
        }
        // CopyFrom: Copy the key data given to this class.
        public void CopyFrom(CurveKeyPair source, bool bKeys) {
            this.AlgorithmId = source.AlgorithmId;
            // Curve is copied as a reference, so the copy and the source share one parameter
            // object until GetCurveParameters replaces it on either side.
            this.Curve = source.Curve;
            this.PublicKey = source.PublicKey != null ? StringUtil.o(source.PublicKey) : null;
            this.SignatureR = source.SignatureR != null ? StringUtil.o(source.SignatureR) : null;
            this.SignatureS = source.SignatureS != null ? StringUtil.o(source.SignatureS) : null;
            // Private material is taken only when bKeys is true, otherwise both fields become
            // null, so HasPrivateKey on the copy returns false for every key type while the public
            // coordinates or public key still carry over.
            if (bKeys && source.PublicKeyBytes != null)
                this.PublicKeyBytes = StringUtil.o(source.PublicKeyBytes);
            else
                this.PublicKeyBytes = null;
            if (bKeys && source.PrivateKey != null)
                this.PrivateKey = StringUtil.o(source.PrivateKey);
            else
                this.PrivateKey = null;
        }
        // MapToCurveIndex: Return the curve parameter index for the key type.
        public int MapToCurveIndex() {
            // Ids 3 and 5 share index 3 and ids 4 and 6 share index 4, so a 25519-family or
            // 448-family key gets the same CurveData whichever OID it came from; any other id,
            // including -1, yields -1.
            switch (AlgorithmId) {
            default: return -1;
            case 0: return 0;
            case 1: return 1;
            case 2: return 2;
            case 3: case 5: return 3;
            case 4: case 6: return 4;
            }
        }
        // HasPublicKey: Returns true if this class contains a public key.
        public bool HasPublicKey() {
            // Only ids 3–6 use PublicKey; every other id, including -1, falls to the prime-curve
            // rule and needs both coordinates present and non-empty.
            if (IsCurve25519Family() || IsCurve448Family())
                return (this.PublicKey != null && this.PublicKey.Length > 0);
            else
                return (this.SignatureR != null && this.SignatureS != null && this.SignatureR.Length > 0 && this.SignatureS.Length > 0);
        }
        // HasPrivateKey: Returns true if this class contains a private key.
        public bool HasPrivateKey() {
            // For ids outside 3–6 the private key is the scalar held in PublicKeyBytes.
            if (IsCurve25519Family() || IsCurve448Family())
                return (this.PrivateKey != null && this.PrivateKey.Length > 0);
            else
                return (this.PublicKeyBytes != null && this.PublicKeyBytes.Length > 0);
        }
        // GetCurveParameters: Get the curve parameters for the key type.
        public CurveData GetCurveParameters() {
            int dAlg = MapToCurveIndex();
            // The cached Curve is reused only while its H() value matches the current index; when
            // Curve is null or AlgorithmId has changed, CurveData.e supplies a new object that is
            // stored for later calls.
            if (this.Curve == null || this.Curve.H() != dAlg)
                this.Curve = CurveData.e(dAlg);
            return this.Curve;
        }
        // GetKeySize: Get number of bytes in each big-endian integer.
        public int GetKeySize() {
            return KeySizeFor(AlgorithmId);
        }
        // EncodeSignature: Encode the public point for exporting.
        public byte[] EncodeSignature(bool bEcPoint) {
            // Both coordinates are padded to curve.m() bytes and written back into SignatureR and
            // SignatureS before encoding, so a call changes the stored arrays; any exception,
            // including one from GetCurveParameters, reaches the caller as a PgpException.
            try {
                CurveData curve = this.GetCurveParameters();
                int size = curve.m();
                SignatureR = PadToLength(SignatureR, size);
                this.SignatureS = PadToLength(this.SignatureS, size);
                return CurveData.m(SignatureR, this.SignatureS, curve, bEcPoint, false);
            }
            catch (Exception ex) {
                throw new PgpException(ex);
            }
        }
        // SplitSignature: Decode a public point from its OCTET encoding.
        public void SplitSignature(byte[] publicKeyBlob) {
            // A null blob throws NullReferenceException here, before any parsing or wrapping.
            SplitSignatureAt(publicKeyBlob, 0, publicKeyBlob.Length);
        }
        // SplitSignatureAt: Decode a public point from the specified offset and length.
        public void SplitSignatureAt(byte[] publicKeyBlob, int offset, int length) {
            CurveData curve = this.GetCurveParameters();
            int size = curve.m();
            // The single-slot arrays start out holding size-byte buffers and are handed to
            // CurveData.R; the fields take whatever array sits in slot 0 once R returns.
            byte[][] xCoordinate = new byte[1][];
            byte[][] yCoordinate = new byte[1][];
            xCoordinate[0] = new byte[size];
            yCoordinate[0] = new byte[size];
            try {
                CurveData.R(publicKeyBlob, offset, length, curve, xCoordinate, yCoordinate);
                // The fields are assigned only after R returns without throwing, so a failed
                // decode leaves the previous coordinates in place.
                SignatureR = xCoordinate[0];
                this.SignatureS = yCoordinate[0];
            }
            catch (Exception e) {
                throw new PgpException(e);
            }
        }
        // SetCurveByOid: Set the key type from its OID.
        public void SetCurveByOid(string curveOid) {
            // An OID that matches none of the seven fields sets -1, which makes Verify return
            // false; a null OID throws from AlgorithmIdFromOid.
            this.AlgorithmId = AlgorithmIdFromOid(curveOid);
        }
        // GetCurveOid: Get the OID of the key type.
        public string GetCurveOid() {
            return OidFromAlgorithmId(this.AlgorithmId);
        }

        // DerivePublicKey: Compute the public key from the private key.
        public void DerivePublicKey() {
            // Nothing happens when there is no private key or a public key already exists, so an
            // existing public key is never recomputed here; Verify(true) is the method that
            // compares the two.
            if (!this.HasPrivateKey() || this.HasPublicKey())
                return;
            try {
                if (this.IsNistCurve())
                    ComputeNistPublicKey(this);
                else {
                    // Ids 3–6 get a fresh buffer of the key size: 32 bytes for ids 3 and 5, 57 for
                    // id 4 and 56 for id 6, and the Derive* helpers check that length before
                    // writing.
                    this.PublicKey = new byte[this.GetKeySize()];
                    if (this.IsX25519())
                        DeriveEd25519PublicKey(PrivateKey, this.PublicKey);
                    else if (IsX448())
                        DeriveEd448PublicKey(PrivateKey, this.PublicKey);
                    else if (IsEd25519())
                        DeriveX25519PublicKey(PrivateKey, this.PublicKey);
                    else if (IsEd448())
                        DeriveX448PublicKey(this.PrivateKey, this.PublicKey);
                }
            }
            catch (CryptographicException e) {
                // Only CryptographicException is wrapped, such as the length checks in the Derive*
                // helpers or the no-private-key check in ComputeNistPublicKey; other exception
                // types pass through unchanged.
                throw new PgpException(e);
            }
        }

        // IsEd25519: Returns true if key type is 5 (X25519 OID).
        public bool IsEd25519() { return this.AlgorithmId == 5; }
        // IsEd448: Returns true if key type is 6 (X448 OID).
        public bool IsEd448() { return this.AlgorithmId == 6; }
        // IsX448: Returns true if key type is 4 (Ed448 OID).
        public bool IsX448() { return this.AlgorithmId == 4; }
        // IsX25519: Returns true if key type is 3 (Ed25519 OID).
        public bool IsX25519() { return this.AlgorithmId == 3; }
        // IsXCurve: Returns true if key type is Ed25519 or Ed448.
        public bool IsXCurve() { return this.IsX25519() || this.IsX448(); }
        // IsCurve25519Family: Returns true if key type is Ed25519 or X25519.
        public bool IsCurve25519Family() { return this.AlgorithmId == 3 || this.AlgorithmId == 5; }
        // IsCurve448Family: Returns true if key type is Ed448 or X448.
        public bool IsCurve448Family() { return this.AlgorithmId == 4 || this.AlgorithmId == 6; }
        // IsNistCurve: Returns true if key type is P-256, P-384 or P-521.
        public bool IsNistCurve() { return this.AlgorithmId == 0 || this.AlgorithmId == 1 || this.AlgorithmId == 2; }

        // Verify: Verify the mathematical correctness of this keypair.
        public bool Verify(bool fullCheck) {
            // Only -1 is rejected up front; ids 3–6 go to the byte-string check and every other id
            // goes to the prime-curve check, and any exception ends in false.
            if (this.AlgorithmId == -1)
                return false;
            try {
                if (IsCurve25519Family() || IsCurve448Family())
                    return ValidateOctetKeyPair(this, fullCheck);
                else {
                    return ValidateNistKeyPair(this, fullCheck);
                }
            }
            catch (Exception) {
            }
            return false;
        }

        // PadToLength: Adds leading zeros to, or strips leading zeros from, the array to reach the given length.
        public static byte[] PadToLength(byte[] data, int length) {
            // A null array, or one already at the target length, is returned as the same object
            // rather than a new one.
            if (data == null || data.Length == length)
                return data;
            // The loop runs until D() plus the data length reaches the target, so a 31-byte input
            // with a target of 32 calls r(0) once before o(data).
            if (data.Length < length) {
                ByteBuffer buffer = new ByteBuffer();
                while (buffer.D() + data.Length < length) {
                    buffer.r(0);
                }
                buffer.o(data);
                return buffer.t();
            }
            // The loop continues only while the array is longer than requested and starts with a
            // zero byte, so an over-long array with a nonzero first byte comes back longer than
            // length.
            while (data.Length > 0 && data[0] == 0 && data.Length > length) {
                data = CryptoHelper.h(data);
            }
            return data;
        }

        // AlgorithmIdFromOid: Gets the key type that relates to the curve OID.
        public static int AlgorithmIdFromOid(string alg) {
            // Matching is ordinal string equality against the current field values; a null
            // argument throws NullReferenceException.
            if (alg.Equals(P256Oid))
                return 0;
            if (alg.Equals(P384Oid))
                return 1;
            if (alg.Equals(P521Oid))
                return 2;
            if (alg.Equals(Ed25519Oid))
                return 3;
            if (alg.Equals(Ed448Oid))
                return 4;
            if (alg.Equals(X25519Oid))
                return 5;
            if (alg.Equals(X448Oid))
                return 6;
            return -1;
        }

        // OidFromAlgorithmId: Gets the curve OID of the key type.
        public static string OidFromAlgorithmId(int algorithmId) {
            if (algorithmId == 0)
                return P256Oid;
            if (algorithmId == 1)
                return P384Oid;
            if (algorithmId == 2)
                return P521Oid;
            if (algorithmId == 3)
                return Ed25519Oid;
            if (algorithmId == 4)
                return Ed448Oid;
            if (algorithmId == 5)
                return X25519Oid;
            if (algorithmId == 6)
                return X448Oid;
            return "";
        }
        // KeySizeFor: Get number of bytes in each big-endian integer relating to the key type.
        public static int KeySizeFor(int algorithmId) {
            // Sizes round bits up to whole bytes: P-521 needs (521 + 7) >> 3 = 66 bytes, Ed448
            // uses 456 bits to get its 57-byte encoding, and X448 uses 448 bits for 56.
            if (algorithmId == 0) // secp256r1
                return 256 >> 3;
            if (algorithmId == 1) // secp384r1
                return 384 >> 3;
            if (algorithmId == 2) // secp521r1
                return (521 + 7) >> 3;
            if (algorithmId == 3) // ed25519
                return 256 >> 3;
            if (algorithmId == 4) // ed448
                return 456 >> 3;
            if (algorithmId == 5) // x25519
                return 256 >> 3;
            if (algorithmId == 6) // x448
                return 448 >> 3;
            return -1;
        }

        // CreateKeyPair: Generate a new keypair containing a private key.
        public static CurveKeyPair CreateKeyPair(int algorithmId) {
            // Ids 0–2 take the prime-curve path; every other value, valid or not, goes to
            // GenerateOctetKeyPair.
            if (algorithmId == 0 || algorithmId == 1 || algorithmId == 2) {
                return GenerateNistKeyPair(algorithmId);
            } else {
                return GenerateOctetKeyPair(algorithmId);
            }
        }

        // GenerateNistKeyPair: Generate a prime curve key pair.
        private static CurveKeyPair GenerateNistKeyPair(int algorithmId) {
            CurveKeyPair key = new CurveKeyPair();
            key.AlgorithmId = algorithmId;
            // Fetching the parameters here also stores them in key.Curve for later calls.
            CurveData curve = key.GetCurveParameters();

            FieldElement baseX = new FieldElement();
            FieldElement baseY = new FieldElement();
            FieldElement curveA = new FieldElement();
            FieldElement curveB = new FieldElement();
            FieldElement order = new FieldElement();
            FieldElement modulus = new FieldElement();
            FieldElement scalar = new FieldElement();
            FieldElement pointX = new FieldElement();
            FieldElement pointY = new FieldElement();
            FieldElement random = new FieldElement();
            // Modulus and order are read straight from the curve byte arrays with FieldElement.M,
            // while the base point and both coefficients go through CurveData.M together with the
            // modulus.
            FieldElement.M(curve.ix, 0, curve.ix.Length, modulus);
            FieldElement.M(curve.iz, 0, curve.iz.Length, order);

            CurveData.M(curve.iy, modulus, ref baseX);
            CurveData.M(curve.V, modulus, ref baseY);
            CurveData.M(curve.L, modulus, ref curveA);
            CurveData.M(curve.C, modulus, ref curveB);

            // A scalar is drawn from order.pj and reduced against the order, and the draw repeats
            // for as long as FieldElement.x reports true for the result.
            do {
                FieldElement.r(random, order.pj);
                FieldElement.M(random, order, ref scalar);
            }
            while (FieldElement.x(scalar));

            // The scalar length comes from CurveData.x of the order, rounded up to whole bytes by
            // (+7) >> 3; a result of 521 gives 66.
            int scalarLength = ((CurveData.x(curve.iz) + 7) >> 3);
            int coordinateLength;
            // curve.i selects between two point-multiplication routines and two coordinate
            // lengths; any other value throws before the key fields are filled, so no half-built
            // key is returned.
            if (curve.i == 24577)
            {
                coordinateLength = (CurveData.x(curve.ix) + 7) >> 3;

                CurvePointOps.s(baseX, baseY, modulus, curveA, scalar, curve.u, ref pointX, ref pointY);
            }
            else if (curve.i == 24578)
            {
                // This branch rounds one bit less than the one above: if CurveData.x returns 521,
                // the first branch gives (521 + 7) >> 3 = 66 bytes and this one (521 + 6) >> 3 =
                // 65.
                coordinateLength = (CurveData.x(curve.ix) + 7 - 1) >> 3;

                CurvePointOps.G(baseX, baseY, curveA, curveB, modulus, scalar, curve.u, ref pointX, ref pointY);
            }
            else
            {
                throw new CryptographicException("Unsupported field");
            }

            // The scalar goes into PublicKeyBytes and the computed point into SignatureR and
            // SignatureS, the same slots that ComputeNistPublicKey and ValidateNistKeyPair read.
            key.PublicKeyBytes = CurvePointOps.e(scalar, scalarLength);
            key.SignatureR = CurvePointOps.e(pointX, coordinateLength);
            key.SignatureS = CurvePointOps.e(pointY, coordinateLength);
            return key;
        }
        // GenerateOctetKeyPair: Generate an Edwards or Montgomery curve key pair.
        private static CurveKeyPair GenerateOctetKeyPair(int algorithmId) {
            CurveKeyPair key = new CurveKeyPair();
            key.AlgorithmId = algorithmId;
            int bytes = key.GetKeySize();
            key.PrivateKey = new byte[bytes];
            key.PublicKey = new byte[bytes];
            // The private bytes are filled by CryptoHelper.k before any clamping.
            CryptoHelper.k(key.PrivateKey);

            // Clamping applies only to ids 5 and 6, the Montgomery OIDs; ids 3 and 4 keep their
            // bytes unchanged as the RFC 8032 private seed.
            if (key.IsEd25519()) // x25519 clamping
            {
                // Clearing the low three bits makes the scalar a multiple of 8, and the next two
                // lines set bit 6 and clear bit 7 of the last byte, so bit 254 becomes the highest
                // set bit of the little-endian scalar.
                key.PrivateKey[0] &= 0xf8;
                key.PrivateKey[31] |= 0x40;
                key.PrivateKey[31] &= 0x7f;
            }
            else if (key.IsEd448()) // x448 clamping
            {
                // For X448 the low two bits are cleared, making the scalar a multiple of 4, and
                // the top bit of byte 55, the last byte, is set.
                key.PrivateKey[0] &= 0xfc;
                key.PrivateKey[55] |= 0x80;
            }
            // The derivation uses the same id-to-helper mapping as DerivePublicKey, so a freshly
            // generated key and one derived later from the same private key go through the same
            // helper.
            if (key.IsX25519())
            {
                DeriveEd25519PublicKey(key.PrivateKey, key.PublicKey);
            }
            else if (key.IsX448())
            {
                DeriveEd448PublicKey(key.PrivateKey, key.PublicKey);
            }
            else if (key.IsEd25519())
            {
                DeriveX25519PublicKey(key.PrivateKey, key.PublicKey);
            }
            else if (key.IsEd448())
            {
                DeriveX448PublicKey(key.PrivateKey, key.PublicKey);
            }
            else
            {
                throw new PgpException("Not supported algorithm.");
            }
            return key;
        }

        // ValidateNistKeyPair: Check that a prime curve key pair is a valid key pair.
        private static bool ValidateNistKeyPair(CurveKeyPair key, bool fullCheck) {
            // Absent and empty arrays both count as length 0, and these three lengths drive the
            // case split below.
            int xLength = key.SignatureR == null ? 0 : key.SignatureR.Length;
            int yLength = key.SignatureS == null ? 0 : key.SignatureS.Length;
            int scalarLength = key.PublicKeyBytes == null ? 0 : key.PublicKeyBytes.Length;
            // There are four possible cases:
            //  1. public + private
            //  2. public
            //  3. private
            //  4. invalid
            if (scalarLength == 0 && (xLength == 0 || yLength == 0))
                return false;
            // Without fullCheck only presence is tested, so a scalar with no coordinates, or any
            // byte values at all, passes.
            if (!fullCheck)
                return true;

            bool valid = false;
            CurveData curve = key.GetCurveParameters();

            FieldElement curveA = new FieldElement();
            FieldElement curveB = new FieldElement();
            FieldElement modulus = new FieldElement();
            FieldElement baseX = new FieldElement();
            FieldElement baseY = new FieldElement();
            FieldElement resultX = new FieldElement();
            FieldElement resultY = new FieldElement();
            FieldElement order = new FieldElement();
            FieldElement scalar = new FieldElement();
            FieldElement pointX = new FieldElement();
            FieldElement pointY = new FieldElement();
            try {
                FieldElement.M(curve.ix, 0, curve.ix.Length, modulus);
                FieldElement.M(curve.iz, 0, curve.iz.Length, order);

                CurveData.M(curve.L, modulus, ref curveA);
                CurveData.M(curve.C, modulus, ref curveB);
                CurveData.M(curve.iy, modulus, ref baseX);
                CurveData.M(curve.V, modulus, ref baseY);
                // Coordinates and scalar are loaded only when present; absent ones stay as fresh
                // FieldElement objects, and the checks below skip them.
                if (xLength > 0) {
                    CurveData.M(key.SignatureR, modulus, ref pointX);
                }
                if (yLength > 0) {
                    CurveData.M(key.SignatureS, modulus, ref pointY);
                }
                if (scalarLength > 0) {
                    FieldElement.M(key.PublicKeyBytes, 0, key.PublicKeyBytes.Length, scalar);
                }

                // Point checks run only when both coordinates exist: first both must compare as -1
                // against the modulus, then the on-curve routine chosen by curve.i must accept
                // them.
                if (xLength > 0 && yLength > 0) {
                    if (curve.i == 24577) {
                        valid = CurvePointOps.A(pointX, modulus, modulus) == -1 && CurvePointOps.A(pointY, modulus, modulus) == -1;
                    } else {
                        valid = CurvePointOps.H(pointX, modulus, modulus) == -1 && CurvePointOps.H(pointY, modulus, modulus) == -1;
                    }
                    if (!valid) {
                        return false;
                    }
                    if (curve.i == 24577) {
                        valid = CurvePointOps.k(pointX, pointY, curveA, curveB, modulus, curve.u);
                    } else {
                        valid = CurvePointOps.S(pointX, pointY, curveA, curveB, modulus, curve.u);
                    }
                    if (!valid) {
                        return false;
                    }
                }

                // With a scalar present, FieldElement.H(order, scalar) must hold; if both
                // coordinates are also present, the point is recomputed from the base point and
                // each recomputed coordinate must compare as 0 with the stored one.
                if (scalarLength > 0) {
                    valid = FieldElement.H(order, scalar);
                    if (!valid) {
                        return false;
                    }

                    if (xLength > 0 && yLength > 0) {
                        if (curve.i == 24577) {
                            CurvePointOps.s(baseX, baseY, modulus, curveA, scalar, curve.u, ref resultX, ref resultY);
                            valid = CurvePointOps.A(pointX, resultX, modulus) == 0 && CurvePointOps.A(pointY, resultY, modulus) == 0;
                        }
                        else {
                            CurvePointOps.G(baseX, baseY, curveA, curveB, modulus, scalar, curve.u, ref resultX, ref resultY);
                            valid = CurvePointOps.H(pointX, resultX, modulus) == 0 && CurvePointOps.H(pointY, resultY, modulus) == 0;
                        }
                    }
                }
            }
            catch (Exception) {
                // Any exception from parsing or arithmetic turns into false instead of
                // propagating.
                valid = false;
            }
            return valid;
        }

        // ValidateOctetKeyPair: Check that an Edwards or Montgomery curve key pair is a valid key pair.
        private static bool ValidateOctetKeyPair(CurveKeyPair key, bool fullCheck) {
            bool isValid = true;
            byte[] A = key.PublicKey;
            byte[] ks = key.PrivateKey;
            // Null and empty arrays both count as absent; with neither half present the pair is
            // invalid.
            bool hasA = A != null && A.Length > 0;
            bool hasK = ks != null && ks.Length > 0;
            if (!hasA && !hasK)
                return false;

            // Each present half must be exactly the key size: for id 3 a 31-byte public key fails,
            // while a missing private key is simply not checked.
            int s = key.GetKeySize();
            if (hasA)
                isValid = (A.Length == s);
            if (hasK)
                isValid = (isValid && (ks.Length == s));

            try {
                // The public key is recomputed and compared only when fullCheck is set and both
                // halves passed the length test; a lone half is accepted on length alone.
                if (isValid && fullCheck && hasA && hasK) {
                    byte[] A2 = new byte[key.GetKeySize()];
                    if (key.IsX25519())
                    {
                        DeriveEd25519PublicKey(ks, A2);
                    }
                    else if (key.IsX448())
                    {
                        DeriveEd448PublicKey(ks, A2);
                    }
                    else if (key.IsEd25519())
                    {
                        DeriveX25519PublicKey(ks, A2);
                    }
                    else if (key.IsEd448())
                    {
                        DeriveX448PublicKey(ks, A2);
                    }
                    else
                    {
                        return false;
                    }

                    // The result of StringUtil.a on the stored and recomputed public keys becomes
                    // the answer.
                    isValid = StringUtil.a(key.PublicKey, A2);
                }
            }
            catch (Exception) {
                isValid = false;
            }
            return isValid;
        }

        // ComputeNistPublicKey: Generate the public point for a prime curve private key.
        private static void ComputeNistPublicKey(CurveKeyPair key) {
            // The scalar is PublicKeyBytes, so a prime-curve key holding only coordinates stops
            // here with a CryptographicException.
            if (!key.HasPrivateKey())
                throw new CryptographicException("No private key.");
            CurveData curve = key.GetCurveParameters();
            FieldElement curveA = new FieldElement();
            FieldElement curveB = new FieldElement();
            FieldElement scalar = new FieldElement();
            FieldElement modulus = new FieldElement();
            FieldElement baseX = new FieldElement();
            FieldElement baseY = new FieldElement();
            FieldElement pointX = new FieldElement();
            FieldElement pointY = new FieldElement();
            FieldElement.M(curve.ix, 0, curve.ix.Length, modulus);
            CurveData.M(curve.L, modulus, ref curveA);
            CurveData.M(curve.C, modulus, ref curveB);
            CurveData.M(curve.iy, modulus, ref baseX);
            CurveData.M(curve.V, modulus, ref baseY);
            FieldElement.M(key.PublicKeyBytes, 0, key.PublicKeyBytes.Length, scalar);

            // Lengths follow the same two curve.i rules as key generation, but any value other
            // than 24577 takes the second routine instead of throwing.
            int length;
            if (curve.i == 24577)
            {
                length = (CurveData.x(curve.ix) + 7) >> 3;
                CurvePointOps.s(baseX, baseY, modulus, curveA, scalar, curve.u, ref pointX, ref pointY);
            }
            else
            {
                length = (CurveData.x(curve.ix) + 7 - 1) >> 3;
                CurvePointOps.G(baseX, baseY, curveA, curveB, modulus, scalar, curve.u, ref pointX, ref pointY);
            }

            // Only the coordinates are written; PublicKeyBytes keeps the input scalar.
            key.SignatureR = CurvePointOps.e(pointX, length);
            key.SignatureS = CurvePointOps.e(pointY, length);
        }

        // DeriveEd448PublicKey: Derive an Ed448 public key from its private key.
        private static void DeriveEd448PublicKey(byte[] privateKey, byte[] publicKey) {
            // Both arrays must be 57 bytes, so a buffer sized by KeySizeFor(4) fits, and a wrong
            // length fails before BouncyCastle is called.
            if (privateKey.Length != 57 || publicKey.Length != 57)
                throw new CryptographicException("Bad key parameter length");
            Org.BouncyCastle.Math.EC.Rfc8032.Ed448.GeneratePublicKey(privateKey, 0, publicKey, 0);
        }
        private static void DeriveEd25519PublicKey(byte[] privateKey, byte[] publicKey) {
            // Both arrays must be 32 bytes; the private key is used as the RFC 8032 seed with no
            // clamping applied by this class.
            if (privateKey.Length != 32 || publicKey.Length != 32)
                throw new CryptographicException("Bad key parameter length");
            Org.BouncyCastle.Math.EC.Rfc8032.Ed25519.GeneratePublicKey(privateKey, 0, publicKey, 0);
        }
        // DeriveX25519PublicKey: Derive an X25519 public key from its private key.
        private static void DeriveX25519PublicKey(byte[] privateKey, byte[] publicKey) {
            // Only the output length is checked here; the private key is passed through together
            // with the 32-byte base u-coordinate set up by the static constructor.
            if (publicKey.Length != 32)
                throw new CryptographicException("Bad key parameter length");
            EdwardsCurveOps.v(privateKey, X25519BasePoint, publicKey);
        }
        // DeriveX448PublicKey: Derive an X448 public key from its private key.
        private static void DeriveX448PublicKey(byte[] privateKey, byte[] publicKey) {
            // The output must be 56 bytes; X448BasePoint supplies the base u-coordinate.
            if (publicKey.Length != 56)
                throw new CryptographicException("Bad key parameter length");
            EdwardsCurveOps.p(privateKey, X448BasePoint, publicKey);
        }

        /// <summary>
        /// Each base point is a little-endian u-coordinate: byte 0 holds the value and the rest
        /// stay zero, giving u = 9 in 32 bytes for X25519 and u = 5 in 56 bytes for X448.
        /// </summary>
        static CurveKeyPair() {
            X25519BasePoint = new byte[32];
            X25519BasePoint[0] = 9;
            X448BasePoint = new byte[56];
            X448BasePoint[0] = 5;
        }
    }
}
