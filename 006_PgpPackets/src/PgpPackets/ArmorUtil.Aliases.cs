/*
 * Gives ArmorUtil's helpers the short and descriptive names that callers use. Almost every member
 * forwards in one line, so it behaves exactly as the helper it calls. Several names reach the same
 * helper or stored value, such as Es and GetCurveId, FormatDate and C, or KeyIdLength and bsl.
 * Members that share a short name differ only by parameter types: o(int) creates a hash algorithm,
 * o(string, int, byte) selects a hash ID, and o() counts compression defaults. Two members have
 * their own bodies here: the random-byte appender and the test for an existing file or directory.
 */
using System;
using System.Security.Cryptography;

namespace PgpPackets {
	/// <summary>
	/// The short names (and a few other descriptive names) that the other files call ArmorUtil's
	/// helpers by. Each forwards to the helper that ArmorUtil.cs has; the few helpers it lacks
	/// (file exists, random bytes) are written here.
	/// </summary>
	internal sealed partial class ArmorUtil {
		// ---- names of codes
		public static string m(int code, string message) { return FormatErrorMessage(code, message); }

		// ---- names to codes
		public static int Es(byte algorithm, string curve) { return ValidateCurve(algorithm, curve); }
		public static int GetCurveId(byte algorithm, string curve) { return ValidateCurve(algorithm, curve); }
		/// <summary>
		/// This resolves to the four-argument GetCurveId overload, not the two-argument one above,
		/// so its result does not come from ValidateCurve.
		/// </summary>
		public static int j(byte algorithm, string curve, string subkeyAlgorithm, string subkeyCurve) { return GetCurveId(algorithm, curve, subkeyAlgorithm, subkeyCurve); }
		public static byte A(byte keyAlgorithm, string usage, int usageFlags) { return GetSubkeyAlgorithm(keyAlgorithm, usage, usageFlags); }
		public static byte o(string algorithm, int keyLength, byte hash) { return SelectHashAlgorithm(algorithm, keyLength, hash); }

		// ---- sizes, bits and tests
		public static int Es(byte[] array) { return SafeLength(array); }
		/// <summary>
		/// The n overloads mean quite different things. This one tests key usage, n(int) converts
		/// days to seconds, and n() counts hash defaults. Changing an argument's type can therefore
		/// select a different operation without any error.
		/// </summary>
		public static bool n(int algorithm, int usage, bool encrypt, bool sign) { return IsValidKeyUsage(algorithm, usage, encrypt, sign); }
		public static bool Ey(byte value, int bit) { return IsBitSet(value, bit); }
		public static bool Ey(string userId) { return IsValidUserId(userId); }
		public static bool EC(byte first) { return IsSingleOctetLength(first); }
		public static bool K(byte[] array, int count, byte value) { return ContainsByte(array, count, value); }
		public static uint n(int days) { return DaysToSeconds(days); }
		public static int q(uint seconds) { return SecondsToDays(seconds); }
		public static int D(byte[] bytes, int index, int length) { return ReadUnsigned(bytes, index, length); }
		/// <summary>
		/// The arguments are source, source offset, destination, destination offset and length, in
		/// the same order as Buffer.BlockCopy.
		/// </summary>
		public static void w(byte[] src, int srcOffset, byte[] dst, int dstOffset, int length) { CopyBytes(src, srcOffset, dst, dstOffset, length); }
		/// <summary>The CRC-24 table of the armor checksum.</summary>
		public static int[] H { get { return Crc24Table; } }
		/// <summary>Half the number of hex digits of a key ID shown in events (4 gives 8 digits, 8 gives 16).</summary>
		public static int bsl { get { return BufferTrimFactor; } set { BufferTrimFactor = value; } }
		/// <summary>
		/// This uses the same stored BufferTrimFactor as bsl, so setting either one changes both
		/// and also changes how key IDs are shown in events.
		/// </summary>
		public static int KeyIdLength { get { return BufferTrimFactor; } set { BufferTrimFactor = value; } }

		// ---- settings
		public static string y() { return GetProductName(); }
		public static void y(string value) { SetProductName(value); }
		/// <summary>
		/// This sets the same value as y(string): the version header and the product name are one
		/// setting.
		/// </summary>
		public static void SetVersionHeader(string value) { SetProductName(value); }
		public static bool i() { return IsFipsMode(); }
		public static void f(bool value) { SetFipsMode(value); }
		/// <summary>
		/// This is equivalent to f(bool). i() reads the flag back. The separate non-FIPS flag is
		/// read with K() and set with s(bool).
		/// </summary>
		public static void SetFipsCompliant(bool value) { SetFipsMode(value); }
		public static bool K() { return IsNonFipsAllowed(); }
		public static void s(bool value) { SetNonFipsAllowed(value); }
		/// <summary>
		/// Each default list pairs an array getter with a count getter: f() with s() for symmetric
		/// ciphers, C() with n() for hashes, and q() with o() for compression.
		/// </summary>
		public static byte[] f() { return GetSymmetricDefaults(); }
		public static int s() { return CountSymmetricDefaults(); }
		public static byte[] C() { return GetHashDefaults(); }
		public static int n() { return CountHashDefaults(); }
		public static byte[] q() { return GetCompressionDefaults(); }
		public static int o() { return CountCompressionDefaults(); }
		/// <summary>
		/// These three setters call the Append helpers, so their effect on an existing list is
		/// whatever AppendSymmetricDefaults, AppendHashDefaults or AppendCompressionDefaults do.
		/// </summary>
		public static void SetPreferredSymmetricAlgorithms(byte[] values, int count) { AppendSymmetricDefaults(values, count); }
		public static void SetPreferredHashAlgorithms(byte[] values, int count) { AppendHashDefaults(values, count); }
		public static void SetPreferredCompressionAlgorithms(byte[] values, int count) { AppendCompressionDefaults(values, count); }

		// ---- time
		public static long A() { return GetCurrentTimestamp(); }
		public static void C(long time, string format, ByteBuffer2 value) { AppendFormattedTime(time, format, value); }
		/// <summary>
		/// This is equivalent to C(long, string, ByteBuffer2). Both add the formatted time to the
		/// end of value rather than replacing its contents.
		/// </summary>
		public static void FormatDate(long time, string format, ByteBuffer2 value) { AppendFormattedTime(time, format, value); }
		public static void f(uint seconds, long time, ByteBuffer2 value) { AppendCreationTime(seconds, time, value); }
		/// <summary>
		/// This is equivalent to f(uint, long, ByteBuffer2). Both call AppendCreationTime with the
		/// seconds and the time.
		/// </summary>
		public static void FormatExpiration(uint seconds, long time, ByteBuffer2 value) { AppendCreationTime(seconds, time, value); }

		// ---- buffers and text
		public static void L(byte[] bytes, int length, ByteBuffer2 value) { AppendArmoredBytes(bytes, length, value); }
		/// <summary>
		/// This is equivalent to L(byte[], int, ByteBuffer2). Only the first length bytes are
		/// passed on.
		/// </summary>
		public static void AppendHex(byte[] bytes, int length, ByteBuffer2 value) { AppendArmoredBytes(bytes, length, value); }
		public static void v(byte[] bytes, int length, ByteBuffer2 checksum) { AppendChecksum16(bytes, length, checksum); }
		public static void u(byte[] bytes, int length, ByteBuffer2 value) { AppendArmorLines(bytes, length, value); }
		public static void A(ByteBuffer2 value, ByteBuffer2 output) { WrapTextLines(value, output); }
		public static void f(byte[] buffer, int length, bool trim, ByteBuffer2 output, ByteBuffer2 pending) { SplitIntoLines(buffer, length, trim, output, pending); }
		public static void C(ByteBuffer2 value) { TrimBuffer(value); }
		/// <summary>
		/// This is equivalent to C(ByteBuffer2). Both call TrimBuffer on the buffer in place.
		/// </summary>
		public static void FormatKeyId(ByteBuffer2 value) { TrimBuffer(value); }
		public static void Ei(ByteBuffer2 value) { TrimLineEnds(value); }
		public static void n(ByteBuffer2 value, long data, int length) { AppendLongBytes(value, data, length); }
		public static void r(ByteBuffer2 value, byte[] bytes, int index, int length) { AppendEncodedBytes(value, bytes, index, length); }
		public static void EU(ByteBuffer2 value, string text) { AppendDecodedString(value, text); }
		public static void EC(string hex, ByteBuffer2 value) { AppendEncodedString(hex, value); }
		public static void AppendNumber(int keyFlags, ByteBuffer2 value) { AppendKeyFlags(keyFlags, value); }
		public static byte[] m(BigNumber value) { return GetPublicKeyBytes(value); }
		/// <summary>
		/// EE(byte[]) and EU(byte[]) are a pair: one calls AddEdDsaPrefix and the other calls
		/// StripEdDsaPrefix. EE(string, ByteBuffer2) and EU(ByteBuffer2, string) are unrelated
		/// overloads.
		/// </summary>
		public static byte[] EE(byte[] point) { return AddEdDsaPrefix(point); }
		public static byte[] EU(byte[] encoded) { return StripEdDsaPrefix(encoded); }
		/// <summary>Appends count random bytes.</summary>
		public static void o(ByteBuffer2 value, int count) {
			// Clamping a negative count to zero avoids the OverflowException that new byte[-1]
			// would throw. With count 0 or -3 the array is empty, and AppendBytes then reaches k
			// with a count of 0, which returns without changing value.
			byte[] r = new byte[Math.Max(0, count)];
			CryptoHelper.k(r);
			value.AppendBytes(r);
		}

		// ---- files
		/// <summary>True when the path names an existing file or directory.</summary>
		public static bool Eg(string path) { return !IsNullOrEmpty(path) && (System.IO.File.Exists(path) || System.IO.Directory.Exists(path)); }
		/// <summary>
		/// The existence test is left to DeleteFileIfExists, so callers need not call Eg first.
		/// </summary>
		public static void EV(string file) { DeleteFileIfExists(file); }
		public static void K(string file, ByteBuffer2 output) { ReadKeyFile(file, output); }
		public static void EE(string file, ByteBuffer2 name) { AppendFileName(file, name); }
		public static bool i(string keyFile, string signature, string armorHeaders) { return IsNullOrUri(keyFile, signature, armorHeaders); }
		public static void j(string keyFile, string fileName, ByteBuffer2 path) { AppendFilePath(keyFile, fileName, path); }

		// ---- hashes and ciphers
		public static HashAlgorithm o(int hash) { return CreateHashAlgorithm(hash); }
		/// <summary>
		/// Unlike o(int), which builds a hash algorithm from an ID, this overload takes an existing
		/// HashAlgorithm and returns the result of ConvertToHashAlgorithm.
		/// </summary>
		public static HashAlgorithm i(HashAlgorithm hash) { return ConvertToHashAlgorithm(hash); }
		public static void t(HashAlgorithm hash, byte[] data, int length) { HashBlock(hash, data, length); }
		public static void D(HashAlgorithm hash, byte[] data, int start, int end) { HashBlockRange(hash, data, start, end); }
		public static void h(HashAlgorithm hash, byte[] data, int length) { FinishHash(hash, data, length); }
		public static void C(HashAlgorithm hash, ByteBuffer2 value) { AppendHashValue(hash, value); }
		public static SymmetricAlgorithm K(int symmetric) { return CreateSymmetricAlgorithm(symmetric); }
		public static void n(SymmetricAlgorithm algorithm, CipherMode mode) { SetCipherMode(algorithm, mode); }
		public static void q(SymmetricAlgorithm algorithm, PaddingMode padding) { SetPaddingMode(algorithm, padding); }
		public static void y(SymmetricAlgorithm algorithm, byte[] iv, int length) { SetInitializationVector(algorithm, iv, length); }
		public static void b(SymmetricAlgorithm algorithm, byte[] key, int length) { SetSymmetricKey(algorithm, key, length); }
		public static int A(SymmetricAlgorithm algorithm) { return GetBlockSize(algorithm); }
		/// <summary>
		/// The key pair is returned as object. The same object is what D takes as publicKey and y
		/// takes as privateKey, so callers must pass it back without converting it.
		/// </summary>
		public static object q(int publicKeyAlgorithm, int keyLength, int curve) { return GenerateKeyPair(publicKeyAlgorithm, keyLength, curve); }
		public static bool D(object publicKey, byte[] data1, int length1, byte[] data2, int length2, byte[] hash, int hashLength, string padding) { return VerifySignature(publicKey, data1, length1, data2, length2, hash, hashLength, padding); }
		/// <summary>
		/// Nothing is returned. The signature is written into the encoded buffer by
		/// CreateSignature.
		/// </summary>
		public static void y(object privateKey, byte[] hash, int hashLength, string padding, ByteBuffer2 encoded) { CreateSignature(privateKey, hash, hashLength, padding, encoded); }
	}
}
