/*
 * Defines four SSL start modes matching PhtmlmailerSSLStartModes name for name and number.
 */
namespace nsoftware.MeltaBex {
    using System.Windows.Forms;

    public enum PimapSSLStartModes {
      sslAutomatic,
      sslImplicit,
      sslExplicit,
      sslNone
    }

}
