/*
 * Defines four priority values; epUnspecified is 0, so it is the default.
 */
namespace nsoftware.MeltaBex {
    using System.Windows.Forms;

    public enum PhtmlmailerPriorities {
      epUnspecified,
      epNormal,
      epUrgent,
      epNonUrgent
    }

}
