using System;
using System.Text;

namespace PgpPackets {
	/// <summary>
	/// A growable byte buffer that doubles as a string builder. Strings map to bytes one to one
	/// (ISO-8859-1), so any byte sequence survives a round trip through a string. Most files call
	/// its members by short names, a few by descriptive ones; both name the same operations.
	/// An array handed out by m()/GetBytes() is never changed by later calls on the buffer.
	/// </summary>
	internal sealed class ByteBuffer2 {
		static readonly Encoding Latin1 = Encoding.GetEncoding(28591);
		static readonly byte[] Empty = new byte[0];
		byte[] data = Empty;
		int len;

		internal static string ToStr(byte[] b, int off, int count) { return count <= 0 ? "" : Latin1.GetString(b, off, count); }
		internal static byte[] ToBytes(string s) { return string.IsNullOrEmpty(s) ? Empty : Latin1.GetBytes(s); }

		void Grow(int extra) {
			if (len + extra <= data.Length && data != Empty) return;
			byte[] n = new byte[Math.Max(len + extra, Math.Max(16, data.Length * 2))];
			Buffer.BlockCopy(data, 0, n, 0, len);
			data = n;
		}
		void Replace(byte[] b, int off, int count) {
			if (count < 0) count = 0;
			byte[] n = new byte[count];
			if (count > 0) Buffer.BlockCopy(b, off, n, 0, count);
			data = n; len = count;
		}

		// ---- length and contents
		public int C() { return len; }
		public int GetLength() { return len; }
		public int Count() { return len; }
		/// <summary>The contents as an array of exactly C() bytes.</summary>
		public byte[] m() {
			if (data.Length != len) { byte[] n = new byte[len]; Buffer.BlockCopy(data, 0, n, 0, len); data = n; }
			return data;
		}
		public byte[] GetBytes() { return m(); }
		public byte[] GetBuffer() { return m(); }
		public string r() { return ToStr(data, 0, len); }
		public string GetString() { return r(); }
		public string ToText() { return r(); }
		public override string ToString() { return r(); }

		// ---- clear and set
		public void j() { data = Empty; len = 0; }
		public void Clear() { j(); }
		public void W(string s) { byte[] b = ToBytes(s); Replace(b, 0, b.Length); }
		public void Set(string s) { W(s); }
		public void SetString(string s) { W(s); }
		/// <summary>Sets the contents to the first count characters of s.</summary>
		public void S(string s, int count) { if (s == null) s = ""; W(s.Substring(0, Math.Max(0, Math.Min(count, s.Length)))); }
		public void X(byte[] b, int count) { if (b == null) { j(); return; } Replace(b, 0, Math.Min(count, b.Length)); }
		public void SetBytes(byte[] b, int count) { X(b, count); }
		public void SetBytes(byte[] b) { e(b); }
		public void e(byte[] b) { if (b == null) j(); else Replace(b, 0, b.Length); }
		public void LP(ByteBuffer2 o) { if (o == null || o == this) { if (o == null) j(); return; } Replace(o.data, 0, o.len); }
		public void Assign(ByteBuffer2 o) { LP(o); }

		// ---- append
		public void k(byte[] b, int count) {
			if (b == null || count <= 0) return;
			count = Math.Min(count, b.Length);
			Grow(count); Buffer.BlockCopy(b, 0, data, len, count); len += count;
		}
		public void AppendBytes(byte[] b, int count) { k(b, count); }
		public void AppendBytes(byte[] b) { if (b != null) k(b, b.Length); }
		public void P(byte[] b) { AppendBytes(b); }
		public void L(string s) { byte[] b = ToBytes(s); k(b, b.Length); }
		/// <summary>Appends the first count characters of s.</summary>
		public void L(string s, int count) { if (s == null) return; L(s.Substring(0, Math.Max(0, Math.Min(count, s.Length)))); }
		public void Append(string s) { L(s); }
		public void Append(string s, int count) { L(s, count); }
		public void Append(byte[] b, int count) { k(b, count); }
		public void AppendString(string s) { L(s); }
		public void j(byte b) { Grow(1); data[len++] = b; }
		public void j(int b) { j((byte)b); }
		public void AppendByte(byte b) { j(b); }
		public void T(char c) { j((byte)c); }
		public void AppendChar(char c) { j((byte)c); }
		public void f(int v) { L(v.ToString(System.Globalization.CultureInfo.InvariantCulture)); }
		public void AppendInt(int v) { f(v); }
		public void A(long v) { L(v.ToString(System.Globalization.CultureInfo.InvariantCulture)); }
		public void v(long v) { A(v); }
		public void AppendLong(long v) { A(v); }
		/// <summary>Appends printf-style formatted text (%s, %d, %x, %X with flags and width).</summary>
		public void A(string format, params object[] args) { L(Format(format, args)); }
		public void AppendFormat(string format, params object[] args) { A(format, args); }
		/// <summary>Sets the contents to printf-style formatted text.</summary>
		public void H(string format, params object[] args) { W(Format(format, args)); }
		public void SetFormat(string format, params object[] args) { H(format, args); }
		/// <summary>Appends the base64 encoding of the first count bytes, in lines of 64 characters joined by CRLF.</summary>
		public void R(byte[] b, int count) {
			string s = Convert.ToBase64String(b ?? Empty, 0, Math.Min(count, b == null ? 0 : b.Length));
			for (int i = 0; i < s.Length; i += 64) {
				if (i > 0) L("\r\n");
				L(s.Substring(i, Math.Min(64, s.Length - i)));
			}
		}

		// ---- compare and search
		public bool R(string s) { return string.Equals(r(), s ?? "", StringComparison.Ordinal); }
		public bool EqualsString(string s) { return R(s); }
		public bool Matches(string s) { return R(s); }
		/// <summary>True when the text ends with s, ignoring case (a key ID matches the end of a fingerprint or a longer ID).</summary>
		public bool q(string s) { return !string.IsNullOrEmpty(s) && r().EndsWith(s, StringComparison.OrdinalIgnoreCase); }
		public bool D(string s) { return string.Equals(r(), s ?? "", StringComparison.OrdinalIgnoreCase); }
		public bool MatchesIgnoreCase(string s) { return D(s); }
		public bool e(byte[] b, int count) {
			if (b == null) return len == 0;
			if (count != len || count > b.Length) return false;
			for (int i = 0; i < count; i++) if (data[i] != b[i]) return false;
			return true;
		}
		public bool Matches(byte[] b, int count) { return e(b, count); }
		public bool Z(byte[] b) { return e(b, b == null ? 0 : b.Length); }
		public bool i(string s) { return r().StartsWith(s ?? "", StringComparison.Ordinal); }
		public bool StartsWith(string s) { return i(s); }
		public bool EndsWith(string s) { return r().EndsWith(s ?? "", StringComparison.Ordinal); }
		public int Lc(string s) { return r().IndexOf(s ?? "", StringComparison.Ordinal); }
		public int IndexOf(char c) { return r().IndexOf(c); }
		/// <summary>Index of s at or after start, or -1.</summary>
		public int W(string s, int start) { return start > len ? -1 : r().IndexOf(s ?? "", start, StringComparison.Ordinal); }

		// ---- bytes and slices
		/// <summary>The byte at index, as a character (0 to 255).</summary>
		public char Lv(int index) { if (index < 0 || index >= len) throw new IndexOutOfRangeException(); return (char)data[index]; }
		public void D(int index, byte value) { if (index < 0 || index >= len) throw new IndexOutOfRangeException(); m(); byte[] n = (byte[])data.Clone(); n[index] = value; data = n; }
		public void D(int index, char value) { D(index, (byte)value); }
		public void SetAt(int index, byte value) { D(index, value); }
		/// <summary>A copy of the bytes from index to the end.</summary>
		public byte[] LA(int index) { index = Math.Max(0, Math.Min(index, len)); byte[] n = new byte[len - index]; Buffer.BlockCopy(data, index, n, 0, n.Length); return n; }
		/// <summary>The text from index to the end.</summary>
		public string Lk(int index) { index = Math.Max(0, Math.Min(index, len)); return ToStr(data, index, len - index); }
		/// <summary>Keeps the first count bytes.</summary>
		public void LY(int count) { if (count < len) Replace(data, 0, Math.Max(0, count)); }
		/// <summary>Keeps count bytes from start.</summary>
		public void SetSubstring(int start, int count) { start = Math.Max(0, Math.Min(start, len)); Replace(data, start, Math.Max(0, Math.Min(count, len - start))); }
		/// <summary>Removes count bytes from the front.</summary>
		public void LW(int count) { count = Math.Max(0, Math.Min(count, len)); Replace(data, count, len - count); }
		public void RemoveFront(int count) { LW(count); }
		public void RemoveFromStart(int count) { LW(count); }
		public void b(int count) { LW(count); }
		/// <summary>Removes leading and trailing white space.</summary>
		public void b() { q(); }
		public void q() { W(r().Trim(' ', '\t', '\r', '\n', '\f', '\v', '\0')); }
		public void ToUpper() { W(r().ToUpperInvariant()); }
		public void W() { ToUpper(); }
		public void ToLower() { W(r().ToLowerInvariant()); }
		/// <summary>Decodes the base64 text in the buffer in place (white space is skipped).</summary>
		public void e() {
			StringBuilder sb = new StringBuilder(len);
			for (int n = 0; n < len; n++) { char c = (char)data[n]; if (!char.IsWhiteSpace(c)) sb.Append(c); }
			byte[] d;
			try { d = Convert.FromBase64String(sb.ToString()); }
			catch (FormatException) { throw new PgpException(101, "Cannot decode ASCII Armor data."); }
			Replace(d, 0, d.Length);
		}

		/// <summary>printf-style formatting: %s, %d, %x, %X, %c and %%, with '0'/'-' flags and a width.</summary>
		internal static string Format(string format, object[] args) {
			if (format == null) return "";
			StringBuilder sb = new StringBuilder();
			int a = 0;
			for (int p = 0; p < format.Length; p++) {
				char c = format[p];
				if (c != '%' || p + 1 >= format.Length) { sb.Append(c); continue; }
				int q = p + 1;
				bool zero = false, left = false;
				while (q < format.Length && (format[q] == '0' || format[q] == '-')) { if (format[q] == '0') zero = true; else left = true; q++; }
				int width = 0;
				while (q < format.Length && char.IsDigit(format[q])) width = width * 10 + (format[q++] - '0');
				if (q >= format.Length) { sb.Append(format, p, format.Length - p); break; }
				char conv = format[q];
				string s;
				if (conv == '%') s = "%";
				else {
					object arg = args != null && a < args.Length ? args[a++] : null;
					switch (conv) {
						case 'd': s = Convert.ToInt64(arg ?? 0).ToString(System.Globalization.CultureInfo.InvariantCulture); break;
						case 'x': s = Convert.ToInt64(arg ?? 0).ToString("x"); break;
						case 'X': s = Convert.ToInt64(arg ?? 0).ToString("X"); break;
						case 'c': s = Convert.ToChar(arg ?? ' ').ToString(); break;
						default: s = arg == null ? "null" : arg.ToString(); break;
					}
				}
				if (s.Length < width) s = left ? s.PadRight(width) : s.PadLeft(width, zero ? '0' : ' ');
				sb.Append(s);
				p = q;
			}
			return sb.ToString();
		}
	}
}
