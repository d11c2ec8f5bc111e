/*
 * Declares the callbacks a key object uses to report progress, warnings, errors, user ID and
 * subkey details, and to look up other key rings by id. Because it extends PassphraseProvider,
 * every monitor must also be able to supply passphrases.
 */
namespace PgpPackets {
	internal abstract class KeyRingMonitor : PassphraseProvider {
		public KeyRingMonitor(object owner) : base(owner) {}
		public abstract void OnUserIdUpdate(string keyid);
		public abstract void ReportUserId(string keyhex, string signaturehex, string algorithm, int hashalgorithm, string fingerprint, int version, string versiontext, string createtime, string expiretime, bool marked);
		public abstract PgpKey FindKeyRing(string keyid);
		public abstract void ReportSubkey(string owner, string issuerid, string userid, string bits, string issuer, string algorithm, string createtime, int flags, int status);
		public abstract void LogMessage(string message);
		public abstract void LogWarning(string message);
		public abstract void OnError(string message);
		public abstract void OnPacketList(PacketList packets);
		public abstract void OnKeyPacket(PgpPacketBase packet);
		public abstract void OnKeyImported(PgpKey key, bool hasPublic, bool hasSecret);
	}
}
