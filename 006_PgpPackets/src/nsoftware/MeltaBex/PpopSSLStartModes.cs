/*
 * Defines four SSL start modes matching PimapSSLStartModes name for name and number.
 */
namespace nsoftware.MeltaBex {
    using System.Windows.Forms;

    public enum PpopSSLStartModes {
      sslAutomatic,
      sslImplicit,
      sslExplicit,
      sslNone
    }

}
