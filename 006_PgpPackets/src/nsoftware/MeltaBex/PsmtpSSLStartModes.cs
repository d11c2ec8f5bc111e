/*
 * Defines four SSL start modes matching PpopSSLStartModes name for name and number.
 */
namespace nsoftware.MeltaBex {
    using System.Windows.Forms;

    public enum PsmtpSSLStartModes {
      sslAutomatic,
      sslImplicit,
      sslExplicit,
      sslNone
    }

}
