/*
 * Test support for the packet library, in four pieces. Events records recipient key ids,
 * verification statuses and "userId | issuerUserId" signature entries, and answers every
 * passphrase request with one configured string. Pgp makes two RSA key pairs in its constructor
 * and writes their armored exports under a per-instance temp folder that Dispose deletes. The
 * static Run builds a fresh processor, adds keys and settings, feeds the input bytes, runs one
 * numbered job and returns the output. Gpg runs the gpg command line against its own private home
 * directory.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Text;

namespace PgpPackets.Tests {
	/// <summary>Records the engine's events and answers passphrase requests.</summary>
	sealed class Events : IPgpEventListener, KeyManager {
		/// <summary>
		/// This is the value FireKeyPassphrase hands back, so it must match the passphrase the keys
		/// were created with.
		/// </summary>
		public string Passphrase = "";
		public readonly List<int> Verifications = new List<int>();
		public readonly List<string> Recipients = new List<string>();
		public readonly List<string> Signatures = new List<string>();
		public void FireError(int code, string description) {}
		/// <summary>
		/// The request arrives as an array used as an out slot; only element 0 is written, so the
		/// caller must pass at least one element.
		/// </summary>
		public void FireKeyPassphrase(string userId, string keyId, string[] passphrase) { passphrase[0] = Passphrase; }
		public void FireProgress(long bytes, int percent, int operation, bool[] eof) {}
		public void FireRecipientInfo(string keyId, string algorithm) { Recipients.Add(keyId); }
		public void FireSignatureInfo(string keyId, string signingAlgorithm, string publicKeyAlgorithm) {}
		public void FireStatus(string message) {}
		public void FireVerificationStatus(string keyId, int status) { Verifications.Add(status); }
		public void FireKeyList(string userId, string keyId, string fingerprint, bool hasSecretKey, string algorithm, int length, string curve) {}
		/// <summary>
		/// Only the two user ids are kept, so tests can check which user id each issuer signed.
		/// </summary>
		public void FireSignatureList(string userId, string issuerKeyId, string issuerUserId, string algorithm, string curve, string hash, string date, int signatureClass, int validity) { Signatures.Add(userId + " | " + issuerUserId); }
		public void FireSubkeyList(string keyId, string fingerprint, string algorithm, int length, string curve, int flags, string usage, string date, string expires, bool revoked) {}
	}

	/// <summary>
	/// Two RSA key pairs made once by the key editor (the engine of Keymgr), at its default length,
	/// and exported armored to temporary files, plus helpers that run the engine of Openpgp.
	/// </summary>
	public sealed class Pgp : IDisposable {
		/// <summary>
		/// A new GUID per instance gives each fixture its own folder, and Dispose removes it
		/// recursively.
		/// </summary>
		public readonly string Folder = Path.Combine(Path.GetTempPath(), "PgpPacketsTests", Guid.NewGuid().ToString("N"));
		public readonly string PublicKey, SecretKey, OtherSecretKey;
		public const string UserId = "Bank Test <pgp@bank.test>", OtherUserId = "Other Test <other@bank.test>", Passphrase = "correct horse";

		public Pgp() {
			Directory.CreateDirectory(Folder);
			PublicKey = Path.Combine(Folder, "pub.asc");
			SecretKey = Path.Combine(Folder, "sec.asc");
			OtherSecretKey = Path.Combine(Folder, "other-sec.asc");
			// Every export follows the CreateKey it belongs to; no public key file is written for
			// the second pair, only its secret key.
			var editor = new KeyEditor(new Events { Passphrase = Passphrase }, new object());
			editor.CreateKey(UserId, Passphrase);
			editor.ExportPublicKey(PublicKey, true);
			editor.ExportSecretKey(SecretKey, true);
			editor.CreateKey(OtherUserId, Passphrase);
			editor.ExportSecretKey(OtherSecretKey, true);
		}

		/// <summary>Runs one Openpgp job (2 encrypt, 3 sign, 4 sign and encrypt, 5 decrypt, 6 verify, 7 decrypt and verify, 8 recipient info).</summary>
		internal static byte[] Run(int job, byte[] input, Events events, string encryptTo = null, string signOrDecryptWith = null, params string[] config) {
			var engine = new PgpProcessor(events, new object());
			// Each path becomes a new PgpKey, and the same file is added as both signing and
			// verification key, so one secret key can sign and check in a single run.
			if (encryptTo != null) engine.GetEncryptionKeys().Add(new PgpKey(encryptTo));
			if (signOrDecryptWith != null) {
				engine.GetSigningKeys().Add(new PgpKey(signOrDecryptWith));
				engine.GetVerificationKeys().Add(new PgpKey(signOrDecryptWith));
			}
			// The result of each GetConfig call is discarded.
			foreach (string setting in config) engine.GetConfig(setting);
			engine.SetInputMessageBytes(input);
			// A job number outside 2 to 8 runs no operation; the method still returns whatever
			// output bytes the processor holds.
			switch (job) {
				case 2: engine.EncodeMessage(); break;
				case 3: engine.EncodeDetachedSignature(); break;
				case 4: engine.EncodeSignedMessage(); break;
				case 5: engine.DecodeSignedMessage(); break;
				case 6: engine.VerifyDetachedSignature(); break;
				case 7: engine.DecodeEncryptedMessage(); break;
				case 8: engine.DecodeRecursively(); break;
			}
			return engine.GetOutputMessageBytes();
		}
		/// <summary>
		/// Gives a processor with armored output switched on and no keys or input; the caller adds
		/// those.
		/// </summary>
		internal static PgpProcessor Armored(Events events) { var p = new PgpProcessor(events, new object()); p.SetArmorOutput(true); return p; }

		/// <summary>
		/// An IOException during deletion is swallowed, so disposal never fails and the folder may
		/// be left behind.
		/// </summary>
		public void Dispose() { try { Directory.Delete(Folder, true); } catch (IOException) {} }
	}

	/// <summary>GnuPG (gpg) in a temporary GNUPGHOME.</summary>
	public sealed class Gpg : IDisposable {
		/// <summary>
		/// Twelve hex characters of a GUID give each instance its own home directory.
		/// </summary>
		public readonly string Home = Path.Combine(Path.GetTempPath(), "PgpPacketsGnupg", Guid.NewGuid().ToString("N").Substring(0, 12));
		public Gpg() { Directory.CreateDirectory(Home); }

		/// <summary>Runs gpg in batch mode (no passphrase prompts); returns its exit code, stdout and stderr.</summary>
		public int Run(out byte[] stdout, out string stderr, byte[] stdin, params string[] args) {
			// The caller's arguments are joined with single spaces and no quoting, so an argument
			// that contains a space reaches gpg as two.
			var start = new ProcessStartInfo("gpg", "--batch --yes --no-tty --pinentry-mode loopback --trust-model always " + string.Join(" ", args)) {
				UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true, RedirectStandardError = true
			};
			// GNUPGHOME is set only in the child's environment, so gpg keeps its keyrings and
			// state under Home.
			start.EnvironmentVariables["GNUPGHOME"] = Home;
			using (var p = Process.Start(start)) {
				// Both stderr and stdout are drained asynchronously before stdin is written, so a
				// child that fills an output pipe while still reading input cannot block both
				// sides.
				var err = p.StandardError.ReadToEndAsync();
				var output = new MemoryStream();
				var copy = p.StandardOutput.BaseStream.CopyToAsync(output);
				if (stdin != null) p.StandardInput.BaseStream.Write(stdin, 0, stdin.Length);
				// Closing stdin signals end of input; a gpg command that reads stdin would
				// otherwise wait forever.
				p.StandardInput.Close();
				// Waiting for the copy ensures output holds every stdout byte before it is turned
				// into an array.
				copy.Wait();
				p.WaitForExit();
				stdout = output.ToArray();
				stderr = err.Result;
				return p.ExitCode;
			}
		}
		/// <summary>
		/// Turns a nonzero exit code into an exception that carries the arguments and stderr, and
		/// otherwise returns stdout.
		/// </summary>
		public byte[] Ok(byte[] stdin, params string[] args) {
			byte[] o; string e;
			int rc = Run(out o, out e, stdin, args);
			if (rc != 0) throw new InvalidOperationException("gpg " + string.Join(" ", args) + " failed: " + e);
			return o;
		}

		public void Dispose() {
			// gpgconf is asked to stop all components started for this home before the directory
			// is deleted; any failure, including a missing gpgconf, is ignored.
			try { Process.Start(new ProcessStartInfo("gpgconf", "--kill all") { UseShellExecute = false, EnvironmentVariables = { ["GNUPGHOME"] = Home } }).WaitForExit(); } catch (Exception) {}
			try { Directory.Delete(Home, true); } catch (IOException) {}
		}
	}
}
