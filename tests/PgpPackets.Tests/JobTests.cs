using System;
using System.ComponentModel;
using System.IO;
using System.Text;
using nsoftware.MeltaBex;
using Xunit;

namespace PgpPackets.Tests {
	/// <summary>The Openpgp and Keymgr jobs, run through their engines (PgpProcessor, KeyEditor).</summary>
	public class JobTests : IClassFixture<Pgp> {
		readonly Pgp pgp;
		public JobTests(Pgp pgp) { this.pgp = pgp; }

		static readonly byte[] Text = Encoding.UTF8.GetBytes("Check 1001, 250.00 EUR (€), Zürich\r\n-- end\r\n");

		[Fact]
		public void KeyIsExportedImportedAndRevokedByItsShortIdAndItsPassphraseChecked() {
			Assert.StartsWith("-----BEGIN PGP PUBLIC KEY BLOCK-----", File.ReadAllText(pgp.PublicKey));
			Assert.StartsWith("-----BEGIN PGP PRIVATE KEY BLOCK-----", File.ReadAllText(pgp.SecretKey));
			var editor = new KeyEditor(new Events { Passphrase = Pgp.Passphrase }, new object());
			editor.ImportKeys(pgp.SecretKey, "");
			Assert.Contains(Pgp.UserId, editor.ListKeys());
			Assert.True(editor.VerifyPassphrase(Pgp.Passphrase));
			Assert.False(editor.VerifyPassphrase("wrong"));
			var publicOnly = new PgpKey(pgp.PublicKey);
			Assert.False(publicOnly.HasSecretKeyPart());
			editor.ImportKeys(pgp.SecretKey, "");
			string shortId = new Key(pgp.PublicKey).Id;
			Assert.Equal(8, shortId.Length);
			Assert.Equal(2048, new Key(pgp.PublicKey).PublicKeyLength);
			Assert.StartsWith("-----BEGIN PGP", editor.RevokeKey(shortId));
		}

		[Fact]
		public void EncryptedArmoredTextDecryptsWithTheSecretKey() {
			var events = new Events { Passphrase = Pgp.Passphrase };
			byte[] message = Pgp.Run(2, Text, new Events(), pgp.PublicKey, null, "UseMemoryMode=false");
			var armored = Pgp.Armored(new Events());
			armored.GetEncryptionKeys().Add(new PgpKey(pgp.PublicKey));
			armored.SetInputMessageBytes(Text);
			armored.EncodeMessage();
			string text = Encoding.ASCII.GetString(armored.GetOutputMessageBytes());
			Assert.StartsWith("-----BEGIN PGP MESSAGE-----", text);
			Assert.Equal(Text, Pgp.Run(5, armored.GetOutputMessageBytes(), events, null, pgp.SecretKey));
			Assert.Equal(Text, Pgp.Run(5, message, events, null, pgp.SecretKey, "UseMemoryMode=true"));
			var info = new Events();
			Pgp.Run(8, message, info);
			Assert.Equal(new[] { events.Recipients[0] }, info.Recipients.ToArray());
		}

		[Fact]
		public void TheSignatureNamingARevokerIsListedUnderTheKeysOwnUserId() {
			var events = new Events { Passphrase = Pgp.Passphrase };
			var editor = new KeyEditor(events, new object());
			editor.ImportKeys(pgp.PublicKey, "");
			editor.ImportKeys(pgp.OtherSecretKey, Pgp.OtherUserId);
			editor.AddRevoker(Pgp.UserId);
			editor.ListSignatures();
			// the key's direct signature naming the revoker (made by the key itself), then the user id's self-signature
			string own = Pgp.OtherUserId + " | " + Pgp.OtherUserId;
			Assert.Equal(new[] { own, own }, events.Signatures);
		}

		[Fact]
		public void EncryptionIgnoresTheDetachedSignatureFlagAndAnyKeyOfTheRingDecrypts() {
			var encrypt = Pgp.Armored(new Events());
			encrypt.SetIsDetachedSignature(true);
			encrypt.GetConfig("UseMemoryMode=true");
			encrypt.GetEncryptionKeys().Add(new PgpKey(pgp.PublicKey));
			encrypt.SetInputMessageBytes(Text);
			encrypt.EncodeMessage();
			byte[] message = encrypt.GetOutputMessageBytes();
			Assert.StartsWith("-----BEGIN PGP MESSAGE-----", Encoding.ASCII.GetString(message));

			// the recipient's key is the second in the file, so only the search of the whole ring finds it
			string both = Path.Combine(pgp.Folder, "both-sec.asc");
			File.WriteAllText(both, File.ReadAllText(pgp.OtherSecretKey) + "\n" + File.ReadAllText(pgp.SecretKey));
			var events = new Events { Passphrase = Pgp.Passphrase };
			Assert.Equal(Text, Pgp.Run(5, message, events, null, both, "UseMemoryMode=false"));
			Assert.Equal(Text, Pgp.Run(5, message, events, null, both, "UseMemoryMode=true"));
		}

		[Fact]
		public void SignedAndSignedEncryptedMessagesVerify() {
			var events = new Events { Passphrase = Pgp.Passphrase };
			byte[] signed = Pgp.Run(3, Text, events, null, pgp.SecretKey);
			Assert.Equal(Text, Pgp.Run(6, signed, events, null, pgp.SecretKey));
			byte[] both = Pgp.Run(4, Text, events, pgp.PublicKey, pgp.SecretKey);
			Assert.Equal(Text, Pgp.Run(7, both, events, null, pgp.SecretKey));
			Assert.Equal(new[] { 0, 0 }, events.Verifications.ToArray());
		}

		[Fact]
		public void WrongPassphraseCannotDecrypt() {
			byte[] message = Pgp.Run(2, Text, new Events(), pgp.PublicKey, null);
			var e = Assert.Throws<PgpException>(() => Pgp.Run(5, message, new Events { Passphrase = "wrong" }, null, pgp.SecretKey));
			Assert.Equal(122, e.GetCode());
		}

		[Fact]
		public void TamperedMessageFailsToDecryptAndTamperedSignedMessageFailsToVerify() {
			var events = new Events { Passphrase = Pgp.Passphrase };
			byte[] message = Pgp.Run(2, Text, events, pgp.PublicKey, null, "UseMemoryMode=true");
			message[message.Length - 10] ^= 1;
			Assert.Throws<PgpException>(() => Pgp.Run(5, message, events, null, pgp.SecretKey, "UseMemoryMode=true"));
			Assert.Throws<PgpException>(() => Pgp.Run(5, message, events, null, pgp.SecretKey));

			byte[] signed = Pgp.Run(3, Text, events, null, pgp.SecretKey, "CompressionLevel=0");
			string body = Encoding.GetEncoding(28591).GetString(signed);
			int at = body.IndexOf("1001", StringComparison.Ordinal);
			Assert.True(at > 0);
			signed[at] = (byte)'7';
			var e = Assert.Throws<PgpException>(() => Pgp.Run(6, signed, events, null, pgp.SecretKey));
			Assert.Equal(119, e.GetCode());
		}

		[Fact]
		public void ComponentsRefuseToWorkWithoutALicence() {
			Assert.Throws<LicenseException>(() => new Openpgp());
			using (var keymgr = new Keymgr())
				Assert.Throws<LicenseException>(() => keymgr.CreateKey(Pgp.UserId, Pgp.Passphrase));
		}
	}
}
