/*
 * Loads keys and X.509 certificates from input whose encoding is chosen by an integer format code,
 * then answers lookups, exports and chain requests from what was loaded. Load records the password
 * and format, then LoadData either walks PEM-style blocks or takes a branch for one kind of
 * source: SSH, PPK, XML key values, JWK, a PKCS#11 store or a bare certificate. The results go
 * into the shared Entries list and the Key, PublicKeyBlob and Attributes fields, so Load must run
 * before any lookup. When a load yields a key but no certificate, a certificate is issued for that
 * key so that subject lookups still find an entry. A separate static path writes a key in the
 * openssh-key-v1 layout, deriving the AES key and IV with a bcrypt-based routine.
 */
using System;
using System.Collections;
using System.IO;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
namespace PgpPackets {
	class CertificateKeyStore : ClientConstants, IKeyStore, IDisposable {
		/// <summary>
		/// The key decoded most recently by LoadData; a later PEM block replaces an earlier one.
		/// FindPublicKey, GetPrivateKeyData, ExportPrivateKey and GetKeyType read it before, or
		/// instead of, Entries.
		/// </summary>
		protected internal KeyBuilderBase Key = null;
		/// <summary>
		/// Passed to every CertificateFactory.CreateKey call made while loading. It is separate
		/// from Password, which is what the decoding steps receive to read protected key data.
		/// </summary>
		protected internal string Passphrase = "";
		/// <summary>
		/// CertificateEntry objects in the order they were found. Lookups scan from the start, and
		/// several of them let a later match replace an earlier one.
		/// </summary>
		protected internal PacketList Entries = new PacketList();
		protected internal string Alias = "";
		/// <summary>
		/// Set by Load. The value 20 makes ExportPrivateKey refuse, and makes HasPrivateKey check
		/// the PKCS#11 handle attribute instead of Key.
		/// </summary>
		protected internal int FormatCode = 0;
		/// <summary>
		/// Holds StringUtil.o of the bytes passed to Load. It does not hold the bytes that LoadData
		/// may read in their place.
		/// </summary>
		protected internal byte[] SourceData = ClientConstants.zh;
		protected internal string Password = "";
		/// <summary>
		/// When non-empty, FindCertificateInfo reports on this key material instead of on any
		/// matched certificate. It is filled from a PEM block whose key kind passes the PUBLIC
		/// test, from SSH public data, or from a JWK without key data.
		/// </summary>
		protected internal byte[] PublicKeyBlob = ClientConstants.zh;
		/// <summary>
		/// Result of info.D() from the most recent FindCertificateInfo call.
		/// </summary>
		protected internal byte[] InfoBlob = ClientConstants.zh;
		/// <summary>
		/// Replaced by the attribute table of the JWK import or of the PKCS#11 active key; for
		/// other formats it stays empty.
		/// </summary>
		protected internal Hashtable Attributes = new Hashtable();
		protected internal CertificateKeyStore() : base(new Object()) {
		}
		/// <summary>
		/// Password must be stored before LoadData runs, because its branches read the Password
		/// field rather than a parameter.
		/// </summary>
		public virtual void Load(int format, byte[] data, string password) {
			Password = password;
			FormatCode = format;
			SourceData = StringUtil.o(data);
			LoadData(format, data);
		}
		public virtual void Flush() {
		}
		/// <summary>
		/// Chooses a decoding path from the format code and the text. Afterwards, if this call
		/// added no certificate but left a Key whose GetKeyParameters is non-null, it adds a
		/// certificate issued for that key.
		/// </summary>
		private void LoadData(int format, byte[] data) {
			string text = StringUtil.DK(data);
			// Formats 6, 8, 13, 14, 16 and 18 treat the input as text naming a source, and both
			// data and text are replaced with what ReadFileBytes2 returns for it. Every other
			// format uses the bytes as given.
			bool isInline = !((format == 6) || ((format == 8) || ((format == 13) || ((format == 14) || ((format == 16) || (format == 18))))));
			if (!isInline) {
				data = CertificateFactory.ReadFileBytes2(text);
				text = StringUtil.DS(data);
			}
			// If StringUtil.Dz holds for the text, nothing is parsed and the store stays empty,
			// with no error.
			if (!StringUtil.Dz(text)) {
				// Formats 14 to 19 do not run the ErrorLog pattern. They get an XmlDeclaration
				// over an empty string, and their own branches below handle the text.
				bool skipPem = ((format == 18) || ((format == 19) || ((format == 16) || ((format == 17) || ((format == 14) || (format == 15))))));
				// Count taken before parsing. The final step compares against it to tell whether
				// this load added a certificate.
				int entryCount = Entries.r();
				XmlDeclaration match = (skipPem)?(new XmlDeclaration("", null)):(CertificateFactory.ErrorLog.r(text));
				if (match.IF()) {
					// Each match is one block. Group 0 is the whole block, group 3 is tested
					// against CERTIFICATE, group 5 is the label, group 7 is the key kind, group 8
					// holds the header lines parsed by DecodeKey, and group 9 is the payload.
					do {
						string block = match.W(0);
						string kind = match.W(3);
						string label = match.W(5);
						string keyKind = match.W(7);
						string headers = match.W(8);
						string payload = match.W(9);
						// When there is no kind group, formats 6 to 9 throw. Formats 10 and 13
						// relabel the block, for example key kind PUBLIC gives label "SSH2
						// PUBLIC", which routes DecodeKey to its SSH2 public branch. The label is
						// built before the key kind is overwritten: PRIVATE when a password was
						// given, PUBLIC otherwise.
						if ((kind == null) || (kind.Length == 0)) {
							switch (format) {
								case 6:
								case 7:
								case 8:
								case 9:
									throw new PgpException(271, "Cannot open certificate store: public key encoding method is unknown.");
								case 10:
								case 13:
									label = "SSH2 " + keyKind;
									break;
							}
							if ((Password != null) && (Password.Length > 0)) {
								keyKind = "PRIVATE";
							}
							else {
								keyKind = "PUBLIC";
							}
						}
						// A certificate block is added to Entries with its subject name cached in
						// y. Any other block is decoded as a key and replaces Key.
						if ((kind != null) && StringUtil.G(kind, "CERTIFICATE")) {
							CertificateEntry entry = new CertificateEntry();
							entry.anp = DecodeCertificate(CertificateFactory.EnsurePositiveEncoding(StringUtil.DQ(payload)));
							entry.y = GetSubjectName(entry.anp);
							Entries.Add(entry);
						}
						else {
							// Only blocks whose key kind passes the PUBLIC test store their whole
							// text in PublicKeyBlob. That puts FindCertificateInfo into key mode.
							if (StringUtil.G(keyKind, "PUBLIC")) {
								PublicKeyBlob = StringUtil.DQ(block);
							}
							Key = DecodeKeyText(payload, Password, headers, keyKind, label, Passphrase);
						}
					} while (match.IJ());
				}
				else if ((format == 8) || (format == 9)) {
					try {
						CertificateEntry entry = new CertificateEntry();
						entry.anp = DecodeCertificate(CertificateFactory.EnsurePositiveEncoding(data));
						entry.y = GetSubjectName(entry.anp);
						Entries.Add(entry);
					}
					catch (PgpException ex) {
						throw new PgpException(ex, 271, "Invalid certificate.");
					}
				}
				else if ((format == 13) || (format == 10)) {
					// If the SSH key pattern matches, group 6 is decoded into the key bytes;
					// otherwise the input bytes are used unchanged. Either way the bytes become
					// PublicKeyBlob and go to DecodeKey's SSH2 PUBLIC branch with no password or
					// headers.
					match = CertificateFactory.SshKeyRegex.r(text);
					if (match.IF()) {
						text = match.W(6);
						data = StringUtil.Dt(text);
					}
					PublicKeyBlob = data;
					Key = DecodeKey(data, "", "", "PUBLIC", "SSH2 PUBLIC", Passphrase);
				}
				else if ((format == 14) || (format == 15)) {
					AsymmetricKeyStore keyStore = new AsymmetricKeyStore();
					CertificateFactory.ImportPpk(keyStore, text, Password);
					Key = CertificateFactory.CreateKey(keyStore, Passphrase);
				}
				else if ((format == 16) || (format == 17)) {
					// The text must contain one of the three element names. ParseXmlNode then adds
					// certificates straight into Entries and collects keys in a local list. Error
					// 271 is thrown if both lists end up empty; otherwise only the first key is
					// kept.
					if ((text.IndexOf("DSAKeyValue") >= 0) || ((text.IndexOf("RSAKeyValue") >= 0) || (text.IndexOf("X509Data") >= 0))) {
						MarkupParser parser = new MarkupParser(null, new Object());
						parser.SetCollectDom(true);
						parser.WriteRawString(text);
						PacketList keys = new PacketList();
						ParseXmlNode(parser.rootNode, Passphrase, Entries, keys);
						if ((Entries.r() <= 0) && (keys.r() <= 0)) {
							throw new PgpException(271, "Cannot open certificate store: XML encoding method is unknown.");
						}
						if (keys.r() > 0) {
							Key = (KeyBuilderBase)keys.W(0);
						}
					}
					else
						throw new PgpException(271, "Cannot open certificate store: XML encoding method is unknown.");
				}
				else if ((format == 19) || (format == 18)) {
					AsymmetricKeyStore keyStore = new AsymmetricKeyStore();
					// The JWK attributes replace Attributes. When HasKeyData is false, the
					// ExportPkcs8 output is wrapped as a PUBLIC KEY block and kept in
					// PublicKeyBlob.
					CertificateFactory.ImportJwk(keyStore, text);
					Attributes = keyStore.Attributes;
					if (!keyStore.HasKeyData()) {
						PublicKeyBlob = StringUtil.S(StringUtil.DG(CertificateFactory.ExportPkcs8(keyStore)), "PUBLIC KEY");
					}
					Key = CertificateFactory.CreateKey(keyStore, Passphrase);
				}
				else if ((format == 7) || (format == 6)) {
					// Same single-certificate decode as formats 8 and 9, but the cause is dropped
					// from the error that is thrown.
					try {
						CertificateEntry entry = new CertificateEntry();
						entry.anp = DecodeCertificate(CertificateFactory.EnsurePositiveEncoding(data));
						entry.y = GetSubjectName(entry.anp);
						Entries.Add(entry);
					}
					catch (PgpException) {
						string message = "Cannot open certificate store: could not read store data.";
						throw new PgpException(271, message);
					}
				}
				else if (format == 20) {
					// PKCS#11 data: a store with no active key is rejected. Every PgpException
					// from this block, that one included, is rethrown as 271 with a fixed message.
					// The current certificate is added if present, and the active key supplies
					// both Key and Attributes.
					try {
						CertificateStore store = new CertificateStore();
						store.LoadWithPassword(data, Password);
						if (store.GetActiveKey() == null)
							throw new PgpException("Invalid PKCS#11 certificate data");
						if (store.CurrentCertificate() != null) {
							CertificateEntry entry = new CertificateEntry();
							entry.anp = store.CurrentCertificate().C;
							entry.y = GetSubjectName(entry.anp);
							Entries.Add(entry);
						}
						if (store.GetActiveKey() != null) {
							Key = CertificateFactory.CreateKey(store.GetActiveKey(), Passphrase);
							Attributes = store.GetActiveKey().Attributes;
						}
					}
					catch (PgpException) {
						throw new PgpException(271, "Cannot open certificate store: Invalid PKCS#11 certificate data.");
					}
				}
				else {
					// Any format code not handled by a branch above ends here.
					string message = "Cannot open certificate store: could not read store data.";
					throw new PgpException(271, message);
				}
				// Adds a certificate generated by BuildCertificateForKey. Its entry gets anq set
				// to true, which is the only place anq is set, and FindCertificateInfo later
				// passes that flag to info.ja.
				if (((Entries.r() == entryCount) && (Key != null)) && (Key.GetKeyParameters() != null)) {
					CertificateEntry entry = new CertificateEntry();
					entry.anp = BuildCertificateForKey(Key);
					string thumbprint = StringUtil.x(GetCertificateBytes(entry.anp));
					entry.y = GetSubjectName(entry.anp);
					entry.anq = true;
					Entries.Add(entry);
				}
			}
		}
		/// <summary>
		/// Issues a certificate for the key with subject "CN=pem_key_" followed by StringUtil.u()
		/// and SHA1 as the named hash. A CryptographicException raised while issuing is rethrown as
		/// PgpException.
		/// </summary>
		private static CertificateChoice BuildCertificateForKey(KeyBuilderBase key) {
			CertificateChoice certificate = new CertificateChoice();
			AsymmetricKeyStore keyStore = new AsymmetricKeyStore();
			CertificateFactory.LoadFromParsedKey(keyStore, key);
			try {
				certificate.CertificateValue = CertificateFactory.IssueCertificate(keyStore, "CN=pem_key_" + StringUtil.u(), 1, 0, 365, null, null, "SHA1");
			}
			catch (CryptographicException ex) {
				throw new PgpException(ex);
			}
			return certificate;
		}
		private static CertificateChoice DecodeCertificate(byte[] encoded) {
			CertificateChoice certificate = new CertificateChoice();
			certificate.j(encoded);
			return certificate;
		}
		/// <summary>
		/// Depth-first walk. An X509Data, RSAKeyValue or DSAKeyValue element is consumed as a
		/// whole, and its children are not searched for further matches. Any other element recurses
		/// into every child, and a null node ends that branch.
		/// </summary>
		private static void ParseXmlNode(ElementNode node, string passphrase, PacketList certificates, PacketList keys) {
			if (node == null)
				return;
			if (node.x("X509Data")) {
				// Only the element that node.b returns for X509Certificate is decoded. If there is
				// none, the X509Data element adds nothing.
				ElementNode certificateNode = node.b("X509Certificate");
				if (certificateNode != null) {
					CertificateEntry entry = new CertificateEntry();
					entry.anp = DecodeCertificate(StringUtil.G(certificateNode.x()));
					entry.y = GetSubjectName(entry.anp);
					certificates.Add(entry);
				}
			}
			else if (node.x("RSAKeyValue")) {
				AsymmetricKeyStore keyStore = new AsymmetricKeyStore();
				keyStore.KeyFormat = 1;
				// Children are matched by name onto the RSA parameters and unknown names are
				// ignored. A missing element leaves that parameter unset when CreateKey runs.
				for (int i = 0; i < node.K(); i++) {
					ElementNode child = node.f(i);
					if (child.x("Modulus"))
						keyStore.RsaParams.Modulus = StringUtil.G(child.x());
					else if (child.x("Exponent"))
						keyStore.RsaParams.Exponent = StringUtil.G(child.x());
					else if (child.x("D"))
						keyStore.RsaParams.D = StringUtil.G(child.x());
					else if (child.x("P"))
						keyStore.RsaParams.P = StringUtil.G(child.x());
					else if (child.x("Q"))
						keyStore.RsaParams.Q = StringUtil.G(child.x());
					else if (child.x("InverseQ"))
						keyStore.RsaParams.InverseQ = StringUtil.G(child.x());
				}
				keys.Add(CertificateFactory.CreateKey(keyStore, passphrase));
			}
			else if (node.x("DSAKeyValue")) {
				AsymmetricKeyStore keyStore = new AsymmetricKeyStore();
				keyStore.KeyFormat = 2;
				// Same scheme as RSA, with KeyFormat 2 and the P, Q, G, Y and X elements.
				for (int i = 0; i < node.K(); i++) {
					ElementNode child = node.f(i);
					if (child.x("P"))
						keyStore.DsaParams.P = StringUtil.G(child.x());
					else if (child.x("Q"))
						keyStore.DsaParams.Q = StringUtil.G(child.x());
					else if (child.x("G"))
						keyStore.DsaParams.G = StringUtil.G(child.x());
					else if (child.x("Y"))
						keyStore.DsaParams.Y = StringUtil.G(child.x());
					else if (child.x("X"))
						keyStore.DsaParams.X = StringUtil.G(child.x());
				}
				keys.Add(CertificateFactory.CreateKey(keyStore, passphrase));
			}
			else {
				for (int i = 0; i < node.K(); i++) {
					ParseXmlNode(node.f(i), passphrase, certificates, keys);
				}
			}
		}
		private static KeyBuilderBase DecodeKeyText(string encoded, string password, string headers, string keyKind, string label, string passphrase) {
			return DecodeKey(StringUtil.DQ(encoded), password, headers, keyKind, label, passphrase);
		}
		/// <summary>
		/// First reads any headers to pick up a DEK-Info cipher and IV. It then routes on the
		/// label: SSH2 encrypted private, SSH2 public, the private forms, and finally the public
		/// forms, which are rewrapped as PEM before import.
		/// </summary>
		private static KeyBuilderBase DecodeKey(byte[] encoded, string password, string headers, string keyKind, string label, string passphrase) {
			byte[] iv = null;
			string cipher = null;
			bool isPrivate = ((keyKind != null) && StringUtil.G(keyKind, "PRIVATE"));
			KeyBuilderBase key = null;
			AsymmetricKeyStore keyStore = new AsymmetricKeyStore();
			// Each header is "Name: value" and ends at a line feed. A backslash just before a line
			// break continues the value on the next line. The scans index headers without length
			// checks, so every header line, the last one included, needs its line feed. For
			// example, "Proc-Type: 4,ENCRYPTED\n" gives name Proc-Type and value 4,ENCRYPTED,
			// which is then ignored.
			if ((headers != null) && (headers.Length > 0)) {
				int pos = 0;
				while (headers.IndexOf(':', pos) > 0) {
					string name = "", value = "";
					while (headers[pos] != ':') {
						name += headers[pos];
						pos++;
					}
					while (headers[pos] == ':' || headers[pos] == ' ') pos++;
					while (headers[pos] != '\r' && headers[pos] != '\n') {
						if (headers[pos] == '\\' && headers.Length > pos + 1 && (headers[pos + 1] == '\n' || headers[pos + 1] == '\r')) {
							while (headers[pos] != '\n') pos++;
							pos++;
						}
						value += headers[pos];
						pos++;
					}
					while (headers[pos] != '\n') pos++;
					pos++;
					name = name.Trim();
					value = value.Trim();
					// Only DEK-Info is used. The text before the comma becomes the cipher name,
					// and the text after it goes through DQ and then StringUtil.j with 8 to become
					// iv. Both stay null when the header is absent.
					if (StringUtil.G(name, "DEK-Info")) {
						string[] parts = StringUtil.R(value, ",", true);
						cipher = parts[0];
						iv = StringUtil.j(8, StringUtil.DQ(parts[1]));
					}
				}
			}
			if (StringUtil.G(label, "SSH2 ENCRYPTED PRIVATE")) {
				CertificateFactory.t(keyStore, encoded, password);
				key = CertificateFactory.CreateKey(keyStore, passphrase);
			}
			else if (StringUtil.G(label, "SSH2 PUBLIC")) {
				CertificateFactory.nY(keyStore, encoded);
				key = CertificateFactory.CreateKey(keyStore, passphrase);
			}
			else if (isPrivate) {
				encoded = CertificateFactory.EnsurePositiveEncoding(encoded);
				// With no DEK-Info, a PRIVATE or ENCRYPTED PRIVATE label goes to
				// CertificateFactory.K with the password. The flag passed along says whether the
				// label was the encrypted one.
				if (((cipher == null) && (iv == null)) && (StringUtil.G(label, "ENCRYPTED PRIVATE") || StringUtil.G(label, "PRIVATE"))) {
					CertificateFactory.K(keyStore, encoded, false, StringUtil.G(label, "ENCRYPTED PRIVATE"), password);
					key = CertificateFactory.CreateKey(keyStore, passphrase);
				}
				else if (StringUtil.G(label, "OPENSSH PRIVATE")) {
					key = ParseOpenSshKey(encoded, password, passphrase);
				}
				else
				{
					// The remaining private labels are first run through DecryptPayload with the
					// header's cipher and IV. They are then parsed as RSA (1), DSA (2) or EC (3)
					// according to the label, and an unmatched label leaves 0. A parse failure is
					// reported as error 280, incorrect password.
					encoded = CertificateFactory.DecryptPayload(encoded, password, cipher, iv, false);
					int keyFormat = 0;
					if (StringUtil.G(label, "RSA PRIVATE"))
						keyFormat = 1;
					else if (StringUtil.G(label, "DSA PRIVATE"))
						keyFormat = 2;
					else if (StringUtil.G(label, "EC PRIVATE"))
						keyFormat = 3;
					try {
						CertificateFactory.y(keyStore, keyFormat, encoded);
					}
					catch (PgpException) {
						throw new PgpException(280, "Error decoding key: Password was incorrect.");
					}
					key = CertificateFactory.CreateKey(keyStore, passphrase);
				}
			}
			else
			{
				// Public keys are rewrapped in PEM with a header matching the label; RSA, DSA and
				// EC are tested before generic PUBLIC. If no label matches, nD receives an empty
				// string.
				string pem = "";
				if (StringUtil.G(label, "RSA PUBLIC"))
					pem = StringUtil.DS(StringUtil.d(encoded, "RSA PUBLIC KEY"));
				else if (StringUtil.G(label, "DSA PUBLIC"))
					pem = StringUtil.DS(StringUtil.d(encoded, "DSA PUBLIC KEY"));
				else if (StringUtil.G(label, "EC PUBLIC"))
					pem = StringUtil.DS(StringUtil.d(encoded, "EC PUBLIC KEY"));
				else if (StringUtil.G(label, "PUBLIC"))
					pem = StringUtil.DS(StringUtil.d(encoded, "PUBLIC KEY"));
				CertificateFactory.nD(keyStore, pem);
				key = CertificateFactory.CreateKey(keyStore, passphrase);
			}
			// A branch that left key null ends in error 271.
			if (key == null) {
				string message = "Cannot open certificate store: the private key format is unknown.";
				throw new PgpException(271, message);
			}
			return key;
		}
		public Hashtable GetAttributes() {
			return Attributes;
		}
		/// <summary>
		/// Follows the structure of OpenSSH bcrypt_pbkdf. The password is hashed once with SHA-512.
		/// For each counter pass, the salt plus the counter is hashed and combined with that hash
		/// through KeyDerivation.m over the given number of rounds. It throws when zt is set, and
		/// any kdf name other than bcrypt leaves key and iv untouched.
		/// </summary>
		internal static void DeriveBcryptKey(string password, string kdfName, byte[] salt, int rounds, byte[] key, byte[] iv) {
			if (zt) throw new CryptographicException("OpenSSH formatted keys are not supported in FIPS compliance mode.");
			if (StringUtil.G(kdfName, "bcrypt")) {
				byte[] output = new byte[key.Length + iv.Length], block = new byte[32], temp = new byte[32];
				// Spreads output bytes across 32-byte blocks. For a 32-byte key and a 16-byte IV,
				// remaining is 48, stride is (48+31)/32 = 2 and chunk is (48+1)/2 = 24, so two
				// counter passes each supply 24 bytes.
				int remaining = key.Length + iv.Length, stride = (remaining + 32 - 1) / 32;
				int chunk = (remaining + stride - 1) / stride;
				int outputLength = remaining;
				HashAlgorithm hash = CryptoHelper.v("sha512");
				hash.Initialize();
				byte[] passwordBytes = StringUtil.DQ(password);
				hash.TransformFinalBlock(passwordBytes, 0, passwordBytes.Length);
				byte[] passwordHash = CryptoHelper.p(hash);
				byte[] countedSalt = new byte[salt.Length + 4];
				HashtableHelper.U(salt, 0, countedSalt, 0, salt.Length);
				for (int counter = 1; remaining > 0; counter++) {
					// The counter, starting at 1, is appended to the salt in big-endian order
					// before hashing.
					countedSalt[salt.Length] = (byte)((counter & 0xFF000000) >> 24);
					countedSalt[salt.Length + 1] = (byte)((counter & 0x00FF0000) >> 16);
					countedSalt[salt.Length + 2] = (byte)((counter & 0x0000FF00) >> 8);
					countedSalt[salt.Length + 3] = (byte)(counter & 0x000000FF);
					hash.Initialize();
					hash.TransformFinalBlock(countedSalt, 0, countedSalt.Length);
					byte[] saltHash = CryptoHelper.p(hash);
					KeyDerivation.m(passwordHash, saltHash, block);
					Array.Copy(block, 0, temp, 0, temp.Length);
					// Each further round hashes the previous result, runs KeyDerivation.m into
					// temp again, and XORs temp into block. A rounds value of 1 or less leaves
					// block as the first result.
					for (int round = 1; round < rounds; round++) {
						hash.Initialize();
						hash.TransformFinalBlock(temp, 0, temp.Length);
						saltHash = CryptoHelper.p(hash);
						KeyDerivation.m(passwordHash, saltHash, temp);
						for (int i = 0; i < 32; i++) {
							block[i] ^= temp[i];
						}
					}
					int taken = chunk;
					chunk = ((chunk > remaining)?remaining:chunk);
					for (int i = 0; i < chunk; i++) {
						// Byte i of pass counter goes to i*stride + counter-1, which interleaves
						// the passes. With stride 2, pass 1 fills 0, 2, ..., 46 and pass 2 fills
						// 1, 3, ..., 47. A destination past the end stops the pass, and only the
						// bytes actually written count against remaining.
						int dest = i * stride + (counter - 1);
						if (dest >= outputLength) {
							taken = i;
							break;
						}
						output[dest] = block[i];
					}
					remaining -= taken;
				}
				// The first key.Length bytes become the key and the remaining bytes the IV.
				Array.Copy(output, 0, key, 0, key.Length);
				Array.Copy(output, key.Length, iv, 0, iv.Length);
			}
		}
		private static KeyBuilderBase ParseOpenSshKey(byte[] data, string password, string passphrase) {
			AsymmetricKeyStore keyStore = new AsymmetricKeyStore();
			CertificateFactory.i(keyStore, data, password);
			return CertificateFactory.CreateKey(keyStore, passphrase);
		}
		public static byte[] EncodeOpenSsh(KeyBuilderBase key, string password, string comment) {
			// Uses AES-256-CBC and 16 rounds. An empty password still gives an unencrypted key,
			// because WriteOpenSshKey overrides the cipher in that case.
			return WriteOpenSshKey(key, password, comment, "aes256-cbc", 16);
		}
		/// <summary>
		/// Writes the openssh-key-v1 layout in order: magic, cipher name, kdf name, kdf options, a
		/// key count of 1, the public key blob, and then the private section. The private section
		/// is padded, and it is encrypted when a password is given.
		/// </summary>
		public static byte[] WriteOpenSshKey(KeyBuilderBase key, string password, string comment, string cipher, int rounds) {
			string kdf = "bcrypt";
			if (rounds <= 0)
				rounds = 16;
			// An empty password forces cipher and kdf to none. Otherwise an empty cipher defaults
			// to aes256-cbc, and any other cipher name throws 283.
			if (StringUtil.Dz(password)) {
				cipher = "none";
				kdf = "none";
			}
			else
			{
				if (StringUtil.Dz(cipher)) {
					cipher = "aes256-cbc";
				}
				else if (!(StringUtil.G(cipher, "aes256-cbc"))) {
					throw new PgpException(283, "Cannot encode certificate: unsupported encryption algorithm " + cipher);
				}
			}
			// The key and IV sizes fit AES-256-CBC. The block size of 16 sets the padding unit for
			// the private section whether or not it is encrypted.
			byte[] cipherKey = new byte[32], cipherIv = new byte[16];
			int blockSize = 16;
			SshDataBuffer writer = new SshDataBuffer();
			writer.QR("openssh-key-v1");
			writer.Qx(cipher);
			writer.Qx(kdf);
			try {
				if (StringUtil.G(kdf, "bcrypt")) {
					byte[] salt = new byte[16];
					// The salt filled by CryptoHelper.k and the rounds count are written as the
					// kdf options, so a reader can derive the same key from the password.
					CryptoHelper.k(salt);
					DeriveBcryptKey(password, kdf, salt, rounds, cipherKey, cipherIv);
					SshDataBuffer kdfOptions = new SshDataBuffer();
					kdfOptions.QJ(salt);
					kdfOptions.Qm(rounds);
					writer.QJ(kdfOptions.y());
				}
				else if (StringUtil.G(kdf, "none")) {
					writer.Qx("");
				}
				writer.Qm(1);
				byte[] checkBytes = new byte[4];
				using (RandomNumberGenerator rng = RandomNumberGenerator.Create()) {
					rng.GetBytes(checkBytes);
				}
				// The private section opens with two copies of the same 31-bit check value. In the
				// OpenSSH format a reader compares the two after decryption to detect a wrong
				// password.
				int checkInt = BitConverter.ToInt32(checkBytes, 0) & 0x7FFFFFFF;
				SshDataBuffer publicBlob = new SshDataBuffer();
				SshDataBuffer privateBlob = new SshDataBuffer();
				privateBlob.Qm(checkInt);
				privateBlob.Qm(checkInt);
				int keyType = key.GetKeyType();
				// For RSA, the public blob uses ssh-rsa order (e, n). The private section holds n,
				// e, d, iqmp, p and q.
				if (keyType == 1) {
					RsaKeyBuilder rsa = (RsaKeyBuilder)key;
					publicBlob.Qx("ssh-rsa");
					publicBlob.QJ(rsa.PublicExponent.H());
					publicBlob.QJ(rsa.Modulus.H());
					writer.QJ(publicBlob.y());
					privateBlob.Qx("ssh-rsa");
					privateBlob.QJ(rsa.Modulus.H());
					privateBlob.QJ(rsa.PublicExponent.H());
					privateBlob.QJ(rsa.PrivateExponent.H());
					privateBlob.QJ(rsa.QInv.H());
					privateBlob.QJ(rsa.Prime1.H());
					privateBlob.QJ(rsa.Prime2.H());
				}
				else if (keyType == 2) {
					publicBlob.Qx("ssh-dss");
					DsaKeyBuilder dsa = (DsaKeyBuilder)key;
					publicBlob.QJ(dsa.Prime.H());
					publicBlob.QJ(dsa.SubPrime.H());
					publicBlob.QJ(dsa.Generator.H());
					publicBlob.QJ(dsa.PublicValue.H());
					writer.QJ(publicBlob.y());
					privateBlob.Qx("ssh-dss");
					privateBlob.QJ(dsa.Prime.H());
					privateBlob.QJ(dsa.SubPrime.H());
					privateBlob.QJ(dsa.Generator.H());
					privateBlob.QJ(dsa.PublicValue.H());
					privateBlob.QJ(dsa.PrivateValue.H());
				}
				else if (keyType == 3) {
					EcKeyData ec = (EcKeyData)key;
					int curve = ec.CurveIndex;
					string curveName;
					// Curve index 0, 1 and 2 map to nistp256, nistp384 and nistp521, and any other
					// index throws 283. Both blobs then carry the curve name and the point encoded
					// from X and Y, each padded to the curve key size.
					if (curve == 0) {
						publicBlob.Qx("ecdsa-sha2-nistp256");
						privateBlob.Qx("ecdsa-sha2-nistp256");
						curveName = "nistp256";
					}
					else if (curve == 1) {
						publicBlob.Qx("ecdsa-sha2-nistp384");
						privateBlob.Qx("ecdsa-sha2-nistp384");
						curveName = "nistp384";
					}
					else if (curve == 2) {
						publicBlob.Qx("ecdsa-sha2-nistp521");
						privateBlob.Qx("ecdsa-sha2-nistp521");
						curveName = "nistp521";
					}
					else
					{
						throw new PgpException(283, "Unsupported algorithm.");
					}
					CurveKeyPair point = new CurveKeyPair();
					point.AlgorithmId = curve;
					point.SignatureR = CurveKeyPair.PadToLength(ec.PublicX.H(), point.GetKeySize());
					point.SignatureS = CurveKeyPair.PadToLength(ec.PublicY.H(), point.GetKeySize());
					byte[] encodedPoint = point.EncodeSignature(false);
					publicBlob.Qx(curveName);
					publicBlob.QJ(encodedPoint);
					writer.QJ(publicBlob.y());
					privateBlob.Qx(curveName);
					privateBlob.QJ(encodedPoint);
					privateBlob.QJ(ec.PrivateValue.H());
				}
				else if (keyType == 4) {
					EdDsaKeyData ed = (EdDsaKeyData)key;
					byte[] publicBytes = ((EdDsaPublicKey)ed.GetKeyPairInfo()).GetPublicKey();
					// Variant 3 gives ssh-ed25519 and every other variant gives ssh-ed448. The
					// private part holds the name, the public key, and then the private key bytes
					// followed by the public key bytes, built in edBlob and appended through n.
					string keyName = (ed.Variant == 3) ? "ssh-ed25519" : "ssh-ed448";
					publicBlob.Qx(keyName);
					publicBlob.QJ(publicBytes);
					writer.QJ(publicBlob.y());
					byte[] privateBytes = ((EdDsaPrivateKey)ed.GetKeyParameters()).GetPrivateKey();
					SshDataBuffer edBlob = new SshDataBuffer();
					edBlob.Qx(keyName);
					edBlob.QJ(publicBytes);
					byte[] combined = new byte[privateBytes.Length + publicBytes.Length];
					ArrayUtil.u(privateBytes, 0, combined, 0, privateBytes.Length);
					ArrayUtil.u(publicBytes, 0, combined, privateBytes.Length, publicBytes.Length);
					edBlob.QJ(combined);
					privateBlob.n(edBlob.y());
				}
				else
				{
					throw new PgpException("Unsupported key algorithm.");
				}
				privateBlob.Qx(comment);
				// Pads to the next multiple of 16 with bytes 1, 2, 3 and so on. A remainder of 4
				// from privateBlob.G() gives 12 bytes, 1 to 12; a remainder of 0 adds a full 16.
				int padLength = blockSize - (privateBlob.G() % blockSize);
				byte[] padding = new byte[padLength];
				for (int i = 0; i < padLength; i++) {
					padding[i] = (byte)(i + 1);
				}
				privateBlob.n(padding);
				byte[] encoded = privateBlob.y();
				// Encrypts with PaddingMode.None, so it relies on the padding above for a whole
				// number of 16-byte blocks. With cipher none the padded section is written
				// unencrypted.
				if (StringUtil.G(cipher, "aes256-cbc")) {
					SymmetricAlgorithm aes = CryptoHelper.t("aes");
					CryptoHelper.P(aes, System.Security.Cryptography.CipherMode.CBC);
					CryptoHelper.f(aes, System.Security.Cryptography.PaddingMode.None);
					ICryptoTransform encryptor = aes.CreateEncryptor(cipherKey, cipherIv);
					try {
						encoded = encryptor.TransformFinalBlock(encoded, 0, encoded.Length);
					}
					catch (Exception ex) {
						throw new PgpException(283, PgpException.b(ex));
					}
				}
				writer.QJ(encoded);
			}
			catch (CryptographicException ex) {
				throw new PgpException(271, "Failed to encode OpenSSH private key: " + PgpException.b(ex));
			}
			return writer.y();
		}
		public virtual CertificateInfo GetByThumbprint(string thumbprint) {
			return FindCertificateInfo("", "", "", null, thumbprint);
		}
		public virtual CertificateInfo GetByName(string issuer, string serial) {
			return FindCertificateInfo(issuer, serial, "", null, null);
		}
		public virtual CertificateInfo GetByHash(string subject, byte[] hash) {
			return FindCertificateInfo("", "", subject, hash, null);
		}
		/// <summary>
		/// Has three match modes, tried per entry: a non-empty thumbprint, then issuer plus serial
		/// when both are non-empty, and otherwise subject or certificate bytes. The result then
		/// describes PublicKeyBlob if that is set, else the matched certificate.
		/// </summary>
		protected internal virtual CertificateInfo FindCertificateInfo(string issuer, string serial, string subject, byte[] hash, string thumbprint) {
			CertificateEntry found = null;
			if (thumbprint != null)
				thumbprint = thumbprint.ToLower();
			for (int i = 0; i < this.Entries.r(); i++) {
				CertificateEntry entry = (CertificateEntry)this.Entries.W(i);
				// A thumbprint length of 32, 40 or 64 chooses which entry value is compared
				// against the lowercased input. Any other length throws 272, and the first equal
				// entry wins.
				if ((thumbprint != null) && (thumbprint.Length > 0)) {
					string entryThumbprint = "";
					if (thumbprint.Length == 32) {
						entryThumbprint = entry.L();
					}
					else if (thumbprint.Length == 40) {
						entryThumbprint = entry.u();
					}
					else if (thumbprint.Length == 64) {
						entryThumbprint = entry.j();
					}
					else {
						throw new PgpException(272, "Unsupported thumbprint hash algorithm.");
					}
					if (entryThumbprint.Equals(thumbprint)) {
						found = entry;
						break;
					}
				}
				else if ((issuer.Length > 0) && (serial.Length > 0)) {
					string entryIssuer = GetIssuerName(entry.anp);
					string entrySerial = GetSerialNumber(entry.anp);
					if (entryIssuer.Equals(issuer) && entrySerial.ToUpper().Equals(serial.ToUpper())) {
						found = entry;
					}
				}
				else
				{
					string entrySubject = GetSubjectName(entry.anp);
					// "*" takes the first entry. An exact or normalized subject match stops the
					// scan. A case-insensitive substring match is kept only when nothing was found
					// before it. A passing StringUtil.a test against the certificate bytes
					// overrides any earlier choice.
					if (subject.Equals("*")) {
						found = entry;
						break;
					}
					if (StringUtil.G(entrySubject, subject) || StringUtil.G(CertificateFactory.NormalizeDistinguishedName(entrySubject), CertificateFactory.NormalizeDistinguishedName(subject))) {
						found = entry;
						break;
					}
					if ((found == null) && ((entrySubject.ToLower().IndexOf(subject.ToLower()) > -1) || (CertificateFactory.NormalizeDistinguishedName(entrySubject).ToLower().IndexOf(CertificateFactory.NormalizeDistinguishedName(subject.ToLower())) > -1))) {
						found = entry;
					}
					if (StringUtil.a(hash, GetCertificateBytes(entry.anp))) {
						found = entry;
					}
				}
			}
			CertificateInfo info = new CertificateInfo();
			// In key mode the algorithm name comes from Key's type: 1 RSA, 2 DSA, 3 EC, 4 EdDSA.
			// The MD5, SHA1 and SHA256 digests cover the PEM payload when the blob matches the PEM
			// pattern, and the raw blob otherwise.
			if ((PublicKeyBlob != null) && (PublicKeyBlob.Length > 0)) {
				info.e(PublicKeyBlob);
				if (Key.GetKeyType() == 1) {
					info.G("RSA_RSA");
				}
				else if (Key.GetKeyType() == 2) {
					info.G("X957_DSA");
				}
				else if (Key.GetKeyType() == 3) {
					info.G("IdEcPublicKey");
				}
				else if (Key.GetKeyType() == 4) {
					info.G("EdDSA");
				}
				byte[] keyBytes = zh;
				XmlDeclaration match = CertificateFactory.ErrorLog.r(StringUtil.Dn(PublicKeyBlob));
				if (match.IF()) {
					keyBytes = CertificateFactory.ExtractPemPayload(PublicKeyBlob);
				}
				else
				{
					keyBytes = CertificateFactory.EnsurePositiveEncoding(PublicKeyBlob);
				}
				info.jf(CertificateFactory.ComputeDigestHex("MD5", keyBytes));
				info.jQ(CertificateFactory.ComputeDigestHex("SHA1", keyBytes));
				info.jX(CertificateFactory.ComputeDigestHex("SHA256", keyBytes));
				if (Key != null) {
					info.n(Key.GetBitLength());
				}
			}
			else if (found != null) {
				// Sets Alias to the subject as a side effect, then copies the certificate fields
				// and digests of its encoded bytes into info.
				Alias = GetSubjectName(found.anp);
				byte[] encoded = GetCertificateBytes(found.anp);
				info.e(encoded);
				info.i(GetNotBefore(found.anp));
				info.v(GetNotAfter(found.anp));
				info.b(GetChainEntries(found.anp));
				info.C(GetIssuerName(found.anp));
				info.f(GetKeyIdHex(found.anp));
				info.y(found.y);
				info.G(GetSignatureAlgorithm(found.anp));
				info.n(GetKeyUsage(found.anp));
				info.Z(GetSerialNumber(found.anp));
				info.jM(GetSubjectKeyAlgorithm(found.anp));
				info.jj(Alias);
				info.j(GetSubjectKeyIdentifier(found.anp));
				info.jf(CertificateFactory.ComputeDigestHex("MD5", encoded));
				info.jQ(CertificateFactory.ComputeDigestHex("SHA1", encoded));
				info.jX(CertificateFactory.ComputeDigestHex("SHA256", encoded));
				info.je(GetVersionString(found.anp));
				info.jw(found.h);
				info.ja(found.anq);
			}
			else if (Key == null) {
				throw new PgpException(272, "Cannot find specified certificate.");
			}
			InfoBlob = info.D();
			return info;
		}
		public virtual void ImportKey(string data) {
			throw new PgpException(702, "Not implemented.");
		}
		protected internal byte[] GetCertificateBytes(CertificateChoice certificate) {
			return StringUtil.o(certificate.GetEncoded());
		}
		protected internal string GetNotBefore(CertificateChoice certificate) {
			// Formatted with the pattern dd-MMM-yyyy HH:mm:ss.
			System.DateTime time = CertificateFactory.ParseAsn1Time(certificate.CertificateValue.p.asr.E.G, certificate.CertificateValue.p.asr.E.q);
			return DateFormatter.a(time, "dd-MMM-yyyy HH:mm:ss");
		}
		protected internal string GetNotAfter(CertificateChoice certificate) {
			System.DateTime time = CertificateFactory.ParseAsn1Time(certificate.CertificateValue.p.asr.i.G, certificate.CertificateValue.p.asr.i.q);
			return DateFormatter.a(time, "dd-MMM-yyyy HH:mm:ss");
		}
		protected internal PacketList GetChainEntries(CertificateChoice certificate) {
			if (certificate.CertificateValue.p.t.M) {
				ExtensionSet extensions = new ExtensionSet();
				extensions.j(certificate.CertificateValue.p.t.s);
				return CertificateFactory.ToExtensionList(extensions);
			}
			else { return new PacketList(); }
		}
		protected internal string GetIssuerName(CertificateChoice certificate) {
			return CertificateFactory.ToDistinguishedName(certificate.CertificateValue.p.Y.o);
		}
		protected internal string GetKeyIdHex(CertificateChoice certificate) {
			return CertificateFactory.FormatRdnSequence(certificate.CertificateValue.p.Y.o, true);
		}
		protected internal static string GetSignatureName(CertificateChoice certificate) {
			return CertificateFactory.ExportPublicKeyPem(certificate.CertificateValue.p.T);
		}
		protected internal string GetSignatureAlgorithm(CertificateChoice certificate) {
			return CertificateFactory.GetKeyAlgorithmName(certificate.CertificateValue.p.T);
		}
		protected internal int GetKeyUsage(CertificateChoice certificate) {
			return CertificateFactory.GetKeySize(certificate.CertificateValue.p.T);
		}
		protected internal string GetSerialNumber(CertificateChoice certificate) {
			byte[] serial = certificate.CertificateValue.p.s.s;
			// Left-pads the number text to two characters per serial byte. For two serial bytes
			// whose number text is "A", the result is "000A".
			string hex = new BigNumber(1, serial).uS(16).ToUpper();
			for (int i = hex.Length; i < serial.Length * 2; i++) {
				hex = "0" + hex;
			}
			return hex;
		}
		protected internal string GetSubjectKeyAlgorithm(CertificateChoice certificate) {
			string oid = certificate.CertificateValue.J.S.C;
			return CertificateFactory.SignatureAlgorithmName(oid);
		}
		protected internal static string GetSubjectName(CertificateChoice certificate) {
			return CertificateFactory.ToDistinguishedName(certificate.CertificateValue.p.ass.o);
		}
		protected internal static string GetSubjectKeyIdentifier(CertificateChoice certificate) {
			return CertificateFactory.FormatRdnSequence(certificate.CertificateValue.p.ass.o, true);
		}
		protected internal string GetVersionString(CertificateChoice certificate) {
			// X.509 stores the version as one less than its number: 0 gives V1, 1 gives V2, 2
			// gives V3, and anything else gives an empty string.
			switch (((Asn1Number)certificate.CertificateValue.p.g.o).r) {
				case 0:
					return "V1";
				case 1:
					return "V2";
				case 2:
					return "V3";
			}
			return "";
		}
		public virtual IPrivateKeyData GetPrivateKeyData(string name) {
			if (Key != null) {
				return Key.GetKeyParameters();
			}
			return null;
		}
		public virtual CryptoKey FindPublicKey(string subject, byte[] hash) {
			// A loaded Key wins outright. Otherwise entries are matched on subject: "*" and exact
			// matches replace earlier ones, a substring match counts only when nothing was found
			// yet, and a matching hash overrides. The chosen certificate's public key is returned,
			// or null when nothing matched.
			if (Key != null) {
				return Key.GetKeyPairInfo();
			}
			CertificateEntry found = null;
			for (int i = 0; i < Entries.r(); i++) {
				CertificateEntry entry = (CertificateEntry)Entries.W(i);
				if (subject.Equals("*")) {
					found = entry;
				}
				else if (GetSubjectName(entry.anp).Equals(subject)) {
					found = entry;
				}
				else if ((found == null) && (GetSubjectName(entry.anp).IndexOf(subject) > -1)) {
					found = entry;
				}
				if (StringUtil.a(hash, GetCertificateBytes(entry.anp))) {
					found = entry;
				}
			}
			if (found == null) {
				return null;
			}
			return GetPublicKeyFromCert(found.anp);
		}
		protected internal CryptoKey GetPublicKeyFromCert(CertificateChoice certificate) {
			if (certificate == null) {
				return null;
			}
			return CertificateFactory.ImportPublicKey(certificate.CertificateValue.p.T);
		}
		/// <summary>
		/// Prefers a matching certificate's public key and falls back to Key only when no
		/// certificate matched. The result is wrapped as a PUBLIC KEY block; with neither source,
		/// an empty payload is wrapped.
		/// </summary>
		public virtual string ExportPublicKey(string subject, byte[] hash) {
			CertificateEntry found = null;
			for (int i = 0; i < Entries.r(); i++) {
				CertificateEntry entry = (CertificateEntry)Entries.W(i);
				if (subject.Equals("*")) {
					found = entry;
				}
				else if (GetSubjectName(entry.anp).Equals(subject)) {
					found = entry;
				}
				else if ((found == null) && (GetSubjectName(entry.anp).IndexOf(subject) > -1)) {
					found = entry;
				}
				if (StringUtil.a(hash, GetCertificateBytes(entry.anp))) {
					found = entry;
				}
			}
			byte[] encoded = zh;
			CryptoKey publicKey = null;
			string algorithm = "";
			if ((found == null) || (found.anp == null)) {
				if (Key != null) {
					publicKey = Key.GetKeyPairInfo();
					if (Key.GetKeyType() == 1) {
						algorithm = "RSA_RSA";
					}
					else if (Key.GetKeyType() == 2) {
						algorithm = "X957_DSA";
					}
					else if (Key.GetKeyType() == 3) {
						algorithm = "IdEcPublicKey";
					}
					else if (Key.GetKeyType() == 4) {
						algorithm = "EdDSA";
					}
				}
			}
			else
			{
				publicKey = GetPublicKeyFromCert(found.anp);
				algorithm = GetSignatureAlgorithm(found.anp);
			}
			if (publicKey != null) {
				encoded = publicKey.J();
			}
			return StringUtil.DS(StringUtil.d(encoded, "PUBLIC KEY"));
		}
		public virtual string ExportPrivateKey(string name) {
			// Format 20 throws 288. Otherwise any exception while encoding gives null, as does a
			// missing Key.
			if (FormatCode == 20) {
				throw new PgpException(288, "PKCS#11 private key cannot be exported");
			}
			try {
				String pem;
				if (Key == null)
					return null;
				IPrivateKeyData privateKey = Key.GetKeyParameters();
				byte[] encoded = zh;
				if (privateKey != null) {
					encoded = privateKey.J();
				}
				pem = StringUtil.DS(StringUtil.d(encoded, "PRIVATE KEY"));
				return pem;
			}
			catch (Exception) {
			}
			return null;
		}
		public virtual bool HasPrivateKey(string name) {
			try {
				// For format 20, the answer is whether the PKCS#11_PRIVATE_KEY_HANDLE attribute,
				// read as ulong, is non-zero. Any exception during the check gives false.
				if (FormatCode == 20) {
					return (ulong)HashtableHelper.b(Attributes, "PKCS11_PRIVATE_KEY_HANDLE") != 0;
				}
				if (Key == null) {
					return false;
				}
				return Key.GetKeyParameters() != null;
			}
			catch (Exception) {
			}
			return false;
		}
		public virtual string GetKeyContainer(string name) {
			return "";
		}
		public virtual int GetKeyType() {
			// Returns -1 when only certificates were loaded and 0 when nothing was loaded.
			if (Key == null) {
				if (Entries.r() > 0) {
					return -1;
				}
				return 0;
			}
			return Key.GetKeyType();
		}
		public virtual CsrResult[] GetCertificateChain(string subject) {
			// Starts from the last entry whose cached subject equals the argument, or the first
			// entry if none does. It adds that certificate as PEM, then its issuers in order.
			PacketList chain = new PacketList();
			CertificateChoice certificate = null;
			for (int i = 0; i < Entries.r(); i++) {
				CertificateEntry entry = (CertificateEntry)Entries.W(i);
				if (entry.y.Equals(subject)) {
					certificate = entry.anp;
				}
			}
			if ((certificate == null) && (Entries.r() > 0)) {
				certificate = ((CertificateEntry)Entries.W(0)).anp;
			}
			if (certificate != null) {
				chain.Add(new CsrResult(StringUtil.d(GetCertificateBytes(certificate), "CERTIFICATE")));
				AppendIssuers(certificate, chain);
			}
			return (CsrResult[])chain.ToArray(typeof(CsrResult));
		}
		/// <summary>
		/// Stops at a self-issued certificate. Otherwise it takes the first entry whose subject
		/// equals the issuer and whose signature check passes, adds it and recurses from it. A
		/// CryptographicException during a check moves on to the next candidate.
		/// </summary>
		private void AppendIssuers(CertificateChoice certificate, PacketList chain) {
			string subject = GetSubjectName(certificate);
			string issuer = GetIssuerName(certificate);
			if (subject.Equals(issuer)) {
				return;
			}
			for (int i = 0; i < Entries.r(); i++) {
				CertificateEntry entry = (CertificateEntry)Entries.W(i);
				string entrySubject = GetSubjectName(entry.anp);
				if (issuer.Equals(entrySubject)) {
					CsrResult issuerCertificate = new CsrResult(StringUtil.d(GetCertificateBytes(entry.anp), "CERTIFICATE"));
					try {
						if (CertificateFactory.VerifyCertificateSignature(certificate.CertificateValue, issuerCertificate)) {
							chain.Add(issuerCertificate);
							AppendIssuers(entry.anp, chain);
							return;
						}
					}
					catch (CryptographicException) {
					}
				}
			}
		}
		public virtual void ListCertificates(CryptoBridge visitor) {
			// Hands each entry to the visitor as PEM along with its subject, issuer and serial, in
			// list order.
			for (int i = 0; i < this.Entries.r(); i++) {
				CertificateChoice certificate = ((CertificateEntry)Entries.W(i)).anp;
				visitor.M(StringUtil.d(GetCertificateBytes(certificate), "CERTIFICATE"), GetSubjectName(certificate), GetIssuerName(certificate), GetSerialNumber(certificate), false);
			}
		}
		/// <summary>
		/// The storing, raw export, open, save and handle operations all throw 702.
		/// </summary>
		public virtual void StoreKey(string b, int d, int j, int q, CsrResult v, CertificateInfo ab, PacketList ac, string ad, int aj, string ak, string am) {
			throw new PgpException(702, "Functionality not available");
		}
		public virtual byte[] ExportKeyBytes(string name) {
			throw new PgpException(702, "Functionality not available");
		}
		public virtual void OpenStore(string b, string d, string j, int q) {
			throw new PgpException(702, "Functionality not available");
		}
		public virtual void SaveStore(byte[] b, string d, string j, int q) {
			throw new PgpException(702, "Functionality not available");
		}
		public virtual void StoreKey(string b, int d, int j, int q, CsrResult v, CertificateInfo ab, PacketList ac, string ad, int aj, string ak) {
			throw new PgpException(702, "Functionality not available");
		}
		public virtual string OpenStore(byte[] b, int d, int j, int q, string v) {
			throw new PgpException(702, "Functionality not available");
		}
		public virtual IntPtr GetHandle() {
			throw new PgpException(702, "Functionality not available");
		}
		public virtual void SetHandle(IntPtr handle) {
			throw new PgpException(702, "Functionality not available");
		}
	}
}
