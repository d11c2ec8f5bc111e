using System;
using System.IO;
using System.Text;
using Xunit;

namespace PgpPackets.Tests {
	/// <summary>Interoperability with GnuPG (gpg must be installed), in a temporary GNUPGHOME.</summary>
	public class GpgTests : IClassFixture<Pgp>, IDisposable {
		readonly Pgp pgp;
		readonly Gpg gpg = new Gpg();
		static readonly byte[] Text = Encoding.UTF8.GetBytes("Positive pay file, account 12345678\n1001,250.00\n");

		public GpgTests(Pgp pgp) { this.pgp = pgp; }
		public void Dispose() { gpg.Dispose(); }

		[Fact]
		public void GpgDecryptsWhatOpenpgpEncryptsToAGpgKeyAndVerifiesOurSignatures() {
			gpg.Ok(null, "--passphrase ''", "--quick-gen-key", "'Gpg Bank <gpg@bank.test>'", "rsa2048", "default", "never");
			gpg.Ok(null, "--passphrase ''", "--quick-add-key", Fingerprint("gpg@bank.test"), "rsa2048", "encr", "never");
			string gpgKey = Path.Combine(pgp.Folder, "gpg-pub.asc");
			File.WriteAllBytes(gpgKey, gpg.Ok(null, "-a", "--export", "gpg@bank.test"));
			gpg.Ok(File.ReadAllBytes(pgp.PublicKey), "--import");

			var events = new Events { Passphrase = Pgp.Passphrase };
			var engine = Pgp.Armored(events);
			engine.GetEncryptionKeys().Add(new PgpKey(gpgKey));
			engine.GetSigningKeys().Add(new PgpKey(pgp.SecretKey));
			engine.SetInputMessageBytes(Text);
			engine.EncodeSignedMessage();
			byte[] stdout; string stderr;
			Assert.Equal(0, gpg.Run(out stdout, out stderr, engine.GetOutputMessageBytes(), "--passphrase ''", "--decrypt"));
			Assert.Equal(Text, stdout);
			Assert.Contains("Good signature from \"" + Pgp.UserId, stderr);

			byte[] clear = Pgp.Run(3, Text, events, null, pgp.SecretKey, "UseMemoryMode=true");
			var clearSigner = Pgp.Armored(events);
			clearSigner.SetIsClearSigned(true);
			clearSigner.GetSigningKeys().Add(new PgpKey(pgp.SecretKey));
			clearSigner.SetInputMessageBytes(Text);
			clearSigner.EncodeDetachedSignature();
			Assert.Equal(0, gpg.Run(out stdout, out stderr, clearSigner.GetOutputMessageBytes(), "--verify"));
			Assert.Equal(0, gpg.Run(out stdout, out stderr, clear, "--decrypt"));
			Assert.Equal(Text, stdout);
		}

		[Fact]
		public void OpenpgpDecryptsAndVerifiesWhatGpgEncryptsAndSignsToOurKey() {
			gpg.Ok(File.ReadAllBytes(pgp.SecretKey), "--passphrase '" + Pgp.Passphrase + "'", "--import");
			byte[] message = gpg.Ok(Text, "--passphrase '" + Pgp.Passphrase + "'", "-a", "-s", "-e", "-r", "pgp@bank.test", "-u", "pgp@bank.test");
			foreach (string mode in new[] { "UseMemoryMode=false", "UseMemoryMode=true" }) {
				var events = new Events { Passphrase = Pgp.Passphrase };
				Assert.Equal(Text, Pgp.Run(7, message, events, null, pgp.SecretKey, mode));
				Assert.Equal(new[] { 0 }, events.Verifications.ToArray());
			}
			byte[] tampered = (byte[])message.Clone();
			int body = Encoding.ASCII.GetString(tampered).IndexOf("\n\n", StringComparison.Ordinal) + 2;
			tampered[body + 300] = (byte)(tampered[body + 300] == 'A' ? 'B' : 'A');
			Assert.ThrowsAny<Exception>(() => Pgp.Run(7, tampered, new Events { Passphrase = Pgp.Passphrase }, null, pgp.SecretKey));
		}

		string Fingerprint(string userId) {
			foreach (string line in Encoding.UTF8.GetString(gpg.Ok(null, "--with-colons", "--list-keys", userId)).Split('\n'))
				if (line.StartsWith("fpr:", StringComparison.Ordinal)) return line.Split(':')[9];
			throw new InvalidOperationException("no key " + userId);
		}
	}
}
