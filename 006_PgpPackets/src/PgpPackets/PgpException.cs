using System;

namespace PgpPackets {
	/// <summary>
	/// The engine's error: a numeric code (see ArmorUtil.GetErrorMessage) and a message. The
	/// public components wrap it in MeltaBexException. Short names: L() = GetCode(), A() =
	/// GetMessage(); static b(e) = GetMessage(e), m(e) = code of e.
	/// </summary>
	[Serializable]
	internal class PgpException : Exception {
		readonly int code;

		public PgpException(int code, string message) : base(message ?? "") { this.code = code; }
		public PgpException(string message) : this(-1, message) {}
		public PgpException(Exception inner) : this(inner, CodeOf(inner), GetMessage(inner)) {}
		public PgpException(Exception inner, int code, string message) : base(message ?? "", inner) { this.code = code; }
		protected PgpException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context) {}

		public int GetCode() { return code; }
		public int L() { return code; }
		public string GetMessage() { return Message; }
		public string GetDescription() { return Message; }
		public string A() { return Message; }

		/// <summary>The message of any exception; for a PgpException without text, the text of its code.</summary>
		public static string GetMessage(Exception e) {
			if (e == null) return "";
			if (e is PgpException && string.IsNullOrEmpty(e.Message)) return ArmorUtil.GetErrorMessage(((PgpException)e).code);
			return e.Message;
		}
		public static string b(Exception e) { return GetMessage(e); }
		/// <summary>The code of a PgpException (or of the PgpException it wraps); -1 for anything else.</summary>
		static int CodeOf(Exception e) { return e is PgpException ? ((PgpException)e).code : -1; }
	}
}
