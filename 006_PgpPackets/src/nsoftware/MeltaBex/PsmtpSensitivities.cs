/*
 * Defines four sensitivity values matching PhtmlmailerSensitivities member for member, 0 to 3.
 */
namespace nsoftware.MeltaBex {
    using System.Windows.Forms;

    public enum PsmtpSensitivities {
      esUnspecified,
      esPersonal,
      esPrivate,
      esCompanyConfidential
    }

}
