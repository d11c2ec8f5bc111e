// Stand-in for the commercial Infragistics grid control Infragistics.Win.UltraWinGrid.UltraGrid, shown with a
// DataGridView. Band 0's columns (caption, VisiblePosition, Hidden, Width, Format, check box, Activation) become
// the view's columns; a left click on a header sorts (SortMulti: Ctrl adds a column), a right click on a header
// filters by a value of that column when AllowRowFiltering is True; a user's edit goes to the list item at once
// (CellChange, AfterCellUpdate) and is committed when the user leaves the row (AfterRowUpdate).
using System;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace Infragistics.Win.UltraWinGrid
{
    /// <summary>
    /// Keeps the DataGridView as a copy of the list. A change to the layout, the rows or the font
    /// only schedules one Build after the current event, and Build makes every column and shown row
    /// again and links each UltraGridRow to its view row. While the syncing flag is set, the view's
    /// own change events do not write values back to the list.
    /// </summary>
    public class UltraGrid : UltraGridBase
    {
        readonly DataGridView view = new DataGridView();
        readonly Button addNew = new Button { Dock = DockStyle.Top, Visible = false };
        bool syncing, buildPending;
        UltraGridRow makeCurrent, currentRow;

        public event EventHandler<CellEventArgs> AfterCellUpdate;
        public event EventHandler<CellEventArgs> CellChange;
        public event EventHandler<RowEventArgs> AfterRowUpdate;
        public event EventHandler<BeforeRowFilterChangedEventArgs> BeforeRowFilterChanged;
        public event EventHandler<AfterRowFilterChangedEventArgs> AfterRowFilterChanged;

        public UltraGrid()
        {
            view.Dock = DockStyle.Fill;
            view.AllowUserToAddRows = view.AllowUserToDeleteRows = false;
            view.AllowUserToResizeRows = false;
            view.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            view.RowHeadersWidth = 24;
            Controls.Add(view);
            Controls.Add(addNew);
            addNew.Click += (s, e) => AddRow();
            view.CellBeginEdit += (s, e) => e.Cancel = !CanEdit(RowAt(e.RowIndex), ColumnAt(e.ColumnIndex));
            view.CurrentCellDirtyStateChanged += (s, e) => CheckBoxChanged();
            view.CellContentClick += (s, e) => CheckBoxChanged();
            view.EditingControlShowing += (s, e) => { e.Control.TextChanged -= OnEditText; e.Control.TextChanged += OnEditText; };
            view.CellValueChanged += OnValueChanged;
            view.CurrentCellChanged += (s, e) => { var now = RowAt(view.CurrentCell?.RowIndex ?? -1); if (!syncing && now != currentRow) Commit(currentRow); currentRow = now; };
            view.Leave += (s, e) => Commit(currentRow);
            view.SelectionChanged += (s, e) => { if (!syncing) foreach (DataGridViewRow r in view.Rows) if (r.Tag is UltraGridRow row) row.IsSelected = r.Selected; };
            view.ColumnHeaderMouseClick += OnHeaderClick;
            view.KeyDown += OnKeyDown;
            view.DataError += (s, e) => { e.ThrowException = false; e.Cancel = true; MessageBox.Show(this, e.Exception?.Message, "Invalid value"); };
        }

        /// <summary>Reads the list again (a plain list raises no change events) and redraws.</summary>
        public override void Refresh()
        {
            ReadRows();
            ScheduleBuild();
            base.Refresh();
        }

        UltraGridRow RowAt(int index) => index >= 0 && index < view.Rows.Count ? view.Rows[index].Tag as UltraGridRow : null;
        UltraGridColumn ColumnAt(int index) => index >= 0 && index < view.Columns.Count ? view.Columns[index].Tag as UltraGridColumn : null;
        DataGridViewRow Shown(UltraGridRow row) => !buildPending && row?.View != null && row.View.DataGridView == view ? row.View : null;

        bool CanEdit(UltraGridRow row, UltraGridColumn column) =>
            column != null && column.Property != null && !column.Property.IsReadOnly && Band.Allows(o => o.AllowUpdate)
            && column.CellActivation == Activation.AllowEdit && (row == null || row.Activation == Activation.AllowEdit);

        UltraGridCell CurrentCell() => RowAt(view.CurrentCell?.RowIndex ?? -1)?.Cells[ColumnAt(view.CurrentCell.ColumnIndex)];

        // A click on a check box: CellChange, then the value goes to the row at once (AfterCellUpdate).
        void CheckBoxChanged()
        {
            var cell = view.CurrentCell as DataGridViewCheckBoxCell;
            if (syncing || cell == null || CurrentCell() == null || Equals(cell.EditedFormattedValue, cell.FormattedValue)) return;
            CellChange?.Invoke(this, new CellEventArgs(CurrentCell()));
            if (!view.CommitEdit(DataGridViewDataErrorContexts.Commit) || !Equals(cell.EditedFormattedValue, cell.FormattedValue)) cell.Value = cell.EditedFormattedValue;
        }

        void OnEditText(object sender, EventArgs e)
        {
            if (!syncing && view.IsCurrentCellInEditMode && CurrentCell() != null) CellChange?.Invoke(this, new CellEventArgs(CurrentCell()));
        }

        void OnValueChanged(object sender, DataGridViewCellEventArgs e)
        {
            var row = RowAt(e.RowIndex);
            var column = ColumnAt(e.ColumnIndex);
            if (syncing || row == null || column == null) return;
            var value = view[e.ColumnIndex, e.RowIndex].Value;
            if (Equals(value ?? DBNull.Value, row.Cells[column].Value ?? DBNull.Value)) return;   // a second commit of the same edit
            try { row.SetValue(column, value, true); }
            catch (Exception ex) { MessageBox.Show(this, ex.Message, "Invalid value"); RowValuesChanged(row); }
        }

        void Commit(UltraGridRow row)
        {
            if (row == null) return;
            try { row.Update(); }
            catch (Exception ex) { MessageBox.Show(this, ex.Message, "Row not saved"); row.CancelUpdate(); }
        }

        void OnHeaderClick(object sender, DataGridViewCellMouseEventArgs e)
        {
            var column = ColumnAt(e.ColumnIndex);
            if (column == null || e.Button != MouseButtons.Left) return;
            var click = Band.Override.HeaderClickAction != HeaderClickAction.Default ? Band.Override.HeaderClickAction : DisplayLayout.Override.HeaderClickAction;
            if (click != HeaderClickAction.Default && click != HeaderClickAction.SortSingle && click != HeaderClickAction.SortMulti) return;
            var sorted = Band.SortedColumns;
            int at = sorted.IndexOf(column);
            bool descending = at >= 0 && !sorted.IsDescending(at);
            if (click != HeaderClickAction.SortMulti || (ModifierKeys & Keys.Control) == 0) sorted.Clear();
            sorted.Add(column, descending, false);
        }

        // A right click in the view comes here (WM_CONTEXTMENU goes up to the parent): on a column header it
        // opens that column's filter menu, elsewhere the grid's ContextMenuStrip as usual.
        protected override void WndProc(ref Message m)
        {
            if (m.Msg == 0x7B && Band.Allows(o => o.AllowRowFiltering, false))
            {
                long l = m.LParam.ToInt64();
                var at = view.PointToClient(l == -1 ? Cursor.Position : new Point((short)(l & 0xFFFF), (short)((l >> 16) & 0xFFFF)));
                var hit = view.HitTest(at.X, at.Y);
                if (hit.Type == DataGridViewHitTestType.ColumnHeader && ColumnAt(hit.ColumnIndex) != null) { ShowFilterMenu(ColumnAt(hit.ColumnIndex)); return; }
            }
            base.WndProc(ref m);
        }

        void ShowFilterMenu(UltraGridColumn column)
        {
            ColumnFilters.TryGetValue(column, out var current);
            var menu = new ContextMenuStrip();
            ((ToolStripMenuItem)menu.Items.Add("(All)", null, (s, e) => SetFilter(column, null))).Checked = current == null;
            var values = Rows.List.Select(r => r.Cells[column].Value).GroupBy(column.Text).Select(g => g.First()).ToList();
            values.Sort(CompareValues);
            foreach (var text in values.Select(column.Text).Take(200))
                ((ToolStripMenuItem)menu.Items.Add(text.Length == 0 ? "(Blanks)" : text, null, (s, e) => SetFilter(column, text))).Checked = text == current;
            menu.Closed += (s, e) => BeginInvoke((Action)menu.Dispose);
            menu.Show(Cursor.Position);
        }

        void SetFilter(UltraGridColumn column, string text)
        {
            var before = new BeforeRowFilterChangedEventArgs(column);
            BeforeRowFilterChanged?.Invoke(this, before);
            if (before.Cancel) return;
            if (text == null) ColumnFilters.Remove(column); else ColumnFilters[column] = text;
            ReadRows();
            RowsChanged();
            AfterRowFilterChanged?.Invoke(this, new AfterRowFilterChangedEventArgs(column));
        }

        // Delete removes the selected rows from the list (the view follows the list's change event).
        void OnKeyDown(object sender, KeyEventArgs e)
        {
            var rows = view.SelectedRows.Cast<DataGridViewRow>().Select(r => r.Tag as UltraGridRow).Where(r => r != null).ToList();
            if (e.KeyCode != Keys.Delete || rows.Count == 0 || !(List is IBindingList list) || !list.AllowRemove
                || !Band.Allows(o => o.AllowDelete) || !Band.Allows(o => o.AllowUpdate)) return;
            e.Handled = true;
            if (MessageBox.Show(this, "You have selected " + rows.Count + " row(s) for deletion. Delete them?", "Delete rows", MessageBoxButtons.YesNo) != DialogResult.Yes) return;
            foreach (var row in rows)
                if (row.ListObject is DataRowView v) v.Delete(); else List.Remove(row.ListObject);
        }

        void AddRow()
        {
            if (!(List is IBindingList list) || !list.AllowNew) return;
            var item = list.AddNew();
            makeCurrent = Rows.List.FirstOrDefault(r => r.ListObject == item);
            if (makeCurrent != null) makeCurrent.Editing = true;   // committed when the user leaves the row
            RowsChanged();
            view.Focus();
        }

        internal override void LayoutChanged() => ScheduleBuild();
        internal override void RowsChanged() => ScheduleBuild();

        internal override void RowValuesChanged(UltraGridRow row)
        {
            if (Shown(row) == null) return;
            syncing = true;
            try { foreach (DataGridViewColumn c in view.Columns) Show(row.View.Cells[c.Index], row.Cells[(UltraGridColumn)c.Tag].Value); }
            finally { syncing = false; }
        }

        internal override void RowStateChanged(UltraGridRow row)
        {
            if (Shown(row) != null) row.View.ReadOnly = row.Activation != Activation.AllowEdit;
        }

        internal override void CellUpdated(UltraGridCell cell, bool fromView)
        {
            var shown = fromView ? null : Shown(cell.Row);
            if (shown != null && cell.Column.Index < view.Columns.Count && view.Columns[cell.Column.Index].Tag == cell.Column)
            {
                syncing = true;
                try { Show(shown.Cells[cell.Column.Index], cell.Value); }
                finally { syncing = false; }
            }
            AfterCellUpdate?.Invoke(this, new CellEventArgs(cell));
        }

        internal override void RowUpdated(UltraGridRow row) => AfterRowUpdate?.Invoke(this, new RowEventArgs(row));

        static object ViewValue(object value) => value is DBNull ? null : value;

        // Shows a value of the list in the view. A check box the user clicked keeps its clicked state
        // until the view commits it: a value set in code replaces it.
        void Show(DataGridViewCell c, object value)
        {
            c.Value = ViewValue(value);
            if (c == view.CurrentCell && c is IDataGridViewEditingCell editing) { editing.EditingCellFormattedValue = c.FormattedValue; editing.EditingCellValueChanged = false; }
        }

        // The view is rebuilt after the current event, once however many changes came in it.
        void ScheduleBuild()
        {
            if (buildPending) return;
            buildPending = true;
            if (IsHandleCreated) BeginInvoke((Action)Build);
        }

        protected override void OnHandleCreated(EventArgs e)
        {
            base.OnHandleCreated(e);
            if (buildPending) BeginInvoke((Action)Build);
        }

        protected override void OnFontChanged(EventArgs e) { base.OnFontChanged(e); ScheduleBuild(); }

        void Build()
        {
            if (!buildPending || IsDisposed) return;
            view.EndEdit();
            buildPending = false;
            syncing = true;
            try
            {
                var current = makeCurrent ?? RowAt(view.CurrentCell?.RowIndex ?? -1);
                int currentColumn = view.CurrentCell?.ColumnIndex ?? -1, top = view.FirstDisplayedScrollingRowIndex;
                makeCurrent = null;
                view.Rows.Clear();
                view.Columns.Clear();
                ApplyLayout();
                foreach (var column in Band.Columns) AddColumn(column);
                var order = Band.Columns.Ordered;
                for (int i = 0; i < order.Count; i++) view.Columns[order[i].Index].DisplayIndex = i;
                view.AutoSizeColumnsMode = DisplayLayout.AutoFitStyle == AutoFitStyle.ResizeAllColumns ? DataGridViewAutoSizeColumnsMode.Fill : DataGridViewAutoSizeColumnsMode.None;
                var last = order.LastOrDefault(c => !c.Hidden);
                if (DisplayLayout.AutoFitStyle == AutoFitStyle.ExtendLastColumn && last != null) view.Columns[last.Index].AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill;

                foreach (var r in Rows.List) r.View = null;
                var shown = Rows.List.Where(r => !r.IsFilteredOut).ToList();
                if (shown.Count > 0) view.Rows.Add(shown.Count);
                for (int i = 0; i < shown.Count; i++)
                {
                    shown[i].View = view.Rows[i];
                    view.Rows[i].Tag = shown[i];
                    foreach (DataGridViewColumn c in view.Columns) view.Rows[i].Cells[c.Index].Value = ViewValue(shown[i].Cells[(UltraGridColumn)c.Tag].Value);
                    if (shown[i].Activation != Activation.AllowEdit) view.Rows[i].ReadOnly = true;
                }
                var first = order.FirstOrDefault(c => !c.Hidden);
                if (current?.View != null && first != null)
                    view.CurrentCell = view[currentColumn >= 0 && currentColumn < view.Columns.Count && view.Columns[currentColumn].Visible ? currentColumn : first.Index, current.View.Index];
                if (top >= 0 && top < view.Rows.Count) view.FirstDisplayedScrollingRowIndex = top;
                view.ClearSelection();
                foreach (var r in shown) if (r.IsSelected) r.View.Selected = true;
                currentRow = RowAt(view.CurrentCell?.RowIndex ?? -1);
            }
            finally { syncing = false; }
        }

        void ApplyLayout()
        {
            var layout = DisplayLayout;
            var o = layout.Override;
            view.BackgroundColor = Appearance.Back(layout.Appearance, SystemColors.Window);
            view.BorderStyle = layout.BorderStyle == UIElementBorderStyle.None ? BorderStyle.None : BorderStyle.FixedSingle;
            view.ColumnHeadersVisible = Band.ColHeadersVisible;
            view.RowHeadersVisible = o.RowSelectors != DefaultableBoolean.False;
            view.MultiSelect = o.SelectTypeRow != SelectType.Single && o.SelectTypeRow != SelectType.None;
            view.SelectionMode = o.CellClickAction == CellClickAction.RowSelect ? DataGridViewSelectionMode.FullRowSelect : DataGridViewSelectionMode.RowHeaderSelect;
            view.RowsDefaultCellStyle.BackColor = Appearance.Back(o.RowAppearance, SystemColors.Window);
            view.RowsDefaultCellStyle.ForeColor = Appearance.Fore(o.RowAppearance, SystemColors.ControlText);
            view.AlternatingRowsDefaultCellStyle.BackColor = Appearance.Back(o.RowAlternateAppearance, view.RowsDefaultCellStyle.BackColor);
            view.DefaultCellStyle.SelectionBackColor = Appearance.Back(o.ActiveRowAppearance, SystemColors.Highlight);
            view.DefaultCellStyle.SelectionForeColor = Appearance.Fore(o.ActiveRowAppearance, SystemColors.HighlightText);
            view.ColumnHeadersDefaultCellStyle.Alignment = Appearance.Align(Band.Override.HeaderAppearance ?? o.HeaderAppearance, DataGridViewContentAlignment.MiddleLeft);
            view.RowTemplate.Height = Font.Height + 9;   // Mono leaves out the text of a cell not much taller than it
            addNew.Visible = !layout.AddNewBox.Hidden && List is IBindingList adds && adds.AllowNew && Band.Allows(b => b.AllowUpdate)
                && o.AllowAddNew != AllowAddNew.No && Band.Override.AllowAddNew != AllowAddNew.No;
            addNew.Text = "Add " + (Band.Key.Length > 0 ? Band.Key : "row");
        }

        void AddColumn(UltraGridColumn column)
        {
            var c = column.IsCheckBox ? new DataGridViewCheckBoxColumn() : (DataGridViewColumn)new DataGridViewTextBoxColumn();
            c.Name = column.Key;
            c.Tag = column;
            c.HeaderText = column.Header.Caption + (ColumnFilters.TryGetValue(column, out var filter) ? " [" + (filter.Length == 0 ? "(Blanks)" : filter) + "]" : "");
            c.Visible = !column.Hidden;
            c.MinimumWidth = Math.Max(2, column.MinWidth);
            c.Width = Math.Max(c.MinimumWidth, column.Width);
            c.FillWeight = Math.Max(1, column.Width);
            c.ReadOnly = !CanEdit(null, column);
            c.ValueType = Nullable.GetUnderlyingType(column.DataType) ?? column.DataType;
            c.DefaultCellStyle.Format = column.Format ?? "";
            c.DefaultCellStyle.Alignment = Appearance.Align(column.CellAppearance, DataGridViewContentAlignment.NotSet);
            if (column.CellAppearance != null) c.DefaultCellStyle.BackColor = column.CellAppearance.BackColor;
            if (Band.Allows(o => o.AllowRowFiltering, false)) c.ToolTipText = "Right-click the header to filter";
            c.SortMode = DataGridViewColumnSortMode.Programmatic;
            view.Columns.Add(c);
            int s = Band.SortedColumns.IndexOf(column);
            c.HeaderCell.SortGlyphDirection = s < 0 ? SortOrder.None : Band.SortedColumns.IsDescending(s) ? SortOrder.Descending : SortOrder.Ascending;
        }
    }
}
