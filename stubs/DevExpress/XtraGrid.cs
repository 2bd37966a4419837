// Stand-in for DevExpress WinForms (commercial, not available here), written from this program's callers.
// DevExpress.XtraGrid: a GridControl shows its DataSource through a DataGridView in the columns of its GridView.
// A row handle is the row's index in the bound list (for a DataTable: its DefaultView, as the DataGridView shows it).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Drawing.Printing;
using System.Linq;
using System.Windows.Forms;
using DevExpress.Data;
using DevExpress.Utils;
using DevExpress.XtraEditors;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Views.Base;
using DevExpress.XtraGrid.Views.Grid;

namespace DevExpress.XtraGrid
{
    public class GridControl : UserControl, ISupportInitialize
    {
        public const int InvalidRowHandle = int.MinValue;
        internal readonly DataGridView Grid = new DataGridView
        {
            Dock = DockStyle.Fill, AutoGenerateColumns = false, AllowUserToAddRows = false, AllowUserToDeleteRows = false,
            SelectionMode = DataGridViewSelectionMode.FullRowSelect, RowHeadersWidth = 24, BackgroundColor = SystemColors.Window
        };
        internal readonly Label Footer = new Label { Dock = DockStyle.Bottom, Height = 20, Visible = false, TextAlign = ContentAlignment.MiddleLeft };
        object dataSource;
        BaseView mainView;

        public GridControl()
        {
            Controls.Add(Grid);
            Controls.Add(Footer);
        }

        public object DataSource { get => dataSource; set { dataSource = value; (mainView as GridView)?.Bind(); } }
        public BaseView MainView
        {
            get => mainView;
            set { mainView = value; if (value != null) { value.GridControl = this; (value as GridView)?.Bind(); } }
        }
        public ViewCollection ViewCollection { get; } = new ViewCollection();
        /// <summary>
        /// Nodes and their templates are stored but never shown in this stub, so no detail views
        /// appear, whereas DevExpress shows a level's template as the detail of master rows through
        /// the relation named in RelationName.
        /// </summary>
        public GridLevelNode LevelTree { get; } = new GridLevelNode();
        public RepositoryItemCollection RepositoryItems { get; } = new RepositoryItemCollection();
        public object MenuManager { get; set; }
        /// <summary>
        /// BeginInit does nothing in this stub and EndInit only rebinds the main view, whereas
        /// DevExpress holds back layout and data updates between the two calls.
        /// </summary>
        public void BeginInit() { }
        public void EndInit() => (mainView as GridView)?.Bind();
        public void RefreshDataSource() => (mainView as GridView)?.Bind();
        /// <summary>
        /// Does nothing in this stub, whereas in DevExpress it finishes the control's
        /// initialization at once so that its views and data are ready before the control is shown.
        /// </summary>
        public void ForceInitialize() { }

        public void ShowPrintPreview()
        {
            var view = mainView as GridView;
            if (view == null) return;
            using (var doc = new PrintDocument())
            using (var dlg = new PrintPreviewDialog { Document = doc, Width = 900, Height = 700 })
            {
                int next = 0;
                doc.BeginPrint += (s, e) => next = 0;
                doc.PrintPage += (s, e) => next = view.PrintRows(e, next);
                dlg.ShowDialog(FindForm());
            }
        }

        public void ExportToXlsx(string fileName) => ExportToXlsx(fileName, null);
        /// <summary>
        /// The options argument is ignored in this stub, whereas DevExpress applies the given
        /// XlsxExportOptions to the exported file.
        /// </summary>
        public void ExportToXlsx(string fileName, XtraPrinting.XlsxExportOptions options) => (mainView as GridView)?.ExportToExcel(fileName);
        public void ExportToXls(string fileName) => (mainView as GridView)?.ExportToExcel(fileName);
        public void ExportToPdf(string fileName) => (mainView as GridView)?.ExportToPdf(fileName);
    }

    public class ViewCollection : Collection<BaseView>
    {
        public void AddRange(BaseView[] views) { foreach (var v in views) Add(v); }
    }

    public class GridLevelNode
    {
        public BaseView LevelTemplate { get; set; }
        public string RelationName { get; set; }
        public GridLevelNodeCollection Nodes { get; } = new GridLevelNodeCollection();
    }

    public class GridLevelNodeCollection : Collection<GridLevelNode>
    {
        public void AddRange(GridLevelNode[] nodes) { foreach (var n in nodes) Add(n); }
    }

    public class GridSummaryItem
    {
        public SummaryItemType SummaryType { get; set; }
        public string FieldName { get; set; }
        public string DisplayFormat { get; set; }
        internal GridColumn Column;
        public object SummaryValue => (Column?.View as GridView)?.Summarize(this, Column);
    }

    public class GridColumnSummaryItem : GridSummaryItem
    {
        public GridColumnSummaryItem() { }
        public GridColumnSummaryItem(SummaryItemType type) { SummaryType = type; }
        public GridColumnSummaryItem(SummaryItemType type, string fieldName, string displayFormat) { SummaryType = type; FieldName = fieldName; DisplayFormat = displayFormat; }
    }

    public class GridColumnSummaryItemCollection : Collection<GridSummaryItem>
    {
        public void AddRange(GridSummaryItem[] items) { foreach (var i in items) Add(i); }
    }

    public class GridFormatRule
    {
        public bool ApplyToRow { get; set; }
        public GridColumn Column { get; set; }
        public string Name { get; set; }
        public object Rule { get; set; }
    }

    public class GridFormatRuleCollection : Collection<GridFormatRule> { }
}

namespace DevExpress.XtraGrid.Columns
{
    public class OptionsColumn
    {
        public bool AllowEdit { get; set; } = true;
        public bool AllowFocus { get; set; } = true;
        public bool ReadOnly { get; set; }
        public bool AllowSort { get; set; } = true;
    }

    public class GridColumn : Component
    {
        bool visible;
        int visibleIndex = -1;
        string caption;
        public string Caption { get => caption ?? FieldName; set => caption = value; }
        public string FieldName { get; set; } = "";
        public string Name { get; set; }
        public int Width { get; set; } = 75;
        public bool Visible { get => visible; set { visible = value; if (value && visibleIndex < 0) visibleIndex = int.MaxValue; if (!value) visibleIndex = -1; View?.ColumnsChanged(); } }
        public int VisibleIndex { get => visibleIndex; set { visibleIndex = value; visible = value >= 0; View?.ColumnsChanged(); } }
        public RepositoryItem ColumnEdit { get; set; }
        public FormatInfo DisplayFormat { get; } = new FormatInfo();
        public OptionsColumn OptionsColumn { get; } = new OptionsColumn();
        public AppearanceObject AppearanceCell { get; } = new AppearanceObject();
        public AppearanceObject AppearanceHeader { get; } = new AppearanceObject();
        public GridColumnSummaryItemCollection Summary { get; } = new GridColumnSummaryItemCollection();
        /// <summary>The column's first summary (made on first use); its SummaryValue is computed over all rows.</summary>
        public GridColumnSummaryItem SummaryItem
        {
            get
            {
                if (!(Summary.FirstOrDefault() is GridColumnSummaryItem s)) { s = new GridColumnSummaryItem { SummaryType = SummaryItemType.None }; Summary.Insert(0, s); }
                s.Column = this;
                return s;
            }
        }
        public int GroupIndex { get; set; } = -1;
        /// <summary>Groups by the column: rows are shown sorted by it (no group rows are drawn).</summary>
        public void Group() { GroupIndex = 0; (View as GridView)?.SortBy(this); }
        public ColumnSortOrder SortOrder { get; set; }
        public object Tag { get; set; }
        public ColumnView View { get; internal set; }
    }

    public class GridColumnCollection : Collection<GridColumn>
    {
        readonly ColumnView view;
        internal GridColumnCollection(ColumnView view) { this.view = view; }
        public void AddRange(GridColumn[] columns) { foreach (var c in columns) Add(c); }
        public GridColumn AddField(string fieldName) { var c = new GridColumn { FieldName = fieldName }; Add(c); return c; }
        public GridColumn AddVisible(string fieldName, string caption) { var c = AddField(fieldName); c.Caption = caption; c.Visible = true; return c; }
        public GridColumn this[string fieldName] => ColumnByFieldName(fieldName);
        public GridColumn ColumnByFieldName(string fieldName) => this.FirstOrDefault(c => string.Equals(c.FieldName, fieldName, StringComparison.OrdinalIgnoreCase));
        protected override void InsertItem(int index, GridColumn item) { item.View = view; base.InsertItem(index, item); view.ColumnsChanged(); }
        protected override void RemoveItem(int index) { base.RemoveItem(index); view.ColumnsChanged(); }
        protected override void ClearItems() { base.ClearItems(); view.ColumnsChanged(); }
    }

    public class GridColumnSortInfo
    {
        public GridColumnSortInfo(GridColumn column, ColumnSortOrder sortOrder) { Column = column; SortOrder = sortOrder; }
        public GridColumn Column { get; }
        public ColumnSortOrder SortOrder { get; }
    }

    public class GridColumnSortInfoCollection : Collection<GridColumnSortInfo>
    {
        public void AddRange(GridColumnSortInfo[] infos) { foreach (var i in infos) Add(i); }
    }
}

namespace DevExpress.XtraGrid.Views.Base
{
    public class BaseView : Component, ISupportInitialize
    {
        public GridControl GridControl { get; set; }
        public string Name { get; set; }
        public BorderStyles BorderStyle { get; set; }
        public void BeginInit() { }
        public void EndInit() { }
    }

    public delegate void FocusedRowChangedEventHandler(object sender, FocusedRowChangedEventArgs e);
    public class FocusedRowChangedEventArgs : EventArgs
    {
        public FocusedRowChangedEventArgs(int prev, int focused) { PrevFocusedRowHandle = prev; FocusedRowHandle = focused; }
        public int PrevFocusedRowHandle { get; }
        public int FocusedRowHandle { get; }
    }

    public delegate void CellValueChangedEventHandler(object sender, CellValueChangedEventArgs e);
    public class CellValueChangedEventArgs : EventArgs
    {
        public CellValueChangedEventArgs(int rowHandle, GridColumn column, object value) { RowHandle = rowHandle; Column = column; Value = value; }
        public int RowHandle { get; }
        public GridColumn Column { get; }
        public object Value { get; }
    }

    /// <summary>Columns and rows of a bound list, read and written through the list's property descriptors.</summary>
    public abstract class ColumnView : BaseView
    {
        protected ColumnView() { Columns = new GridColumnCollection(this); }
        public GridColumnCollection Columns { get; }
        internal virtual void ColumnsChanged() { }
        public object DataSource => GridControl?.DataSource;
        internal IList List => DataSource == null ? null : ListBindingHelper.GetList(DataSource) as IList;
        internal PropertyDescriptorCollection Props => DataSource == null ? PropertyDescriptorCollection.Empty : ListBindingHelper.GetListItemProperties(DataSource);

        public int RowCount => List?.Count ?? 0;
        public int DataRowCount => RowCount;
        public bool IsValidRow(int rowHandle) => rowHandle >= 0 && rowHandle < RowCount;
        public object GetRow(int rowHandle) => IsValidRow(rowHandle) ? List[rowHandle] : null;
        public DataRow GetDataRow(int rowHandle) => (GetRow(rowHandle) as DataRowView)?.Row;

        public object GetRowCellValue(int rowHandle, string fieldName)
        {
            var row = GetRow(rowHandle);
            var p = row == null ? null : Props.Find(fieldName, true);
            return p?.GetValue(row);
        }
        public object GetRowCellValue(int rowHandle, GridColumn column) => GetRowCellValue(rowHandle, column.FieldName);
        public string GetRowCellDisplayText(int rowHandle, GridColumn column) => column.DisplayFormat.Format(GetRowCellValue(rowHandle, column));

        public void SetRowCellValue(int rowHandle, string fieldName, object value)
        {
            var row = GetRow(rowHandle);
            var p = row == null ? null : Props.Find(fieldName, true);
            if (p == null) return;
            p.SetValue(row, value ?? DBNull.Value);
            (row as IEditableObject)?.EndEdit();
            GridControl?.Grid.InvalidateRow(rowHandle);
            CellValueChanged?.Invoke(this, new CellValueChangedEventArgs(rowHandle, Columns.ColumnByFieldName(fieldName), value));
        }
        public void SetRowCellValue(int rowHandle, GridColumn column, object value) => SetRowCellValue(rowHandle, column.FieldName, value);
        public event CellValueChangedEventHandler CellValueChanged;
        internal void RaiseCellValueChanged(CellValueChangedEventArgs e) => CellValueChanged?.Invoke(this, e);

        /// <summary>The row's index in the data source (a DataTable's Rows) from its handle, and back.</summary>
        public int GetDataSourceRowIndex(int rowHandle)
        {
            var row = GetRow(rowHandle);
            if (row is DataRowView drv) return drv.Row.Table.Rows.IndexOf(drv.Row);
            return row == null ? -1 : rowHandle;
        }
        public int GetRowHandle(int dataSourceIndex)
        {
            var list = List;
            if (list is DataView dv)
            {
                if (dataSourceIndex < 0 || dataSourceIndex >= dv.Table.Rows.Count) return GridControl.InvalidRowHandle;
                var target = dv.Table.Rows[dataSourceIndex];
                for (int i = 0; i < dv.Count; i++) if (dv[i].Row == target) return i;
                return GridControl.InvalidRowHandle;
            }
            return list != null && dataSourceIndex >= 0 && dataSourceIndex < list.Count ? dataSourceIndex : GridControl.InvalidRowHandle;
        }
        public bool IsRowVisible(int rowHandle) => IsValidRow(rowHandle);
    }
}

namespace DevExpress.XtraGrid.Views.Grid
{
    public class GridOptionsView
    {
        public bool ShowGroupPanel { get; set; } = true;
        public bool ShowFooter { get; set; }
        public bool ColumnAutoWidth { get; set; } = true;
        public bool ShowGroupedColumns { get; set; }
        public bool ShowIndicator { get; set; } = true;
    }
    public class GridOptionsBehavior
    {
        public bool Editable { get; set; } = true;
        public bool ReadOnly { get; set; }
        public bool AutoExpandAllGroups { get; set; }
        public bool AutoPopulateColumns { get; set; } = true;
    }
    public class GridOptionsSelection
    {
        public bool MultiSelect { get; set; }
        public bool EnableAppearanceFocusedCell { get; set; } = true;
        public bool EnableAppearanceFocusedRow { get; set; } = true;
    }
    public class GridOptionsPrint
    {
        public bool AutoWidth { get; set; } = true;
        public bool ExpandAllDetails { get; set; }
        public bool ExpandAllGroups { get; set; } = true;
        public bool PrintFooter { get; set; } = true;
        public bool UsePrintStyles { get; set; } = true;
    }
    public class GridOptionsFind
    {
        public bool AlwaysVisible { get; set; }
    }
    public class GridViewAppearances
    {
        public AppearanceObject GroupPanel { get; } = new AppearanceObject();
        public AppearanceObject HeaderPanel { get; } = new AppearanceObject();
        public AppearanceObject ViewCaption { get; } = new AppearanceObject();
        public AppearanceObject Row { get; } = new AppearanceObject();
        public AppearanceObject FocusedRow { get; } = new AppearanceObject();
        public AppearanceObject FooterPanel { get; } = new AppearanceObject();
    }

    public delegate void RowStyleEventHandler(object sender, RowStyleEventArgs e);
    public class RowStyleEventArgs : EventArgs
    {
        public RowStyleEventArgs(int rowHandle) { RowHandle = rowHandle; }
        public int RowHandle { get; }
        public AppearanceObject Appearance { get; } = new AppearanceObject();
    }

    public class GridView : ColumnView
    {
        int focused = GridControl.InvalidRowHandle;
        bool binding;
        DataGridView hooked;

        public GridView() { }
        public GridView(GridControl grid) { grid.MainView = this; }

        public GridOptionsView OptionsView { get; } = new GridOptionsView();
        public GridOptionsBehavior OptionsBehavior { get; } = new GridOptionsBehavior();
        public GridOptionsSelection OptionsSelection { get; } = new GridOptionsSelection();
        public GridOptionsPrint OptionsPrint { get; } = new GridOptionsPrint();
        public GridOptionsFind OptionsFind { get; } = new GridOptionsFind();
        public GridViewAppearances Appearance { get; } = new GridViewAppearances();
        public GridFormatRuleCollection FormatRules { get; } = new GridFormatRuleCollection();
        public GridColumnSortInfoCollection SortInfo { get; } = new GridColumnSortInfoCollection();
        public string GroupPanelText { get; set; }
        public string ViewCaption { get; set; }
        public int GroupCount { get; set; }
        /// <summary>
        /// Does nothing in this stub, since no detail views exist, whereas DevExpress opens the
        /// detail of the given master row.
        /// </summary>
        public void ExpandMasterRow(int rowHandle) { }
        public void ShowPrintPreview() => GridControl?.ShowPrintPreview();
        internal void SortBy(GridColumn col)
        {
            SortInfo.Clear();
            SortInfo.Add(new GridColumnSortInfo(col, ColumnSortOrder.Ascending));
            if (List is IBindingList bl && bl.SupportsSorting && Props.Find(col.FieldName, true) is PropertyDescriptor p) bl.ApplySort(p, ListSortDirection.Ascending);
        }
        public bool IsFindPanelVisible { get; private set; }
        /// <summary>
        /// Only sets IsFindPanelVisible in this stub, so no search box appears and
        /// OptionsFind.AlwaysVisible is never read, whereas DevExpress shows a find panel that
        /// filters the rows.
        /// </summary>
        public void ShowFindPanel() => IsFindPanelVisible = true;
        /// <summary>
        /// Does nothing in this stub, since grouping draws no group rows, whereas DevExpress
        /// expands every group row of the view.
        /// </summary>
        public void ExpandAllGroups() { }
        public void BestFitColumns() => GridControl?.Grid.AutoResizeColumns(DataGridViewAutoSizeColumnsMode.AllCells);
        public void PopulateColumns() => PopulateColumns(DataSource);
        public void PopulateColumns(object dataSource)
        {
            // No rebinding while the columns are rebuilt: the emptied list would be populated a second time.
            var was = binding;
            binding = true;
            try
            {
                Columns.Clear();
                int i = 0;
                if (dataSource != null)
                    foreach (PropertyDescriptor p in ListBindingHelper.GetListItemProperties(dataSource)) Columns.Add(new GridColumn { FieldName = p.Name, Name = "col" + p.Name, VisibleIndex = i++ });
            }
            finally { binding = was; }
            ColumnsChanged();
        }

        public event FocusedRowChangedEventHandler FocusedRowChanged;
        public event EventHandler DoubleClick;
        public event EventHandler Click;
        public event RowStyleEventHandler RowStyle;

        public int FocusedRowHandle
        {
            get { var g = Bound; return g != null && g.CurrentCell != null ? g.CurrentCell.RowIndex : focused; }
            set
            {
                var g = Bound;
                if (g != null && value >= 0 && value < g.Rows.Count)
                {
                    var cell = g.Rows[value].Cells.Cast<DataGridViewCell>().FirstOrDefault(c => c.Visible);
                    if (cell != null) g.CurrentCell = cell;
                }
                else SetFocused(value);
            }
        }
        void SetFocused(int handle)
        {
            if (handle == focused) return;
            int prev = focused;
            focused = handle;
            FocusedRowChanged?.Invoke(this, new FocusedRowChangedEventArgs(prev, handle));
        }
        public DataRow GetFocusedDataRow() => GetDataRow(FocusedRowHandle);
        public object GetFocusedRow() => GetRow(FocusedRowHandle);
        public object GetFocusedRowCellValue(string fieldName) => GetRowCellValue(FocusedRowHandle, fieldName);
        public object GetFocusedRowCellValue(GridColumn column) => GetRowCellValue(FocusedRowHandle, column);
        public int GetFocusedDataSourceRowIndex() => GetDataSourceRowIndex(FocusedRowHandle);

        public int SelectedRowsCount => GetSelectedRows().Length;
        public int[] GetSelectedRows()
        {
            var g = Bound;
            if (g == null) return new int[0];
            var rows = g.SelectedRows.Cast<DataGridViewRow>().Select(r => r.Index).OrderBy(i => i).ToArray();
            return rows.Length > 0 || FocusedRowHandle < 0 ? rows : new[] { FocusedRowHandle };
        }
        public void SelectRow(int rowHandle) { var g = Bound; if (g != null && rowHandle >= 0 && rowHandle < g.Rows.Count) g.Rows[rowHandle].Selected = true; }
        public void ClearSelection() => Bound?.ClearSelection();
        public void DeleteRow(int rowHandle)
        {
            var row = GetRow(rowHandle);
            if (row is DataRowView drv) drv.Delete();
            else if (row != null && List is IList l && !l.IsReadOnly && !l.IsFixedSize) l.RemoveAt(rowHandle);
            RefreshFooter();
        }
        public void RefreshData() { Bound?.Refresh(); RefreshFooter(); }
        /// <summary>Adds a row to the bound table and focuses it.</summary>
        public void AddNewRow()
        {
            // A source that is not a DataView gets no row in this stub, whereas DevExpress adds a
            // new row to other bound lists that support adding items.
            if (!(List is DataView dv)) return;
            dv.Table.Rows.Add(dv.Table.NewRow());
            FocusedRowHandle = GetRowHandle(dv.Table.Rows.Count - 1);
        }

        DataGridView Bound => GridControl?.MainView == this ? GridControl.Grid : null;

        internal override void ColumnsChanged() { if (!binding && Bound != null) Bind(); }

        /// <summary>Builds the DataGridView's columns from the visible GridColumns and binds the data source.</summary>
        internal void Bind()
        {
            var g = Bound;
            if (g == null || binding) return;
            binding = true;
            try
            {
                Hook(g);
                if (Columns.Count == 0 && OptionsBehavior.AutoPopulateColumns && DataSource != null) PopulateColumns();
                g.DataSource = null;
                g.Columns.Clear();
                var props = Props;
                foreach (var col in Columns.Where(c => c.Visible).OrderBy(c => c.VisibleIndex).ToList())
                {
                    var p = props.Find(col.FieldName, true);
                    bool isBool = col.ColumnEdit is RepositoryItemCheckEdit || p?.PropertyType == typeof(bool);
                    DataGridViewColumn dc = isBool ? (DataGridViewColumn)new DataGridViewCheckBoxColumn() : new DataGridViewTextBoxColumn();
                    dc.DataPropertyName = col.FieldName;
                    dc.HeaderText = col.Caption;
                    dc.Name = col.Name ?? col.FieldName;
                    dc.Width = col.Width > 0 ? col.Width : 75;
                    dc.Tag = col;
                    dc.ReadOnly = !OptionsBehavior.Editable || OptionsBehavior.ReadOnly || !col.OptionsColumn.AllowEdit || col.OptionsColumn.ReadOnly || (p?.IsReadOnly ?? false);
                    if (col.AppearanceCell.Options.UseFont && col.AppearanceCell.Font != null) dc.DefaultCellStyle.Font = col.AppearanceCell.Font;
                    g.Columns.Add(dc);
                }
                g.AutoSizeColumnsMode = OptionsView.ColumnAutoWidth ? DataGridViewAutoSizeColumnsMode.Fill : DataGridViewAutoSizeColumnsMode.None;
                g.MultiSelect = OptionsSelection.MultiSelect;
                g.ReadOnly = !OptionsBehavior.Editable || OptionsBehavior.ReadOnly;
                g.DataSource = DataSource;
                var sort = SortInfo.FirstOrDefault();
                if (sort != null && List is IBindingList bl && bl.SupportsSorting && props.Find(sort.Column.FieldName, true) is PropertyDescriptor sp)
                    bl.ApplySort(sp, sort.SortOrder == ColumnSortOrder.Descending ? ListSortDirection.Descending : ListSortDirection.Ascending);
                if (List is IBindingList obs) { obs.ListChanged -= OnListChanged; obs.ListChanged += OnListChanged; }
            }
            finally { binding = false; }
            SetFocused(g.CurrentCell?.RowIndex ?? (RowCount > 0 ? 0 : GridControl.InvalidRowHandle));
            RefreshFooter();
        }

        void OnListChanged(object sender, ListChangedEventArgs e) => RefreshFooter();

        void Hook(DataGridView g)
        {
            if (hooked == g) return;
            hooked = g;
            g.CurrentCellChanged += (s, e) => { if (!binding) SetFocused(g.CurrentCell?.RowIndex ?? GridControl.InvalidRowHandle); };
            g.DoubleClick += (s, e) => DoubleClick?.Invoke(this, e);
            g.Click += (s, e) => Click?.Invoke(this, e);
            g.CellFormatting += OnCellFormatting;
            g.CellValueChanged += (s, e) =>
            {
                if (binding || e.RowIndex < 0 || e.ColumnIndex < 0) return;
                var col = g.Columns[e.ColumnIndex].Tag as GridColumn;
                RaiseCellValueChanged(new CellValueChangedEventArgs(e.RowIndex, col, g[e.ColumnIndex, e.RowIndex].Value));
                RefreshFooter();
            };
            g.CurrentCellDirtyStateChanged += (s, e) => { if (g.CurrentCell is DataGridViewCheckBoxCell) g.CommitEdit(DataGridViewDataErrorContexts.Commit); };
            // A value the column refuses is not taken: the edit is cancelled and the cell keeps its value.
            g.DataError += (s, e) => { e.ThrowException = false; g.CancelEdit(); g.Focus(); };
        }

        void OnCellFormatting(object sender, DataGridViewCellFormattingEventArgs e)
        {
            var g = (DataGridView)sender;
            if (e.RowIndex < 0 || e.ColumnIndex < 0) return;
            var col = g.Columns[e.ColumnIndex].Tag as GridColumn;
            if (col != null && col.DisplayFormat.FormatType != FormatType.None && !(e.Value is bool))
            {
                e.Value = col.DisplayFormat.Format(e.Value);
                e.FormattingApplied = true;
            }
            foreach (var rule in FormatRules)
                if (rule.Rule is FormatConditionRuleValue r && rule.Column != null && (rule.ApplyToRow || rule.Column == col) && Matches(r, GetRowCellValue(e.RowIndex, rule.Column)))
                    e.CellStyle.BackColor = r.Appearance.Options.UseBackColor ? r.Appearance.BackColor : Color.FromArgb(255, 200, 200);
            if (RowStyle != null)
            {
                var a = new RowStyleEventArgs(e.RowIndex);
                RowStyle(this, a);
                if (a.Appearance.BackColor != Color.Empty) e.CellStyle.BackColor = a.Appearance.BackColor;
                if (a.Appearance.ForeColor != Color.Empty) e.CellStyle.ForeColor = a.Appearance.ForeColor;
                if (a.Appearance.Font != null) e.CellStyle.Font = a.Appearance.Font;
            }
        }

        static bool Matches(FormatConditionRuleValue r, object value)
        {
            string a = Convert.ToString(value), b = Convert.ToString(r.Value1);
            bool num = decimal.TryParse(a, out var x) & decimal.TryParse(b, out var y);
            int cmp = num ? x.CompareTo(y) : string.Compare(a, b, StringComparison.Ordinal);
            switch (r.Condition)
            {
                case FormatCondition.Equal: return cmp == 0;
                case FormatCondition.NotEqual: return cmp != 0;
                case FormatCondition.Less: return cmp < 0;
                case FormatCondition.Greater: return cmp > 0;
                case FormatCondition.LessOrEqual: return cmp <= 0;
                case FormatCondition.GreaterOrEqual: return cmp >= 0;
                default: return false;
            }
        }

        /// <summary>Footer line with the columns' summaries (sum, count, min, max, average) over all rows.</summary>
        internal string FooterText()
        {
            var parts = new List<string>();
            foreach (var col in Columns.Where(c => c.Visible).OrderBy(c => c.VisibleIndex))
                foreach (var s in col.Summary)
                {
                    var result = Summarize(s, col);
                    if (result == null) continue;
                    var text = string.IsNullOrEmpty(s.DisplayFormat) ? Convert.ToString(result) : string.Format(s.DisplayFormat, result);
                    parts.Add(col.Caption + ": " + text);
                }
            return string.Join("    ", parts);
        }

        internal object Summarize(GridSummaryItem s, GridColumn col)
        {
            var field = string.IsNullOrEmpty(s.FieldName) ? col.FieldName : s.FieldName;
            var values = Enumerable.Range(0, RowCount).Select(i => GetRowCellValue(i, field)).ToList();
            var nums = values.Where(v => v != null && !(v is DBNull)).Select(v => { decimal.TryParse(Convert.ToString(v), out var d); return d; }).ToList();
            switch (s.SummaryType)
            {
                case SummaryItemType.Sum: return nums.Sum();
                case SummaryItemType.Count: return values.Count;
                // Min and Max here compare only decimal parses of the values, so a value that does
                // not parse counts as 0 and dates or strings give wrong results, whereas
                // DevExpress compares the column's own values.
                case SummaryItemType.Min: return nums.Count > 0 ? nums.Min() : 0m;
                case SummaryItemType.Max: return nums.Count > 0 ? nums.Max() : 0m;
                case SummaryItemType.Average: return nums.Count > 0 ? nums.Average() : 0m;
                default: return null;
            }
        }

        void RefreshFooter()
        {
            var gc = GridControl;
            if (gc == null || gc.MainView != this) return;
            gc.Footer.Visible = OptionsView.ShowFooter;
            if (OptionsView.ShowFooter) gc.Footer.Text = FooterText();
        }

        IEnumerable<GridColumn> PrintColumns => Columns.Where(c => c.Visible).OrderBy(c => c.VisibleIndex);

        internal int PrintRows(PrintPageEventArgs e, int first)
        {
            var cols = PrintColumns.ToList();
            var font = new Font(FontFamily.GenericSansSerif, 8);
            var bold = new Font(font, FontStyle.Bold);
            float x0 = e.MarginBounds.Left, y = e.MarginBounds.Top, w = e.MarginBounds.Width / (float)Math.Max(1, cols.Count), h = font.GetHeight(e.Graphics) + 2;
            for (int c = 0; c < cols.Count; c++) e.Graphics.DrawString(cols[c].Caption, bold, Brushes.Black, new RectangleF(x0 + c * w, y, w, h));
            y += h;
            int row = first;
            for (; row < RowCount && y + h <= e.MarginBounds.Bottom; row++, y += h)
                for (int c = 0; c < cols.Count; c++)
                    e.Graphics.DrawString(GetRowCellDisplayText(row, cols[c]), font, Brushes.Black, new RectangleF(x0 + c * w, y, w, h));
            if (row >= RowCount && OptionsPrint.PrintFooter && OptionsView.ShowFooter && y + h <= e.MarginBounds.Bottom)
                e.Graphics.DrawString(FooterText(), bold, Brushes.Black, x0, y);
            e.HasMorePages = row < RowCount;
            return row;
        }

        internal void ExportToExcel(string fileName) => Export.ToExcel(this, PrintColumns.ToList(), fileName);
        internal void ExportToPdf(string fileName) => Export.ToPdf(this, PrintColumns.ToList(), fileName);
    }
}
