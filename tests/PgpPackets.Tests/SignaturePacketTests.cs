using System.Linq;
using Xunit;

namespace PgpPackets.Tests {
	/// <summary>The subpackets of a signature: where they are looked up, how they are written and read back.</summary>
	public class SignaturePacketTests {
		[Fact]
		public void ASubpacketAddedToTheUnhashedAreaDoesNotHideTheSignedOne() {
			var signature = new SignaturePacket();
			signature.SetKeyExpiration(86400);
			var added = new KeyExpirationSubpacket();
			added.SetSeconds(1);
			signature.GetUnhashedSubpackets().Add(added);
			Assert.Equal(86400u, signature.GetKeyExpiration());
		}

		[Fact]
		public void ASensitiveRevocationKeyKeepsTheMandatoryClassBit() {
			var signature = new SignaturePacket();
			signature.SetRevocationKeySensitivity(true);
			Assert.Equal(0xC0, ((RevocationKeySubpacket)signature.GetReadPos().W(0)).GetKeyClass());
		}

		[Fact]
		public void AnIssuerFingerprintReadFromASignatureIsReadAndReplaced() {
			byte[] first = Enumerable.Repeat((byte)1, 20).ToArray(), second = Enumerable.Repeat((byte)2, 20).ToArray();
			var signature = new SignaturePacket();
			signature.SetIssuerFingerprint(first, 20);
			SignaturePacket parsed = Parse(signature);
			Assert.Equal(first, Fingerprint(parsed));
			parsed.SetIssuerFingerprint(second, 20);
			Assert.Equal(second, Fingerprint(Parse(parsed)));
		}

		// The body as it is read from a message: the written body and the two left-hash bytes of an unsigned signature.
		static SignaturePacket Parse(SignaturePacket signature) {
			var parsed = new SignaturePacket();
			var body = (PgpPacketBase)signature;
			parsed.Append(body.GetBytes().Take(body.GetLength()).Concat(new byte[2]).ToArray(), body.GetLength() + 2);
			return parsed;
		}

		static byte[] Fingerprint(SignaturePacket signature) {
			var subpacket = (IssuerFingerprintSubpacket)signature.GetReadPos().W(0);
			return subpacket.GetBool().Take(subpacket.GetFingerprintLength()).ToArray();
		}
	}
}
