/*
 * Reads, writes and protects the secret portion of an OpenPGP secret-key packet, layered on the
 * public-key fields inherited from PublicKeyPacket. When a packet is parsed, OnComplete splits the
 * body into the S2K header and the raw secretData bytes. DecryptSecretData later turns those bytes
 * into per-algorithm MPI buffers, and EncryptSecretData or EncryptV3SecretData turns the buffers
 * back into secretData, which WriteBody emits after the header. SetPublicKey and
 * ExtractKeyParameters convert between the buffers and key parameter objects, and
 * ExtractKeyParameters decrypts first when no key material is loaded. Version 3 packets take a
 * separate RSA-only path in both directions.
 */
using System;
using System.Text;
using System.Security.Cryptography;

namespace PgpPackets
{
    /// <summary>
    /// The algorithm id returned by StartBody() picks which buffers carry key material: privateD,
    /// primeP, primeQ and inverseU for ids 1–3, privateX for 16 and 17, and privateScalar for 18,
    /// 19 and 22. Each public getter calls Complete() before reading its field. Each setter that
    /// changes a serialized value then calls ((PgpPacketBase)this).StartBody().
    /// </summary>
    internal class SecretKeyPacket : PublicKeyPacket
    {
        /// <summary>
        /// S2K usage byte. A value of 0 means secretData is not encrypted, and 254 or 255 mean an
        /// algorithm byte and an S2K specifier follow it. Any other value is itself the symmetric
        /// algorithm id, as handled in OnComplete and WriteBody. A new packet starts at 254.
        /// </summary>
        private int s2kUsage = 254;
        /// <summary>
        /// Symmetric algorithm id that ArmorUtil.K turns into a cipher. It starts at 3 and is
        /// parsed back as 0 for an unencrypted packet.
        /// </summary>
        private int symmetricAlgorithm = 3;
        /// <summary>
        /// Position in the body where the secret portion begins, just after the public fields. Both
        /// WriteBody and OnComplete set it, and GetBodyLength returns it.
        /// </summary>
        private int secretDataOffset;
        private S2KSpecifier s2kSpecifier = new S2KSpecifier();
        /// <summary>
        /// Secret portion exactly as stored after the S2K header, whether parsed or last produced
        /// by an encrypt method. Only the decrypt methods turn it back into the MPI buffers.
        /// </summary>
        private ByteBuffer2 secretData = new ByteBuffer2();
        /// <summary>
        /// RSA d. It stays unfilled until a decrypt method, SetPrivateD or SetPublicKey stores a
        /// value.
        /// </summary>
        private ByteBuffer2 privateD = new ByteBuffer2();
        /// <summary>
        /// RSA u, written after p and q. SetPublicKey derives it from primeP and primeQ through
        /// ComputeInverse.
        /// </summary>
        private ByteBuffer2 inverseU = new ByteBuffer2();
        /// <summary>
        /// Single private MPI shared by algorithm ids 16 and 17.
        /// </summary>
        private ByteBuffer2 privateX = new ByteBuffer2();
        /// <summary>
        /// Single private MPI shared by algorithm ids 18, 19 and 22.
        /// </summary>
        private ByteBuffer2 privateScalar = new ByteBuffer2();

        /// <summary>
        /// Tag 5 marks an OpenPGP secret-key packet. SecretSubkeyPacket reuses all of this logic
        /// with tag 7.
        /// </summary>
        public SecretKeyPacket()
        {
            ((PgpPacketBase)this).SetTag(5);
        }

        /// <summary>
        /// Despite its name, returns s2kUsage. The encrypt, decrypt and ToString paths use it to
        /// choose key derivation and trailer handling.
        /// </summary>
        public int Reset()
        {
            Complete();
            return s2kUsage;
        }

        /// <summary>
        /// StartBody is called only when the usage actually changes, so setting the current value
        /// again is a no-op.
        /// </summary>
        public void SetS2kUsage(int d)
        {
            if (s2kUsage != d)
            {
                s2kUsage = d;
                ((PgpPacketBase)this).StartBody();
            }
        }

        /// <summary>
        /// Despite its name, returns symmetricAlgorithm. That value is passed to ArmorUtil.K,
        /// GetSymmetricKeySize and GetSymmetricAlgorithmName.
        /// </summary>
        public int IsCritical()
        {
            Complete();
            return symmetricAlgorithm;
        }

        /// <summary>
        /// Despite its name, sets symmetricAlgorithm. It follows the same change-only rule as
        /// SetS2kUsage.
        /// </summary>
        public void SetCurveId(int d)
        {
            if (symmetricAlgorithm != d)
            {
                symmetricAlgorithm = d;
                ((PgpPacketBase)this).StartBody();
            }
        }

        /// <summary>
        /// Despite its name, returns the S2K specifier. Its DeriveKey turns the passphrase into the
        /// cipher key when usage is 254 or 255.
        /// </summary>
        public S2KSpecifier GetCreationTime()
        {
            Complete();
            return s2kSpecifier;
        }

        public byte[] GetPrivateD()
        {
            Complete();
            return privateD.m();
        }

        /// <summary>
        /// Returns privateD.C(). Callers treat a positive result as d being loaded and pass it as
        /// the count that goes with GetPrivateD().
        /// </summary>
        public int IsReady()
        {
            Complete();
            return privateD.C();
        }

        /// <summary>
        /// Stores d with count p through privateD.X. SetPublicKey passes the array's full Length.
        /// </summary>
        public void SetPrivateD(byte[] d , int p)
        {
            privateD.X(d, p);
            ((PgpPacketBase)this).StartBody();
        }

        public byte[] GetInverseU()
        {
            Complete();
            return inverseU.m();
        }

        /// <summary>
        /// Returns inverseU.C(), which plays the same role for u that IsReady plays for d.
        /// </summary>
        public int GetBytes()
        {
            Complete();
            return inverseU.C();
        }

        public void SetInverseU(byte[] d, int p)
        {
            inverseU.X(d, p);
            ((PgpPacketBase)this).StartBody();
        }

        /// <summary>
        /// Despite its name, returns the privateX bytes used by algorithm ids 16 and 17.
        /// </summary>
        public byte[] GetLength()
        {
            Complete();
            return privateX.m();
        }

        /// <summary>
        /// Returns privateX.C(). A positive value means x is loaded.
        /// </summary>
        public int HasMoreBytes()
        {
            Complete();
            return privateX.C();
        }

        public void SetPrivateX(byte[] d, int p)
        {
            privateX.X(d, p);
            ((PgpPacketBase)this).StartBody();
        }

        /// <summary>
        /// Despite its name, returns the privateScalar bytes used by algorithm ids 18, 19 and 22.
        /// </summary>
        public byte[] GetExponent()
        {
            Complete();
            return privateScalar.m();
        }

        public int GetPrivateScalarLength()
        {
            Complete();
            return privateScalar.C();
        }

        public void SetPrivateScalar(byte[] d, int p)
        {
            privateScalar.X(d, p);
            ((PgpPacketBase)this).StartBody();
        }

        /// <summary>
        /// Returns secretDataOffset, the position recorded after the public fields, rather than the
        /// length of the whole body.
        /// </summary>
        public override int GetBodyLength()
        {
            base.GetBytes();
            Complete();
            return secretDataOffset;
        }

        /// <summary>
        /// True when decoded material exists. RSA needs both d and u, while x alone or the scalar
        /// alone is enough. A false result means secretData still has to be decrypted.
        /// </summary>
        public bool MarkBodyReady()
        {
            return ((IsReady() > 0 && GetBytes() > 0) || HasMoreBytes() > 0 || GetPrivateScalarLength() > 0);
        }

        /// <summary>
        /// Takes the inherited public parameters, casts them to RSAParameters, DSAParameters,
        /// ElGamalParameters or CurveKeyPair by algorithm id, and adds the private part. The
        /// passphrase d is used only when nothing is loaded yet. A failed decryption surfaces as
        /// PgpException 122.
        /// </summary>
        public object ExtractKeyParameters(string d)
        {
            object rp = GetPublicKey();
            RSAParameters rsaParams;
            DSAParameters dsaParams;
            ElGamalParameters gpParams;
            CurveKeyPair privParams;
            // Decrypting only when MarkBodyReady is false keeps values that are already loaded or
            // newly set from being overwritten by the stored secretData.
            if (!MarkBodyReady())
                DecryptSecretData(d);

            CheckVersion(base.GetLength());
            switch (StartBody())
            {
                case 1:
                case 2:
                case 3:
                    // For RSA ids 1–3 only D, P and Q are filled, and u is not copied into the
                    // parameters.
                    rsaParams = (RSAParameters)rp;
                    rsaParams.D = GetPrivateD();
                    rsaParams.P = this.GetPrimeP();
                    rsaParams.Q = GetPrimeQ();
                    return rsaParams;

                case 17:
                    dsaParams = (DSAParameters)rp;
                    dsaParams.X = GetLength();
                    return dsaParams;

                case 16:
                    gpParams = (ElGamalParameters)rp;
                    gpParams.b = GetLength();
                    return gpParams;

                case 18:
                    privParams = (CurveKeyPair)rp;
                    // For Ed25519 the scalar goes through StringUtil.o and then StringUtil.Ru, the
                    // same two calls SetPublicKey applies before storing it. Other curves under id
                    // 18 receive the scalar in PublicKeyBytes.
                    if (privParams.IsEd25519())
                    {
                        privParams.PrivateKey = StringUtil.o(GetExponent());
                        StringUtil.Ru(privParams.PrivateKey);
                    }
                    else
                        privParams.PublicKeyBytes = GetExponent();
                    return privParams;

                case 19:
                    privParams = (CurveKeyPair)rp;
                    privParams.PublicKeyBytes = GetExponent();
                    return privParams;

                case 22:
                    privParams = (CurveKeyPair)rp;
                    privParams.PrivateKey = GetExponent();
                    return privParams;
            }

            // Any id outside the switch ends here with error 109 naming the algorithm.
            ByteBuffer2 message = new ByteBuffer2();
            message.W("Unsupport public-key algorithms: ");
            message.L(ArmorUtil.GetPublicKeyAlgorithmName(StartBody()));
            throw new PgpException(109, message.r());
        }

        /// <summary>
        /// First lets the base store the public fields, then copies the private part and sets the
        /// algorithm id from the runtime type of d. Any other type throws 109, but only after
        /// base.SetPublicKey has already run.
        /// </summary>
        public override void SetPublicKey(object d)
        {
            base.SetPublicKey(d);

            if (d is System.Security.Cryptography.RSAParameters)
            {
                System.Security.Cryptography.RSAParameters params2 = (System.Security.Cryptography.RSAParameters)d;
                ByteBuffer2 data = new ByteBuffer2();

                SetPrivateD(params2.D, params2.D.Length);
                SetPrimeP(params2.P, params2.P.Length);
                SetPrimeQ(params2.Q, params2.Q.Length);

                // u is derived rather than taken from RSAParameters. ComputeInverse(primeP,
                // primeQ) writes into data, which is then stored through SetInverseU.
                ComputeInverse(primeP, primeQ, data);
                SetInverseU(data.m(), data.C());

                // RSA is recorded as id 1 even if the packet previously held 2 or 3.
                SetAlgorithm(1);
            }
            else if (d is System.Security.Cryptography.DSAParameters)
            {
                System.Security.Cryptography.DSAParameters params2 = (System.Security.Cryptography.DSAParameters)d;
                SetPrivateX(params2.X, params2.X.Length);
                SetAlgorithm(17);
            }
            else if (d is ElGamalParameters)
            {
                ElGamalParameters params2 = (ElGamalParameters)d;
                SetPrivateX(params2.b, params2.b.Length);
                SetAlgorithm(16);
            }
            else if (d is CurveKeyPair)
            {
                CurveKeyPair priv = (CurveKeyPair)d;

                // X-curve keys are stored unchanged under id 22. Ed25519 keys go under id 18 after
                // StringUtil.o and StringUtil.Ru. Remaining curves go under id 19, with
                // PublicKeyBytes stored as the scalar.
                if (priv.IsXCurve())
                {
                    SetPrivateScalar(priv.PrivateKey, priv.PrivateKey.Length);
                    SetAlgorithm(22);
                }
                else if (priv.IsEd25519())
                {
                    byte[] temp = StringUtil.o(priv.PrivateKey);
                    StringUtil.Ru(temp);
                    SetPrivateScalar(temp, temp.Length);
                    SetAlgorithm(18);
                }
                else
                {
                    SetPrivateScalar(priv.PublicKeyBytes, priv.PublicKeyBytes.Length);
                    SetAlgorithm(19);
                }
            }
            else
            {
                ByteBuffer2 message = new ByteBuffer2();
                message.W("Unsupport public-key algorithms: ");
                message.L(ArmorUtil.GetPublicKeyAlgorithmName(StartBody()));
                throw new PgpException(109, message.r());
            }
        }

        /// <summary>
        /// Rebuilds secretData from the loaded buffers under passphrase d, and throws 508 if
        /// MarkBodyReady shows nothing is loaded. Version 3 packets go to EncryptV3SecretData.
        /// Version 4 packets get their MPIs written, a trailer appended, and the whole thing
        /// encrypted unless usage is 0.
        /// </summary>
        public void EncryptSecretData(string d)
        {
            CheckVersion(base.GetLength());
            HashAlgorithm h;
            ByteBuffer2 plainData = new ByteBuffer2(), passphraseData, passphraseHashData;
            SymmetricAlgorithm alg;
            ByteBuffer2 IV, encrpted;
            ICryptoTransform crypt;

            if (!MarkBodyReady())
                throw new PgpException(508, "Have not decrypted, should not happen!");

            if (base.GetLength() == 3) // Version 3
            {
                // A version 3 packet cannot be written unprotected, so an empty passphrase throws
                // 122 unless usage is already 0.
                if (ArmorUtil.IsNullOrEmpty(d) && Reset() != 0)
                    throw new PgpException(122, ArmorUtil.GetErrorMessage(122));

                EncryptV3SecretData(d);
            }
            else
            {
                // An empty passphrase switches usage to 0, so the key is stored unencrypted. A
                // passphrase on a previously unencrypted key switches usage to 254. An existing
                // nonzero usage, such as 255 or an algorithm id, is kept.
                if (ArmorUtil.IsNullOrEmpty(d))
                {
                    SetS2kUsage(0);
                }
                else if (Reset() == 0)
                {
                    SetS2kUsage(254);
                }

                try
                {
                    switch (StartBody())
                    {
                        case 1:
                        case 2:
                        case 3:
                            PgpPacketBase.WriteMpiPadded(plainData, GetPrivateD(), IsReady());
                            // The third MPI must match the prime written first. When p < q, the
                            // stored u is written after p and q. Otherwise q goes first and
                            // ComputeInverse(primeQ, primeP) produces a new value. Example: with p
                            // = 11 and q = 7, the order is 7, 11, then the result of
                            // ComputeInverse(7, 11).
                            if (IsPrimePLessThanQ())
                            {
                                PgpPacketBase.WriteMpiPadded(plainData, GetPrimeP(), GetPrimePLength());
                                PgpPacketBase.WriteMpiPadded(plainData, GetPrimeQ(), GetPrimeQLength());
                                PgpPacketBase.WriteMpiPadded(plainData, GetInverseU(), GetBytes());
                            }
                            else
                            {
                                passphraseHashData = new ByteBuffer2();
                                PgpPacketBase.WriteMpiPadded(plainData, GetPrimeQ(), GetPrimeQLength());
                                PgpPacketBase.WriteMpiPadded(plainData, GetPrimeP(), GetPrimePLength());
                                ComputeInverse(primeQ, primeP, passphraseHashData);
                                PgpPacketBase.WriteMpiPadded(plainData, passphraseHashData.m(), passphraseHashData.C());
                            }
                            break;

                        case 16:
                        case 17:
                            PgpPacketBase.WriteMpiPadded(plainData, GetLength(), HasMoreBytes());
                            break;

                        case 22:
                        case 19:
                        case 18:
                            PgpPacketBase.WriteMpiPadded(plainData, GetExponent(), GetPrivateScalarLength());
                            break;

                        default:
                            ByteBuffer2 message = new ByteBuffer2();
                            message.W("Unsupport public-key algorithms: ");
                            message.L(ArmorUtil.GetPublicKeyAlgorithmName(StartBody()));
                            throw new PgpException(109, message.r());
                    }

                    // Usage 254 appends the ArmorUtil.o(2) digest, which DecryptSecretData later
                    // splits off as a 20-byte trailer. Every other usage appends the 2-byte value
                    // produced by ArmorUtil.v.
                    if (Reset() == 254)
                    {
                        h = ArmorUtil.o(2);
                        ArmorUtil.h(h, plainData.m(), plainData.C());
                        ArmorUtil.C(h, plainData);
                    }
                    else
                    {
                        ArmorUtil.v(plainData.m(), plainData.C(), plainData);
                    }

                    // The trailer is encrypted together with the MPIs, so decryption has to cut it
                    // off after decrypting.
                    if (Reset() != 0) // have passphrase to encrypt data
                    {
                        alg = ArmorUtil.K(IsCritical());

                        passphraseData = new ByteBuffer2();
                        // Usage 254 or 255 derives a key of GetSymmetricKeySize(IsCritical())
                        // through the S2K specifier. Any other nonzero usage hashes the EU-encoded
                        // passphrase with ArmorUtil.o(1), the same path DecryptSecretData takes.
                        if (Reset() == 254 || Reset() == 255)
                        {
                            GetCreationTime().DeriveKey(passphraseData, d, ArmorUtil.GetSymmetricKeySize(IsCritical()));
                        }
                        else
                        {
                            passphraseHashData = new ByteBuffer2();
                            ArmorUtil.EU(passphraseHashData, d);
                            h = ArmorUtil.o(1);
                            ArmorUtil.h(h, passphraseHashData.m(), passphraseHashData.C());
                            ArmorUtil.C(h, passphraseData);
                        }

                        ArmorUtil.n(alg, CipherMode.CFB);
                        ArmorUtil.q(alg, PaddingMode.None);
                        // The IV count is ArmorUtil.A(alg) / 8, so an A result of 128 gives 16
                        // bytes. The same count is read back from the front of secretData on
                        // decryption.
                        IV = new ByteBuffer2();
                        ArmorUtil.o(IV, ArmorUtil.A(alg) / 8);
                        crypt = alg.CreateEncryptor(passphraseData.m(), IV.m());
                        encrpted = new ByteBuffer2();
                        encrpted.e(crypt.TransformFinalBlock(plainData.m(), 0, plainData.C()));
                        // plainData is reused as the output buffer: IV followed by ciphertext
                        // replaces the plaintext before it is copied into secretData.
                        plainData.j();
                        plainData.k(IV.m(), IV.C());
                        plainData.k(encrpted.m(), encrpted.C());
                    }

                    // With usage 0 this stores the plain MPIs plus their 2-byte trailer directly.
                    secretData.X(plainData.m(), plainData.C());

                    ((PgpPacketBase)this).StartBody();
                }
                catch (Exception exp)
                {
                    // Every failure in this block, including the unsupported-algorithm error
                    // above, is rewrapped as error 123 carrying the inner message.
                    throw new PgpException(exp, 123, ArmorUtil.m(123, PgpException.b(exp)));
                }
            }
        }

        /// <summary>
        /// Validates the version and that secretData is present, and sends version 3 to
        /// DecryptV3SecretData. Otherwise it decrypts, strips and checks the trailer, then reads
        /// the MPIs into the buffers for the current algorithm. Any failure inside the try,
        /// including a trailer mismatch or a malformed MPI, is reported as 122.
        /// </summary>
        public void DecryptSecretData(string d)
        {
            CheckVersion(base.GetLength());

            if (secretData.C() <= 0)
                throw new PgpException(508, "No secret key data, should not happen!");

            if (ArmorUtil.IsNullOrEmpty(d) && Reset() != 0)
                throw new PgpException(122, ArmorUtil.GetErrorMessage(122));

            if (base.GetLength() == 3)
            {
                DecryptV3SecretData(d);
                return;
            }

            ByteBuffer2 secKeyData = new ByteBuffer2(), difference = new ByteBuffer2();
            try
            {
                // Unencrypted data ends in a 2-byte checksum. For example, 130 stored bytes give
                // 128 bytes of MPIs and a checksum starting at offset 128.
                if (Reset() == 0)
                {
                    // no compute required
                    secKeyData.X(secretData.m(), secretData.C() - 2);
                    difference.X(secretData.LA(secretData.C() - 2), 2);
                }
                else
                {
                    SymmetricAlgorithm alg = ArmorUtil.K(IsCritical());
                    ByteBuffer2 passphraseData = new ByteBuffer2();
                    if (Reset() == 254 || Reset() == 255)
                    {
                        GetCreationTime().DeriveKey(passphraseData, d, ArmorUtil.GetSymmetricKeySize(IsCritical()));
                    }
                    else
                    {
                        ByteBuffer2 passphraseHashData = new ByteBuffer2();
                        ArmorUtil.EU(passphraseHashData, d);
                        HashAlgorithm h = ArmorUtil.o(1);
                        ArmorUtil.h(h, passphraseHashData.m(), passphraseHashData.C());
                        ArmorUtil.C(h, passphraseData);
                    }

                    ArmorUtil.n(alg, CipherMode.CFB);
                    ArmorUtil.q(alg, PaddingMode.None);
                    // The first ArmorUtil.A(alg) / 8 bytes of secretData are the IV and the rest
                    // is ciphertext. If A returns 128 and 116 bytes are stored, 16 are IV and 100
                    // are decrypted.
                    ICryptoTransform crypt = alg.CreateDecryptor(passphraseData.m(), StringUtil.s(secretData.m(), 0, ArmorUtil.A(alg) / 8));
                    secKeyData.e(crypt.TransformFinalBlock(secretData.m(), ArmorUtil.A(alg) / 8, secretData.C() - ArmorUtil.A(alg) / 8));
                    // Usage 254 ends in a 20-byte trailer and other usages end in a 2-byte
                    // trailer. Continuing the example, 100 decrypted bytes leave 80 bytes of MPIs
                    // after the 20-byte trailer is removed.
                    difference.X(secKeyData.LA(secKeyData.C() - (Reset() == 254 ? 20 : 2)), Reset() == 254 ? 20 : 2);
                    secKeyData.LY(secKeyData.C() - difference.C());
                }

                // The trailer length chooses the check. A 2-byte trailer is compared with
                // ArmorUtil.v's value and a 20-byte trailer with the ArmorUtil.o(2) digest. A
                // mismatch throws 122.
                if (difference.C() == 2)
                {
                    ByteBuffer2 calcCheckSum = new ByteBuffer2();
                    ArmorUtil.v(secKeyData.m(), secKeyData.C(), calcCheckSum);
                    if (difference.e(calcCheckSum.m(), calcCheckSum.C()) == false)
                        throw new PgpException(122, ArmorUtil.GetErrorMessage(122));
                }
                else
                {
                    HashAlgorithm h = ArmorUtil.o(2);
                    ArmorUtil.h(h, secKeyData.m(), secKeyData.C());
                    ByteBuffer2 calcCheckSum = new ByteBuffer2();
                    ArmorUtil.C(h, calcCheckSum);
                    if (calcCheckSum.e(difference.m(), difference.C()) == false)
                        throw new PgpException(122, ArmorUtil.GetErrorMessage(122));
                }

                // The decrypted bytes are wrapped in a PgpPacketBase so ReadMpi can consume them
                // in sequence. For RSA the reads follow d, p, q, u, the order EncryptSecretData
                // writes.
                PgpPacketBase sDh = new PgpPacketBase();
                sDh.Append(secKeyData.m(), secKeyData.C());
                switch (StartBody())
                {
                    case 1:
                    case 2:
                    case 3:
                        privateD.j();
                        primeP.j();
                        primeQ.j();
                        inverseU.j();
                        sDh.ReadMpi(privateD);
                        sDh.ReadMpi(primeP);
                        sDh.ReadMpi(primeQ);
                        sDh.ReadMpi(inverseU);
                        break;

                    case 16:
                    case 17:
                        privateX.j();
                        sDh.ReadMpi(privateX);
                        break;

                    case 18:
                    case 19:
                    case 22:
                        privateScalar.j();
                        sDh.ReadMpi(privateScalar);
                        break;

                    default:
                        ByteBuffer2 message = new ByteBuffer2();
                        message.W("Unsupport public-key algorithms: ");
                        message.L(ArmorUtil.GetPublicKeyAlgorithmName(StartBody()));
                        throw new PgpException(109, message.r());
                }
            }
            catch (Exception exp)
            {
                throw new PgpException(exp, 122, ArmorUtil.GetErrorMessage(122));
            }
        }

        /// <summary>
        /// Version 3 RSA layout is a prefix, then the four MPIs each encrypted on its own, then a
        /// 2-byte checksum. The key is the EU-encoded passphrase hashed with ArmorUtil.o(1), and no
        /// S2K specifier is involved.
        /// </summary>
        private void DecryptV3SecretData(string d)
        {
            if (StartBody() != 1)
                throw new PgpException(109, "Version 3 key packet only support RSA public-key algorithm.");

            try
            {
                SymmetricAlgorithm alg = ArmorUtil.K(IsCritical());
                ByteBuffer2 MPIPrefix = new ByteBuffer2(), secKeyData = new ByteBuffer2(), difference = new ByteBuffer2();
                // secretData is split into a prefix of ArmorUtil.A(alg) / 8 bytes, the MPI area,
                // and a final 2 bytes. For example, 300 bytes with an 8-byte prefix give 290 bytes
                // of MPIs and a checksum at offset 298.
                MPIPrefix.X(secretData.m(), ArmorUtil.A(alg) / 8);
                secKeyData.X(secretData.LA(MPIPrefix.C()), secretData.C() - MPIPrefix.C() - 2);
                difference.X(secretData.LA(MPIPrefix.C() + secKeyData.C()), 2);

                PgpPacketBase sDh = new PgpPacketBase();
                sDh.Append(secKeyData.m(), secKeyData.C());

                ByteBuffer2 d1 = new ByteBuffer2(), p = new ByteBuffer2(), q = new ByteBuffer2(), u = new ByteBuffer2();
                // Each MPI is read separately with ReadMpiTrimmed so the ciphertext of d, p, q and
                // u can be decrypted one by one.
                sDh.ReadMpiTrimmed(d1, false);
                sDh.ReadMpiTrimmed(p, false);
                sDh.ReadMpiTrimmed(q, false);
                sDh.ReadMpiTrimmed(u, false);

                ByteBuffer2 passphraseData = new ByteBuffer2(), passphraseHashData = new ByteBuffer2();
                ArmorUtil.EU(passphraseHashData, d);
                HashAlgorithm h = ArmorUtil.o(1);
                ArmorUtil.h(h, passphraseHashData.m(), passphraseHashData.C());
                ArmorUtil.C(h, passphraseData);
                ArmorUtil.n(alg, CipherMode.CFB);
                ArmorUtil.q(alg, PaddingMode.None);
                ArmorUtil.b(alg, passphraseData.m(), passphraseData.C());
                // The prefix goes to ArmorUtil.y before the first decryptor is created.
                ArmorUtil.y(alg, MPIPrefix.m(), MPIPrefix.C());
                ICryptoTransform crypt = null;
                crypt = alg.CreateDecryptor();
                ByteBuffer2 decrypted = new ByteBuffer2();
                decrypted.e(crypt.TransformFinalBlock(d1.m(), 0, d1.C()));
                // The last MPIPrefix.C() bytes of d's ciphertext go to ArmorUtil.y before the next
                // decryptor is created. This must come before d1.LP(decrypted), which replaces the
                // ciphertext. The same chaining links p to q and q to u.
                ArmorUtil.y(alg, d1.LA(d1.C() - MPIPrefix.C()), MPIPrefix.C());
                d1.LP(decrypted);
                crypt = alg.CreateDecryptor();

                decrypted.j();
                decrypted.e(crypt.TransformFinalBlock(p.m(), 0, p.C()));
                ArmorUtil.y(alg, p.LA(p.C() - MPIPrefix.C()), MPIPrefix.C());
                p.LP(decrypted);
                crypt = alg.CreateDecryptor();

                decrypted.j();
                decrypted.e(crypt.TransformFinalBlock(q.m(), 0, q.C()));
                ArmorUtil.y(alg, q.LA(q.C() - MPIPrefix.C()), MPIPrefix.C());
                q.LP(decrypted);
                crypt = alg.CreateDecryptor();

                decrypted.j();
                decrypted.e(crypt.TransformFinalBlock(u.m(), 0, u.C()));
                u.LP(decrypted);

                // secKeyData is rebuilt from the decrypted values with WriteMpiPadded, the same
                // form EncryptV3SecretData checksums.
                secKeyData.j();
                PgpPacketBase.WriteMpiPadded(secKeyData, d1.m(), d1.C());
                PgpPacketBase.WriteMpiPadded(secKeyData, p.m(), p.C());
                PgpPacketBase.WriteMpiPadded(secKeyData, q.m(), q.C());
                PgpPacketBase.WriteMpiPadded(secKeyData, u.m(), u.C());

                ByteBuffer2 calcCheckSum = new ByteBuffer2();
                ArmorUtil.v(secKeyData.m(), secKeyData.C(), calcCheckSum);
                // On a checksum mismatch, a d whose C() is not a multiple of 8 is still accepted
                // if VerifyPrivateExponent succeeds with it. In that case p, q and u are passed
                // through j() before being stored. Otherwise the mismatch throws 122.
                if (difference.e(calcCheckSum.m(), calcCheckSum.C()) == false)
                {
                    if (d1.C() % 8 != 0 && VerifyPrivateExponent(d1.m()))
                    {
                        p.j(); q.j(); u.j();
                    }
                    else
                        throw new PgpException(122, ArmorUtil.GetErrorMessage(122));
                }

                // The fields are updated only after every check has passed, so a failed decryption
                // leaves them as they were.
                primeP.LP(p);
                primeQ.LP(q);
                inverseU.LP(u);
                privateD.LP(d1);
            }
            catch (Exception exp)
            {
                throw new PgpException(exp, 122, ArmorUtil.GetErrorMessage(122));
            }
        }

        /// <summary>
        /// Tests candidate d by building RSA parameters with base.GetExponent() as Exponent and
        /// base.IsReady() as Modulus. It encrypts and decrypts a fixed string and compares the
        /// result through Z. A CryptographicException yields false, and other exceptions reach the
        /// caller's catch.
        /// </summary>
        private bool VerifyPrivateExponent(byte[] d)
        {
            try
            {
                RSA rsa = (RSA)CryptoHelper.U("RSA");
                RSAParameters keypair = new RSAParameters();
                keypair.D = d;
                keypair.Exponent = base.GetExponent();
                keypair.Modulus = base.IsReady();
                rsa.ImportParameters(keypair);
                ByteBuffer2 testData = new ByteBuffer2();
                testData.W("Hello Kitty");
                byte[] encryptedTestData, decryptedTestData;
                // RSACryptoServiceProvider is driven through Encrypt and Decrypt with fOAEP false,
                // which selects PKCS#1 v1.5 padding. Other RSA implementations use EncryptValue
                // and DecryptValue.
                if (rsa is RSACryptoServiceProvider)
                {
                    encryptedTestData = ((RSACryptoServiceProvider)rsa).Encrypt(testData.m(), false);
                    decryptedTestData = ((RSACryptoServiceProvider)rsa).Decrypt(encryptedTestData, false);
                }
                else
                {
                    encryptedTestData = rsa.EncryptValue(testData.m());
                    decryptedTestData = rsa.DecryptValue(encryptedTestData);
                }

                return testData.Z(decryptedTestData);
            }
            catch (CryptographicException)
            {
                return false;
            }
        }

        /// <summary>
        /// Version 3 write path mirroring DecryptV3SecretData. The key is the passphrase hashed
        /// with ArmorUtil.o(1), each MPI is encrypted separately, and a 2-byte checksum over the
        /// plain MPIs closes secretData.
        /// </summary>
        private void EncryptV3SecretData(string d)
        {
            if (StartBody() != 1)
                throw new PgpException(109, "Version 3 key packet only support RSA public-key algorithm.");

            // Setting usage to the algorithm id makes WriteBody take its last branch and emit one
            // byte. OnComplete reads that byte back as both usage and algorithm.
            SetS2kUsage(IsCritical());

            try
            {
                ByteBuffer2 keyData = new ByteBuffer2();
                ByteBuffer2 passphrase = new ByteBuffer2();

                ArmorUtil.EU(passphrase, d);
                HashAlgorithm h = ArmorUtil.o(1);
                ArmorUtil.h(h, passphrase.m(), passphrase.C());
                ArmorUtil.C(h, keyData);

                ByteBuffer2 IV = new ByteBuffer2();
                SymmetricAlgorithm alg = ArmorUtil.K(IsCritical());

                // The IV size follows the same rule as the prefix in DecryptV3SecretData, so an A
                // result of 64 gives 8 bytes.
                ArmorUtil.o(IV, ArmorUtil.A(alg) / 8);
                ArmorUtil.n(alg, CipherMode.CFB);
                ArmorUtil.q(alg, PaddingMode.None);
                ArmorUtil.b(alg, keyData.m(), keyData.C());
                ArmorUtil.y(alg, IV.m(), IV.C());

                ICryptoTransform crypt = null;

                ByteBuffer2 d_p = new ByteBuffer2();
                crypt = alg.CreateEncryptor();
                d_p.e(crypt.TransformFinalBlock(GetPrivateD(), 0, IsReady()));
                // The last IV.C() bytes of each ciphertext go to ArmorUtil.y before the next
                // encryptor, which is the chaining DecryptV3SecretData reproduces. u is encrypted
                // last, so nothing is taken from it.
                ArmorUtil.y(alg, d_p.LA(d_p.C() - IV.C()), IV.C());

                ByteBuffer2 p_p = new ByteBuffer2();
                crypt = alg.CreateEncryptor();
                p_p.e(crypt.TransformFinalBlock(GetPrimeP(), 0, GetPrimePLength()));
                ArmorUtil.y(alg, p_p.LA(p_p.C() - IV.C()), IV.C());

                ByteBuffer2 q_p = new ByteBuffer2();
                crypt = alg.CreateEncryptor();
                q_p.e(crypt.TransformFinalBlock(GetPrimeQ(), 0, GetPrimeQLength()));
                ArmorUtil.y(alg, q_p.LA(q_p.C() - IV.C()), IV.C());

                ByteBuffer2 u_p = new ByteBuffer2();
                crypt = alg.CreateEncryptor();
                u_p.e(crypt.TransformFinalBlock(GetInverseU(), 0, GetBytes()));

                // Output order is the IV, then for each of d, p, q and u a WriteMpiBitCount header
                // built from the plain value followed by that value's ciphertext.
                secretData.j();
                secretData.k(IV.m(), IV.C());
                PgpPacketBase.WriteMpiBitCount(secretData, GetPrivateD(), IsReady());
                secretData.k(d_p.m(), d_p.C());
                PgpPacketBase.WriteMpiBitCount(secretData, GetPrimeP(), GetPrimePLength());
                secretData.k(p_p.m(), p_p.C());
                PgpPacketBase.WriteMpiBitCount(secretData, GetPrimeQ(), GetPrimeQLength());
                secretData.k(q_p.m(), q_p.C());
                PgpPacketBase.WriteMpiBitCount(secretData, GetInverseU(), GetBytes());
                secretData.k(u_p.m(), u_p.C());

                // The checksum covers the plain MPIs in padded form, which is exactly what
                // DecryptV3SecretData rebuilds before comparing. ArmorUtil.v appends it to
                // secretData.
                ByteBuffer2 HashData = new ByteBuffer2();
                PgpPacketBase.WriteMpiPadded(HashData, GetPrivateD(), IsReady());
                PgpPacketBase.WriteMpiPadded(HashData, GetPrimeP(), GetPrimePLength());
                PgpPacketBase.WriteMpiPadded(HashData, GetPrimeQ(), GetPrimeQLength());
                PgpPacketBase.WriteMpiPadded(HashData, GetInverseU(), GetBytes());
                ArmorUtil.v(HashData.m(), HashData.C(), secretData);

                ((PgpPacketBase)this).StartBody();
            }
            catch (Exception exp)
            {
                throw new PgpException(exp, 123, ArmorUtil.GetErrorMessage(123));
            }
        }

        /// <summary>
        /// Only versions 3 and 4 are handled, and any other value throws 108 naming the version.
        /// </summary>
        private void CheckVersion(int d)
        {
            if (d != 3 && d != 4)
            {
                ByteBuffer2 message = new ByteBuffer2();
                message.W("Do not support version ");
                message.f(d);
                message.L(" secret key or secret-subkey packet");
                throw new PgpException(108, message.r());
            }
        }
        
        /// <summary>
        /// iub holds primeP and p holds primeQ, and the result is true when iub.uh(p) is negative.
        /// EncryptSecretData uses it to choose which prime is written first.
        /// </summary>
        private bool IsPrimePLessThanQ()
        {
            BigNumber iub = new BigNumber(1, primeP.m());
            BigNumber p = new BigNumber(1, primeQ.m());
            return iub.uh(p) < 0;
        }

        /// <summary>
        /// Writes into ab the ArmorUtil.m result for BigNumber d combined with BigNumber p through
        /// C. Both callers pass the prime written first as d.
        /// </summary>
        private void ComputeInverse(ByteBuffer2 d, ByteBuffer2 p, ByteBuffer2 ab)
        {
            ab.e(ArmorUtil.m(new BigNumber(1, d.m()).C(new BigNumber(1, p.m()))));
        }

        /// <summary>
        /// Writes the base fields, then the S2K header chosen by s2kUsage, then secretData. An
        /// empty secretData throws 113, so a new packet must go through an encrypt method before it
        /// is written.
        /// </summary>
        override protected internal void WriteBody(ByteBuffer2 d)
        {
            base.WriteBody(d);

            secretDataOffset = d.C();

            if (s2kUsage == 0x00)
            {
                PgpPacketBase.WriteNumber(d, s2kUsage, 1);
            }
            else if (s2kUsage == 254 || s2kUsage == 255)
            {
                PgpPacketBase.WriteNumber(d, s2kUsage, 1);
                PgpPacketBase.WriteNumber(d, symmetricAlgorithm, 1);
                PgpPacketBase.WriteTo(d, s2kSpecifier);
            }
            else
            {
                PgpPacketBase.WriteNumber(d, symmetricAlgorithm, 1);
            }

            if (secretData.C() <= 0)
                throw new PgpException(113, ArmorUtil.GetErrorMessage(113));
            
            d.k(secretData.m(), secretData.C());
        }

        /// <summary>
        /// Parse counterpart of WriteBody. It records where the secret portion starts, reads the
        /// usage byte and, if the usage calls for them, the algorithm byte and S2K specifier.
        /// CopyBody with -1 then copies the remaining body into secretData, and decryption is left
        /// to DecryptSecretData.
        /// </summary>
        override protected internal void OnComplete()
        {
            base.OnComplete();

            secretDataOffset = this.GetReadPos();

            s2kUsage = this.ReadBytes(1);

            if (s2kUsage == 0)
            {
                symmetricAlgorithm = 0;
            }
            else if (s2kUsage == 254 || s2kUsage == 255)
            {
                symmetricAlgorithm = this.ReadBytes(1);
                ReadInto(s2kSpecifier);
            }
            else
            {
                // Any other usage is itself the algorithm id: usage 3, for example, gives
                // symmetricAlgorithm 3 and no specifier.
                symmetricAlgorithm = s2kUsage;
            }

            secretData.j();
            base.CopyBody(secretData, -1);
        }

        /// <summary>
        /// The value returned by base.ToString() is discarded, and the text is built from
        /// this.body, which is what this method returns.
        /// </summary>
        public override string ToString()
        {
            base.ToString();

            this.body.L("\r\n\tS2K Usage: ");
            this.body.f(Reset());

            this.body.L("\r\n\tSecret-Key Encryption: ");
            if (Reset() == 0)
            {
                this.body.L("Unencrypted");
            }
            else if (Reset() == 254 || Reset() == 255)
            {
                this.body.L("\r\n\t\tSymmetric Alg: ");
                this.body.L(ArmorUtil.GetSymmetricAlgorithmName(IsCritical()));
                this.body.L("\r\n\t\tS2K: ");
                this.body.L(s2kSpecifier.ToString());
            }
            else
            {
                this.body.L("\r\n\t\tSymmetric Alg: ");
                this.body.L(ArmorUtil.GetSymmetricAlgorithmName(IsCritical()));
            }

            // Decoded values are printed only when d or x is loaded. Otherwise only the stored
            // secretData length is shown.
            if (IsReady() > 0 || HasMoreBytes() > 0)
            {
                switch (StartBody())
                {
                    case 1:
                    case 2:
                    case 3:
                        this.body.L("\r\n\td: ");
                        ArmorUtil.L(GetPrivateD(), IsReady(), this.body);
                        this.body.L("\r\n\tp: ");
                        ArmorUtil.L(GetPrimeP(), GetPrimePLength(), this.body);
                        this.body.L("\r\n\tq: ");
                        ArmorUtil.L(GetPrimeQ(), GetPrimeQLength(), this.body);
                        this.body.L("\r\n\tu: ");
                        ArmorUtil.L(GetInverseU(), GetBytes(), this.body);
                        break;

                    case 16:
                    case 17:
                        this.body.L("\r\n\tx: ");
                        ArmorUtil.L(GetLength(), HasMoreBytes(), this.body);
                        break;

                    case 22:
                    case 19:
                    case 18:
                        this.body.L("\r\n\tsk: ");
                        ArmorUtil.L(GetExponent(), GetPrivateScalarLength(), this.body);
                        break;

                    default:
                        this.body.L("\r\n\tUnsupported public-key algorithm!!!");
                        break;
                }
            } 
            else
            {
                this.body.L("\r\n\t[Encrypted Data] len: ");
                this.body.f(secretData.C());
            }

            return this.body.r();
        }
    }

    /// <summary>
    /// Same logic as SecretKeyPacket, differing only in tag 7, which marks an OpenPGP secret-subkey
    /// packet.
    /// </summary>
    internal sealed class SecretSubkeyPacket : SecretKeyPacket
    {
        public SecretSubkeyPacket()
            : base()
        {
            ((PgpPacketBase)this).SetTag(7);
        }
    }
}
