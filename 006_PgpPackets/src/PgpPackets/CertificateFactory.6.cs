/*
 * Exports a loaded CertificateStore to a chosen text or binary format, generates new key pairs,
 * and reads keys and certificates from DER structures, XML, PEM text and PuTTY key files.
 * ExportCertificate picks a branch from the format string, uses the store's Has/Can predicates to
 * choose certificate, public-key or private-key output, and calls itself again for PEM. On the
 * reading side, ReadLine, IsBase64Line, SkipToWhitespace and ParsePemHeaders serve the
 * ParsePemBlocks state machine, which fills three parallel lists that ReadPemBlock then searches.
 * ParsePuttyKeyFile also uses ReadLine. GenerateKeyParameters, ParseXmlKey and GetKeyTypeFromOid
 * share the key type codes 1 RSA, 2 DSA, 3 ECDSA and 4 EdDSA.
 */
using System;
using System.Collections;

namespace PgpPackets
{
    internal sealed partial class CertificateFactory
    {
        public static string DefaultComment;

        /// <summary>
        /// Dispatches on the format name d, and p asks for private material. An empty store is
        /// refused first. A store backed by PKCS#11 cannot give out private keys. If a branch
        /// matches but none of its inner cases returns (for example PFX with nothing usable, or XML
        /// with no certificate and no active key), control reaches the final throw, which reports
        /// the format as unsupported. Error code 288 marks a store that cannot be exported this
        /// way, and 292 marks an unknown format.
        /// </summary>
        public static byte[] ExportCertificate(CertificateStore c, string d, bool p, string ab, System.Collections.Hashtable ac)
        {
            if (c.IsEmpty()) throw new PgpException(288, "A valid certificate must be loaded before exporting.");
            if (p && c.HasPkcs11Store()) throw new PgpException(288, "Cannot export PKCS#11 certificate's private key");

            // The caller's "Comment" option, or an empty string. Only the OpenSSH public,
            // SSH2PublicKey and PPK branches use it. The OpenSSH private branch reads the key's
            // own "comment" attribute instead.
            string commentStr = HashtableHelper.b(ac, "Comment") == null ? "" : (string)HashtableHelper.b(ac, "Comment");

            // Auto checks the cases in order: private output when it is asked for and present,
            // then any certificate form, then a bare public key as PKCS8.
            if (StringUtil.G(d, "Auto"))
            {
                if (c.HasPrivateKey() && p)
                {
                    return ClientConstants.zh;
                }
                else if (c.HasCertificate() || c.HasCertificateChain() || c.HasPrivateKey())
                {
                    // A store with a certificate, a chain or a private key ends up here when p is
                    // false. The certificate bytes are passed to StringUtil.d with the CERTIFICATE
                    // label.
                    return StringUtil.d(c.GetCertificateBytes(), "CERTIFICATE");
                }
                else if (c.HasPublicKey())
                {
                    if (p)
                    {
                        if (!c.CanExportEcdsa()) throw new PgpException(288, "Cannot export public key to PKCS8 private key format.");
                        return StringUtil.DG(ExportPkcs8Private(c.GetActiveKey(), ab));
                    }
                    else
                    {
                        return StringUtil.DG(ExportPkcs8Public(c.GetActiveKey()));
                    }
                }
            }
            else if (StringUtil.G(d, "PFX") || StringUtil.G(d, "PKCS12"))
            {
                if (c.HasPrivateKey()) return ClientConstants.zh;
                else if (c.HasPublicKey())
                {
                    // The FakeCertSubject option is cast straight to string, so a missing entry
                    // gives a null subject for CreateSelfSignedCertificate. A bare public key is
                    // wrapped in a generated certificate because this PKCS#12 path exports
                    // certificates.
                    object obj = HashtableHelper.b(ac, "FakeCertSubject");
                    string fakeSubj = (string)obj;
                    Certificate dn = CreateSelfSignedCertificate(c.GetActiveKey(), fakeSubj);
                    // When the active key reports key data, only the generated certificate goes
                    // into the PKCS#12 output. Otherwise the key object is passed along as well.
                    if (c.GetActiveKey().HasKeyData()) return ExportPkcs12(dn, ab, null, null);
                    return ExportPkcs12(dn, ab, c.GetActiveKey(), null);
                }
                else if (c.HasCertificate())
                {
                    return ExportPkcs12(c.CurrentCertificate().Structure.CertificateValue, ab, null, null);
                }
            }
            else if (StringUtil.G(d, "P7B"))
            {
                // An existing chain is returned in its stored encoding. Otherwise a new PKCS#7
                // structure is built around the single certificate.
                if (c.HasCertificateChain()) return c.GetEncodedKey();
                else if (c.HasPublicKey()) throw new PgpException(288, "Cannot export key to P7B format.");

                Asn1ContentInfo ee = Pkcs7Builder.s();
                Pkcs7Builder.C(ee, c.GetCertificateBytes());
                return ee.h();
            }
            else if (StringUtil.G(d, "X509"))
            {
                if (c.HasPublicKey()) throw new PgpException(288, "Cannot export key to X509 format.");
                return StringUtil.d(c.GetCertificateBytes(), "CERTIFICATE");
            }
            else if (StringUtil.G(d, "XML"))
            {
                // A certificate or chain takes this branch whatever p is. A store that has only a
                // private key takes it when p is false. The output is the base64 certificate
                // inside X509Data/X509Certificate elements.
                if ((!p && c.HasPrivateKey()) || c.HasCertificateChain() || c.HasCertificate())
                    return StringUtil.DG("<X509Data><X509Certificate>" + StringUtil.Dn(StringUtil.t(c.GetCertificateBytes())) + "</X509Certificate></X509Data>");
                if (c.GetActiveKey() != null)
                {
                    if (p && !c.CanExportEcdsa()) throw new PgpException(288, "Cannot export public key to XML private key format.");

                    // RSA and DSA keys are written as XML with or without the private fields,
                    // depending on p. EC and Ed keys reach the throw below.
                    if (c.CanExportRsa())
                        return p ? StringUtil.DG(RsaToXml(c.ExportRsaPrivateParameters(), true)) : StringUtil.DG(RsaToXml(c.ExportRsaParameters(), false));
                    if (c.CanExportDsa())
                        return p ? StringUtil.DG(DsaToXml(c.ExportDsaPrivateParameters(), true)) : StringUtil.DG(DsaToXml(c.ExportDsaParameters(), false));

                    throw new PgpException(288, "Cannot export ECDSA key or EdDSA key to XML format.");
                }
            }
            else if (StringUtil.G(d, "PKCS8"))
            {
                if (c.GetActiveKey() == null) throw new PgpException(288, "Cannot export certificate to PKCS8 format.");

                if (p)
                {
                    if (!c.CanExportEcdsa()) throw new PgpException(288, "Cannot export public key to PKCS8 private key format.");
                    return StringUtil.DG(ExportPkcs8Private(c.GetActiveKey(), ab));
                }
                return StringUtil.DG(ExportPkcs8Public(c.GetActiveKey()));
            }
            else if (StringUtil.G(d, "PEM"))
            {
                if (p)
                {
                    // PEM has no encoder of its own. It calls ExportCertificate again with a
                    // concrete format: private output becomes PKCS1 for RSA or DSA keys and PKCS8
                    // for any other key. For example, an Ed25519 key with p set is re-exported as
                    // "PKCS8", true.
                    return ExportCertificate(c, (c.GetActiveKey().IsRsa() || c.GetActiveKey().IsDsa()) ? "PKCS1" : "PKCS8", true, ab, ac);
                }
                else if (c.CurrentCertificate() != null)
                {
                    // With no private key requested, a present certificate wins over the key and
                    // is written as X509.
                    return ExportCertificate(c, "X509", false, ab, ac);
                }
                else if (c.GetActiveKey() != null)
                {
                    return ExportCertificate(c, (c.GetActiveKey().IsRsa() || c.GetActiveKey().IsDsa()) ? "PKCS1" : "PKCS8", false, ab, ac);
                }
            }
            else if (StringUtil.G(d, "PKCS1"))
            {
                if (c.GetActiveKey() == null) throw new PgpException(288, "Cannot export certificate to PKCS1 format.");

                if (p)
                {
                    if (!c.CanExportEcdsa()) throw new PgpException(288, "Cannot export public key to PKCS1/PEM private key format.");
                    return StringUtil.DG(ExportPkcs1Private(c.GetActiveKey(), ab));
                }
                return StringUtil.DG(ExportPkcs1Public(c.GetActiveKey()));
            }
            else if (d.ToLower().StartsWith("openssh"))
            {
                if (c.GetActiveKey() == null) throw new PgpException(288, "Cannot export certificate to OpenSSH format.");

                if (p)
                {
                    if (!c.CanExportEcdsa()) throw new PgpException(288, "Cannot export public key to OpenSSHPrivateKey format.");
                    string comment = HashtableHelper.b(c.GetActiveKey().Attributes, "comment") == null ? "" : (string)HashtableHelper.b(c.GetActiveKey().Attributes, "comment");
                    return StringUtil.DG(ExportOpenSshPrivateKey(c.GetActiveKey(), ab, comment));
                }
                else
                {
                    // An optional second '|'-separated token sets the line length passed to
                    // ExportSshPublicKey. For example, "openssh|64" gives 64, and a bare "openssh"
                    // gives the default 72. A token that is not a number makes int.Parse throw
                    // FormatException.
                    string[] toks = StringUtil.R(d, "|", true);
                    int lineLen = (toks.Length > 1 ? int.Parse(toks[1]) : 72);
                    return StringUtil.DG(ExportSshPublicKey(c.GetActiveKey(), false, lineLen, commentStr));
                }
            }
            else if (d.ToLower().StartsWith("ssh2publickey"))
            {
                if (c.GetActiveKey() == null) throw new PgpException(288, "Cannot export certificate to SSH2PublicKey format.");

                // Same optional "|length" suffix as the OpenSSH branch, with 72 as the default.
                // The true argument is the only difference from the OpenSSH public export call.
                string[] toks = StringUtil.R(d, "|", true);
                int lineLen = (toks.Length > 1 ? int.Parse(toks[1]) : 72);
                return StringUtil.DG(ExportSshPublicKey(c.GetActiveKey(), true, lineLen, commentStr));
            }
            else if (StringUtil.G(d, "JWK"))
            {
                if (c.GetActiveKey() == null) throw new PgpException(288, "Cannot export certificate to JWK format.");

                // This replaces the active key's Attributes with the caller's CertAttrs option
                // before any check. The change therefore stays on the store's key even when the
                // private-key check below throws.
                c.GetActiveKey().Attributes = (System.Collections.Hashtable)HashtableHelper.b(ac, "CertAttrs");
                if (p && !c.CanExportEcdsa()) throw new PgpException(288, "Cannot export public key to JWK private key format.");
                return StringUtil.DG(ToJwk(c.GetActiveKey(), p));
            }
            else if (StringUtil.G(d, "PPK"))
            {
                if (c.GetActiveKey() == null) throw new PgpException(288, "Cannot export certificate to PPK format.");
                // PPK always takes the private-key check, even though p is not consulted here.
                if (!c.CanExportEcdsa()) throw new PgpException(288, "Cannot export public key to PPK format.");
                return EncodePpkFile(c.GetActiveKey(), ab, commentStr);
            }
            throw new PgpException(292, "Unsupported export format: " + d);
        }

        /// <summary>
        /// Builds a new AsymmetricKeyStore from an algorithm name c. d is handed to CryptoHelper.Y
        /// for RSA and DSA and is not used for the curve types. KeyFormat is set to 1 for RSA, 2
        /// for DSA, 3 for ECDSA and 4 for EdDSA, the same codes GetKeyTypeFromOid returns. A name
        /// that matches no supported algorithm throws CryptographicException.
        /// </summary>
        public static AsymmetricKeyStore GenerateKeyParameters(string c, int d) //GenerateKey
        {
            AsymmetricKeyStore dT = new AsymmetricKeyStore();
            if (StringUtil.G(c, "RSA"))
            {
                System.Security.Cryptography.AsymmetricAlgorithm oq = CryptoHelper.U("RSA");
                CryptoHelper.Y(oq, d);
                System.Security.Cryptography.RSAParameters s = (System.Security.Cryptography.RSAParameters)CryptoHelper.W(oq, true);
                dT.KeyFormat = 1;
                dT.RsaParams = s;
            }
            else if (StringUtil.G(c, "DSA"))
            {
                System.Security.Cryptography.AsymmetricAlgorithm oq = CryptoHelper.U("DSA");
                CryptoHelper.Y(oq, d);
                System.Security.Cryptography.DSAParameters s = (System.Security.Cryptography.DSAParameters)CryptoHelper.W(oq, true);
                dT.KeyFormat = 2;
                dT.DsaParams = s;
            }
            else if (c.ToUpper().StartsWith("ECDSA"))
            {
                // The curve is chosen by exact name. For example, "ECDSA_P384" gives curve index 1
                // and KeyFormat 3, while "ECDSA_P224" passes the prefix test but throws here.
                int keyType;
                if (StringUtil.G(c, "ECDSA_P256")) keyType = 0;
                else if (StringUtil.G(c, "ECDSA_P384")) keyType = 1;
                else if (StringUtil.G(c, "ECDSA_P521")) keyType = 2;
                else throw new System.Security.Cryptography.CryptographicException("Unsupported public key algorithm.");

                System.Security.Cryptography.AsymmetricAlgorithm oq = CryptoHelper.U("ECDSA");
                ((EcDhKeyAgreement)oq).y(keyType);
                CurveKeyPair s = (CurveKeyPair)CryptoHelper.W(oq, true);
                dT.KeyFormat = 3;
                dT.EcParams = s;
            }
            else if (c.ToUpper().StartsWith("ED"))
            {
                int keyType;
                if (StringUtil.G(c, "Ed25519")) keyType = 3;
                else if (StringUtil.G(c, "Ed448")) keyType = 4;
                else throw new System.Security.Cryptography.CryptographicException("Unsupported public key algorithm.");

                // Ed25519 and Ed448 also use the "ECDSA" algorithm object, told apart only by
                // curve indexes 3 and 4. Their parameters are stored in EdParams rather than
                // EcParams.
                System.Security.Cryptography.AsymmetricAlgorithm oq = CryptoHelper.U("ECDSA");
                ((EcDhKeyAgreement)oq).y(keyType);
                CurveKeyPair s = (CurveKeyPair)CryptoHelper.W(oq, true);
                dT.KeyFormat = 4;
                dT.EdParams = s;
            }
            else
            {
                throw new System.Security.Cryptography.CryptographicException("Unsupported public key algorithm.");
            }
            return dT;
        }

        /// <summary>
        /// Drops one leading zero byte and keeps the remaining c.Length - 1 bytes. Any other array
        /// is returned as the same instance. c must hold at least one byte, otherwise the c[0] read
        /// throws.
        /// </summary>
        private static byte[] StripLeadingZero(byte[] c)
        {
            if (c[0] == (byte)0) return StringUtil.s(c, 1, c.Length - 1);
            return c;
        }

        /// <summary>
        /// Follows the DER layout SEQUENCE { SEQUENCE { OID ... } ... }, the shape of a
        /// SubjectPublicKeyInfo. It returns the inner OID from eG(), and returns an empty string
        /// when the tags do not match or any exception is raised while parsing.
        /// </summary>
        public static string ReadKeyAlgorithmOid(byte[] c)
        {
            try
            {
                Asn1Builder asn = new Asn1Builder(c);
                asn.ew();
                // Tag 0x30 is an ASN.1 SEQUENCE and 0x06 an OBJECT IDENTIFIER. Both are tested
                // before descending, so inputs with other shapes fall through to the empty result.
                if (asn.eL() > 0 && asn.ex(0).l == 0x30)
                {
                    asn.ex(0).ew();
                    if (asn.ex(0).eL() > 0 && asn.ex(0).ex(0).l == 0x06)
                        return asn.ex(0).ex(0).eG();
                }
            }
            catch (Exception)
            {
                // Do nothing.
            }

            return "";
        }

        /// <summary>
        /// Like ReadKeyAlgorithmOid, but it expects an INTEGER (tag 0x02) first and the algorithm
        /// SEQUENCE second, the shape of a PKCS#8 PrivateKeyInfo. Malformed input or a parse
        /// exception gives an empty string.
        /// </summary>
        public static string ReadVersionedAlgorithmOid(byte[] c)
        {
            try
            {
                Asn1Builder asn = new Asn1Builder(c);
                asn.ew();
                if (asn.eL() >= 2 && asn.ex(0).l == 0x02 && asn.ex(1).l == 0x30)
                {
                    asn.ex(1).ew();
                    if (asn.ex(1).eL() > 0 && asn.ex(1).ex(0).l == 0x06)
                        return asn.ex(1).ex(0).eG();
                }
            }
            catch (Exception)
            {
                // Do nothing.
            }

            return "";
        }

        /// <summary>
        /// Maps a key algorithm OID to the store's key type code. Both Ed25519 and Ed448 give 4,
        /// and any other OID, including an empty string from the readers above, gives 0. c must not
        /// be null, because c.Equals is called on it.
        /// </summary>
        public static int GetKeyTypeFromOid(string c)
        {
            int ok = 0;
            if (c.Equals("1.2.840.113549.1.1.1")) // RSA
            {
                ok = 1;
            }
            else if (c.Equals("1.2.840.10040.4.1")) // DSA
            {
                ok = 2;
            }
            else if (c.Equals("1.2.840.10045.2.1")) // ECDSA
            {
                ok = 3;
            }
            else if (c.Equals("1.3.101.112") || c.Equals("1.3.101.113")) // Ed25519 or Ed448
            {
                ok = 4;
            }
            else
            {
                ok = 0;
            }
            return ok;
        }

        /// <summary>
        /// Appends c to p, then builds candidate entries from the strings qO returns for d. It
        /// keeps appending the candidate whose normalized ug() equals the current entry's
        /// normalized uD() and for which VerifySignedData accepts the pair, then continues from
        /// that candidate. Each accepted candidate is removed from the pool, so none can be added
        /// twice and a loop of entries cannot repeat forever.
        /// </summary>
        public static void BuildCertificateChain(CsrResult c, string d, PacketList p)
        {
            p.Add(c);
            if (StringUtil.Dz(d)) return;
            string[] ab = qO(d);
            PacketList ok = new PacketList();
            for (int i = 0; i < ab.Length; i++)
            {
                CsrResult aq = new CsrResult(7, ab[i], "", "*");
                ok.Add(aq);
            }
            CsrResult at = c;
            while (true)
            {
                string str = NormalizeDistinguishedName(at.uD());
                int i = 0;
                while (i < ok.r())
                {
                    CsrResult aq = (CsrResult)ok.W(i);
                    try
                    {
                        if (NormalizeDistinguishedName(aq.ug()).Equals(str) && VerifySignedData(at.uY(), aq.uY()))
                        {
                            at = aq;
                            p.Add(aq);
                            break;
                        }
                    }
                    catch (System.Security.Cryptography.CryptographicException)
                    {
                        break;
                    }
                    i++;
                }
                // No candidate matched, so the chain ends with whatever has been appended to p so
                // far.
                if (i >= ok.r())
                {
                    return;
                }
                else
                {
                    ok.n(i);
                }
            }
        }

        /// <summary>
        /// Two nulls are equal, and one null is never equal to an array. Otherwise both arrays
        /// become BigNumber values with sign 1 and the result comes from BigNumber.Equals, not from
        /// a byte-by-byte comparison.
        /// </summary>
        public static bool BytesEqual(byte[] c, byte[] d)
        {
            if (c == null && d == null) return true;
            if (c == null) return false;
            if (d == null) return false;

            BigNumber bi1 = new BigNumber(1, c);
            BigNumber bi2 = new BigNumber(1, d);
            return bi1.Equals(bi2);
        }

        /// <summary>
        /// Reads explicit EC domain parameters in this order: a field element that becomes
        /// AlgorithmId, the curve coefficients bi1 and bi2 with optional bytes2, the encoded base
        /// point, the value bi0, and an optional cofactor. These are combined into KeyParameters.
        /// </summary>
        public static KeyParameters ParseEcKeyInfo(byte[] c)
        {
            KeyParameters ok = null;
            Asn1Builder asn = new Asn1Builder(c);
            asn.L();
            Asn1Builder asn0 = new Asn1Builder(asn.eY());
            asn0.ev();
            BigNumber bi = new BigNumber(1, asn0.eY());
            AlgorithmId obj = new AlgorithmId(bi);

            Asn1Builder asn1 = new Asn1Builder(asn.eY());
            BigNumber bi1 = new BigNumber(1, asn1.eY());
            BigNumber bi2 = new BigNumber(1, asn1.eY());
            byte[] bytes2 = null;
            if (!asn1.n())
            {
                bytes2 = asn1.ee();
            }
            EcCurve par = new EcCurve(obj, bi1, bi2, bytes2);

            byte[] bytes0 = asn.eY();
            // The point must use the uncompressed 0x04 || X || Y encoding with X and Y of equal
            // size. For example, a 65-byte point gives keyLen 32 for each coordinate. Compressed
            // points with a first byte of 0x02 or 0x03 are rejected.
            int keyLen = (bytes0.Length - 1) / 2;
            byte[] x = new byte[keyLen];
            byte[] y = new byte[keyLen];
            if (bytes0[0] == 4)
            {
                ArrayUtil.u(bytes0, 1, x, 0, keyLen);
                ArrayUtil.u(bytes0, 1 + keyLen, y, 0, keyLen);
            }
            else
            {
                throw new PgpException("Unsupported ECPoint format.");
            }
            EcPoint pok = new EcPoint(new BigNumber(1, x), new BigNumber(1, y));
            BigNumber bi0 = new BigNumber(1, asn.eY());

            // The ECCurve cofactor is optional in the case of NIST curves
            int cofactor = 1;
            if (!asn.n())
            {
                cofactor = asn.L();
            }

            ok = new KeyParameters(par, pok, bi0, cofactor);

            return ok;
        }

        /// <summary>
        /// Parses XML text and sorts what it finds into two lists: certificates from X509Data go to
        /// d, and RSA or DSA key stores go to p. Input that names none of the three element types
        /// throws, and so does input in which no certificate or key is found.
        /// </summary>
        public static void ParseXmlKey(string c, PacketList d, PacketList p)
        {
            if (c.IndexOf("DSAKeyValue") >= 0 ||
                c.IndexOf("RSAKeyValue") >= 0 ||
                c.IndexOf("X509Data") >= 0)
            {
                MarkupParser qe = new MarkupParser(null, new object());
                qe.SetCollectDom(true);
                qe.AppendText(c);

                PacketList ad = new PacketList();
                if (qe.rootNode != null) ad.Add(qe.rootNode);
                // ad works as a stack: the last node is taken and removed. Children are pushed in
                // order, so siblings are visited in reverse. An element that is itself X509Data,
                // RSAKeyValue or DSAKeyValue is not searched below.
                while (ad.r() > 0)
                {
                    ElementNode aj = (ElementNode)ad.W(ad.r() - 1);
                    ad.n(ad.r() - 1);

                    if (aj.x("X509Data"))
                    {
                        ElementNode ak = aj.b("X509Certificate");
                        if (ak != null)
                        {
                            string base64 = (ak.x());
                            d.Add(new CertificateEntry(StringUtil.G(base64)));
                        }
                    }
                    else if (aj.x("RSAKeyValue"))
                    {
                        AsymmetricKeyStore rk = new AsymmetricKeyStore();
                        rk.KeyFormat = 1;
                        // Only Modulus, Exponent, D, P, Q and InverseQ are read, matched by
                        // element name. Any other child is skipped and the matching RSAParameters
                        // field keeps its default.
                        for (int i = 0; i < aj.K(); i++)
                        {
                            ElementNode am = aj.f(i);
                            if (am.x("Modulus")) rk.RsaParams.Modulus = StringUtil.G(am.x());
                            else if (am.x("Exponent")) rk.RsaParams.Exponent = StringUtil.G(am.x());
                            else if (am.x("D")) rk.RsaParams.D = StringUtil.G(am.x());
                            else if (am.x("P")) rk.RsaParams.P = StringUtil.G(am.x());
                            else if (am.x("Q")) rk.RsaParams.Q = StringUtil.G(am.x());
                            else if (am.x("InverseQ")) rk.RsaParams.InverseQ = StringUtil.G(am.x());
                        }
                        p.Add(rk);
                    }
                    else if (aj.x("DSAKeyValue"))
                    {
                        AsymmetricKeyStore rX2 = new AsymmetricKeyStore();
                        rX2.KeyFormat = 2;
                        // The DSA fields P, Q, G, Y and X are filled the same way, and other
                        // children are ignored.
                        for (int i = 0; i < aj.K(); i++)
                        {
                            ElementNode aq = aj.f(i);
                            if (aq.x("P")) rX2.DsaParams.P = StringUtil.G(aq.x());
                            else if (aq.x("Q")) rX2.DsaParams.Q = StringUtil.G(aq.x());
                            else if (aq.x("G")) rX2.DsaParams.G = StringUtil.G(aq.x());
                            else if (aq.x("Y")) rX2.DsaParams.Y = StringUtil.G(aq.x());
                            else if (aq.x("X")) rX2.DsaParams.X = StringUtil.G(aq.x());
                        }
                        p.Add(rX2);
                    }
                    else if (aj.K() > 0)
                    {
                        for (int i = 0; i < aj.K(); i++)
                        {
                            ad.Add(aj.f(i));
                        }
                    }
                }
                if (d.r() == 0 && p.r() == 0)
                {
                    throw new PgpException(271, "Cannot open certificate store: XML encoding method is unknown.");
                }
            }
            else
            {
                throw new PgpException(271, "Cannot open certificate store: XML encoding method is unknown.");
            }
        }

        /// <summary>
        /// Returns the index of the first non-null entry whose subject matches d exactly or after
        /// normalization. If there is none, it returns the first entry whose subject contains d,
        /// ignoring case, and -1 when nothing matches. A null, empty or "*" pattern returns the
        /// first non-null entry.
        /// </summary>
        public static int FindCertificateIndex(PacketList c, string d) //FindCertificateBySubject
        {
            if (c.r() == 0) return -1;

            int idx = -1;
            for (int i = 0; i < c.r(); i++)
            {
                if (c.W(i) == null) continue;

                CertificateChoice cfi = (CertificateChoice)c.W(i);
                string subj = ToDistinguishedName(cfi.CertificateValue.Tbs.ass.o);
                if (d == null || (d.Length == 0) || d.Equals("*")) return i;

                if (IsSubjectMatch(subj, d) || IsSubjectMatch(NormalizeDistinguishedName(subj), NormalizeDistinguishedName(d))) return i;

                // The substring fallback records only the first hit. The loop keeps going in case
                // a later entry matches exactly, which takes precedence.
                if ((idx < 0) && (subj.ToLower().Contains(d.ToLower()) || NormalizeDistinguishedName(subj).ToLower().Contains(NormalizeDistinguishedName(d.ToLower())))) idx = i;

            }
            return idx;
        }

        /// <summary>
        /// Stores the line that starts at d in p[0] and returns the index just past its terminator.
        /// CRLF, a lone CR and a lone LF each end a line. For example, "ab\r\ncd" read from 0 gives
        /// "ab" and returns 4. At the end of the string it returns c.Length.
        /// </summary>
        private static int ReadLine(string c, int d, string[] p)
        {
            p[0] = "";
            int pos = d;
            while (pos < c.Length && c[pos] != '\r' && c[pos] != '\n') pos++;
            p[0] = StringUtil.q(c, d, pos);
            if (pos + 1 < c.Length && c[pos] == '\r' && c[pos + 1] == '\n') return pos + 2;
            if (pos < c.Length) return pos + 1;
            return pos;
        }

        /// <summary>
        /// Allows only the base64 alphabet, plus '=' as the last character or '==' as the last two.
        /// "QQ==" passes and "Q=Q" fails. An empty line also passes, so blank lines inside a PEM
        /// body are accepted and do not end it.
        /// </summary>
        private static bool IsBase64Line(string c)
        {
            for (int i = 0; i < c.Length; i++)
            {
                char ch = c[i];
                if ((ch >= '0' && ch <= '9') || (ch >= 'a' && ch <= 'z') || (ch >= 'A' && ch <= 'Z') || ch == '/' || ch == '+')
                    continue;
                else if (ch == '=' && i + 1 == c.Length)
                    return true;
                else if (ch == '=' && (i + 2 == c.Length) && (c[i + 1] == '=') == true)
                    return true;
                else
                    return false;
            }
            return true;
        }

        /// <summary>
        /// Despite the name, this skips spaces, tabs, CR and LF and returns the first other index,
        /// or c.Length.
        /// </summary>
        private static int SkipToWhitespace(string c, int d)
        {
            while (d < c.Length && (c[d] == ' ' || c[d] == '\t' || c[d] == '\r' || c[d] == '\n')) d++;
            return d;
        }

        /// <summary>
        /// Splits RFC 1421-style "Name: value" lines separated by CRLF into a table. A backslash
        /// just before CRLF joins the next line onto the value, and the spaces right after the
        /// colon are dropped. For example, "Proc-Type: 4,ENCRYPTED\r\nDEK-Info: x" gives two
        /// entries. It returns null when no pair was found.
        /// </summary>
        private static System.Collections.Hashtable ParsePemHeaders(string c)
        {
            System.Collections.Hashtable ok = new System.Collections.Hashtable();

            if ((c != null) && (c.Length > 0))
            {
                int num = 0;
                while (num < c.Length && c.IndexOf(':', num) > 0)
                {
                    string text = "";
                    string str2 = "";
                    while (c[num] != ':')
                    {
                        text = text + c[num];
                        num++;
                    }
                    num++;
                    while (num < c.Length && c[num] == ' ')
                    {
                        num++;
                    }
                    while (num < c.Length && c[num] != '\r')
                    {
                        if ((c[num] == '\\') && (((num + 2) < c.Length) && ((c[num + 1] == '\r') && (c[num + 2] == '\n'))))
                        {
                            num += 3;
                        }
                        else
                        {
                            str2 = str2 + c[num];
                            num++;
                        }
                    }
                    // This skips the CRLF after the value. Each line must end in CR followed by
                    // LF, or be the last line.
                    num += 2;
                    text.Trim();
                    str2.Trim();
                    HashtableHelper.t(ok, text, str2);
                }
            }
            return ((ok.Count <= 0) ? null : ok);
        }

        /// <summary>
        /// A state machine that collects every PEM block in c. Block labels go to d, header tables
        /// (null when a block has none) go to p, and decoded body bytes go to ab, all three at the
        /// same index. Any malformed line sets tag and stops the scan, and blocks already collected
        /// are kept. It returns true when at least one block was collected.
        /// </summary>
        public static bool ParsePemBlocks(string c, PacketList d, PacketList p, PacketList ab)
        {
            int pos = 0;
            int len = c.Length;
            int state = 0;
            string des = "";
            System.Collections.Hashtable hashtable = null;
            byte[] bytes = null;
            string[] text = { "" };
            string str = "";
            string tag = null;
            ByteBuffer2 buffer = null;
            while (pos < len)
            {
                switch (state)
                {
                    // State 0 skips text until it finds a line that both starts and ends with
                    // dashes, so any preamble is ignored.
                    case 0:
                        {
                            des = "";
                            str = "";
                            pos = SkipToWhitespace(c, pos);
                            pos = ReadLine(c, pos, text);
                            text[0] = text[0].Trim();
                            if (text[0].StartsWith("----") && text[0].EndsWith("----"))
                            {
                                state = 1;
                                goto case 1;
                            }
                            break;
                        }
                    case 1:
                        {
                            string s = text[0];
                            // The leading dashes are counted into str, and there must be 4 or 5
                            // with the same run at the end. For example, "-----BEGIN
                            // CERTIFICATE-----" gives str "-----" and label "CERTIFICATE".
                            for (int i = 0; i < s.Length && s[i] == '-'; i++)
                            {
                                str = str + s[i];
                            }
                            if (((str.Length == 4) || (str.Length == 5)) && s.EndsWith(str))
                            {
                                s = StringUtil.q(s, str.Length, s.Length - str.Length).Trim();
                                if (s.StartsWith("BEGIN "))
                                {
                                    des = StringUtil.L(s, "BEGIN ".Length).Trim();
                                    state = 2;
                                    break;
                                }
                            }
                            tag = ("Invalid begin: " + s);
                            break;
                        }
                    case 2:
                        {
                            // pos is not advanced here, so this only looks ahead at the next line.
                            // States 3 and 4 read the same line again, and it decides whether the
                            // block starts with headers or with body data.
                            ReadLine(c, pos, text);
                            text[0] = text[0].Trim();
                            buffer = new ByteBuffer2();
                            hashtable = null;
                            if (IsBase64Line(text[0]))
                            {
                                state = 4;
                            }
                            else if (text[0].Contains(":"))
                            {
                                state = 3;
                            }
                            else
                            {
                                tag = "Invalid PEM line: " + text[0];
                            }
                            break;
                        }
                    case 3:
                        {
                            pos = ReadLine(c, pos, text);
                            text[0] = text[0].Trim();
                            // A blank line, or a base64 line that follows a header not ending in a
                            // backslash, ends the headers and sends the parser to the body state.
                            // Other lines are collected with CRLF between them, which is the form
                            // ParsePemHeaders expects.
                            if (text[0].Length > 0)
                            {
                                if (!buffer.q("\\") && IsBase64Line(text[0]))
                                {
                                    hashtable = ParsePemHeaders(buffer.r());
                                    buffer.W(text[0]);
                                    state = 4;
                                }
                                else
                                {
                                    if (buffer.C() > 0)
                                    {
                                        buffer.L("\r\n");
                                    }
                                    buffer.L(text[0]);
                                }
                            }
                            else
                            {
                                hashtable = ParsePemHeaders(buffer.r());
                                buffer.j();
                                state = 4;
                            }
                            break;
                        }
                    case 4:
                        {
                            pos = ReadLine(c, pos, text);
                            text[0] = text[0].Trim();
                            // Body lines are appended until the first line that is not base64.
                            // That line has already been read and must be the END line checked in
                            // state 5.
                            if (IsBase64Line(text[0]))
                            {
                                buffer.L(text[0]);
                                break;
                            }
                            bytes = StringUtil.G(buffer.ToString());
                            state = 5;
                            goto case 5;
                        }
                    case 5:
                        {
                            string str2 = text[0];
                            // The END line must use the same dash run and the same label as BEGIN.
                            // For example, BEGIN CERTIFICATE followed by END PUBLIC KEY stops
                            // parsing, and that block is not recorded.
                            if ((str2.StartsWith(str) && (str2.EndsWith(str) == true)))
                            {
                                str2 = StringUtil.q(str2, str.Length, str2.Length - str.Length).Trim();
                                if (str2.Equals("END " + des))
                                {
                                    d.Add(des);
                                    p.Add(hashtable);
                                    ab.Add(bytes);
                                    state = 0;
                                    break;
                                }
                            }
                            tag = ("Invalid end: " + str2);
                            break;
                        }
                }
                if (tag != null)
                {
                    break;
                }
            }
            return d.r() > 0;
        }

        /// <summary>
        /// Quick text check for both the BEGIN and END markers first, then a full parse. It returns
        /// the bytes of the first block whose label equals d exactly, such as "RSA PRIVATE KEY",
        /// and returns null when there is no such block or parsing finds no block.
        /// </summary>
        public static byte[] ReadPemBlock(string c, string d)
        {
            if (c.Contains("BEGIN " + d) && c.Contains("END " + d))
            {
                PacketList ab = new PacketList();
                PacketList p2 = new PacketList();
                PacketList d2 = new PacketList();
                bool ok = ParsePemBlocks(c, ab, p2, d2);
                if (!ok) return null;

                for (int i = 0; i < ab.r(); i++)
                {
                    if (d.Equals(ab.W(i))) return (byte[])d2.W(i);
                }
            }
            return null;
        }

        /// <summary>
        /// Collects every "Name: value" line into d, splitting at the first colon, so "Comment:
        /// a:b" stores "a:b". After a Public-Lines or Private-Lines header, that many following
        /// lines are joined into p["Public"] or p["Private"]. A count that is not a number makes
        /// int.Parse throw FormatException. It returns true only when the fields required for the
        /// file version are present.
        /// </summary>
        public static bool ParsePuttyKeyFile(string c, System.Collections.Hashtable d, System.Collections.Hashtable p) //VerifyPuTTYPrivateKeyFormat
        {
            int pos = 0;
            int len = c.Length;
            string[] text = { "" };
            while (pos < len)
            {
                pos = ReadLine(c, pos, text);
                text[0] = text[0].Trim();
                if (text[0].Contains(":"))
                {
                    int num2 = text[0].IndexOf(":");
                    string s = text[0].Substring(0, num2).Trim();
                    string s1 = text[0].Substring(num2 + 1).Trim();
                    HashtableHelper.t(d, s, s1);
                    if (s.Equals("Public-Lines"))
                    {
                        int numLines = int.Parse(s1);
                        s1 = "";
                        for (int i = 0; i < numLines; ++i)
                        {
                            pos = ReadLine(c, pos, text);
                            text[0] = text[0].Trim();
                            s1 += text[0];
                        }
                        HashtableHelper.t(p, "Public", s1);
                    }
                    if (s.Equals("Private-Lines"))
                    {
                        int numLines = int.Parse(s1);
                        s1 = "";
                        for (int i = 0; i < numLines; ++i)
                        {
                            pos = ReadLine(c, pos, text);
                            text[0] = text[0].Trim();
                            s1 += text[0];
                        }
                        HashtableHelper.t(p, "Private", s1);
                    }
                }
            }
            // Version 3 requires the common fields and a known key type. aes256-cbc also requires
            // Key-Derivation and the four Argon2 fields. "none" passes, and any other Encryption
            // value fails.
            if (d.ContainsKey("PuTTY-User-Key-File-3"))
            {
                if (!d.ContainsKey("Encryption") || !d.ContainsKey("Comment") || !d.ContainsKey("Public-Lines") ||
                    !d.ContainsKey("Private-Lines") || !d.ContainsKey("Private-MAC")) return false;

                string keyType = (string)HashtableHelper.b(d, "PuTTY-User-Key-File-3");
                if (!(keyType.Equals("ssh-rsa") || keyType.Equals("ssh-dsa") || keyType.Equals("ssh-dss") || keyType.Equals("ssh-ed25519") ||
                    keyType.Equals("ssh-ed448") || keyType.Equals("ecdsa-sha2-nistp256") || keyType.Equals("ecdsa-sha2-nistp384") ||
                    keyType.Equals("ecdsa-sha2-nistp521"))) return false;

                string encType = (string)HashtableHelper.b(d, "Encryption");
                if (encType.Equals("aes256-cbc"))
                {
                    return d.ContainsKey("Key-Derivation") && d.ContainsKey("Argon2-Memory") && d.ContainsKey("Argon2-Passes") &&
                        d.ContainsKey("Argon2-Parallelism") && d.ContainsKey("Argon2-Salt");
                }
                else if (encType.Equals("none"))
                {
                    return true;
                }
            }
            else
            {
                // Versions 1 and 2 need the same fields and key types, with no Argon2 fields, and
                // accept Encryption of aes256-cbc or none.
                if (d.ContainsKey("PuTTY-User-Key-File-1") || d.ContainsKey("PuTTY-User-Key-File-2"))
                {
                    if (!d.ContainsKey("Encryption") || !d.ContainsKey("Comment") || !d.ContainsKey("Public-Lines") ||
                        !d.ContainsKey("Private-Lines") || !d.ContainsKey("Private-MAC")) return false;

                    string keyType = d.ContainsKey("PuTTY-User-Key-File-1") ? (string)HashtableHelper.b(d, "PuTTY-User-Key-File-1") :
                        (string)HashtableHelper.b(d, "PuTTY-User-Key-File-2");
                    if (!(keyType.Equals("ssh-rsa") || keyType.Equals("ssh-dsa") || keyType.Equals("ssh-dss") || keyType.Equals("ssh-ed25519") ||
                        keyType.Equals("ssh-ed448") || keyType.Equals("ecdsa-sha2-nistp256") || keyType.Equals("ecdsa-sha2-nistp384") ||
                        keyType.Equals("ecdsa-sha2-nistp521"))) return false;

                    string encType = (string)HashtableHelper.b(d, "Encryption");
                    if (encType.Equals("aes256-cbc") || encType.Equals("none")) return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Passes c, d and p to G with the last three arguments null.
        /// </summary>
        public static void ExportRawKey(CertificateStore c, byte[] d, string p) => G(c, d, p, null, null, null);
    }
}
