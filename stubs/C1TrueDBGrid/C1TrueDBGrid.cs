// Stand-in for the ComponentOne True DBGrid (C1.Win.C1TrueDBGrid), which can't be had here.
// It holds only the members that 008 and 011 use, built on a DataGridView in virtual mode:
// binding to a DataView, columns added in code, grouping by one column with expand/collapse,
// a selection the owner sets, and sorting by a click on a column header.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Printing;
using System.Windows.Forms;
using C1.Win.C1TrueDBGrid.BaseGrid;

namespace C1.Win.C1TrueDBGrid.BaseGrid
{
    /// <summary>One row as shown: a data row (Bookmark = its DataView index) or a group row.</summary>
    public class ViewRow
    {
        internal readonly int Bookmark;
        internal ViewRow(RowTypeEnum rowType, int bookmark) { RowType = rowType; Bookmark = bookmark; }
        public RowTypeEnum RowType { get; }
    }
}

namespace C1.Win.C1TrueDBGrid
{
    public enum RowTypeEnum { DataRow, CollapsedGroupRow, ExpandedGroupRow }
    public enum RowSizingEnum { None, AllRows, IndividualRows }
    public enum DataViewEnum { Normal, GroupBy }
    public enum MultiSelectEnum { None, Simple, Extended }
    public enum PresentationEnum { Normal, CheckBox }
    public enum AlignHorzEnum { General, Near, Center, Far }

    /// <summary>The head of a group; its data rows are StartIndex .. StartIndex + Count - 1 of the DataView.</summary>
    public class GroupRow : ViewRow
    {
        internal readonly int Count;
        internal readonly object Key;
        internal GroupRow(int start, int count, object key, bool expanded)
            : base(expanded ? RowTypeEnum.ExpandedGroupRow : RowTypeEnum.CollapsedGroupRow, start)
        {
            StartIndex = start; Count = count; Key = key;
        }
        public int StartIndex { get; }
    }

    public class ColEventArgs : EventArgs
    {
        public ColEventArgs(int colIndex) { ColIndex = colIndex; }
        public int ColIndex { get; }
    }
    public class FilterEventArgs : EventArgs { }
    public class CancelEventArgs : System.ComponentModel.CancelEventArgs { }

    public class ValueItems { public PresentationEnum Presentation { get; set; } }
    public class PreviewInfo { public Point Location { get; set; } public Size Size { get; set; } public double ZoomFactor { get; set; } }
    /// <summary>
    /// Holds only page settings in this stub, and nothing here prints or previews, unlike the
    /// ComponentOne grid, whose PrintInfo drives printing and print preview of the grid.
    /// </summary>
    public class PrintInfo { public PageSettings PageSettings { get; set; } }

    public class C1DataColumn
    {
        internal C1TrueDBGrid Owner;
        public C1DataColumn(string caption, string dataField, Type dataType) { Caption = caption; DataField = dataField; DataType = dataType; }
        public string Caption { get; set; }
        public string DataField { get; set; }
        public Type DataType { get; set; }
        public ValueItems ValueItems { get; } = new ValueItems();
        /// <summary>The value of this column in the given shown row.</summary>
        public object CellValue(int row) { return Owner.ValueAt(Owner.RowBookmark(row), DataField); }
    }

    public class Style
    {
        private AlignHorzEnum align;
        private Font font;
        private readonly Action changed;
        internal Style(Font font, Action changed) { this.font = font; this.changed = changed; }
        public AlignHorzEnum HorizontalAlignment { get { return align; } set { align = value; changed(); } }
        public Font Font { get { return font; } set { font = value; changed(); } }
    }

    public class C1DisplayColumn
    {
        private readonly DataGridViewColumn column;
        internal C1DisplayColumn(DataGridViewColumn column, Font font)
        {
            this.column = column;
            Style = new Style(font, () => column.DefaultCellStyle.Alignment = ToAlignment(Style.HorizontalAlignment));
            HeadingStyle = new Style(font, () =>
            {
                column.HeaderCell.Style.Font = HeadingStyle.Font;
                column.HeaderCell.Style.Alignment = ToAlignment(HeadingStyle.HorizontalAlignment);
            });
        }
        public bool Visible { get { return column.Visible; } set { column.Visible = value; } }
        public int Width { get { return column.Width; } set { column.Width = Math.Max(value, column.MinimumWidth); } }
        public Style Style { get; }
        public Style HeadingStyle { get; }
        private static DataGridViewContentAlignment ToAlignment(AlignHorzEnum a)
        {
            switch (a)
            {
                case AlignHorzEnum.Near: return DataGridViewContentAlignment.MiddleLeft;
                case AlignHorzEnum.Far: return DataGridViewContentAlignment.MiddleRight;
                case AlignHorzEnum.Center: return DataGridViewContentAlignment.MiddleCenter;
                default: return DataGridViewContentAlignment.NotSet;
            }
        }
    }

    public class C1DataColumnCollection : IEnumerable<C1DataColumn>
    {
        private readonly C1TrueDBGrid grid;
        internal readonly List<C1DataColumn> List = new List<C1DataColumn>();
        internal C1DataColumnCollection(C1TrueDBGrid grid) { this.grid = grid; }
        public int Count { get { return List.Count; } }
        public C1DataColumn this[int index] { get { return List[index]; } }
        /// <summary>Looks a column up by its data field, else by its caption.</summary>
        public C1DataColumn this[string name] { get { return List.Find(c => c.DataField == name) ?? List.Find(c => c.Caption == name); } }
        public int Add(C1DataColumn column) { grid.AddColumn(column); return List.Count - 1; }
        public IEnumerator<C1DataColumn> GetEnumerator() { return List.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    public class C1DisplayColumnCollection : IEnumerable<C1DisplayColumn>
    {
        internal readonly List<C1DisplayColumn> List = new List<C1DisplayColumn>();
        public int Count { get { return List.Count; } }
        public C1DisplayColumn this[int index] { get { return List[index]; } }
        public IEnumerator<C1DisplayColumn> GetEnumerator() { return List.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    /// <summary>The rows as shown, group rows included.</summary>
    public class ViewRowCollection : ICollection
    {
        private readonly C1TrueDBGrid grid;
        internal ViewRowCollection(C1TrueDBGrid grid) { this.grid = grid; }
        public int Count { get { return grid.ViewRows.Count; } }
        public ViewRow this[int index] { get { return grid.ViewRows[index]; } }
        public void CopyTo(Array array, int index) { ((ICollection)grid.ViewRows).CopyTo(array, index); }
        public object SyncRoot { get { return this; } }
        public bool IsSynchronized { get { return false; } }
        public IEnumerator GetEnumerator() { return grid.ViewRows.GetEnumerator(); }
    }

    public class Split
    {
        internal Split(C1TrueDBGrid grid) { Rows = new ViewRowCollection(grid); }
        public ViewRowCollection Rows { get; }
        public C1DisplayColumnCollection DisplayColumns { get; } = new C1DisplayColumnCollection();
    }

    public class SplitCollection
    {
        private readonly Split[] splits;
        /// <summary>
        /// Always exactly one split in this stub, whereas the ComponentOne grid lets a grid be
        /// divided into several splits.
        /// </summary>
        internal SplitCollection(Split split) { splits = new[] { split }; }
        public int Count { get { return splits.Length; } }
        public Split this[int index] { get { return splits[index]; } }
    }

    /// <summary>The columns the rows are grouped by; the grid groups by the first one.</summary>
    public class GroupedColumnCollection
    {
        private readonly C1TrueDBGrid grid;
        private readonly List<C1DataColumn> list = new List<C1DataColumn>();
        internal GroupedColumnCollection(C1TrueDBGrid grid) { this.grid = grid; }
        public int Count { get { return list.Count; } }
        public C1DataColumn this[int index] { get { return list[index]; } }
        public int IndexOf(C1DataColumn column) { return list.IndexOf(column); }
        public int Add(C1DataColumn column)
        {
            if (column == null) return -1;
            list.Add(column);
            grid.GroupingChanged();
            return list.Count - 1;
        }
        public void RemoveAt(int index) { list.RemoveAt(index); grid.GroupingChanged(); }
    }

    /// <summary>Indexes of the selected shown rows.</summary>
    public class SelectedRowCollection
    {
        private readonly Control grid;
        private readonly List<int> list = new List<int>();
        internal SelectedRowCollection(Control grid) { this.grid = grid; }
        public int Count { get { return list.Count; } }
        public int this[int index] { get { return list[index]; } }
        public bool Contains(int row) { return list.Contains(row); }
        public int Add(int row) { list.Add(row); grid.Invalidate(true); return list.Count - 1; }
        public void Clear() { list.Clear(); grid.Invalidate(true); }
    }

    public class C1TrueDBGrid : Control, ISupportInitialize
    {
        private readonly GridView view;
        private readonly List<ViewRow> rows = new List<ViewRow>();
        private readonly HashSet<object> collapsed = new HashSet<object>();
        private System.Data.DataView data;
        private bool dirty;
        private string sortField;
        private bool sortDescending;
        private int row;
        private Font groupFont;

        public event EventHandler<ColEventArgs> HeadClick;
        public event EventHandler<FilterEventArgs> AfterSort;
        public event EventHandler<CancelEventArgs> SelChange;

        public C1TrueDBGrid()
        {
            Columns = new C1DataColumnCollection(this);
            Splits = new SplitCollection(new Split(this));
            GroupedColumns = new GroupedColumnCollection(this);
            SelectedRows = new SelectedRowCollection(this);
            view = new GridView(this)
            {
                Dock = DockStyle.Fill, VirtualMode = true, ReadOnly = true, RowHeadersVisible = false,
                AllowUserToAddRows = false, AllowUserToDeleteRows = false, AllowUserToResizeRows = false,
                SelectionMode = DataGridViewSelectionMode.FullRowSelect, MultiSelect = false,
                BackgroundColor = SystemColors.Window
            };
            view.CellValueNeeded += OnCellValueNeeded;
            view.CellFormatting += OnCellFormatting;
            view.RowPrePaint += OnRowPrePaint;
            view.ColumnHeaderMouseClick += (s, e) => SortBy(e.ColumnIndex);
            view.MouseDown += OnViewMouseDown;
            view.MouseUp += (s, e) => OnMouseUp(e);
            Controls.Add(view);
        }

        public C1DataColumnCollection Columns { get; }
        public SplitCollection Splits { get; }
        public GroupedColumnCollection GroupedColumns { get; }
        public SelectedRowCollection SelectedRows { get; }
        /// <summary>
        /// These three are stored and never read in this stub. Row resizing stays off, grouping
        /// follows only GroupedColumns, and a click always selects just one row. In the
        /// ComponentOne grid these settings change row sizing, switch on the group-by view and
        /// allow multi-row selection.
        /// </summary>
        public RowSizingEnum AllowRowSizing { get; set; }
        public DataViewEnum DataView { get; set; }
        public MultiSelectEnum MultiSelect { get; set; }
        public List<Image> Images { get; } = new List<Image>();
        public PreviewInfo PreviewInfo { get; } = new PreviewInfo();
        public PrintInfo PrintInfo { get; } = new PrintInfo();
        public string PropBag { get; set; }
        public object DataSource { get { return data; } }

        /// <summary>The current shown row; setting it scrolls the row into view.</summary>
        public int Row
        {
            get { return row; }
            set
            {
                row = value;
                if (value >= 0 && value < ViewRows.Count && view.IsHandleCreated && !view.Rows[value].Displayed)
                    view.FirstDisplayedScrollingRowIndex = value;
                view.Invalidate();
            }
        }

        public void BeginInit() { }
        public void EndInit() { }

        /// <summary>
        /// Only a DataView, or a DataTable through its default view, is taken here. dataMember and
        /// holdFields are ignored, and any other source leaves the grid with no data. The
        /// ComponentOne grid also binds other lists and uses dataMember to pick a table of a data
        /// set.
        /// </summary>
        public void SetDataBinding(object dataSource, string dataMember, bool holdFields)
        {
            if (data != null) data.ListChanged -= OnListChanged;
            data = dataSource as System.Data.DataView ?? (dataSource as System.Data.DataTable)?.DefaultView;
            if (data != null) data.ListChanged += OnListChanged;
            if (GroupField != null || sortField != null) ApplySort();
            dirty = true;
            EnsureRows();
        }

        /// <summary>The shown row under the point at height y, or -1.</summary>
        public int RowContaining(int y)
        {
            EnsureRows();
            var hit = view.HitTest(2, y);
            return hit.Type == DataGridViewHitTestType.Cell ? hit.RowIndex : -1;
        }

        /// <summary>The DataView index of a shown row; for a group row that of its first data row.</summary>
        public int RowBookmark(int row) { return ViewRows[row].Bookmark; }

        public void ExpandGroupRow(int row) { SetCollapsed(row, false); }
        public void CollapseGroupRow(int row) { SetCollapsed(row, true); }

        internal List<ViewRow> ViewRows { get { EnsureRows(); return rows; } }

        internal object ValueAt(int bookmark, string field)
        {
            if (data == null || bookmark < 0 || bookmark >= data.Count || !data.Table.Columns.Contains(field)) return null;
            return data[bookmark][field];
        }

        internal void AddColumn(C1DataColumn column)
        {
            column.Owner = this;
            DataGridViewColumn col = column.ValueItems.Presentation == PresentationEnum.CheckBox
                ? (DataGridViewColumn)new DataGridViewCheckBoxColumn() : new DataGridViewTextBoxColumn();
            col.HeaderText = column.Caption;
            col.Name = column.DataField;
            col.MinimumWidth = 2;
            col.SortMode = DataGridViewColumnSortMode.Programmatic;
            view.Columns.Add(col);
            Columns.List.Add(column);
            Splits[0].DisplayColumns.List.Add(new C1DisplayColumn(col, Font));
            dirty = true;
        }

        internal void GroupingChanged()
        {
            collapsed.Clear();
            ApplySort();
            dirty = true;
            EnsureRows();
        }

        internal void KeyPressed(Keys keyData)
        {
            var e = new KeyEventArgs(keyData);
            OnKeyDown(e);
            if (e.Handled) return;
            if (e.KeyCode == Keys.Up && Row > 0) Row = Row - 1;
            if (e.KeyCode == Keys.Down && Row < ViewRows.Count - 1) Row = Row + 1;
        }

        private string GroupField { get { return GroupedColumns.Count > 0 ? GroupedColumns[0].DataField : null; } }

        private void SetCollapsed(int row, bool collapse)
        {
            var group = ViewRows[row] as GroupRow;
            if (group == null) return;
            if (collapse) collapsed.Add(group.Key); else collapsed.Remove(group.Key);
            dirty = true;
            EnsureRows();
        }

        /// <summary>Rows of a group must stand together, so the view is sorted by the grouped column first.</summary>
        private void ApplySort()
        {
            if (data == null) return;
            var keys = new List<string>();
            if (GroupField != null) keys.Add("[" + GroupField + "]");
            if (sortField != null) keys.Add("[" + sortField + "]" + (sortDescending ? " DESC" : ""));
            data.Sort = string.Join(", ", keys);
        }

        private void SortBy(int columnIndex)
        {
            HeadClick?.Invoke(this, new ColEventArgs(columnIndex));
            string field = Columns[columnIndex].DataField;
            sortDescending = field == sortField && !sortDescending;
            sortField = field;
            ApplySort();
            foreach (DataGridViewColumn c in view.Columns) c.HeaderCell.SortGlyphDirection = SortOrder.None;
            view.Columns[columnIndex].HeaderCell.SortGlyphDirection = sortDescending ? SortOrder.Descending : SortOrder.Ascending;
            dirty = true;
            EnsureRows();
            AfterSort?.Invoke(this, new FilterEventArgs());
        }

        private void OnListChanged(object sender, ListChangedEventArgs e)
        {
            if (dirty) return;
            dirty = true;
            if (IsHandleCreated) BeginInvoke(new Action(EnsureRows));
        }

        private void EnsureRows()
        {
            if (!dirty) return;
            dirty = false;
            rows.Clear();
            string field = GroupField;
            int n = data == null ? 0 : data.Count;
            for (int i = 0; i < n;)
            {
                if (field == null) { rows.Add(new ViewRow(RowTypeEnum.DataRow, i++)); continue; }
                object key = data[i][field];
                int j = i + 1;
                while (j < n && Equals(data[j][field], key)) j++;
                bool expanded = !collapsed.Contains(key);
                rows.Add(new GroupRow(i, j - i, key, expanded));
                if (expanded) for (int k = i; k < j; k++) rows.Add(new ViewRow(RowTypeEnum.DataRow, k));
                i = j;
            }
            if (view.ColumnCount > 0) view.RowCount = rows.Count;
            view.Invalidate();
        }

        protected override void OnHandleCreated(EventArgs e)
        {
            base.OnHandleCreated(e);
            EnsureRows();
        }

        private void OnViewMouseDown(object sender, MouseEventArgs e)
        {
            var hit = view.HitTest(e.X, e.Y);
            if (hit.Type == DataGridViewHitTestType.Cell)
            {
                var args = new CancelEventArgs();
                SelChange?.Invoke(this, args);
                if (!args.Cancel)
                {
                    SelectedRows.Clear();
                    SelectedRows.Add(hit.RowIndex);
                    Row = hit.RowIndex;
                }
            }
            OnMouseDown(e);
            if (e.Clicks == 2) OnDoubleClick(EventArgs.Empty);
        }

        private void OnCellValueNeeded(object sender, DataGridViewCellValueEventArgs e)
        {
            if (dirty || e.RowIndex >= rows.Count || rows[e.RowIndex] is GroupRow) return;
            object value = ValueAt(rows[e.RowIndex].Bookmark, Columns[e.ColumnIndex].DataField);
            if (view.Columns[e.ColumnIndex] is DataGridViewCheckBoxColumn)
                value = value != null && value != DBNull.Value && Convert.ToBoolean(value);
            e.Value = value;
        }

        private void OnCellFormatting(object sender, DataGridViewCellFormattingEventArgs e)
        {
            bool selected = SelectedRows.Contains(e.RowIndex);
            e.CellStyle.BackColor = e.CellStyle.SelectionBackColor = selected ? SystemColors.Highlight : SystemColors.Window;
            e.CellStyle.ForeColor = e.CellStyle.SelectionForeColor = selected ? SystemColors.HighlightText : SystemColors.WindowText;
        }

        /// <summary>A group row is drawn across the whole row: sign, group value and row count.</summary>
        private void OnRowPrePaint(object sender, DataGridViewRowPrePaintEventArgs e)
        {
            if (dirty || e.RowIndex >= rows.Count) return;
            var group = rows[e.RowIndex] as GroupRow;
            if (group == null) return;
            bool selected = SelectedRows.Contains(e.RowIndex);
            if (groupFont == null) groupFont = new Font(Font, FontStyle.Bold);
            e.Graphics.FillRectangle(selected ? SystemBrushes.Highlight : SystemBrushes.Control, e.RowBounds);
            string text = (group.RowType == RowTypeEnum.ExpandedGroupRow ? "- " : "+ ") + Convert.ToString(group.Key) + " (" + group.Count + ")";
            TextRenderer.DrawText(e.Graphics, text, groupFont, e.RowBounds, selected ? SystemColors.HighlightText : SystemColors.ControlText,
                TextFormatFlags.Left | TextFormatFlags.VerticalCenter);
            e.Handled = true;
        }

        /// <summary>The inner grid hands every plain key to its owner instead of moving by itself.</summary>
        private class GridView : DataGridView
        {
            private readonly C1TrueDBGrid owner;
            public GridView(C1TrueDBGrid owner) { this.owner = owner; }
            protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
            {
                if ((keyData & (Keys.Alt | Keys.Control)) != 0 || (keyData & Keys.KeyCode) == Keys.Tab)
                    return base.ProcessCmdKey(ref msg, keyData);
                owner.KeyPressed(keyData);
                return true;
            }
        }
    }
}
