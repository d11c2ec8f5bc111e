using System;
using System.Text;

namespace PgpPackets {
	/// <summary>
	/// Text and bytes in a charset (an encoding name such as "utf-8", or a code page number); no
	/// charset means UTF-8. ByteArrayToString = BytesToString = m, StringToByteArray = StringToBytes = L.
	/// </summary>
	internal static class TextConverter {
		static Encoding Get(string charset) {
			if (string.IsNullOrEmpty(charset)) return new UTF8Encoding(false);
			int cp;
			return int.TryParse(charset, out cp) ? Encoding.GetEncoding(cp) : Encoding.GetEncoding(charset);
		}
		static Encoding Get(int codePage) { return codePage <= 0 ? new UTF8Encoding(false) : Encoding.GetEncoding(codePage); }

		public static string ByteArrayToString(byte[] data, string charset) { return data == null ? "" : Get(charset).GetString(data); }
		public static string BytesToString(byte[] data, int codePage) { return data == null ? "" : Get(codePage).GetString(data); }
		public static string m(byte[] data, string charset) { return ByteArrayToString(data, charset); }
		public static byte[] StringToByteArray(string text, string charset) { return text == null ? new byte[0] : Get(charset).GetBytes(text); }
		public static byte[] StringToBytes(string text, int codePage) { return text == null ? new byte[0] : Get(codePage).GetBytes(text); }
	}

	/// <summary>A file-system path (only what the engine asks of it).</summary>
	internal sealed class FileHandle {
		readonly string path;
		public FileHandle(string path) { this.path = path ?? ""; }
		public static char GetSeparatorChar() { return System.IO.Path.DirectorySeparatorChar; }
		/// <summary>
		/// True when the path names a folder (an existing directory, or a path ending in a
		/// separator): the keyring code then puts its file names (pubring.gpg, secring.gpg) in it.
		/// </summary>
		public bool IsUri() {
			return path.Length > 0 && (System.IO.Directory.Exists(path) || path.EndsWith("/", StringComparison.Ordinal) || path.EndsWith("\\", StringComparison.Ordinal));
		}
		/// <summary>True for a \\server\share path.</summary>
		public bool IsUnc() { return path.StartsWith("\\\\", StringComparison.Ordinal); }
	}

	/// <summary>A compiled regular expression (the user ID pattern).</summary>
	internal sealed class KeyCacheType {
		readonly System.Text.RegularExpressions.Regex regex;
		public KeyCacheType(string pattern) { regex = new System.Text.RegularExpressions.Regex(pattern); }
		public bool IsMatch(string text) { return text != null && regex.IsMatch(text); }
	}
}
