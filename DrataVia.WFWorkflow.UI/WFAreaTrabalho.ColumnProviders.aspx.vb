' Builds the workflow work area's list page: it fills the step dropdown for the chosen process and
' item type, with an optional cache; sends the selected grid rows to a client-side batch script;
' binds the list and wires row-selection script before rendering; and adds extension-provided
' columns to a RadGrid. CreateColumnsForColumnProviders loads ColumnProviders and must run before
' the ListColumnProviders overloads, AdjustColumnProvidersVisibility or
' LoadItemColumnProviderContents read that collection. Each provider column's template puts a
' PlaceHolder whose ID is the provider's ColumnKey into every cell, and
' LoadItemColumnProviderContents later finds that placeholder by the same key to add the
' provider's control.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI
Imports DrataVia.WFWorkflow.Services.Extensions
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services.Listagens.UserEventLog
Imports DrataVia.WFWorkflow.Services.Listagens
Imports DrataVia.ValdaRex.Management
Imports DrataVia.WFWorkflow.Services.Extensions.ProcessForms
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.Globalization
Imports DrataVia.WFWorkflow.Services.Processamento
Imports DrataVia.WFWorkflow.Objects.Listagem
Imports DrataVia.WFWorkflow.Services.Extensions.Services
Imports DrataVia.ValdaRex.PortalCore

Imports DrataVia.Library

Imports System.Text
Imports DrataVia.ValdaRex.Controls

Partial Class WFAreaTrabalho
    Inherits ModuleFactory


    ''' <summary>
    ''' Marked serializable so an instance can pass through .NET serialization; it groups the work
    ''' area's view settings such as current item type, process, sort field, filters and list/filter
    ''' types.
    ''' </summary>
    <Serializable()>
    Private Class AreaTrabalhoState
        Public Property BaseState As Object
        Public Property Inicializado As Boolean
        Public Property ItemConfig As DrataVia.WFWorkflow.Objects.AreadeTrabalho.Configuracao
        Public Property CurrentItemType As String

        Public Property CurrentProcessId As Integer

        Public Property CurrentParentSelected As Integer
        Public Property SortField As String
        Public Property LastAction As String
        Public Property MostrarResumo As Boolean
        ''' <summary>
        ''' Filter names mapped to their values, both kept as strings.
        ''' </summary>
        Public Property ListFilters As System.Collections.Generic.Dictionary(Of String, String)
        Public Property TilesNames As System.Collections.Generic.IList(Of ItemAgrupador)
        Public Property ListType() As Constantes.ListType
        Public Property FilterType() As Constantes.FilterType
    End Class

    ''' <summary>
    ''' Rebuilds the step dropdown for the current process and item type; the list always ends with
    ''' the "select" prompt, value "0", at index 0.
    ''' </summary>
    Private Sub MontaEtapa()
        Try
            lstetapa.Items.Clear()
            If Me.lstprocesso.Visible = True Then
                ' With the process dropdown shown, an empty, non-numeric or zero selection means
                ' no process is chosen, so only the prompt is shown and the step list stays
                ' disabled.
                If String.IsNullOrWhiteSpace(lstprocesso.SelectedValue) OrElse Not IsNumeric(lstprocesso.SelectedValue) OrElse CInt(lstprocesso.SelectedValue) = 0 Then
                    lstetapa.Items.Insert(0, New ListItem(DrataVia.Globalization.Glossary.GetText("msgselect"), "0"))
                    lstetapa.Enabled = False
                    Exit Sub
                End If
            End If
            lstetapa.DataTextField = "Nome"
            lstetapa.DataValueField = "Id"
            ' When the process dropdown is hidden, ProcessId stays 0 and the lookup below is not
            ' limited to one process.
            Dim ProcessId As Integer = 0
            If Me.lstprocesso.Visible Then
                ProcessId = CInt(lstprocesso.SelectedValue)
            End If

            Dim etapas As IEnumerable(Of EtapaProcesso) = Nothing
            ' The cache is keyed per user, process, item type and step filter, for example
            ' "Inbox.StepList.42.7.INBOX.ADDSTEP.3;5". Process 0 means no process filter.
            Dim cachekey As String = String.Format("Inbox.StepList.{0}.{1}.{2}.{3}.{4}", DrataVia.ValdaRex.Management.Settings.CurrentUser.Id, ProcessId, CurrentItemType, ItemConfig?.FilterProcessStep?.FilterType, ItemConfig?.FilterProcessStep?.StepsList)
            If CacheManagement.CacheContains(cachekey) Then
                etapas = CacheManagement.GetFromCache(cachekey)
            Else

                ' An item type other than the three listed leaves etapas as Nothing.
                Select Case CurrentItemType
                    Case "INBOX"
                        etapas = Listagens.CaixadeEntrada.ListEtapas(DrataVia.ValdaRex.Management.Settings.CurrentUser.Id, ProcessId)
                    Case "MYITEMS"
                        etapas = Listagens.MeusProcessos.ListEtapas(DrataVia.ValdaRex.Management.Settings.CurrentUser.Id, ProcessId)
                    Case "OBSERVERS"
                        etapas = Listagens.Observadores.ListEtapas(DrataVia.ValdaRex.Management.Settings.CurrentUser.Id, ProcessId)
                End Select

                If ProcessId = 0 Then
                    ' Only when the unfiltered steps span more than one process are names
                    ' prefixed, e.g. step "Review" of process "Purchases" becomes "Purchases |
                    ' Review", so equal step names from different processes can be told apart.
                    If etapas IsNot Nothing AndAlso etapas.Count > 0 AndAlso etapas.Select(Function(p) p.ProcessoId).Distinct().Count() > 1 Then
                        Dim newetapas As New List(Of EtapaProcesso)
                        For Each e As EtapaProcesso In etapas
                            Dim processoInfo As DrataVia.WFWorkflow.Objects.Processo = DrataVia.WFWorkflow.Services.Processo.GetInfo(e.ProcessoId)
                            ' The copies carry only Nome and Id, the two fields the dropdown binds
                            ' to; a step whose process info is missing keeps its plain name.
                            Dim e2 As New EtapaProcesso
                            e2.Nome = e.Nome
                            e2.Id = e.Id
                            If processoInfo IsNot Nothing Then
                                e2.Nome = String.Format("{0} | {1}", processoInfo.Nome, e.Nome)
                            End If
                            newetapas.Add(e2)
                        Next
                        ' Sorting by the prefixed name groups the steps by process, then by step
                        ' name.
                        newetapas = newetapas.Select(Function(s) s).OrderBy(Function(s) s.Nome).ToList()
                        etapas = newetapas
                    End If
                End If

                ' StepsList is a semicolon-separated list of step ids: "ADDSTEP" keeps only those
                ' steps, and any other filter type removes them.
                If Not String.IsNullOrWhiteSpace(ItemConfig.FilterProcessStep.StepsList) Then
                    Dim stepslist() As String = ItemConfig.FilterProcessStep.StepsList.Split(";"c)
                    If ItemConfig.FilterProcessStep.FilterType = "ADDSTEP" Then
                        etapas = etapas.Where(Function(e) stepslist.Contains(e.Id)).[Select](Function(e) e)
                    Else
                        etapas = etapas.Where(Function(e) Not stepslist.Contains(e.Id)).[Select](Function(e) e)
                    End If
                End If

                ' Cache reads above are not gated by this setting; only saving is, so with the
                ' setting off the cache is never filled here.
                If DrataVia.Library.Settings.GetSetting(Of Boolean)("Lorvavex.WorkArea.EnableStepsCache", False) Then
                    CacheManagement.SaveToCache(cachekey, etapas)
                End If

            End If

            lstetapa.DataSource = etapas
            lstetapa.DataBind()
            ' Inserted after DataBind because binding replaces the items and would remove the
            ' prompt.
            lstetapa.Items.Insert(0, New ListItem(DrataVia.Globalization.Glossary.GetText("msgselect"), "0"))
            If Me.lstprocesso.Visible Then
                ' The step list is enabled when a process entry past the first is selected or any
                ' non-blank value is selected.
                If Me.lstprocesso.SelectedIndex > 0 OrElse Not String.IsNullOrWhiteSpace(lstprocesso.SelectedValue) Then
                    lstetapa.Enabled = True
                Else
                    lstetapa.Enabled = False
                End If
            End If
        Catch ex As Exception
            ' Failures are logged with only the exception message, and the dropdown keeps whatever
            ' state it reached.
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.ERROR, "WFAreaTrabalho.MontaEtapa", ex.Message.ToString(), DrataVia.Monitoring.EventCodes.WFAreaTrabalho_MontaEtapa)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the search to page one and clears the free-text, item name, item id and date range
    ''' boxes plus LastAction; it does not rebind the grid.
    ''' </summary>
    Private Sub LimpaBusca()
        grdListagem.CurrentPageIndex = 0
        LastAction = String.Empty
        txtBusca.Text = String.Empty
        txtitemname.Text = String.Empty
        txtitemid.Text = String.Empty
        datefrom.Text = String.Empty
        dateto.Text = String.Empty

    End Sub

    ''' <summary>
    ''' Collects the decision chosen for each selected row and registers a ProcessBatch call for the
    ''' browser, or an alert when no row is selected.
    ''' </summary>
    Private Sub btnexecute_Click(sender As Object, e As EventArgs) Handles btnexecute.Click
        Dim returnitens As String = ""
        Dim returnstring As String = ""
        Dim decisaoId As Integer = 0
        Dim etapaItemId As Integer = 0
        Dim i As GridItem
        Dim j As Integer = 0
        For Each i In grdListagem.SelectedItems
            ' The step item id is stored in the decision dropdown's ValidationGroup as "IT:<id>",
            ' e.g. "IT:123" gives 123.
            etapaItemId = CType(CType(i.FindControl("lstdecisoes"), DropDownList).ValidationGroup.Replace("IT:", ""), Integer)
            If i.FindControl("lstdecisoes") IsNot Nothing AndAlso Not String.IsNullOrEmpty(CType(i.FindControl("lstdecisoes"), DropDownList).SelectedValue) Then
                decisaoId = CInt(CType(i.FindControl("lstdecisoes"), DropDownList).SelectedValue)
            Else
                decisaoId = 0
            End If
            ' Only the first selected row fills the single-item query string.
            If returnstring = "" Then
                returnstring = "?ETAPAITEMID=" + Encryption.EncNumber(etapaItemId) + "&DECISAOID=" + Encryption.EncNumber(decisaoId)
            End If
            ' Each row adds "itemId:decisionId;", e.g. "123:4;124:0;" for two rows, the second
            ' without a decision.
            returnitens += etapaItemId & ":" & decisaoId & ";"
            j = j + 1
        Next

        ' One row sends the encrypted item and decision ids; several rows send the encrypted
        ' LOTEINFO list instead. The encrypted configuration id is passed in both cases.
        If j = 1 Then

            ScriptManager.RegisterStartupScript(Me.pnlAreaTrabalho, Me.pnlAreaTrabalho.GetType(), "ProcessBatch", String.Format("ProcessBatch('{0}','{1}');", returnstring, Encryption.EncNumber(Me.LorvavexLoader.GetConfigId())), True)
        ElseIf j > 1 Then
            returnitens = "?LOTEINFO=" + Encryption.EncQueryStr(returnitens)
            ScriptManager.RegisterStartupScript(Me.pnlAreaTrabalho, Me.pnlAreaTrabalho.GetType(), "ProcessBatch", String.Format("ProcessBatch('{0}','{1}');", returnitens, Encryption.EncNumber(Me.LorvavexLoader.GetConfigId())), True)
        Else
            ScriptManager.RegisterStartupScript(Me.pnlAreaTrabalho, Me.pnlAreaTrabalho.GetType(), "ErrorMsg", String.Format("alert('{0}');", Services.MngGlossary.GetText("selectitem")), True)
        End If
        ' Rebinds the list after the script is registered, whichever branch ran.
        Me.BindList(False)
    End Sub

    Private Sub WFAreaTrabalho_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        ' Binds the list here only if nothing bound it earlier in the request and the work area is
        ' visible.
        If Me.Visible AndAlso pnlAreaTrabalho.Visible AndAlso Not listBound Then
            BindList(False)
        End If


        Dim script = New StringBuilder()


        script.AppendLine()
        ' Clicking a row selector sets the client flag includeSelection, and double-clicks on it
        ' are cancelled by returning false.
        script.AppendLine("var tds = $("".rowselector"");")
        script.AppendLine("tds.click(function () {includeSelection = 1; });")
        script.AppendLine("tds.dblclick(function () {return false;});")
        script.AppendLine()
        ScriptManager.RegisterStartupScript(Me.pnlAreaTrabalho, Me.pnlAreaTrabalho.GetType(), "WorkAreaRowSelecting", script.ToString, True)

        ' On the first render with a configured process filter, the process change handler runs as
        ' if the user had picked the process, so dependent lists such as the steps are filled.
        If ItemConfig IsNot Nothing AndAlso ItemConfig.FiltrarProcesso <> 0 AndAlso Not Inicializado Then
            lstprocesso_SelectedIndexChanged(Nothing, Nothing)

        End If
    End Sub

    ''' <summary>
    ''' Reloads the providers on every call and adds one template column per provider, keyed by
    ''' ColumnKey so later lookups by UniqueName and by control ID find it.
    ''' </summary>
    Private Sub CreateColumnsForColumnProviders(grid As RadGrid)

        Try

            ' Reset column providers
            ColumnProviders = DrataVia.WFWorkflow.Services.Extensions.WorkspaceListColumnProvider.ListProviders()
            If ColumnProviders?.Any() Then

                For Each provider In ColumnProviders
                    Dim col = New GridTemplateColumn()
                    col.UniqueName = provider.ColumnKey
                    col.HeaderText = provider.ColumnTitle
                    col.ItemTemplate = New ProviderColumnsTemplate(provider.ColumnKey)
                    With col.ItemStyle
                        ' The cell CSS class joins the column key with the cleaned column title.
                        .CssClass = String.Format("{0} {1}", provider.ColumnKey, DrataVia.Library.Text.ClearString(provider.ColumnTitle))
                    End With
                    grid.Columns.Add(col)
                Next
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Returns the column providers for the specified mode
    ''' </summary>
    Private Function ListColumnProviders(mode As WorkspaceListColumnProvider.WorkspaceListMode) As IEnumerable(Of WorkspaceListColumnProvider)


        ' Reads ColumnProviders, so CreateColumnsForColumnProviders must have filled it first;
        ' only providers implementing the given mode are returned.
        Return ColumnProviders.[Where](Function(provider) provider.[Implements](mode))

    End Function

    ''' <summary>
    ''' Maps the list type to the provider mode; any other ListType leaves mode at its default zero
    ''' value.
    ''' </summary>
    Private Function ListColumnProviders(modo As Constantes.ListType) As IEnumerable(Of WorkspaceListColumnProvider)

        Dim mode As WorkspaceListColumnProvider.WorkspaceListMode
        Select Case modo
            Case Constantes.ListType.Inbox
                mode = WorkspaceListColumnProvider.WorkspaceListMode.Inbox
            Case Constantes.ListType.MyProcess
                mode = WorkspaceListColumnProvider.WorkspaceListMode.MyItems
            Case Constantes.ListType.Observer
                mode = WorkspaceListColumnProvider.WorkspaceListMode.Observers
        End Select

        Return ListColumnProviders(mode)

    End Function

    ''' <summary>
    ''' Makes visible the grid columns of providers that implement the list's mode; it never hides
    ''' any column.
    ''' </summary>
    Private Sub AdjustColumnProvidersVisibility(grid As RadGrid, listtype As Constantes.ListType)

        Dim list As IEnumerable(Of WorkspaceListColumnProvider) = ListColumnProviders(listtype)
        If list?.Any Then

            For Each provider In list
                Dim c = grid.Columns.FindByUniqueName(provider.ColumnKey)
                If c IsNot Nothing Then c.Visible = True
            Next
        End If
    End Sub

    ''' <summary>
    ''' Fills each provider's cell in one grid row, passing the mode and the row's item to the
    ''' provider.
    ''' </summary>
    Private Sub LoadItemColumnProviderContents(itemtype As String, item As Listagem.Item, e As GridItemEventArgs)
        Dim mode As WorkspaceListColumnProvider.WorkspaceListMode
        Select Case itemtype
            Case "INBOX"
                mode = WorkspaceListColumnProvider.WorkspaceListMode.Inbox
            Case "MYITEMS"
                mode = WorkspaceListColumnProvider.WorkspaceListMode.MyItems
            Case "OBSERVERS"
                mode = WorkspaceListColumnProvider.WorkspaceListMode.Observers
        End Select
        Dim info = New WorkspaceListColumnProvider.WorkspaceListItemInfo(mode, item)
        Dim list As IEnumerable(Of WorkspaceListColumnProvider) = ListColumnProviders(mode)
        If list?.Any() Then


            For Each provider In list

                Dim pholder = e.Item.FindControl(provider.ColumnKey)
                ' The provider is asked for a control even when the row has no matching
                ' placeholder; the control is added only if both exist.
                Dim ctrl = provider.GetCellControl(info)
                If pholder IsNot Nothing AndAlso ctrl IsNot Nothing Then
                    pholder.Controls.Add(ctrl)
                End If

            Next
        End If
    End Sub

    ''' <summary>
    ''' Template for provider columns: the grid calls InstantiateIn for each cell, and each call
    ''' adds a new PlaceHolder whose ID equals the provider's column key.
    ''' </summary>
    Private Class ProviderColumnsTemplate
        Implements ITemplate

        Private Property Root As Control
        Private ReadOnly Property Id As String
        Public Sub New(id As String)
            Me._Id = id
        End Sub
        Public Sub InstantiateIn(container As Control) Implements ITemplate.InstantiateIn
            ' Root is replaced on every instantiation, so it refers to the placeholder of the last
            ' cell created.
            Me.Root = New PlaceHolder() With {
                .ID = Me.Id
            }
            container.Controls.Add(Me.Root)
        End Sub
        ''' <summary>
        ''' Replaces the contents of the last-created placeholder; it does nothing until
        ''' InstantiateIn has run or when content is Nothing.
        ''' </summary>
        Friend Sub SetContent(content As Control)

            If (Me.Root IsNot Nothing) AndAlso (content IsNot Nothing) Then
                Me.Root.Controls.Clear()
                Me.Root.Controls.Add(content)
            End If
        End Sub
    End Class

End Class
