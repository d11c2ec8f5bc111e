// Stand-in for the commercial Infragistics control Infragistics.Win.UltraWinGrid.UltraCombo: a text box with a
// drop-down button whose list (a DataGridView in a borderless pop-up window) shows band 0's visible columns.
// Typing raises FilterRow for each row (RowFilteredOut starts as "the display text does not contain the typed
// text") and lists the rows left; a click or Enter picks a row, which sets Text (DisplayMember) and Value (ValueMember).
using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace Infragistics.Win.UltraWinGrid
{
    /// <summary>
    /// Keeps two rows: selected, which follows what is typed, and committed, the last row picked or
    /// validated. SetText raises the syncing flag so that setting the box's text in code does not
    /// run the search and filter again; it then raises TextChanged itself.
    /// </summary>
    public class UltraCombo : UltraGridBase
    {
        readonly EditBox box = new EditBox { Dock = DockStyle.Fill };
        readonly Button drop = new Button { Dock = DockStyle.Right, Width = 20, Text = "▾", TabStop = false };
        readonly DataGridView list = new DataGridView { Dock = DockStyle.Fill };
        readonly Popup popup = new Popup();
        UltraGridRow selected, committed;
        bool syncing;
        Appearance appearance;

        public event EventHandler<FilterRowEventArgs> FilterRow;

        public UltraCombo()
        {
            Controls.Add(box);
            Controls.Add(drop);
            Size = new Size(150, box.PreferredHeight);
            list.ReadOnly = true;
            list.AllowUserToAddRows = list.AllowUserToDeleteRows = list.AllowUserToResizeRows = false;
            list.RowHeadersVisible = false;
            list.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
            list.MultiSelect = false;
            list.TabStop = false;
            list.BackgroundColor = SystemColors.Window;
            popup.Controls.Add(list);
            box.Open = () => popup.Visible;
            box.TextChanged += (s, e) => { if (syncing) return; selected = Find(box.Text); OnTextChanged(EventArgs.Empty); Filter(); };
            box.KeyDown += OnKey;
            box.Leave += (s, e) => CloseSoon();
            box.Validating += (s, e) => CheckText();
            list.Leave += (s, e) => CloseSoon();
            list.CellClick += (s, e) => { if (e.RowIndex >= 0) Accept((UltraGridRow)list.Rows[e.RowIndex].Tag); };
            drop.Click += (s, e) => { if (popup.Visible) CloseList(); else ShowAll(); box.Focus(); };
        }

        public string DisplayMember { get; set; } = "";
        public string ValueMember { get; set; } = "";
        /// <summary>When the typed text names no row, leaving the box puts back the last row's text.</summary>
        public bool LimitToList { get; set; }
        public int DropDownWidth { get; set; }
        /// <summary>
        /// DropDownSearchMethod, AutoCompleteMode and CheckedListSettings are only stored in this
        /// stub and never read. So they change neither how text is matched or completed nor how
        /// rows are picked, unlike the Infragistics control, where they do.
        /// </summary>
        public DropDownSearchMethod DropDownSearchMethod { get; set; }
        public AutoCompleteMode AutoCompleteMode { get; set; }
        public CheckedListSettings CheckedListSettings { get; } = new CheckedListSettings();

        public Appearance Appearance
        {
            get => appearance;
            set { appearance = value; box.BackColor = Appearance.Back(value, SystemColors.Window); box.ForeColor = Appearance.Fore(value, SystemColors.WindowText); }
        }

        public override string Text { get => box.Text; set { SetText(value); selected = committed = Find(box.Text); } }

        /// <summary>The picked row's ValueMember cell (DisplayMember when no ValueMember); Nothing when no row is picked.</summary>
        public object Value => selected == null ? null : ValueOf(selected);

        object Member(UltraGridRow row, string member)
        {
            var column = string.IsNullOrEmpty(member) ? null : Band.Columns.Find(member);
            return column == null ? null : row.Cells[column].Value;
        }

        object ValueOf(UltraGridRow row) => !string.IsNullOrEmpty(ValueMember) ? Member(row, ValueMember)
            : !string.IsNullOrEmpty(DisplayMember) ? Member(row, DisplayMember) : row.ListObject;

        string DisplayOf(UltraGridRow row)
        {
            var member = !string.IsNullOrEmpty(DisplayMember) ? DisplayMember : ValueMember;
            var column = string.IsNullOrEmpty(member) ? Band.Columns.Ordered.FirstOrDefault(c => !c.Hidden) : Band.Columns.Find(member);
            return column == null ? "" : column.Text(row.Cells[column].Value);
        }

        UltraGridRow Find(string text) => text.Length == 0 ? null
            : Rows.List.FirstOrDefault(r => string.Equals(DisplayOf(r), text, StringComparison.OrdinalIgnoreCase));

        void SetText(string text)
        {
            syncing = true;
            try { box.Text = text ?? ""; }
            finally { syncing = false; }
            OnTextChanged(EventArgs.Empty);
        }

        void Filter()
        {
            string text = box.Text;
            foreach (var row in Rows.List)
            {
                var e = new FilterRowEventArgs(row, text.Length > 0 && DisplayOf(row).IndexOf(text, StringComparison.OrdinalIgnoreCase) < 0);
                FilterRow?.Invoke(this, e);
                row.IsFilteredOut = e.RowFilteredOut;
            }
            if (box.Focused) ShowList();
        }

        void ShowAll()
        {
            foreach (var row in Rows.List) row.IsFilteredOut = false;
            ShowList();
        }

        void ShowList()
        {
            var form = FindForm();
            var shown = Rows.List.Where(r => !r.IsFilteredOut).ToList();
            var columns = Band.Columns.Ordered.Where(c => !c.Hidden).ToList();
            if (form == null || shown.Count == 0 || columns.Count == 0) { CloseList(); return; }
            list.Rows.Clear();
            list.Columns.Clear();
            list.Font = Font;
            list.RowTemplate.Height = Font.Height + 9;
            list.ColumnHeadersVisible = Band.ColHeadersVisible;
            list.AutoSizeColumnsMode = DisplayLayout.AutoFitStyle == AutoFitStyle.ResizeAllColumns ? DataGridViewAutoSizeColumnsMode.Fill : DataGridViewAutoSizeColumnsMode.None;
            foreach (var column in columns)
                list.Columns.Add(new DataGridViewTextBoxColumn
                {
                    Name = column.Key, HeaderText = column.Header.Caption, Width = Math.Max(2, column.Width),
                    FillWeight = Math.Max(1, column.Width), SortMode = DataGridViewColumnSortMode.NotSortable,
                });
            foreach (var row in shown)
                list.Rows[list.Rows.Add(columns.Select(c => (object)c.Text(row.Cells[c].Value)).ToArray())].Tag = row;

            var at = PointToScreen(new Point(0, Height));
            var screen = Screen.FromControl(this).WorkingArea;
            int columnsWidth = columns.Sum(c => Math.Max(2, c.Width)) + 4;
            int width = DropDownWidth > 0 ? DropDownWidth : Math.Max(Width, columnsWidth + SystemInformation.VerticalScrollBarWidth);
            int height = Math.Min(shown.Count, 8) * list.RowTemplate.Height + (list.ColumnHeadersVisible ? list.ColumnHeadersHeight : 0) + 4
                + (list.AutoSizeColumnsMode != DataGridViewAutoSizeColumnsMode.Fill && columnsWidth > width ? SystemInformation.HorizontalScrollBarHeight : 0);
            if (at.Y + height > screen.Bottom) at.Y = Math.Max(screen.Top, at.Y - Height - height);   // no room below: open upwards
            popup.Bounds = new Rectangle(Math.Max(screen.Left, Math.Min(at.X, screen.Right - width)), at.Y, width, height);
            if (!popup.Visible) { popup.Show(form); if (!box.Focused) { form.Activate(); box.Focus(); } }
            list.ClearSelection();
            if (selected?.IsFilteredOut == false) Select(shown.IndexOf(selected));
        }

        void Select(int index)
        {
            if (index < 0 || index >= list.Rows.Count) return;
            list.CurrentCell = list.Rows[index].Cells[0];
            list.Rows[index].Selected = true;
        }

        void CloseList() => popup.Hide();

        void CloseSoon()
        {
            if (IsHandleCreated) BeginInvoke((Action)(() => { if (!box.Focused && !list.ContainsFocus) CloseList(); }));
        }

        void Accept(UltraGridRow row)
        {
            selected = committed = row;
            SetText(DisplayOf(row));
            CloseList();
            box.Focus();
            box.SelectAll();
        }

        void CheckText()
        {
            var match = Find(box.Text);
            if (match != null || box.Text.Length == 0) selected = committed = match;
            else if (LimitToList) { selected = committed; SetText(committed == null ? "" : DisplayOf(committed)); }
        }

        void OnKey(object sender, KeyEventArgs e)
        {
            bool open = popup.Visible;
            switch (e.KeyCode)
            {
                case Keys.Down:
                case Keys.Up:
                    if (!open) ShowAll();
                    else Select(Math.Max(0, Math.Min(list.Rows.Count - 1, (list.CurrentRow?.Index ?? -1) + (e.KeyCode == Keys.Down ? 1 : -1))));
                    e.Handled = true;
                    break;
                case Keys.F4:
                    if (open) CloseList(); else ShowAll();
                    e.Handled = true;
                    break;
                case Keys.Enter:
                    if (open && list.CurrentRow != null) { Accept((UltraGridRow)list.CurrentRow.Tag); e.Handled = e.SuppressKeyPress = true; }
                    break;
                case Keys.Escape:
                    if (open) { CloseList(); e.Handled = e.SuppressKeyPress = true; }
                    break;
            }
        }

        internal override void LayoutChanged() => RowsChanged();

        internal override void RowsChanged()
        {
            selected = committed = Find(box.Text);
            if (popup.Visible) ShowList();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) popup.Dispose();
            base.Dispose(disposing);
        }

        /// <summary>The drop-down's window: borderless, owned by the form, not activated when shown.</summary>
        sealed class Popup : Form
        {
            public Popup()
            {
                FormBorderStyle = FormBorderStyle.None;
                ShowInTaskbar = false;
                StartPosition = FormStartPosition.Manual;
            }

            protected override bool ShowWithoutActivation => true;

            protected override CreateParams CreateParams
            {
                get { var p = base.CreateParams; p.ExStyle |= 0x08000080; return p; }   // WS_EX_NOACTIVATE | WS_EX_TOOLWINDOW
            }
        }

        /// <summary>A text box that keeps Enter and Escape (not the form's buttons) while the list is open.</summary>
        sealed class EditBox : TextBox
        {
            internal Func<bool> Open = () => false;
            protected override bool IsInputKey(Keys keyData)
            {
                var key = keyData & Keys.KeyCode;
                return (key == Keys.Enter || key == Keys.Escape) && Open() || base.IsInputKey(keyData);
            }
        }
    }
}
