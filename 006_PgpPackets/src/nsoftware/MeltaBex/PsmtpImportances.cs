/*
 * Defines four importance values matching PhtmlmailerImportances member for member, 0 to 3.
 */
namespace nsoftware.MeltaBex {
    using System.Windows.Forms;

    public enum PsmtpImportances {
      miUnspecified,
      miHigh,
      miNormal,
      miLow
    }

}
