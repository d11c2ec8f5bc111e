/*
 * Keeps four constructor values and lazily builds two CsrResult objects from them, creating each
 * one on first request and reusing it afterwards.
 */
namespace PgpPackets {
	internal sealed class CertificateEntry2  {
		// Private Member Variables
		private int type;
		private byte[] data;
		private string salt;
		private byte[] serial;
		private CsrResult primary;
		private CsrResult secondary;

		public CertificateEntry2(int nType, byte[] uClassSer, string iSalt, byte[] loSserialNO) 
		{
			this.type = nType;
			this.data = uClassSer;
			this.salt = iSalt;
			this.serial = loSserialNO;
			this.primary = null;
			this.secondary = null;
		}

		public CsrResult GetPrimary() {
			if (this.primary == null) {
				// Built from all four stored values, in the order they were passed in.
				this.primary = new CsrResult(this.type, this.data, this.salt,  this.serial);
			}
			return this.primary;
		}

		public CsrResult GetSecondary() {
			if (this.secondary == null) {
				// Uses only the stored serial bytes; the other arguments are fixed literals.
				this.secondary = new CsrResult(9, this.serial, "", "*");
			}
			return this.secondary;
		}

		public string SecondaryValueA() { 
			return this.GetSecondary().uD();
		}

		/// <summary>
		/// Returns the same call as SecondaryValueA.
		/// </summary>
		public string SecondaryValueB() {
			return this.GetSecondary().uD(); 
		}

		public string SecondaryValueC() {
			return this.GetSecondary().uP();
		}

		public string SecondaryValueD() { 
			return this.GetSecondary().jY();
		}
	}
}
