/*
 * Defines four sensitivity values; esUnspecified is 0, so it is the default.
 */
namespace nsoftware.MeltaBex {
    using System.Windows.Forms;

    public enum PhtmlmailerSensitivities {
      esUnspecified,
      esPersonal,
      esPrivate,
      esCompanyConfidential
    }

}
