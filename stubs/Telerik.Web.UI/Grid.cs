// Stands in for Telerik.Web.UI's RadGrid: a data-bound grid built on System.Web's DataBoundControl and Table.
// It binds DataSource/DataSourceID (or asks NeedDataSource), pages, sorts, groups, raises ItemCreated,
// ItemDataBound, ItemCommand, PageIndexChanged, SortCommand, RowDrop, CustomAggregate, exports to Excel
// (HTML) or CSV, and renders a table of its MasterTableView columns. Rows are rebuilt from view state on
// postback so controls in cells keep their state and raise their events. Like the grid it replaces, every
// row starts with two structural cells, so a column's cells stand at Cells(column.OrderIndex).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Telerik.Web.UI
{
    public enum GridItemType { Item, AlternatingItem, Header, Footer, Pager, GroupHeader, NoRecordsItem }
    public enum GridPagerMode { NextPrevAndNumeric, NumericPages, NextPrev }
    public enum GridPagerPosition { Bottom, Top, TopAndBottom }
    public enum GridSortOrder { None, Ascending, Descending }
    public enum GridItemDropPosition { Above, Below }
    public enum GridAggregateFunction { None, Count, Custom }
    public enum ExportType { Excel, Csv }
    public enum PagerDropDownControlType { RadComboBox, None }

    // ---- columns ----
    public class GridColumn
    {
        internal GridTableView Owner;
        string uniqueName = "";
        public virtual string UniqueName { get => uniqueName; set => uniqueName = value ?? ""; }
        public string HeaderText { get; set; } = "";
        public string HeaderTooltip { get; set; } = "";
        public string FooterText { get; set; } = "";
        string sortExpression = "";
        public string SortExpression { get => sortExpression; set => sortExpression = value ?? ""; }
        public bool Visible { get; set; } = true;
        int orderIndex = -1;
        /// <summary>Index of this column's cell in each row (two structural cells come first).</summary>
        public int OrderIndex { get => orderIndex >= 0 ? orderIndex : (Owner == null ? -1 : Owner.Columns.IndexOf(this) + 2); set => orderIndex = value; }
        [PersistenceMode(PersistenceMode.InnerProperty)] public TableItemStyle HeaderStyle { get; } = new TableItemStyle();
        [PersistenceMode(PersistenceMode.InnerProperty)] public TableItemStyle ItemStyle { get; } = new TableItemStyle();

        /// <summary>Fills a data cell when the row is created (template controls) ...</summary>
        protected internal virtual void InitializeCell(GridTableCell cell, GridItem item) { }
        /// <summary>... and when it is bound to its data item.</summary>
        protected internal virtual void BindCell(GridTableCell cell, GridItem item) { }
        internal virtual string DataFieldName => SortExpression;
    }

    public class GridBoundColumn : GridColumn
    {
        public string DataField { get; set; } = "";
        public string DataFormatString { get; set; } = "";
        public string EmptyDataText { get; set; } = "&nbsp;";
        public GridAggregateFunction Aggregate { get; set; }
        public override string UniqueName { get => base.UniqueName.Length == 0 ? DataField : base.UniqueName; set => base.UniqueName = value; }
        internal override string DataFieldName => string.IsNullOrEmpty(SortExpression) ? DataField : SortExpression;
        protected internal override void BindCell(GridTableCell cell, GridItem item)
        {
            string text = DataHelper.Text(item.DataItem, DataField, string.IsNullOrEmpty(DataFormatString) ? null : DataFormatString);
            // The bound text is always HTML-encoded in this stub. Telerik's GridBoundColumn writes
            // it unencoded unless its HtmlEncode property is set.
            cell.Text = text.Length == 0 ? EmptyDataText : HttpUtility.HtmlEncode(text);
        }
    }

    public class GridTemplateColumn : GridColumn
    {
        [PersistenceMode(PersistenceMode.InnerProperty), TemplateContainer(typeof(GridItem)), Browsable(false)]
        public ITemplate ItemTemplate { get; set; }
        protected internal override void InitializeCell(GridTableCell cell, GridItem item) { ItemTemplate?.InstantiateIn(cell); }
    }

    public class GridColumnCollection : Collection<GridColumn>
    {
        readonly GridTableView owner;
        internal GridColumnCollection(GridTableView owner) { this.owner = owner; }
        protected override void InsertItem(int index, GridColumn item) { item.Owner = owner; base.InsertItem(index, item); }
        protected override void SetItem(int index, GridColumn item) { item.Owner = owner; base.SetItem(index, item); }
        public void AddAt(int index, GridColumn column) => Insert(Math.Min(Math.Max(index, 0), Count), column);
        /// <summary>The column of that unique name (case-insensitive), or Nothing.</summary>
        public GridColumn FindByUniqueName(string uniqueName) => this.FirstOrDefault(c => string.Equals(c.UniqueName, uniqueName, StringComparison.OrdinalIgnoreCase));
        /// <summary>
        /// Here both lookups give null for a name that no column has. In Telerik only
        /// FindByUniqueNameSafe does that; FindByUniqueName throws.
        /// </summary>
        public GridColumn FindByUniqueNameSafe(string uniqueName) => FindByUniqueName(uniqueName);
        internal IEnumerable<GridColumn> Ordered => this.OrderBy(c => c.OrderIndex);
    }

    // ---- items ----
    /// <summary>One row of the grid; its naming container and data item container.</summary>
    public class GridItem : TableRow, INamingContainer, IDataItemContainer
    {
        internal GridItem(GridTableView owner, GridItemType type, int itemIndex) { OwnerTableView = owner; ItemType = type; ItemIndex = itemIndex; }
        internal GridTableView OwnerTableView { get; }
        public GridItemType ItemType { get; }
        public int ItemIndex { get; }
        public object DataItem { get; set; }
        /// <summary>The item's place in the whole data, counting the rows of earlier pages.</summary>
        public int DataSetIndex { get; internal set; }
        public bool Expanded { get => (bool?)ViewState["Expanded"] ?? true; set => ViewState["Expanded"] = value; }
        public virtual bool Selected { get => (bool?)ViewState["Selected"] ?? false; set => ViewState["Selected"] = value; }
        int IDataItemContainer.DataItemIndex => ItemIndex;
        int IDataItemContainer.DisplayIndex => ItemIndex;
        object IDataItemContainer.DataItem => DataItem;
        protected override bool OnBubbleEvent(object source, EventArgs args)
        {
            if (args is CommandEventArgs ce) { RaiseBubbleEvent(this, new GridCommandEventArgs(this, source, ce)); return true; }
            return false;
        }
    }

    public class GridDataItem : GridItem
    {
        internal GridDataItem(GridTableView owner, GridItemType type, int itemIndex) : base(owner, type, itemIndex) { }
        /// <summary>The cell of the column with that unique name.</summary>
        public GridTableCell this[string columnUniqueName]
        {
            // A name that no rendered column has gives null in this stub, whereas Telerik's
            // indexer throws.
            get
            {
                var col = OwnerTableView.RenderColumns.FirstOrDefault(c => string.Equals(c.UniqueName, columnUniqueName, StringComparison.OrdinalIgnoreCase));
                return col == null ? null : Cells.OfType<GridTableCell>().FirstOrDefault(c => c.Column == col);
            }
        }
    }

    public class GridTableCell : TableCell
    {
        protected override HtmlTextWriterTag TagKey => Parent is GridItem i && i.ItemType == GridItemType.Header ? HtmlTextWriterTag.Th : HtmlTextWriterTag.Td;
        public GridColumn Column { get; internal set; }
    }

    public class GridItemCollection : IEnumerable
    {
        internal readonly List<GridItem> List = new List<GridItem>();
        public int Count => List.Count;
        public GridItem this[int index] => List[index];
        public IEnumerator GetEnumerator() => List.GetEnumerator();
    }

    public class GridDataItemCollection : IEnumerable
    {
        internal readonly List<GridDataItem> List = new List<GridDataItem>();
        public int Count => List.Count;
        public GridDataItem this[int index] => List[index];
        public IEnumerator GetEnumerator() => List.GetEnumerator();
    }

    // ---- grouping, sorting, settings ----
    public class GridGroupByField
    {
        public string FieldName { get; set; } = "";
        public string HeaderText { get; set; }
        public string HeaderValueSeparator { get; set; } = ": ";
        public string FormatString { get; set; } = "{0}";
    }

    public class GridGroupByExpression
    {
        public List<GridGroupByField> SelectFields { get; } = new List<GridGroupByField>();
        public List<GridGroupByField> GroupByFields { get; } = new List<GridGroupByField>();
    }

    public class GridSortExpression
    {
        public string FieldName { get; set; } = "";
        public GridSortOrder SortOrder { get; set; } = GridSortOrder.Ascending;
    }

    public class GridSortExpressionCollection : Collection<GridSortExpression>
    {
        public void AddSortExpression(GridSortExpression expression) => Add(expression);
    }

    public class GridPagerStyle
    {
        public GridPagerMode Mode { get; set; } = GridPagerMode.NextPrevAndNumeric;
        public GridPagerPosition Position { get; set; } = GridPagerPosition.Bottom;
        /// <summary>{0} page, {1} page count, {2} first item, {3} last item, {4} page links, {5} item count.</summary>
        public string PagerTextFormat { get; set; } = "{4} Page {0} of {1}, items {2} to {3} of {5}.";
        public bool ShowPagerText { get; set; } = true;
        public PagerDropDownControlType PageSizeControlType { get; set; }
    }

    public class GridScrolling { public bool AllowScroll { get; set; } public bool UseStaticHeaders { get; set; } }
    public class GridClientEvents { public string OnRowSelecting { get; set; } = ""; }
    public class GridClientSettings
    {
        public GridScrolling Scrolling { get; } = new GridScrolling();
        public GridClientEvents ClientEvents { get; } = new GridClientEvents();
    }
    public class GridSortingSettings { public string SortToolTip { get; set; } = ""; }
    public class GridExportSettings
    {
        public string FileName { get; set; } = "RadGridExport";
        public bool OpenInNewWindow { get; set; }
        public bool IgnorePaging { get; set; }
    }

    // ---- event args ----
    public class GridItemEventArgs : EventArgs
    {
        public GridItemEventArgs(GridItem item) { Item = item; }
        public GridItem Item { get; }
    }
    public delegate void GridItemEventHandler(object sender, GridItemEventArgs e);

    public class GridNeedDataSourceEventArgs : EventArgs { }
    public delegate void GridNeedDataSourceEventHandler(object sender, GridNeedDataSourceEventArgs e);

    public class GridCommandEventArgs : CommandEventArgs
    {
        public GridCommandEventArgs(GridItem item, object commandSource, CommandEventArgs args) : base(args) { Item = item; }
        public GridItem Item { get; }
        public bool Canceled { get; set; }
    }
    public delegate void GridCommandEventHandler(object sender, GridCommandEventArgs e);

    public class GridSortCommandEventArgs : GridCommandEventArgs
    {
        public GridSortCommandEventArgs(string expression, GridSortOrder newOrder)
            : base(null, null, new CommandEventArgs("Sort", expression)) { SortExpression = expression; NewSortOrder = newOrder; }
        public string SortExpression { get; }
        public GridSortOrder NewSortOrder { get; }
    }
    public delegate void GridSortCommandEventHandler(object sender, GridSortCommandEventArgs e);

    public class GridPageChangedEventArgs : GridCommandEventArgs
    {
        public GridPageChangedEventArgs(int newPageIndex) : base(null, null, new CommandEventArgs("Page", newPageIndex)) { NewPageIndex = newPageIndex; }
        public int NewPageIndex { get; }
    }
    public delegate void GridPageChangedEventHandler(object sender, GridPageChangedEventArgs e);

    public class GridDragDropEventArgs : EventArgs
    {
        public IList<GridDataItem> DraggedItems { get; internal set; }
        public GridDataItem DestDataItem { get; internal set; }
        public GridItemDropPosition DropPosition { get; internal set; }
    }
    public delegate void GridDragDropEventHandler(object sender, GridDragDropEventArgs e);

    public class GridCustomAggregateEventArgs : EventArgs
    {
        internal GridCustomAggregateEventArgs(GridColumn column) { Column = column; }
        public GridColumn Column { get; }
        public object Result { get; set; }
    }
    public delegate void GridCustomAggregateEventHandler(object sender, GridCustomAggregateEventArgs e);

    public class GridExportingArgs : EventArgs
    {
        internal GridExportingArgs(ExportType type, string output) { ExportType = type; ExportOutput = output; }
        public ExportType ExportType { get; }
        public string ExportOutput { get; set; }
    }
    public delegate void OnGridExportingEventHandler(object source, GridExportingArgs e);

    public class ExportCellFormattingEventArgs : EventArgs
    {
        internal ExportCellFormattingEventArgs(GridTableCell cell, GridColumn column) { Cell = cell; FormattedColumn = column; }
        public GridTableCell Cell { get; }
        public GridColumn FormattedColumn { get; }
    }
    public delegate void OnExportCellFormattingEventHandler(object sender, ExportCellFormattingEventArgs e);

    // ---- the table view ----
    /// <summary>The grid's table: its columns, its rows and the settings of the master table.</summary>
    [ParseChildren(true), PersistChildren(false)]
    public class GridTableView : Table
    {
        internal RadGrid Grid;
        public GridTableView() { Columns = new GridColumnCollection(this); }
        internal GridTableView(RadGrid grid) : this() { Grid = grid; }

        [PersistenceMode(PersistenceMode.InnerProperty)] public GridColumnCollection Columns { get; }
        public GridDataItemCollection Items { get; } = new GridDataItemCollection();
        public List<GridGroupByExpression> GroupByExpressions { get; } = new List<GridGroupByExpression>();
        public GridSortExpressionCollection SortExpressions { get; } = new GridSortExpressionCollection();
        public string NoMasterRecordsText { get => (string)ViewState["NoRec"] ?? "No records to display."; set => ViewState["NoRec"] = value; }
        public bool GroupsDefaultExpanded { get => (bool?)ViewState["GDE"] ?? true; set => ViewState["GDE"] = value; }
        public bool AllowNaturalSort { get => (bool?)ViewState["ANS"] ?? true; set => ViewState["ANS"] = value; }
        public object DataSource { get => Grid.DataSource; set => Grid.DataSource = value; }
        public string DataSourceID { get => Grid.DataSourceID; set => Grid.DataSourceID = value; }
        public int CurrentPageIndex { get => Grid.CurrentPageIndex; set => Grid.CurrentPageIndex = value; }
        public int VirtualItemCount { get => Grid.VirtualItemCount; set => Grid.VirtualItemCount = value; }

        internal readonly List<GridBoundColumn> AutoColumns = new List<GridBoundColumn>();
        /// <summary>The declared columns in their order, then those generated from the data's fields.</summary>
        internal List<GridColumn> RenderColumns => Columns.Ordered.Concat(AutoColumns).ToList();
        internal void SetAutoColumns(IEnumerable<string> fields)
        {
            AutoColumns.Clear();
            foreach (var f in fields.Where(f => Columns.FindByUniqueName(f) == null))
                AutoColumns.Add(new GridBoundColumn { Owner = this, DataField = f, HeaderText = f, OrderIndex = Columns.Count + AutoColumns.Count + 2 });
            Grid.ViewStateAuto = string.Join("\u0001", AutoColumns.Select(c => c.DataField));
        }

        public GridItem[] GetItems(params GridItemType[] types) => Rows.OfType<GridItem>().Where(i => types.Contains(i.ItemType)).ToArray();

        public void ExportToExcel() => Grid.pendingExport = ExportType.Excel;
        public void ExportToCSV() => Grid.pendingExport = ExportType.Csv;
    }

    // ---- the grid ----
    [ParseChildren(true), PersistChildren(false)]
    public class RadGrid : DataBoundControl, INamingContainer, IPostBackEventHandler, IPostBackDataHandler
    {
        static readonly object EvCreated = new object(), EvBound = new object(), EvCommand = new object(), EvNeed = new object(),
            EvSort = new object(), EvPage = new object(), EvDrop = new object(), EvAggregate = new object(), EvExporting = new object(), EvCellFormat = new object();
        readonly GridTableView master;
        internal ExportType? pendingExport;
        bool boundThisRequest, rebuilt;

        public RadGrid() { master = new GridTableView(this); }

        [PersistenceMode(PersistenceMode.InnerProperty)] public GridTableView MasterTableView => master;
        public GridColumnCollection Columns => master.Columns;
        public GridDataItemCollection Items => master.Items;
        public GridItemCollection SelectedItems
        {
            get { var c = new GridItemCollection(); c.List.AddRange(master.Items.List.Where(i => i.Selected)); return c; }
        }
        [PersistenceMode(PersistenceMode.InnerProperty)] public GridPagerStyle PagerStyle { get; } = new GridPagerStyle();
        [PersistenceMode(PersistenceMode.InnerProperty)] public GridClientSettings ClientSettings { get; } = new GridClientSettings();
        [PersistenceMode(PersistenceMode.InnerProperty)] public GridSortingSettings SortingSettings { get; } = new GridSortingSettings();
        [PersistenceMode(PersistenceMode.InnerProperty)] public GridExportSettings ExportSettings { get; } = new GridExportSettings();
        public CultureInfo Culture { get; set; } = CultureInfo.CurrentCulture;

        public bool AllowPaging { get => (bool?)ViewState["AllowPaging"] ?? false; set => ViewState["AllowPaging"] = value; }
        public bool AllowCustomPaging { get => (bool?)ViewState["AllowCustomPaging"] ?? false; set => ViewState["AllowCustomPaging"] = value; }
        public bool AllowMultiRowSelection { get => (bool?)ViewState["AllowMulti"] ?? false; set => ViewState["AllowMulti"] = value; }
        public bool AutoGenerateColumns { get => (bool?)ViewState["AutoGen"] ?? true; set => ViewState["AutoGen"] = value; }
        /// <summary>Headers sort on click; unless set, where SortCommand is handled.</summary>
        public bool AllowSorting { get => (bool?)ViewState["AllowSorting"] ?? Events[EvSort] != null; set => ViewState["AllowSorting"] = value; }
        internal string ViewStateAuto { get => (string)ViewState["AutoCols"]; set => ViewState["AutoCols"] = value; }
        public bool ShowFooter { get => (bool?)ViewState["ShowFooter"] ?? false; set => ViewState["ShowFooter"] = value; }
        public int PageSize { get => (int?)ViewState["PageSize"] ?? 10; set => ViewState["PageSize"] = value; }
        public int CurrentPageIndex { get => (int?)ViewState["Page"] ?? 0; set => ViewState["Page"] = value; }
        public int VirtualItemCount { get => (int?)ViewState["Virtual"] ?? 0; set => ViewState["Virtual"] = value; }
        public int PageCount => (int?)ViewState["PageCount"] ?? 1;
        int TotalCount { get => (int?)ViewState["Total"] ?? 0; set => ViewState["Total"] = value; }

        public event GridItemEventHandler ItemCreated { add => Events.AddHandler(EvCreated, value); remove => Events.RemoveHandler(EvCreated, value); }
        public event GridItemEventHandler ItemDataBound { add => Events.AddHandler(EvBound, value); remove => Events.RemoveHandler(EvBound, value); }
        public event GridCommandEventHandler ItemCommand { add => Events.AddHandler(EvCommand, value); remove => Events.RemoveHandler(EvCommand, value); }
        public event GridNeedDataSourceEventHandler NeedDataSource { add => Events.AddHandler(EvNeed, value); remove => Events.RemoveHandler(EvNeed, value); }
        public event GridSortCommandEventHandler SortCommand { add => Events.AddHandler(EvSort, value); remove => Events.RemoveHandler(EvSort, value); }
        public event GridPageChangedEventHandler PageIndexChanged { add => Events.AddHandler(EvPage, value); remove => Events.RemoveHandler(EvPage, value); }
        public event GridDragDropEventHandler RowDrop { add => Events.AddHandler(EvDrop, value); remove => Events.RemoveHandler(EvDrop, value); }
        public event GridCustomAggregateEventHandler CustomAggregate { add => Events.AddHandler(EvAggregate, value); remove => Events.RemoveHandler(EvAggregate, value); }
        public event OnGridExportingEventHandler GridExporting { add => Events.AddHandler(EvExporting, value); remove => Events.RemoveHandler(EvExporting, value); }
        public event OnExportCellFormattingEventHandler ExportCellFormatting { add => Events.AddHandler(EvCellFormat, value); remove => Events.RemoveHandler(EvCellFormat, value); }

        T Handler<T>(object key) where T : Delegate => Events[key] as T;

        /// <summary>Asks NeedDataSource for the data again and binds it.</summary>
        public void Rebind()
        {
            Handler<GridNeedDataSourceEventHandler>(EvNeed)?.Invoke(this, new GridNeedDataSourceEventArgs());
            DataBind();
        }

        protected override HtmlTextWriterTag TagKey => HtmlTextWriterTag.Div;

        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);
            Page?.RegisterRequiresPostBack(this);
        }

        protected override void CreateChildControls()
        {
            Controls.Clear();
            Controls.Add(master);
            // On postback the rows come back in the same shape as they were sent.
            if (ViewState["Layout"] is string layout && !boundThisRequest)
            {
                if (AutoGenerateColumns && !string.IsNullOrEmpty(ViewStateAuto)) master.SetAutoColumns(ViewStateAuto.Split('\u0001'));
                BuildRows(null, layout);
                rebuilt = true;
            }
        }

        // Rows made before the saved layout was known are made again from it; the columns get back the headings and
        // visibility the page gave them, the table its text for no rows (a page sets them on its first load only).
        protected override void LoadViewState(object savedState)
        {
            base.LoadViewState(savedState);
            if (ViewState["Layout"] != null && master.Rows.Count == 0) ChildControlsCreated = false;
            if (ViewState["Cols"] is string[] cols)
                for (int i = 0; i < Math.Min(cols.Length, Columns.Count); i++) { Columns[i].Visible = cols[i][0] == '1'; Columns[i].HeaderText = cols[i].Substring(1); }
            if (ViewState["NoRecText"] is string none) master.NoMasterRecordsText = none;
        }

        protected override object SaveViewState()
        {
            ViewState["Cols"] = Columns.Cast<GridColumn>().Select(c => (c.Visible ? "1" : "0") + c.HeaderText).ToArray();
            ViewState["NoRecText"] = master.NoMasterRecordsText;
            return base.SaveViewState();
        }

        protected override void PerformDataBinding(IEnumerable data)
        {
            base.PerformDataBinding(data);
            boundThisRequest = true;
            var rows = (data ?? new object[0]).Cast<object>().ToList();
            if (master.SortExpressions.Count > 0)
            {
                IOrderedEnumerable<object> sorted = null;
                foreach (var s in master.SortExpressions.Where(s => s.SortOrder != GridSortOrder.None))
                {
                    Func<object, object> key = r => { var v = DataHelper.Eval(r, s.FieldName); return v == DBNull.Value ? null : v; };
                    sorted = sorted == null
                        ? (s.SortOrder == GridSortOrder.Ascending ? rows.OrderBy(key, Comparer<object>.Default) : rows.OrderByDescending(key, Comparer<object>.Default))
                        : (s.SortOrder == GridSortOrder.Ascending ? sorted.ThenBy(key, Comparer<object>.Default) : sorted.ThenByDescending(key, Comparer<object>.Default));
                }
                if (sorted != null) rows = sorted.ToList();
            }
            bool paging = AllowPaging && !(pendingExport.HasValue && ExportSettings.IgnorePaging);
            int total = AllowCustomPaging ? Math.Max(VirtualItemCount, rows.Count) : rows.Count;
            int pageCount = paging ? Math.Max(1, (total + PageSize - 1) / PageSize) : 1;
            if (CurrentPageIndex >= pageCount) CurrentPageIndex = pageCount - 1;
            if (paging && !AllowCustomPaging) rows = rows.Skip(CurrentPageIndex * PageSize).Take(PageSize).ToList();
            master.AutoColumns.Clear();
            if (AutoGenerateColumns) master.SetAutoColumns(Fields(data, rows));
            TotalCount = total;
            ViewState["PageCount"] = pageCount;
            ChildControlsCreated = true;
            Controls.Clear();
            Controls.Add(master);
            ViewState["Layout"] = BuildRows(rows, null);
        }

        // The field names of the data: a view's columns, else the first row's public properties.
        static IEnumerable<string> Fields(IEnumerable data, List<object> rows)
        {
            if (data is DataView dv) return dv.Table.Columns.Cast<DataColumn>().Select(c => c.ColumnName);
            if (rows.Count == 0) return new string[0];
            if (rows[0] is DataRowView rv) return rv.Row.Table.Columns.Cast<DataColumn>().Select(c => c.ColumnName);
            return TypeDescriptor.GetProperties(rows[0]).Cast<PropertyDescriptor>().Where(p => p.PropertyType.IsPrimitive || p.PropertyType == typeof(string) || p.PropertyType == typeof(DateTime) || p.PropertyType == typeof(decimal)).Select(p => p.Name);
        }

        // Builds the rows, from data (binding) or from the saved layout (postback). Returns the layout.
        string BuildRows(List<object> data, string layout)
        {
            master.Rows.Clear();
            master.Items.List.Clear();
            var sb = new StringBuilder();
            var groups = master.GroupByExpressions.SelectMany(g => g.GroupByFields).ToList();
            var selects = master.GroupByExpressions.SelectMany(g => g.SelectFields).ToList();
            int dataIndex = 0;
            void Add(GridItem item, char code, object dataItem)
            {
                item.DataItem = dataItem;
                item.DataSetIndex = item.ItemIndex < 0 ? -1 : item.ItemIndex + (AllowPaging && !AllowCustomPaging ? CurrentPageIndex * PageSize : 0);
                if (item.ItemType != GridItemType.GroupHeader && item.ItemType != GridItemType.Pager && item.ItemType != GridItemType.NoRecordsItem) CreateCells(item);
                OnItemCreated(item);
                master.Rows.Add(item);
                sb.Append(code);
                if (item is GridDataItem di) master.Items.List.Add(di);
                if (data != null)
                {
                    if (dataItem != null) foreach (var cell in item.Cells.OfType<GridTableCell>()) cell.Column?.BindCell(cell, item);
                    if (item.ItemType == GridItemType.Footer) FillFooter(item);
                    if (dataItem != null) item.DataBind();
                    OnItemDataBound(item);
                }
            }
            GridItem Make(char code) =>
                code == 'I' ? new GridDataItem(master, GridItemType.Item, dataIndex++) :
                code == 'A' ? new GridDataItem(master, GridItemType.AlternatingItem, dataIndex++) :
                new GridItem(master, code == 'H' ? GridItemType.Header : code == 'F' ? GridItemType.Footer : code == 'P' ? GridItemType.Pager :
                    code == 'G' ? GridItemType.GroupHeader : GridItemType.NoRecordsItem, -1);
            if (layout != null)
            {
                foreach (char code in layout) Add(Make(code), code, null);
                return layout;
            }
            bool pagerTop = AllowPaging && PagerStyle.Position != GridPagerPosition.Bottom, pagerBottom = AllowPaging && PagerStyle.Position != GridPagerPosition.Top;
            if (pagerTop) Add(Make('P'), 'P', null);
            Add(Make('H'), 'H', null);
            string lastGroup = null;
            if (data.Count == 0) Add(Make('N'), 'N', null);
            foreach (var row in data)
            {
                if (groups.Count > 0)
                {
                    string key = string.Join("\u0001", groups.Select(g => DataHelper.Text(row, g.FieldName)));
                    // A new header starts whenever the key differs from the previous row's key,
                    // and nothing here sorts the rows by the group fields first. Unsorted data can
                    // therefore show the same group more than once. Telerik's grid orders the rows
                    // by their group fields.
                    if (key != lastGroup)
                    {
                        lastGroup = key;
                        var header = Make('G');
                        header.Expanded = master.GroupsDefaultExpanded;
                        header.Cells.Add(new TableCell());
                        header.Cells.Add(new TableCell
                        {
                            ColumnSpan = Math.Max(1, master.RenderColumns.Count),
                            Text = string.Join("; ", (selects.Count > 0 ? selects : groups).Select(f =>
                                (f.HeaderText ?? f.FieldName) + f.HeaderValueSeparator + string.Format(f.FormatString ?? "{0}", DataHelper.Eval(row, f.FieldName))))
                        });
                        Add(header, 'G', null);
                    }
                }
                char code = dataIndex % 2 == 0 ? 'I' : 'A';
                Add(Make(code), code, row);
            }
            if (ShowFooter) Add(Make('F'), 'F', null);
            if (pagerBottom) Add(Make('P'), 'P', null);
            return sb.ToString();
        }

        void CreateCells(GridItem item)
        {
            item.Cells.Add(new TableCell { Visible = false });
            item.Cells.Add(new TableCell { Visible = false });
            foreach (var col in master.RenderColumns)
            {
                var cell = new GridTableCell { Column = col, Visible = col.Visible };
                switch (item.ItemType)
                {
                    case GridItemType.Header:
                        cell.ApplyStyle(col.HeaderStyle);
                        cell.Text = col.HeaderText;
                        if (col.HeaderTooltip.Length > 0) cell.ToolTip = col.HeaderTooltip;
                        break;
                    case GridItemType.Footer:
                        cell.Text = col.FooterText;
                        break;
                    default:
                        cell.ApplyStyle(col.ItemStyle);
                        col.InitializeCell(cell, item);
                        break;
                }
                item.Cells.Add(cell);
            }
        }

        void FillFooter(GridItem footer)
        {
            foreach (var cell in footer.Cells.OfType<GridTableCell>())
            {
                if (!(cell.Column is GridBoundColumn col) || col.Aggregate == GridAggregateFunction.None) continue;
                object result;
                if (col.Aggregate == GridAggregateFunction.Custom)
                {
                    var args = new GridCustomAggregateEventArgs(col);
                    Handler<GridCustomAggregateEventHandler>(EvAggregate)?.Invoke(this, args);
                    result = args.Result;
                }
                else result = master.Items.Count;
                cell.Text = col.FooterText + Convert.ToString(result, Culture);
            }
        }

        protected virtual void OnItemCreated(GridItem item) => Handler<GridItemEventHandler>(EvCreated)?.Invoke(this, new GridItemEventArgs(item));
        protected virtual void OnItemDataBound(GridItem item) => Handler<GridItemEventHandler>(EvBound)?.Invoke(this, new GridItemEventArgs(item));

        protected override bool OnBubbleEvent(object source, EventArgs args)
        {
            // Only ItemCommand is raised, and Canceled is not read afterwards. Telerik's grid also
            // carries out its built-in commands, such as Edit, Update, Delete or RebindGrid, after
            // ItemCommand; this stub carries out none of them.
            if (args is GridCommandEventArgs ge) { Handler<GridCommandEventHandler>(EvCommand)?.Invoke(this, ge); return true; }
            return false;
        }

        // Postback arguments from the pager, the sortable headers and dragged rows.
        public void RaisePostBackEvent(string eventArgument)
        {
            var parts = (eventArgument ?? "").Split('$');
            bool needSource = Events[EvNeed] != null;
            switch (parts[0])
            {
                case "Page":
                    int page = parts[1] == "Next" ? CurrentPageIndex + 1 : parts[1] == "Prev" ? CurrentPageIndex - 1 : int.Parse(parts[1]);
                    page = Math.Max(0, Math.Min(page, PageCount - 1));
                    var pe = new GridPageChangedEventArgs(page);
                    CurrentPageIndex = page;
                    boundThisRequest = false;
                    Handler<GridPageChangedEventHandler>(EvPage)?.Invoke(this, pe);
                    if (!pe.Canceled && needSource && !boundThisRequest) Rebind();
                    break;
                case "Sort":
                    var current = master.SortExpressions.FirstOrDefault(s => s.FieldName == parts[1]);
                    var old = current?.SortOrder ?? GridSortOrder.None;
                    var next = old == GridSortOrder.None ? GridSortOrder.Ascending : old == GridSortOrder.Ascending ? GridSortOrder.Descending
                        : master.AllowNaturalSort ? GridSortOrder.None : GridSortOrder.Ascending;
                    var se = new GridSortCommandEventArgs(parts[1], next);
                    boundThisRequest = false;
                    Handler<GridSortCommandEventHandler>(EvSort)?.Invoke(this, se);
                    if (se.Canceled) break;
                    master.SortExpressions.Clear();
                    if (next != GridSortOrder.None) master.SortExpressions.Add(new GridSortExpression { FieldName = parts[1], SortOrder = next });
                    if (needSource && !boundThisRequest) Rebind();
                    break;
                case "RowDrop":
                    var items = master.Items.List;
                    int dest = int.Parse(parts[2]);
                    var de = new GridDragDropEventArgs
                    {
                        DraggedItems = parts[1].Split(',').Select(int.Parse).Where(i => i < items.Count).Select(i => items[i]).ToList(),
                        DestDataItem = dest >= 0 && dest < items.Count ? items[dest] : null,
                        DropPosition = parts.Length > 3 && parts[3] == "Below" ? GridItemDropPosition.Below : GridItemDropPosition.Above
                    };
                    Handler<GridDragDropEventHandler>(EvDrop)?.Invoke(this, de);
                    break;
            }
        }

        // The selected rows come back in a hidden field, as row indexes.
        public bool LoadPostData(string postDataKey, System.Collections.Specialized.NameValueCollection postCollection)
        {
            EnsureChildControls();
            string sel = postCollection[UniqueID + "$sel"];
            if (sel == null) return false;
            var set = new HashSet<string>(sel.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries));
            foreach (var i in master.Items.List) i.Selected = set.Contains(i.ItemIndex.ToString());
            return false;
        }
        public void RaisePostDataChangedEvent() { }

        protected override void OnPreRender(EventArgs e)
        {
            // Telerik's grid asks for its data itself when it has none yet.
            if (!boundThisRequest && !rebuilt && Events[EvNeed] != null) Rebind();
            base.OnPreRender(e);
            if (pendingExport.HasValue) Export(pendingExport.Value);
            if (Page != null && Events[EvDrop] != null)
                Page.ClientScript.RegisterClientScriptBlock(typeof(RadGrid), "drop",
                    "function RadGridDrop(e,id){var s=e.dataTransfer.getData('text');var t=e.target.closest('tr[data-i]');if(s!==''&&t){e.preventDefault();__doPostBack(id,'RowDrop$'+s+'$'+t.getAttribute('data-i')+'$Above');}}", true);
            Page?.ClientScript.GetPostBackEventReference(this, "");
        }

        void Export(ExportType type)
        {
            if (ExportSettings.IgnorePaging && AllowPaging) { if (Events[EvNeed] != null) Rebind(); else if (DataSource != null) DataBind(); }
            var cols = master.RenderColumns.Where(c => c.Visible).ToList();
            var sb = new StringBuilder();
            string Csv(string s) => "\"" + HttpUtility.HtmlDecode(s ?? "").Replace("&nbsp;", "").Replace("\"", "\"\"") + "\"";
            if (type == ExportType.Excel) sb.Append("<html><head><meta http-equiv=\"Content-Type\" content=\"text/html; charset=utf-8\"></head><body><table border=\"1\"><tr>");
            sb.Append(type == ExportType.Excel ? string.Concat(cols.Select(c => "<th>" + c.HeaderText + "</th>")) + "</tr>"
                                               : string.Join(",", cols.Select(c => Csv(c.HeaderText))) + "\r\n");
            foreach (var item in master.Items.List)
            {
                var cells = new List<GridTableCell>();
                foreach (var col in cols)
                {
                    var src = item.Cells.OfType<GridTableCell>().First(c => c.Column == col);
                    var cell = new GridTableCell { Column = col, Text = src.HasControls() ? RenderInner(src) : src.Text };
                    Handler<OnExportCellFormattingEventHandler>(EvCellFormat)?.Invoke(this, new ExportCellFormattingEventArgs(cell, col));
                    cells.Add(cell);
                }
                if (type == ExportType.Excel)
                {
                    sb.Append("<tr>");
                    foreach (var c in cells) { var w = new StringWriter(); c.RenderControl(new HtmlTextWriter(w)); sb.Append(w); }
                    sb.Append("</tr>");
                }
                else sb.Append(string.Join(",", cells.Select(c => Csv(c.Text)))).Append("\r\n");
            }
            if (type == ExportType.Excel) sb.Append("</table></body></html>");
            var args = new GridExportingArgs(type, sb.ToString());
            Handler<OnGridExportingEventHandler>(EvExporting)?.Invoke(this, args);
            var response = Context.Response;
            response.Clear();
            response.ContentType = type == ExportType.Excel ? "application/vnd.ms-excel" : "text/csv";
            response.AddHeader("content-disposition", (ExportSettings.OpenInNewWindow ? "attachment" : "inline") + "; filename=" + ExportSettings.FileName + (type == ExportType.Excel ? ".xls" : ".csv"));
            response.Write(args.ExportOutput);
            response.End();
        }

        static string RenderInner(Control c)
        {
            var w = new StringWriter();
            foreach (Control child in c.Controls) child.RenderControl(new HtmlTextWriter(w));
            return w.ToString();
        }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            base.AddAttributesToRender(writer);
            writer.AddAttribute(HtmlTextWriterAttribute.Class, ("RadGrid " + CssClass).Trim());
        }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            // Data rows are always click-selectable here, and draggable whenever RowDrop is
            // handled. Telerik's grid selects rows on click only when
            // ClientSettings.Selecting.AllowRowSelect is set, and drags them only when
            // ClientSettings.AllowRowsDragDrop is set. Sorting here also turns on by itself once
            // SortCommand is handled, whereas Telerik's AllowSorting defaults to false.
            bool sortable = AllowSorting, selectable = true, draggable = Events[EvDrop] != null;
            master.CssClass = "rgMasterTable";
            foreach (GridItem item in master.Rows)
            {
                switch (item.ItemType)
                {
                    case GridItemType.Header:
                        item.TableSection = TableRowSection.TableHeader;
                        if (sortable)
                            foreach (var cell in item.Cells.OfType<GridTableCell>().Where(c => c.Column.DataFieldName.Length > 0 && !c.HasControls()))
                            {
                                var sort = master.SortExpressions.FirstOrDefault(s => s.FieldName == cell.Column.DataFieldName);
                                cell.Text = $"<a href=\"{Page?.ClientScript.GetPostBackClientHyperlink(this, "Sort$" + cell.Column.DataFieldName)}\" title=\"{HttpUtility.HtmlAttributeEncode(SortingSettings.SortToolTip)}\">{cell.Column.HeaderText}</a>"
                                    + (sort == null ? "" : sort.SortOrder == GridSortOrder.Ascending ? " &#9650;" : " &#9660;");
                            }
                        break;
                    case GridItemType.Pager:
                        item.Cells.Clear();
                        item.Cells.Add(new TableCell { ColumnSpan = Math.Max(1, master.RenderColumns.Count(c => c.Visible)), Text = PagerHtml(), CssClass = "rgPager" });
                        break;
                    case GridItemType.NoRecordsItem:
                        item.Cells.Clear();
                        item.Cells.Add(new TableCell { ColumnSpan = Math.Max(1, master.RenderColumns.Count(c => c.Visible)), Text = master.NoMasterRecordsText });
                        break;
                    case GridItemType.GroupHeader:
                        item.CssClass = "rgGroupHeader";
                        item.Cells[0].Visible = false;
                        break;
                    case GridItemType.Item:
                    case GridItemType.AlternatingItem:
                        item.CssClass = ((item.ItemType == GridItemType.Item ? "rgRow" : "rgAltRow") + (item.Selected ? " rgSelectedRow" : "")).Trim();
                        item.Attributes["data-i"] = item.ItemIndex.ToString();
                        if (selectable)
                        {
                            // The page's own click script (ItemCreated) runs first, then the selection.
                            string select = $"RadGridSelect(this,'{ClientID}_sel',{(AllowMultiRowSelection ? "true" : "false")})", own = item.Attributes["onclick"] ?? "";
                            if (!own.EndsWith(select)) item.Attributes["onclick"] = own.Length == 0 ? select : own.TrimEnd(';') + ";" + select;
                        }
                        if (draggable)
                        {
                            item.Attributes["draggable"] = "true";
                            item.Attributes["ondragstart"] = $"event.dataTransfer.setData('text','{item.ItemIndex}')";
                            item.Attributes["ondragover"] = "event.preventDefault()";
                            item.Attributes["ondrop"] = $"RadGridDrop(event,'{UniqueID}')";
                        }
                        break;
                }
            }
            // Rows of a collapsed group are not shown.
            bool hidden = false;
            foreach (GridItem item in master.Rows)
            {
                if (item.ItemType == GridItemType.GroupHeader) hidden = !item.Expanded;
                else if (item is GridDataItem) { if (hidden) item.Style["display"] = "none"; else item.Style.Remove("display"); }
            }
            master.RenderControl(writer);
            writer.Write($"<input type=\"hidden\" id=\"{ClientID}_sel\" name=\"{UniqueID}$sel\" value=\"{string.Join(",", master.Items.List.Where(i => i.Selected).Select(i => i.ItemIndex))}\" />");
            writer.Write("<script type=\"text/javascript\">if(!window.RadGridSelect){window.RadGridSelect=function(r,f,m){var h=document.getElementById(f);var i=r.getAttribute('data-i');" +
                "var s=h.value===''?[]:h.value.split(',');var k=s.indexOf(i);if(k>=0){s.splice(k,1);r.className=r.className.replace(' rgSelectedRow','');}" +
                "else{if(!m){s=[];var o=r.parentNode.querySelectorAll('.rgSelectedRow');for(var j=0;j<o.length;j++)o[j].className=o[j].className.replace(' rgSelectedRow','');}" +
                "s.push(i);r.className+=' rgSelectedRow';}h.value=s.join(',');};}</script>");
        }

        string PagerHtml()
        {
            int count = PageCount, page = CurrentPageIndex, total = TotalCount;
            string Link(string arg, string text) => $"<a href=\"{Page?.ClientScript.GetPostBackClientHyperlink(this, "Page$" + arg)}\">{text}</a>";
            var links = new StringBuilder();
            if (PagerStyle.Mode != GridPagerMode.NumericPages && page > 0) links.Append(Link("Prev", "&lt;")).Append(' ');
            if (PagerStyle.Mode != GridPagerMode.NextPrev)
                for (int i = 0; i < count; i++) links.Append(i == page ? $"<span class=\"rgCurrentPage\">{i + 1}</span>" : Link(i.ToString(), (i + 1).ToString())).Append(' ');
            if (PagerStyle.Mode != GridPagerMode.NumericPages && page < count - 1) links.Append(Link("Next", "&gt;"));
            if (!PagerStyle.ShowPagerText) return links.ToString();
            int first = total == 0 ? 0 : page * PageSize + 1, last = Math.Min(total, (page + 1) * PageSize);
            try { return string.Format(PagerStyle.PagerTextFormat, page + 1, count, first, last, links, total); }
            catch (FormatException) { return links.ToString(); }
        }
    }
}
