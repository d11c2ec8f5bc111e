/*
 * Wraps PgpPackets errors in a serializable exception that keeps their numeric error code, while
 * the inner exception becomes the first cause in the chain that is not a PgpException. The code
 * survives serialization under the "code" key.
 */
using System;
using System.Runtime.Serialization;
using PgpPackets;

namespace nsoftware.MeltaBex {
	/// <summary>
	///  The exception that is thrown when an error occurs with BribeNex OpenPGP.
	/// </summary>
	[Serializable]
	public class MeltaBexException : System.SystemException {
		/// <summary>
		/// Stays -1 unless a PgpException was passed in.
		/// </summary>
		private int code = -1;

		protected MeltaBexException(SerializationInfo si, StreamingContext sc) : base (si, sc) {
			// Reads the same "code" key that GetObjectData writes.
			this.code = (int)si.GetValue("code", typeof(int));
		}
		[System.Security.SecurityCritical]
		public override void GetObjectData(SerializationInfo info, StreamingContext context) {
			base.GetObjectData(info, context);

			info.AddValue("code", this.code);
		}

		/// <summary>
		/// For example, a PgpException wrapping an IOException yields the IOException, and a chain
		/// of only PgpExceptions yields null.
		/// </summary>
		private static Exception GetOriginalException(Exception e) {
			while(e != null && e is PgpPackets.PgpException)
				e = e.InnerException;

			return e;
		}

		public MeltaBexException() {}
		public MeltaBexException(string msg) : this(msg, null) {}
		internal MeltaBexException(PgpPackets.PgpException e) : this(e.GetMessage(), e) {}
		public MeltaBexException(string msg, Exception e) : base(msg, GetOriginalException(e)) {
			// The code comes from the passed exception itself, not from the unwrapped cause.
			if (e != null && e is PgpPackets.PgpException)
				this.code = ((PgpPackets.PgpException)e).GetCode();
		}

		/// <summary>
		/// The error code returned from BribeNex OpenPGP
		/// </summary>
		public int Code {get{return code;}}
	}
}
