using System;
using System.ComponentModel;
using System.Drawing.Design;
using System.Windows.Forms;

namespace PgpPackets {
	/// <summary>
	/// The components' runtime-licence calls (OpenPGP.cs names them GetRTKFromType /
	/// SetRuntimeLicense / GetRuntimeLicenseInfo, Keymgr.cs P / X / v). This build holds no
	/// development licence and no way to verify a runtime licence key, so no key is derived and
	/// every key is refused: the components' licence checks stay in force.
	/// </summary>
	internal static class LicenseHelper {
		/// <summary>The runtime key derived from the development licence installed for the component; null when there is none.</summary>
		public static string GetRTKFromType(int component, Type type, ref int status) {
			status = 1;
			return null;
		}
		public static string P(int component, Type type, ref int status) { return GetRTKFromType(component, type, ref status); }

		/// <summary>Applies a runtime licence key; a key that cannot be verified is refused with a LicenseException.</summary>
		public static void SetRuntimeLicense(int component, Type type, string runtimeKey) {
			string why = string.IsNullOrEmpty(runtimeKey)
				? "no runtime licence key was given and no development licence is installed"
				: "the runtime licence key cannot be verified";
			throw new LicenseException(type, null, "No valid licence for " + (type == null ? "the component" : type.Name) + ": " + why + ".");
		}
		public static void X(int component, Type type, string runtimeKey) { SetRuntimeLicense(component, type, runtimeKey); }

		/// <summary>A description of the licence state (Config("LicenseInfo")).</summary>
		public static string GetRuntimeLicenseInfo(int component, Type type, string runtimeKey, string extra) {
			return string.IsNullOrEmpty(runtimeKey) ? "No licence: no runtime licence key is set and no development licence is installed." : "Runtime licence key set, not verified.";
		}
		public static string v(int component, Type type, string runtimeKey, string extra) { return GetRuntimeLicenseInfo(component, type, runtimeKey, extra); }
	}

	/// <summary>A licence object holding the (NUL-terminated) key bytes it was made from.</summary>
	internal sealed class KeyLicense : License {
		readonly byte[] key;
		public KeyLicense(byte[] key) { this.key = key; }
		public override string LicenseKey {
			get {
				if (key == null) return null;
				int n = Array.IndexOf(key, (byte)0);
				return System.Text.Encoding.Default.GetString(key, 0, n < 0 ? key.Length : n);
			}
		}
		public override void Dispose() {}
	}

	/// <summary>The licence context used while validating at run time: no saved keys, usage mode Runtime.</summary>
	internal sealed class RuntimeLicenseContext : LicenseContext {
		public override LicenseUsageMode UsageMode { get { return LicenseUsageMode.Runtime; } }
	}

	/// <summary>Machine information for Config("NodeID").</summary>
	internal static class EngineInfo {
		public static string NodeId() { return Environment.MachineName; }
		public static string Y() { return NodeId(); }
	}

	/// <summary>The designer's About box editor for the components' About property.</summary>
	public abstract class TypeEditorBase : UITypeEditor {
		public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context) { return UITypeEditorEditStyle.Modal; }
		/// <summary>Shows the About text of the component and returns the value unchanged.</summary>
		protected object r(int component, ITypeDescriptorContext context, IServiceProvider provider, object value) {
			MessageBox.Show(ArmorUtil.GetProductName() + Environment.NewLine + (value == null ? "" : value.ToString()), "About");
			return value;
		}
	}
}
