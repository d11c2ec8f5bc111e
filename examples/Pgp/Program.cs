/*
 * Each step uses its own Keymgr or Openpgp instance, disposed when its block ends. The steps share
 * data only through the two .asc files and the encrypted and signed strings, so the steps must run
 * in this order. An exception from any step skips the rest, writes its type and message to
 * standard error, and makes the process exit with 1; a full run exits with 0.
 */
using System;
using System.IO;
using nsoftware.MeltaBex;

// Makes an RSA key pair with Keymgr and exports both halves (ASCII armored), encrypts a text to
// the public key with Openpgp, decrypts it with the secret key, then signs it and verifies the
// signature. Usage: PgpExample [folder for the key files]
static class Program {
  static int Main(string[] args) {
    // CreateDirectory does nothing when the folder already exists, so repeated runs write their
    // key files into the same place.
    string folder = args.Length > 0 ? args[0] : Path.Combine(Path.GetTempPath(), "PgpExample");
    Directory.CreateDirectory(folder);
    string publicKeyFile = Path.Combine(folder, "example-pub.asc");
    string secretKeyFile = Path.Combine(folder, "example-sec.asc");
    // The same passphrase locks the secret key when CreateKey makes it and must be given again to
    // every Key loaded from the secret key file.
    const string passphrase = "example passphrase";
    try {
      using (var keymgr = new Keymgr()) {
        keymgr.Config("PublicKeyLength=2048");
        keymgr.CreateKey("Example <example@example.com>", passphrase);
        keymgr.ExportPublicKey(publicKeyFile, true);
        keymgr.ExportSecretKey(secretKeyFile, true);
        Console.WriteLine("Key " + keymgr.Key.Id + " written to " + publicKeyFile + " and " + secretKeyFile);
      }

      string encrypted;
      using (var pgp = new Openpgp()) {
        // Encryption needs only the recipient's public key, so the secret key file is not read
        // here.
        pgp.RecipientKeys.Add(new Key(publicKeyFile));
        pgp.ASCIIArmor = true;
        pgp.InputMessage = "Positive pay export, 3 checks, 1,234.56 USD";
        pgp.Encrypt();
        encrypted = pgp.OutputMessage;
        Console.WriteLine(encrypted);
      }

      using (var pgp = new Openpgp()) {
        // Decryption and signing load the secret key file, which cannot be used without the
        // passphrase that locked it.
        pgp.Keys.Add(new Key(secretKeyFile) { Passphrase = passphrase });
        pgp.InputMessage = encrypted;
        pgp.Decrypt();
        Console.WriteLine("Decrypted: " + pgp.OutputMessage);
      }

      string signed;
      using (var pgp = new Openpgp()) {
        pgp.Keys.Add(new Key(secretKeyFile) { Passphrase = passphrase });
        pgp.ASCIIArmor = true;
        pgp.InputMessage = "Signed by the example";
        pgp.Sign();
        signed = pgp.OutputMessage;
      }
      using (var pgp = new Openpgp()) {
        // Verification needs only the signer's public key. The handler must be attached before
        // VerifySignature so that it sees the result, and a Status of 0 is shown as valid.
        pgp.SignerKeys.Add(new Key(publicKeyFile));
        pgp.OnVerificationStatus += (s, e) => Console.WriteLine("Signature of key " + e.KeyId + ": " + (e.Status == 0 ? "valid" : "status " + e.Status));
        pgp.InputMessage = signed;
        pgp.VerifySignature();
        Console.WriteLine("Verified text: " + pgp.OutputMessage);
      }
      return 0;
    } catch (Exception e) {
      Console.Error.WriteLine(e.GetType().Name + ": " + e.Message);
      return 1;
    }
  }
}
