// Stand-in for the commercial Infragistics library, namespace Infragistics.Win.UltraWinGrid: the layout model
// (layout, override, bands, columns, sorted columns), rows and cells over the bound list, enums and event args.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Linq;

namespace Infragistics.Win.UltraWinGrid
{
    public enum Activation { AllowEdit, ActivateOnly, NoEdit, Disabled }
    public enum SortIndicator { Default, None, Ascending, Descending, Disabled }
    public enum ProcessMode { Lazy, Synchronous, SynchronousExpanded }
    public enum AutoFitStyle { None, ResizeAllColumns, ExtendLastColumn }
    public enum AllowAddNew { Default, Yes, No, TemplateOnBottom, TemplateOnTop }
    public enum AllowColMoving { Default, NotAllowed, WithinBand, WithinGroup }
    public enum CellClickAction { Default, Edit, EditAndSelectText, RowSelect, CellSelect }
    public enum HeaderClickAction { Default, Select, SortSingle, SortMulti, ExternalSortSingle, ExternalSortMulti }
    /// <summary>
    /// Only three column styles exist in this stub, whereas Infragistics defines many more, such as
    /// drop-down and button styles.
    /// </summary>
    public enum ColumnStyle { Default, Edit, CheckBox }
    public enum SelectType { Default, None, Single, Extended }
    public enum ScrollBounds { ScrollToLastItem, ScrollToFill }
    public enum ScrollStyle { Deferred, Immediate }
    public enum ViewStyle { SingleBand, MultiBand }
    public enum ViewStyleBand { Vertical, Horizontal, OutlookGroupBy }
    public enum RowConnectorStyle { Default, None, Dotted, Dashed, Solid }
    public enum DropDownSearchMethod { Default, Linear, Binary }
    public enum ColumnAutoSizeMode { Default, None, VisibleRows, SiblingRowsOnly, AllRowsInBand }
    public enum AddNewBoxStyle { Default, Full, Compact }
    [Flags] public enum SummaryDisplayAreas { Default = 0, None = 1, Top = 2, Bottom = 4, TopFixed = 8, BottomFixed = 16 }

    public class UltraGridOverride
    {
        public Appearance ActiveCellAppearance { get; set; }
        public Appearance ActiveRowAppearance { get; set; }
        public Appearance CardAreaAppearance { get; set; }
        public Appearance CellAppearance { get; set; }
        public Appearance GroupByRowAppearance { get; set; }
        public Appearance HeaderAppearance { get; set; }
        public Appearance RowAlternateAppearance { get; set; }
        public Appearance RowAppearance { get; set; }
        public Appearance TemplateAddRowAppearance { get; set; }
        public AllowAddNew AllowAddNew { get; set; }
        public AllowColMoving AllowColMoving { get; set; }
        public DefaultableBoolean AllowDelete { get; set; }
        public DefaultableBoolean AllowGroupBy { get; set; }
        public DefaultableBoolean AllowRowFiltering { get; set; }
        public DefaultableBoolean AllowUpdate { get; set; }
        public DefaultableBoolean RowSelectors { get; set; }
        public UIElementBorderStyle BorderStyleCell { get; set; }
        public UIElementBorderStyle BorderStyleRow { get; set; }
        public CellClickAction CellClickAction { get; set; }
        public int CellPadding { get; set; }
        public HeaderClickAction HeaderClickAction { get; set; }
        public HeaderStyle HeaderStyle { get; set; }
        public SelectType SelectTypeRow { get; set; }
        public SummaryDisplayAreas SummaryDisplayArea { get; set; }
    }

    public class GroupByBox
    {
        public Appearance Appearance { get; set; }
        public Appearance BandLabelAppearance { get; set; }
        public Appearance PromptAppearance { get; set; }
        public UIElementBorderStyle BorderStyle { get; set; }
        public bool Hidden { get; set; }
    }

    /// <summary>When not Hidden, the grid shows an "Add" button above its rows that adds a row to the list.</summary>
    public class AddNewBox
    {
        public bool Hidden { get; set; } = true;
        public string Prompt { get; set; }
        public AddNewBoxStyle Style { get; set; }
    }

    public class UltraGridLayout
    {
        internal readonly UltraGridBase Grid;
        internal UltraGridLayout(UltraGridBase grid) { Grid = grid; Bands = new BandsCollection(this); }

        public Appearance Appearance { get; set; }
        public AutoFitStyle AutoFitStyle { get; set; }
        public UIElementBorderStyle BorderStyle { get; set; }
        public DefaultableBoolean CaptionVisible { get; set; }
        public GroupByBox GroupByBox { get; } = new GroupByBox();
        public AddNewBox AddNewBox { get; } = new AddNewBox();
        public int MaxColScrollRegions { get; set; }
        public int MaxRowScrollRegions { get; set; }
        public UltraGridOverride Override { get; } = new UltraGridOverride();
        public RowConnectorStyle RowConnectorStyle { get; set; }
        public ScrollBounds ScrollBounds { get; set; }
        public ScrollStyle ScrollStyle { get; set; }
        public ViewStyle ViewStyle { get; set; }
        public ViewStyleBand ViewStyleBand { get; set; }
        public BandsCollection Bands { get; }
        /// <summary>The designers add their saved bands here.</summary>
        public BandsCollection BandsSerializer => Bands;

        internal void Changed() => Grid?.LayoutChanged();
    }

    public class BandsCollection : IEnumerable<UltraGridBand>
    {
        readonly UltraGridLayout layout;
        readonly List<UltraGridBand> list = new List<UltraGridBand>();
        internal BandsCollection(UltraGridLayout layout) { this.layout = layout; }

        public int Count => list.Count;
        /// <summary>Band 0 always exists: it is the band of the bound list.</summary>
        public UltraGridBand this[int index] { get { if (index == 0 && list.Count == 0) Add(new UltraGridBand("", -1)); return list[index]; } }
        public void Add(UltraGridBand band) { band.Layout = layout; list.Add(band); layout.Changed(); }
        public IEnumerator<UltraGridBand> GetEnumerator() => list.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class UltraGridBand
    {
        bool colHeadersVisible = true;

        /// <summary>
        /// parentIndex is ignored, so a band records no parent band. In Infragistics this argument
        /// gives the parent band's index, with -1 for the root band.
        /// </summary>
        public UltraGridBand(string key, int parentIndex)
        {
            Key = key;
            Columns = new ColumnsCollection(this);
            SortedColumns = new SortedColumnsCollection(this);
        }

        public string Key { get; }
        public UltraGridLayout Layout { get; internal set; }
        public ColumnsCollection Columns { get; }
        public SortedColumnsCollection SortedColumns { get; }
        public UltraGridOverride Override { get; } = new UltraGridOverride();
        public BandHeader Header { get; } = new BandHeader();
        public bool ColHeadersVisible { get => colHeadersVisible; set { colHeadersVisible = value; Layout?.Changed(); } }
        public bool HeaderVisible { get; set; }

        internal UltraGridBase Grid => Layout?.Grid;
        /// <summary>The band's setting unless Default, else the layout's, else whenDefault.</summary>
        internal bool Allows(Func<UltraGridOverride, DefaultableBoolean> setting, bool whenDefault = true)
        {
            var value = setting(Override);
            if (value == DefaultableBoolean.Default && Layout != null) value = setting(Layout.Override);
            return value == DefaultableBoolean.Default ? whenDefault : value == DefaultableBoolean.True;
        }
    }

    public class BandHeader
    {
        public Appearance Appearance { get; set; }
    }

    public class ColumnsCollection : IEnumerable<UltraGridColumn>
    {
        readonly UltraGridBand band;
        List<UltraGridColumn> list = new List<UltraGridColumn>();
        List<UltraGridColumn> ordered = new List<UltraGridColumn>();
        /// <summary>Every column the designer added, by key, so that its settings come back on each binding.</summary>
        internal readonly Dictionary<string, UltraGridColumn> Designed = new Dictionary<string, UltraGridColumn>(StringComparer.OrdinalIgnoreCase);
        internal ColumnsCollection(UltraGridBand band) { this.band = band; }

        public UltraGridColumn this[string key] => Find(key) ?? throw new ArgumentException("Key not found: " + key, nameof(key));

        public void AddRange(object[] columns)
        {
            foreach (UltraGridColumn c in columns)
            {
                Designed[c.Key] = c;
                c.Band = band;
                c.Index = list.Count;
                list.Add(c);
                int at = ordered.FindIndex(o => o.DesignPosition > c.DesignPosition);
                ordered.Insert(at < 0 ? ordered.Count : at, c);
            }
            band.Layout?.Changed();
        }

        public IEnumerator<UltraGridColumn> GetEnumerator() => list.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

        internal UltraGridColumn Find(string key) => list.FirstOrDefault(c => string.Equals(c.Key, key, StringComparison.OrdinalIgnoreCase));
        /// <summary>Columns by VisiblePosition.</summary>
        internal IList<UltraGridColumn> Ordered => ordered;
        internal int PositionOf(UltraGridColumn c) => ordered.IndexOf(c);

        internal void Move(UltraGridColumn c, int position)
        {
            ordered.Remove(c);
            ordered.Insert(Math.Max(0, Math.Min(position, ordered.Count)), c);
        }

        internal void Reset(List<UltraGridColumn> columns, List<UltraGridColumn> order)
        {
            for (int i = 0; i < columns.Count; i++) { columns[i].Band = band; columns[i].Index = i; }
            list = columns;
            ordered = order;
        }
    }

    public class UltraGridColumn
    {
        bool hidden;
        int width = 100;
        string format;
        Activation cellActivation;
        Appearance cellAppearance;
        ColumnStyle style;
        Type dataType;
        internal PropertyDescriptor Property;
        internal int DesignPosition = int.MaxValue;

        public UltraGridColumn(string key) : this(key, -1) { }
        public UltraGridColumn(string key, int index) { Key = key; Header = new ColumnHeader(this); }

        public string Key { get; }
        public int Index { get; internal set; }
        public UltraGridBand Band { get; internal set; }
        public ColumnHeader Header { get; }
        public bool Hidden { get => hidden; set { hidden = value; Changed(); } }
        public int Width { get => width; set { width = value; Changed(); } }
        public int MinWidth { get; set; }
        public string Format { get => format; set { format = value; Changed(); } }
        public Activation CellActivation { get => cellActivation; set { cellActivation = value; Changed(); } }
        public Appearance CellAppearance { get => cellAppearance; set { cellAppearance = value; Changed(); } }
        public ColumnStyle Style { get => style; set { style = value; Changed(); } }
        public DefaultableBoolean CellMultiLine { get; set; }
        public DefaultableBoolean AllowGroupBy { get; set; }
        public AutoCompleteMode AutoCompleteMode { get; set; }
        public ColumnAutoSizeMode AutoSizeMode { get; set; }
        public object EditorComponent { get; set; }
        public Type DataType { get => Property?.PropertyType ?? dataType ?? typeof(string); set => dataType = value; }

        /// <summary>Ascending or Descending sorts the band by this column (added to SortedColumns); None takes it out.</summary>
        public SortIndicator SortIndicator
        {
            // Only a setter exists here, whereas Infragistics also lets the column's sort
            // indicator be read back.
            set
            {
                if (Band == null) return;
                if (value == SortIndicator.Ascending || value == SortIndicator.Descending) Band.SortedColumns.Add(this, value == SortIndicator.Descending, false);
                else Band.SortedColumns.Remove(this);
            }
        }

        internal bool IsCheckBox => style == ColumnStyle.CheckBox || (Nullable.GetUnderlyingType(DataType) ?? DataType) == typeof(bool);
        internal void Changed() => Band?.Grid?.LayoutChanged();

        /// <summary>The value as the grid shows it (Format applied).</summary>
        internal string Text(object value)
        {
            if (value == null || value is DBNull) return "";
            return value is IFormattable f && !string.IsNullOrEmpty(format) ? f.ToString(format, null) : Convert.ToString(value);
        }
    }

    public class ColumnHeader
    {
        readonly UltraGridColumn column;
        string caption;
        internal ColumnHeader(UltraGridColumn column) { this.column = column; }

        public string Caption { get => caption ?? column.Property?.DisplayName ?? column.Key; set { caption = value; column.Changed(); } }
        public bool Enabled { get; set; } = true;
        public Appearance Appearance { get; set; }

        /// <summary>Setting it moves the column to that place among the band's columns.</summary>
        public int VisiblePosition
        {
            get { var p = column.Band?.Columns.PositionOf(column) ?? -1; return p >= 0 ? p : column.DesignPosition; }
            set
            {
                if (column.Band != null && column.Band.Columns.PositionOf(column) >= 0) { column.Band.Columns.Move(column, value); column.Changed(); }
                else column.DesignPosition = value;
            }
        }
    }

    public class SortedColumnsCollection : IEnumerable<UltraGridColumn>
    {
        readonly UltraGridBand band;
        readonly List<UltraGridColumn> list = new List<UltraGridColumn>();
        readonly List<bool> descending = new List<bool>();
        internal SortedColumnsCollection(UltraGridBand band) { this.band = band; }

        public int Count => list.Count;
        public UltraGridColumn this[int index] => list[index];

        public void Clear() { list.Clear(); descending.Clear(); band.Grid?.Resort(); }

        /// <summary>
        /// groupBy is ignored, so the column only sorts and rows are never grouped by it. In
        /// Infragistics, passing true makes the column a group-by column.
        /// </summary>
        public int Add(UltraGridColumn column, bool descending, bool groupBy)
        {
            int i = list.IndexOf(column);
            if (i < 0) { list.Add(column); this.descending.Add(descending); i = list.Count - 1; }
            else this.descending[i] = descending;
            band.Grid?.Resort();
            return i;
        }

        public void Remove(UltraGridColumn column)
        {
            int i = list.IndexOf(column);
            if (i < 0) return;
            list.RemoveAt(i); descending.RemoveAt(i);
            band.Grid?.Resort();
        }

        public IEnumerator<UltraGridColumn> GetEnumerator() => list.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
        internal int IndexOf(UltraGridColumn column) => list.IndexOf(column);
        internal bool IsDescending(int index) => descending[index];
    }

    /// <summary>The rows of band 0 in the grid's order (sorted by SortedColumns), filtered-out rows included.</summary>
    public class RowsCollection : IEnumerable<UltraGridRow>
    {
        internal List<UltraGridRow> List = new List<UltraGridRow>();

        public int Count => List.Count;
        public UltraGridRow this[int index] => List[index];
        /// <summary>Enumerates a copy, so rows may change (and leave the list) while a loop runs.</summary>
        public IEnumerator<UltraGridRow> GetEnumerator() => List.ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class UltraGridRow
    {
        Activation activation;
        internal bool Editing;
        internal bool IsSelected;
        internal System.Windows.Forms.DataGridViewRow View;

        internal UltraGridRow(UltraGridBand band, object listObject)
        {
            Band = band;
            ListObject = listObject;
            Cells = new CellsCollection(this);
        }

        public UltraGridBand Band { get; }
        /// <summary>The list item (a DataRowView for a DataTable or DataView).</summary>
        internal object ListObject;
        public CellsCollection Cells { get; }
        /// <summary>True when the user's column filters hide the row (the row stays in Rows).</summary>
        public bool IsFilteredOut { get; internal set; }

        public bool Selected
        {
            get => View != null && View.DataGridView != null ? View.Selected : IsSelected;
            set { IsSelected = value; if (View != null && View.DataGridView != null) View.Selected = value; }
        }

        public Activation Activation { get => activation; set { activation = value; Band.Grid?.RowStateChanged(this); } }

        /// <summary>Commits the row's cell changes to the list item (IEditableObject.EndEdit) and raises AfterRowUpdate.</summary>
        public bool Update()
        {
            // Update never returns false in this stub, since a failing EndEdit throws instead.
            // Infragistics reports a failed update by returning false.
            if (!Editing) return true;
            Editing = false;
            (ListObject as IEditableObject)?.EndEdit();
            Band.Grid?.RowUpdated(this);
            return true;
        }

        /// <summary>Undoes the row's cell changes since the last Update.</summary>
        public void CancelUpdate()
        {
            if (!Editing) return;
            Editing = false;
            (ListObject as IEditableObject)?.CancelEdit();
            Band.Grid?.RowValuesChanged(this);
        }

        /// <summary>Puts the row where the band's sort places it.</summary>
        public void RefreshSortPosition() => Band.Grid?.Resort(false);

        internal void SetValue(UltraGridColumn column, object value, bool fromView)
        {
            var p = column.Property ?? throw new InvalidOperationException("Column " + column.Key + " is not bound.");
            if (ListObject is DataRowView)
                value = value == null || (value is string s && s.Length == 0 && p.PropertyType != typeof(string)) ? DBNull.Value : value;
            else if (value != null && !p.PropertyType.IsInstanceOfType(value))
                value = value is DBNull ? null : Convert.ChangeType(value, Nullable.GetUnderlyingType(p.PropertyType) ?? p.PropertyType);
            var before = p.GetValue(ListObject);
            if (!Editing) { (ListObject as IEditableObject)?.BeginEdit(); Editing = true; }
            p.SetValue(ListObject, value);
            if (!Equals(before, p.GetValue(ListObject))) Band.Grid?.CellUpdated(Cells[column], fromView);   // as the grid: no AfterCellUpdate for an unchanged value
        }
    }

    public class CellsCollection
    {
        readonly UltraGridRow row;
        readonly Dictionary<UltraGridColumn, UltraGridCell> cells = new Dictionary<UltraGridColumn, UltraGridCell>();
        internal CellsCollection(UltraGridRow row) { this.row = row; }

        public UltraGridCell this[string key] => this[row.Band.Columns[key]];
        public UltraGridCell this[UltraGridColumn column]
        {
            get
            {
                if (!cells.TryGetValue(column, out var cell)) cells[column] = cell = new UltraGridCell(row, column);
                return cell;
            }
        }
    }

    public class UltraGridCell
    {
        internal UltraGridCell(UltraGridRow row, UltraGridColumn column) { Row = row; Column = column; }

        public UltraGridRow Row { get; }
        public UltraGridColumn Column { get; }
        /// <summary>The list item's value (DBNull for a null DataRow field). Setting it starts an edit of the row and, when the value changes, raises AfterCellUpdate.</summary>
        public object Value
        {
            get => Column.Property?.GetValue(Row.ListObject);
            set => Row.SetValue(Column, value, false);
        }
    }

    public class CellEventArgs : EventArgs
    {
        public CellEventArgs(UltraGridCell cell) { Cell = cell; }
        public UltraGridCell Cell { get; }
    }

    public class RowEventArgs : EventArgs
    {
        public RowEventArgs(UltraGridRow row) { Row = row; }
        public UltraGridRow Row { get; }
    }

    public class InitializeLayoutEventArgs : EventArgs
    {
        public InitializeLayoutEventArgs(UltraGridLayout layout) { Layout = layout; }
        public UltraGridLayout Layout { get; }
    }

    public class BeforeRowFilterChangedEventArgs : CancelEventArgs
    {
        public BeforeRowFilterChangedEventArgs(UltraGridColumn column) { Column = column; }
        public UltraGridColumn Column { get; }
        /// <summary>Kept; the stand-in always filters at once.</summary>
        public ProcessMode ProcessMode { get; set; }
    }

    public class AfterRowFilterChangedEventArgs : EventArgs
    {
        public AfterRowFilterChangedEventArgs(UltraGridColumn column) { Column = column; }
        public UltraGridColumn Column { get; }
    }

    public class FilterRowEventArgs : EventArgs
    {
        public FilterRowEventArgs(UltraGridRow row, bool rowFilteredOut) { Row = row; RowFilteredOut = rowFilteredOut; }
        public UltraGridRow Row { get; }
        public bool RowFilteredOut { get; set; }
    }

    public class CheckedListSettings
    {
        public string CheckStateMember { get; set; }
    }
}
