using System;
using System.ComponentModel;

namespace nsoftware.MeltaBex {
  /// <exclude/>
  /// <summary>
  /// The licence provider of Openpgp: a saved runtime key (run time) or one derived from the
  /// development licence is applied through LicenseHelper; without a licence that can be
  /// verified it grants none, so LicenseManager.Validate refuses the component.
  /// </summary>
  sealed class OpenpgpExtraValues : LicenseProvider {
    public override License GetLicense(LicenseContext context, Type type, object instance, bool allowExceptions) {
      if (context == null) return null;
      string key = null;
      if (context.UsageMode == LicenseUsageMode.Runtime) {
        try { key = context.GetSavedLicenseKey(type, null); } catch (System.Security.SecurityException) {}
      }
      if (key == null) {
        int status = 0;
        try { key = PgpPackets.LicenseHelper.GetRTKFromType(20, type, ref status); } catch (Exception) {}
        if (key == null) return null;
        context.SetSavedLicenseKey(type, key);
      }
      try {
        PgpPackets.LicenseHelper.SetRuntimeLicense(20, type, key);
      } catch (Exception) {
        if (allowExceptions) throw;
        return null;
      }
      Openpgp ctl = instance as Openpgp;
      if (ctl != null) ctl.RuntimeLicense = key;
      return new PgpPackets.KeyLicense(System.Text.Encoding.Default.GetBytes(key + "\0"));
    }
  }

  /// <exclude/>
  [System.Runtime.InteropServices.ComVisible(false)]
  public class AboutOpenpgpTypeEditor : PgpPackets.TypeEditorBase {
    public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value) {
      return r(20, context, provider, value);
    }
  }
}
