' Provides the editor for one workspace configuration, which the query string identifies by an
' encrypted ID. On the first request the decrypted number is assigned to ContentId. Its setter
' stores the number in view state and calls RestoreValues, which loads the configuration,
' localizes the labels, fills the field grid and the lists, and reselects the stored choices. The
' configuration object and the step filter stay in view state across postbacks, and the handlers
' for drag-drop, tab clicks, marker and process selection, and step add and remove all edit that
' shared state. On OK, SaveValues copies the controls back into the configuration, the panel and
' marker rules are checked, and the object is persisted before the editor closes.
Imports Telerik.Web.UI
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.AreadeTrabalho

Partial Class WFAreaTrabalho1
    Inherits System.Web.UI.Page

#Region "Declarações"
    ''' <summary>
    ''' Returns 0 until a value has been stored. The setter stores the value before calling
    ''' RestoreValues because RestoreValues reads ContentId to fetch the configuration. Every
    ''' assignment rebuilds the whole form, so it should happen only once per configuration.
    ''' </summary>
    Private Property ContentId As Integer
        Get
            If ViewState("ContentId") Is Nothing Then
                Return 0
            Else
                Return CType(ViewState("ContentId"), Integer)
            End If
        End Get
        Set(value As Integer)
            ViewState.Add("ContentId", value)

            RestoreValues()
        End Set
    End Property

    ''' <summary>
    ''' The configuration being edited lives in view state between postbacks. Handlers change its
    ''' members in place through this getter, and SaveValues writes the control values into the same
    ''' object before it is persisted.
    ''' </summary>
    Private Property ItemConfig As Configuracao
        Get
            Return CType(ViewState("ItemConfig"), Configuracao)
        End Get
        Set(value As Configuracao)
            ViewState.Add("ItemConfig", value)
        End Set
    End Property

    ''' <summary>
    ''' Assigning this property re-renders the step table. AddStep and RemoveStep change the object
    ''' without going through the setter, so their callers call LoadStepsTable themselves.
    ''' </summary>
    Private Property SelectedSteps As FilterProcessSteps
        Get
            Return CType(ViewState("SelectedSteps"), FilterProcessSteps)
        End Get
        Set(value As FilterProcessSteps)
            ViewState.Add("SelectedSteps", value)

            LoadStepsTable()
        End Set
    End Property
#End Region

#Region "Page Load"
    ''' <summary>
    ''' The form is filled only on the first request, and postbacks rely on view state. Without an
    ''' ID, RestoreValues is never called and ItemConfig stays Nothing.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Not IsPostBack Then
            If Not String.IsNullOrEmpty(Request("ID")) Then
                ContentId = Library.Encryption.DecNumber(Request("ID"))
            End If
        End If
        Page.Title = GetText("workspaceconfig")
    End Sub
#End Region

    Private Function GetText(itemKey As String) As String
        Return MngGlossary.GetText(itemKey)
    End Function

    ''' <summary>
    ''' Adds items to lstCarregamento and selStepFilter without clearing them first, so it must run
    ''' only once per form load; RestoreValues is where it runs.
    ''' </summary>
    Private Sub LoadLabels()
        lblSearchType.Text = GetText("searchtype")
        lblTitMeusObs.Text = $"{GetText("zmyitems")} / {GetText("zobservers")}"
        lbltitle.Text = GetText("workspace")
        lblpaineis.Text = GetText("showpannels")
        lblCarregamento.Text = GetText("onload")
        ' The values "0" to "3" are what RestoreValues matches against the numeric AcaoInicial and
        ' what SaveValues casts back to TipoAcaoInicial.
        lstCarregamento.Items.Add(New ListItem(GetText("nolist"), 0.ToString))
        lstCarregamento.Items.Add(New ListItem(GetText("loadinbox"), 1.ToString))
        lstCarregamento.Items.Add(New ListItem(GetText("loadmyitems"), 2.ToString))
        lstCarregamento.Items.Add(New ListItem(GetText("loadobservers"), 3.ToString))
        lblTamPagina.Text = GetText("pagesize")
        lblIntervalo.Text = GetText("updateinterval")
        lblLargura.Text = GetText("listwidth")
        lblAltura.Text = GetText("listheight")
        chkCustom.Text = GetText("allowfieldsel")
        chkExport.Text = GetText("allowexport")
        chkExportHistory.Text = GetText("allowexporthistory")
        chkLote.Text = GetText("enablebatch")
        chkFinalizados.Text = GetText("allowfinished")
        btnok.Text = GetText("msgok")
        btncancel.Value = GetText("cancel")
        vlTamPagina.ErrorMessage = GetText("errnumeric")
        vlIntervalo.ErrorMessage = GetText("errnumeric")
        vlLargura.ErrorMessage = GetText("errnumeric")
        vlAltura.ErrorMessage = GetText("errnumeric")
        chkPriorityInbox.Text = GetText("chgpriorityinbox")
        chkPriorityObs.Text = GetText("chgpriorityobs")
        chkExclusao.Text = GetText("allowdelete")
        chkVinculo.Text = GetText("allowattdet")
        chkGroupItems.Text = GetText("groupitems")
        chkExec.Text = GetText("execlist")
        grdCampos.Columns.FindByUniqueNameSafe("NomeCampo").HeaderText = GetText("field")
        grdCampos.Columns.FindByUniqueNameSafe("Mostrar").HeaderText = GetText("show")
        grdCampos.Columns.FindByUniqueNameSafe("Opcional").HeaderText = GetText("msgopt")
        grdCampos.Columns.FindByUniqueNameSafe("Filtrar").HeaderText = GetText("allowfilter")
        grdCampos.Columns.FindByUniqueNameSafe("TituloCampo").HeaderText = GetText("fieldtitle")
        grdCampos.Columns.FindByUniqueNameSafe("ToolTip").HeaderText = GetText("tooltip")
        lblSort.Text = GetText("listorder")
        lblSortColumn.Text = GetText("orderby")
        chkDescending.Text = GetText("descending")
        chkShowInbox.Text = GetText("zinbox")
        chkShowMyItems.Text = GetText("zmyitems")
        chkShowOutlook.Text = GetText("zobservers")
        lblTitListagem.Text = GetText("list")
        lblTitInbox.Text = GetText("zinbox")
        lblTitPaineis.Text = GetText("pannels")
        chkImportant.Text = GetText("allowimportant")
        ' Only the grouping tab (index 2) posts back, because tbConfig_TabClick builds its field
        ' list on the server from the current grid rows.
        tbConfig.Tabs(0).Text = GetText("fields")
        tbConfig.Tabs(0).PostBack = False
        tbConfig.Tabs(1).Text = GetText("list")
        tbConfig.Tabs(1).PostBack = False
        tbConfig.Tabs(2).Text = GetText("grouping")
        tbConfig.Tabs(2).PostBack = True
        tbConfig.Tabs(3).Text = GetText("filters")
        tbConfig.Tabs(3).PostBack = False
        tbConfig.Tabs(4).Text = GetText("itemwindow")
        tbConfig.Tabs(4).PostBack = False
        lblTitGroups.Text = GetText("grouping")
        chkGroupParent.Text = GetText("groupparent")
        chkGroupProcess.Text = GetText("groupproc")
        chkGroupSLAP.Text = GetText("groupslap")
        chkGroupSLAS.Text = GetText("groupslas")
        lblFieldGroup.Text = GetText("groupprop")
        lblMarkerGroup.Text = GetText("groupmarker")
        chkBasicSearch.Text = GetText("simplesearch")
        chkAdvancedSearch.Text = GetText("advsearch")
        lblFormaVisualizacao.Text = GetText("vismode")
        lblFilterProcess.Text = GetText("filterproc")
        lblFilterMarker.Text = GetText("filtermkr")
        lblTemplates.Text = GetText("popupcfg")
        ' The localized filterby text is a format string, and the lowercased word for a step fills
        ' its placeholder.
        lblFilterStep.Text = String.Format(GetText("filterby"), GetText("wfstep").ToLower)
        selStepFilter.Items.Add(New ListItem(GetText("addselsteps"), "ADDSTEP"))
        selStepFilter.Items.Add(New ListItem(GetText("excludeselsteps"), "EXCLUDESTEP"))
        selStepFilter.SelectedIndex = 0
        lblFilterValue.Text = GetText("valuefilter")
    End Sub

#Region "Restore Values"
    ''' <summary>
    ''' LoadLabels runs first so lstCarregamento has its items before one is selected, and
    ''' BindCampos runs before the sort, marker, process and template selections because it fills
    ''' those lists.
    ''' </summary>
    Private Sub RestoreValues()
        LoadLabels()

        ItemConfig = Configuration.AreaDeTrabalho.GetInfo(ContentId)

        With ItemConfig
            chkExport.Checked = .PermitirExportacao
            chkExportHistory.Checked = .PermitirExportacaoHistorico
            ' The history-export cell is shown only when a boolean application setting is true,
            ' and the setting defaults to false.
            tdExportHistory.Visible = Library.Settings.GetSetting(Of Boolean)("Lorvavex.AllowHistoryDownload", False)
            chkCustom.Checked = .PermitirSelecao
            chkPriorityInbox.Checked = .PermitirTrocaPrioridadeInbox
            chkPriorityObs.Checked = .PermitirTrocaPrioridadeObs
            chkExclusao.Checked = .PermitirExclusao
            chkImportant.Checked = .PermitirImportant
            chkVinculo.Checked = .MostrarVinculo
            txtTamPagina.Text = .TamanhodaPagina
            txtIntervalo.Text = .IntervaloAtualizacao
            txtLargura.Text = .LarguraLista
            txtAltura.Text = .AlturaLista
            chkLote.Checked = .HabilitarLote
            chkFinalizados.Checked = .PermitirFinalizados
            chkGroupItems.Checked = .AgruparItens
            chkExec.Checked = .PossiveisExecutores
            chkShowInbox.Checked = .MostrarCaixaEntrada
            chkShowMyItems.Checked = .MostrarMeusItens
            chkShowOutlook.Checked = .MostrarObservadores
            lstCarregamento.ClearSelection()
            ' The enum's numeric value is matched against the item values "0" to "3".
            lstCarregamento.Items.FindByValue(CInt(.AcaoInicial)).Selected = True
            chkGroupParent.Checked = .AgruparOrigem
            chkGroupProcess.Checked = .AgruparProcesso
            chkGroupSLAP.Checked = .AgruparSLAProcesso
            chkGroupSLAS.Checked = .AgruparSLAEtapa
            chkBasicSearch.Checked = .PermitirBuscaSimples
            chkAdvancedSearch.Checked = .PermitirBuscaAvancada

            BindCampos()
            ' SortColumn is stored as a column name plus ":ASC" or ":DESC". For example
            ' "STARTDATE:DESC" checks Descending and selects the "STARTDATE" item, while an empty
            ' value keeps the default-order entry at index 0.
            ddlSortColumn.SelectedIndex = 0
            If Not String.IsNullOrWhiteSpace(.SortColumn) Then
                Me.chkDescending.Checked = .SortColumn.EndsWith(":DESC")
                Dim sortColumn As String = .SortColumn.Replace(":DESC", String.Empty).Replace(":ASC", String.Empty)
                If Me.ddlSortColumn.Items.FindByValue(sortColumn) IsNot Nothing Then
                    Me.ddlSortColumn.ClearSelection()
                    Me.ddlSortColumn.Items.FindByValue(sortColumn).Selected = True
                End If
            End If
            ' Group marker and view mode are matched against item text, not item value. A stored
            ' value with no matching item leaves the list cleared.
            If Not String.IsNullOrWhiteSpace(.AgruparMarcador) Then
                Me.ddlGroupMarkers.ClearSelection()
                If (Me.ddlGroupMarkers.Items.FindByText(.AgruparMarcador) IsNot Nothing) Then
                    Me.ddlGroupMarkers.Items.FindByText(.AgruparMarcador).Selected = True
                End If
            End If
            If Not String.IsNullOrWhiteSpace(.FormaVisualizacao) Then
                Me.ddlFormaVisualizacao.ClearSelection()
                If (Me.ddlFormaVisualizacao.Items.FindByText(.FormaVisualizacao) IsNot Nothing) Then
                    Me.ddlFormaVisualizacao.Items.FindByText(.FormaVisualizacao).Selected = True
                End If
            End If
            If Me.ddlFilterProcess.Items.FindByValue(.FiltrarProcesso) IsNot Nothing Then
                Me.ddlFilterProcess.ClearSelection()
                Me.ddlFilterProcess.Items.FindByValue(.FiltrarProcesso).Selected = True
            End If
            ' FiltrarMarcador holds the marker and its value separated by "þ", so "Priority" and
            ' "High" are stored as "PriorityþHigh". A value without the separator counts as no
            ' filter and hides the value list.
            If String.IsNullOrWhiteSpace(.FiltrarMarcador) OrElse Not .FiltrarMarcador.Contains("þ") Then
                Me.ddlFilterMarker.SelectedIndex = 0
                Me.ddlMarkerValue.Visible = False
            Else
                Dim selectedMarker As String = .FiltrarMarcador.Split("þ"c)(0)
                Dim selectedvalue As String = .FiltrarMarcador.Split("þ"c)(1)

                If Me.ddlFilterMarker.Items.FindByValue(selectedMarker) IsNot Nothing Then
                    Me.ddlFilterMarker.ClearSelection()
                    Me.ddlFilterMarker.Items.FindByValue(selectedMarker).Selected = True
                    ' The value list must be filled for the chosen marker before the stored value
                    ' can be selected in it.
                    LoadMarkerValues()
                    If Me.ddlMarkerValue.Items.FindByValue(selectedvalue) IsNot Nothing Then
                        Me.ddlMarkerValue.ClearSelection()
                        Me.ddlMarkerValue.Items.FindByValue(selectedvalue).Selected = True
                    End If
                    Me.ddlMarkerValue.Visible = True
                End If
            End If
            ' Clears the field filter first so a missing or malformed stored value leaves it
            ' empty.
            Me.ddlValues.ClearSelection()
            Me.ddlCompare.ClearSelection()
            Me.txtCompareValue.Text = String.Empty
            If Not String.IsNullOrWhiteSpace(.FiltrarCampo) Then
                ' FiltrarCampo holds field identifier, operator and value separated by "|", such
                ' as "FIELD|>=|10". Any other number of parts leaves the filter cleared.
                Dim splittedValue As String() = .FiltrarCampo.Split("|"c)
                If splittedValue.Count = 3 Then
                    If Me.ddlValues.Items.FindByValue(splittedValue(0)) IsNot Nothing Then
                        Me.ddlValues.Items.FindByValue(splittedValue(0)).Selected = True
                    End If
                    If Me.ddlCompare.Items.FindByValue(splittedValue(1)) IsNot Nothing Then
                        Me.ddlCompare.Items.FindByValue(splittedValue(1)).Selected = True
                    End If
                    Me.txtCompareValue.Text = splittedValue(2)
                End If
            End If
            If Not String.IsNullOrWhiteSpace(.PopUpTemplate) AndAlso Me.ddlTemplates.Items.FindByValue(.PopUpTemplate) IsNot Nothing Then
                Me.ddlTemplates.ClearSelection()
                Me.ddlTemplates.Items.FindByValue(.PopUpTemplate).Selected = True
            End If
            ' This assignment also renders the step table through the SelectedSteps setter.
            SelectedSteps = .FilterProcessStep
            If SelectedSteps IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(SelectedSteps.FilterType) AndAlso selStepFilter.Items.FindByValue(SelectedSteps.FilterType) IsNot Nothing Then
                selStepFilter.ClearSelection()
                selStepFilter.Items.FindByValue(SelectedSteps.FilterType).Selected = True
            End If
        End With
    End Sub

    Private Sub ddlFilterMarker_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlFilterMarker.SelectedIndexChanged
        LoadMarkerValues()
    End Sub

    ''' <summary>
    ''' The empty "do not filter" entry hides the value list. Any other marker rebinds the list with
    ''' that marker's values, which replaces the previous items.
    ''' </summary>
    Private Sub LoadMarkerValues()
        If String.IsNullOrWhiteSpace(Me.ddlFilterMarker.SelectedValue) Then
            Me.ddlMarkerValue.Visible = False
            Exit Sub
        End If
        Me.ddlMarkerValue.Visible = True
        Me.ddlMarkerValue.DataSource = Configuration.Marker.ListValues(Me.ddlFilterMarker.SelectedValue).ToList
        Me.ddlMarkerValue.DataBind()
    End Sub

    ''' <summary>
    ''' Rebuilds every list that depends on the field set. The grid is ordered by Ordem, and
    ''' ddlValues offers only fields with PodePreFiltrar, sorted by name, after an empty
    ''' placeholder. Lists are cleared or rebound before being filled, so the method can run again
    ''' after a row drop, but it resets the marker lists to index 0, which is why callers reselect
    ''' their choices afterwards.
    ''' </summary>
    Private Sub BindCampos()
        Me.grdCampos.DataSource = From c In ItemConfig.Campos Select c Order By c.Ordem
        Me.grdCampos.DataBind()

        Me.ddlValues.DataTextField = "NomeCampo"
        Me.ddlValues.DataValueField = "Identificador"
        Me.ddlValues.DataSource = From c In ItemConfig.Campos Where c.PodePreFiltrar Select c Order By c.NomeCampo
        Me.ddlValues.DataBind()
        Me.ddlValues.Items.Insert(0, New ListItem("Selecione", ""))

        Me.ddlCompare.Items.Clear()
        Me.ddlCompare.Items.Add(New ListItem("=", "="))
        Me.ddlCompare.Items.Add(New ListItem("<>", "<>"))
        Me.ddlCompare.Items.Add(New ListItem(">", ">"))
        Me.ddlCompare.Items.Add(New ListItem(">=", ">="))
        Me.ddlCompare.Items.Add(New ListItem("<", "<"))
        Me.ddlCompare.Items.Add(New ListItem("<=", "<="))
        ' "Vazio" and "Preenchido" stand for empty and filled, so these two operators send NULL
        ' and NOTNULL and need no comparison value.
        Me.ddlCompare.Items.Add(New ListItem("Vazio", "NULL"))
        Me.ddlCompare.Items.Add(New ListItem("Preenchido", "NOTNULL"))

        ddlSortColumn.Items.Clear()
        ddlSortColumn.Items.Add(New ListItem(GetText("defaultorder"), ""))

        ' Fields whose identifier starts with "link", in any case, cannot be sort columns. Each
        ' item's value is the sort name from FixFieldNameForSort, not the raw identifier.
        For Each fieldConfig In From c In ItemConfig.Campos Where Not c.Identificador.StartsWith("link", StringComparison.InvariantCultureIgnoreCase) Order By c.NomeCampo, c.Ordem Select c
            ddlSortColumn.Items.Add(New ListItem(fieldConfig.NomeCampo, FixFieldNameForSort(fieldConfig.Identificador)))
        Next


        Me.ddlGroupMarkers.DataSource = Configuration.Marker.ListNames
        Me.ddlGroupMarkers.DataBind()
        Me.ddlGroupMarkers.Items.Insert(0, New ListItem(GetText("donotgroup"), ""))
        Me.ddlGroupMarkers.SelectedIndex = 0

        Me.ddlFormaVisualizacao.Items.Clear()
        Me.ddlFormaVisualizacao.Items.Add(New ListItem(GetText("tiles"), "TILES"))
        Me.ddlFormaVisualizacao.Items.Add(New ListItem(GetText("piechart"), "PIECHART"))

        Me.ddlFilterMarker.DataSource = Configuration.Marker.ListNames
        Me.ddlFilterMarker.DataBind()
        Me.ddlFilterMarker.Items.Insert(0, New ListItem(GetText("donotfilter"), ""))
        Me.ddlFilterMarker.SelectedIndex = 0

        ' "0" is the no-process-filter value that SaveValues stores as FiltrarProcesso, and the
        ' step-filter process list is filled from the same source.
        Me.ddlFilterProcess.DataSource = Services.Processo.List(0, True)
        Me.ddlFilterProcess.DataTextField = "Nome"
        Me.ddlFilterProcess.DataValueField = "Id"
        Me.ddlFilterProcess.DataBind()
        Me.ddlFilterProcess.Items.Insert(0, New ListItem(GetText("donotfilter"), "0"))
        LoadStepProcessOptions()

        Me.ddlTemplates.Items.Clear()
        ' An empty value means the default popup template, and the others use each configuration's
        ' alias as both text and value.
        Me.ddlTemplates.Items.Add(New ListItem(GetText("usedefault"), ""))
        For Each pageConfig In Configuration.AreaDeTrabalho.PopUpConfig.List
            Me.ddlTemplates.Items.Add(New ListItem(pageConfig.ConfigAlias, pageConfig.ConfigAlias))
        Next
    End Sub

    ''' <summary>
    ''' Builds the grouping choices from the current grid rows rather than from ItemConfig, so
    ''' unsaved Show and title edits count. Only shown rows with a non-empty group field name
    ''' qualify. The label is the title if present, else the tooltip, else the identifier, so a row
    ''' with no title and tooltip "Due" appears as "Due". The list is sorted by label, and the
    ''' stored AgruparCampo is reselected when present.
    ''' </summary>
    Private Sub LoadGroupFields()
        Dim FieldList As New List(Of ListItem)
        For Each item As GridDataItem In grdCampos.Items
            Dim hidden As HiddenField = CType(item.FindControl("agrupamento"), HiddenField)

            If Not String.IsNullOrWhiteSpace(hidden.Value) AndAlso CType(item.FindControl("chkMostrar"), CheckBox).Checked Then
                Dim identificador As HiddenField = CType(item.FindControl("identificador"), HiddenField)
                Dim titulo As TextBox = CType(item.FindControl("txtTitulo"), TextBox)
                Dim tooltip As TextBox = CType(item.FindControl("txtTooltip"), TextBox)
                If Not String.IsNullOrWhiteSpace(titulo.Text) Then
                    FieldList.Add(New ListItem(titulo.Text, hidden.Value))
                ElseIf Not String.IsNullOrWhiteSpace(tooltip.Text) Then
                    FieldList.Add(New ListItem(tooltip.Text, hidden.Value))
                Else
                    FieldList.Add(New ListItem(identificador.Value, hidden.Value))
                End If
            End If
        Next
        Me.ddlGroupFields.Items.Clear()
        Me.ddlGroupFields.Items.Add(New ListItem(GetText("donotgroup"), ""))
        Me.ddlGroupFields.Items.AddRange(FieldList.Select(Function(l) l).OrderBy(Function(l) l.Text).ToArray)
        If Me.ddlGroupFields.Items.FindByValue(ItemConfig.AgruparCampo) IsNot Nothing Then
            Me.ddlGroupFields.ClearSelection()
            Me.ddlGroupFields.Items.FindByValue(ItemConfig.AgruparCampo).Selected = True
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Index 2 is the grouping tab, the only one set to post back in LoadLabels.
    ''' </summary>
    Private Sub tbConfig_TabClick(sender As Object, e As Telerik.Web.UI.RadTabStripEventArgs) Handles tbConfig.TabClick
        If e.Tab.Index = 2 Then
            LoadGroupFields()
        End If
    End Sub

    ''' <summary>
    ''' Maps field identifiers to the column names used for sorting, such as "INICIO" to
    ''' "STARTDATE". Identifiers starting with ITEMPARAM lose every "ITEM" after uppercasing, so
    ''' "ItemParam3" becomes "PARAM3". A blank name is returned unchanged.
    ''' </summary>
    Private Function FixFieldNameForSort(name As String) As String
        If String.IsNullOrWhiteSpace(name) Then Return name
        Select Case name
            Case "PROCESSO" : Return "NOMEPROCESSO"
            Case "ETAPA" : Return "NOMEETAPA"
            Case "STATUS" : Return "ITEMSTATUS"
            Case "INICIO" : Return "STARTDATE"
            Case "INICIOETAPA" : Return "STEPSTART"
            Case "USUARIOVINCULADO" : Return "RESPONSAVEL"
            Case Else
                If name.StartsWith("ITEMPARAM", StringComparison.InvariantCultureIgnoreCase) Then
                    Return name.ToUpper.Replace("ITEM", String.Empty)
                Else
                    Return name
                End If
        End Select
    End Function

    ''' <summary>
    ''' Header and footer rows are skipped. The identificador hidden field is the key SaveListValues
    ''' and RowDrop use to find the field, and agrupamento carries FieldName for LoadGroupFields.
    ''' </summary>
    Private Sub grdCampos_ItemDataBound(sender As Object, e As Telerik.Web.UI.GridItemEventArgs) Handles grdCampos.ItemDataBound
        If e.Item.ItemType = Telerik.Web.UI.GridItemType.AlternatingItem OrElse e.Item.ItemType = Telerik.Web.UI.GridItemType.Item Then
            Dim campo As CampoListagem = CType(e.Item.DataItem, CampoListagem)

            CType(e.Item.FindControl("identificador"), HiddenField).Value = campo.Identificador
            CType(e.Item.FindControl("agrupamento"), HiddenField).Value = campo.FieldName
            CType(e.Item.FindControl("lblCampo"), Label).Text = campo.NomeCampo
            e.Item.ToolTip = campo.Observacao
            CType(e.Item.FindControl("txtTitulo"), TextBox).Text = campo.TituloCampo
            CType(e.Item.FindControl("chkMostrar"), CheckBox).Checked = campo.Mostrar
            CType(e.Item.FindControl("chkOpcional"), CheckBox).Checked = campo.Opcional
            Dim chkFiltrar As CheckBox = CType(e.Item.FindControl("chkFiltrar"), CheckBox)
            ' The Filter checkbox is hidden for fields that cannot be filtered, and SaveListValues
            ' also skips reading it for them.
            If campo.PodeFiltrar Then
                chkFiltrar.Visible = True
                chkFiltrar.Checked = campo.Filtrar
            Else
                chkFiltrar.Visible = False
            End If
            CType(e.Item.FindControl("txtTooltip"), TextBox).Text = campo.Tooltip
        End If
    End Sub

    ''' <summary>
    ''' Grid edits are saved into ItemConfig first so the rebind at the end does not lose them.
    ''' DropIndex starts as the destination row's zero-based index, plus one when dropping below it.
    ''' </summary>
    Private Sub grdCampos_RowDrop(sender As Object, e As Telerik.Web.UI.GridDragDropEventArgs) Handles grdCampos.RowDrop
        SaveListValues()

        Dim DropIndex As Integer
        If e.DropPosition = GridItemDropPosition.Below Then
            DropIndex = e.DestDataItem.ItemIndex + 1
        Else
            DropIndex = e.DestDataItem.ItemIndex
        End If

        ' Example: with fields of Ordem 1 to 5, dragging field 2 below row index 3 gives DropIndex
        ' 4. Removing field 2 leaves Ordem 1, 3, 4, 5, and Ordem 5 sits at index 3, so field 2 is
        ' inserted there, giving 1, 3, 4, 2, 5.
        Dim orderedFields As List(Of CampoListagem) = (From c In ItemConfig.Campos Select c Order By c.Ordem).ToList
        ' remove all dragged items from the collection
        Dim draggedItems As New List(Of CampoListagem)()
        For Each item As GridDataItem In e.DraggedItems
            Dim draggedItem As CampoListagem = (From c In orderedFields Where c.Identificador = CType(item.FindControl("identificador"), HiddenField).Value Select c).FirstOrDefault
            draggedItems.Add(draggedItem)
            orderedFields.Remove(draggedItem)
        Next
        ' determine which index corresponds to the drop position
        For i = 0 To orderedFields.Count - 1
            ' Ordem is one-based and equals the grid row index plus one after SaveListValues, so
            ' DropIndex + 1 is the Ordem of the row the drop lands before.
            If orderedFields(i).Ordem = DropIndex + 1 Then
                DropIndex = i
                Exit For
            End If
        Next
        ' When no field matches, as when dropping below the last row, the index is clamped so the
        ' dragged items go to the end.
        If DropIndex > orderedFields.Count Then DropIndex = orderedFields.Count
        ' insert all dragged items in the collection
        For i = draggedItems.Count - 1 To 0 Step -1
            orderedFields.Insert(DropIndex, draggedItems(i))
        Next

        ' update each record with its new index and update grid values
        For i = 0 To orderedFields.Count - 1
            ' Renumbers the whole list 1 to n so Ordem has no gaps or duplicates after the move.
            orderedFields(i).Ordem = i + 1
        Next

        'Executa o Bind
        Dim keptLists As ListControl() = {ddlSortColumn, ddlGroupMarkers, ddlFilterMarker, ddlValues, ddlCompare, ddlFormaVisualizacao, ddlTemplates, ddlFilterProcess, ddlFilterStepProcess}
        ' BindCampos rebuilds these lists and resets their selections, so the current values are
        ' captured first and reselected afterwards where they still exist.
        Dim keptValues As String() = keptLists.Select(Function(l) l.SelectedValue).ToArray
        ItemConfig.Campos = orderedFields
        BindCampos()
        For i = 0 To keptLists.Length - 1
            If keptLists(i).Items.FindByValue(keptValues(i)) IsNot Nothing Then
                keptLists(i).ClearSelection()
                keptLists(i).Items.FindByValue(keptValues(i)).Selected = True
            End If
        Next
    End Sub

#Region "Save Data"

    ''' <summary>
    ''' SaveValues runs first so the checks below see the form's values. A failed check shows an
    ''' alert and returns without persisting, which leaves the editor open.
    ''' </summary>
    Private Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        Try
            SaveValues()
            ' At least one of the three panels must be shown.
            If Not ItemConfig.MostrarCaixaEntrada AndAlso Not ItemConfig.MostrarMeusItens AndAlso Not ItemConfig.MostrarObservadores Then
                Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", $"alert('{GetText("selpanel")}');", True)
                Exit Sub
            End If
            ' Grouping by a marker and filtering by a marker cannot both be set.
            If Not String.IsNullOrWhiteSpace(ItemConfig.AgruparMarcador) AndAlso Not String.IsNullOrWhiteSpace(ItemConfig.FiltrarMarcador) Then
                Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", $"alert('{GetText("errmkrfilter")}');", True)
                Exit Sub
            End If
            ' Moves the initial list to a panel that is shown, preferring inbox, then my items,
            ' then observers. For example, observers hidden with inbox shown turns
            ' ListaObservadores into ListaCaixaEntrada. Any other initial action is left as is.
            Select Case ItemConfig.AcaoInicial
                Case TipoAcaoInicial.ListaCaixaEntrada
                    If Not ItemConfig.MostrarCaixaEntrada Then
                        If ItemConfig.MostrarMeusItens Then
                            ItemConfig.AcaoInicial = TipoAcaoInicial.ListaItensUsuario
                        Else
                            ItemConfig.AcaoInicial = TipoAcaoInicial.ListaObservadores
                        End If
                    End If
                Case TipoAcaoInicial.ListaItensUsuario
                    If Not ItemConfig.MostrarMeusItens Then
                        If ItemConfig.MostrarCaixaEntrada Then
                            ItemConfig.AcaoInicial = TipoAcaoInicial.ListaCaixaEntrada
                        Else
                            ItemConfig.AcaoInicial = TipoAcaoInicial.ListaObservadores
                        End If
                    End If
                Case TipoAcaoInicial.ListaObservadores
                    If Not ItemConfig.MostrarObservadores Then
                        If ItemConfig.MostrarCaixaEntrada Then
                            ItemConfig.AcaoInicial = TipoAcaoInicial.ListaCaixaEntrada
                        Else
                            ItemConfig.AcaoInicial = TipoAcaoInicial.ListaItensUsuario
                        End If
                    End If
            End Select

            Configuration.AreaDeTrabalho.SaveInfo(ItemConfig)
            EditorManager1.CloseRefresh()
        Catch ex As Exception
            ' Any exception, including one from the service save, becomes a generic save-error
            ' alert, and the editor stays open.
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", $"alert('{GetText("errsave")}');", True)
        End Try
    End Sub

    ''' <summary>
    ''' Copies every control into ItemConfig and then copies the grid rows through SaveListValues.
    ''' Numeric boxes go through GetInt, so blank or non-numeric input is stored as 0.
    ''' </summary>
    Private Sub SaveValues()
        With ItemConfig
            .ContentId = ContentId
            .PermitirExportacao = chkExport.Checked
            .PermitirExportacaoHistorico = chkExportHistory.Checked
            .PermitirSelecao = chkCustom.Checked
            .PermitirTrocaPrioridadeInbox = chkPriorityInbox.Checked
            .PermitirTrocaPrioridadeObs = chkPriorityObs.Checked
            .PermitirExclusao = chkExclusao.Checked
            .PermitirImportant = chkImportant.Checked
            .MostrarVinculo = chkVinculo.Checked
            .TamanhodaPagina = GetInt(txtTamPagina.Text)
            .IntervaloAtualizacao = GetInt(txtIntervalo.Text)
            .LarguraLista = GetInt(txtLargura.Text)
            .AlturaLista = GetInt(txtAltura.Text)
            .HabilitarLote = chkLote.Checked
            .PermitirFinalizados = chkFinalizados.Checked
            .AgruparItens = chkGroupItems.Checked
            .PossiveisExecutores = chkExec.Checked
            .SortColumn = GetSortColumn()
            .MostrarCaixaEntrada = chkShowInbox.Checked
            .MostrarMeusItens = chkShowMyItems.Checked
            .MostrarObservadores = chkShowOutlook.Checked
            ' The selected value is one of "0" to "3" from LoadLabels.
            .AcaoInicial = CType(CShort(lstCarregamento.SelectedValue), TipoAcaoInicial)
            .AgruparProcesso = chkGroupProcess.Checked
            .AgruparOrigem = chkGroupParent.Checked
            .AgruparSLAProcesso = chkGroupSLAP.Checked
            .AgruparSLAEtapa = chkGroupSLAS.Checked
            ' Takes the list's current selection, which is only populated once the grouping tab
            ' has been opened. Until then the stored value is kept.
            If ddlGroupFields.Items.Count > 0 Then .AgruparCampo = ddlGroupFields.SelectedValue
            .AgruparMarcador = ddlGroupMarkers.SelectedValue
            .FormaVisualizacao = ddlFormaVisualizacao.SelectedValue
            .PermitirBuscaSimples = chkBasicSearch.Checked
            .PermitirBuscaAvancada = chkAdvancedSearch.Checked
            ' "0" from the no-filter entry is stored as 0.
            .FiltrarProcesso = CInt(ddlFilterProcess.SelectedValue)
            ' The include or exclude type is updated only when steps exist. Otherwise the stored
            ' type is kept unchanged.
            If SelectedSteps IsNot Nothing AndAlso SelectedSteps.ProcessSteps IsNot Nothing AndAlso SelectedSteps.ProcessSteps.Count > 0 Then SelectedSteps.FilterType = Me.selStepFilter.SelectedValue
            .FilterProcessStep = SelectedSteps
            .FiltrarMarcador = GetMarkerFilter()
            .PopUpTemplate = Me.ddlTemplates.SelectedValue
            If String.IsNullOrWhiteSpace(Me.ddlValues.SelectedValue) Then
                .FiltrarCampo = String.Empty
            Else
                ' Built in the same identifier, operator, value format that RestoreValues parses.
                ' When Vazio or Preenchido is chosen, the value part is whatever is in the text
                ' box.
                .FiltrarCampo = $"{Me.ddlValues.SelectedValue}|{Me.ddlCompare.SelectedValue}|{Me.txtCompareValue.Text}"
            End If
        End With
        SaveListValues()
    End Sub

    ''' <summary>
    ''' The counterpart of the parsing in RestoreValues. No marker gives an empty string, and a
    ''' marker with nothing selected in its value list gives the marker name followed by "þ" alone.
    ''' </summary>
    Private Function GetMarkerFilter() As String
        If String.IsNullOrWhiteSpace(Me.ddlFilterMarker.SelectedValue) Then
            Return String.Empty
        End If
        Return $"{Me.ddlFilterMarker.SelectedValue}þ{Me.ddlMarkerValue.SelectedValue}"
    End Function

    ''' <summary>
    ''' The default-order entry has an empty value and gets no suffix. Any other column gets ":DESC"
    ''' or ":ASC" from the checkbox, so a descending NOMEPROCESSO becomes "NOMEPROCESSO:DESC".
    ''' </summary>
    Private Function GetSortColumn() As String
        If Me.ddlSortColumn.SelectedValue Is Nothing Then Me.ddlSortColumn.SelectedIndex = 0
        Dim orderItem As String = Me.ddlSortColumn.SelectedValue
        If Not String.IsNullOrWhiteSpace(Me.ddlSortColumn.SelectedValue) Then
            If Me.chkDescending.Checked Then
                orderItem = orderItem + ":DESC"
            Else
                orderItem = orderItem + ":ASC"
            End If
        End If
        Return orderItem
    End Function

    ''' <summary>
    ''' IsNumeric accepts decimal text, which CInt then rounds to an integer. A number outside
    ''' Integer range makes CInt throw, and on save that throw ends in the save-error alert.
    ''' </summary>
    Private Function GetInt(txtValue As String) As Integer
        If String.IsNullOrWhiteSpace(txtValue) Then Return 0
        If Not IsNumeric(txtValue) Then Return 0
        Return CInt(txtValue)
    End Function

    ''' <summary>
    ''' Finds each row's field by identifier and copies the title, the Show, Optional and (when
    ''' filterable) Filter flags, and the tooltip. Ordem is set from the row position, so the order
    ''' shown in the grid is what gets stored.
    ''' </summary>
    Private Sub SaveListValues()
        Dim fields = ItemConfig.Campos
        For Each Item As GridDataItem In grdCampos.Items
            Dim ID As HiddenField = CType(Item.FindControl("identificador"), HiddenField)
            Dim idx As Integer = 0
            For idx = 0 To fields.Count - 1
                If fields(idx).Identificador = ID.Value Then Exit For
            Next
            Dim txtTitulo As TextBox = CType(Item.FindControl("txtTitulo"), TextBox)
            fields(idx).TituloCampo = txtTitulo.Text
            Dim chkMostrar = CType(Item.FindControl("chkMostrar"), CheckBox)
            fields(idx).Mostrar = chkMostrar.Checked

            Dim chkOpcional = CType(Item.FindControl("chkOpcional"), CheckBox)
            fields(idx).Opcional = chkOpcional.Checked
            If fields(idx).PodeFiltrar Then
                Dim chkFiltrar = CType(Item.FindControl("chkFiltrar"), CheckBox)
                fields(idx).Filtrar = chkFiltrar.Checked
            End If
            Dim txttooltip = CType(Item.FindControl("txtTooltip"), TextBox)
            fields(idx).Tooltip = txttooltip.Text
            fields(idx).Ordem = Item.ItemIndex + 1
        Next
        ItemConfig.Campos = fields
    End Sub

    ''' <summary>
    ''' Returning to "do not filter" while the step-process list is narrowed to one entry restores
    ''' the full process list. Choosing a real process that differs from the step-process selection
    ''' narrows that list to this process alone, loads its steps, and keeps only this process's step
    ''' filter.
    ''' </summary>
    Private Sub ddlFilterProcess_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlFilterProcess.SelectedIndexChanged
        If ddlFilterProcess.SelectedIndex = 0 AndAlso ddlFilterStepProcess.Items.Count = 1 Then
            LoadStepProcessOptions()
        ElseIf CInt(ddlFilterProcess.SelectedValue) > 0 AndAlso CInt(ddlFilterProcess.SelectedValue) <> CInt(ddlFilterStepProcess.SelectedValue) Then
            ddlFilterStepProcess.Items.Clear()
            ddlFilterStepProcess.Items.Add(New ListItem(ddlFilterProcess.SelectedItem.Text, ddlFilterProcess.SelectedItem.Value))
            LoadProcessSteps(CInt(ddlFilterProcess.SelectedItem.Value))
            FilterProcessSteps(CInt(ddlFilterProcess.SelectedItem.Value))
        End If
    End Sub

    ''' <summary>
    ''' Choosing the "0" placeholder clears and hides the step list and the add button.
    ''' </summary>
    Private Sub ddlFilterStepProcess_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlFilterStepProcess.SelectedIndexChanged
        LoadProcessSteps(CInt(Me.ddlFilterStepProcess.SelectedValue))
    End Sub

    ''' <summary>
    ''' The step list and the add button are cleared and hidden first, and shown again only for a
    ''' non-zero process.
    ''' </summary>
    Private Sub LoadProcessSteps(processoId As Integer)
        Me.ddlFilterSteps.Items.Clear()
        Me.ddlFilterSteps.Visible = False
        Me.btnAddStep.Visible = False
        If processoId <> 0 Then
            Me.ddlFilterSteps.DataSource = Services.Processo.Configuration.Etapa.List(processoId)
            Me.ddlFilterSteps.DataTextField = "Nome"
            Me.ddlFilterSteps.DataValueField = "Id"
            Me.ddlFilterSteps.DataBind()
            Me.ddlFilterSteps.Visible = True
            Me.btnAddStep.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' DataBind replaces the existing items, and the "0" placeholder is then put back at the top.
    ''' </summary>
    Private Sub LoadStepProcessOptions()
        Me.ddlFilterStepProcess.DataSource = Services.Processo.List(0, True)
        Me.ddlFilterStepProcess.DataTextField = "Nome"
        Me.ddlFilterStepProcess.DataValueField = "Id"
        Me.ddlFilterStepProcess.DataBind()
        Me.ddlFilterStepProcess.Items.Insert(0, New ListItem(GetText("selprocess"), "0"))
    End Sub

    ''' <summary>
    ''' An empty or "0" step is ignored. The filter object is created on first use through the
    ''' setter, and AddStep pairs the step with the process selected in the step-process list. The
    ''' table is refreshed explicitly because AddStep does not go through the setter.
    ''' </summary>
    Private Sub btnAddStep_Click(sender As Object, e As ImageClickEventArgs) Handles btnAddStep.Click
        If Not String.IsNullOrEmpty(Me.ddlFilterSteps.SelectedValue) AndAlso CInt(Me.ddlFilterSteps.SelectedValue) <> 0 Then
            If SelectedSteps Is Nothing Then
                SelectedSteps = New FilterProcessSteps(Nothing)
            End If
            SelectedSteps.AddStep(CInt(Me.ddlFilterStepProcess.SelectedValue), CInt(Me.ddlFilterSteps.SelectedValue))
            LoadStepsTable()
        End If
    End Sub

    ''' <summary>
    ''' Replaces the step filters with just the first entry for the given process and drops all the
    ''' others. It does nothing when no filter exists.
    ''' </summary>
    Private Sub FilterProcessSteps(processId As Integer)
        If SelectedSteps IsNot Nothing Then
            Dim filteredStep = (From p In SelectedSteps.ProcessSteps Where p.ProcessId = processId).FirstOrDefault
            SelectedSteps.ProcessSteps = New List(Of FilterProcessSteps.ProcessStep)
            If filteredStep IsNot Nothing Then
                SelectedSteps.ProcessSteps.Add(filteredStep)
            End If
            LoadStepsTable()
        End If
    End Sub

    ''' <summary>
    ''' One repeater row: the names to display and the step id the delete button sends back.
    ''' </summary>
    Private Structure ProcessStepInfo
        Public ProcessName As String
        Public StepName As String
        Public StepId As Integer
    End Structure

    ''' <summary>
    ''' With no step filters, only the "no filters" message is shown. Otherwise each entry's
    ''' StepList holds step ids separated by semicolons, so "12;15;" yields ids 12 and 15 with the
    ''' trailing blank skipped. Processes or steps the service does not return produce no row.
    ''' </summary>
    Private Sub LoadStepsTable()
        If SelectedSteps Is Nothing OrElse SelectedSteps.ProcessSteps Is Nothing OrElse SelectedSteps.ProcessSteps.Count = 0 Then
            Me.lblNoSteps.Text = GetText("nofilters")
            Me.lblNoSteps.Visible = True
            Me.rptSteps.Visible = False
            Exit Sub
        End If

        Dim selectedStepInfo As New List(Of ProcessStepInfo)
        Dim selectedstep As Objects.Processo = Nothing

        For Each filterStep In SelectedSteps.ProcessSteps
            ' Process details are fetched again only when the process id differs from the previous
            ' entry's.
            If selectedstep Is Nothing OrElse selectedstep.Id <> filterStep.ProcessId Then
                selectedstep = Services.Processo.GetInfo(filterStep.ProcessId)
                If selectedstep IsNot Nothing Then
                    Dim stepList As List(Of String) = filterStep.StepList.Split(";"c).ToList
                    For Each steplistItem In stepList
                        If Not String.IsNullOrWhiteSpace(steplistItem) Then
                            Dim actionStep As EtapaProcesso = Services.Processo.Configuration.Etapa.GetInfo(CInt(steplistItem))
                            If actionStep IsNot Nothing Then
                                Dim stepInfo As ProcessStepInfo
                                stepInfo.ProcessName = selectedstep.Nome
                                stepInfo.StepName = actionStep.Nome
                                stepInfo.StepId = actionStep.Id
                                selectedStepInfo.Add(stepInfo)
                            End If
                        End If
                    Next
                End If
            End If
        Next

        Me.rptSteps.DataSource = selectedStepInfo
        Me.rptSteps.DataBind()
        Me.lblNoSteps.Visible = False
        Me.rptSteps.Visible = True
    End Sub

    ''' <summary>
    ''' The header gets localized column titles. Each data row's delete button carries DELITEM and
    ''' the step id, which rptSteps_ItemCommand reads.
    ''' </summary>
    Private Sub rptSteps_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rptSteps.ItemDataBound
        If e.Item.ItemType = ListItemType.Header Then
            CType(e.Item.FindControl("lblProcTitle"), Label).Text = GetText("Process")
            CType(e.Item.FindControl("lblStepTitle"), Label).Text = GetText("wfstep")
        ElseIf e.Item.ItemType = ListItemType.Item OrElse e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim stepInfo As ProcessStepInfo = CType(e.Item.DataItem, ProcessStepInfo)
            CType(e.Item.FindControl("lblProcName"), Label).Text = stepInfo.ProcessName
            CType(e.Item.FindControl("lblStepName"), Label).Text = stepInfo.StepName
            Dim btnDel As ImageButton = CType(e.Item.FindControl("btndelStep"), ImageButton)
            btnDel.CommandName = "DELITEM"
            btnDel.CommandArgument = stepInfo.StepId.ToString
        End If
    End Sub

    ''' <summary>
    ''' Only a numeric argument is acted on, and the command name is not checked. The table is
    ''' re-rendered because RemoveStep changes the object without going through the setter.
    ''' </summary>
    Private Sub rptSteps_ItemCommand(source As Object, e As RepeaterCommandEventArgs) Handles rptSteps.ItemCommand
        If e.CommandArgument IsNot Nothing AndAlso IsNumeric(e.CommandArgument.ToString) Then
            Dim stepId As Integer = CInt(e.CommandArgument)
            SelectedSteps.RemoveStep(stepId)
            LoadStepsTable()
        End If
    End Sub
#End Region

End Class
