' Renders an editable grid of rows that belong to the nearest enclosing IFormsModel, identified by
' that form's GUID. OnInit builds template columns from FormId and the deserialized DisplayFields,
' decides whether the grid is read-only, and subscribes to Page.Load and Page.LoadComplete.
' EnsureLoadComplete then loads the DataTable once and copies posted control values into its rows.
' Insert and delete commands change Data, and OnPreRender applies any pending delete and rebinds.
' When editable, the parent form's OnBeforeSave and OnSaving events run ValidateGrid and then
' Save, and Save sends the whole table to ApplyChanges. Data travels in view state between
' postbacks, so unsaved added, modified and deleted rows survive until the save.
Imports DrataVia.SelbeRa.Toolbox.Entity
Imports Telerik.Web.UI
Imports System.Collections.Generic
Imports DrataVia.SelbeRa.Management
Imports DrataVia.SelbeRa.Structs
Imports DrataVia.Monitoring
Imports DrataVia.Library
Imports DrataVia.Objects
Imports System.Data
Imports System.Data.OleDb
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports DrataVia.DataAccess
Imports System.Xml.Linq

<System.Web.UI.ToolboxData("<{0}:FormGrid runat=""server"" />")>
Public Class FormGrid
    Inherits DataGrid
    Implements IObserver
    Implements DrataVia.SelbeRa.Management.FormGrid.IFormGrid

#Region "State Management"
    ''' <summary>
    ''' The whole Data table is stored next to the base view state, so row states (Added, Modified,
    ''' Deleted) persist across postbacks until the parent form saves.
    ''' </summary>
    Protected Overrides Function SaveViewState() As Object
        Return New FormGridState() With {.BaseState = MyBase.SaveViewState(), .Data = Data}
    End Function

    ''' <summary>
    ''' When savedState is not a FormGridState, myState is Nothing, so both the state handed to the
    ''' base class and Data end up Nothing.
    ''' </summary>
    Protected Overrides Sub LoadViewState(savedState As Object)
        Dim baseState = savedState
        Dim myState = TryCast(savedState, FormGridState)

        baseState = myState?.BaseState
        Data = myState?.Data

        MyBase.LoadViewState(baseState)
    End Sub
    ''' <summary>
    ''' Must be serializable because the instance, including its DataTable, is written into the
    ''' page's view state.
    ''' </summary>
    <Serializable()> _
    Private Class FormGridState
        Public Property BaseState As Object
        Public Property Data As DataTable
    End Class

#End Region
#Region "Template Classes"
    ''' <summary>
    ''' Edit template for one column: every field passed in creates its own controls in the cell, in
    ''' read-only mode when the grid is read-only. The first visible column also receives the hidden
    ''' fields, so their values post back with the row.
    ''' </summary>
    Private Class FormsEditTemplate
        Implements ITemplate

        Private ReadOnly Property Fields As DrataVia.SelbeRa.Management.FormGrid.IFormField()
        Private ReadOnly Property Parent As DrataVia.SelbeRa.Management.FormGrid.IFormGrid
        Private ReadOnly Property Grid As FormGrid
        Public Sub New(parent As DrataVia.SelbeRa.Management.FormGrid.IFormGrid, grd As FormGrid, ParamArray fields As DrataVia.SelbeRa.Management.FormGrid.IFormField())
            Me.Fields = fields
            Me.Grid = grd
            Me.Parent = parent
        End Sub
        Public Sub InstantiateIn(container As System.Web.UI.Control) Implements System.Web.UI.ITemplate.InstantiateIn
            For Each fld In Me.Fields
                fld.CreateControl(container, Me.Grid.IsReadOnly, Me.Parent)
            Next
        End Sub
    End Class
    ''' <summary>
    ''' Status template for the first column, rendered only when the grid is editable. The footer
    ''' gets an "insert" link and a hidden "update" link. Each row gets the "rowState" label, which
    ''' ItemDataBound fills, and a hidden link.
    ''' </summary>
    Private Class FormsChangedStatusTemplate
        Implements ITemplate

        Private ReadOnly Property Footer As Boolean
        Private ReadOnly Property Grid As FormGrid
        Public Sub New(footer As Boolean, grd As FormGrid)
            Me.Footer = footer
            Me.Grid = grd
        End Sub
        Public Sub InstantiateIn(container As System.Web.UI.Control) Implements System.Web.UI.ITemplate.InstantiateIn
            If Not Me.Grid.IsReadOnly Then
                Dim changed As Control
                Dim linkButton As LinkButton

                If Me.Footer Then
                    changed = New LinkButton() _
                        With {.CssClass = "frm-grid-insert", .CommandName = "insert", .Text = SelbeRa.Management.MngGlossary.GetText("insert"), .CausesValidation = False}
                    ' RegisterPostBackControl makes the link cause a full page postback instead of
                    ' an asynchronous one, which fields flagged RequiresFullPostback need.
                    If Me.Grid.RequiresFullPostback Then
                        ScriptManager.GetCurrent(Me.Grid.Page).RegisterPostBackControl(changed)
                    End If
                    linkButton = New LinkButton() _
                        With {.CssClass = "frm-grid-update", .CommandName = "update", .CausesValidation = False}
                    ' Hidden by an inline style; its "update" command only makes OnItemCommand
                    ' rebind the grid to Data.
                    linkButton.Style.Add("display", "none")
                    If Me.Grid.RequiresFullPostback Then
                        ScriptManager.GetCurrent(Me.Grid.Page).RegisterPostBackControl(linkButton)
                    End If
                Else
                    changed = New Label() With {.ID = "rowState"}
                    linkButton = New LinkButton() With {.ID = "rowStateUpdateControl"}
                    linkButton.Style.Add("display", "none")
                End If
                container.Controls.Add(changed)
                container.Controls.Add(linkButton)
            End If
        End Sub
    End Class
#End Region

    ''' <summary>
    ''' Working table of rows. It is Nothing until it is restored from view state or loaded in
    ''' EnsureLoadComplete.
    ''' </summary>
    Public Property Data As DataTable

    Public Overridable Property ListaAcesso As String
    Public Overridable Property ListaInclusao As String
    Public Overridable Property ListaEdicao As String
    Public Overridable Property ListaExclusao As String
    ''' <summary>
    ''' OnInit forces these permission flags to False when the FormsContainer query value is
    ''' present. ConfigureGrid reads them afterwards, so that override must come first.
    ''' </summary>
    Public Overridable Property CanInsert As Boolean
    Public Overridable Property CanUpdate As Boolean
    Public Overridable Property CanDelete As Boolean
    Private Property CanView As Boolean = True
    Public Overridable Property FormId As Integer Implements DrataVia.SelbeRa.Management.FormGrid.IFormGrid.FormId
    Public Overridable Property DisplayFields As String

    ''' <summary>
    ''' DisplayFields is deserialized again on each access; ConfigureGrid reads it once to load the
    ''' configuration.
    ''' </summary>
    Private ReadOnly Property Fields As Dictionary(Of String, String)
        Get
            Return SelbeRa.Management.FormGrid.DeserializeFields(DisplayFields)
        End Get
    End Property
    ''' <summary>
    ''' Set in ConfigureGrid when any displayed field needs full postbacks. EnsureLoadComplete then
    ''' registers the page's inputs, and FullPostbackRegistered keeps that to once per request.
    ''' </summary>
    Private Property RequiresFullPostback As Boolean
    Private Property FullPostbackRegistered As Boolean
    ''' <summary>
    ''' True when the FormsContainer query value is set, when an ANEXOID is present, when the parent
    ''' form is read-only, or when none of the three permission flags is set.
    ''' </summary>
    Private Property IsReadOnly As Boolean
    Private Property DataUpdated As Boolean
    ''' <summary>
    ''' Guards the one-time load. It becomes True only when a parent GUID exists, so without a
    ''' parent form the load is retried on each call.
    ''' </summary>
    Private Property ControlLoaded As Boolean
    Public Property DataSourceProperty As String Implements IObserver.DataSourceProperty
    Public Property IsLinkableRefresh As Boolean Implements IObserver.IsLinkableRefresh
    Public Overrides Property Enabled() As Boolean Implements IObserver.Enabled
        Get
            Return MyBase.Enabled
        End Get
        Set(ByVal Value As Boolean)
            MyBase.Enabled = Value
        End Set
    End Property

#Region "IObserver Implementation"


    ''' <summary>
    ''' Observer notifications are accepted and have no effect on this grid.
    ''' </summary>
    Public Sub Update(Value As Object) Implements IObserver.Update

    End Sub
    Public Sub Update(Value As Object, isValueFromDB As Boolean) Implements IObserver.Update

    End Sub
    Public Sub Refresh(Optional dependenciesOnly As Boolean = False) Implements IObserver.Refresh

    End Sub
    Public Function GetControlValue() As Object Implements IObserver.GetControlValue
        Return Nothing
    End Function
    ''' <summary>
    ''' Set by every DataSource assignment. OnPreRender calls DataBind only when it is True;
    ''' otherwise items are rebuilt from view state.
    ''' </summary>
    Private DataSourceChanged As Boolean
#End Region
    Public Overrides Property DataSource As Object
        Get
            Return MyBase.DataSource
        End Get
        Set(value As Object)
            MyBase.DataSource = value
            DataSourceChanged = True
        End Set
    End Property

    ''' <summary>
    ''' Visibility comes from CanView. Both Page.Load and Page.LoadComplete call EnsureLoadComplete,
    ''' and ControlLoaded turns the second call into a no-op once a parent GUID exists.
    ''' </summary>
    Protected Overrides Sub OnInit(e As EventArgs)
        MyBase.OnInit(e)
        Visible = CanView
        If Not String.IsNullOrWhiteSpace(System.Web.HttpContext.Current.Request.QueryString.Item("FormsContainer")) Then
            IsReadOnly = True
            CanDelete = False
            CanInsert = False
            CanUpdate = False
        End If
        ConfigureGrid()
        AddHandler Page.Load, AddressOf LoadCompleted
        AddHandler Page.LoadComplete, AddressOf LoadCompleted
    End Sub

    ''' <summary>
    ''' Called from Load, LoadComplete, ValidateGrid, Save and OnPreRender, so data is ready
    ''' whichever runs first. The guards keep the fetch and the posted-value copy to one pass each.
    ''' </summary>
    Private Sub EnsureLoadComplete()
        If Visible AndAlso Not ControlLoaded Then
            If Me.Data Is Nothing Then
                Data = SelbeRa.Management.FormGrid.ListChildren(Me.GridConfiguration, ParentGUID)
                DataSource = Data
            End If
            If DataSource Is Nothing And Data IsNot Nothing Then
                DataSource = Data
            End If
            ' Posted values are copied into the rows only on postback and only once. Validation
            ' and saving depend on the rows already holding them.
            If DataSource IsNot Nothing AndAlso Data IsNot Nothing AndAlso Page.IsPostBack AndAlso Not DataUpdated Then
                UpdateData()
            End If
            ControlLoaded = Not String.IsNullOrWhiteSpace(ParentGUID)
        End If
        If RequiresFullPostback AndAlso Not FullPostbackRegistered Then
            Dim children As IEnumerable(Of Control)
            ' Each call appends to the list it is given, so the later calls add their matches to
            ' the earlier results.
            children = FindControlsOfType(Of Button)(Page)
            children = FindControlsOfType(Of TextBox)(Page, children)
            children = FindControlsByTypeName("DrataVia.SelbeRa.UI.TextBox", Page, children)
            children = FindControlsByTypeName("ASP.wfcontrols_selbera_textbox_ascx", Page, children)
            children = FindControlsOfType(Of RadioButtonList)(Page, children)
            children = FindControlsOfType(Of DropDownList)(Page, children)
            children = FindControlsOfType(Of CheckBoxList)(Page, children)
            If children IsNot Nothing AndAlso children.Any() Then
                For Each child In children
                    ScriptManager.GetCurrent(Page).RegisterPostBackControl(child)
                Next
                FullPostbackRegistered = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Depth-first search that matches controls whose full type name equals tname, ignoring case.
    ''' The direct TextBox children of a match are added as well.
    ''' </summary>
    Private Function FindControlsByTypeName(tname As String, c As Control, Optional controls As IList(Of Control) = Nothing) As IEnumerable(Of Control)
        controls = If(controls, New List(Of Control)())
        Dim isControlChild As Boolean = False
        If c.GetType().FullName.Equals(tname, StringComparison.InvariantCultureIgnoreCase) Then
            isControlChild = True
            controls.Add(c)
        End If
        If c.HasControls() Then
            For Each child In c.Controls
                If isControlChild Then
                    If TypeOf child Is TextBox Then
                        controls.Add(DirectCast(child, Control))
                    End If
                End If
                FindControlsByTypeName(tname, DirectCast(child, Control), controls)
            Next
        End If
        Return controls
    End Function
    ''' <summary>
    ''' Pre-order search; the starting control itself is included when it is a T.
    ''' </summary>
    Private Function FindControlsOfType(Of T As Control)(c As Control, Optional controls As IList(Of Control) = Nothing) As IEnumerable(Of Control)
        controls = If(controls, New List(Of Control)())
        Dim c1 As T = TryCast(c, T)
        If Not c1 Is Nothing Then
            controls.Add(c)
        End If
        If c.HasControls() Then
            For Each child In c.Controls
                FindControlsOfType(Of T)(DirectCast(child, Control), controls)
            Next
        End If
        Return controls
    End Function

    Private Sub LoadCompleted(sender As Object, e As EventArgs)
        EnsureLoadComplete()
    End Sub

    ''' <summary>
    ''' Walks up the Parent chain and returns the first ancestor that implements IFormsModel, or
    ''' Nothing if there is none.
    ''' </summary>
    Private ReadOnly Property ParentForm As IFormsModel
        Get
            Dim parent = Me.Parent
            While parent IsNot Nothing
                Dim form = TryCast(parent, IFormsModel)
                If form IsNot Nothing Then
                    Return form
                End If
                parent = parent.Parent
            End While
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property ParentGUID As String Implements DrataVia.SelbeRa.Management.FormGrid.IFormGrid.ParentGUID
        Get
            Return ParentForm?.GUID
        End Get
    End Property

    Private Property GridConfiguration As SelbeRa.Management.FormGrid.ChildGridConfiguration
    ''' <summary>
    ''' Decrypts the ANEXOID request value into a number, or 0 when it is absent. Any positive
    ''' result makes the grid read-only.
    ''' </summary>
    Private ReadOnly Property AttachmentId As Integer
        Get
            Dim result = 0
            Dim encrypted = Page.Request.Item("ANEXOID")
            If Not String.IsNullOrWhiteSpace(encrypted) Then
                result = Encryption.DecNumber(encrypted)
            End If
            Return result
        End Get
    End Property
    ''' <summary>
    ''' Pairs rows(i) with Items(i). This works because binding a DataTable shows its default view,
    ''' which hides Deleted rows, just as AvailableRows does. For example, with rows A (Unchanged),
    ''' B (Deleted) and C (Added), item 0 maps to A and item 1 maps to C.
    ''' </summary>
    Private Sub UpdateData()
        If Data Is Nothing Then
            Return
        End If
        If IsReadOnly Then
            Return
        End If
        If Not (CanInsert OrElse CanUpdate OrElse CanDelete) Then
            Return
        End If
        Dim rows = AvailableRows
        For i = 0 To Items.Count - 1
            UpdateRow(rows(i), Items(i))
        Next
        DataUpdated = True
    End Sub
    ''' <summary>
    ''' Only selected or hidden fields have controls in the row, so only those are read back.
    ''' </summary>
    Private Sub UpdateRow(row As DataRow, item As DataGridItem)
        For Each fld In GridConfiguration.Fields.Where(Function(f) f.Selected OrElse f.Hidden)
            fld.UpdateData(row, item)
        Next
    End Sub
    ''' <summary>
    ''' Column layout: an optional status column, then one column per selected non-hidden field,
    ''' then a delete column. For fields Name (selected), Code (hidden) and Qty (selected), the
    ''' result is status | Name+Code | Qty | delete.
    ''' </summary>
    Private Sub ConfigureGrid()
        AutoGenerateColumns = False
        GridLines = GridLines.None
        UseAccessibleHeader = True
        ShowHeader = True
        GridConfiguration = SelbeRa.Management.FormGrid.LoadConfiguration(FormId, Fields)

        ' A Nothing configuration yields Nothing here, which counts as False, so no columns are
        ' built.
        If GridConfiguration?.IsValid Then

            Dim f = ParentForm
            If f IsNot Nothing Then
                ' The save hooks are attached only when the grid stays editable, so a read-only
                ' grid never validates or saves.
                IsReadOnly = IsReadOnly OrElse AttachmentId > 0 OrElse f.IsReadOnly OrElse Not (CanUpdate OrElse CanDelete OrElse CanInsert)
                If Not IsReadOnly Then
                    AddHandler f.OnBeforeSave, AddressOf ValidateGrid
                    AddHandler f.OnSaving, AddressOf Save
                End If
            End If
            Columns.Clear()

            ' Hidden fields go into the first visible column only (hiddenFields is cleared after
            ' one use). When the grid is read-only they are not rendered at all.
            Dim hiddenFields = GridConfiguration.Fields.Where(Function(field) field.Hidden).ToArray()
            If IsReadOnly Then
                hiddenFields = Nothing
            End If
            If Not IsReadOnly Then
                If CanInsert OrElse CanUpdate Then
                    Columns.Add(New TemplateColumn() With {
                        .EditItemTemplate = New FormsChangedStatusTemplate(False, Me),
                        .FooterTemplate = New FormsChangedStatusTemplate(True, Me)
                    })
                End If
            End If

            For Each field In GridConfiguration.Fields.Where(Function(o) Not o.Hidden AndAlso o.Selected)
                RequiresFullPostback = RequiresFullPostback OrElse field.RequiresFullPostback
                Columns.Add(CreateColumn(field, hiddenFields))
                hiddenFields = Nothing
            Next
            If CanInsert OrElse CanDelete Then
                If Not IsReadOnly Then
                    Dim deleteControl As New ButtonColumn() _
                        With {.Text = SelbeRa.Management.MngGlossary.GetText("B9"), .CommandName = "delete", .CausesValidation = False}
                    Columns.Add(deleteControl)
                End If
            End If
        End If
        ' The footer carries the insert link, so it is shown only when inserts are allowed.
        If CanInsert AndAlso Not IsReadOnly Then
            ShowFooter = True
        End If

    End Sub
    Private Function CreateColumn(field As SelbeRa.Management.FormGrid.IFormField, ParamArray hidden As SelbeRa.Management.FormGrid.IFormField()) As DataGridColumn
        Dim fields As New List(Of SelbeRa.Management.FormGrid.IFormField)({field})
        If hidden IsNot Nothing AndAlso hidden.Any() Then
            fields.AddRange(hidden)
        End If
        Return New TemplateColumn() With {
            .Visible = Not field.Hidden,
            .HeaderText = field.Title,
            .EditItemTemplate = New FormsEditTemplate(Me, Me, fields.ToArray())
        }
    End Function
    ''' <summary>
    ''' Checks every configured field on every displayed row. A failure cancels the save but the
    ''' loop goes on, so every field still runs its own check. Nothing runs if an earlier handler
    ''' already cancelled.
    ''' </summary>
    Private Sub ValidateGrid(sender As Object, e As SubjectVOEventArgs)
        EnsureLoadComplete()
        If Not e.Cancel Then
            Dim rows = AvailableRows
            For rowIndex = 0 To Items.Count - 1
                For Each fld In GridConfiguration.Fields
                    If Not fld.Validate(rows(rowIndex), Items(rowIndex)) Then
                        e.Cancel = True
                    End If
                Next
            Next
        End If
    End Sub
    ''' <summary>
    ''' Runs after validation through the form's OnSaving. It makes sure the posted values are in
    ''' Data, sends the whole table to ApplyChanges with the parent GUID, and reassigns DataSource
    ''' so OnPreRender rebinds.
    ''' </summary>
    Private Sub Save(sender As Object, e As SubjectVOEventArgs)
        EnsureLoadComplete()
        If e.Cancel OrElse IsReadOnly Then
            Return
        End If
        If Not (CanInsert OrElse CanUpdate OrElse CanDelete) Then
            Return
        End If
        If Not DataUpdated Then
            UpdateData()
        End If
        SelbeRa.Management.FormGrid.ApplyChanges(ParentGUID, GridConfiguration, Data)
        DataSource = Data
    End Sub

    ''' <summary>
    ''' Every data row is created as an EditItem. The template columns define only EditItemTemplate,
    ''' so plain item rows would render empty cells.
    ''' </summary>
    Protected Overrides Function CreateItem(itemIndex As Integer, dataSourceIndex As Integer, itemType As ListItemType) As DataGridItem
        If itemType = ListItemType.Item OrElse itemType = ListItemType.AlternatingItem Then
            Return New DataGridItem(itemIndex, dataSourceIndex, ListItemType.EditItem)
        End If
        Return MyBase.CreateItem(itemIndex, dataSourceIndex, itemType)
    End Function
    ''' <summary>
    ''' Order matters: load first, then apply the pending delete (which sets DataSource), then
    ''' rebind if anything changed DataSource during this request.
    ''' </summary>
    Protected Overrides Sub OnPreRender(e As EventArgs)
        EnsureLoadComplete()
        ProcessDelete()
        If DataSourceChanged Then
            DataBind()
        End If
        CssClass = CssClass?.Trim()
        ' Controls(0) is the Table the DataGrid renders. The first and last rows are moved into
        ' thead and tfoot sections, and a CellPadding of -1 leaves the padding attribute unset.
        If UseAccessibleHeader AndAlso Controls.Count > 0 Then
            Dim table = TryCast(Controls(0), Table)
            If table IsNot Nothing AndAlso table.Rows.Count > 0 Then
                table.GridLines = GridLines.None
                table.CellPadding = -1
                If table.Rows.Count > 0 Then
                    If ShowHeader Then
                        table.Rows(0).TableSection = TableRowSection.TableHeader
                    End If
                    If ShowFooter AndAlso table.Rows.Count > 1 Then
                        table.Rows(table.Rows.Count - 1).TableSection = TableRowSection.TableFooter
                    End If
                End If
            End If
        End If
        MyBase.OnPreRender(e)
    End Sub

    ''' <summary>
    ''' Row chosen by the delete command. ProcessDelete applies it in OnPreRender, after the posted
    ''' values have been copied.
    ''' </summary>
    Private DeletingRow As DataRow
    ''' <summary>
    ''' Insert appends a blank row, delete records the row at the item's index through
    ''' AvailableRows, and update only rebinds. All of them are ignored when Data is Nothing.
    ''' </summary>
    Protected Overrides Sub OnItemCommand(e As DataGridCommandEventArgs)
        If Data IsNot Nothing Then
            If e.CommandName = "insert" Then
                Data.Rows.Add(Data.NewRow())
                DataSource = Data
            ElseIf e.CommandName = "delete" Then
                DeletingRow = AvailableRows(e.Item.ItemIndex)
            ElseIf e.CommandName = "update" Then
                DataSource = Data
            End If
        End If
        MyBase.OnItemCommand(e)
    End Sub
    ''' <summary>
    ''' A row added since the last save (RowState Added) is removed outright. Existing rows are only
    ''' marked Deleted, and only with CanDelete, so ApplyChanges can see them. With only CanInsert,
    ''' deleting an existing row leaves it unchanged but still rebinds.
    ''' </summary>
    Private Sub ProcessDelete()
        If Not (CanInsert OrElse CanDelete) Then
            Return
        End If
        If IsReadOnly OrElse DeletingRow Is Nothing Then
            Return
        End If
        If DeletingRow.RowState = DataRowState.Added Then
            Data.Rows.Remove(DeletingRow)
        ElseIf CanDelete Then
            DeletingRow.Delete()
        End If
        DataSource = Data
    End Sub

    ''' <summary>
    ''' Rows in table order without Deleted ones, matching the displayed items; Nothing when there
    ''' is no table.
    ''' </summary>
    Private ReadOnly Property AvailableRows As IReadOnlyList(Of DataRow)
        Get
            If Data?.Rows Is Nothing Then
                Return Nothing
            Else
                Return Data.Rows.Cast(Of Object).Select(Function(row) CType(row, DataRow)).Where(Function(row) row.RowState <> DataRowState.Deleted).ToList()
            End If
        End Get
    End Property

    ''' <summary>
    ''' Merges the footer into one cell spanning all columns. That cell is the status column's
    ''' footer, which holds the insert link.
    ''' </summary>
    Protected Overrides Sub OnItemCreated(e As DataGridItemEventArgs)
        MyBase.OnItemCreated(e)
        If e.Item.ItemType = ListItemType.Footer Then
            e.Item.Cells(0).ColumnSpan = e.Item.Cells.Count
            While e.Item.Cells.Count > 1
                e.Item.Cells.RemoveAt(e.Item.Cells.Count - 1)
            End While
        End If
    End Sub
    ''' <summary>
    ''' Marks Added and Modified rows with "*" and a CSS class such as "frm-grid-row-state
    ''' modified". The delete link is the first LinkButton in the last cell. It stays visible with
    ''' CanDelete, or with CanInsert when the row was added and not yet saved.
    ''' </summary>
    Private Sub FormGrid_ItemDataBound(sender As Object, e As DataGridItemEventArgs) Handles Me.ItemDataBound
        If e.Item.ItemType = ListItemType.EditItem Then
            Dim rowStateControl = TryCast(e.Item.FindControl("rowState"), Label)
            Dim currentRow = TryCast(e.Item.DataItem, DataRowView)?.Row
            If rowStateControl IsNot Nothing AndAlso currentRow IsNot Nothing Then
                If currentRow.RowState = DataRowState.Added OrElse currentRow.RowState = DataRowState.Modified Then
                    rowStateControl.Text = "*"
                    rowStateControl.CssClass = String.Format("frm-grid-row-state {0}", currentRow.RowState.ToString().ToLowerInvariant())
                    rowStateControl.ToolTip = currentRow.RowState.ToString()
                End If
            End If
            If CanInsert OrElse CanDelete Then
                If Not IsReadOnly Then
                    Dim deleteControl = TryCast(FindControlsOfType(Of LinkButton)(e.Item.Cells(e.Item.Cells.Count - 1)).FirstOrDefault(), LinkButton)
                    If deleteControl IsNot Nothing Then
                        If RequiresFullPostback Then
                            ScriptManager.GetCurrent(Page).RegisterPostBackControl(deleteControl)
                        End If
                        deleteControl.CssClass = "frm-grid-row-delete"
                        deleteControl.ToolTip = deleteControl.Text
                        deleteControl.Visible = CanDelete OrElse (CanInsert AndAlso currentRow.RowState = DataRowState.Added)
                    End If
                End If
            End If
        End If
    End Sub

End Class
