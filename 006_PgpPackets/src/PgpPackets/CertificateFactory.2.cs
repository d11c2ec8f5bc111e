/*
 * Builds, signs, exports and checks X.509 certificates, PKCS#10 certificate requests and PKCS#12
 * bundles using the library's ASN.1 classes. IssueCertificate is the hub.
 * CreateSelfSignedCertificate and SignCertificateRequest give it a key store, a distinguished-name
 * string and an optional issuer, and it picks a signature OID, fills the TBS part and signs it.
 * The verify methods go the other way, dispatching on the same key type codes 1 to 4. ExportPkcs12
 * wraps a key and certificates in password-encrypted bags through ApplyPbeCipher and seals them
 * with ComputeMac. The DN helpers tokenize, normalize and compare name strings.
 */
using System;
using System.Security.Cryptography;
using PgpPackets;
using System.Security.Cryptography.X509Certificates;


namespace PgpPackets
{
    internal sealed partial class CertificateFactory
    {
        /// <summary>
        /// Assembles a PFX in four layers. The private key goes in a triple-DES shrouded key bag
        /// inside a plain data ContentInfo. The certificates go in an RC2-encrypted ContentInfo.
        /// Both sit in an AuthenticatedSafe, and an HMAC-SHA1 over it uses the same password. If
        /// privateKey is none of RSA, DSA, EC or EdDSA, privateKeyAlgInstance stays null and the
        /// h() call on it throws a NullReferenceException.
        /// </summary>
        public static byte[] ExportPkcs12(Certificate certificate, string password, AsymmetricKeyStore privateKey, CsrResult chain)
        {
            RawAttribute privateKeyAlgInstance = null;
            if (privateKey.IsRsa() == true)
            {
                privateKeyAlgInstance = EncodeRsaKeyInfo(privateKey.ExportRsaPrivate());
            }
            else
            {
                if (privateKey.IsDsa() == true)
                {
                    privateKeyAlgInstance = EncodeDsaKeyInfo(privateKey.ExportDsaPrivate());

                }
                else
                {
                    // EC and EdDSA share EncodeEcKeyInfo and differ only in which private export
                    // is passed in.
                    if (privateKey.IsEc() == true || privateKey.IsEdDsa() == true)
                    {
                        privateKeyAlgInstance = EncodeEcKeyInfo(privateKey.IsEc() == true ? privateKey.ExportEcPrivate() : privateKey.ExportEdPrivate());
                    }
                }
            }


            // Serialize private key inside a single bag.
            PbeParameters privateKeyBag = new PbeParameters();
            // Create a random 8 byte value for the salt.
            byte[] salt = CryptoHelper.n(8);
            CryptoHelper.k(salt);
            privateKeyBag.l.s = salt;
            // The 2000 iterations are used for the key encryption here. The same PbeParameters
            // object is reused for the certificate encryption further down, so they are used there
            // too.
            privateKeyBag.M.r = 2000;
            EncryptedKeyInfo serializePrivateKeyInfo = new EncryptedKeyInfo();
            // In ApplyPbeCipher this OID selects triple DES in CBC mode with a 192-bit (24-byte)
            // key and an 8-byte IV, both derived from the password.
            serializePrivateKeyInfo.I.S.C = "1.2.840.113549.1.12.1.3"; // Encryptiuon algorithm OID
            serializePrivateKeyInfo.I.l = privateKeyBag;
            // Salt and iteration count are read back from the parameter object, so the values
            // stored in the bag are the ones used to encrypt.
            serializePrivateKeyInfo.X.s = ApplyPbeCipher(privateKeyAlgInstance.h(), "1.2.840.113549.1.12.1.3", privateKeyBag.l.s, privateKeyBag.M.r, password);

            // Make a bag of friendly name and local key attributes.
            Attribute bagAttr1 = new Attribute();
            // This one Attribute instance is added to the key bag and also to the leaf
            // certificate's bag. Both therefore carry the same local key id, which pairs the key
            // with its certificate.
            bagAttr1.r.C = "1.2.840.113549.1.9.21";  // Local key id OID
            Asn1Primitive be0 = new Asn1Primitive();
            be0.s = StringUtil.Dw(0x1000000);
            bagAttr1.q.r(be0);

            // Inside the friendly name is a unicode friendly name.
            Attribute bagAttr2 = new Attribute();
            bagAttr2.r.C = "1.2.840.113549.1.9.20"; // Friendly name OID
            // The friendly name is 18 decimal digits drawn from System.Random.
            string keyname = "";
            var rnd = new Random();
            for (int i = 0; i < 18; i++) {
                keyname += rnd.Next(0, 9);
            }
            AsnValue keyid = new AsnValue();
            // 30 is the ASN.1 universal tag number of BMPString, which matches the UTF-16BE text
            // set on the next line.
            keyid.D(30);
            keyid.s = StringUtil.W(keyname, "UTF-16BE");
            bagAttr2.q.r(keyid);

            // Make the attribute/value structure.
            SafeBagEntry keyAndAttr = new SafeBagEntry();
            // The shrouded key bag holds the encrypted key info built above, with the local key id
            // and friendly name attached.
            keyAndAttr.r.C = "1.2.840.113549.1.12.10.1.2"; // Shrouded key bag OID
            keyAndAttr.q.o = serializePrivateKeyInfo;
            keyAndAttr.o.r(bagAttr1);
            keyAndAttr.o.r(bagAttr2);

            // Wrap everything up in a sequence.
            CertificateSequence authSafeContent = new CertificateSequence();
            authSafeContent.r(keyAndAttr);

            // put in an octet stream inside another sequence.
            DataContent authSafeWrapper = new DataContent();
            // The key's safe contents go as octets into an unencrypted data ContentInfo; the key
            // is protected only by its own bag encryption.
            authSafeWrapper.s = authSafeContent.h();

            // Make the content info structure.
            Asn1ContentInfo encapCI = new Asn1ContentInfo();
            encapCI.Y.C = "1.2.840.113549.1.7.1";  // Type OID for base content type - Data (np7)
            encapCI.s.o = authSafeWrapper;

            // Certificate bags collect in a second safe-contents sequence, which is encrypted as a
            // whole further down.
            CertificateBag certEncoded = new CertificateBag();
            certEncoded.s = certificate.h();
            CertificateSequence certSafeContent = new CertificateSequence();

            // The certificate bag carries the local key id attribute too.
            AddCertificateBag(certSafeContent, bagAttr1, certEncoded);
            // A null chain gives a bundle with only the leaf. Chain certificates get no
            // attributes, so only the leaf is linked to the key.
            if (chain != null) {
                CsrResult[] chainarr = chain.x();
                for (int i = 0; i < chainarr.Length; i++) {
                    CertificateBag certIEncoded = new CertificateBag();
                    certIEncoded.s = chainarr[i].uY();
                    AddCertificateBag(certSafeContent, null, certIEncoded);
                }
            }


            // Make the wrapper.
            CryptoHelper.k(salt);
            privateKeyBag.l.s = salt;

            // This becomes the content of the second ContentInfo, typed 1.2.840.113549.1.7.6
            // below. It holds a leading 0, the inner type data, the PBE algorithm with the shared
            // parameters, and the encrypted certificate contents.
            IssuerAndSerialNumber CertBag = new IssuerAndSerialNumber();
            CertBag.Issuer.r = 0;
            CertBag.SerialNumber.u.C = "1.2.840.113549.1.7.1";
            // In ApplyPbeCipher this OID is RC2 with a 40-bit key, so the key is 40 / 8 = 5 bytes.
            // With ClientConstants.zt set it throws PgpException 271, and the whole export fails.
            CertBag.SerialNumber.r.S.C = "1.2.840.113549.1.12.1.6";    // Encryption algorithm OID.
            CertBag.SerialNumber.r.l = privateKeyBag;
            CertBag.SerialNumber.y.s = ApplyPbeCipher(certSafeContent.h(), "1.2.840.113549.1.12.1.6", privateKeyBag.l.s, privateKeyBag.M.r, password); // Encrypt

            Asn1ContentInfo encapCI2 = new Asn1ContentInfo();
            encapCI2.Y.C = "1.2.840.113549.1.7.6";  // Type OID as per PKCS#7
            encapCI2.s.o = CertBag;

            // Wrap up the two CIs in a sequence.
            AuthenticatedSafe authEnv = new AuthenticatedSafe();
            // Both content infos must be added before the MAC is computed, because the MAC covers
            // this sequence's encoding.
            authEnv.r(encapCI);
            authEnv.r(encapCI2);

            // Integrity blob inside CI.
            MacDataInfo mac = new MacDataInfo();
            mac.q.L.S.C = "1.3.14.3.2.26";   // Hash OID
            mac.q.L.l.n(false); // Nulls for hash params
            // The MAC gets its own 20-byte salt array rather than the 8-byte PBE salt.
            salt = new byte[20];
            CryptoHelper.k(salt);
            mac.L.s = salt;
            // ComputeMac derives its key with an iteration count of 1. This agrees with leaving
            // the count out below, since PKCS#12 treats a missing count as 1.
            mac.q.t.s = ComputeMac(authEnv.h(), salt, password); // Hash
            mac.h.n(false);     // No iterations.

            // Put the CI inside a cryptodata blob.
            ContentInfo data = new ContentInfo();
            // The outer PFX carries the AuthenticatedSafe encoding as its data content plus the
            // MAC block. The MAC must cover exactly those bytes, so authEnv must not change after
            // the MAC is computed.
            data.r.r = 3; // Version

            data.C.Y.C = "1.2.840.113549.1.7.1";   // Data OID
            data.C.s.o = new Asn1Primitive(authEnv.h());
            data.h = mac;

            return data.h();
        }

        /// <summary>
        /// Any failure inside IssueCertificate is swallowed and replaced by PgpException 291,
        /// including an unsupported hash or key type. A store without key data gets the same
        /// exception. The password argument is passed on as the subject name string. The validity
        /// values are added as days, so 0 and 365 give a SHA-1 signed certificate valid from now
        /// for 365 days, with keyUsage 1.
        /// </summary>
        public static Certificate CreateSelfSignedCertificate(AsymmetricKeyStore privateKey, string password)
        {
            try {
                if (privateKey.HasKeyData() == true) return IssueCertificate(privateKey, password, 1, 0, 365, null, null, "SHA1");
            } catch (Exception) {
            }
            throw new PgpException(291, "Cannot create certficate.");
        }

        /// <summary>
        /// Builds the TBS certificate and signs it, with the issuer's key when an issuer is given
        /// and otherwise with privateKey itself. The password argument is parsed as the subject DN,
        /// and also as the issuer name when self-signing. Codes 1 to 4 from KeyFormat or
        /// issuer.ur() select RSA, DSA, ECDSA and EdDSA handling, the same codes VerifyRawSignature
        /// uses. Any other code leaves signature null, and the final copy throws.
        /// </summary>
        public static Certificate IssueCertificate(AsymmetricKeyStore privateKey, string password, int keyUsage, int years_before, int years_valid, CsrResult issuer, PacketList olsRecord, string hashUsed)
        {
            string salgorithm = "";
            // The signature OID follows the signer's key type: the issuer's when an issuer is
            // present, otherwise the subject key's.
            int alg = issuer == null ? privateKey.KeyFormat : issuer.ur();
            if (alg == 1)
            {
                // For RSA the hash name becomes an RSA signature OID. For example, "sha256"
                // becomes "SHA256" and then 1.2.840.113549.1.1.11. HashNameFromRsaOid maps it back
                // when signing.
                salgorithm = RsaOidFromHashName(hashUsed);
            }
            else
            {
                if (alg == 2)
                {
                    salgorithm = "1.2.840.10040.4.3";
                }
                else
                {
                    if (alg == 3)
                    {
                        // AlgorithmId 0, 1 and 2 become the ECDSA OIDs that HashNameFromEcdsaOid
                        // reads as SHA256, SHA384 and SHA512; any other value throws
                        // CryptographicException.
                        salgorithm = EcdsaOidFromCode(privateKey.EcParams.AlgorithmId);
                    }
                    else
                    {
                        if (alg == 4)
                        {
                            salgorithm = privateKey.EdParams.GetCurveOid();
                        }
                    }
                }
            }

            Asn1Number algInstance = new Asn1Number();
            algInstance.r = 2;

            Certificate pub = new Certificate();
            pub.Tbs.g.o = algInstance;
            pub.Tbs.s.s = new BigNumber(1, StringUtil.Dw(keyUsage)).H();
            if (issuer == null) {
                pub.Tbs.Y.o = ParseRdnSequence(password);
            } else {
                Certificate iepub = new Certificate();
                // With an issuer, the issuer name is copied from the issuer certificate's ass
                // field. That is the field filled with the subject name here, so issuer and
                // subject names chain.
                iepub.j(issuer.uY());
                pub.Tbs.Y.o = iepub.Tbs.ass.o;
            }
            // EncodeAsn1Time returns a second result through this one-element array. It is read
            // right after each call, before the next call overwrites it.
            int[] id_value = new int[1];
            // Both times are day offsets from the current UTC time. With years_before = -1 and
            // years_valid = 365, the start is yesterday and the end is 364 days from now.
            pub.Tbs.asr.E.q = EncodeAsn1Time(System.DateTime.UtcNow.AddDays(years_before), id_value);
            pub.Tbs.asr.E.G = id_value[0];
            pub.Tbs.asr.i.q = EncodeAsn1Time(System.DateTime.UtcNow.AddDays(years_before).AddDays(years_valid), id_value);
            pub.Tbs.asr.i.G = id_value[0];
            pub.Tbs.ass.o = ParseRdnSequence(password);
            byte[] signature = null;
            // The public key always comes from privateKey, even when an issuer signs, so the
            // certificate binds that key.
            pub.Tbs.T = CreatePublicKeyInfo(privateKey);
            pub.Tbs.r.S.C = salgorithm;
            // Extensions are added only when the list is non-empty. Every entry must be an
            // Extension2, or the cast throws InvalidCastException.
            if (olsRecord != null && olsRecord.r() > 0) {
                pub.Tbs.t.M = true;
                ExtensionSet olsRecordSeq = new ExtensionSet();
                for (int i = 0; i < olsRecord.r(); i++) {
                    Extension2 olsvalue = (Extension2)olsRecord.W(i);
                    string oid = olsvalue.x();
                    Extension attValue = new Extension();
                    attValue.ExtensionId.C = oid;
                    attValue.ExtensionValue.s = olsvalue.y();
                    // A critical extension gets the byte 0xFF, the DER encoding of BOOLEAN TRUE;
                    // non-critical ones only have the flag cleared.
                    if (olsvalue.G()) {
                        attValue.Critical.M = true;
                        attValue.Critical.s = new byte[] { (byte)255 };
                    } else {
                        attValue.Critical.M = false;
                    }
                    olsRecordSeq.r(attValue);
                }
                pub.Tbs.t.s = olsRecordSeq.h();
            }
            // Only RSA and DSA issuers can sign. ECDSA and EdDSA issuers throw before any
            // signature is made.
            if (issuer != null) {
                if (issuer.ur() == 1) {
                    pub.SignatureAlgorithm.S.C = salgorithm;
                    System.Security.Cryptography.RSAParameters k1 = (System.Security.Cryptography.RSAParameters)ExtractKey(issuer);
                    // The hash name is derived from the OID written into the certificate, so the
                    // declared algorithm and the hash actually used agree.
                    signature = CryptoHelper.i(k1, pub.Tbs.h(), HashNameFromRsaOid(salgorithm));
                } else {
                    if (issuer.ur() == 2) {
                        pub.SignatureAlgorithm.S.C = salgorithm;
                        System.Security.Cryptography.DSAParameters pri = (System.Security.Cryptography.DSAParameters)ExtractDsaKey(issuer);
                        // The issuer DSA output is cut into two fixed 20-byte halves, r and s, and
                        // re-encoded as a signature sequence.
                        byte[] cs = CryptoHelper.i(pri, pub.Tbs.h(), "SHA1");
                        DsaSignatureValue seq = new DsaSignatureValue();
                        seq.E.s = StringUtil.s(cs, 0, 20);
                        seq.u.s = StringUtil.s(cs, 20, 20);
                        signature = seq.h();
                    } else {
                        if (issuer.ur() == 3) {
                            throw new PgpException("ECDSA issuing certificates are not supported.");
                        }
                        if (issuer.ur() == 4) {
                            throw new PgpException("EdDSA issuing certificates are not supported.");
                        }
                    }
                }
            } else {
                // The self-signed branch tests privateKey's type directly, not the KeyFormat code
                // used to pick the OID.
                if (privateKey.IsRsa()) {
                    pub.SignatureAlgorithm.S.C = salgorithm;
                    signature = CryptoHelper.i(privateKey.ExportRsaPrivate(), pub.Tbs.h(), HashNameFromRsaOid(salgorithm));
                }
                else {
                    if (privateKey.IsDsa()) {
                        pub.SignatureAlgorithm.S.C = salgorithm;
                        byte[] cs = CryptoHelper.i(privateKey.ExportDsaPrivate(), pub.Tbs.h(), "SHA1");
                        DsaSignatureValue seq = new DsaSignatureValue();
                        // Here the DSA output is split at its midpoint rather than at 20 bytes: 40
                        // bytes give 0..19 and 20..39.
                        seq.E.s = StringUtil.s(cs, 0, cs.Length / 2);
                        seq.u.s = StringUtil.s(cs, cs.Length / 2, cs.Length / 2);
                        signature = seq.h();
                    }
                    else {
                        if (privateKey.IsEc()) {

                            pub.SignatureAlgorithm.S.C = salgorithm;
                            // The ECDSA output is split into two equal halves. Each half is passed
                            // through CryptoHelper.d and stored as one of the two integers of the
                            // signature sequence.
                            byte[] sout = CryptoHelper.i(privateKey.ExportEcPrivate(), pub.Tbs.h(), HashNameFromEcdsaOid(salgorithm));
                            EcdsaSignatureValue seq = new EcdsaSignatureValue();
                            seq.c.s = CryptoHelper.d(StringUtil.s(sout, 0, sout.Length / 2));
                            seq.L.s = CryptoHelper.d(StringUtil.s(sout, sout.Length / 2, sout.Length / 2));
                            signature = seq.h();
                        } else {
                            if (privateKey.IsEdDsa()) {
                                pub.SignatureAlgorithm.S.C = salgorithm;
                                pub.SignatureAlgorithm.l.n(false);
                                // EdDSA signing gets a null hash name.
                                signature = CryptoHelper.i(privateKey.ExportEdPrivate(), pub.Tbs.h(), null);
                            }
                        }
                    }
                }
            }

            // The signature is stored as a BIT STRING, so a zero unused-bits byte is prepended; a
            // 256-byte RSA signature becomes 257 bytes. VerifyRawSignature skips this byte again.
            byte[] sig = new byte[signature.Length + 1];
            PgpPackets.ArrayUtil.u(signature, 0, sig, 1, signature.Length);
            pub.Signature.s = sig;

            return pub;
        }

        /// <summary>
        /// Builds a certificate request for privateKey's public key and signs the request info with
        /// the same key. The subject is the password string parsed as a DN. hashUsed applies only
        /// to RSA. ECDSA takes its hash from EcParams.AlgorithmId, DSA always uses SHA-1, and EdDSA
        /// passes no hash name.
        /// </summary>
        public static CertificationRequest CreateCertificateRequest(AsymmetricKeyStore privateKey, string password, string hashUsed, PacketList olsRecord)
        {
            CertificationRequest instance = new CertificationRequest();
            instance.G.C.r = 0; // This is v1 where the subject is only the DN.
            instance.G.r.o = ParseRdnSequence(password);
            instance.G.ate = CreatePublicKeyInfo(privateKey);
            // The RSA OID is set first as a default and is overwritten below for DSA, EC and EdDSA
            // keys. An unrecognized hash name comes back unchanged from RsaOidFromHashName, and
            // HashNameFromRsaOid then throws when signing with RSA.
            instance.S.S.C = RsaOidFromHashName(hashUsed);
            if (olsRecord != null && olsRecord.r() > 0) {
                instance.G.S.M = true;
                // The extension-request list object itself is stored, and only when it has
                // entries.
                instance.G.S.S = olsRecord;
            }
            if (privateKey.IsDsa()) {
                instance.S.S.C = "1.2.840.10040.4.3";
                instance.S.l.n(false);
            }
            if (privateKey.IsEc()) {
                instance.S.S.C = EcdsaOidFromCode(privateKey.EcParams.AlgorithmId);
                instance.S.l.n(false);
            } else {
                if (privateKey.IsEdDsa()) {
                    instance.S.S.C = privateKey.EdParams.GetCurveOid();
                    instance.S.l.n(false);
                }
            }

            // Sign the request info.
            byte[] sig = null;
            // Signing reads the RsaParams, DsaParams, EcParams and EdParams properties, not the
            // Export methods that IssueCertificate uses.
            if (privateKey.IsRsa()) {
                sig = CryptoHelper.i(privateKey.RsaParams, instance.G.h(), HashNameFromRsaOid(instance.S.S.C));
            }
            else {
                if (privateKey.IsDsa()) {
                    byte[] cs = CryptoHelper.i(privateKey.DsaParams, instance.G.h(), "SHA1");
                    DsaSignatureValue seq = new DsaSignatureValue();
                    seq.E.s = StringUtil.s(cs, 0, cs.Length / 2);
                    seq.u.s = StringUtil.s(cs, cs.Length / 2, cs.Length / 2);
                    sig = seq.h();
                }
                else {
                    if (privateKey.IsEc()) {
                        byte[] sout = CryptoHelper.i(privateKey.EcParams, instance.G.h(), HashNameFromEcdsaOid(instance.S.S.C));
                        EcdsaSignatureValue seq = new EcdsaSignatureValue();
                        seq.c.s = CryptoHelper.d(StringUtil.s(sout, 0, sout.Length / 2));
                        seq.L.s = CryptoHelper.d(StringUtil.s(sout, sout.Length / 2, sout.Length / 2));
                        sig = seq.h();
                    } else {
                        if (privateKey.IsEdDsa()) {
                            sig = CryptoHelper.i(privateKey.EdParams, instance.G.h(), null);
                        }
                    }
                }
            }
            // As in IssueCertificate, a zero unused-bits byte goes first. A key of none of the
            // four types leaves sig null, and this line throws.
            byte[] prederSig = new byte[sig.Length + 1];
            PgpPackets.ArrayUtil.u(sig, 0, prederSig, 1, sig.Length);

            instance.atd.s = prederSig;
            return instance;
        }

        /// <summary>
        /// Accepts a request as PEM under either label, or as raw DER when neither PEM block is
        /// found. It rebuilds a public-key store and a subject name from the parsed request and
        /// issues a certificate through IssueCertificate. Parse errors become code 271, and any
        /// issuing error becomes code 288.
        /// </summary>
        public static string SignCertificateRequest(byte[] csrdata, int keyUsage, int years_before, int years_valid, CsrResult issuer, string hashUsed)
        {
            string csrdatastr = StringUtil.Dn(csrdata);
            // The NEW CERTIFICATE REQUEST label is tried first, then CERTIFICATE REQUEST.
            byte[] phk = ReadPemBlock(csrdatastr, "NEW CERTIFICATE REQUEST");

            if (phk == null) phk = ReadPemBlock(csrdatastr, "CERTIFICATE REQUEST");
            if (phk == null) phk = csrdata; // Try treating as a bin file?

            CertificationRequest csr = new CertificationRequest();
            try{
                csr.j(phk);
            }catch (PgpException e) {
                throw new PgpException(271, "Invalid CSR. " + PgpException.b(e));
            }

            AsymmetricKeyStore privateKey1 = new AsymmetricKeyStore();
            WritePublicKey(privateKey1, csr.G.ate); // Loads privateKey from csr.subPubKeyInfo
            // The subject DN is rendered as text and passed in IssueCertificate's password slot,
            // which that method parses back as the subject name.
            string password = ToDistinguishedName(csr.G.r.o); // Subject distinguished name
            // Extension requests from the request's attributes become the extension list that
            // IssueCertificate copies into the certificate.
            PacketList olsRecord1 = ToExtensionList(ReadExtensionRequests(csr.G.S));
            Certificate signedKey;
            try{
                signedKey = IssueCertificate(privateKey1, password, keyUsage, years_before, years_valid, issuer, olsRecord1, hashUsed);
                // The certificate's bytes and the label CERTIFICATE go through StringUtil.d, and
                // the result is returned as a string.
                return StringUtil.Dn(StringUtil.d(signedKey.h(), "CERTIFICATE"));
            }catch (System.Exception e) {
                throw new PgpException(288, "Sign CSR failed. " + PgpException.b(e));
            }
        }
        /// <summary>
        /// Parses the bytes as a certificate and checks its signature against the given public-key
        /// bytes. Exceptions from parsing are not caught here.
        /// </summary>
        public static bool VerifySignedData(byte[] tned, byte[] publicKey)
        {
            CertificateChoice tn = new CertificateChoice();
            tn.j(tned);
            return VerifyCertificateSignature(tn.CertificateValue, new CsrResult(publicKey));
        }

        /// <summary> Verify the signature on a (V1 or V3) certificate using its embedded public key.</summary>
        /// <returns> true if the certificate is verified, false if not</returns>
        public static bool VerifyCertificateSignature(Certificate certificate, CsrResult publicKey)
        {
            // Passes on the certificate's signature bytes, the bytes from its TBS part and its own
            // signature OID.
            return VerifyRawSignature(certificate.Signature.s, certificate.Tbs.h(), certificate.SignatureAlgorithm.S.C, publicKey);
        }

        /// <summary>
        /// data is the signature bit string, including its leading unused-bits byte, and cert is
        /// the signed bytes. The key type code from ur() picks the scheme: 1 RSA, 2 DSA, 3 ECDSA, 4
        /// EdDSA. Any other code returns false without checking anything.
        /// </summary>
        public static bool VerifyRawSignature(byte[] data, byte[] cert, string signOid, CsrResult pubkey)
        {
            if (pubkey.ur() == 1)
            {
                System.Security.Cryptography.RSAParameters publicPara = (System.Security.Cryptography.RSAParameters)ExtractKey(pubkey);
                ByteBuffer sig = new ByteBuffer(data, 1, data.Length - 1); // skip the leading unused-bits byte
                return CryptoHelper.S(publicPara, sig.t(), cert, HashNameFromRsaOid(signOid));
            }
            if (pubkey.ur() == 2)
            {
                System.Security.Cryptography.DSAParameters pub = (System.Security.Cryptography.DSAParameters)ExtractDsaKey(pubkey);
                DsaSignatureValue sig = new DsaSignatureValue();
                // The DSA sequence is parsed starting after the unused-bits byte, and r and s are
                // joined; 20 + 20 bytes give a 40-byte value. The hash is always SHA-1, whatever
                // signOid says.
                sig.IN(data, 1);
                byte[] sigbytes = new byte[sig.E.s.Length + sig.u.s.Length];
                PgpPackets.ArrayUtil.u(sig.E.s, 0, sigbytes, 0, sig.E.s.Length);
                PgpPackets.ArrayUtil.u(sig.u.s, 0, sigbytes, sig.E.s.Length, sig.u.s.Length);
                return CryptoHelper.S(pub, sigbytes, cert, "SHA1");
            }
            if (pubkey.ur() == 3)
            {
                CurveKeyPair pub = (CurveKeyPair)ExtractEcKey(pubkey);
                ByteBuffer sig = new ByteBuffer(data, 1, data.Length - 1); // skip the leading unused-bits byte
                // The hash name comes from signOid, so an OID outside HashNameFromEcdsaOid's list
                // throws CryptographicException.
                return CryptoHelper.S(pub, sig.t(), cert, HashNameFromEcdsaOid(signOid));
            }
            if (pubkey.ur() == 4)
            {
                CurveKeyPair pub = (CurveKeyPair)ExtractEdKey(pubkey);
                ByteBuffer sig = new ByteBuffer(data, 1, data.Length - 1); // skip the leading unused-bits byte
                return CryptoHelper.S(pub, sig.t(), cert, null);
            }
            return false;
        }

        /// <summary>
        /// Reverse of RsaOidFromHashName. Both 1.2.840.113549.1.1.5 and 1.3.14.3.2.29 give SHA1,
        /// and an unknown OID throws CryptographicException.
        /// </summary>
        private static string HashNameFromRsaOid(string oid)
        {
            if (oid.Equals("1.2.840.113549.1.1.2")) return "MD2";
            else if (oid.Equals("1.2.840.113549.1.1.4")) return "MD5";
            else if (oid.Equals("1.2.840.113549.1.1.5") || oid.Equals("1.3.14.3.2.29")) return "SHA1";
            else if (oid.Equals("1.2.840.113549.1.1.11")) return "SHA256";
            else if (oid.Equals("1.2.840.113549.1.1.12")) return "SHA384";
            else if (oid.Equals("1.2.840.113549.1.1.13")) return "SHA512";
            else if (oid.Equals("1.2.840.113549.1.1.14")) return "SHA224";
            else throw new CryptographicException("Unsupported hash.");
        }

        /// <summary>
        /// The three OIDs produced by EcdsaOidFromCode map to SHA256, SHA384 and SHA512. The SHA1
        /// and SHA224 entries are reachable only when verifying.
        /// </summary>
        private static string HashNameFromEcdsaOid(string oid)
        {
            if (oid.Equals("1.2.840.10045.4.1")) return "SHA1";
            else if (oid.Equals("1.2.840.10045.4.3.2")) return "SHA256";
            else if (oid.Equals("1.2.840.10045.4.3.3")) return "SHA384";
            else if (oid.Equals("1.2.840.10045.4.3.4")) return "SHA512";
            else if (oid.Equals("1.2.840.10045.4.3.1")) return "SHA224";
            else throw new CryptographicException("Unsupported hash.");
        }

        /// <summary>
        /// Codes 0, 1 and 2 select the ECDSA OIDs that HashNameFromEcdsaOid reads as SHA256, SHA384
        /// and SHA512; other values throw.
        /// </summary>
        private static string EcdsaOidFromCode(int enc_oid)
        {
            if (enc_oid == 0)
            {
                return "1.2.840.10045.4.3.2";
            }else
            {
                if (enc_oid == 1)
                {
                    return "1.2.840.10045.4.3.3";
                }
                else
                {
                    if (enc_oid == 2)
                    {
                        return "1.2.840.10045.4.3.4";
                    }
                    else throw new CryptographicException("Unsupported algorithm.");
                }
            }
        }

        /// <summary>
        /// Matches by substring on the upper-cased name, in the order shown, so "sha-384" and
        /// "RSA-SHA384" both give .12. Null or empty gives the SHA-1 RSA OID. An unmatched string,
        /// such as an OID, comes back as given.
        /// </summary>
        public static string RsaOidFromHashName(string hash)
        {
            if (hash == null || hash.Length <= 0)
            {
                return "1.2.840.113549.1.1.5"; // Use default of sha1RSA
            }
            string hashupp = hash.ToUpper();
            if (hashupp.IndexOf("MD2") >= 0)
            {
                return "1.2.840.113549.1.1.2";
            }
            if (hashupp.IndexOf("MD5") >= 0)
            {
                return "1.2.840.113549.1.1.4";
            }
            if (hashupp.IndexOf("SHA1") >= 0 || hashupp.IndexOf("SHA-1") >= 0)
            {
                return "1.2.840.113549.1.1.5";
            }
            if (hashupp.IndexOf("SHA256") >= 0 || hashupp.IndexOf("SHA-256") >= 0)
            {
                return "1.2.840.113549.1.1.11";
            }
            if (hashupp.IndexOf("SHA384") >= 0 || hashupp.IndexOf("SHA-384") >= 0)
            {
                return "1.2.840.113549.1.1.12";
            }
            if (hashupp.IndexOf("SHA512") >= 0 || hashupp.IndexOf("SHA-512") >= 0)
            {
                return "1.2.840.113549.1.1.13";
            }
            if (hashupp.IndexOf("SHA224") >= 0 || hashupp.IndexOf("SHA-224") >= 0)
            {
                return "1.2.840.113549.1.1.14";
            }

            return hash;
        }

        /// <summary>
        /// Runs encData through a PKCS#12 password cipher chosen by encAlg. size is the key length
        /// in bits: 128 for .1, .4 and .5; 192 for .3; 40 for .2 and .6; and 40 for any other OID.
        /// A key of size / 8 bytes and an 8-byte IV are derived from pass, salt and itr with SHA-1.
        /// </summary>
        private static byte[] ApplyPbeCipher(byte[] encData, string encAlg, byte[] salt, int itr, string pass)
        {
            int size = 40;

            if (encAlg.Equals("1.2.840.113549.1.12.1.1"))
            {
                size = 128;
            }else
            {
                if (encAlg.Equals("1.2.840.113549.1.12.1.2"))
                {
                    size = 40;
                }else
                {
                    if (encAlg.Equals("1.2.840.113549.1.12.1.3"))
                    {
                        size = 192;
                    }else
                    {
                        if (encAlg.Equals("1.2.840.113549.1.12.1.4"))
                        {
                            size = 128;
                        }else
                        {
                            if (encAlg.Equals("1.2.840.113549.1.12.1.5"))
                            {
                                size = 128;
                            }else
                            {
                                if (encAlg.Equals("1.2.840.113549.1.12.1.6"))
                                {
                                    size = 40;
                                }
                            }
                        }
                    }
                }
            }

            // Generate the key 
            PbeKeyDeriver pbeKeyGen = new PbeKeyDeriver();
            pbeKeyGen.h(salt);
            pbeKeyGen.M("SHA1");
            pbeKeyGen.f(pass);

            try{
                // The triple-DES OID gives 192 / 8 = 24 key bytes; the 40-bit OIDs give 5.
                byte[] key = pbeKeyGen.u(itr, size / 8);
                byte[] iv = pbeKeyGen.p(itr, 8);
                // With ClientConstants.zt set, the RC4 and RC2 OIDs throw PgpException 271 before
                // any cipher runs.
                if (encAlg.Equals("1.2.840.113549.1.12.1.1") || encAlg.Equals("1.2.840.113549.1.12.1.2")) {
                    if (ClientConstants.zt) throw new PgpException(271, "Cannot open certificate store: RC4 is not supported in FIPS compliance mode.");
                    return PbeDecryptor.i(encData, key);
                } else if (encAlg.Equals("1.2.840.113549.1.12.1.3") || encAlg.Equals("1.2.840.113549.1.12.1.4")) {
                    // The triple-DES path uses CBC with PKCS7 padding and an encryptor, so the
                    // output is ciphertext padded to a multiple of 8 bytes.
                    SymmetricAlgorithm tdes = CryptoHelper.t("tripledes");
                    CryptoHelper.P(tdes, CipherMode.CBC);
                    CryptoHelper.f(tdes, PaddingMode.PKCS7);
                    ICryptoTransform xform = tdes.CreateEncryptor(key, iv);
                    return xform.TransformFinalBlock(encData, 0, encData.Length);
                } else if (encAlg.Equals("1.2.840.113549.1.12.1.5") || encAlg.Equals("1.2.840.113549.1.12.1.6")) {
                    if (ClientConstants.zt) throw new PgpException(271, "Cannot open certificate store: RC2 is not supported in FIPS compliance mode.");
                    return Rc2Cipher.g(encData, key, iv, size);
                }
                // An OID outside the six returns ClientConstants.zh instead of throwing.
                return ClientConstants.zh;
            }
            catch (PgpException e) {
                throw new PgpException(271, e.A());
            }
            catch (System.Exception) {
                throw new PgpException(271, "Cannot open certificate store: The specified password is not correct.");
            }
        }

        // force +ve ANS1 low bits
        private static byte[] EnsurePositiveInteger(byte[] inp)
        {
            // A first byte of 0x80 or above would read as negative in a DER INTEGER, so a zero
            // byte is prepended: {0x80, 0x01} becomes {0x00, 0x80, 0x01}. Other input is returned
            // as the same array. An empty array throws IndexOutOfRangeException.
            if (inp[0] >= 0x80)
            {
                byte[] dupe = new byte[inp.Length + 1];
                PgpPackets.ArrayUtil.u(inp, 0, dupe, 1, inp.Length);
                return dupe;
            }
            else
            {
                return inp;
            }
        }

        /// <summary>
        /// Wraps one certificate in a certBag and a SafeBag and appends it to cont. bagAttr is
        /// attached only when non-null, which ExportPkcs12 uses to link the leaf to the key.
        /// </summary>
        private static void AddCertificateBag(CertificateSequence cont, Attribute bagAttr, CertificateBag incert) {
            // The certBag.
            CertificateBagValue certBag = new CertificateBagValue();
            certBag.r.C = "1.2.840.113549.1.9.22.1";
            certBag.l.o = incert;
            // Package it all up.
            SafeBagEntry certAndAttr = new SafeBagEntry();
            certAndAttr.r.C = "1.2.840.113549.1.12.10.1.3"; // CertBag
            certAndAttr.q.o = certBag;
            if (bagAttr != null) {
                certAndAttr.o.r(bagAttr);
            }
            cont.r(certAndAttr);
        }

        /// <summary>
        /// Derives a 20-byte HMAC-SHA1 key from pass and salt with an iteration count of 1, then
        /// computes the HMAC over mb. Any exception is reported as a wrong password with code 222.
        /// </summary>
        private static byte[] ComputeMac(byte[] mb, byte[] salt, string pass)
        {
            PbeKeyDeriver pbeKeyGen = new PbeKeyDeriver();
            pbeKeyGen.h(salt);
            pbeKeyGen.M("SHA1");
            pbeKeyGen.f(pass);
            try{
                byte[] macKey = pbeKeyGen.m(1, 20);
                System.Security.Cryptography.KeyedHashAlgorithm sha1hmac = CryptoHelper.L("HMACSHA1");
                CryptoHelper.U(sha1hmac, macKey);
                byte[] hash = sha1hmac.ComputeHash(mb);
                return hash;
            }
            catch (System.Exception){
                throw new PgpException(222, "The specified password is not correct.");
            }
        }

        /// <summary>
        /// Takes the next token off pno: a lone '=' or ',', a double-quoted string including its
        /// quotes, or an unquoted run up to the next unescaped ',' or '='. A backslash (92) skips
        /// the following character in both scans. Returns null when nothing is left or a quote is
        /// never closed. For CN=A,O=B, successive calls give CN, =, A, the comma, O, =, B, then
        /// null.
        /// </summary>
        private static string ReadDistinguishedNamePart(ByteBuffer2 pno)
        {
            ByteBuffer2 s = new ByteBuffer2();
            pno.b();
            if (pno.C() == 0) return null;
            if (pno.Lv(0) == '=' || pno.Lv(0) == ',')
            {
                s.LP(pno);
                s.p(0, 1);
                pno.b(1);
                return s.r();
            }
            if (pno.Lv(0) == '"')
            {
                for (int i = 1; i < pno.C(); i++)
                {
                    if (pno.Lv(i) == 92)
                    {
                        i++;
                    }
                    else
                        if (pno.Lv(i) == 34)
                        {
                            s.LP(pno);
                            s.p(0, i + 1);
                            pno.b(i + 1);
                            return s.r();
                        }
                }
                return null;
            }

            for (int i = 0; i < pno.C(); i++)
            {
                if (pno.Lv(i) == 92)
                {
                    i++;
                }
                else
                    if (pno.Lv(i) == ',' || pno.Lv(i) == '=')
                    {
                        s.LP(pno);
                        s.p(0, i);
                        pno.b(i);
                        return s.r();
                    }

            }
            // No delimiter was found, so the rest of the buffer is the token.
            s.LP(pno);
            pno.j();
            return s.r();
        }

        /// <summary>
        /// Parses a DN into type and value pairs, canonicalizes type names, decodes '#' values,
        /// sorts the pairs and joins them as TYPE=value with bare commas. For example,
        /// "O=Acme,CN=Bob" becomes "CN=Bob,O=Acme". A structural mismatch or any exception returns
        /// dn unchanged.
        /// </summary>
        public static string NormalizeDistinguishedName(string dn)
        {
            string res = "";
            try {
                PacketList attributeTypes = new PacketList();
                PacketList attributeValues = new PacketList();
                ByteBuffer2 dnEnumerator = new ByteBuffer2();
                dnEnumerator.W(dn);
                while (dnEnumerator.C() > 0)
                {
                    string attribute = ReadDistinguishedNamePart(dnEnumerator);
                    // The token between type and value must be '='. A null token here throws, and
                    // the catch also turns that into the original dn.
                    if (!ReadDistinguishedNamePart(dnEnumerator).Equals("=")) return dn;
                    string value = ReadDistinguishedNamePart(dnEnumerator);
                    // An OID. prefix is dropped only when the rest is a valid OID. A known OID is
                    // then replaced by its name from OidNameMap.
                    if (attribute.ToUpper().StartsWith("OID.") && IsValidOid(StringUtil.L(attribute, 4)))
                        attribute = StringUtil.L(attribute, 4);
                    if (IsValidOid(attribute) && OidNameMap.ContainsKey(attribute)) attribute = LookupOidName(attribute);
                    attributeTypes.Add(attribute.ToUpper());

                    attributeValues.Add(value);
                    string sep = ReadDistinguishedNamePart(dnEnumerator);
                    // The loop ends cleanly only when no token and no text remain. A null
                    // separator with text left throws and falls to the catch.
                    if (sep == null && dnEnumerator.C() == 0) break;
                    else if (!sep.Equals(",")) return dn;
                }

                // Normalize attribute names and decode hex values
                for (int i = 0; i < attributeTypes.r(); i++)
                {
                    // Synonyms collapse to one spelling: S to ST, EMAIL and EMAILADDRESS to E,
                    // TITLE to T. Equal names then compare equal in the sort.
                    if (((string)attributeTypes.W(i)).Equals("S")) attributeTypes.Y("ST", i);
                    if (((string)attributeTypes.W(i)).Equals("EMAIL")) attributeTypes.Y("E", i);
                    if (((string)attributeTypes.W(i)).Equals("EMAILADDRESS")) attributeTypes.Y("E", i);
                    if (((string)attributeTypes.W(i)).Equals("TITLE")) attributeTypes.Y("T", i);
                    // The text after '#' is converted by StringUtil.Dc, parsed as an ASN.1 value
                    // and rendered by FormatRdnValue.
                    if (((string)attributeValues.W(i)).StartsWith("#"))
                    {
                        string str = StringUtil.L((string)attributeValues.W(i), 1);
                        AsnValue iin = new AsnValue();
                        iin.r(false);
                        iin.j(StringUtil.Dc(str));
                        str = FormatRdnValue(iin);
                        attributeValues.Y(str, i);
                    }
                }

                // Sort attributes
                for (int i = 0; i < attributeTypes.r(); i++)
                {
                    // Bubble sort that moves both lists in step, ordering by type and then by
                    // value for equal types. string.CompareTo compares culture-sensitively.
                    for (int j = attributeTypes.r() - 1; j > i; j--)
                    {
                        string swapAttribute = (string)attributeTypes.W(j - 1);
                        string nowAttribute = (string)attributeTypes.W(j);
                        string swapValue = (string)attributeValues.W(j - 1);
                        string nowValue = (string)attributeValues.W(j);
                        if (swapAttribute.CompareTo(nowAttribute) > 0 || (swapAttribute.CompareTo(nowAttribute) == 0 && swapValue.CompareTo(nowValue) > 0))
                        {
                            attributeTypes.Y(nowAttribute, j - 1);
                            attributeValues.Y(nowValue, j - 1);
                            attributeTypes.Y(swapAttribute, j);
                            attributeValues.Y(swapValue, j);
                        }
                    }

                }

                for (int i = 0; i < attributeTypes.r(); i++)
                {
                    if (res.Length > 0) res += ",";
                    res += attributeTypes.W(i) + "=" + attributeValues.W(i);
                }
            }
            catch (System.Exception) {
                res = dn;
            }
            return res;
        }

        /// <summary>
        /// True when query occurs in distinguishedName as given. Otherwise query is rebuilt into s
        /// and searched again. Spaces at the start of each component are skipped, and each unquoted
        /// comma resets cur and is handled by s.X with ", ".
        /// </summary>
        public static bool IsSubjectMatch(string query, string distinguishedName)
        {
            if (distinguishedName.IndexOf(query) >= 0)
            {
                return true;
            }
            TextAccumulator s = new TextAccumulator();
            int cur = 0;
            bool quote = false;
            for (int i = 0; i < query.Length; i++)
            {
                char c = query[i];
                // cur is 0 at the start and right after each unquoted comma, so only a component's
                // leading spaces are dropped. A '"' toggles quote, which keeps commas inside
                // quotes as plain characters.
                if (cur == 0 && c == ' ')
                {
                }
                else
                {
                    if (!quote && c == ',')
                    {
                        cur = 0;
                        s.X(0, ", ");
                    }
                    else
                    {
                        if (c == '"') quote = !quote;
                        s.w(cur++, new char[] { c });
                    }
                }
            }
            return (distinguishedName.IndexOf(s.r()) >= 0);
        }

        public static bool IsValidOid(string val)
        {
            int count = 0;
            int countDots = 0;
            for (int i = 0; i < val.Length; i++)
            {
                char c = val[i];
                if (c >= '0' && c <= '9')
                {
                    count++;
                }
                else
                    if (c == '.')
                    {
                        if (count == 0) return false;
                        count = 0;
                        countDots++;
                    }
                    else
                    {
                        return false;
                    }
            }
            return ((countDots > 0) && (count > 0));
        }
        public static string SignatureAlgorithmName(string sha)
        {
            // Maps known signature OIDs to display names. The two SHA-1 RSA OIDs get different
            // names, both 1.3.101 OIDs give EdDSA, and any other OID is handed to vJ.
            if (sha.Equals("1.3.14.3.2.29")) return "sha1RSA";
            else if (sha.Equals("1.2.840.113549.1.1.5")) return "RSA_SHA1RSA";
            else if (sha.Equals("1.2.840.10040.4.3")) return "DATA_STRUCTURE";
            else if (sha.Equals("1.2.840.113549.1.1.4")) return "RSA_MD5";
            else if (sha.Equals("1.2.840.10045.4.1")) return "ECDSA_SHA1";
            else if (sha.Equals("1.2.840.10045.4.3.1")) return "ECDSA_SHA224";
            else if (sha.Equals("1.2.840.10045.4.3.2")) return "ECDSA_SHA256";
            else if (sha.Equals("1.2.840.10045.4.3.3")) return "ECDSA_SHA384";
            else if (sha.Equals("1.2.840.10045.4.3.4")) return "ECDSA_SHA512";
            else if (sha.Equals("1.3.101.112") || sha.Equals("1.3.101.113")) return "EdDSA";
            else if (sha.Equals("1.2.840.113549.1.1.10")) return "RSASSA_PSS";
            return vJ(sha);
        }
    }
}
