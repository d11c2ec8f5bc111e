// Stand-in for the commercial Infragistics library, namespace Infragistics.Win.UltraWinGrid: what UltraGrid and
// UltraCombo share. Binds DataSource (DataTable, DataView, BindingSource, DataSet + DataMember or any list) to
// band 0: one column per list property, merged by key with the columns the designer saved; Rows follow the list
// through its ListChanged events, sorted by the band's SortedColumns and marked by the user's column filters.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows.Forms;

namespace Infragistics.Win.UltraWinGrid
{
    public abstract class UltraGridBase : Control, ISupportInitialize
    {
        object dataSource;
        bool initializing;
        IBindingList notifying;
        Dictionary<object, UltraGridRow> byItem = new Dictionary<object, UltraGridRow>(Same.Instance);
        internal IList List;
        /// <summary>The user's filters: column to the cell text a row must show.</summary>
        internal readonly Dictionary<UltraGridColumn, string> ColumnFilters = new Dictionary<UltraGridColumn, string>();

        protected UltraGridBase() { DisplayLayout = new UltraGridLayout(this); }

        public UltraGridLayout DisplayLayout { get; }
        public RowsCollection Rows { get; } = new RowsCollection();
        public object DataSource { get => dataSource; set { dataSource = value; if (!initializing) Bind(); } }

        /// <summary>Raised each time a data source is bound, after band 0's columns are made.</summary>
        public event EventHandler<InitializeLayoutEventArgs> InitializeLayout;

        public void BeginInit() => initializing = true;
        public void EndInit() { initializing = false; Bind(); }

        internal UltraGridBand Band => DisplayLayout.Bands[0];

        void Bind()
        {
            if (notifying != null) notifying.ListChanged -= OnListChanged;
            List = dataSource == null ? null : ListBindingHelper.GetList(dataSource) as IList;
            notifying = List as IBindingList;
            if (notifying != null) notifying.ListChanged += OnListChanged;
            MergeColumns();
            ColumnFilters.Clear();
            byItem.Clear();
            ReadRows();
            if (List != null) InitializeLayout?.Invoke(this, new InitializeLayoutEventArgs(DisplayLayout));
            LayoutChanged();
        }

        List<PropertyDescriptor> Properties() => List == null ? new List<PropertyDescriptor>()
            : ListBindingHelper.GetListItemProperties(List).Cast<PropertyDescriptor>()
                .Where(p => p.PropertyType.IsArray || !typeof(IList).IsAssignableFrom(p.PropertyType)).ToList();   // child lists would be other bands

        void MergeColumns()
        {
            var props = Properties();
            if (props.Count == 0) return;   // nothing to bind yet: keep the designer's columns
            var columns = Band.Columns;
            var bound = props.Select(p =>
            {
                var c = columns.Find(p.Name) ?? (columns.Designed.TryGetValue(p.Name, out var d) ? d : new UltraGridColumn(p.Name));
                c.Property = p;
                return c;
            }).ToList();
            var order = columns.Ordered.Where(bound.Contains).ToList();
            order.AddRange(bound.Where(c => !order.Contains(c)));
            columns.Reset(bound, order);
        }

        /// <summary>Reads the list into Rows (keeping each item's row object), sorts them and applies the column filters.</summary>
        internal void ReadRows()
        {
            var fresh = new Dictionary<object, UltraGridRow>(Same.Instance);
            var rows = new List<UltraGridRow>();
            if (List != null)
                foreach (object item in List)
                {
                    object key = item is DataRowView v ? v.Row : item;
                    if (key == null || fresh.ContainsKey(key)) { rows.Add(new UltraGridRow(Band, item)); continue; }
                    if (!byItem.TryGetValue(key, out var row)) row = new UltraGridRow(Band, item);
                    row.ListObject = item;
                    fresh[key] = row;
                    rows.Add(row);
                }
            byItem = fresh;
            var sorted = Band.SortedColumns;
            Rows.List = sorted.Count == 0 ? rows : rows.OrderBy(r => r, new RowComparer(sorted)).ToList();
            foreach (var r in rows) r.IsFilteredOut = ColumnFilters.Any(f => f.Key.Text(r.Cells[f.Key].Value) != f.Value);
        }

        /// <summary>Sorts Rows again; always tells the view when the sort columns changed, else only when the order did.</summary>
        internal void Resort(bool always = true)
        {
            var before = Rows.List;
            ReadRows();
            if (always || !before.SequenceEqual(Rows.List)) RowsChanged();
        }

        void OnListChanged(object sender, ListChangedEventArgs e)
        {
            switch (e.ListChangedType)
            {
                case ListChangedType.ItemChanged:
                    var item = e.NewIndex >= 0 && e.NewIndex < List.Count ? List[e.NewIndex] : null;
                    if (item != null && byItem.TryGetValue(item is DataRowView v ? v.Row : item, out var row))
                    {
                        row.ListObject = item;
                        RowValuesChanged(row);
                        return;
                    }
                    break;
                case ListChangedType.PropertyDescriptorAdded:
                case ListChangedType.PropertyDescriptorDeleted:
                case ListChangedType.PropertyDescriptorChanged:
                    Bind();
                    return;
                case ListChangedType.Reset:
                    var names = Properties().Select(p => p.Name).ToList();
                    if (names.Count > 0 && !names.SequenceEqual(Band.Columns.Where(c => c.Property != null).Select(c => c.Key))) { Bind(); return; }
                    break;
            }
            ReadRows();
            RowsChanged();
        }

        // What the view does when the model changes (UltraGrid shows it in a DataGridView, UltraCombo in its list).
        internal virtual void LayoutChanged() { }
        internal virtual void RowsChanged() { }
        internal virtual void RowValuesChanged(UltraGridRow row) { }
        internal virtual void RowStateChanged(UltraGridRow row) { }
        internal virtual void CellUpdated(UltraGridCell cell, bool fromView) { }
        internal virtual void RowUpdated(UltraGridRow row) { }

        internal static int CompareValues(object x, object y)
        {
            bool nx = x == null || x is DBNull, ny = y == null || y is DBNull;
            if (nx || ny) return nx == ny ? 0 : nx ? -1 : 1;
            if (x.GetType() == y.GetType() && x is IComparable c) return c.CompareTo(y);
            return string.Compare(Convert.ToString(x), Convert.ToString(y), StringComparison.CurrentCulture);
        }

        sealed class RowComparer : IComparer<UltraGridRow>
        {
            readonly SortedColumnsCollection sorted;
            public RowComparer(SortedColumnsCollection sorted) { this.sorted = sorted; }
            public int Compare(UltraGridRow a, UltraGridRow b)
            {
                for (int i = 0; i < sorted.Count; i++)
                {
                    int c = CompareValues(a.Cells[sorted[i]].Value, b.Cells[sorted[i]].Value);
                    if (c != 0) return sorted.IsDescending(i) ? -c : c;
                }
                return 0;
            }
        }

        sealed class Same : IEqualityComparer<object>
        {
            public static readonly Same Instance = new Same();
            public new bool Equals(object a, object b) => ReferenceEquals(a, b);
            public int GetHashCode(object o) => RuntimeHelpers.GetHashCode(o);
        }
    }
}
