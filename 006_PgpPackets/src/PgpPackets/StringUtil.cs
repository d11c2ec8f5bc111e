using System;
using System.Text;

namespace PgpPackets {
	/// <summary>
	/// Text and byte-array helpers. Text in packets (user IDs, file names) is UTF-8. Short names and
	/// descriptive names of the same helper sit side by side.
	/// </summary>
	internal static class StringUtil {
		static readonly Encoding Utf8 = new UTF8Encoding(false);

		public static bool Dz(string s) { return string.IsNullOrEmpty(s); }
		/// <summary>The text from start up to (not including) end.</summary>
		public static string q(string s, int start, int end) { return s.Substring(start, end - start); }

		// ---- text <-> bytes (UTF-8)
		public static byte[] StringToBytes(string s) { return s == null ? new byte[0] : Utf8.GetBytes(s); }
		public static byte[] ToBytes(string s) { return StringToBytes(s); }
		public static byte[] Dt(string s) { return StringToBytes(s); }
		public static byte[] DQ(string s) { return StringToBytes(s); }
		public static string BytesToString(byte[] b, int index, int length) { return b == null ? "" : Utf8.GetString(b, index, length); }

		// ---- arrays
		public static byte[] s(byte[] b, int offset, int length) { return SubArray(b, offset, length); }
		public static byte[] SubArray(byte[] b, int offset, int length) {
			byte[] r = new byte[length];
			Buffer.BlockCopy(b, offset, r, 0, length);
			return r;
		}
		public static byte[] Copy(byte[] b, int offset, int length) { return SubArray(b, offset, length); }
		public static byte[] CloneBytes(byte[] b, int offset, int length) { return b == null ? null : SubArray(b, offset, length); }
		public static byte[] o(byte[] b) { return b == null ? null : (byte[])b.Clone(); }
		public static bool a(byte[] x, byte[] y) { return AreEqual(x, y); }
		public static bool AreEqual(byte[] x, byte[] y) {
			if (x == null || y == null) return x == y;
			if (x.Length != y.Length) return false;
			for (int i = 0; i < x.Length; i++) if (x[i] != y[i]) return false;
			return true;
		}
		/// <summary>Reverses the array in place.</summary>
		public static void Ru(byte[] b) { if (b != null) Array.Reverse(b); }
		/// <summary>
		/// The data cut into units of the given bit width. Only bytes (8) are used: the result is a
		/// copy of the array (copy false hands back the array itself).
		/// </summary>
		public static byte[] Slice(int bits, byte[] b, bool copy) {
			if (bits != 8) throw new ArgumentException("Only 8-bit units are supported.", "bits");
			if (b == null) return new byte[0];
			return copy ? (byte[])b.Clone() : b;
		}
		public static byte[] Slice(int bits, byte[] b) { return Slice(bits, b, true); }

		// ---- numbers (big-endian)
		public static int ReadInt(byte[] b, int index, int length) {
			int v = 0;
			for (int i = 0; i < length; i++) v = (v << 8) | b[index + i];
			return v;
		}
		public static void WriteLong(long value, byte[] b, int offset, int length) {
			for (int i = length - 1; i >= 0; i--) { b[offset + i] = (byte)value; value >>= 8; }
		}

		// ---- hex and base64
		public static string ToHex(byte[] b) {
			StringBuilder sb = new StringBuilder(b == null ? 0 : b.Length * 2);
			if (b != null) foreach (byte x in b) sb.Append(x.ToString("X2"));
			return sb.ToString();
		}
		public static byte[] FromHex(string hex) {
			StringBuilder sb = new StringBuilder();
			if (hex != null) {
				if (hex.StartsWith("0x", StringComparison.OrdinalIgnoreCase)) hex = hex.Substring(2);
				foreach (char c in hex) if (Uri.IsHexDigit(c)) sb.Append(c);
			}
			if (sb.Length % 2 == 1) sb.Insert(0, '0');
			byte[] r = new byte[sb.Length / 2];
			for (int i = 0; i < r.Length; i++) r[i] = Convert.ToByte(sb.ToString(i * 2, 2), 16);
			return r;
		}
		/// <summary>Base64 of length bytes from offset, as ASCII bytes; wrap breaks it into lines of 64 (CRLF).</summary>
		public static byte[] L(byte[] b, int offset, int length, bool wrap) {
			string s = Convert.ToBase64String(b, offset, length, wrap ? Base64FormattingOptions.InsertLineBreaks : Base64FormattingOptions.None);
			return Encoding.ASCII.GetBytes(s);
		}

		// ---- value lists ("9,8,7")
		public static string[] ToValues(int count, byte[] values) {
			int n = values == null ? 0 : Math.Min(count, values.Length);
			string[] r = new string[n];
			for (int i = 0; i < n; i++) r[i] = values[i].ToString();
			return r;
		}
		public static byte[] FromValues(int count, string[] values) {
			int n = values == null ? 0 : Math.Min(count, values.Length);
			byte[] r = new byte[n];
			for (int i = 0; i < n; i++) {
				int v;
				if (!int.TryParse(values[i], out v) || v < 0 || v > 255) throw new PgpException(109, "Invalid algorithm value: " + values[i] + ".");
				r[i] = (byte)v;
			}
			return r;
		}
		public static string JoinValues(string[] values) { return values == null ? "" : string.Join(",", values); }
		public static string[] SplitValues(string s) {
			if (string.IsNullOrEmpty(s)) return new string[0];
			string[] parts = s.Split(new[] { ',', ' ', ';' }, StringSplitOptions.RemoveEmptyEntries);
			return parts;
		}
	}

	/// <summary>Array copy and clock helpers (u/Copy = Array.Copy, t/CurrentTimeMillis = Unix milliseconds).</summary>
	internal static class ArrayUtil {
		public static void Copy(byte[] src, int srcOffset, byte[] dst, int dstOffset, int length) { Buffer.BlockCopy(src, srcOffset, dst, dstOffset, length); }
		public static long CurrentTimeMillis() { return (DateTime.UtcNow.Ticks - TimeUtils.EpochTicks) / TimeSpan.TicksPerMillisecond; }
	}

	/// <summary>Unix-time (milliseconds) and DateTime-tick conversions.</summary>
	internal static class TimeUtils {
		internal static readonly long EpochTicks = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc).Ticks;
		public static long ToDateTimeTicks(long unixMillis) { return EpochTicks + unixMillis * TimeSpan.TicksPerMillisecond; }
		public static long FromDateTimeTicks(long ticks) { return (ticks - EpochTicks) / TimeSpan.TicksPerMillisecond; }
	}

	/// <summary>A point in time (UTC) with java-style date formatting.</summary>
	internal sealed class DateFormatter {
		readonly DateTime value;
		public DateFormatter(DateTime value) { this.value = value; }
		public static DateFormatter Now() { return new DateFormatter(DateTime.UtcNow); }
		public DateTime ToDateTime() { return value; }
		/// <summary>Formats with a .NET/java-style pattern such as "dd-MMM-yyyy HH:mm:ss" (invariant culture).</summary>
		public static string Format(DateTime time, string format) { return time.ToString(format, System.Globalization.CultureInfo.InvariantCulture); }
	}

	/// <summary>Array copy under the name some files use, and a monitor wait.</summary>
	internal static class HashtableHelper {
		public static void Copy(byte[] src, int srcOffset, byte[] dst, int dstOffset, int length) { Buffer.BlockCopy(src, srcOffset, dst, dstOffset, length); }
		public static void U(byte[] src, int srcOffset, byte[] dst, int dstOffset, int length) { Copy(src, srcOffset, dst, dstOffset, length); }
		/// <summary>Waits on the object's monitor (the caller holds its lock) for up to the given milliseconds.</summary>
		public static void Wait(object sync, int milliseconds) { System.Threading.Monitor.Wait(sync, milliseconds); }
		public static void t(object sync, int milliseconds) { Wait(sync, milliseconds); }
	}
}
