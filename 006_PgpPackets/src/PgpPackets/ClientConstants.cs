using System;

namespace PgpPackets {
	/// <summary>
	/// Base class of the engines (PgpProcessor, KeyEditor): the sync object, the charset used for
	/// text properties, configuration settings ("name=value" or "name") and error forwarding.
	/// OpenPGP.cs calls the accessors GetCharset/FireException/GetSync/SetSync/GetConfig, Keymgr.cs
	/// calls the same ones W/t/K/R/G.
	/// </summary>
	internal abstract class ClientConstants : IDisposable {
		public static readonly byte[] EmptyBytes = new byte[0];
		/// <summary>This build never runs as a Windows Store (UWP) app.</summary>
		public static bool IsUwp { get { return false; } }

		/// <summary>True when the process runs on a Unix-like system (Linux or macOS under Mono), as the socket code reads it.</summary>
		public static bool h() {
			PlatformID p = Environment.OSVersion.Platform;
			return p == PlatformID.Unix || p == PlatformID.MacOSX || (int)p == 128;
		}

		/// <summary>
		/// The first licence branch of Openpgp: the instance needs no licence check. No condition that
		/// exempts an instance is known to this build, so the check is always made.
		/// </summary>
		public static bool IsAtRuntime() { return false; }

		object syncRoot;
		string charset = "utf-8";

		protected ClientConstants(object syncRoot) { this.syncRoot = syncRoot ?? new object(); }

		public object GetSync() { return syncRoot; }
		public object K() { return GetSync(); }
		public void SetSync(object value) { syncRoot = value ?? new object(); }
		public void R(object value) { SetSync(value); }

		/// <summary>The charset (a .NET encoding name or code page number) for string properties; "CodePage" config.</summary>
		public string GetCharset() { return charset; }
		public string W() { return GetCharset(); }

		/// <summary>Raises an exception that came up in an event handler, so the running operation fails with it.</summary>
		public void FireException(PgpException e) { if (e != null) throw e; }
		public void t(PgpException e) { FireException(e); }

		public virtual void FireError(int code, string description) {}

		/// <summary>Applies or queries one setting: "Name=Value" sets it, "Name" returns its value.</summary>
		public string GetConfig(string configurationString) {
			lock (syncRoot) {
				return z(new PropertySetting(configurationString));
			}
		}
		public string G(string configurationString) { return GetConfig(configurationString); }

		/// <summary>The setting hook; engines override this one (PgpProcessor) or Config (KeyEditor).</summary>
		protected internal virtual string z(IPropertyReader setting) { return Config(setting); }

		/// <summary>Settings every engine shares; an unknown name is an error.</summary>
		protected internal virtual string Config(IPropertyReader setting) {
			if (setting.IsName("CodePage")) {
				if (setting.IsQuery()) return charset;
				string value = setting.GetStringValue().Trim();
				int cp;
				System.Text.Encoding enc = int.TryParse(value, out cp) ? System.Text.Encoding.GetEncoding(cp) : System.Text.Encoding.GetEncoding(value);
				charset = enc.WebName;
				return "";
			}
			throw new PgpException(112, "Unsupported configuration setting: " + setting.GetName() + ".");
		}

		public void Dispose() { Dispose(true); GC.SuppressFinalize(this); }
		protected virtual void Dispose(bool disposing) {}
	}

	/// <summary>One configuration setting ("Name=Value" or "Name"). Three name sets for the same reads.</summary>
	internal interface IPropertyReader {
		bool e(string name); bool IsName(string name);
		bool G(); bool IsQuery();
		string n(); string GetStringValue();
		int h(); int GetIntValue();
		bool f(); bool GetBoolValue();
		string GetName();
	}

	internal sealed class PropertySetting : IPropertyReader {
		readonly string name, value;
		readonly bool query;
		public PropertySetting(string text) {
			text = text ?? "";
			int eq = text.IndexOf('=');
			query = eq < 0;
			name = (query ? text : text.Substring(0, eq)).Trim();
			value = query ? "" : text.Substring(eq + 1);
		}
		public string GetName() { return name; }
		public bool e(string n) { return string.Equals(name, n ?? "", StringComparison.OrdinalIgnoreCase); }
		public bool IsName(string n) { return e(n); }
		public bool G() { return query; }
		public bool IsQuery() { return query; }
		public string n() { return value; }
		public string GetStringValue() { return value; }
		public int h() {
			int v;
			if (!int.TryParse(value.Trim(), out v)) throw new PgpException(112, "Invalid number for " + name + ": " + value + ".");
			return v;
		}
		public int GetIntValue() { return h(); }
		public bool f() {
			string v = value.Trim();
			return v.Equals("true", StringComparison.OrdinalIgnoreCase) || v == "1" || v.Equals("yes", StringComparison.OrdinalIgnoreCase) || v.Equals("on", StringComparison.OrdinalIgnoreCase);
		}
		public bool GetBoolValue() { return f(); }
	}
}
