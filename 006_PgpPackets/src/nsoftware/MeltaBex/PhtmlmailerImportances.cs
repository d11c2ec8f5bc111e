/*
 * Defines four importance values; miUnspecified is 0, so it is the default.
 */
namespace nsoftware.MeltaBex {
    using System.Windows.Forms;

    public enum PhtmlmailerImportances {
      miUnspecified,
      miHigh,
      miNormal,
      miLow
    }

}
