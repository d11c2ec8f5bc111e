/*
 * Defines four priority values matching PhtmlmailerPriorities member for member, 0 to 3.
 */
namespace nsoftware.MeltaBex {
    using System.Windows.Forms;

    public enum PsmtpPriorities {
      epUnspecified,
      epNormal,
      epUrgent,
      epNonUrgent
    }

}
