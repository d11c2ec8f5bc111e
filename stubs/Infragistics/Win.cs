// Stand-in for the commercial Infragistics library, namespaces Infragistics.Win and Infragistics.Win.Misc:
// the Appearance object and enums the designers of 001 and 002 set, and UltraPanel (a Panel with a ClientArea).
using System.Drawing;
using System.Windows.Forms;

namespace Infragistics.Win
{
    public enum DefaultableBoolean { Default, True, False }
    public enum UIElementBorderStyle { Default, None, Dotted, Dashed, Solid, Inset, Raised, Rounded, Rounded4, WindowsVista }
    public enum GradientStyle { Default, None, Vertical, Horizontal, ForwardDiagonal }
    public enum GradientAlignment { Default, Element }
    public enum HeaderStyle { Default, Standard, WindowsXPCommand }
    public enum TextTrimming { Default, None, EllipsisCharacter }
    public enum AutoCompleteMode { Default, None, Suggest, Append, SuggestAppend }

    /// <summary>Colours and text settings of a grid part; the grid applies colours and alignment, the rest is kept.</summary>
    public class Appearance
    {
        public Color BackColor { get; set; }
        public Color BackColor2 { get; set; }
        public Color BorderColor { get; set; }
        public Color ForeColor { get; set; }
        public GradientStyle BackGradientStyle { get; set; }
        public GradientAlignment BackGradientAlignment { get; set; }
        public string TextHAlignAsString { get; set; }
        public TextTrimming TextTrimming { get; set; }
        public FontData FontData { get; } = new FontData();

        internal static DataGridViewContentAlignment Align(Appearance a, DataGridViewContentAlignment fallback)
        {
            switch (a?.TextHAlignAsString)
            {
                case "Left": return DataGridViewContentAlignment.MiddleLeft;
                case "Center": return DataGridViewContentAlignment.MiddleCenter;
                case "Right": return DataGridViewContentAlignment.MiddleRight;
                default: return fallback;
            }
        }

        internal static Color Back(Appearance a, Color fallback) => a == null || a.BackColor.IsEmpty ? fallback : a.BackColor;
        internal static Color Fore(Appearance a, Color fallback) => a == null || a.ForeColor.IsEmpty ? fallback : a.ForeColor;
    }

    public class FontData
    {
        public string BoldAsString { get; set; }
    }
}

namespace Infragistics.Win.Misc
{
    /// <summary>A Panel whose child controls go in ClientArea.</summary>
    public class UltraPanel : Panel
    {
        Appearance appearance;
        UIElementBorderStyle borderStyle;

        public UltraPanel()
        {
            ClientArea = new Panel();
            Controls.Add(ClientArea);
            ClientArea.Bounds = DisplayRectangle;
        }

        // The client area takes the panel's size at once (not by docking, which waits for the panel's
        // layout): the designers size the panel while the client area's layout is suspended, so the
        // controls anchored to its bottom or right keep their places.
        protected override void OnSizeChanged(System.EventArgs e)
        {
            ClientArea.Bounds = DisplayRectangle;
            base.OnSizeChanged(e);
        }

        public Panel ClientArea { get; }

        public Appearance Appearance
        {
            get => appearance;
            set
            {
                appearance = value;
                if (value != null && !value.BackColor.IsEmpty) BackColor = value.BackColor;
                if (value != null && !value.ForeColor.IsEmpty) ForeColor = value.ForeColor;
            }
        }

        public new UIElementBorderStyle BorderStyle
        {
            get => borderStyle;
            set
            {
                borderStyle = value;
                base.BorderStyle = value == UIElementBorderStyle.Default || value == UIElementBorderStyle.None
                    ? System.Windows.Forms.BorderStyle.None : System.Windows.Forms.BorderStyle.FixedSingle;
            }
        }
    }
}
