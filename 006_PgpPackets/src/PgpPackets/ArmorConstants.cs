/*
 * Holds shared line-break, separator and empty-array constants, plus helpers that report the
 * platform newline, a short runtime tag, a fixed framework label and the OS major version. The
 * static constructor assigns all fifteen fields once, before first use, and every caller shares
 * the same array instances, so writing into one changes it for all users.
 */
using System;
using System.Runtime.CompilerServices;


namespace PgpPackets {
	/// <summary>
	/// Shared character and byte constants and runtime information.
	/// </summary>
	internal class ArmorConstants {
		public static char[] EmptyChars;
		public static string CarriageReturn;
		public static string LineFeed;
		public static string Colon;
		public static string CrLf;
		public static byte[] CrByte;
		public static byte[] LfByte;
		public static byte[] SpaceByte;
		public static byte[] TabByte;
		public static byte[] CrLfBytes;
		public static byte[] DoubleCrLfBytes;
		public static string NewLine;
		public static byte[] NewLineBytes;
		public static string RuntimeName;
		public static byte[] EmptyBytes;
        
		public static string GetNewLine() {
			return Environment.NewLine;
		}

		public static string GetRuntimeName() {
			// Prefixes the runtime's major version number, so major version 4 gives "DN4".
			return "DN" + Environment.Version.Major;
		}
		public static string GetFrameworkVersionName() {
			return ".NET 4.0";
		}

		public static int GetOsMajorVersion() { return Environment.OSVersion.Version.Major; }
    
		static ArmorConstants() {
			ArmorConstants.EmptyBytes = new byte[0] {};
			ArmorConstants.EmptyChars = new char[0] {};
			ArmorConstants.CarriageReturn = new string((char)13, 1);
			ArmorConstants.LineFeed = new string((char)10, 1);
			ArmorConstants.Colon = new string((char)58, 1);
			ArmorConstants.CrLf = ArmorConstants.CarriageReturn + ArmorConstants.LineFeed;
			ArmorConstants.CrByte = new byte[1] { 13 };
			ArmorConstants.LfByte = new byte[1] { 10 };
			ArmorConstants.SpaceByte = new byte[1] { 32 };
			ArmorConstants.TabByte = new byte[1] { 9 };
			ArmorConstants.CrLfBytes = new byte[2] { 13, 10 };
			ArmorConstants.DoubleCrLfBytes = new byte[4] { 13, 10, 13, 10 };
			ArmorConstants.NewLine = ArmorConstants.GetNewLine();

			// Reads NewLine, so this must stay after the assignment above, just as CrLf must
			// follow CarriageReturn and LineFeed.
			ArmorConstants.NewLineBytes = StringUtil.DQ(ArmorConstants.NewLine);
			ArmorConstants.RuntimeName = ArmorConstants.GetRuntimeName();
			// Any exception from this call is swallowed, so it cannot abort the static constructor
			// and leave the type unusable.
			try {
				System.Configuration.ConfigurationSettings.GetConfig("");
			} catch (System.Exception){}
		}
	}
}
