/*
 * Turns dotted OID strings into short names and writes RSA and DSA key parameters out as byte
 * arrays or PEM-labelled strings, using Asn1Builder and StringUtil. MapOidToName is a standalone
 * lookup. Each key export starts a new Asn1Builder and decides from the private components present
 * whether the key is private. It then appends every non-empty parameter array in a fixed order and
 * either returns the builder's bytes or hands them to StringUtil with a label. The Pem methods
 * call their Der counterparts with pem set to true and turn the resulting bytes into a string, and
 * ExportRsaPkcs8Pem nests the unlabelled ExportRsaDer output inside an outer builder next to an
 * algorithm builder.
 */
using System;

namespace PgpPackets {
    internal sealed partial class CertificateFactory {
        public static string DefaultComment;
        /// <summary>
        /// Tests the input against each literal in turn with a chain of exact string comparisons
        /// and returns the name of the first match. A null oid throws NullReferenceException at the
        /// first Equals call, because the method is called on the argument itself.
        /// </summary>
        public static string MapOidToName(string oid) {
            // string.Equals is an ordinal, case-sensitive, whole-string comparison, so a parent
            // arc never matches its children. For example, "1.2.840.113549" returns "RSA" only for
            // exactly that input, while "1.2.840.113549.1.1.1" runs on to the "RSA_RSA" branch.
            // The order of the checks therefore does not affect which name is returned.
            if (oid.Equals("1.2.840.113549")) return "RSA";
            if (oid.Equals("1.2.840.113549.1")) return "PKCS";
            if (oid.Equals("1.2.840.113549.2")) return "RSA_HASH";
            if (oid.Equals("1.2.840.113549.3")) return "RSA_ENCRYPT";
            if (oid.Equals("1.2.840.113549.1.1")) return "PKCS_1";
            if (oid.Equals("1.2.840.113549.1.2")) return "PKCS_2";
            if (oid.Equals("1.2.840.113549.1.3")) return "PKCS_3";
            if (oid.Equals("1.2.840.113549.1.4")) return "PKCS_4";
            if (oid.Equals("1.2.840.113549.1.5")) return "PKCS_5";
            if (oid.Equals("1.2.840.113549.1.6")) return "PKCS_6";
            if (oid.Equals("1.2.840.113549.1.7")) return "PKCS_7";
            if (oid.Equals("1.2.840.113549.1.8")) return "PKCS_8";
            if (oid.Equals("1.2.840.113549.1.9")) return "PKCS_9";
            if (oid.Equals("1.2.840.113549.1.10")) return "PKCS_10";
            if (oid.Equals("1.2.840.113549.1.12")) return "PKCS_12";
            if (oid.Equals("1.2.840.113549.1.1.2")) return "RSA_MD2";
            if (oid.Equals("1.2.840.113549.1.1.3")) return "RSA_MD4";
            if (oid.Equals("1.2.840.113549.1.1.4")) return "RSA_MD5";
            if (oid.Equals("1.2.840.113549.1.1.1")) return "RSA_RSA";
            if (oid.Equals("1.2.840.113549.1.1.5")) return "RSA_SHA1RSA";
            if (oid.Equals("1.2.840.113549.1.1.6")) return "RSA_SETOAEP_RSA";
            if (oid.Equals("1.2.840.113549.1.1.11")) return "RSA_SHA256RSA";
            if (oid.Equals("1.2.840.113549.1.1.12")) return "RSA_SHA384RSA";
            if (oid.Equals("1.2.840.113549.1.1.13")) return "RSA_SHA512RSA";
            if (oid.Equals("1.2.840.113549.1.1.14")) return "RSA_SHA224RSA";
            if (oid.Equals("1.2.840.113549.1.3.1")) return "RSA_DH";
            if (oid.Equals("1.2.840.113549.1.7.1")) return "RSA_data";
            if (oid.Equals("1.2.840.113549.1.7.2")) return "RSA_signedData";
            if (oid.Equals("1.2.840.113549.1.7.3")) return "RSA_envelopedData";
            if (oid.Equals("1.2.840.113549.1.7.4")) return "RSA_signEnvData";
            if (oid.Equals("1.2.840.113549.1.7.5")) return "RSA_digestedData";
            if (oid.Equals("1.2.840.113549.1.7.6")) return "RSA_encryptedData";
            if (oid.Equals("1.2.840.113549.1.9.1")) return "RSA_emailAddr";
            if (oid.Equals("1.2.840.113549.1.9.2")) return "RSA_unstructName";
            if (oid.Equals("1.2.840.113549.1.9.3")) return "RSA_contentType";
            if (oid.Equals("1.2.840.113549.1.9.4")) return "RSA_messageDigest";
            if (oid.Equals("1.2.840.113549.1.9.5")) return "RSA_signingTime";
            if (oid.Equals("1.2.840.113549.1.9.6")) return "RSA_counterSign";
            if (oid.Equals("1.2.840.113549.1.9.7")) return "RSA_challengePwd";
            if (oid.Equals("1.2.840.113549.1.9.8")) return "RSA_unstructAddr";
            if (oid.Equals("1.2.840.113549.1.9.9")) return "RSA_extCertAttrs";
            if (oid.Equals("1.2.840.113549.1.9.15")) return "RSA_SMIMECapabilities";
            if (oid.Equals("1.2.840.113549.1.9.15.1")) return "RSA_preferSignedData";
            if (oid.Equals("1.2.840.113549.3.2")) return "RSA_RC2CBC";
            if (oid.Equals("1.2.840.113549.3.4")) return "RSA_RC4";
            if (oid.Equals("1.2.840.113549.3.7")) return "RSA_DES_EDE3_CBC";
            if (oid.Equals("1.2.840.113549.3.9")) return "RSA_RC5_CBCPad";
            if (oid.Equals("1.2.840.10046")) return "ANSI_x942";
            // The concatenated literal is compared as the joined string, so this branch matches
            // only "1.2.840.10046.2.1". The same holds for every "prefix" + ".suffix" form below.
            if (oid.Equals("1.2.840.10046" + ".2.1")) return "ANSI_x942_DH";
            if (oid.Equals("1.2.840.10040")) return "X957";
            if (oid.Equals("1.2.840.10040" + ".4.1")) return "X957_DSA";
            if (oid.Equals("1.2.840.10040" + ".4.3")) return "DATA_STRUCTURE";
            if (oid.Equals("2.16.840.1.101.3.4.3.2")) return "dsa-with-sha256";
            if (oid.Equals("2.5")) return "DS";
            if (oid.Equals("2.5" + ".8")) return "DSALG";
            if (oid.Equals("2.5" + ".8.1")) return "DSALG_CRPT";
            if (oid.Equals("2.5" + ".8.2")) return "DSALG_HASH";
            if (oid.Equals("2.5" + ".8.3")) return "DSALG_SIGN";
            if (oid.Equals("2.5" + ".8.1.1")) return "DSALG_RSA";
            if (oid.Equals("1.3.14")) return "OIW";
            if (oid.Equals("1.3.14.3.2")) return "OIWSEC";
            if (oid.Equals("1.3.14.3.2" + ".2")) return "OIWSEC_md4RSA";
            if (oid.Equals("1.3.14.3.2" + ".3")) return "OIWSEC_md5RSA";
            if (oid.Equals("1.3.14.3.2" + ".4")) return "OIWSEC_md4RSA2";
            if (oid.Equals("1.3.14.3.2" + ".6")) return "OIWSEC_desECB";
            if (oid.Equals("1.3.14.3.2" + ".7")) return "OIWSEC_desCBC";
            if (oid.Equals("1.3.14.3.2" + ".8")) return "OIWSEC_desOFB";
            if (oid.Equals("1.3.14.3.2" + ".9")) return "OIWSEC_desCFB";
            if (oid.Equals("1.3.14.3.2" + ".10")) return "OIWSEC_desMAC";
            if (oid.Equals("1.3.14.3.2" + ".11")) return "OIWSEC_rsaSign";
            if (oid.Equals("1.3.14.3.2" + ".12")) return "OIWSEC_dsa";
            if (oid.Equals("1.3.14.3.2" + ".13")) return "OIWSEC_shaDSA";
            if (oid.Equals("1.3.14.3.2" + ".14")) return "OIWSEC_mdc2RSA";
            if (oid.Equals("1.3.14.3.2" + ".15")) return "OIWSEC_shaRSA";
            if (oid.Equals("1.3.14.3.2" + ".16")) return "OIWSEC_dhCommMod";
            if (oid.Equals("1.3.14.3.2" + ".17")) return "OIWSEC_desEDE";
            if (oid.Equals("1.3.14.3.2" + ".18")) return "OIWSEC_sha";
            if (oid.Equals("1.3.14.3.2" + ".19")) return "OIWSEC_mdc2";
            if (oid.Equals("1.3.14.3.2" + ".20")) return "OIWSEC_dsaComm";
            if (oid.Equals("1.3.14.3.2" + ".21")) return "OIWSEC_dsaCommSHA";
            if (oid.Equals("1.3.14.3.2" + ".22")) return "OIWSEC_rsaXchg";
            if (oid.Equals("1.3.14.3.2" + ".23")) return "OIWSEC_keyHashSeal";
            if (oid.Equals("1.3.14.3.2" + ".24")) return "OIWSEC_md2RSASign";
            if (oid.Equals("1.3.14.3.2" + ".25")) return "OIWSEC_md5RSASign";
            if (oid.Equals("1.3.14.3.2" + ".26")) return "OIWSEC_sha1";
            if (oid.Equals("1.3.14.3.2" + ".27")) return "OIWSEC_dsaSHA1";
            if (oid.Equals("1.3.14.3.2" + ".28")) return "OIWSEC_dsaCommSHA1";
            if (oid.Equals("1.3.14.3.2" + ".29")) return "OIWSEC_sha1RSASign";
            if (oid.Equals("1.3.14.7.2")) return "OIWDIR";
            if (oid.Equals("1.3.14.7.2" + ".1")) return "OIWDIR_CRPT";
            if (oid.Equals("1.3.14.7.2" + ".2")) return "OIWDIR_HASH";
            if (oid.Equals("1.3.14.7.2" + ".3")) return "OIWDIR_SIGN";
            if (oid.Equals("1.3.14.7.2.2.1")) return "OIWDIR_md2";
            if (oid.Equals("1.3.14.7.2.3.1")) return "OIWDIR_md2RSA";
            if (oid.Equals("2.16.840.1.101.2.1")) return "INFOSEC";
            if (oid.Equals("2.16.840.1.101.2.1" + ".1.1")) return "INFOSEC_sdnsSignature";
            if (oid.Equals("2.16.840.1.101.2.1" + ".1.2")) return "INFOSEC_mosaicSignature";
            if (oid.Equals("2.16.840.1.101.2.1" + ".1.3")) return "INFOSEC_sdnsConfidentiality";
            if (oid.Equals("2.16.840.1.101.2.1" + ".1.4")) return "INFOSEC_mosaicConfidentiality";
            if (oid.Equals("2.16.840.1.101.2.1" + ".1.5")) return "INFOSEC_sdnsIntegrity";
            if (oid.Equals("2.16.840.1.101.2.1" + ".1.6")) return "INFOSEC_mosaicIntegrity";
            if (oid.Equals("2.16.840.1.101.2.1" + ".1.7")) return "INFOSEC_sdnsTokenProtection";
            if (oid.Equals("2.16.840.1.101.2.1" + ".1.8")) return "INFOSEC_mosaicTokenProtection";
            if (oid.Equals("2.16.840.1.101.2.1" + ".1.9")) return "INFOSEC_sdnsKeyManagement";
            if (oid.Equals("2.16.840.1.101.2.1" + ".1.10")) return "INFOSEC_mosaicKeyManagement";
            if (oid.Equals("2.16.840.1.101.2.1" + ".1.11")) return "INFOSEC_sdnsKMandSig";
            if (oid.Equals("2.16.840.1.101.2.1" + ".1.12")) return "INFOSEC_mosaicKMandSig";
            if (oid.Equals("2.16.840.1.101.2.1" + ".1.13")) return "INFOSEC_SuiteASignature";
            if (oid.Equals("2.16.840.1.101.2.1" + ".1.14")) return "INFOSEC_SuiteAConfidentiality";
            if (oid.Equals("2.16.840.1.101.2.1" + ".1.15")) return "INFOSEC_SuiteAIntegrity";
            if (oid.Equals("2.16.840.1.101.2.1" + ".1.16")) return "INFOSEC_SuiteATokenProtection";
            if (oid.Equals("2.16.840.1.101.2.1" + ".1.17")) return "INFOSEC_SuiteAKeyManagement";
            if (oid.Equals("2.16.840.1.101.2.1" + ".1.18")) return "INFOSEC_SuiteAKMandSig";
            if (oid.Equals("2.16.840.1.101.2.1" + ".1.19")) return "INFOSEC_mosaicUpdatedSig";
            if (oid.Equals("2.16.840.1.101.2.1" + ".1.20")) return "INFOSEC_mosaicKMandUpdSig";
            if (oid.Equals("2.16.840.1.101.2.1" + ".1.21")) return "INFOSEC_mosaicUpdatedInteg";
            // Unknown OIDs come back unchanged rather than as null, so callers can always display
            // the result. For example, "1.2.3" returns "1.2.3".
            return oid;
        }
        /// <summary>
        /// StringUtil.DS receives the byte array that ExportRsaDer returns when pem is true,
        /// meaning the StringUtil.d output that carries the "RSA PRIVATE KEY" or "RSA PUBLIC KEY"
        /// label.
        /// </summary>
        public static string ExportRsaPem(System.Security.Cryptography.RSAParameters parameters) {
            return StringUtil.DS(ExportRsaDer(parameters, true));
        }
        /// <summary>
        /// Writes the key into a fresh builder and returns either the builder's raw bytes (pem
        /// false) or those bytes passed through StringUtil.d with a label (pem true).
        /// ExportRsaPkcs8Pem relies on the pem false form.
        /// </summary>
        public static byte[] ExportRsaDer(System.Security.Cryptography.RSAParameters parameters, bool pem) {
            Asn1Builder builder = new Asn1Builder();
            builder.ef();
            // A key counts as private if D is non-empty, or if P and Q are both non-empty. For
            // example, parameters holding only Modulus and Exponent give false, and adding D gives
            // true. ExportRsaPkcs8Pem repeats this exact test, so both methods agree on the same
            // input.
            bool isPrivate = ((parameters.D != null && parameters.D.Length > 0) || (parameters.P != null && parameters.P.Length > 0 && parameters.Q != null && parameters.Q.Length > 0));
            // The literal 0 goes to the builder only for private keys, ahead of every parameter
            // array. A public key starts directly with the modulus.
            if (isPrivate) {
                builder.o(0);
            }
            // Each component below is appended only when it is non-null and non-empty, in the
            // fixed order Modulus, Exponent, D, P, Q, DP, DQ, InverseQ. A public-only key
            // therefore produces just two arrays.
            if (parameters.Modulus != null && parameters.Modulus.Length > 0) {
                builder.h(parameters.Modulus);
            }
            if (parameters.Exponent != null && parameters.Exponent.Length > 0) {
                builder.h(parameters.Exponent);
            }
            if (parameters.D != null && parameters.D.Length > 0) {
                builder.h(parameters.D);
            }
            if (parameters.P != null && parameters.P.Length > 0) {
                builder.h(parameters.P);
            }
            if (parameters.Q != null && parameters.Q.Length > 0) {
                builder.h(parameters.Q);
            }
            if (parameters.DP != null && parameters.DP.Length > 0) {
                builder.h(parameters.DP);
            }
            if (parameters.DQ != null && parameters.DQ.Length > 0) {
                builder.h(parameters.DQ);
            }
            if (parameters.InverseQ != null && parameters.InverseQ.Length > 0) {
                builder.h(parameters.InverseQ);
            }
            // The label is chosen from the same isPrivate flag that controlled the leading 0. With
            // Modulus, Exponent and D set, the result is "RSA PRIVATE KEY"; with only Modulus and
            // Exponent, it is "RSA PUBLIC KEY".
            if (pem) return StringUtil.d(builder.eO(), "RSA " + (isPrivate ? "PRIVATE" : "PUBLIC") + " KEY");
            return builder.eO();
        }
        /// <summary>
        /// Same flow as ExportRsaPem: the labelled bytes from ExportDsaDer are turned into a string
        /// by StringUtil.DS.
        /// </summary>
        public static string ExportDsaPem(System.Security.Cryptography.DSAParameters parameters) {
            return StringUtil.DS(ExportDsaDer(parameters, true));
        }
        /// <summary>
        /// Mirrors ExportRsaDer for DSA, appending P, Q, G, Y and X in that order after the
        /// optional leading 0.
        /// </summary>
        public static byte[] ExportDsaDer(System.Security.Cryptography.DSAParameters parameters, bool pem) {
            Asn1Builder builder = new Asn1Builder();
            builder.ef();
            // Only X decides privacy here. P, Q, G and Y are shared by public and private keys, so
            // their presence makes no difference.
            bool isPrivate = (parameters.X != null && parameters.X.Length > 0);
            if (isPrivate) {
                builder.o(0);
            }
            if (parameters.P != null && parameters.P.Length > 0) {
                builder.h(parameters.P);
            }
            if (parameters.Q != null && parameters.Q.Length > 0) {
                builder.h(parameters.Q);
            }
            if (parameters.G != null && parameters.G.Length > 0) {
                builder.h(parameters.G);
            }
            if (parameters.Y != null && parameters.Y.Length > 0) {
                builder.h(parameters.Y);
            }
            // Uses the same null-and-length test as isPrivate, so X is appended exactly when the
            // leading 0 was also written.
            if (parameters.X != null && parameters.X.Length > 0) {
                builder.h(parameters.X);
            }
            // For example, parameters with X set are labelled "DSA PRIVATE KEY", while those with
            // only P, Q, G and Y are labelled "DSA PUBLIC KEY".
            if (pem) return StringUtil.d(builder.eO(), "DSA " + (isPrivate ? "PRIVATE" : "PUBLIC") + " KEY");
            return builder.eO();
        }
        /// <summary>
        /// Wraps the ExportRsaDer output in an outer builder together with a nested algorithm
        /// builder, and labels the result without the "RSA " prefix.
        /// </summary>
        public static string ExportRsaPkcs8Pem(System.Security.Cryptography.RSAParameters parameters) {
            Asn1Builder builder = new Asn1Builder();
            builder.ef();
            // Same private test as ExportRsaDer, so keyDer below starts with the 0 exactly when
            // this method also writes 0 to the outer builder.
            bool isPrivate = ((parameters.D != null && parameters.D.Length > 0) || (parameters.P != null && parameters.P.Length > 0 && parameters.Q != null && parameters.Q.Length > 0));
            // keyDer comes from a separate Asn1Builder created inside ExportRsaDer, so computing
            // it here, before the outer builder receives anything, does not change what the outer
            // builder holds.
            byte[] keyDer = ExportRsaDer(parameters, false);
            if (isPrivate) {
                builder.o(0);
            }
            Asn1Builder algorithm;
            algorithm = new Asn1Builder();
            algorithm.ef();
            // MapOidToName maps this same OID string to "RSA_RSA". It is the only entry passed to
            // the algorithm builder before eA.
            algorithm.b("1.2.840.113549.1.1.1");
            algorithm.eA();
            // The algorithm builder must be finished with eA before being passed to ee, so that
            // the outer builder receives it after the optional 0 and before the key bytes.
            builder.ee(algorithm);
            // Private and public keys add keyDer through different calls: r with 4 for private
            // keys and b with 3 for public ones. The argument order is the same in both branches.
            if (isPrivate) {
                builder.r(keyDer, 4);
            }
            else {
                builder.b(keyDer, 3);
            }
            // The label is "PRIVATE KEY" or "PUBLIC KEY" from the same isPrivate flag. The
            // labelled bytes from StringUtil.d are converted to the returned string by
            // StringUtil.DS, as in ExportRsaPem.
            return StringUtil.DS(StringUtil.d(builder.eO(), (isPrivate ? "PRIVATE" : "PUBLIC") + " KEY"));
        }
    }
}
