' Renders a paged, sortable grid of workflow marker items whose columns, sort, page size and
' detail behaviour come from MarkerConfig, which the host must assign on every request before
' loading. LoadItemsList builds the columns once through InitializeTable, picks a page size and
' offset, fetches rows through Listagens.Markers.ListDetailed, loads the SLA list and binds.
' grdLista_ItemDataBound then fills each row: template labels, SLA colours, attached users, popup
' clicks, attachment links and extra custom columns. Sort field and direction are stored on the
' nearest IMarkerParent ancestor, not on this control. If nothing loaded the list earlier in the
' request, PreRender loads it. The export handlers rewrite date-like values in the Excel and CSV
' output.
Imports System.Text
Imports System.Linq

Imports System.Collections.Generic
Imports DrataVia.Providers
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects.Listagem
Imports DrataVia.WFWorkflow.Domain
Imports DrataVia.ValdaRex.PortalCore.Handlers
Imports System.Text.RegularExpressions
Imports Telerik.Web.UI
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing
Imports DrataVia.WFWorkflow.Objects.MarkerList
Imports System.Linq.Dynamic.Core
Imports DrataVia.Library
Imports System.Security.Policy
Imports Telerik.Web.UI.DateTimePopup

Partial Class WFMarkerList
    Inherits System.Web.UI.UserControl

#Region "Class Properties"
    ''' <summary>
    ''' Backing field for the list configuration. LoadItemsList, the data-bound handler and
    ''' PreRender all read it without a null check, so it must be set before any of them runs.
    ''' </summary>
    Private _MarkerConfig As MarkerList.Configuracao

    ''' <summary>
    ''' A plain field, not kept in ViewState, so the host has to assign it again on each postback
    ''' before the grid is built or bound.
    ''' </summary>
    Public Property MarkerConfig As MarkerList.Configuracao
        Get
            Return _MarkerConfig
        End Get
        Set(value As MarkerList.Configuracao)
            _MarkerConfig = value
        End Set
    End Property

    ''' <summary>
    ''' Item template for columns flagged IsDynamic. It creates a label whose ID the data-bound
    ''' handler finds again as "lbl" plus the field name. For ITEM_ATTACHED it also adds a
    ''' placeholder that can receive one label per step.
    ''' </summary>
    Private Class DynDataTemplate
        Implements ITemplate

        ''' <summary>
        ''' formatStr comes from the column's TipoFormato in InitializeTable. For example, Moeda
        ''' gives "{0:c}", and Texto gives an empty string.
        ''' </summary>
        Public Sub New(fieldName As String, formatStr As String)
            colname = fieldName
            _FormatString = formatStr
        End Sub
        Private colname As String
        Private _FormatString As String
        Public ReadOnly Property FormatString As String
            Get
                Return _FormatString
            End Get
        End Property

        Protected lblItemValue As Label
        Protected phItemValue As PlaceHolder

        ''' <summary>
        ''' The label starts as Constantes.EmptyDataValue. The data-bound handler only overwrites it
        ''' with non-blank text, so a cell with no value keeps that placeholder.
        ''' </summary>
        Public Sub InstantiateIn(container As Control) Implements ITemplate.InstantiateIn
            ' Criando a label
            lblItemValue = New Label
            ' Uses the raw field name, spaces included, not the column UniqueName. The FindControl
            ' call in grdLista_ItemDataBound builds the same "lbl{0}" string, so both must change
            ' together.
            lblItemValue.ID = String.Format("lbl{0}", colname)
            lblItemValue.Text = Constantes.EmptyDataValue

            container.Controls.Add(lblItemValue)

            ' Adicionando PlaceHolder se a coluna é "ITEM_ATTACHED"
            If colname = "ITEM_ATTACHED" Then
                ' Target for the per-step labels that grdLista_ItemDataBound creates when an item
                ' has several steps and at least one of them has no attached user.
                phItemValue = New PlaceHolder
                phItemValue.ID = String.Format("ph{0}", colname)
                container.Controls.Add(phItemValue)
            End If
        End Sub

    End Class


    ''' <summary>
    ''' Semicolon-separated keys. They select which columns from Extentions.GetMarkerColumns are
    ''' added in InitializeTable and filled in AddCustomColumns, and the match is case-sensitive.
    ''' </summary>
    Public Property CustomColumnsList As String
    ''' <summary>
    ''' Encrypted and passed as the last argument of the LoadItemPopUp call that rows get when the
    ''' list type is ALLOWDETAILS.
    ''' </summary>
    Public Property PopUpConfigId As Integer
    ''' <summary>
    ''' Forwarded to the grid in Page_Load when it is positive and before each export. It also goes
    ''' into the download context of attachment links.
    ''' </summary>
    Public Property ContentId As Nullable(Of Integer)


    ''' <summary>
    ''' Kept in ViewState so the filters survive postbacks, which means the list and its items must
    ''' be serializable. It returns Nothing until something is assigned, and that Nothing is passed
    ''' as is to Count and ListDetailed.
    ''' </summary>
    Public Property FiltrosListagem As List(Of MarkerList.FiltroListagem)
        Get
            If Me.ViewState("MarkersFiltroListagem") Is Nothing Then
                Return Nothing
            Else
                Return CType(Me.ViewState("MarkersFiltroListagem"), List(Of MarkerList.FiltroListagem))
            End If
        End Get
        Set(value As List(Of MarkerList.FiltroListagem))
            Me.ViewState.Add("MarkersFiltroListagem", value)
        End Set
    End Property


    ''' <summary>
    ''' Auto-property on the control instance. It resets with each request, so InitializeTable
    ''' rebuilds the columns on every request but only once within it.
    ''' </summary>
    Private Property DataListInitialized As Boolean

    ''' <summary>
    ''' Delegates to the nearest IMarkerParent. With no such ancestor, it reads False and writes are
    ''' dropped.
    ''' </summary>
    Private Property DataListLoaded As Boolean
        Get
            Dim parent = Me.GetMarkerParent()
            If parent IsNot Nothing Then
                Return parent.DataListLoaded
            End If
            Return False
        End Get
        Set(value As Boolean)
            Dim parent = Me.GetMarkerParent()
            If parent IsNot Nothing Then
                parent.DataListLoaded = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored on the parent so it outlives this control between requests. LoadItemsList writes
    ''' MarkerConfig.SortField here, and grdLista_SortCommand compares a clicked expression against
    ''' it to decide whether to toggle direction. With no parent it reads empty, so every click
    ''' counts as a new field.
    ''' </summary>
    Public Property DataSortField As String
        Get
            Dim parent = Me.GetMarkerParent()
            If parent IsNot Nothing Then
                Return parent.DataSortField
            End If
            Return String.Empty
        End Get
        Set(value As String)
            Dim parent = Me.GetMarkerParent()
            If parent IsNot Nothing Then
                parent.DataSortField = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Direction that goes with DataSortField. It is kept on the parent the same way, and reads
    ''' False when there is no parent.
    ''' </summary>
    Public Property DataSortAscending As Boolean
        Get
            Dim parent = Me.GetMarkerParent()
            If parent IsNot Nothing Then
                Return parent.DataSortAscending
            End If
            Return False
        End Get
        Set(value As Boolean)
            Dim parent = Me.GetMarkerParent()
            If parent IsNot Nothing Then
                parent.DataSortAscending = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Maps the UniqueName of each non-text bound column to its format. InitializeTable fills it,
    ''' and the data-bound handler uses it to reformat text and to keep LinkItem cells out of the
    ''' row click.
    ''' </summary>
    Private columnFormats As New Dictionary(Of String, MarkerList.TipoFormato)
    ''' <summary>
    ''' Loaded in LoadItemsList just before DataBind, because the ITEM_ETAPASLA branch of the
    ''' data-bound handler looks up step SLAs in it during binding.
    ''' </summary>
    Private listSlas As IEnumerable(Of Objects.EtapaSla)
#End Region


    ''' <summary>
    ''' Walks up the Parent chain for at most 51 levels and returns the first control implementing
    ''' IMarkerParent. It returns Nothing when the chain ends or no match is found within that
    ''' depth. Each sort or loaded-flag property access repeats the walk.
    ''' </summary>
    Public Function GetMarkerParent() As IMarkerParent
        Dim control = Me.Parent
        For i As Integer = 0 To 50
            If control Is Nothing Then
                Exit For
            End If
            If TypeOf control Is IMarkerParent Then
                Return CType(control, IMarkerParent)
            End If
            control = control.Parent
        Next
        Return Nothing
    End Function

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load

        ' Only a set, positive ContentId reaches the grid. Nothing, zero or a negative value
        ' leaves the grid's own value unchanged.
        If Me.ContentId.HasValue Then

            If Me.ContentId.Value > 0 Then

                Me.grdLista.ContentId = Me.ContentId

            End If

        End If


    End Sub

    Protected Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        ' grdLista_ExcelExportCellFormatting is also attached to this same event through its
        ' Handles clause, so both handlers run for every exported cell.
        AddHandler Me.grdLista.ExportCellFormatting, AddressOf grdLista_ExportCellFormatting
    End Sub

#Region "Setup Methods"
    ''' <summary>
    ''' Runs once per instance and only when MarkerConfig exists. It clears the grid's columns and
    ''' adds one column per shown field in Ordem order: a bound column for static fields and a
    ''' template column for dynamic ones. It then appends the configured extra columns.
    ''' </summary>
    Private Sub InitializeTable()

        If Not Me.DataListInitialized AndAlso Me.MarkerConfig IsNot Nothing Then

            Me.DataListInitialized = True

            Me.grdLista.MasterTableView.NoMasterRecordsText = Services.MngGlossary.GetText("norecords")
            Me.grdLista.PagerStyle.Mode = GridPagerMode.NumericPages
            Me.grdLista.PagerStyle.PagerTextFormat = Services.MngGlossary.GetText("publicpager")
            Me.grdLista.SortingSettings.SortToolTip = Services.MngGlossary.GetText("clicksort")
            Me.grdLista.AutoGenerateColumns = False
            Me.grdLista.Columns.Clear()

            ' OrderBy is stable, so fields with the same Ordem keep their configured order.
            For Each campo As CampoListagem In Me.MarkerConfig.Campos.Select(Function(c) c).OrderBy(Function(c) c.Ordem)

                If campo.Mostrar Then

                    If Not campo.IsDynamic Then

                        Dim boundCol As New GridBoundColumn()
                        ' Spaces become underscores in UniqueName, so "Item Name" becomes
                        ' "Item_Name". columnFormats is keyed by this form, while DataField below
                        ' keeps the original name.
                        boundCol.UniqueName = campo.FieldName.Replace(" ", "_")
                        boundCol.HeaderText = campo.TituloCampo
                        boundCol.HeaderTooltip = campo.Tooltip
                        boundCol.ItemStyle.CssClass = DrataVia.Library.Text.ClearString(campo.NomeCampo)

                        ' Texto columns align left, and every other format aligns right, both in
                        ' header and cells.
                        If campo.Formato = TipoFormato.Texto Then
                            boundCol.HeaderStyle.HorizontalAlign = HorizontalAlign.Left
                            boundCol.ItemStyle.HorizontalAlign = HorizontalAlign.Left
                        Else
                            boundCol.HeaderStyle.HorizontalAlign = HorizontalAlign.Right
                            boundCol.ItemStyle.HorizontalAlign = HorizontalAlign.Right
                        End If

                        boundCol.DataField = campo.FieldName
                        boundCol.EmptyDataText = Constantes.EmptyDataValue


                        ' Only non-text bound columns are registered. If two fields share a
                        ' UniqueName, the first one's format is kept.
                        If campo.Formato <> TipoFormato.Texto AndAlso Not columnFormats.ContainsKey(boundCol.UniqueName) Then
                            columnFormats.Add(boundCol.UniqueName, campo.Formato)
                        End If

                        Me.grdLista.Columns.Add(boundCol)

                    Else

                        Dim dynCol As New GridTemplateColumn()
                        dynCol.UniqueName = campo.FieldName.Replace(" ", "_")
                        dynCol.HeaderText = campo.TituloCampo
                        dynCol.HeaderTooltip = campo.Tooltip

                        ' Template columns have no DataField, so their sort expression is resolved
                        ' explicitly from the field and the configuration.
                        dynCol.SortExpression = Listagens.Markers.GetSortExpression(campo.FieldName, Me.MarkerConfig)
                        dynCol.ItemStyle.CssClass = DrataVia.Library.Text.ClearString(campo.NomeCampo)

                        If campo.Formato = TipoFormato.Texto Then
                            dynCol.HeaderStyle.HorizontalAlign = HorizontalAlign.Left
                            dynCol.ItemStyle.HorizontalAlign = HorizontalAlign.Left
                        Else
                            dynCol.HeaderStyle.HorizontalAlign = HorizontalAlign.Right
                            dynCol.ItemStyle.HorizontalAlign = HorizontalAlign.Right
                        End If

                        ' Formats not listed here, Texto among them, keep an empty format string.
                        Dim formatStr As String = String.Empty
                        Select Case campo.Formato
                            Case TipoFormato.Decimal : formatStr = "{0:f}"
                            Case TipoFormato.Inteiro : formatStr = "{0:0}"
                            Case TipoFormato.Data : formatStr = "{0:d}"
                            Case TipoFormato.DataHora : formatStr = "{0:g}"
                            Case TipoFormato.Moeda : formatStr = "{0:c}"
                            Case TipoFormato.LinkItem : formatStr = "{0:lnk}"
                        End Select

                        dynCol.ItemTemplate = New DynDataTemplate(campo.FieldName, formatStr)
                        Me.grdLista.Columns.Add(dynCol)

                    End If

                End If


            Next

            ' Adds a bare template column for each extra column whose key is listed in
            ' CustomColumnsList and whose key is not already used as a UniqueName, compared
            ' case-insensitively. These columns have no ItemTemplate; AppendExtraColumns fills
            ' their cells during binding.
            If Not String.IsNullOrWhiteSpace(CustomColumnsList) Then
                Dim customColumnsKeys As List(Of String) = New List(Of String)
                customColumnsKeys.AddRange(CustomColumnsList.Split(";"))
                Dim extraColumns As MarkerColumn() = Extentions.GetMarkerColumns()
                If extraColumns IsNot Nothing AndAlso extraColumns.Count > 0 Then
                    For Each extraColumn As MarkerColumn In extraColumns


                        If grdLista.Columns.Cast(Of Object).Where(Function(c) CType(c, GridColumn).UniqueName.Equals(extraColumn.ColumnKey, StringComparison.OrdinalIgnoreCase)).Select(Function(c) c).FirstOrDefault Is Nothing AndAlso
                            customColumnsKeys.Contains(extraColumn.ColumnKey) Then
                            Dim col As GridTemplateColumn = New GridTemplateColumn()
                            grdLista.Columns.Add(col)
                            col.UniqueName = extraColumn.ColumnKey
                            col.HeaderText = extraColumn.ColumnTitle

                        End If
                    Next
                End If
            End If

            Me.grdLista.MasterTableView.NoMasterRecordsText = Services.MngGlossary.GetText("norecords")

        End If

    End Sub

    ''' <summary>
    ''' Binds a null source so the grid renders with no rows.
    ''' </summary>
    Public Sub ClearList()
        grdLista.DataSource = Nothing
        grdLista.DataBind()
    End Sub

    ''' <summary>
    ''' Set by LoadItemsList and checked in PreRender, so an explicit load earlier in the request
    ''' prevents a second automatic load.
    ''' </summary>
    Private _ListRefreshed As Boolean = False
    ''' <summary>
    ''' isExporting turns off sorting and paging so that every row is fetched. Otherwise the page
    ''' size in MarkerConfig drives server-side paging.
    ''' </summary>
    Public Sub LoadItemsList(isExporting As Boolean)
        InitializeTable()
        _ListRefreshed = True

        If Not isExporting Then
            Me.grdLista.AllowSorting = Me.MarkerConfig.AllowSort
        Else
            Me.grdLista.AllowSorting = False
        End If

        ' Sorting is applied only when it is allowed and a field is set. Field and direction are
        ' first copied to the parent so the next header click can be compared against them.
        If Me.grdLista.AllowSorting AndAlso Not String.IsNullOrWhiteSpace(Me.MarkerConfig.SortField) Then
            Me.DataSortField = Me.MarkerConfig.SortField
            Me.DataSortAscending = Me.MarkerConfig.SortAscending

            Dim sort As New GridSortExpression()
            Dim sortFieldName As String = Listagens.Markers.GetSortExpression(Me.MarkerConfig.SortField, Me.MarkerConfig)

            grdLista.MasterTableView.SortExpressions.Clear()

            ' A resolved name containing an underscore leaves the grid with no sort expression
            ' after the Clear above.
            If Not sortFieldName.Contains("_") Then
                sort.FieldName = sortFieldName
                If Me.MarkerConfig.SortAscending Then
                    sort.SortOrder = GridSortOrder.Ascending
                Else
                    sort.SortOrder = GridSortOrder.Descending
                End If

                grdLista.MasterTableView.SortExpressions.AddSortExpression(sort)
            End If
        End If

        Dim PageSize As Integer = 0
        Dim PageOffset As Integer = 0

        ' Three cases. First, a normal load with a page size uses custom paging, with the total
        ' count from Listagens.Markers.Count and only one page fetched. Second, an export with a
        ' page size disables paging. Third, a page size of zero or less shows everything on one
        ' page.
        If Not isExporting AndAlso Me.MarkerConfig.PageSize > 0 Then

            Me.grdLista.PageSize = Me.MarkerConfig.PageSize
            Me.grdLista.AllowPaging = True

            PageSize = Me.MarkerConfig.PageSize
            ' Page index times page size. For example, page index 3 with a size of 20 gives an
            ' offset of 60, and 20 rows are requested.
            PageOffset = CInt(Me.grdLista.CurrentPageIndex * PageSize)

            Me.grdLista.AllowCustomPaging = True
            ' With custom paging the pager works from this total, even though only the current
            ' page's rows are bound.
            Me.grdLista.VirtualItemCount = Listagens.Markers.Count(Me.MarkerConfig, FiltrosListagem)
        ElseIf isExporting AndAlso Me.MarkerConfig.PageSize > 0 Then
            Me.grdLista.CurrentPageIndex = 0
            Me.grdLista.PageSize = Integer.MaxValue

            PageSize = Me.grdLista.PageSize
            Me.grdLista.AllowPaging = False
            Me.grdLista.AllowCustomPaging = False
        Else
            Me.grdLista.PageSize = Integer.MaxValue
            Me.grdLista.CurrentPageIndex = 0
            Me.grdLista.AllowPaging = False

            Me.grdLista.AllowCustomPaging = False
        End If

        ' Both non-paged branches set the size to Integer.MaxValue and the index to 0. Here the
        ' size sent to ListDetailed becomes 0, and the offset below becomes 0 as well.
        If PageSize = Integer.MaxValue Then
            PageSize = 0
        End If
        PageOffset = CInt(Me.grdLista.CurrentPageIndex * PageSize)


        Dim itens = Listagens.Markers.ListDetailed(Me.MarkerConfig, FiltrosListagem, PageSize, PageOffset)
        ' Must be loaded before DataBind, because the SLA lookups in the data-bound handler read
        ' it while rows bind.
        listSlas = Services.Processo.Configuration.SLA.List
        Me.grdLista.DataSource = itens
        Me.grdLista.DataBind()

        If itens IsNot Nothing AndAlso itens.Any() Then
            ' The date comes from the first item's CacheCreationDate and is formatted by the
            ' parent. This branch calls GetMarkerParent without a null check, so a parent must
            ' exist whenever items are returned.
            lblReportDate.Text = Services.MngGlossary.GetText("updatedon") & " " & Me.GetMarkerParent().GetCacheDate(itens.First().CacheCreationDate)

            lblReportDate.ToolTip = Me.GetMarkerParent().CacheToolTip
        End If


        ' The WaitingResults test comes first, so a waiting result shows the waiting state even if
        ' it is empty. Only other empty or null results show the no-items state.
        If TypeOf itens Is Domain.Markers.WaitingResults(Of Objects.Listagem.MarkerItem) Then
            Dim parent = Me.GetMarkerParent()
            If parent IsNot Nothing Then
                parent.ShowWaiting("details")
            End If
        ElseIf itens Is Nothing OrElse Not itens.Any() Then
            Dim parent = Me.GetMarkerParent()
            If parent IsNot Nothing Then
                parent.ShowNoItems("details")
            End If
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Handles data rows only. For each shown field it computes the cell text, applies the
    ''' per-field special cases and writes the template label. It then sets popup clicks, rewrites
    ''' attachment links and adds extra-column content. Any exception is logged and swallowed, so
    ''' one failing row stays partly filled while binding continues.
    ''' </summary>
    Private Sub grdLista_ItemDataBound(sender As Object, e As GridItemEventArgs) Handles grdLista.ItemDataBound

        Try

            If e.Item.ItemType <> GridItemType.Item AndAlso e.Item.ItemType <> GridItemType.AlternatingItem Then
                Return
            End If

            ' 01 - Definir o itemRow
            Dim ItemRow As MarkerItem = CType(e.Item.DataItem, Objects.Listagem.MarkerItem)

            ' 02 - Preencher as celulas
            For Each field As CampoListagem In Me.MarkerConfig.Campos.Where(Function(f) f.Mostrar).Select(Function(f) f)
                Dim fieldName As String = field.FieldName
                ' For numeric formats, the two time fields read their raw companion property. For
                ' example, ITEM_TEMPOPROCESSO reads ITEM_TEMPOPROCESSO_VALUE.
                If field.Formato = TipoFormato.Decimal OrElse field.Formato = TipoFormato.Inteiro Then
                    If field.FieldName.Equals("ITEM_TEMPOPROCESSO", StringComparison.InvariantCultureIgnoreCase) OrElse
            field.FieldName.Equals("ITEM_TEMPONAETAPA", StringComparison.InvariantCultureIgnoreCase) Then
                        fieldName = String.Format("{0}_VALUE", field.FieldName)
                    End If
                End If

                ' Only template columns contain this label. For bound columns lbl is Nothing, the
                ' cell keeps the DataField binding, and cellText is never shown.
                Dim lbl As Label = CType(e.Item.FindControl(String.Format("lbl{0}", field.FieldName)), Label)
                Dim cellText As String = CStr(ItemRow.GetMarkerPropertyValue(fieldName))

                If field.Formato <> TipoFormato.Texto Then
                    cellText = Listagens.Markers.GetFormattedValue(cellText, field.Formato)
                End If

                ' Non-text bound columns are in columnFormats, so their text goes through
                ' GetFormattedValue a second time with the same format.
                If columnFormats.ContainsKey(field.FieldName.Replace(" ", "_")) Then
                    cellText = Listagens.Markers.GetFormattedValue(cellText, columnFormats(field.FieldName.Replace(" ", "_")))
                End If

                Select Case field.FieldName
                    ' Two layouts. With two or more steps and at least one unattached, the label
                    ' is hidden and the placeholder gets one label per step. Otherwise the names
                    ' are joined with <br /> into the label text. For example, 3 steps with one
                    ' unattached give 3 labels, while 1 unattached step uses the text path.
                    Case "ITEM_ATTACHED"
                        ' Tooltip      
                        If ItemRow.StepItems IsNot Nothing AndAlso ItemRow.StepItems.Any() Then
                            Dim attachedUsers As New StringBuilder
                            Dim sep As String = ""

                            If ItemRow.StepItems.Count <> 1 AndAlso ItemRow.StepItems.Where(Function(i) i.AttUserId = 0).Any Then
                                lbl.Visible = False

                                Dim phAtts As PlaceHolder = CType(e.Item.FindControl(String.Format("ph{0}", field.FieldName)), PlaceHolder)

                                Dim attached As Integer = 1
                                For Each stepitem As MarkerItem.StepItemInfo In ItemRow.StepItems
                                    attachedUsers.AppendLine(sep)
                                    Dim lblStep As New Label

                                    ' The item id, step item id and a running counter keep each
                                    ' generated label ID distinct within the page.
                                    lblStep.ID = $"stepUser_{ItemRow.ItemWorkflowId}_{stepitem.StepItemId}_{attached}"

                                    ' The label is not in the control tree yet. So the client ID
                                    ' is built from the placeholder's ClientID with the
                                    ' placeholder's own ID removed, which leaves the container
                                    ' prefix, plus the label ID.
                                    Dim lblItemAttClientID As String = phAtts.ClientID.Replace(phAtts.ID, String.Empty) + lblStep.ClientID

                                    If Not stepitem.AttUserId = 0 Then
                                        lblStep.Text = sep & Services.Tools.GetUserName(stepitem.AttUserId)
                                    Else
                                        lblStep.Text = sep & Services.MngGlossary.GetText("notattached")

                                        ' The tooltip value is "itemWorkflowId|stepItemId", so the
                                        ' tooltip request can tell which step item it is for.
                                        myTooltipManager.TargetControls.Add(lblItemAttClientID, $"{ItemRow.ItemWorkflowId}|{stepitem.StepItemId}", True)

                                    End If

                                    ' The separator is empty for the first entry, so only later
                                    ' names get a leading <br />.
                                    sep = "<br />"

                                    phAtts.Controls.Add(lblStep)
                                    attached += 1
                                Next

                            Else
                                For Each stepitem As MarkerItem.StepItemInfo In ItemRow.StepItems
                                    attachedUsers.AppendLine(sep)
                                    If Not stepitem.AttUserId = 0 Then
                                        attachedUsers.Append(Services.Tools.GetUserName(stepitem.AttUserId))
                                    Else
                                        attachedUsers.Append(Services.MngGlossary.GetText("notattached"))
                                        If lbl IsNot Nothing Then
                                            myTooltipManager.TargetControls.Add(lbl.ClientID, $"{ItemRow.ItemWorkflowId}|{stepitem.StepItemId}", True)
                                        End If

                                    End If

                                    sep = "<br />"

                                Next


                                ' Replaces the formatted value; the label write at the end of the
                                ' loop shows it.
                                cellText = attachedUsers.ToString()
                            End If


                        End If

                    Case "ProcessSLA"
                        ' The column's OrderIndex is used directly as the row's cell index for
                        ' this and the following special columns.
                        Dim slaCol = grdLista.Columns.FindByUniqueName("ProcessSLA")

                        If Not String.IsNullOrWhiteSpace(ItemRow.ProcessSLAName) Then
                            ' The new template sets the text colour and a lower-case --sla-bg
                            ' variable, while the older template sets a background. For example,
                            ' "#3366CC" gives a background of RGBA(51,102,204,.2).
                            If Tools.IsNewTemplate() Then
                                CType(e.Item, TableRow).Cells(slaCol.OrderIndex).Attributes.Add("style", $"color:{ItemRow.ProcessSLAColor} !important;--sla-bg:{RGBAConverter(ColorTranslator.FromHtml(ItemRow.ProcessSLAColor)).ToLower()};")
                            Else
                                CType(e.Item, TableRow).Cells(slaCol.OrderIndex).Attributes.Add("style", "background-color: " & RGBAConverter(ColorTranslator.FromHtml(ItemRow.ProcessSLAColor)) & "; color: " & ItemRow.ProcessSLAColor & ";")
                            End If

                            CType(e.Item, TableRow).Cells(slaCol.OrderIndex).Text = ItemRow.ProcessSLAName
                        Else
                            CType(e.Item, TableRow).Cells(slaCol.OrderIndex).Text = "-"
                        End If

                    Case "ItemOwner"
                        Dim ownerCol = grdLista.Columns.FindByUniqueName("ItemOwner")
                        ' Prefers the stored owner name and falls back to a user-name lookup by
                        ' the ItemOwner id.
                        Dim thisItem As Objects.Listagem.MarkerItem = CType(e.Item.DataItem, Objects.Listagem.MarkerItem)

                        If Not String.IsNullOrWhiteSpace(ItemRow.ItemOwnerName) Then
                            CType(e.Item, TableRow).Cells(ownerCol.OrderIndex).Text = ItemRow.ItemOwnerName
                        Else
                            CType(e.Item, TableRow).Cells(ownerCol.OrderIndex).Text = Services.Tools.GetUserName(ItemRow.ItemOwner)
                        End If

                    Case "ITEM_ETAPASLA"
                        Dim etapaSLACol = grdLista.Columns.FindByUniqueName("ITEM_ETAPASLA")
                        ' With one step, the cell shows that step's SLA, or "-" when its id is not
                        ' in listSlas. With several steps, it builds an inner table with one row
                        ' per step. With no steps, the cell is left untouched.
                        If ItemRow.StepItems IsNot Nothing AndAlso ItemRow.StepItems.Any() Then
                            If ItemRow.StepItems.Count = 1 Then
                                Dim currentSLA As Objects.EtapaSla = listSlas.FirstOrDefault(Function(x) x.Id = ItemRow.StepItems.First().stepSLA)
                                If currentSLA IsNot Nothing Then
                                    If Tools.IsNewTemplate() Then
                                        CType(e.Item, TableRow).Cells(etapaSLACol.OrderIndex).Attributes.Add("style", $"color:{currentSLA.Cor} !important;--sla-bg:{RGBAConverter(ColorTranslator.FromHtml(currentSLA.Cor)).ToLower()};")
                                    Else
                                        CType(e.Item, TableRow).Cells(etapaSLACol.OrderIndex).Attributes.Add("style", "background-color: " & RGBAConverter(ColorTranslator.FromHtml(currentSLA.Cor)) & "; color: " & currentSLA.Cor & ";")
                                    End If
                                    CType(e.Item, TableRow).Cells(etapaSLACol.OrderIndex).Text = currentSLA.Nome
                                Else
                                    CType(e.Item, TableRow).Cells(etapaSLACol.OrderIndex).Text = "-"
                                End If
                            Else
                                Dim stepSlaItems As New StringBuilder()
                                stepSlaItems.AppendLine("<table width=""100%"">")
                                For Each item In ItemRow.StepItems
                                    Dim currentSLA As Objects.EtapaSla = listSlas.FirstOrDefault(Function(x) x.Id = item.stepSLA)
                                    ' The td tag is left open so that the older template can
                                    ' append its style attribute. The new template closes the tag
                                    ' and wraps the name in a styled div instead.
                                    stepSlaItems.Append("<tr><td class=""itemsladaetapa"" style=""border-width: 0px !important;margin: 0px !important;padding: 0px !important;"" ")
                                    If currentSLA IsNot Nothing Then
                                        If Tools.IsNewTemplate() Then
                                            stepSlaItems.AppendLine($">" & $"<div style=""color:{currentSLA.Cor} !important;--sla-bg:{RGBAConverter(ColorTranslator.FromHtml(currentSLA.Cor)).ToLower()};"">")
                                        Else
                                            stepSlaItems.Append($"style=""background-color:{RGBAConverter(ColorTranslator.FromHtml(currentSLA.Cor))};color:{currentSLA.Cor};"">")
                                        End If
                                        stepSlaItems.AppendLine($"{currentSLA.Nome}")
                                        If Tools.IsNewTemplate() Then
                                            stepSlaItems.AppendLine("</div>")
                                        End If

                                    Else
                                        stepSlaItems.AppendLine(">-")
                                    End If
                                    stepSlaItems.AppendLine("</td></tr>")
                                Next
                                stepSlaItems.AppendLine("</table>")
                                CType(e.Item, TableRow).Cells(etapaSLACol.OrderIndex).Text = stepSlaItems.ToString()
                            End If
                        End If

                    Case "Finished"
                        Dim finishedCol = grdLista.Columns.FindByUniqueName("Finished")

                        ' FinishedText wins when present. Otherwise the glossary text is chosen
                        ' from the Finished flag.
                        If Not String.IsNullOrWhiteSpace(ItemRow.FinishedText) Then
                            CType(e.Item, TableRow).Cells(finishedCol.OrderIndex).Text = ItemRow.FinishedText
                        Else
                            CType(e.Item, TableRow).Cells(finishedCol.OrderIndex).Text = IIf(ItemRow.Finished, Services.MngGlossary.GetText("finished"), Services.MngGlossary.GetText("notfinished"))
                        End If
                End Select

                ' Blank text never overwrites the label, so the EmptyDataValue placeholder
                ' remains.
                If lbl IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(cellText) Then
                    lbl.Text = cellText
                End If

            Next


            If Me.MarkerConfig.TipoListagem = "ALLOWDETAILS" Then
                ' The item, process and popup config ids are encrypted into the client call that
                ' opens the detail popup.
                Dim popUpDetails As String = String.Format("javascript:LoadItemPopUp('{0}','{1}','','{2}');", Library.Encryption.EncNumber(ItemRow.ItemWorkflowId), Library.Encryption.EncNumber(ItemRow.ProcessId), Library.Encryption.EncNumber(Me.PopUpConfigId))

                ' The LinkItem check covers every configured field, shown or not. Without any
                ' LinkItem field, the whole row is clickable.
                If Not Me.MarkerConfig.Campos.Where(Function(campo) campo.Formato = TipoFormato.LinkItem).Select(Function(campo) campo).Any Then
                    CType(e.Item, System.Web.UI.WebControls.WebControl).Attributes.Add("onClick", popUpDetails)
                Else
                    ' Cells start at index 2, and cell n maps to grid column n-2, so the first two
                    ' cells are skipped. Only bound columns get the click, and those registered as
                    ' LinkItem are excluded so that clicking their link does not also open the
                    ' popup.
                    For cellPos As Integer = 2 To CType(e.Item, TableRow).Cells.Count - 1
                        Dim fieldCol As GridBoundColumn = TryCast(grdLista.Columns(cellPos - 2), GridBoundColumn)
                        If fieldCol IsNot Nothing Then
                            If Not columnFormats.ContainsKey(fieldCol.UniqueName) OrElse columnFormats(fieldCol.UniqueName) <> TipoFormato.LinkItem Then
                                CType(e.Item, TableRow).Cells(cellPos).Attributes.Add("onClick", popUpDetails)
                            End If
                        End If
                    Next
                End If
            End If

            ' For each template column whose UniqueName equals the FieldName of a shown LinkItem
            ' field, the label text is turned into download links. The attachment list is fetched
            ' again for every such cell.
            For cellPos As Integer = 2 To CType(e.Item, TableRow).Cells.Count - 1
                Dim gridColumn As GridTemplateColumn = TryCast(grdLista.Columns(cellPos - 2), GridTemplateColumn)

                If gridColumn IsNot Nothing Then
                    Dim columnConfig As CampoListagem = Me.MarkerConfig.Campos.FirstOrDefault(Function(x) x.FieldName = gridColumn.UniqueName AndAlso x.Formato = TipoFormato.LinkItem)

                    If columnConfig IsNot Nothing Then

                        If columnConfig.Mostrar Then
                            Dim anexos = Services.ItemWorkflow.Anexo.List(ItemRow.ItemWorkflowId, , True, False)
                            ' Assumes the cell's first control is the label created by
                            ' DynDataTemplate.
                            Dim cellLbl As Label = CType(CType(e.Item, TableRow).Cells(cellPos).Controls(0), Label)
                            Dim anexoName As String = cellLbl.Text.Replace("<span class=""childitems"">", "").Replace("</span>", "")

                            Dim csrc = New FileDownloadSourceContext() With {.ItemId = ItemRow.ItemWorkflowId, .ContentId = ContentId}

                            ' Fixed role GUID passed to DownloadHandler.GetLink for every
                            ' attachment link in this list.
                            Dim role As Guid = New Guid("7B91ABE7-7A76-4DA6-BA03-84C825A3926B")

                            ' Single-anchor case. It takes the third '>'-separated piece and drops
                            ' "</a", so '<a x><i>doc.pdf</a>' yields "doc.pdf", which is then
                            ' matched against attachment display names. Text with fewer pieces
                            ' throws, and the outer Try logs it.
                            If anexoName IsNot Nothing AndAlso anexoName.StartsWith("<a") Then

                                anexoName = anexoName.Split(">")(2).Replace("</a", "")
                                Dim anexo As IWAnexo = anexos.FirstOrDefault(Function(x) x.Nome.Contains(anexoName))
                                If anexo IsNot Nothing Then
                                    cellLbl.Text = String.Format("<a href=""{0}"" target=""_blank"">{1}</a><br />", DownloadHandler.GetLink(Domain.Tools.Dados.GetItemPath(ItemRow.ItemWorkflowId) & anexo.NomeArquivo & "#" & anexo.Nome, role, csrc), anexo.Nome)
                                End If


                            ElseIf anexoName IsNot Nothing AndAlso anexoName.Contains("<br />") Then

                                ' Multi-file case. Each piece keeps the part after its last '-' if
                                ' it has one, otherwise after its last '_'. For example,
                                ' "123-report.pdf" becomes "report.pdf", which is matched against
                                ' stored file names. Unmatched pieces stay as plain text, and
                                ' blank ones are dropped.
                                Dim arquivos = Split(anexoName, "<br />")
                                Dim novoAnexoName As String = ""

                                For Each arquivo In arquivos

                                    Dim nomeAnexoborda As String = arquivo
                                    If nomeAnexoborda.Contains("-") OrElse nomeAnexoborda.Contains("_") Then
                                        Dim index As String() = CType(IIf(arquivo.Contains("-"), arquivo.Split("-"), arquivo.Split("_")), String())
                                        nomeAnexoborda = index(index.Length - 1).ToString()
                                    End If

                                    Dim anexo As IWAnexo = If(String.IsNullOrWhiteSpace(nomeAnexoborda), Nothing, anexos.FirstOrDefault(Function(x) x.NomeArquivo.Contains(nomeAnexoborda)))

                                    If anexo IsNot Nothing Then
                                        novoAnexoName += String.Format("<a href=""{0}"" target=""_blank"" >{1}</a><br />", DownloadHandler.GetLink(Domain.Tools.Dados.GetItemPath(ItemRow.ItemWorkflowId) & anexo.NomeArquivo & "#" & anexo.Nome, role, csrc), anexo.Nome)
                                    ElseIf Not String.IsNullOrWhiteSpace(arquivo) Then
                                        novoAnexoName += arquivo & "<br />"
                                    End If

                                Next

                                cellLbl.Text = String.Format("<span class=""childitems"">{0}</span>", novoAnexoName)

                            ElseIf anexoName IsNot Nothing AndAlso (anexoName.Contains("-") OrElse anexoName.Contains("_")) Then

                                ' Single-name case. The last '-' or '_' segment is matched against
                                ' stored file names. Files ending in "htm" are left unlinked.
                                Dim index As String() = CType(IIf(anexoName.Contains("-"), anexoName.Split("-"), anexoName.Split("_")), String())

                                anexoName = index(index.Length - 1).ToString()

                                Dim anexo As IWAnexo = anexos.FirstOrDefault(Function(x) x.NomeArquivo.Contains(anexoName))

                                If anexo IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(anexo.NomeArquivo) AndAlso Not anexo.NomeArquivo.EndsWith("htm") Then
                                    cellLbl.Text = String.Format("<a href=""{0}"" target=""_blank"">{1}</a><br />", DownloadHandler.GetLink(Domain.Tools.Dados.GetItemPath(ItemRow.ItemWorkflowId) & anexo.NomeArquivo & "#" & anexo.Nome, role, csrc), anexo.Nome)

                                End If

                            End If

                        End If

                    End If
                End If
            Next

            ' Runs last so that extra-column controls are added after the standard cells are
            ' filled.
            Me.AddCustomColumns(CType(e.Item, GridDataItem), ItemRow)

        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "Marker List", ex.ToString, Monitoring.EventCodes.WFWorkflowRenderError)
        End Try

    End Sub

    Private Sub WFMarkerList_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.PreRender

        ' Auto-loads only when the setting allows it (default on), the control is visible, no load
        ' happened yet in this request and the configuration asks to bind on load.
        If Settings.GetSetting(Of Boolean)("Lorvavex.Markers.AutoRefreshList", True) AndAlso Me.Visible AndAlso Not _ListRefreshed AndAlso Me.MarkerConfig.BindListOnLoad Then
            Me.LoadItemsList(False)
        End If

    End Sub

    Private Sub grdLista_ExcelExportCellFormatting(ByVal sender As Object, ByVal e As ExportCellFormattingEventArgs) Handles grdLista.ExportCellFormatting
        ' Blank cells, &nbsp cells and cells without a Cell are skipped. Text that parses as a
        ' date under the current culture is rewritten as yyyy-MM-dd HH:mm:ss, and
        ' mso-number-format gives the cell the same date format in the exported spreadsheet.
        If Not String.IsNullOrEmpty(e.Cell?.Text.Trim) AndAlso
            Not e.Cell.Text.StartsWith("&nbsp") Then
            Dim exportValue As System.DateTime
            If System.DateTime.TryParse(e.Cell.Text, exportValue) Then
                e.Cell.Style("mso-number-format") = "yyyy-MM-dd HH:mm:ss"
                e.Cell.Text = exportValue.ToString("yyyy-MM-dd HH:mm:ss")
            End If
        End If
    End Sub

#Region "Extensão interface - sob feedback!!"
    Private Function RGBAConverter(ByVal c As System.Drawing.Color) As String
        ' Same RGB with a fixed alpha of .2. For example, red 255,0,0 gives "RGBA(255,0,0,.2)".
        Return "RGBA(" & c.R.ToString() & "," & c.G.ToString() & "," & c.B.ToString() & ",.2)"
    End Function
    Private _configuredColumns As List(Of String) = Nothing
    ''' <summary>
    ''' Parsed lazily once per instance with blank entries removed, so "A;;B;" becomes A and B. It
    ''' is read only after AddCustomColumns has checked that CustomColumnsList is not blank.
    ''' </summary>
    Private ReadOnly Property ConfiguredColumns As IEnumerable(Of String)
        Get

            If _configuredColumns Is Nothing Then
                _configuredColumns = New List(Of String)
                _configuredColumns.AddRange(CustomColumnsList.Split(";"))
                _configuredColumns = _configuredColumns.Where(Function(c) Not String.IsNullOrWhiteSpace(c)).Select(Function(c) c).ToList()
            End If

            Return _configuredColumns
        End Get
    End Property

    ''' <summary>
    ''' With step items, the extra columns are appended once per step, with step id, step item id
    ''' and step start set on a shared params object, so a cell can receive one control per step.
    ''' Without steps they are appended once with item-level ids only. Errors are logged and the row
    ''' continues.
    ''' </summary>
    Private Sub AddCustomColumns(ByVal itemRow As GridDataItem, ByVal itemData As MarkerItem)
        Try

            If String.IsNullOrWhiteSpace(CustomColumnsList) Then
                Return
            End If

            Dim extraColumns As MarkerColumn() = Extentions.GetMarkerColumns()

            If extraColumns Is Nothing OrElse extraColumns.Count < 1 Then
                Return
            End If

            Dim ColumnParams = New MarkerColumn.ColumnParams() With {.ItemWorkflowId = itemData.ItemWorkflowId, .ProcessoId = itemData.ProcessId}

            If itemData.StepItems?.Any Then
                For Each stepitem As MarkerItem.StepItemInfo In itemData.StepItems

                    ColumnParams.EtapaItemId = stepitem.StepItemId
                    ColumnParams.EtapaId = stepitem.StepId
                    ColumnParams.InicioEtapa = stepitem.StepStart
                    AppendExtraColumns(extraColumns, ColumnParams, itemRow)

                Next
            Else
                AppendExtraColumns(extraColumns, ColumnParams, itemRow)
            End If


        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Raw, "WFMarker.ascx.AddCustomColumns()", ex.ToString(), Monitoring.EventCodes.WFWorkflowRenderError)
        End Try
    End Sub

    Private Sub AppendExtraColumns(ByVal extraColumns() As MarkerColumn, ByVal cellParams As MarkerColumn.ColumnParams, ByVal itemRow As GridDataItem)

        For Each extraColumn As MarkerColumn In extraColumns

            ' The cell is found by ColumnKey, so InitializeTable must have created a column with
            ' that UniqueName. The key check here is case-sensitive.
            If ConfiguredColumns.Contains(extraColumn.ColumnKey) Then
                Dim cellContent As Control = extraColumn.GetCellContent(cellParams)

                If cellContent IsNot Nothing Then
                    itemRow(extraColumn.ColumnKey).Controls.Add(cellContent)
                End If
            End If

        Next
    End Sub
#End Region

    ''' <param name="zerarIndice">True indica que o valor do índice deverá ser alterado para 0, em casos que a quantidade de registros diminuir por alguma alteração de preferência do usuário (ex.: quantidade de registros por página) e o tratamento deverá ser feito em WFMarkerList. Ou seja, deve apresentar a primeira página.</param>
    Public Sub grdLista_PageIndexChanged(ByVal sender As Object, ByVal e As GridPageChangedEventArgs, Optional ByVal zerarIndice As Boolean = False) Handles grdLista.PageIndexChanged

        ' With zerarIndice True only the index is reset and nothing reloads, so the caller must
        ' call LoadItemsList afterwards.
        If zerarIndice Then
            grdLista.CurrentPageIndex = 0
        Else
            Me.grdLista.CurrentPageIndex = e.NewPageIndex

            Me.LoadItemsList(False)
        End If

    End Sub

    Private Sub grdLista_SortCommand(ByVal sender As Object, ByVal e As GridSortCommandEventArgs) Handles grdLista.SortCommand
        ' Returns to the first page and maps ProcessSLA to ProcessSLAOrder. Clicking the stored
        ' field again flips the direction, and a new field takes the grid's proposed order, where
        ' anything but Descending counts as ascending. The built-in sort is cancelled so that
        ' LoadItemsList applies the order from MarkerConfig.
        grdLista.CurrentPageIndex = 0
        Dim orderBy As String = e.SortExpression
        If orderBy = "ProcessSLA" Then
            orderBy = "ProcessSLAOrder"
        End If
        If orderBy = Me.DataSortField Then
            Me.MarkerConfig.SortAscending = Not Me.MarkerConfig.SortAscending
        Else
            Me.MarkerConfig.SortField = orderBy
            Me.MarkerConfig.SortAscending = (e.NewSortOrder <> GridSortOrder.Descending)
        End If

        e.Canceled = True

        Me.LoadItemsList(False)

    End Sub

    Public Sub ExportExcel()
        Me.grdLista.ContentId = Me.ContentId

        ' Opens in a new window only when no file download provider is active. Nothing is exported
        ' when no rows are currently bound.
        Me.grdLista.ExportSettings.OpenInNewWindow = FileDownloadProvider.Current Is Nothing
        Me.grdLista.ExportSettings.FileName = "LorvavexReport"

        If Me.grdLista.Items.Count > 0 Then
            Me.grdLista.MasterTableView.ExportToExcel()
        End If

    End Sub

    ''' <summary>
    ''' Set by ExportCSV so that grdLista_GridExporting post-processes only the CSV exports started
    ''' here.
    ''' </summary>
    Private IsCSVExport As Boolean = False
    Public Sub ExportCSV()
        IsCSVExport = True
        Me.grdLista.ContentId = Me.ContentId

        Me.grdLista.ExportSettings.OpenInNewWindow = FileDownloadProvider.Current Is Nothing
        Me.grdLista.ExportSettings.FileName = "LorvavexReport"

        If Me.grdLista.Items.Count > 0 Then
            Me.grdLista.MasterTableView.ExportToCSV()
        End If

    End Sub

    Private Sub grdLista_GridExporting(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdLista.GridExporting
        Dim er = CType(e, GridExportingArgs)
        ' Optionally removes every quote first. It then splits the whole output on ';' and
        ' rewrites pieces that parse as dates and are not numeric to yyyy-MM-dd HH:mm:ss, quoted
        ' again unless quotes were removed. Because line breaks are not split points, the last
        ' value of a row and the first of the next share one piece.
        If er.ExportType.Equals(ExportType.Csv) Then
            If IsCSVExport Then
                If Settings.GetSetting(Of Boolean)("Lorvavex.RemoveCSVQuotes", False) Then
                    er.ExportOutput = er.ExportOutput.Replace("""", String.Empty)
                End If

                If IsCSVExport Then
                    Dim stText As String() = er.ExportOutput.Split(";")
                    Dim stList As List(Of String) = New List(Of String)
                    For Each stringItem In stText
                        If Not String.IsNullOrEmpty(stringItem.Trim) AndAlso
                            Not stringItem.StartsWith("&nbsp") Then

                            ' Pieces containing digits, a dot and digits, such as "12.50", are
                            ' kept as they are, so they are never date-parsed.
                            Dim rgx As New Regex("\d+\.\d+")
                            If rgx.IsMatch(stringItem.Replace("""", String.Empty)) Then
                                stList.Add(stringItem)
                            Else
                                Dim exportValue As System.DateTime
                                If System.DateTime.TryParse(stringItem.Replace("""", String.Empty), exportValue) AndAlso
                                    Not IsNumeric(stringItem.Replace("""", String.Empty)) Then
                                    stringItem = exportValue.ToString("yyyy-MM-dd HH:mm:ss")
                                    If Not Settings.GetSetting(Of Boolean)("Lorvavex.RemoveCSVQuotes", False) Then
                                        stringItem = String.Format("""{0}""", stringItem)
                                    End If
                                End If
                                stList.Add(stringItem)
                            End If
                        Else
                            stList.Add(stringItem)
                        End If
                    Next

                    er.ExportOutput = String.Join(";", stList.ToArray)
                End If

            End If

        End If
    End Sub

    ''' <summary>
    ''' For the bound column on ItemName, the exported cell gets the raw ItemName from the row's
    ''' data item instead of the rendered cell text.
    ''' </summary>
    Protected Sub grdLista_ExportCellFormatting(sender As Object, e As ExportCellFormattingEventArgs)

        If TypeOf e.FormattedColumn Is GridBoundColumn AndAlso
            CType(e.FormattedColumn, GridBoundColumn).DataField.Equals("ItemName") Then
            e.Cell.Text = CType(CType(e.Cell.Parent, GridItem).DataItem, Objects.Listagem.MarkerItem).ItemName
        End If

    End Sub

    ''' <summary>
    ''' Inverts the weighted brightness (0.299 R, 0.587 G, 0.114 B). Light colours yield black and
    ''' dark ones white. For example, white gives 1 - 255/255 = 0, which is below 0.5, so the result
    ''' is black.
    ''' </summary>
    Public Function GetContrastColor(htmlColor As String) As String

        Dim c As Color = ColorTranslator.FromHtml(htmlColor)

        Dim level As Integer = 0
        Dim luminance = 1 - (0.299 * c.R + 0.587 * c.G + 0.114 * c.B) / 255

        If luminance < 0.5 Then
            level = 0
        Else
            level = 255
        End If

        Return ColorTranslator.ToHtml(Color.FromArgb(level, level, level))

    End Function

    Private Structure ValueInfo
        Public index As Integer
        Public FieldName As String
        Public FieldValue As String
    End Structure

End Class
