/*
 * Declares the callback PgpKey uses to get a passphrase, which it reads back from element 0 of the
 * array.
 */
namespace PgpPackets {
	internal abstract class PassphraseProvider : ClientConstants {
		public PassphraseProvider(object owner) : base(owner) {}
		public abstract void DecryptKey(string userid, string keyid, string[] passphrase);
	}

}
