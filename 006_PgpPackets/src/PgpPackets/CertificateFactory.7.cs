/*
 * Turns raw certificate or key input into entries of a CertificateStore, and checks a server
 * certificate chain against trust, revocation, host name and signature-algorithm rules. ParseInput
 * first treats short input as a possible file name. It then either walks PEM blocks or, when there
 * are none, tries a fixed series of binary and text formats until one succeeds, reporting the
 * detected format through a one-slot array whose codes GetFormatName turns into names. VerifyChain
 * builds a chain from PEM strings, asks a CaList for trust, then calls CheckRevocation, which
 * downloads CRLs through FetchUrlBytes and uses SplitCertificates to read extra CA certificates.
 * IsAlgorithmAllowed filters the signature algorithm last.
 */
using System;
using System.Collections;
using System.Net;
using System.IO;

namespace PgpPackets {
    internal sealed partial class CertificateFactory {
        
        /// <summary>
        /// fromFile and format are optional one-element output arrays; a null array means the
        /// caller does not want that value. store.Reset() runs before any input is examined, and
        /// each recognized item goes to store.AddEntry as its own StoreEntry. Errors thrown while
        /// decoding a PEM block are not caught here, so the call stops part-way with earlier blocks
        /// already added.
        /// </summary>
        public static void ParseInput(CertificateStore store, byte[] data, string password, ByteBuffer2 log, bool[] fromFile, int[] format) {
            store.Reset();
            bool fromMemory = true;
            string fileName;
            string text;
            PacketList xmlCertificates;
            PacketList xmlKeys;
            PacketList pemTags;
            PacketList pemHeaders;
            PacketList pemBodies;
            CertificateEntry pemCertificate;
            AsymmetricKeyStore pemPrivateKey;
            int i;
            AsymmetricKeyStore key;
            string tag;
            Hashtable headers;
            byte[] body;
            CertificateChain chain;
            StoreEntry entry;
            CertificateEntry certificate;
            StoreEntry certEntry;
            string cipherName;
            byte[] iv;
            string[] dekInfo;
            Pkcs11Store pkcs11;
            byte[] pfx;
            Pkcs12Loader pkcs12;
            Exception error;

            // Defaults: not read from a file, and format 0 until some parser sets a code.
            if (fromFile != null) fromFile[0] = false;
            if (format != null) format[0] = 0;
            // Only inputs under 1024 bytes are checked as a possible file name. When
            // FileHandle(...).u() holds, data is replaced by the file's bytes and fromMemory
            // becomes false, which selects the file variant of each format code below.
            if (data.Length < 1024) {
                fileName = StringUtil.DK(data);
                if (new FileHandle(fileName).u()) {
                    if (log != null) log.L("Input data is in file format.\r\n");
                    data = CertificateFactory.ReadFileBytes(fileName);
                    if (fromFile != null) fromFile[0] = true;
                    fromMemory = false;
                }
            }
            // text is derived from data after any file read, and is what the PEM, XML, PPK, JWK
            // and OpenSSH-text parsers see.
            text = StringUtil.Dn(data);
            xmlCertificates = new PacketList();
            xmlKeys = new PacketList();
            pemTags = new PacketList();
            pemHeaders = new PacketList();
            pemBodies = new PacketList();
            // ParsePemBlocks fills three lists with one item per block at matching positions; the
            // loop reads tag, headers and body by the same index, so the lists must stay aligned.
            if (CertificateFactory.ParsePemBlocks(text, pemTags, pemHeaders, pemBodies)) {
                if (log != null) log.L("Parsed PEM input data successfully.\r\n");
                pemCertificate = null;
                pemPrivateKey = null;
                i = 0;
                for(; i < pemTags.r(); i++) {
                    // A fresh key holder per block, so a key decoded from one block never carries
                    // into the next.
                    key = new AsymmetricKeyStore();
                    tag = (string) pemTags.W(i);
                    headers = (Hashtable) pemHeaders.W(i);
                    body = (byte[]) pemBodies.W(i);

                    if (log != null) log.L("current tag: " + tag + "\r\n");
                    if (tag.Equals("PKCS7")) {
                        chain = new CertificateChain();
                        chain.LoadCertificates(body);
                        // Format codes come in pairs, here 12 for in-memory input and 11 for a
                        // file. Each later block overwrites format[0], so with several blocks the
                        // last recognized one decides the code.
                        if (format != null) format[0] = fromMemory ? 12 : 11;
                        entry = new StoreEntry();
                        entry.Chain = chain;
                        // P7B entries keep the whole input (data) as RawData, not just this
                        // block's body.
                        entry.RawData = data;
                        store.AddEntry(entry);
                    }
                    else if (tag.Equals("CERTIFICATE")) {
                        certificate = new CertificateEntry(body);
                        if (format != null) format[0] = fromMemory ? 7 : 6;
                        certEntry = new StoreEntry();
                        certEntry.Certificate = certificate;
                        // A certificate's RawData is StringUtil.d applied to the body with the
                        // "CERTIFICATE" label. Every key branch instead stores StringUtil.DG of
                        // the ExportPkcs8 output, so key entries share one export form whatever
                        // their source format.
                        certEntry.RawData = StringUtil.d(body, "CERTIFICATE");
                        store.AddEntry(certEntry);
                        // Remembered for the certificate-plus-key bundling after the loop; with
                        // several CERTIFICATE blocks only the last is kept.
                        pemCertificate = certificate;
                    }
                    else if (tag.Equals("SSH2 ENCRYPTED PRIVATE KEY")) {
                        // The password goes to the private-key decoders and the SECURITY KEY
                        // parser; the certificate and public-key branches don't use it.
                        CertificateFactory.DecodeSsh2EncryptedKey(key, body, password);
                        if (format != null) format[0] = fromMemory ? 7 : 6;
                        entry = new StoreEntry();
                        entry.Key = key;
                        entry.RawData = StringUtil.DG(CertificateFactory.ExportPkcs8(key));
                        store.AddEntry(entry);
                    }
                    else if (tag.Equals("SSH2 PUBLIC KEY")) {
                        CertificateFactory.DecodeSshPublicKeyBlob(key, body);
                        if (format != null) format[0] = fromMemory ? 7 : 6;
                        entry = new StoreEntry();
                        entry.Key = key;
                        entry.RawData = StringUtil.DG(CertificateFactory.ExportPkcs8(key));
                        store.AddEntry(entry);
                    }
                    else if (tag.Equals("OPENSSH PRIVATE KEY")) {
                        CertificateFactory.DecodeOpenSshPrivateKey(key, body, password);
                        if (format != null) format[0] = fromMemory ? 7 : 6;
                        entry = new StoreEntry();
                        entry.Key = key;
                        entry.RawData = StringUtil.DG(CertificateFactory.ExportPkcs8(key));
                        store.AddEntry(entry);
                    }
                    else if (tag.Equals("ENCRYPTED PRIVATE KEY") || tag.Equals("PRIVATE KEY")) {
                        // One call covers both labels: the fourth argument is true only for
                        // "ENCRYPTED PRIVATE KEY", so a plain "PRIVATE KEY" block is decoded with
                        // that flag false.
                        CertificateFactory.DecodeEncryptedPkcs8(key, body, false, tag.Equals("ENCRYPTED PRIVATE KEY"), password);
                        if (format != null) format[0] = fromMemory ? 7 : 6;
                        entry = new StoreEntry();
                        entry.Key = key;
                        entry.RawData = StringUtil.DG(CertificateFactory.ExportPkcs8(key));
                        store.AddEntry(entry);
                        // Only the PKCS#8 and the legacy RSA, DSA and EC private-key branches set
                        // pemPrivateKey; the SSH private-key branches do not, so they never take
                        // part in the bundling below.
                        pemPrivateKey = key;
                    }
                    else if (tag.Equals("PUBLIC KEY")) {
                        // The body is first run through StringUtil.d with its own label and then
                        // StringUtil.Dn, so DecodePublicKeyPem receives a string rather than the
                        // raw body bytes.
                        CertificateFactory.DecodePublicKeyPem(key, StringUtil.Dn(StringUtil.d(body, "PUBLIC KEY")));
                        if (format != null) format[0] = fromMemory ? 7 : 6;
                        entry = new StoreEntry();
                        entry.Key = key;
                        entry.RawData = StringUtil.DG(CertificateFactory.ExportPkcs8(key));
                        store.AddEntry(entry);
                    }
                    else {
                        // Legacy labels may carry a DEK-Info header. Its first comma-separated
                        // field becomes the cipher name and its second, after conversion, the IV;
                        // both stay null when the header is absent and are passed to
                        // DecryptPayload as they are.
                        cipherName = null;
                        iv = null;
                        if (headers != null && HashtableHelper.b(headers, "DEK-Info") != null) {
                            dekInfo = StringUtil.R((string) HashtableHelper.b(headers, "DEK-Info"), ",", true);
                            cipherName = dekInfo[0];
                            iv = StringUtil.j(8, StringUtil.DQ(dekInfo[1]));
                        }
                        if (tag.Equals("RSA PRIVATE KEY")) {
                            body = CertificateFactory.DecryptPayload(body, password, cipherName, iv, false);
                            // The second argument selects the key type per branch: 1 here for RSA,
                            // 2 for DSA and 3 for EC below.
                            CertificateFactory.DecodePrivateKeyDer(key, 1, body);
                            if (format != null) format[0] = fromMemory ? 7 : 6;
                            entry = new StoreEntry();
                            entry.Key = key;
                            entry.RawData = StringUtil.DG(CertificateFactory.ExportPkcs8(key));
                            store.AddEntry(entry);
                            pemPrivateKey = key;
                        }
                        else if (tag.Equals("DSA PRIVATE KEY")) {
                            body = CertificateFactory.DecryptPayload(body, password, cipherName, iv, false);
                            CertificateFactory.DecodePrivateKeyDer(key, 2, body);
                            if (format != null) format[0] = fromMemory ? 7 : 6;
                            entry = new StoreEntry();
                            entry.Key = key;
                            entry.RawData = StringUtil.DG(CertificateFactory.ExportPkcs8(key));
                            store.AddEntry(entry);
                            pemPrivateKey = key;
                        }
                        else if (tag.Equals("EC PRIVATE KEY")) {
                            body = CertificateFactory.DecryptPayload(body, password, cipherName, iv, false);
                            CertificateFactory.DecodePrivateKeyDer(key, 3, body);
                            if (format != null) format[0] = fromMemory ? 7 : 6;
                            entry = new StoreEntry();
                            entry.Key = key;
                            entry.RawData = StringUtil.DG(CertificateFactory.ExportPkcs8(key));
                            store.AddEntry(entry);
                            pemPrivateKey = key;
                        }
                        else if (tag.Equals("RSA PUBLIC KEY")) {
                            CertificateFactory.DecodePublicKeyPem(key, StringUtil.Dn(StringUtil.d(body, "RSA PUBLIC KEY")));
                            if (format != null) format[0] = fromMemory ? 7 : 6;
                            entry = new StoreEntry();
                            entry.Key = key;
                            entry.RawData = StringUtil.DG(CertificateFactory.ExportPkcs8(key));
                            store.AddEntry(entry);
                        }
                        else if (tag.Equals("DSA PUBLIC KEY")) {
                            CertificateFactory.DecodePublicKeyPem(key, StringUtil.Dn(StringUtil.d(body, "DSA PUBLIC KEY")));
                            if (format != null) format[0] = fromMemory ? 7 : 6;
                            entry = new StoreEntry();
                            entry.Key = key;
                            entry.RawData = StringUtil.DG(CertificateFactory.ExportPkcs8(key));
                            store.AddEntry(entry);
                        }
                        else if (tag.Equals("EC PUBLIC KEY")) {
                            CertificateFactory.DecodePublicKeyPem(key, StringUtil.Dn(StringUtil.d(body, "EC PUBLIC KEY")));
                            if (format != null) format[0] = fromMemory ? 7 : 6;
                            entry = new StoreEntry();
                            entry.Key = key;
                            entry.RawData = StringUtil.DG(CertificateFactory.ExportPkcs8(key));
                            store.AddEntry(entry);
                        }
                        else if (tag.Equals("SECURITY KEY")) {
                            // SECURITY KEY parses the whole input text, not just this block's
                            // body, and stores data as RawData. Its format code 20 has no
                            // memory/file variant.
                            pkcs11 = new Pkcs11Store();
                            pkcs11.ParsePkcs11Text(text, password);
                            if (format != null) format[0] = 20;
                            entry = new StoreEntry();
                            entry.Pkcs11Store = pkcs11;
                            entry.RawData = data;
                            store.AddEntry(entry);
                        }
                        else {
                            // Unrecognized labels are only logged; they add no entry and leave
                            // format[0] unchanged.
                            if (log != null) log.L("Unknown PEM tag (" + tag + ") was ignored.\r\n");
                        }
                    }
                }
                // When pemTags.r() is 2 and both a certificate and a private key were seen, the
                // certificate's Structure.s, the password and the key go to ExportPkcs12, and the
                // result is handed with the store to ExportRawKey. Example: a file holding
                // CERTIFICATE then RSA PRIVATE KEY gives two entries from the loop, then this
                // step, and format 6.
                if (pemTags.r() == 2 && pemCertificate != null && pemPrivateKey != null) {
                    pfx = CertificateFactory.ExportPkcs12(pemCertificate.Structure.s, password, pemPrivateKey, null);
                    CertificateFactory.ExportRawKey(store, pfx, password);
                    if (format != null) format[0] = fromMemory ? 7 : 6;
                }
            }
            else {
                // Non-PEM path. When the text passes IsBase64Text, data is replaced by
                // StringUtil.G(text), so the ASN.1 attempts see converted bytes; text keeps its
                // original form for the text-based attempts further down.
                if (CertificateFactory.IsBase64Text(text))
                    data = StringUtil.G(text);
                // The PFX, X.509 and P7B attempts run only when Asn1Builder.P accepts data;
                // otherwise control goes straight to the XML attempt.
                if (Asn1Builder.P(data, true)) {
                    // Attempts run in a fixed order and the first success returns; each failure is
                    // logged and the next one is tried.
                    try {
                        pkcs12 = new Pkcs12Loader();
                        pkcs12.ParseBundle(data, password);
                        if (format != null) format[0] = fromMemory ? 3 : 2;
                        entry = new StoreEntry();
                        entry.KeyBag = pkcs12;
                        entry.RawData = data;
                        store.AddEntry(entry);
                        if (log != null) log.L("Successfully parsed ASN.1 input data as PFX certificate.\r\n");
                        return;
                    }
                    catch (Exception ex) {
                        error = ex;
                        if (log != null) log.L("Parsing ASN.1 input data as PFX certificate failed: " + PgpException.b(error) + "\r\n");
                        // A PgpException with code 500 from the PFX loader stops the search. The
                        // format is reported as PFX, but no entry is added and later parsers are
                        // not tried.
                        if (error is PgpException && ((PgpException) error).L() == 500) {
                            if (format != null) format[0] = fromMemory ? 3 : 2;
                            return;
                        }
                    }
                    // X.509 attempt on the same bytes; RawData is built with StringUtil.d and the
                    // "CERTIFICATE" label, as in the PEM certificate branch.
                    try {
                        certificate = new CertificateEntry(data);
                        if (format != null) format[0] = fromMemory ? 7 : 6;
                        entry = new StoreEntry();
                        entry.Certificate = certificate;
                        entry.RawData = StringUtil.d(data, "CERTIFICATE");
                        store.AddEntry(entry);
                        if (log != null) log.L("Successfully parsed ASN.1 input data as X509 certificate.\r\n");
                        return;
                    }
                    catch (Exception ex) {
                        error = ex;
                        if (log != null) log.L("Parsing ASN.1 input data as X509 certificate failed: " + PgpException.b(error) + "\r\n");
                    }
                    // The same bytes are retried as a P7B chain, with format 12 in memory and 11
                    // from a file, matching the PEM "PKCS7" branch.
                    try {
                        chain = new CertificateChain();
                        chain.LoadCertificates(data);
                        if (format != null) format[0] = fromMemory ? 12 : 11;
                        entry = new StoreEntry();
                        entry.Chain = chain;
                        entry.RawData = data;
                        store.AddEntry(entry);
                        if (log != null) log.L("Successfully parsed ASN.1 input data as P7B certificate.\r\n");
                        return;
                    }
                    catch (Exception ex) {
                        error = ex;
                        if (log != null) log.L("Parsing ASN.1 input data as P7B certificate failed: " + PgpException.b(error) + "\r\n");
                    }
                }
                // ParseXmlKey may yield any number of certificates and keys, and each becomes its
                // own entry, certificates first. format[0] is set before the entries are added, so
                // a throw while adding leaves it at the XML code even though control moves on to
                // PPK.
                try {
                    ParseXmlKey(text, xmlCertificates, xmlKeys);
                    if (format != null) format[0] = fromMemory ? 17 : 16;
                    for(i = 0; i < xmlCertificates.r(); i++) {
                        entry = new StoreEntry();
                        entry.Certificate = (CertificateEntry) xmlCertificates.W(i);
                        entry.RawData = StringUtil.d(entry.Certificate.GetEncoded(), "CERTIFICATE");
                        store.AddEntry(entry);
                    }
                    for(i = 0; i < xmlKeys.r(); i++) {
                        entry = new StoreEntry();
                        entry.Key = (AsymmetricKeyStore) xmlKeys.W(i);
                        entry.RawData = StringUtil.DG(CertificateFactory.ExportPkcs8(entry.Key));
                        store.AddEntry(entry);
                    }
                    if (log != null) log.L("Successfully parsed ASCII input data as XML.\r\n");
                    return;
                }
                catch (Exception ex) {
                    error = ex;
                    if (log != null) log.L("Parsing input data as XML failed: " + PgpException.b(error) + "\r\n");
                }
                // PPK import uses the password and reads text, not data.
                try {
                    key = new AsymmetricKeyStore();
                    CertificateFactory.ImportPpk(key, text, password);
                    if (format != null) format[0] = fromMemory ? 15 : 14;
                    entry = new StoreEntry();
                    entry.Key = key;
                    entry.RawData = StringUtil.DG(CertificateFactory.ExportPkcs8(key));
                    store.AddEntry(entry);
                    if (log != null) log.L("Successfully parsed ASCII input data as PPK.\r\n");
                    return;
                }
                catch (Exception ex) {
                    error = ex;
                    if (log != null) log.L("Parsing input data as PPK failed: " + PgpException.b(error) + "\r\n");
                    // If the PPK failure message equals DecryptErrorText, the search stops and the
                    // format is still reported as PPK with no entry added, the same pattern as the
                    // PFX code 500 case.
                    if (PgpException.b(error).Equals(CertificateFactory.DecryptErrorText)) {
                        if (format != null) format[0] = fromMemory ? 15 : 14;
                        return;
                    }
                }
                try {
                    key = new AsymmetricKeyStore();
                    CertificateFactory.ImportJwk(key, text);
                    if (format != null) format[0] = fromMemory ? 19 : 18;
                    entry = new StoreEntry();
                    entry.Key = key;
                    entry.RawData = StringUtil.DG(CertificateFactory.ExportPkcs8(key));
                    store.AddEntry(entry);
                    if (log != null) log.L("Successfully parsed ASCII input data as JWK.\r\n");
                    return;
                }
                catch (Exception ex) {
                    error = ex;
                    if (log != null) log.L("Parsing input data as JWK failed: " + PgpException.b(error) + "\r\n");
                }
                // SSH public keys are tried twice, first as a text line and then as a raw blob
                // from data. Both report 10 in memory and 13 from a file, the one pair whose
                // in-memory code is the lower number.
                try {
                    key = new AsymmetricKeyStore();
                    CertificateFactory.DecodeSshPublicKeyText(key, text);
                    if (format != null) format[0] = fromMemory ? 10 : 13;
                    entry = new StoreEntry();
                    entry.Key = key;
                    entry.RawData = StringUtil.DG(CertificateFactory.ExportPkcs8(key));
                    store.AddEntry(entry);
                    if (log != null) log.L("Successfully parsed ASCII input data as OpenSSH public key.\r\n");
                    return;
                }
                catch (Exception ex) {
                    error = ex;
                    if (log != null) log.L("Parsing input data as OpenSSH public key failed: " + PgpException.b(error) + "\r\n");
                }
                try {
                    key = new AsymmetricKeyStore();
                    CertificateFactory.DecodeSshPublicKeyBlob(key, data);
                    if (format != null) format[0] = fromMemory ? 10 : 13;
                    entry = new StoreEntry();
                    entry.Key = key;
                    entry.RawData = StringUtil.DG(CertificateFactory.ExportPkcs8(key));
                    store.AddEntry(entry);
                    if (log != null) log.L("Successfully parsed ASCII input data as SSH public key without header.\r\n");
                    return;
                }
                catch (Exception ex) {
                    error = ex;
                    if (log != null) log.L("Parsing input data as SSH public key without header failed: " + PgpException.b(error) + "\r\n");
                }
                // No entry was added by the non-PEM path; format[0] is 0 unless the XML attempt
                // set it before failing.
                if (log != null) log.L("All attempts to parse the input data failed.\n");
            }
        }
        
        /// <summary>
        /// Decides whether text looks like line-wrapped base64: runs of A-Z, a-z, 0-9, '+' and '/',
        /// separated only by whitespace that includes a line break, optionally ending with one or
        /// two '='. Every alphabet or '=' character adds to count, which must end as a positive
        /// multiple of 4. Example: "QUJD\r\nRA==" counts 4 + 4 = 8 and passes the count test, while
        /// "QUJD RA==" fails because its gap holds no line break.
        /// </summary>
        public static bool IsBase64Text(string text) {
            int pos = 0;
            int length = text.Length;
            char ch = ' ';
            // If pos is already at or past the end after SkipToWhitespace, the text is rejected.
            pos = CertificateFactory.SkipToWhitespace(text, pos);
            if (pos >= length)
                return false;
            int count = 0;
            bool sawNewline = false;
            while (true) {
                // Consumes one run of alphabet characters; ch keeps the first character outside
                // the alphabet for the checks below.
                while (pos < length) {
                    ch = text[pos];
                    if (!(ch == '/' || ch == '+' || ch >= '0' && ch <= '9' || ch >= 'a' && ch <= 'z' || ch >= 'A' && ch <= 'Z'))
                        break;
                    pos++;
                    count++;
                }
                if (pos >= length) 
                    break;
                // Whitespace run: sawNewline records whether any CR or LF appeared in it. A run
                // that reaches the end ends the scan, while a run of only spaces or tabs between
                // alphabet characters rejects the text.
                if (ch == ' ' || ch == '\t' || ch == '\r' || ch == '\n') {
                    sawNewline = false;
                    while (pos < length && (ch == ' ' || ch == '\t' || ch == '\r' || ch == '\n')) {
                        sawNewline = sawNewline || (ch == '\r' || ch == '\n');
                        pos++;
                        if (pos < length)
                            ch = text[pos];
                    }
                    if (pos >= length) 
                        break;
                    if (!sawNewline) 
                        return false;
                    continue;
                }
                // Padding: one or two '=' are counted and scanning stops; whatever follows must
                // then let the final SkipToWhitespace call bring pos to the end.
                if (ch == '=') {
                    pos++;
                    count++;
                    if (pos < length && text[pos] == '=') {
                        pos++;
                        count++;
                    }
                    break;
                }
                // Any other character, such as '-' or '.', rejects the text.
                return false;
            }
            pos = CertificateFactory.SkipToWhitespace(text, pos);
            // Example: "QUJDRA=" counts 7, which is not a multiple of 4, so it fails.
            return pos >= length && count > 0 && count % 4 == 0;
        }
        
        /// <summary>
        /// Maps format codes to display names. The pairs match ParseInput's memory and file
        /// variants, and any value not listed gives "Unknown".
        /// </summary>
        public static string GetFormatName(int format) {
            if (format == 0)
                return "User";
            if (format == 1)
                return "Machine";
            if (format == 2 || format == 3)
                return "PFX";
            if (format == 4 || format == 5)
                return "JKS";
            if (format == 6 || format == 7)
                return "PEM";
            if (format == 8 || format == 9)
                return "Public Key";
            if (format == 11 || format == 12)
                return "P7B";
            if (format == 10 || format == 13)
                return "SSH Public Key";
            if (format == 14 || format == 15)
                return "PPK";
            if (format == 16 || format == 17)
                return "XML";
            if (format == 18 || format == 19)
                return "JWK";
            if (format == 99)
                return "Auto";
            return "Unknown";
        }
        
        /// <summary>
        /// Cuts text in front of each "-----BEGIN CERTIFICATE-----" marker. With markers at 0 and
        /// 50, the hit at 0 is not past start, so there is no cut there. The search resumes at 1
        /// and finds 50, StringUtil.q gets start 0 and index 50, and start becomes 50. The next
        /// search finds nothing, and StringUtil.L takes the rest from 50. Text before the first
        /// marker becomes a piece of its own, and text with no marker gives one piece.
        /// </summary>
        public static string[] SplitCertificates(string text) {
            HeaderList parts = new HeaderList();
            int start = 0;
            int index = 0;
            // index++ after each hit moves the search past the marker just found; without it
            // IndexOf would keep returning the same position.
            for(; true; index++) {
                index = text.IndexOf("-----BEGIN CERTIFICATE-----", index);
                if (index > start) {
                    parts.o(StringUtil.q(text, start, index));
                    start = index;
                }
                else if (index < 0) {
                    if (start >= 0) {
                        parts.o(StringUtil.L(text, start));
                    }
                    break;
                }
            }
            return parts.D();
        }
        
        /// <summary>
        /// Downloads url with a GET that follows redirects. Only a 200 response is read, in
        /// 4096-byte chunks; any other status or any exception returns whatever was collected,
        /// often an empty array. CheckRevocation passes the result straight to
        /// CertificateBag.Parse.
        /// </summary>
        private static byte[] FetchUrlBytes(string url) {
            HttpWebRequest request = null;
            HttpWebResponse response = null;
            MemoryStream output = new MemoryStream();
            Stream stream;
            byte[] chunk;
            int read;
            try {
                request = (HttpWebRequest) WebRequest.Create(url);
                request.Method = "GET";
                request.AllowAutoRedirect = true;
                response = (HttpWebResponse) request.GetResponse();
                if (response.StatusCode == HttpStatusCode.OK) {
                    stream = response.GetResponseStream();

                    chunk = new byte[4096];
                    read = stream.Read(chunk, 0, chunk.Length);
                    while (read > 0) {
                        output.Write(chunk, 0, read);
                        read = stream.Read(chunk, 0, chunk.Length);
                    }
                }
            }
            catch {
            }
            finally {
                // The response is closed whenever one was obtained, whether reading succeeded or
                // threw.
                if (response != null)
                    response.Close();
            }
            return output.ToArray();
        }
        
        /// <summary>
        /// Returns a status code and puts its message in status[0]; errors[0] is written only when
        /// an unexpected exception occurs. The trust and revocation steps run only if no validity
        /// failure was recorded, the server-name step only if nothing failed at all, and the
        /// algorithm check always runs and can replace any earlier code.
        /// </summary>
        public static uint VerifyChain(CsrResult certificate, PacketList chain, string caCertificates, string policy, int flags, string serverName, string allowedAlgorithms, string[] errors, string[] status, bool checkRevocation) {
            uint result = SslConstants.bco;
            status[0] = "OK";
            // Bit 1 of flags skips the validity-period check; otherwise a nonzero certificate.uI()
            // sets SslConstants.N and the validity message.
            if ((flags & 1) == 0) {
                int validity = certificate.uI();
                if (validity != 0) {
                    status[0] = "A required certificate is not within its validity period.";
                    result = SslConstants.N;
                }
            }
            // The chain strings are joined with CRLF; when chain.r() exceeds 1, a CsrResult built
            // from the joined text replaces the leaf as fullChain.
            string chainText = "";
            int i = 0;
            for(; i < chain.r(); i++) {
                if (chainText.Length > 0) {
                    chainText += "\r\n";
                }
                chainText += ((string) chain.W(i));
            }
            try {
                CaList caList = new CaList();
                CsrResult fullChain = certificate;
                if (chain.r() > 1 && chainText.Length > 0) {
                    fullChain = new CsrResult(9, chainText, "", certificate.ug());
                }
                if (result == SslConstants.bco) {
                    // Unless StringUtil.Dz(caCertificates) holds, each piece from
                    // SplitCertificates is wrapped in a CsrResult, and the list is handed to
                    // caList.m before the trust check.
                    if (!StringUtil.Dz(caCertificates)) {
                        string[] caCerts = CertificateFactory.SplitCertificates(caCertificates);
                        PacketList caCertList = new PacketList();
                        for(i = 0; i < caCerts.Length; i++) {
                            CsrResult caCert = new CsrResult(7, caCerts[i], "", "*");
                            caCertList.Add((object) caCert);
                        }
                        caList.m(caCertList);
                    }
                    // A nonzero caList.L result marks the root as untrusted with SslConstants.bcp,
                    // but revocation checking below still runs and can overwrite that result.
                    if (caList.L(fullChain, policy, flags) != 0) {
                        result = SslConstants.bcp;
                        status[0] = "A certification chain processed correctly but terminated in a root certificate not trusted by the trust provider.";
                    }
                    if (checkRevocation) {
                        try {
                            // Revocation order: the leaf at index 0, then chain entries from 1,
                            // then CA certificates from the second piece on. The index tells
                            // CheckRevocation where in fullChain to start looking for the issuer,
                            // and the first PgpException stops the rest, with its L() code and A()
                            // text becoming the result.
                            CertificateFactory.CheckRevocation(certificate, 0, fullChain, chain, caCertificates);
                            for(i = 1; i < chain.r(); i++) {
                                CsrResult link = new CsrResult(9, (string) chain.W(i), "", "*");
                                CertificateFactory.CheckRevocation(link, i, fullChain, chain, caCertificates);
                            }
                            if (!StringUtil.Dz(caCertificates)) {
                                string[] caCerts = CertificateFactory.SplitCertificates(caCertificates);
                                for(i = 1; i < caCerts.Length; i++) {
                                    CsrResult link = new CsrResult(9, caCerts[i], "", "*");
                                    CertificateFactory.CheckRevocation(link, i, fullChain, chain, caCertificates);
                                }
                            }
                        }
                        catch (PgpException ex) {
                            result = (uint) ex.L();
                            status[0] = ex.A();
                        }
                    }
                }
            }
            catch (Exception ex) {
                // Exceptions that are not PgpException, including those out of CheckRevocation,
                // land here. They set errors[0], and replace the result with bcp only if no
                // earlier failure was recorded.
                errors[0] = "Error verifying certificate chain: " + PgpException.b(ex);
                if (result == SslConstants.bco) {
                    result = SslConstants.bcp;
                    status[0] = errors[0];
                }
            }
            // If neither SslConstants.n on certificate.ug() nor SslConstants.j on certificate.uS()
            // accepts serverName, code 275 is set.
            if (result == SslConstants.bco) {
                if (!StringUtil.Dz(serverName) && !(SslConstants.n(certificate.ug(), serverName) || SslConstants.j(certificate.uS(), serverName))) {
                    result = 275u;
                    status[0] = "Server name does not match server certificate";
                }
            }
            // Runs whenever allowedAlgorithms is given and certificate.ju() is not null, and its
            // failures return 280 directly. Each recognized name, matched through StringUtil.G,
            // maps to a hash and signature pair for IsAlgorithmAllowed; for example
            // "RSA_SHA256RSA" checks "sha256" with "rsa".
            if (!StringUtil.Dz(allowedAlgorithms) && certificate != null && certificate.ju() != null) {
                string algorithm = certificate.ju().Trim();
                bool allowed = true;
                if (StringUtil.G(algorithm, "sha1RSA"))
                    allowed = IsAlgorithmAllowed(allowedAlgorithms, "sha1", "rsa");
                else if (StringUtil.G(algorithm, "DATA_STRUCTURE"))
                    allowed = IsAlgorithmAllowed(allowedAlgorithms, "sha1", "dsa");
                else if (StringUtil.G(algorithm, "dsa-with-sha256"))
                    allowed = IsAlgorithmAllowed(allowedAlgorithms, "sha256", "dsa");
                else if (StringUtil.G(algorithm, "RSA_MD5"))
                    allowed = IsAlgorithmAllowed(allowedAlgorithms, "md5", "rsa");
                else if (StringUtil.G(algorithm, "RSA_MD5RSA"))
                    allowed = IsAlgorithmAllowed(allowedAlgorithms, "md5", "rsa");
                else if (StringUtil.G(algorithm, "RSA_SHA1RSA"))
                    allowed = IsAlgorithmAllowed(allowedAlgorithms, "sha1", "rsa");
                else if (StringUtil.G(algorithm, "RSA_SHA256RSA"))
                    allowed = IsAlgorithmAllowed(allowedAlgorithms, "sha256", "rsa");
                else if (StringUtil.G(algorithm, "RSA_SHA384RSA"))
                    allowed = IsAlgorithmAllowed(allowedAlgorithms, "sha384", "rsa");
                else if (StringUtil.G(algorithm, "RSA_SHA512RSA"))
                    allowed = IsAlgorithmAllowed(allowedAlgorithms, "sha512", "rsa");
                else if (StringUtil.G(algorithm, "RSA_SHA224RSA"))
                    allowed = IsAlgorithmAllowed(allowedAlgorithms, "sha224", "rsa");
                else if (StringUtil.G(algorithm, "ECDSA_SHA1"))
                    allowed = IsAlgorithmAllowed(allowedAlgorithms, "sha1", "ecdsa");
                else if (StringUtil.G(algorithm, "ECDSA_SHA224"))
                    allowed = IsAlgorithmAllowed(allowedAlgorithms, "sha224", "ecdsa");
                else if (StringUtil.G(algorithm, "ECDSA_SHA256"))
                    allowed = IsAlgorithmAllowed(allowedAlgorithms, "sha256", "ecdsa");
                else if (StringUtil.G(algorithm, "ECDSA_SHA384"))
                    allowed = IsAlgorithmAllowed(allowedAlgorithms, "sha384", "ecdsa");
                else if (StringUtil.G(algorithm, "ECDSA_SHA512"))
                    allowed = IsAlgorithmAllowed(allowedAlgorithms, "sha512", "ecdsa");
                else {
                    // A name outside this list is refused with 280 even when allowedAlgorithms
                    // would accept everything, such as "all-all".
                    status[0] = "Unrecognized server certificate signature algorithm (" + algorithm + ").";
                    return 280u;
                }
                if (!allowed) {
                    status[0] = "Unsupported certificate signature algorithm (" + algorithm + "). Supported signature algorithms: " + allowedAlgorithms;
                    return 280u;
                }
            }
            return result;
        }
        
        /// <summary>
        /// For each http or https URL in certificate.uN(), downloads a CRL and finds its issuer by
        /// matching crl.SubjectName against normalized subject names. It verifies the CRL signature
        /// with that issuer and throws PgpException 280 if the certificate's serial is listed. URLs
        /// with other schemes, CRLs whose issuer isn't found and CRLs with no entries are skipped
        /// without error.
        /// </summary>
        private static void CheckRevocation(CsrResult certificate, int index, CsrResult fullChain, PacketList chain, string caCertificates) {
            PacketList urls = certificate.uN();
            int i = 0;
            for(; i < urls.r(); i++) {
                string url = ((string) urls.W(i)).Trim();
                if (url.StartsWith("http://") || url.StartsWith("https://")) {
                    CertificateBag crl = new CertificateBag();
                    crl.Parse(CertificateFactory.FetchUrlBytes(url));
                    CsrResult issuer = null;
                    // With more than one chain item, candidates come from fullChain.x() starting
                    // at index, so entries before the certificate being checked are not
                    // considered.
                    if (chain.r() > 1) {
                        CsrResult[] chainCerts = fullChain.x();
                        int j = index;
                        for(; j < chainCerts.Length; j++) {
                            CsrResult candidate = chainCerts[j];
                            string subject = CertificateFactory.NormalizeDistinguishedName(candidate.ug());
                            if (crl.SubjectName.Equals(subject)) {
                                issuer = candidate;
                                break;
                            }
                        }
                    }
                    // The CA certificates are searched, from their first piece, only when the
                    // chain gave no issuer.
                    if (issuer == null && !StringUtil.Dz(caCertificates)) {
                        string[] caCerts = CertificateFactory.SplitCertificates(caCertificates);
                        int j = 0;
                        for(; j < caCerts.Length; j++) {
                            CsrResult candidate = new CsrResult(7, caCerts[j], "", "*");
                            string subject = CertificateFactory.NormalizeDistinguishedName(candidate.ug());
                            if (crl.SubjectName.Equals(subject)) {
                                issuer = candidate;
                                break;
                            }
                        }
                    }
                    if (issuer == null)
                        continue;
                    // A CRL whose signature does not verify against the issuer aborts the whole
                    // verification with 280 rather than being skipped.
                    if (issuer != null && !CertificateFactory.VerifyRawSignature(crl.Signature, crl.RawContent, crl.EncryptionOid, issuer)) {
                        throw new PgpException(280, "Server CRL cert signature mismatched.");
                    }
                    if (crl.CertificateBytes.r() == 0)
                        continue;
                    // The serial from certificate.jL(), converted through StringUtil.Dc, is
                    // compared with BytesEqual against each listed entry. crl.FriendlyNames at the
                    // same position supplies the date in the message, so the two lists are read as
                    // parallel.
                    byte[] serial = StringUtil.Dc(certificate.jL());
                    int k = 0;
                    for(; k < crl.CertificateBytes.r(); k++) {
                        if (CertificateFactory.BytesEqual((byte[]) crl.CertificateBytes.W(k), serial)) {
                            throw new PgpException(280, "The certificate was revoked. The revocation date is: " + crl.FriendlyNames.W(k));
                        }
                    }
                }
            }
        }
        
        /// <summary>
        /// allowed is a comma list of "hash-signature" entries, such as "sha256-rsa, all-ecdsa".
        /// Entries that don't split into exactly two parts are ignored, names are lower-cased, and
        /// "all" matches anything on its side. The two flags latch independently across entries and
        /// the loop stops once both are set. So with "sha256-rsa, sha1-ecdsa", a sha1/rsa
        /// certificate passes: the first entry sets the signature flag and the second the hash
        /// flag.
        /// </summary>
        private static bool IsAlgorithmAllowed(string allowed, string hash, string signature) {
            string[] entries = StringUtil.p(allowed, ",", true, true);
            bool hashOk = false;
            bool signatureOk = false;
            int i = 0;
            for(; i < entries.Length; i++) {
                string[] parts = StringUtil.p(entries[i], "-", true, true);
                if (parts.Length == 2) {
                    string hashName = parts[0].Trim().ToLower();
                    string signatureName = parts[1].Trim().ToLower();
                    if (!hashOk) {
                        // A named hash counts only when it equals the hash argument, which is
                        // compared as given; VerifyChain passes lower-case names.
                        if (hashName.Equals("none") && hashName.Equals(hash)) 
                            hashOk = true;
                        else if (hashName.Equals("md5") && hashName.Equals(hash)) 
                            hashOk = true;
                        else if (hashName.Equals("sha1") && hashName.Equals(hash)) 
                            hashOk = true;
                        else if (hashName.Equals("sha224") && hashName.Equals(hash)) 
                            hashOk = true;
                        else if (hashName.Equals("sha256") && hashName.Equals(hash)) 
                            hashOk = true;
                        else if (hashName.Equals("sha384") && hashName.Equals(hash)) 
                            hashOk = true;
                        else if (hashName.Equals("sha512") && hashName.Equals(hash)) 
                            hashOk = true;
                        else if (hashName.Equals("all")) 
                            hashOk = true;
                    }
                    if (!signatureOk) {
                        if (signatureName.Equals("anonymous") && signatureName.Equals(signature)) 
                            signatureOk = true;
                        else if (signatureName.Equals("rsa") && signatureName.Equals(signature)) 
                            signatureOk = true;
                        else if (signatureName.Equals("dsa") && signatureName.Equals(signature)) 
                            signatureOk = true;
                        else if (signatureName.Equals("ecdsa") && signatureName.Equals(signature)) 
                            signatureOk = true;
                        else if (signatureName.Equals("all")) 
                            signatureOk = true;
                    }
                    if (hashOk && signatureOk) 
                        break;
                }
            }
            // True only when both flags were set; a list with no two-part entry gives false.
            return !hashOk ? false : signatureOk;
        }
        
    }
    
}
