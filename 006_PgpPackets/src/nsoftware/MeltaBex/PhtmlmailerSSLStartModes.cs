/*
 * Defines four SSL start modes, numbered 0 to 3; sslAutomatic is the default.
 */
namespace nsoftware.MeltaBex {
    using System.Windows.Forms;

    public enum PhtmlmailerSSLStartModes {
      sslAutomatic,
      sslImplicit,
      sslExplicit,
      sslNone
    }

}
