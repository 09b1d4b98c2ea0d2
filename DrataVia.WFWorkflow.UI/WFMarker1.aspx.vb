' Edits a marker report configuration, the Configuracao object held in ViewState, for the content
' item whose encrypted ID arrives in the query string. Assigning ContentId loads the stored
' configuration and binds every tab from it. The processes, fields, filters, grouping and listing
' tabs then change that one object. SalvaValoresCampo, SalvaValoresAgrupamento and
' SalvaDadosListagem copy control values back into it on each navigation and on OK, using
' PreviousTab, recorded at PreRender, to decide which controls hold the user's input. btnOK
' validates and persists the configuration, while export and import round-trip it as XML and remap
' process ids through process identifiers.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI
Imports DrataVia.Library
Imports DrataVia.ValdaRex.PortalCore.Handlers
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.MarkerList
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Services.Listagens

Partial Public Class WFMarker1
    Inherits System.Web.UI.Page

#Region " Session and ViewState Variables "

    ''' <summary>
    ''' The getter yields 0 when no id is stored, which is the case until Page_Load decrypts the ID
    ''' query value.
    ''' </summary>
    Private Property ContentId As Integer
        Get
            If Me.ViewState("ContentId") Is Nothing Then
                Return 0
            Else
                Return CInt(Me.ViewState("ContentId"))
            End If
        End Get
        Set(ByVal Value As Integer)
            ' The setter writes and reloads only when the value actually changes, so reassigning
            ' the same id keeps in-progress edits. The ViewState write comes before RestoreValues
            ' because RestoreValues reads ContentId to load the stored configuration.
            If Me.ViewState("ContentId") Is Nothing OrElse CInt(Me.ViewState("ContentId")) <> Value Then
                Me.ViewState.Add("ContentId", Value)
                RestoreValues()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Index of the page view shown in the last response, written at PreRender and read on the next
    ''' postback. SalvaValoresCampo reads the fields grid only when it is 1, and
    ''' SalvaValoresAgrupamento reads the grouping controls only when it is 3. This takes edits from
    ''' the tab the user was actually looking at. It is 0 on the first request.
    ''' </summary>
    Private Property PreviousTab As Integer
        Get
            If Me.ViewState("PreviousTab") Is Nothing Then
                Return 0
            Else
                Return CInt(Me.ViewState("PreviousTab"))
            End If
        End Get
        Set(ByVal Value As Integer)
            Me.ViewState.Add("PreviousTab", Value)
        End Set
    End Property

    ''' <summary>
    ''' The configuration being edited, kept in ViewState between postbacks, so its type has to be
    ''' storable there. It is Nothing until RestoreValues assigns it. Every tab handler changes this
    ''' one object, and only btnOK_Click or an import persists it.
    ''' </summary>
    Private Property Configuracao As Configuracao
        Get
            Return CType(Me.ViewState("Configuracao"), Configuracao)
        End Get
        Set(Value As Configuracao)
            Me.ViewState.Add("Configuracao", Value)
        End Set
    End Property

#End Region

#Region "Page Events and Navigation"
    ''' <summary>
    ''' Setup runs on the first request only; on postbacks the dropdowns, grids and Configuracao
    ''' come back from view state. AjustaNavegacao runs here while Configuracao is still Nothing.
    ''' That works because at tab 0 the process check short-circuits and each Salva routine returns
    ''' early on Nothing.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then
            AjustaNavegacao(0)
            TrataRegionalization()

            ' carrega processos
            CarregaProcessos()

            ' carrega operacoes
            CarregaOperacoes()

            ' Carrega tipos grafico
            CarregaTiposGrafico()

            ' carrega tipo de listagem
            CarregaTiposListagem()

            ' desativa os campos do agrupamento
            ToggleAgrupamento(False)

            ' desativa os campos de listagem
            ToggleListagem(False)

            btnOK.Visible = False

            ' The id is assigned only after every dropdown is filled, because the setter's
            ' RestoreValues selects values in ddlProcesso, ddlTipoListagem and ddlPopUps. Without
            ' an ID in the request, Configuracao stays Nothing.
            If Not String.IsNullOrEmpty(Request("ID")) Then
                ContentId = Encryption.DecNumber(Request("ID"))
            End If

        End If
        ' The title is set on every request, postbacks included.
        Page.Title = GetText("reportconfig")
    End Sub

    Private Function GetText(itemKey As String) As String
        Return MngGlossary.GetText(itemKey)
    End Function
    ''' <summary>
    ''' Tab captions are assigned by position, so the tab strip has to keep the order
    ''' configurations, fields, filters, grouping, list. AjustaNavegacao and the Salva routines rely
    ''' on the same indices 0 to 4.
    ''' </summary>
    Private Sub TrataRegionalization()
        btnOK.Text = Globalization.Glossary.GetText("ok", Nothing)
        btncancel.Value = Globalization.Glossary.GetText("cancel", Nothing)

        btnNext.Text = GetText("msgnext")
        btnPrevious.Text = GetText("previous")

        'Tabs de configuração
        configTab.Tabs(0).Text = GetText("configurations") 'Configurações
        configTab.Tabs(1).Text = GetText("fields") ' Campos 
        configTab.Tabs(2).Text = GetText("filters") 'Filtros
        configTab.Tabs(3).Text = GetText("grouping") 'Agrupar
        configTab.Tabs(4).Text = GetText("list") 'Listagem

        'Configuracao dos processos/campo marcador
        lblProcesso.Text = GetText("process")
        btnAdd.ToolTip = GetText("add")
        lblProcessos.Text = GetText("selprocesses")

        'Configuracao dos campos
        lblCampo.Text = GetText("field")
        btnAddCampo.ToolTip = GetText("add")
        lblCampos.Text = GetText("selfields")

        'Grid de add dos campos
        grdCampos.Columns.FindByUniqueNameSafe("NOMECAMPO").HeaderText = GetText("field")
        grdCampos.Columns.FindByUniqueNameSafe("MOSTRAR").HeaderText = GetText("show")
        grdCampos.Columns.FindByUniqueNameSafe("UNICO").HeaderText = GetText("mostrecent")
        grdCampos.Columns.FindByUniqueNameSafe("TITULOCAMPO").HeaderText = GetText("title")
        grdCampos.Columns.FindByUniqueNameSafe("TOOLTIP").HeaderText = GetText("tooltip")
        grdCampos.Columns.FindByUniqueNameSafe("BUSCA").HeaderText = GetText("search")
        grdCampos.Columns.FindByUniqueNameSafe("FORMATO").HeaderText = GetText("msgformat")
        grdCampos.MasterTableView.NoMasterRecordsText = GetText("noconfigitems")

        'Configuraoes do filtro
        lblFilter.Text = GetText("filter")
        lblFilters.Text = GetText("selfilters")
        lnkAddFilter.ToolTip = GetText("add")

        lblConect.Text = GetText("msgand")

        'Agrupamento
        lblAgrupamento.Text = GetText("fldgroup")
        lblTipoAgrupamento.Text = GetText("grouptype")
        chkMostrarTabela.Text = GetText("showtable")
        lblGrafico.Text = GetText("charttype")
        lblGraphHeight.Text = GetText("chartheight")
        lblGraphWidth.Text = GetText("chartwidth")
        vlHeight.ErrorMessage = GetText("errnumeric")
        vlWidth.ErrorMessage = GetText("errnumeric")

        lblValoresAgrupamento.Text = GetText("groupvalues")
        chkAddTotal.Text = GetText("addtotal")
        chkAddPct.Text = GetText("showpct")
        chkBindOnLoad.Text = GetText("bindonload")
        chktitle.Text = GetText("showtitle")

        chkIncludeFinished.Text = GetText("includefinished")

        'Listagem
        lblListagem.Text = GetText("listtype")
        chkBindListOnLoad.Text = GetText("bindonload")
        chkAllowExport.Text = GetText("allowexport")
        chkAllowSort.Text = GetText("allowsorting")
        lblSortField.Text = GetText("listorder")
        chkDescending.Text = GetText("descending")
        lblPageSize.Text = GetText("pagesize")
        vlPageSize.ErrorMessage = GetText("errnumeric")

        lblPopupType.Text = GetText("popupalias")
        lblGroupShow.Text = GetText("grpshowtp")

        'Export
        lblExport.Text = GetText("repconfig")
        btnExport.Text = GetText("export")
        btnImport.Text = GetText("import")
        btnForceUpdate.Text = GetText("mkrupdnow")
        ' Returning the result of confirm from onclick lets a Cancel answer stop the postback, so
        ' btnForceUpdate_Click only runs after the user agrees.
        btnForceUpdate.Attributes.Add("onclick", String.Format("return confirm('{0}')", GetText("mkrupdwrn")))

        'Link
        btnPasteLink.Text = GetText("createlink")
        chkUseFieldTitles.Text = GetText("usefieldtitles")
    End Sub

    ''' <summary>
    ''' btnNext is hidden on the last tab and btnPrevious on the first, which keeps the index within
    ''' 0 to 4. AjustaNavegacao then moves the multipage to match.
    ''' </summary>
    Private Sub btnNext_Click(sender As Object, e As EventArgs) Handles btnNext.Click
        configTab.SelectedIndex += 1
        AjustaNavegacao()
    End Sub
    Private Sub btnPrevious_Click(sender As Object, e As EventArgs) Handles btnPrevious.Click
        configTab.SelectedIndex -= 1
        AjustaNavegacao()
    End Sub

    ''' <summary>
    ''' Runs after every tab change. It mirrors the strip onto the multipage, forces tab 0 while no
    ''' process is chosen, refreshes the lists of tabs 2 and 3 and sets the Next/Previous buttons.
    ''' The three Salva calls at the end still see the PreviousTab recorded at the last PreRender.
    ''' For example, going from fields to filters runs CarregaFiltros for index 2, while
    ''' SalvaValoresCampo still reads the grid because PreviousTab is 1.
    ''' </summary>
    Private Sub AjustaNavegacao(Optional SetIndex As Integer = -1)
        configPages.SelectedIndex = configTab.SelectedIndex

        ' Every tab except the first needs at least one chosen process. Otherwise an alert is
        ' queued and both controls are reset to 0, so the Select Case below treats the request as
        ' tab 0.
        If configPages.SelectedIndex <> 0 AndAlso Configuracao.Processos.Count = 0 Then
            Page.ClientScript.RegisterStartupScript(GetType(String), "ERRO", $"alert('{GetText("errprocessmissing")}');", True)
            configPages.SelectedIndex = 0
            configTab.SelectedIndex = 0
        End If

        ' The fields tab (1) falls to Case Else because its grid is bound by BindCampos when
        ' fields or processes change, not on navigation. Filters and grouping rebuild their
        ' dropdowns on entry because the chosen fields may have changed since they were last
        ' shown.
        Select Case configTab.SelectedIndex
            Case 0
                btnPrevious.Visible = False
                btnNext.Visible = True
            Case 2
                CarregaFiltros()
                btnPrevious.Visible = True
                btnNext.Visible = True
            Case 3
                CarregaAgrupamentos()
                btnPrevious.Visible = True
                btnNext.Visible = True
            Case 4
                btnPrevious.Visible = True
                btnNext.Visible = False
            Case Else
                btnNext.Visible = True
                btnPrevious.Visible = True
        End Select

        SalvaValoresCampo()
        SalvaValoresAgrupamento()
        SalvaDadosListagem()
    End Sub

    Private Sub configTab_TabClick(sender As Object, e As RadTabStripEventArgs) Handles configTab.TabClick
        AjustaNavegacao()
    End Sub

    ''' <summary>
    ''' Recording the rendered view here, after all event handlers have run, gives the next postback
    ''' the tab whose inputs the user could edit.
    ''' </summary>
    Private Sub Page_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        PreviousTab = configPages.SelectedIndex
    End Sub

    ''' <summary>
    ''' Replaces Configuracao with the stored configuration for ContentId and rebinds the tabs from
    ''' it, so any unsaved edits in the page are lost. BindProcessos(True) also rebinds the fields
    ''' grid through CarregaCampos. That in turn refreshes the sort, filter and grouping lists
    ''' through BindCampos.
    ''' </summary>
    Private Sub RestoreValues()
        Me.Configuracao = Listagens.Markers.GetMarkerConfiguration(Me.ContentId)

        BindProcessos(True)
        BindFiltros()
        CarregarDadosListagem()

        ' Once processes exist, the page offers OK, export and forced update and hides the import
        ' button and file input.
        If Configuracao.Processos IsNot Nothing AndAlso Configuracao.Processos.Count > 0 Then
            btnOK.Visible = True
            btnExport.Visible = True
            btnForceUpdate.Visible = True
            btnImport.Visible = False
            importFile.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Collects pending control values, then refuses to save unless at least one field qualifies
    ''' under IsMaker and the grouping setup has something to display. A failed check queues an
    ''' alert and returns, leaving the page open with its edits intact.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        SalvaValoresCampo()
        SalvaValoresAgrupamento()
        SalvaDadosListagem()

        Configuracao.ContentId = Me.ContentId
        Configuracao.UseTitleAsPropertyName = chkUseFieldTitles.Checked

        ' trata configuração e o campo marcador principal
        Dim marcadores = (From m In Configuracao.Campos
            Where IsMaker(m.Identificador)).Select(Function(m) m.Identificador)

        ' Example: fields ITEM:STATUS and MKR:12DATE give an empty sequence, since the second ends
        ' in DATE and is longer than 8 characters, so the errmarkermissing alert is shown.
        If Not marcadores.Any() Then
            Page.ClientScript.RegisterStartupScript(GetType(String), "ERRO", $"alert('{GetText("errmarkermissing")}');", True)
            Return
        End If

        ' marcadores estão ok, valida a marcação dos campos de agrupamento
        If Not Configuracao.ExibicaoAgrupamento = "NONE" AndAlso Not Configuracao.MostrarTabela AndAlso Configuracao.Grafico = TipoGrafico.None Then
            Page.ClientScript.RegisterStartupScript(GetType(String), "ERRO", $"alert('{GetText("errgroupmissing")}');", True)
            Return
        End If

        ' The configuration is stored before entries under the MARKERLIST cache key are cleared.
        ' CloseRefresh then closes the editor.
        Listagens.Markers.SaveInfo(Configuracao)
        CacheManagement.ClearAllCache("MARKERLIST")

        Me.EditorManager1.CloseRefresh()
    End Sub

#End Region

#Region " Export/Import "

    ''' <summary>
    ''' Accepts identifiers starting with "MKR:". Those ending in EXEC or DATE count only when they
    ''' are at most 8 characters, that is, with nothing between prefix and suffix. So "MKR:DATE" and
    ''' "MKR:EXEC" give True, "MKR:15DATE" (10 characters) gives False, and "MKR:15" gives True.
    ''' </summary>
    Private Function IsMaker(itemIdentifier As String) As Boolean
        If Not itemIdentifier.StartsWith("MKR:") Then Return False

        If itemIdentifier.EndsWith("EXEC") OrElse
            itemIdentifier.EndsWith("DATE") Then
            If itemIdentifier.Length > 8 Then
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Runs UpdateReportData with the configuration the page currently holds, unsaved edits
    ''' included. The completion alert is registered through ScriptManager against pnlExecute,
    ''' which, unlike Page.ClientScript, is also emitted during an asynchronous partial postback.
    ''' </summary>
    Private Sub btnForceUpdate_Click(sender As Object, e As EventArgs) Handles btnForceUpdate.Click
        Listagens.Markers.UpdateReportData(Configuracao)

        ScriptManager.RegisterStartupScript(pnlExecute, pnlExecute.GetType(), "FORCEUPDATE", $"alert('{GetText("mkrupdcomp")}');", True)
    End Sub

    Private Sub btnExport_Click(sender As Object, e As EventArgs) Handles btnExport.Click
        ' App-relative target path. The id is padded to two digits, so ContentId 7 gives
        ' MarkerConfig_07.xml and 123 gives MarkerConfig_123.xml. Each content item therefore has
        ' one export file, overwritten on every export.
        Dim filePath As String = String.Format("{0}WFWorkflow/MarkerConfig_{1}.xml", ValdaRex.Management.Settings.AppSettings.Paths.AppData, Me.ContentId.ToString("00"))
        ' The export serializes the stored configuration, not the page's edits. Configuracao is
        ' also reloaded from storage, which replaces any unsaved changes in the page.
        Dim dataStream As String = Listagens.Markers.GetSerializedConfig(Me.ContentId)

        Configuracao = Listagens.Markers.GetMarkerConfiguration(Me.ContentId)
        For Each processoId As Integer In Configuracao.Processos
            Dim pInfo As Objects.Processo = Services.Processo.GetInfo(processoId)
            If pInfo IsNot Nothing Then
                ' Each process element is rewritten from a bare id to "id|identifier", so
                ' ProcessoId="12" becomes ProcessoId="12|P1", letting UpdateProcessIds match
                ' processes by identifier where ids differ. The exact-text replace needs the
                ' serializer to write the element as <PROCESSO ProcessoId="n" />. Processes that
                ' GetInfo cannot find keep their bare id.
                dataStream = dataStream.Replace($"<PROCESSO ProcessoId=""{processoId}"" />", $"<PROCESSO ProcessoId=""{processoId}|{pInfo.Identifier}"" />")
            End If
        Next

        ' The physical folder is created first, then any previous file for this id is deleted
        ' before the new text is written to the mapped path of the same app-relative location.
        Folders.Create($"{ValdaRex.Management.Settings.AppSettings.Paths.AppDataPhysical}WFWorkflow\", Nothing)
        Files.DeleteFile(Server.MapPath(filePath), Nothing)
        Files.WriteFile(Server.MapPath(filePath), dataStream, Nothing, Nothing)

        ' The file path is swapped for a DownloadHandler link that uses the attachment expiry
        ' date, and the browser opens it in a new window.
        filePath = DownloadHandler.GetLink(filePath, Services.ItemWorkflow.Anexo.GetDownloadExpireDate(), "")

        ScriptManager.RegisterStartupScript(pnlExecute, pnlExecute.GetType(), "DOWNLOADMARKER", $"window.open('{filePath}');", True)
    End Sub

    ''' <summary>
    ''' Import needs a non-empty upload. The text is remapped to local process ids, deserialized and
    ''' bound to this page's ContentId, so a file exported from another item lands here. It is then
    ''' saved at once and reloaded. RestoreValues is called directly because the ContentId setter
    ''' would not reload for an unchanged id, and a Nothing result from UpdateProcessIds skips
    ''' saving.
    ''' </summary>
    Private Sub btnImport_Click(sender As Object, e As EventArgs) Handles btnImport.Click
        If String.IsNullOrWhiteSpace(importFile.FileName) OrElse importFile.FileContent.Length = 0 Then
            Return
        End If

        ' The upload is read as text with StreamReader's default encoding detection.
        Dim dataStream As String = New IO.StreamReader(importFile.FileContent).ReadToEnd()
        dataStream = UpdateProcessIds(dataStream)

        If Not String.IsNullOrWhiteSpace(dataStream) Then
            Dim importedConfig As Configuracao = Listagens.Markers.DeserializeConfig(dataStream)
            importedConfig.ContentId = Me.ContentId
            Listagens.Markers.SaveInfo(importedConfig)

            RestoreValues()
        End If
    End Sub

    ''' <summary>
    ''' Rewrites PROCESSO ids in an exported XML to ids valid here, returning Nothing (after
    ''' logging) on failure so the caller imports nothing. When the page already has as many
    ''' processes as the file, ids are replaced by position without checking identifiers. For
    ''' example, file entries "12|P1" and "30|P2" with current Processos [4, 9] become 4 and 9.
    ''' Otherwise each "id|identifier" entry is matched by identifier, and entries with a bare id
    ''' must already exist locally by that id.
    ''' </summary>
    Private Function UpdateProcessIds(serializedConfig As String) As String
        Try
            If String.IsNullOrWhiteSpace(serializedConfig) Then
                ' Throwing sends empty input through the Catch block, so it is logged and Nothing
                ' is returned like any other failure.
                Throw New Exception("Serialized config is empty!")
            End If

            Dim configDocuemnt As New System.Xml.XmlDocument
            configDocuemnt.LoadXml(serializedConfig)

            ' Only PROCESSO elements directly under the MARKERLIST root are considered.
            Dim processList As System.Xml.XmlNodeList = configDocuemnt.SelectNodes("/MARKERLIST/PROCESSO")

            ' validacoes de base...
            If Configuracao.Processos IsNot Nothing AndAlso Configuracao.Processos.Count = processList.Count Then
                ' segunda validacao - exite o mesmo numero de processos que o atual no ambiente
                ' assumimos que o processo tenha mesmo identificdor. atualiza o Id no XML
                Dim pos As Integer = 0
                ' The replace uses the attribute text exactly as written, which may still carry
                ' the "|identifier" suffix added at export.
                For Each processoNode As System.Xml.XmlNode In processList
                    Dim oldProcessoId As String = processoNode.Attributes("ProcessoId").Value
                    serializedConfig = serializedConfig.Replace($"<PROCESSO ProcessoId=""{oldProcessoId}"" />", $"<PROCESSO ProcessoId=""{Configuracao.Processos(pos)}"" />")
                    pos += 1
                Next
                ' fim da configuracao simples
                Return serializedConfig
            End If

            ' Candidates for identifier matching come from Services.Processo.List(0, False),
            ' whereas CarregaProcessos fills the selection list with List(0, True).
            Dim lista As IEnumerable(Of Objects.Processo) = Services.Processo.List(0, False)

            ' trata cada campo na lista de processos. se ele achou, atualiza O XML
            For Each processoNode As System.Xml.XmlNode In processList
                Dim oldProcessoId As String = processoNode.Attributes("ProcessoId").Value
                ' Example: "12|P1" splits into original id 12 and identifier P1. A single
                ' case-insensitive identifier match wins. With several matches, the one whose id
                ' is still 12 is preferred; failing that, the first is taken and a warning logged.
                ' With no match, the element is left unchanged.
                If oldProcessoId.Contains("|") Then
                    Dim processoIdOriginal As Integer = CInt(oldProcessoId.Split("|")(0))
                    Dim processoIdentificador As String = oldProcessoId.Split("|")(1)
                    Dim processo = (From p In lista
                                    Where p.Identifier.Equals(processoIdentificador, StringComparison.InvariantCultureIgnoreCase)).Select(Function(p) p)
                    If processo.Any() Then
                        Dim objProcesso As Objects.Processo
                        If processo.Count = 1 Then
                            objProcesso = processo.First
                        Else
                            objProcesso = processo.Where(Function(p) p.Id = processoIdOriginal).Select(Function(p) p).FirstOrDefault()

                            If objProcesso Is Nothing Then
                                Monitoring.Events.Raise(Monitoring.EventTypes.Warning, "WFMarker Report Configuration Import", "Multiple processes found for config import. Selected First!", Monitoring.EventCodes.WFMarkerInfo, Nothing)
                                objProcesso = processo.First
                            End If
                        End If

                        serializedConfig = serializedConfig.Replace($"<PROCESSO ProcessoId=""{oldProcessoId}"" />", $"<PROCESSO ProcessoId=""{objProcesso.Id}"" />")
                    End If
                Else
                    ' A bare id, which export writes when GetInfo found no process, is kept only
                    ' if that id exists here. Otherwise the import stops with an alert and returns
                    ' Nothing.
                    Dim processoInfo As Objects.Processo = Services.Processo.GetInfo(CInt(oldProcessoId))
                    If processoInfo Is Nothing Then
                        ScriptManager.RegisterStartupScript(pnlExecute, pnlExecute.GetType(), "IMPORTRESULT", $"alert('O processo com Id [{oldProcessoId}] nao foin encontrado!');", True)
                        Return Nothing
                    End If
                End If
            Next
            ' successo!
            Return serializedConfig
        Catch ex As Exception
            ' Any exception, including XML parse errors and non-numeric ids, is logged with its
            ' full text, and execution falls through to return Nothing.
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "WFMarker Report Configuration Import", ex.ToString, Monitoring.EventCodes.WFMarkerInfo, Nothing)
        End Try

        Return Nothing
    End Function

#End Region

#Region " Processos "

    ''' <summary>
    ''' Offers only processes that have at least one marker configured, querying Marker.List once
    ''' per process. The dropdown binds Nome as text and Id as value, and rptProcessos_ItemCommand
    ''' reuses those binding fields when it rebinds the list.
    ''' </summary>
    Private Sub CarregaProcessos()
        Dim processos As IEnumerable(Of Objects.Processo) = Services.Processo.List(0, True)
        Dim filteredProcessos As New List(Of Objects.Processo)
        For Each processo As Objects.Processo In processos
            Dim marcadores As IEnumerable(Of Objects.Marker) = Services.Configuration.Marker.List(processo.Id)
            Dim hasMarkers As Boolean = If(marcadores Is Nothing, False, marcadores.Any())
            If hasMarkers = True Then
                filteredProcessos.Add(processo)
            End If
        Next
        ddlProcesso.DataSource = filteredProcessos
        ddlProcesso.DataTextField = "Nome"
        ddlProcesso.DataValueField = "Id"
        ddlProcesso.DataBind()

        VerificaListaProcessos()
    End Sub

    ''' <summary>
    ''' An empty dropdown gets one placeholder item and is disabled together with btnAdd, so the
    ''' placeholder cannot be submitted as a process id.
    ''' </summary>
    Private Sub VerificaListaProcessos()
        ' trata lista sem itens
        If ddlProcesso.Items.Count = 0 Then
            ddlProcesso.Items.Add(New ListItem() With {.Text = GetText("noprocessmkr")})
            ddlProcesso.Enabled = False
            btnAdd.Enabled = False
        Else
            ddlProcesso.Enabled = True
            btnAdd.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Adds the selected process only if it shares a marker with those already chosen. Duplicates
    ''' are ignored. The list is copied, extended and assigned back to Configuracao.Processos, then
    ''' BindProcessos(True) rebinds processes and fields.
    ''' </summary>
    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        If ddlProcesso.Items.Count = 0 Then Return

        Dim processoId As Integer = CInt(ddlProcesso.SelectedValue)
        ' primeiro valida se tem pelo menos um marcador comum entre todos os processos existentes (incluindo o que será adicionado)
        If VerificaMarcadoresComuns(processoId) Then
            Dim processos As List(Of Integer) = Configuracao.Processos.ToList
            If processos.Contains(processoId) = False Then processos.Add(processoId)
            Configuracao.Processos = processos
            BindProcessos(True)
        Else
            Page.ClientScript.RegisterStartupScript(GetType(String), "ERRO", $"alert('{GetText("nocommonmarker")}');", True)
        End If
    End Sub

    ''' <summary>
    ''' The first process is always accepted, and so is one already chosen. Otherwise all chosen ids
    ''' plus the new one go to ListCommonMarkers. With Processos [3] and new id 8 it checks [3, 8]
    ''' and accepts only a non-empty result.
    ''' </summary>
    Private Function VerificaMarcadoresComuns(processoId As Integer) As Boolean
        Dim hasCommonMarker As Boolean

        If Configuracao.Processos.Count = 0 Then
            hasCommonMarker = True
        ElseIf Configuracao.Processos.Contains(processoId) Then
            hasCommonMarker = True
        Else
            Dim processos As New List(Of Integer)
            processos.AddRange(Configuracao.Processos)
            processos.Add(processoId)
            hasCommonMarker = Services.Configuration.Marker.ListCommonMarkers(processos).Count > 0
        End If

        Return hasCommonMarker
    End Function

    ''' <summary>
    ''' Binding the repeater removes each chosen process from ddlProcesso in
    ''' rptProcessos_ItemDataBound. VerificaListaProcessos therefore runs last, since the removals
    ''' may leave the dropdown empty. rebindList only asks CarregaCampos to rebind the fields grid,
    ''' and CarregaCampos still rebinds when it drops invalid fields.
    ''' </summary>
    Private Sub BindProcessos(rebindList As Boolean)
        ' rebind list
        rptProcessos.DataSource = Configuracao.Processos
        rptProcessos.DataBind()

        btnOK.Visible = (Configuracao.Processos.Count > 0)

        CarregaCampos(rebindList)

        VerificaListaProcessos()
    End Sub

    ''' <summary>
    ''' Only data rows are handled. The name comes from the dropdown while the process is still
    ''' listed there, and that item is then removed so the process cannot be picked twice. Otherwise
    ''' the name is looked up with GetInfo, with "N/A" when nothing is found.
    ''' </summary>
    Private Sub rptProcessos_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rptProcessos.ItemDataBound
        If e.Item.ItemType <> ListItemType.AlternatingItem AndAlso e.Item.ItemType <> ListItemType.Item Then Return

        Dim hidProcId As HiddenField = CType(e.Item.FindControl("hidProcId"), HiddenField)
        Dim lblProcName As Label = CType(e.Item.FindControl("lblProcName"), Label)
        Dim btnRemoveProc As ImageButton = CType(e.Item.FindControl("removeProc"), ImageButton)

        Dim processoId As Integer = CInt(e.Item.DataItem)
        Dim processoName As String = "N/A"

        If ddlProcesso.Items.FindByValue(CStr(processoId)) IsNot Nothing Then
            processoName = ddlProcesso.Items.FindByValue(CStr(processoId)).Text

            ' removemos o processo da lista
            ddlProcesso.Items.Remove(ddlProcesso.Items.FindByValue(CStr(processoId)))
        Else
            Dim pInfo As Objects.Processo = Services.Processo.GetInfo(processoId)
            If pInfo IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(pInfo.Nome) Then
                processoName = pInfo.Nome
            End If
        End If

        hidProcId.Value = CStr(processoId)
        lblProcName.Text = processoName

        btnRemoveProc.CommandName = "DELETE"
        btnRemoveProc.CommandArgument = CStr(processoId)
    End Sub

    ''' <summary>
    ''' Removes a process and offers it again for selection. With the dropdown enabled, the process
    ''' is re-added only if it has markers and is not already listed, by rebinding its current items
    ''' plus this one sorted by name. A disabled dropdown holds only the placeholder, which
    ''' GetProcessInfo could not convert to an id, so the whole list is reloaded instead.
    ''' BindProcessos(False) then strips the still-chosen processes again.
    ''' </summary>
    Private Sub rptProcessos_ItemCommand(source As Object, e As RepeaterCommandEventArgs) Handles rptProcessos.ItemCommand
        If e.CommandName <> "DELETE" Then Return

        Dim processos As List(Of Integer) = Configuracao.Processos.ToList
        Dim processoId As Integer = CInt(e.CommandArgument)
        If processos.Contains(processoId) Then processos.Remove(processoId)
        Configuracao.Processos = processos

        ' recoloca o processo na lista de seleção
        If ddlProcesso.Enabled Then
            If ddlProcesso.Items.FindByValue(CStr(processoId)) Is Nothing Then
                Dim processoInfo As Objects.Processo = Services.Processo.GetInfo(processoId)
                If processoInfo IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(processoInfo.Nome) Then
                    Dim marcadores As IEnumerable(Of Objects.Marker) = Services.Configuration.Marker.List(processoInfo.Id)
                    Dim hasMarkers As Boolean = If(marcadores Is Nothing, False, marcadores.Any())

                    If hasMarkers = True Then
                        Dim processos2 As List(Of Objects.Processo) = (From p In ddlProcesso.Items
                                                                       Select GetProcessInfo(p)).ToList()

                        processos2.Add(processoInfo)

                        ddlProcesso.DataSource = (From p In processos2 Select p).OrderBy(Function(p) p.Nome)
                        ddlProcesso.DataBind()
                    End If
                End If
            End If
        Else
            CarregaProcessos()
        End If

        BindProcessos(False)
    End Sub

    ''' <summary>
    ''' Rebuilds a minimal Processo from a dropdown item, with only Nome and Id set, so existing
    ''' items can be rebound next to a newly fetched process.
    ''' </summary>
    Private Function GetProcessInfo(listItem As Object) As Objects.Processo
        Dim processo As New Objects.Processo
        processo.Nome = CType(listItem, ListItem).Text
        processo.Id = CInt(CType(listItem, ListItem).Value)

        Return processo
    End Function

#End Region

#Region " Campos "
    ''' <summary>
    ''' Fields offered by the chosen processes, loaded lazily on first use in each request and not
    ''' kept in view state. It reflects Configuracao.Processos at the time of that first read. A
    ''' Nothing result from ListFields becomes an empty list, so callers can always enumerate it.
    ''' </summary>
    Private _ListaCampos As IEnumerable(Of CampoMarcador) = Nothing
    Private ReadOnly Property ListaCampos() As IEnumerable(Of CampoMarcador)
        Get
            If _ListaCampos Is Nothing Then
                _ListaCampos = Services.Configuration.Marker.ListFields(Configuracao.Processos)
                If _ListaCampos Is Nothing Then
                    _ListaCampos = New List(Of CampoMarcador)
                End If
            End If

            Return _ListaCampos
        End Get
    End Property

    ''' <summary>
    ''' Per-request flag: CarregaCampos does its work at most once per request, and later calls in
    ''' the same request return at once.
    ''' </summary>
    Private camposCarregados As Boolean = False
    ''' <summary>
    ''' Drops chosen non-ITEM fields that the chosen processes no longer offer, then fills lstCampos
    ''' with the offered fields not yet chosen. The grid is rebound when the caller asks or when a
    ''' field was dropped, so it does not keep showing removed entries.
    ''' </summary>
    Private Sub CarregaCampos(Optional ByVal rebindList As Boolean = False)
        If camposCarregados = True Then Exit Sub

        camposCarregados = True

        ' remove campos invalidos (nao podem mais ser adicionados)
        Dim camposInvalidos As CampoListagem() = (From c As CampoListagem In Configuracao.Campos
                                                  Where Not c.Identificador.StartsWith("ITEM:") AndAlso CampoInvalido(c.Identificador)
                                                  Select New CampoListagem With {
                                                  .Identificador = c.Identificador
                                                  }).ToArray
        If camposInvalidos.Any Then
            For ndx As Integer = 0 To camposInvalidos.Count - 1
                Configuracao.Campos.Remove(camposInvalidos(ndx))
                rebindList = True
            Next
        End If

        ' comboBox
        lstCampos.EmptyMessage = CType(GetText("selfield"), String)
        lstCampos.Items.Clear()

        For Each Campo As CampoMarcador In ListaCampos
            Dim campoSel As IEnumerable(Of CampoListagem) = (From c In Configuracao.Campos
                                                             Where c.Identificador = Campo.Valor Select c)
            ' se o campo não foi selecionado, adiciona-o a lista de campos.
            If Not campoSel.Any Then
                Dim item As New RadComboBoxItem(Campo.Nome, Campo.Valor)
                item.ImageUrl = Campo.ImageURL
                lstCampos.Items.Add(item)
            End If
        Next

        If rebindList Then
            BindCampos()
        End If
    End Sub

    Private Function CampoInvalido(identificadorCampo As String) As Boolean
        Return Not ListaCampos.Where(Function(c) c.Valor = identificadorCampo).Any
    End Function

    ''' <summary>
    ''' Grid edits are saved first so the rebind does not lose them. The name prefix is the value up
    ''' to and including its first colon. Value "MKR:17" with text "Amount" gives NomeCampo
    ''' "MKR:Amount" and TituloCampo "Amount". A value without a colon gets no prefix, since IndexOf
    ''' returns -1. The new field goes after the existing ones and leaves the combo.
    ''' </summary>
    Private Sub btnAddCampo_Click(sender As Object, e As EventArgs) Handles btnAddCampo.Click
        SalvaValoresCampo()
        If lstCampos.SelectedIndex < 0 Then Exit Sub
        Dim NomeTabela As String = lstCampos.SelectedValue.Substring(0, lstCampos.SelectedValue.IndexOf(":") + 1)
        Configuracao.Campos.Add(New CampoListagem With {
            .Identificador = lstCampos.SelectedValue, .NomeCampo = NomeTabela & lstCampos.SelectedItem.Text, .TituloCampo = lstCampos.SelectedItem.Text, .Ordem = Configuracao.Campos.Count + 1})
        lstCampos.Items.Remove(lstCampos.SelectedItem)
        BindCampos()
    End Sub

    ''' <summary>
    ''' Any grid command removes the field whose identifier is in CommandArgument, after saving the
    ''' current grid values. The remaining fields are renumbered 0, 1, 2 in their current order;
    ''' only relative order matters to the OrderBy calls. If CarregaCampos has not yet run in this
    ''' request, it then puts the removed field back into the combo.
    ''' </summary>
    Private Sub grdCampos_ItemCommand(sender As Object, e As Telerik.Web.UI.GridCommandEventArgs) Handles grdCampos.ItemCommand
        SalvaValoresCampo()
        Dim Ident As String = CStr(CType(e, Telerik.Web.UI.GridCommandEventArgs).CommandArgument())
        Configuracao.Campos.Remove((From c As CampoListagem In Configuracao.Campos Where c.Identificador = Ident).FirstOrDefault())
        Dim NewList As List(Of CampoListagem) = (From c As CampoListagem In Configuracao.Campos Select c).OrderBy(Function(c) c.Ordem).ToList
        For NDX As Integer = 0 To NewList.Count - 1
            NewList(NDX).Ordem = NDX
        Next
        Configuracao.Campos = NewList
        BindCampos()
        'DESABILITAR A LINHA ABAIXO PARA EVITAR QUE O CAMPO REMOVIDO POSSA SER ADICIONADO NOVAMENTE. pode causar inconsistencia.
        CarregaCampos()
    End Sub

    ''' <summary>
    ''' Refreshes everything derived from the field list: the sort dropdown, the grid and the filter
    ''' and grouping lists. If no field is flagged as main marker, the first MKR: field by Ordem
    ''' becomes main. The flag is set on the configuration objects themselves, so after binding, a
    ''' configuration with markers has one main marker.
    ''' </summary>
    Private Sub BindCampos()
        BindSortField()

        Dim CampoListagem As IOrderedEnumerable(Of CampoListagem) = (From c As CampoListagem In Configuracao.Campos Select c).OrderBy(Function(c) c.Ordem)

        If CampoListagem IsNot Nothing Then
            ' se não exite campo marcador principal definido e o campo foi adicionado na lista, define o primeiro marcador como principal...
            If Not (From c As CampoListagem In CampoListagem Where c.MarcadorPrincipal Select c).Any Then
                ' adiciona o marcador no objeto de configuração
                Dim primeiroMarcador As CampoListagem = (From c As CampoListagem In CampoListagem Where c.Identificador.StartsWith("MKR:") Select c).FirstOrDefault
                If primeiroMarcador IsNot Nothing Then
                    primeiroMarcador.MarcadorPrincipal = True
                End If
            End If
        End If

        grdCampos.DataSource = CampoListagem
        grdCampos.DataBind()
        CarregaFiltros()
        CarregaAgrupamentos()
    End Sub

    ''' <summary>
    ''' If the dropdown already has items, its selection is first written to Configuracao so the
    ''' rebuild can restore it. The first item, with an empty value, stands for default order. The
    ''' saved SortField is reselected only if that field is still present.
    ''' </summary>
    Private Sub BindSortField()
        If ddlSort.Items IsNot Nothing AndAlso ddlSort.Items.Count > 0 Then
            SetSortField()
        End If

        ddlSort.Items.Clear()

        ddlSort.Items.Add(New ListItem(GetText("defaultorder"), ""))

        For Each campo As CampoListagem In (From c As CampoListagem In Configuracao.Campos Select c).OrderBy(Function(c) c.Ordem)
            ddlSort.Items.Add(New ListItem(campo.NomeCampo, campo.Identificador))
        Next

        If Not String.IsNullOrWhiteSpace(Configuracao.SortField) AndAlso
            ddlSort.Items.FindByValue(Configuracao.SortField) IsNot Nothing Then
            ddlSort.Items.FindByValue(Configuracao.SortField).Selected = True
        End If

        chkDescending.Checked = Not Configuracao.SortAscending
    End Sub

    ''' <summary>
    ''' An empty SortField means default ordering. The checkbox is inverted because the
    ''' configuration stores ascending.
    ''' </summary>
    Private Sub SetSortField()
        Configuracao.SortField = ddlSort.SelectedValue
        Configuracao.SortAscending = Not chkDescending.Checked
    End Sub

    ''' <summary>
    ''' Fills one grid row from its field. The hidden identificador is how SalvaValoresCampo and
    ''' grdCampos_RowDrop map rows back to fields. The label drops the prefix, so "MKR:Amount" shows
    ''' "Amount". The most-recent checkbox and main-marker radio exist only for MKR: fields. Search
    ''' and format lists depend on the identifier, and Default fields get no remove button.
    ''' </summary>
    Private Sub grdCampos_ItemDataBound(sender As Object, e As Telerik.Web.UI.GridItemEventArgs) Handles grdCampos.ItemDataBound
        Dim CampoListagem As CampoListagem
        If e.Item.ItemType = GridItemType.Item OrElse e.Item.ItemType = GridItemType.AlternatingItem Then
            CampoListagem = CType(e.Item.DataItem, CampoListagem)
            If CampoListagem IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(CampoListagem.Identificador) Then
                CType(e.Item.FindControl("identificador"), HiddenField).Value = CampoListagem.Identificador

                ' icone do marcador
                Dim imagemCampo As Image = CType(e.Item.FindControl("imgCampo"), Image)
                Dim camposMarcador = (From c As CampoMarcador In ListaCampos Where c.Valor = CampoListagem.Identificador Select c).FirstOrDefault
                If camposMarcador IsNot Nothing Then
                    imagemCampo.ImageUrl = camposMarcador.ImageURL
                Else
                    imagemCampo.Visible = False
                End If

                CType(e.Item.FindControl("lblCampo"), Label).Text = CampoListagem.NomeCampo.Substring(CampoListagem.NomeCampo.IndexOf(":") + 1)
                CType(e.Item.FindControl("chkMostrar"), CheckBox).Checked = CampoListagem.Mostrar
                Dim chkUnico As CheckBox = CType(e.Item.FindControl("chkUnico"), CheckBox)
                If CampoListagem.Identificador.StartsWith("MKR:") Then
                    chkUnico.Checked = CampoListagem.Unico
                Else
                    chkUnico.Visible = False
                End If
                CType(e.Item.FindControl("txtTitulo"), TextBox).Text = CampoListagem.TituloCampo
                CType(e.Item.FindControl("txtTooltip"), TextBox).Text = CampoListagem.Tooltip

                ' opcoes de filtro
                Dim ddlBusca As DropDownList = CType(e.Item.FindControl("ddlBusca"), DropDownList)
                ddlBusca.Items.Clear()

                ' preenchendo opcoes com base no tipo de formato
                AddFilterOptions(CampoListagem.Identificador, ddlBusca)

                ' seleciona a opcao da configuracao
                If ddlBusca.Items.FindByValue(CStr(CInt(CampoListagem.Busca))) IsNot Nothing Then
                    ddlBusca.Items.FindByValue(CStr(CInt(CampoListagem.Busca))).Selected = True
                End If

                ' opcao de formato
                Dim ddlFormato As DropDownList = CType(e.Item.FindControl("ddlFormato"), DropDownList)
                ddlFormato.Items.Clear()

                ' preenchendo opcoes com base no tipo de formato
                AddFormatOptions(CampoListagem.Identificador, ddlFormato)

                ' seleciona a opcao da configuracao
                If ddlFormato.Items.FindByValue(CStr(CInt(CampoListagem.Formato))) IsNot Nothing Then
                    ddlFormato.Items.FindByValue(CStr(CInt(CampoListagem.Formato))).Selected = True
                End If

                ' opcao de marcador principal
                Dim btnMain As RadioButton = CType(e.Item.FindControl("btnMain"), RadioButton)
                If CampoListagem.Identificador.StartsWith("MKR:") Then
                    btnMain.Visible = True
                    btnMain.ToolTip = MngGlossary.GetText("mainmarker")
                    btnMain.Checked = CampoListagem.MarcadorPrincipal
                Else
                    btnMain.Visible = False
                End If

                ' botao de remover opção
                Dim btnRemove As ImageButton = CType(e.Item.FindControl("removeCampo"), ImageButton)
                If CampoListagem.Default Then
                    ' campo default not editable!
                    btnRemove.Visible = False
                    Return
                End If

                btnRemove.Visible = True
                btnRemove.CommandName = "DELETE"
                btnRemove.CommandArgument = CampoListagem.Identificador
            End If
        End If
    End Sub

    ''' <summary>
    ''' None is added first and the rest are sorted by localized text, so None stays on top in any
    ''' language. Each option appears only if its Add rule accepts the identifier. For example,
    ''' "MKR:5COUNT" passes none of them and offers only None.
    ''' </summary>
    Private Sub AddFilterOptions(identifier As String, ByRef ddlControl As DropDownList)
        ' Registro Vazio
        ddlControl.Items.Add(New ListItem(GetText("msgnone"), CStr(CInt(TipoBusca.None))))

        ' se lista // tela
        Dim itens As New List(Of ListItem)

        ' tile / selecao
        If AddSelect(identifier) Then
            itens.Add(New ListItem(GetText("selection"), CStr(CInt(TipoBusca.Select))))
        End If

        If AddText(identifier) Then
            itens.Add(New ListItem(GetText("msgtext"), CStr(CInt(TipoBusca.Text))))
        End If

        If AddValue(identifier) Then
            itens.Add(New ListItem(GetText("msgvalue"), CStr(CInt(TipoBusca.Value))))
        End If

        If AddNumRange(identifier) Then
            itens.Add(New ListItem(GetText("numrange"), CStr(CInt(TipoBusca.NumRange))))
        End If

        If AddDateRange(identifier) Then
            itens.Add(New ListItem(GetText("daterange"), CStr(CInt(TipoBusca.DateRange))))
        End If

        If AddYesNo(identifier) Then
            itens.Add(New ListItem(GetText("yesno"), CStr(CInt(TipoBusca.Boolean))))
        End If

        ' Tiles use the same rule as Select.
        If AddSelect(identifier) Then
            itens.Add(New ListItem(GetText("tiles"), CStr(CInt(TipoBusca.Tile))))
        End If

        itens = (From i As ListItem In itens Select i Order By i.Text).ToList

        ddlControl.Items.AddRange(itens.ToArray)
    End Sub

    ''' <summary>
    ''' True for a fixed set of ITEM fields and for identifiers starting "MKR" unless they end in
    ''' DATE or COUNT. Everything else is decided by HasUndefinedType.
    ''' </summary>
    Public Function AddSelect(identifier As String) As Boolean
        Select Case identifier
            Case "ITEM:FINALIZADO",
                 "ITEM:ETAPAFINALIZADA",
                 "ITEM:PROCESSOID",
                 "ITEM:PROCESSO",
                 "ITEM:SUBPROCESSO",
                 "ITEM:STATUS",
                 "ITEM:ETAPA",
                 "ITEM:OWNER",
                 "ITEM:ATTACHED",
                 "ITEM:PROCESSOSLA",
                 "ITEM:ETAPASLA"
                Return True
        End Select

        ' fields not used in listing or filter
        If identifier.StartsWith("MKR") Then
            If identifier.EndsWith("DATE") OrElse
            identifier.EndsWith("COUNT") Then
                Return False
            End If

            Return True
        End If

        Return HasUndefinedType(identifier)
    End Function

    ''' <summary>
    ''' Markers ending in DATE, EXEC or COUNT are excluded. The prefix test here is "MKR", without
    ''' the colon IsMaker requires.
    ''' </summary>
    Public Function AddText(identifier As String) As Boolean
        Select Case identifier
            Case "ITEM:ITEMNAME",
                 "ITEM:PROCESSO",
                 "ITEM:SUBPROCESSO",
                 "ITEM:STATUS"
                Return True
        End Select

        ' fields not used in listing or filter
        If identifier.StartsWith("MKR") Then
            If identifier.EndsWith("DATE") OrElse
                identifier.EndsWith("EXEC") OrElse
                    identifier.EndsWith("COUNT") Then
                Return False
            End If
            Return True
        End If

        Return HasUndefinedType(identifier)
    End Function
    ''' <summary>
    ''' Same marker rule as AddText, with a wider set of ITEM fields that includes the numeric ids.
    ''' </summary>
    Public Function AddValue(identifier As String) As Boolean
        Select Case identifier
            Case "ITEM:ITEMNAME",
                 "ITEM:ITEMID",
                 "ITEM:PROCESSOID",
                 "ITEM:PROCESSO",
                 "ITEM:SUBPROCESSO",
                 "ITEM:STATUS"
                Return True
        End Select

        ' fields not used in listing or filter
        If identifier.StartsWith("MKR") Then
            If identifier.EndsWith("DATE") OrElse
                identifier.EndsWith("EXEC") OrElse
                    identifier.EndsWith("COUNT") Then
                Return False
            End If
            Return True
        End If

        Return HasUndefinedType(identifier)
    End Function

    ''' <summary>
    ''' Numeric ranges have no marker rule, so MKR fields fall to HasUndefinedType, which rejects
    ''' them.
    ''' </summary>
    Public Function AddNumRange(identifier As String) As Boolean
        Select Case identifier
            Case "ITEM:ITEMNAME",
                 "ITEM:ITEMID",
                 "ITEM:PROCESSOID",
                 "ITEM:PROCESSO",
                 "ITEM:SUBPROCESSO",
                 "ITEM:TEMPOPROCESSO",
                 "ITEM:TEMPONAETAPA"
                Return True
        End Select

        Return HasUndefinedType(identifier)
    End Function

    ''' <summary>
    ''' Date ranges apply to the fixed ITEM date fields and to markers ending in DATE.
    ''' </summary>
    Public Function AddDateRange(identifier As String) As Boolean
        Select Case identifier
            Case "ITEM:INICIO",
                 "ITEM:FINAL",
                 "ITEM:STEPSTART",
                 "ITEM:PROCESSODEADLINE",
                 "ITEM:ETAPADEADLINE",
                 "ITEM:TERMINOETAPA"
                Return True
        End Select

        If identifier.StartsWith("MKR") AndAlso identifier.EndsWith("DATE") Then
            Return True
        End If

        Return HasUndefinedType(identifier)
    End Function

    ''' <summary>
    ''' Yes/No applies to the two completion flags and to fields accepted by HasUndefinedType.
    ''' </summary>
    Public Function AddYesNo(identifier As String) As Boolean
        Select Case identifier
            Case "ITEM:FINALIZADO",
                 "ITEM:ETAPAFINALIZADA"
                Return True
        End Select

        Return HasUndefinedType(identifier)
    End Function

    ''' <summary>
    ''' Fields whose data source IsSensibleDataSource flags get none of the generic options.
    ''' Otherwise, fields starting "DATA" or "ITEM:ITEMPARAM" pass every filter rule that falls back
    ''' here. For example, an unflagged "ITEM:ITEMPARAM3" gets all filter types.
    ''' </summary>
    Private Function HasUndefinedType(identifier As String) As Boolean
        If Listagens.Markers.IsSensibleDataSource(identifier) Then Return False

        If identifier.StartsWith("DATA") OrElse
        identifier.StartsWith("ITEM:ITEMPARAM") Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Same prefixes as HasUndefinedType but without the IsSensibleDataSource check, so flagged
    ''' fields still receive every format option.
    ''' </summary>
    Private Function HasUndefinedFormat(identifier As String) As Boolean
        If identifier.StartsWith("DATA") OrElse
        identifier.StartsWith("ITEM:ITEMPARAM") Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Currency, Link and ReplaceCharacters share AddOtherFormat, and Date and DateTime share
    ''' AddDate. None stays first and the rest are sorted by localized text.
    ''' </summary>
    Private Sub AddFormatOptions(identifier As String, ByRef ddlControl As DropDownList)
        ' Registro Vazio
        ddlControl.Items.Add(New ListItem(GetText("msgnone"), CStr(CInt(TipoFormato.None))))

        ' se lista // tela
        Dim itens As New List(Of ListItem)

        ' numerico 
        If AddInt(identifier) Then
            itens.Add(New ListItem(GetText("frmint"), CStr(CInt(TipoFormato.Int32)))) 'Numerico: 123
        End If


        If AddDecimal(identifier) Then
            itens.Add(New ListItem(GetText("frmdecimal"), CStr(CInt(TipoFormato.Decimal)))) 'Decimal: 123,45
        End If

        If AddOtherFormat(identifier) Then
            itens.Add(New ListItem(GetText("frmcurr"), CStr(CInt(TipoFormato.Currency)))) 'Moeda: R$ 123,45
        End If

        ' data
        If AddDate(identifier) Then
            itens.Add(New ListItem(GetText("frmdate"), CStr(CInt(TipoFormato.Date)))) ' Data: dd/MM/yyyy
        End If

        ' data + hora
        If AddDate(identifier) Then
            itens.Add(New ListItem(GetText("frmdatetime"), CStr(CInt(TipoFormato.DateTime)))) ' Data + Hora: dd/MM/yyyy HH:mm:ss
        End If

        If AddOtherFormat(identifier) Then
            itens.Add(New ListItem(GetText("frmlink"), CStr(CInt(TipoFormato.Link)))) ' Link: URL
        End If

        If AddOtherFormat(identifier) Then
            itens.Add(New ListItem(GetText("replacechars"), CStr(CInt(TipoFormato.ReplaceCharacters))))
        End If

        If AddUserName(identifier) Then
            itens.Add(New ListItem(GetText("username"), CStr(CInt(TipoFormato.UserName)))) ' User Name
        End If

        itens = (From i As ListItem In itens Select i Order By i.Text).ToList

        ddlControl.Items.AddRange(itens.ToArray)
    End Sub

    ''' <summary>
    ''' Markers ending in EXEC or COUNT are integers. Other markers fall to HasUndefinedFormat and
    ''' get no integer format.
    ''' </summary>
    Public Function AddInt(identifier As String) As Boolean
        Select Case identifier
            Case "ITEM:ITEMID",
                 "ITEM:PROCESSOID",
                 "ITEM:OWNER",
                 "ITEM:ATTACHED",
                 "ITEM:TEMPOPROCESSO",
                 "ITEM:TEMPONAETAPA"
                Return True
        End Select

        ' fields not used in listing or filter
        If identifier.StartsWith("MKR") Then
            If identifier.EndsWith("EXEC") OrElse
            identifier.EndsWith("COUNT") Then
                Return True
            End If
        End If

        Return HasUndefinedFormat(identifier)
    End Function

    Public Function AddDecimal(identifier As String) As Boolean
        Select Case identifier
            Case "ITEM:TEMPOPROCESSO",
                 "ITEM:TEMPONAETAPA"
                Return True
        End Select

        Return HasUndefinedFormat(identifier)
    End Function

    Public Function AddDate(identifier As String) As Boolean
        Select Case identifier
            Case "ITEM:INICIO",
                 "ITEM:FINAL",
                 "ITEM:STEPSTART",
                 "ITEM:PROCESSODEADLINE",
                 "ITEM:ETAPADEADLINE",
                 "ITEM:TERMINOETAPA"
                Return True
        End Select

        If identifier.StartsWith("MKR") AndAlso identifier.EndsWith("DATE") Then
            Return True
        End If

        Return HasUndefinedFormat(identifier)
    End Function

    ''' <summary>
    ''' Owner and attached users, and markers ending in EXEC, can be shown as user names.
    ''' </summary>
    Public Function AddUserName(identifier As String) As Boolean
        Select Case identifier
            Case "ITEM:OWNER",
                 "ITEM:ATTACHED"
                Return True
        End Select

        If identifier.StartsWith("MKR") AndAlso identifier.EndsWith("EXEC") Then
            Return True
        End If

        Return HasUndefinedFormat(identifier)
    End Function

    ''' <summary>
    ''' False for ITEM: fields other than ITEMPARAM ones and for MKR: fields, true for anything
    ''' else. So "ITEM:ITEMPARAM2" and "DATA:X" give True, and "ITEM:OWNER" and "MKR:7" give False.
    ''' </summary>
    Public Function AddOtherFormat(identifier As String) As Boolean
        ' se for marcador ou for um dado do item.  Fields not used in listing or filter
        If (identifier.StartsWith("ITEM:") AndAlso Not identifier.Contains("ITEMPARAM")) OrElse identifier.StartsWith("MKR:") Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Moves the dragged rows by rewriting Ordem, after saving grid values so Ordem equals the
    ''' 1-based row positions. Example: A1, B2, C3, D4, with A dropped below C (ItemIndex 2), give
    ''' destIndex 3. A maps to 3, and CurrentOrder becomes 4. A is moved and lowers FirstMovedItem
    ''' to 1. B becomes 1. C becomes 2, and NewOrder 3 jumps past the moved block to 5. D becomes 5.
    ''' Final order is B, C, A, D.
    ''' </summary>
    Private Sub grdCampos_RowDrop(sender As Object, e As Telerik.Web.UI.GridDragDropEventArgs) Handles grdCampos.RowDrop
        SalvaValoresCampo()
        Dim destIndex As Integer
        If e.DestDataItem Is Nothing Then 'joga no final da lista
            destIndex = grdCampos.Items.Count - (e.DraggedItems.Count - 1) + 1
        Else
            If e.DropPosition = GridItemDropPosition.Below Then
                destIndex = CType(e.DestDataItem, Telerik.Web.UI.GridItem).ItemIndex - (e.DraggedItems.Count - 1) + 1
            Else
                destIndex = CType(e.DestDataItem, Telerik.Web.UI.GridItem).ItemIndex + 1
            End If
        End If

        ' This local list shadows the ListaCampos property inside this handler.
        Dim ListaCampos As List(Of CampoListagem) = (From c As CampoListagem In Configuracao.Campos Select c).OrderBy(Function(c) c.Ordem).ToList

        Dim MovedItens As New Dictionary(Of String, Integer)
        Dim CurrentOrder As Integer = destIndex
        For Each itemDragged As Telerik.Web.UI.GridDataItem In e.DraggedItems
            MovedItens.Add(CType(itemDragged.FindControl("identificador"), HiddenField).Value(), CurrentOrder)
            CurrentOrder = CurrentOrder + 1
        Next

        Dim NewOrder As Integer = 1
        Dim FirstMovedItem As Integer = destIndex
        For NDX As Integer = 0 To ListaCampos.Count - 1
            If MovedItens.ContainsKey(ListaCampos(NDX).Identificador) Then
                If FirstMovedItem > ListaCampos(NDX).Ordem Then FirstMovedItem = ListaCampos(NDX).Ordem
                ListaCampos(NDX).Ordem = MovedItens(ListaCampos(NDX).Identificador)
            Else
                If ListaCampos(NDX).Ordem >= FirstMovedItem AndAlso ListaCampos(NDX).Ordem <= CurrentOrder Then
                    ListaCampos(NDX).Ordem = NewOrder
                    NewOrder = NewOrder + 1
                Else
                    NewOrder = NewOrder + 1
                End If
            End If
            ' Keeps NewOrder out of the range reserved for the moved rows, so non-moved fields
            ' never share their positions.
            If NewOrder >= destIndex AndAlso NewOrder <= CurrentOrder Then NewOrder = CurrentOrder + 1
        Next

        Configuracao.Campos = ListaCampos
        BindCampos()
    End Sub

    ''' <summary>
    ''' Copies grid edits back into Configuracao.Campos. The sort selection is saved on every call,
    ''' but grid rows are read only when the fields tab was shown in the last response. Each row is
    ''' matched by its hidden identifier. Ordem becomes the row position plus 1, so the displayed
    ''' order becomes the stored order.
    ''' </summary>
    Private Sub SalvaValoresCampo()
        If Configuracao Is Nothing OrElse
        Configuracao.Campos Is Nothing OrElse
        Configuracao.Campos.Count = 0 Then
            Return
        End If

        ' salva valor da ordenacao
        SetSortField()

        If PreviousTab <> 1 Then Return

        Dim CampoListagem = Configuracao.Campos
        For Each itGrdCampos As Telerik.Web.UI.GridDataItem In grdCampos.Items
            Dim identificador As HiddenField = CType(itGrdCampos.FindControl("identificador"), HiddenField)

            Dim NDX As Integer
            For NDX = 0 To CampoListagem.Count - 1
                If CampoListagem(NDX).Identificador = identificador.Value Then Exit For
            Next

            ' Without an Exit For, the VB For loop leaves NDX equal to Count, which marks a row
            ' with no matching field.
            If NDX = CampoListagem.Count Then Continue For

            Dim Mostrar As CheckBox = CType(itGrdCampos.FindControl("chkMostrar"), CheckBox)
            CampoListagem(NDX).Mostrar = Mostrar.Checked
            Dim Unico As CheckBox = CType(itGrdCampos.FindControl("chkUnico"), CheckBox)
            CampoListagem(NDX).Unico = Unico.Checked
            Dim Titulo As TextBox = CType(itGrdCampos.FindControl("txtTitulo"), TextBox)
            CampoListagem(NDX).TituloCampo = Titulo.Text
            If String.IsNullOrWhiteSpace(CampoListagem(NDX).TituloCampo) Then
                ' titulo automatico!
                CampoListagem(NDX).TituloCampo = CampoListagem(NDX).NomeCampo
            End If
            Dim Tooltip As TextBox = CType(itGrdCampos.FindControl("txtTooltip"), TextBox)
            CampoListagem(NDX).Tooltip = Tooltip.Text
            Dim ddlBusca As DropDownList = CType(itGrdCampos.FindControl("ddlBusca"), DropDownList)
            CampoListagem(NDX).Busca = CType(CInt(ddlBusca.SelectedValue), DrataVia.WFWorkflow.Objects.MarkerList.TipoBusca)
            Dim ddlFormato As DropDownList = CType(itGrdCampos.FindControl("ddlFormato"), DropDownList)
            CampoListagem(NDX).Formato = CType(CInt(ddlFormato.SelectedValue), DrataVia.WFWorkflow.Objects.MarkerList.TipoFormato)
            Dim btnMain As RadioButton = CType(itGrdCampos.FindControl("btnMain"), RadioButton)
            ' Only a visible radio counts, so a non-marker field is never stored as main marker
            ' from the grid.
            CampoListagem(NDX).MarcadorPrincipal = btnMain.Visible AndAlso btnMain.Checked
            CampoListagem(NDX).Ordem = itGrdCampos.ItemIndex + 1
        Next
        Configuracao.Campos = CampoListagem
    End Sub

#End Region

#Region " Filtros "

    ''' <summary>
    ''' Fills the operation list; the count guard makes repeat calls do nothing. The day-based
    ''' DTLESS and DTGREATER operations are not listed here and are added later only for
    ''' date-formatted fields. AjustaCampos then shows the inputs for the default first operation.
    ''' </summary>
    Private Sub CarregaOperacoes()

        If ddlOperacao.Items.Count > 0 Then Exit Sub

        ddlOperacao.Items.Add(GetListItem("EQUAL"))
        ddlOperacao.Items.Add(GetListItem("LIKE"))
        ddlOperacao.Items.Add(GetListItem("NOTEQUAL"))
        ddlOperacao.Items.Add(GetListItem("GT"))
        ddlOperacao.Items.Add(GetListItem("GE"))
        ddlOperacao.Items.Add(GetListItem("LT"))
        ddlOperacao.Items.Add(GetListItem("LE"))
        ddlOperacao.Items.Add(GetListItem("BETWEEN"))
        ddlOperacao.Items.Add(GetListItem("EMPTY"))
        ddlOperacao.Items.Add(GetListItem("NOTEMPTY"))
        ddlOperacao.Items.Add(GetListItem("IN"))
        ddlOperacao.Items.Add(GetListItem("NOTIN"))


        AjustaCampos()

    End Sub

    Private Function GetListItem(operacao As String) As ListItem
        Dim item As New ListItem
        item.Text = GetFilterName(operacao)
        item.Value = operacao

        Return item
    End Function
    Private Function GetListItem(nome As String, valor As String) As ListItem
        Dim item As New ListItem
        item.Text = nome
        item.Value = valor

        Return item
    End Function

    ''' <summary>
    ''' Maps operation codes to display text. DTLESS and DTGREATER return fixed Portuguese text
    ''' whose "..." rptFilters_ItemDataBound replaces with the day count. Unknown codes give an
    ''' empty string.
    ''' </summary>
    Private Function GetFilterName(filterOp As String) As String
        Select Case filterOp
            Case "EQUAL"
                Return GetText("compequal")
            Case "LIKE"
                Return GetText("compcontains")
            Case "NOTEQUAL"
                Return GetText("compnoteq")
            Case "GT"
                Return GetText("compgt")
            Case "GE"
                Return GetText("compgteq")
            Case "LT"
                Return GetText("complt")
            Case "LE"
                Return GetText("complteq")
            Case "BETWEEN"
                Return GetText("compbet")
            Case "EMPTY"
                Return GetText("compempty")
            Case "NOTEMPTY"
                Return GetText("compnempty")
            Case "IN"
                Return GetText("msgin")
            Case "NOTIN"
                Return GetText("msgnotin")
            Case "DTLESS"
                Return "Ultimos ... dias"
            Case "DTGREATER"
                Return "Há mais de ... dias"
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' The field dropdown lists only fields with no filter yet, so filters added from this page are
    ''' one per field. Filters whose field is no longer in the configuration are then removed and
    ''' the repeater rebound.
    ''' </summary>
    Private Sub CarregaFiltros()
        ddlFilters.Items.Clear()

        For Each campo As CampoListagem In Configuracao.Campos
            If Not (From f As FiltroListagem In Configuracao.Filtros Where f.Identificador = campo.Identificador).Any() Then
                ddlFilters.Items.Add(GetListItem(campo.TituloCampo, campo.Identificador))
            End If
        Next

        ' removendo filtros inexistentes...
        Dim filtrosInexistentes As IEnumerable(Of FiltroListagem) = (From f In Configuracao.Filtros Where FiltroInvalido(f.Identificador) Select f).ToList()

        If filtrosInexistentes.Any() Then
            For ndx As Integer = 0 To filtrosInexistentes.Count - 1
                Configuracao.Filtros.Remove(filtrosInexistentes(ndx))
            Next
            BindFiltros()
        End If
    End Sub

    Private Function FiltroInvalido(identificadorFiltro As String) As Boolean
        Return Not (From c As CampoListagem In Configuracao.Campos Where c.Identificador = identificadorFiltro).Any
    End Function

    ''' <summary>
    ''' Validates operands for the chosen operation before adding a filter on the selected field.
    ''' Comparisons and day counts need one value, BETWEEN needs two and IN/NOTIN at least one
    ''' entry, while EMPTY and NOTEMPTY take none. Afterwards the inputs are reset, the repeater
    ''' rebound and the field dropdown rebuilt without the newly filtered field.
    ''' </summary>
    Private Sub lnkAddFilter_Click(sender As Object, e As EventArgs) Handles lnkAddFilter.Click

        ' se nao tem parametro nao adiciona...
        Select Case ddlOperacao.SelectedValue
            Case "EQUAL", "LIKE", "NOTEQUAL", "GT", "GE", "LT", "LE", "DTGREATER", "DTLESS"
                If String.IsNullOrWhiteSpace(txtOperador1.Text) Then
                    ScriptManager.RegisterStartupScript(pnlFilters, pnlFilters.GetType(), "Error", $"alert('{GetText("missingflparam")}');", True)
                    Return
                End If

                Configuracao.Filtros.Add(New FiltroListagem With {.Identificador = ddlFilters.SelectedValue, .NomeCampo = ddlFilters.SelectedItem.Text, .Operacao = ddlOperacao.SelectedValue, .Operador1 = txtOperador1.Text})
                Exit Select
            Case "BETWEEN"
                If String.IsNullOrWhiteSpace(txtOperador1.Text) OrElse
                    String.IsNullOrWhiteSpace(txtOperador2.Text) Then
                    ScriptManager.RegisterStartupScript(pnlFilters, pnlFilters.GetType(), "Error", $"alert('{GetText("missingflparams2")}');", True)
                    Return
                End If
                Configuracao.Filtros.Add(New FiltroListagem With {.Identificador = ddlFilters.SelectedValue, .NomeCampo = ddlFilters.SelectedItem.Text, .Operacao = ddlOperacao.SelectedValue, .Operador1 = txtOperador1.Text, .Operador2 = txtOperador2.Text})
                Exit Select
            Case "IN", "NOTIN"
                If itemsList.Entries Is Nothing OrElse
                    itemsList.Entries.Count = 0 Then
                    ScriptManager.RegisterStartupScript(pnlFilters, pnlFilters.GetType(), "Error", $"alert('{GetText("missingflparam")}');", True)
                    Exit Sub
                End If

                ' trata valores...
                Dim Valores As New List(Of String)
                ' Entries are trimmed and deduplicated ignoring case, keeping the first spelling,
                ' then stored as one ";"-joined string. For example, "Red", " red " and "Blue"
                ' become "Red;Blue".
                For Each inputEntry As AutoCompleteBoxEntry In itemsList.Entries
                    ' se o valor não esta na lista, adiciona!
                    If Valores.Where(Function(v) v.ToLower() = inputEntry.Text.ToLower().Trim()).Select(Function(v) v).FirstOrDefault Is Nothing Then
                        Valores.Add(inputEntry.Text.Trim())
                    End If
                Next

                Configuracao.Filtros.Add(New FiltroListagem With {.Identificador = ddlFilters.SelectedValue, .NomeCampo = ddlFilters.SelectedItem.Text, .Operacao = ddlOperacao.SelectedValue, .Operador1 = String.Join(";", Valores)})
                Exit Select
            Case Else
                Configuracao.Filtros.Add(New FiltroListagem With {.Identificador = ddlFilters.SelectedValue, .NomeCampo = ddlFilters.SelectedItem.Text, .Operacao = ddlOperacao.SelectedValue})
        End Select

        LimpaCampos()
        BindFiltros()
        CarregaFiltros()
    End Sub

    Private Sub BindFiltros()
        rptFilters.DataSource = Configuracao.Filtros
        rptFilters.DataBind()
    End Sub

    ''' <summary>
    ''' Day-based operations are offered only for fields whose saved format is Date or DateTime.
    ''' Both are added when DTGREATER is absent and removed for any other field. The format is read
    ''' from Configuracao, so a format change in the grid counts only after SalvaValoresCampo has
    ''' stored it.
    ''' </summary>
    Private Sub ddlFilters_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlFilters.SelectedIndexChanged
        Dim valorSel As String = ddlFilters.SelectedValue
        ' ajusta opcoes de "datas" para realizarmos operacoes com o número
        Dim campo As CampoListagem = (From c As CampoListagem In Configuracao.Campos Where c.Identificador.Equals(ddlFilters.SelectedValue) Select c).FirstOrDefault
        If campo IsNot Nothing Then
            If campo.Formato = TipoFormato.Date OrElse campo.Formato = TipoFormato.DateTime Then
                Dim dtGreater As ListItem = ddlOperacao.Items.FindByValue("DTGREATER")
                If dtGreater Is Nothing Then ddlOperacao.Items.Add(New ListItem(GetFilterName("DTLESS"), "DTLESS"))
                If dtGreater Is Nothing Then ddlOperacao.Items.Add(New ListItem(GetFilterName("DTGREATER"), "DTGREATER"))
                Return
            End If
        End If

        Dim itemRemove As ListItem = ddlOperacao.Items.FindByValue("DTGREATER")
        If itemRemove IsNot Nothing Then ddlOperacao.Items.Remove(itemRemove)
        itemRemove = ddlOperacao.Items.FindByValue("DTLESS")
        If itemRemove IsNot Nothing Then ddlOperacao.Items.Remove(itemRemove)
    End Sub

    Private Sub ddlOperacao_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlOperacao.SelectedIndexChanged
        AjustaCampos()
    End Sub

    ''' <summary>
    ''' Resets the add-filter form after a filter is added. ddlOperacao keeps its selection, so
    ''' AjustaCampos leaves the matching inputs visible.
    ''' </summary>
    Sub LimpaCampos()
        ddlFilters.SelectedIndex = 0
        AjustaCampos()
        txtOperador1.Text = String.Empty
        txtOperador2.Text = String.Empty
        itemsList.Entries.Clear()
    End Sub

    ''' <summary>
    ''' Hides every operand input, then shows only those the selected operation needs, matching the
    ''' checks in lnkAddFilter_Click.
    ''' </summary>
    Sub AjustaCampos()
        txtOperador1.Visible = False
        lblConect.Visible = False
        txtOperador2.Visible = False
        itemsList.Visible = False
        Select Case ddlOperacao.SelectedValue
            Case "EQUAL", "LIKE", "NOTEQUAL", "GT", "GE", "LT", "LE", "DTGREATER", "DTLESS"
                txtOperador1.Visible = True
            Case "BETWEEN"
                txtOperador1.Visible = True
                lblConect.Visible = True
                txtOperador2.Visible = True
            Case "IN", "NOTIN"
                itemsList.Visible = True
        End Select
    End Sub

    ''' <summary>
    ''' Removes the first filter on the field named in CommandArgument, then CarregaFiltros offers
    ''' that field in the dropdown again.
    ''' </summary>
    Private Sub rptFilters_ItemCommand(source As Object, e As RepeaterCommandEventArgs) Handles rptFilters.ItemCommand
        Dim Filtro As FiltroListagem = (From f As FiltroListagem In Configuracao.Filtros Where f.Identificador = CStr(e.CommandArgument) Select f).FirstOrDefault
        Configuracao.Filtros.Remove(Filtro)
        BindFiltros()
        CarregaFiltros()
    End Sub

    ''' <summary>
    ''' Builds one readable line per filter. BETWEEN with 1 and 10 shows the two values joined by
    ''' the localized "and". DTLESS with 30 lowercases the name first, then replaces "..." to give
    ''' "ultimos 30 dias". IN with "a;b;;c" joins a, b and c with the localized "or", skipping empty
    ''' segments.
    ''' </summary>
    Private Sub rptFilters_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rptFilters.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem OrElse e.Item.ItemType = ListItemType.Item Then
            Dim filtro = CType(e.Item.DataItem, FiltroListagem)

            CType(e.Item.FindControl("Identificador"), HiddenField).Value = filtro.Identificador
            CType(e.Item.FindControl("lblFieldName"), Label).Text = filtro.NomeCampo

            Dim lblOperador As Label = CType(e.Item.FindControl("lblOperador"), Label)
            lblOperador.Text = GetFilterName(filtro.Operacao).ToLower

            Dim sb As New System.Text.StringBuilder

            Select Case filtro.Operacao
                Case "EQUAL", "LIKE", "NOTEQUAL", "GT", "GE", "LT", "LE"
                    sb.Append(filtro.Operador1)
                Case "DTGREATER", "DTLESS"
                    lblOperador.Text = lblOperador.Text.Replace("...", filtro.Operador1)
                Case "BETWEEN"
                    sb.AppendFormat("{0} {1} {2}", filtro.Operador1, GetText("msgand"), filtro.Operador2)
                Case "IN", "NOTIN"
                    Dim FirstItem As Boolean = True
                    For Each Valor As String In filtro.Operador1.Split(";"c)
                        If Not String.IsNullOrWhiteSpace(Valor) Then
                            If Not FirstItem Then sb.AppendFormat(" {0} ", Globalization.Glossary.GetText("msgor", Nothing))
                            sb.Append(Valor)
                            FirstItem = False
                        End If
                    Next
            End Select

            CType(e.Item.FindControl("lblDescricao"), Label).Text = sb.ToString()

            Dim btn As ImageButton = CType(e.Item.FindControl("removeFiltro"), ImageButton)
            ' rptFilters_ItemCommand removes by the identifier in CommandArgument and does not
            ' check this command name.
            btn.CommandName = "DEL"
            btn.CommandArgument = filtro.Identificador
        End If
    End Sub

#End Region

#Region " Agrupamento "

    ''' <summary>
    ''' Rebuilds the grouping tab from Configuracao. Only fields kept by RemoveUngroupableFields are
    ''' listed, sorted by NomeCampo, in both the group-field and value-field dropdowns. The last
    ''' field with a grouping type becomes the selected group field. The first grouped field that
    ''' has a value field supplies the value selection.
    ''' </summary>
    Private Sub CarregaAgrupamentos()
        ddlAgrupamento.Items.Clear()
        ddlValoresAgrupamento.Items.Clear()

        Dim agrupamentoSelecionado As String = String.Empty
        Dim valorAgrupamentoSeleciondo As String = String.Empty

        ddlAgrupamento.Items.Add(GetListItem(GetText("msgnonem"), "NONE"))

        Dim Campos = Listagens.Markers.RemoveUngroupableFields(Configuracao.Campos)

        ' carrega dropdown com todos os campos
        For Each campo As CampoListagem In (From c In Campos Select c).OrderBy(Function(c) c.NomeCampo)
            ddlAgrupamento.Items.Add(GetListItem(campo.TituloCampo, campo.Identificador))
            ddlValoresAgrupamento.Items.Add(GetListItem(campo.TituloCampo, campo.Identificador))

            If campo.Agrupamento <> TipoAgrupamento.None Then
                agrupamentoSelecionado = campo.Identificador
                ' Selects the field's aggregation type, then TrataAgrupamento shows or hides the
                ' value-field panel to match.
                ddlTipoAgrupamento.Items.FindByValue(CStr(CInt(campo.Agrupamento))).Selected = True
                TrataAgrupamento()
                ' caso tenha valor de agrupamento e ja nao exista outro agrupamento pre selecionado, trata o campo
                If Not String.IsNullOrWhiteSpace(campo.ValoresAgrupamento) AndAlso
                    String.IsNullOrWhiteSpace(valorAgrupamentoSeleciondo) Then
                    valorAgrupamentoSeleciondo = campo.ValoresAgrupamento
                End If
            End If
        Next

        ddlAgrupamento.ClearSelection()
        If Not String.IsNullOrWhiteSpace(agrupamentoSelecionado) Then
            ddlAgrupamento.Items.FindByValue(agrupamentoSelecionado).Selected = True
        End If

        ' tipo de agrupamento no grid
        ddlGroupShow.Items.Clear()
        ddlGroupShow.Items.Add(GetListItem(GetText("noaggr"), "NONE"))
        ddlGroupShow.Items.Add(GetListItem(GetText("aggdrill"), "DRL"))
        ddlGroupShow.Items.Add(GetListItem(GetText("aggonly"), "GRP"))
        ddlGroupShow.Items.Add(GetListItem(GetText("aggpop"), "POP"))

        ' A configuration with no display mode, or with "NONE" while a field is grouped, is
        ' switched to drill-down ("DRL").
        If String.IsNullOrWhiteSpace(Configuracao.ExibicaoAgrupamento) OrElse
            (Configuracao.ExibicaoAgrupamento = "NONE" AndAlso
             Not String.IsNullOrWhiteSpace(agrupamentoSelecionado)) Then
            Configuracao.ExibicaoAgrupamento = "DRL"
        End If

        If Not String.IsNullOrWhiteSpace(Configuracao.ExibicaoAgrupamento) AndAlso
            ddlGroupShow.Items.FindByValue(Configuracao.ExibicaoAgrupamento) IsNot Nothing Then
            ddlGroupShow.ClearSelection()
            ddlGroupShow.Items.FindByValue(Configuracao.ExibicaoAgrupamento).Selected = True
        End If

        ' When display is NONE (index 0), ToggleAgrupamento disables the controls and resets the
        ' group field to NONE, overriding the selection made above.
        ToggleAgrupamento(ddlGroupShow.SelectedIndex <> 0)

        ddlValoresAgrupamento.ClearSelection()
        If Not String.IsNullOrWhiteSpace(valorAgrupamentoSeleciondo) Then
            ddlValoresAgrupamento.Items.FindByValue(valorAgrupamentoSeleciondo).Selected = True
        End If

        ' seleciona o tipo de grafico da configuracao
        ddlTipoGrafico.ClearSelection()
        ' The saved chart type is selected by its integer value, then TrataTipoGrafico shows or
        ' hides the chart panel for it.
        ddlTipoGrafico.Items.FindByValue(CStr(CInt(Configuracao.Grafico))).Selected = True
        TrataTipoGrafico()
        txtGraphHeight.Text = CStr(Configuracao.AlturaGrafico)
        txtGraphWidth.Text = CStr(Configuracao.LarguraGrafico)
        chktitle.Checked = Configuracao.TituloGrafico

        chkMostrarTabela.Checked = Configuracao.MostrarTabela
        chkAddTotal.Checked = Configuracao.TabelaTotais
        chkAddPct.Checked = Configuracao.AddPct
        chkBindOnLoad.Checked = Configuracao.BindOnLoad
    End Sub

    ''' <summary>
    ''' Fills chart and aggregation types, guarded by the chart list's count. Both option panels
    ''' start hidden until TrataAgrupamento or TrataTipoGrafico shows them.
    ''' </summary>
    Private Sub CarregaTiposGrafico()
        If ddlTipoGrafico.Items.Count > 0 Then Return

        ddlTipoGrafico.Items.Add(GetListItem(GetText("msgnonem"), CStr(CInt(TipoGrafico.None)))) 'Nenhum
        ddlTipoGrafico.Items.Add(GetListItem(GetText("barchart"), CStr(CInt(TipoGrafico.Bar)))) 'Barra 
        ddlTipoGrafico.Items.Add(GetListItem(GetText("columnchart"), CStr(CInt(TipoGrafico.Column)))) 'Coluna
        ddlTipoGrafico.Items.Add(GetListItem(GetText("piechart"), CStr(CInt(TipoGrafico.Pieset)))) 'Pizza

        ddlTipoAgrupamento.Items.Add(GetListItem(GetText("msgcount"), CStr(CInt(TipoAgrupamento.Count)))) ' Contador
        ddlTipoAgrupamento.Items.Add(GetListItem(GetText("msgavg"), CStr(CInt(TipoAgrupamento.Avg)))) ' Media
        ddlTipoAgrupamento.Items.Add(GetListItem(GetText("msgsum"), CStr(CInt(TipoAgrupamento.Sum)))) ' Total

        pnlValAgrupa.Visible = False
        pnlGraph.Visible = False
    End Sub

    Private Sub ddlTipoAgrupamento_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlTipoAgrupamento.SelectedIndexChanged
        TrataAgrupamento()
    End Sub

    ''' <summary>
    ''' The value-field panel is needed only for Sum and Avg; Count needs no value field.
    ''' SalvaValoresAgrupamento stores a value field only while ddlValoresAgrupamento is visible.
    ''' </summary>
    Private Sub TrataAgrupamento()
        Select Case CInt(ddlTipoAgrupamento.SelectedValue)
            Case TipoAgrupamento.Count
                pnlValAgrupa.Visible = False
            Case TipoAgrupamento.Sum, TipoAgrupamento.Avg
                pnlValAgrupa.Visible = True
            Case Else
                ' nao pode acontecer
        End Select
    End Sub

    Private Sub ddlTipoGrafico_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlTipoGrafico.SelectedIndexChanged
        TrataTipoGrafico()
    End Sub

    ''' <summary>
    ''' Chart size and title options are shown only for a chart type other than None.
    ''' </summary>
    Private Sub TrataTipoGrafico()
        pnlGraph.Visible = (CInt(ddlTipoGrafico.SelectedValue) <> TipoGrafico.None)
    End Sub

    ''' <summary>
    ''' Reads the grouping tab only when it was shown in the last response. The chosen field
    ''' receives the aggregation type and, while its value dropdown is visible, the value field.
    ''' Every other field is reset, so at most one field stays grouped. Display NONE forces the
    ''' group field back to index 0, whose value "NONE" matches no field.
    ''' </summary>
    Private Sub SalvaValoresAgrupamento()
        If Configuracao Is Nothing OrElse
        Configuracao.Campos Is Nothing OrElse
        PreviousTab <> 3 Then Return

        Configuracao.ExibicaoAgrupamento = ddlGroupShow.SelectedValue
        If Configuracao.ExibicaoAgrupamento = "NONE" Then ddlAgrupamento.SelectedIndex = 0
        For NDX As Integer = 0 To Configuracao.Campos.Count - 1
            If Configuracao.Campos(NDX).Identificador = ddlAgrupamento.SelectedValue Then
                Configuracao.Campos(NDX).Agrupamento = CType(CInt(ddlTipoAgrupamento.SelectedValue), DrataVia.WFWorkflow.Objects.MarkerList.TipoAgrupamento)
                If ddlValoresAgrupamento.Visible Then
                    Configuracao.Campos(NDX).ValoresAgrupamento = ddlValoresAgrupamento.SelectedValue
                Else
                    Configuracao.Campos(NDX).ValoresAgrupamento = String.Empty
                End If
            Else
                Configuracao.Campos(NDX).Agrupamento = 0
                Configuracao.Campos(NDX).ValoresAgrupamento = String.Empty
            End If
        Next

        ' With no group field, chart and table options fall back to defaults. Otherwise a blank
        ' height or width becomes 0, so an empty txtGraphWidth saves LarguraGrafico 0.
        If ddlAgrupamento.SelectedIndex = 0 Then
            Configuracao.MostrarTabela = False
            Configuracao.Grafico = 0
            Configuracao.LarguraGrafico = 0
            Configuracao.AlturaGrafico = 0
            Configuracao.TituloGrafico = True
            Configuracao.TabelaTotais = False
            Configuracao.AddPct = False
            Configuracao.BindOnLoad = False
        Else
            Configuracao.Grafico = CType(CInt(ddlTipoGrafico.SelectedValue), DrataVia.WFWorkflow.Objects.MarkerList.TipoGrafico)
            Configuracao.AlturaGrafico = CInt(If(String.IsNullOrWhiteSpace(txtGraphHeight.Text), "0", txtGraphHeight.Text))
            Configuracao.LarguraGrafico = CInt(If(String.IsNullOrWhiteSpace(txtGraphWidth.Text), "0", txtGraphWidth.Text))

            Configuracao.MostrarTabela = chkMostrarTabela.Checked
            Configuracao.TabelaTotais = chkAddTotal.Checked
            Configuracao.AddPct = chkAddPct.Checked
            Configuracao.BindOnLoad = chkBindOnLoad.Checked
            Configuracao.TituloGrafico = chktitle.Checked
        End If
    End Sub

    ''' <summary>
    ''' Disabling also resets the group field to NONE, so a disabled tab is saved with no grouped
    ''' field.
    ''' </summary>
    Private Sub ToggleAgrupamento(enableEdit As Boolean)
        If Not enableEdit Then ddlAgrupamento.SelectedIndex = 0
        ddlAgrupamento.Enabled = enableEdit
        ddlTipoAgrupamento.Enabled = enableEdit
        ddlValoresAgrupamento.Enabled = enableEdit
        chkMostrarTabela.Enabled = enableEdit
        chkAddTotal.Enabled = enableEdit
        chkAddPct.Enabled = enableEdit
        chkBindOnLoad.Enabled = enableEdit

        ddlTipoGrafico.Enabled = enableEdit
        txtGraphWidth.Enabled = enableEdit
        txtGraphHeight.Enabled = enableEdit
        chktitle.Enabled = enableEdit
    End Sub

    Private Sub ddlGroupShow_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlGroupShow.SelectedIndexChanged
        ToggleAgrupamento(ddlGroupShow.SelectedIndex <> 0)
    End Sub

#End Region

#Region " Listagem "
    ''' <summary>
    ''' Offers three listing modes: NOLIST, ALLOWLIST and ALLOWDETAILS. Popup choices come from the
    ''' workspace popup configurations and are valued by ConfigId, so SalvaDadosListagem can parse
    ''' PopUpType back as an integer.
    ''' </summary>
    Private Sub CarregaTiposListagem()
        ddlTipoListagem.Items.Clear()

        ddlTipoListagem.Items.Add(New ListItem(GetText("msgnone"), "NOLIST"))
        ddlTipoListagem.Items.Add(New ListItem(GetText("listonly"), "ALLOWLIST"))
        ddlTipoListagem.Items.Add(New ListItem(GetText("listanddet"), "ALLOWDETAILS"))

        Dim itemConfig As IEnumerable(Of Objects.AreadeTrabalho.ItemPageConfig) = Services.Configuration.AreaDeTrabalho.PopUpConfig.List()

        ddlPopUps.Items.Clear()
        For Each i As Objects.AreadeTrabalho.ItemPageConfig In itemConfig
            ddlPopUps.Items.Add(New ListItem(i.ConfigAlias, i.ConfigId.ToString()))
        Next
    End Sub

    ''' <summary>
    ''' Enables or disables every listing option, sort controls included. CarregarDadosListagem
    ''' enables them only when the mode is not the first item, NOLIST.
    ''' </summary>
    Private Sub ToggleListagem(enableItems As Boolean)
        chkBindListOnLoad.Enabled = enableItems
        chkAllowExport.Enabled = enableItems
        chkAllowSort.Enabled = enableItems
        txtPageSize.Enabled = enableItems
        ddlPopUps.Enabled = enableItems

        ' ordem de listagem
        ddlSort.Enabled = enableItems
        chkDescending.Enabled = enableItems
    End Sub

    ''' <summary>
    ''' Restores the listing tab from Configuracao. A value missing from a dropdown leaves it on its
    ''' first item. The service link is shown only when a key already exists.
    ''' </summary>
    Private Sub CarregarDadosListagem()
        ddlTipoListagem.ClearSelection()
        If ddlTipoListagem.Items.FindByValue(Configuracao.TipoListagem) IsNot Nothing Then
            ddlTipoListagem.Items.FindByValue(Configuracao.TipoListagem).Selected = True
        End If
        ToggleListagem(ddlTipoListagem.SelectedIndex <> 0)
        chkBindListOnLoad.Checked = Configuracao.BindListOnLoad
        chkAllowExport.Checked = Configuracao.AllowExport
        chkAllowSort.Checked = Configuracao.AllowSort
        chkIncludeFinished.Checked = Configuracao.IncludeFinished
        chkExibirHistoricoItem.Checked = Configuracao.ExibirHistoricoItem
        txtPageSize.Text = Configuracao.PageSize.ToString

        ddlPopUps.ClearSelection()
        If ddlPopUps.Items.FindByValue(Configuracao.PopUpType.ToString()) IsNot Nothing Then
            ddlPopUps.Items.FindByValue(Configuracao.PopUpType.ToString()).Selected = True
        End If

        If Not String.IsNullOrWhiteSpace(Configuracao.Key) Then
            lblCreatedLink.Text = GetServiceLink()
        End If

        chkUseFieldTitles.Checked = Configuracao.UseTitleAsPropertyName
    End Sub

    ''' <summary>
    ''' Copies listing controls into Configuracao whenever fields exist. Unlike the field and
    ''' grouping routines it does not check PreviousTab, so these controls are read on every
    ''' navigation and on OK. PageSize and PopUpType are parsed with CInt.
    ''' </summary>
    Private Sub SalvaDadosListagem()
        If Configuracao Is Nothing OrElse
        Configuracao.Campos Is Nothing OrElse
        Configuracao.Campos.Count = 0 Then
            Return
        End If

        Configuracao.TipoListagem = ddlTipoListagem.SelectedValue
        Configuracao.BindListOnLoad = chkBindListOnLoad.Checked
        Configuracao.AllowExport = chkAllowExport.Checked
        Configuracao.AllowSort = chkAllowSort.Checked
        Configuracao.IncludeFinished = chkIncludeFinished.Checked
        Configuracao.PageSize = CInt(txtPageSize.Text)
        Configuracao.PopUpType = CInt(ddlPopUps.SelectedValue)
        Configuracao.ExibirHistoricoItem = chkExibirHistoricoItem.Checked
    End Sub

    ''' <summary>
    ''' Gives the autocomplete box an empty data source when it has none, so it binds with no
    ''' suggestions.
    ''' </summary>
    Private Sub itemsList_Load(sender As Object, e As EventArgs) Handles itemsList.Load
        If itemsList.DataSource Is Nothing Then
            itemsList.DataSource = New List(Of ListItem)
            itemsList.DataBind()
        End If
    End Sub

#End Region

#Region " Link "
    ''' <summary>
    ''' Looks up the current user by Windows logon or by login name, depending on the authentication
    ''' mode. It then stores that user's id and a new GUID key in Configuracao. Nothing is persisted
    ''' here; the key is kept only when OK saves the configuration, and creating a link again
    ''' replaces the key.
    ''' </summary>
    Protected Sub btnCreateLink_Click(sender As Object, e As EventArgs)
        Dim usuario As DrataVia.Objects.User
        If Library.Settings.IsWindowsAuthentication Then
            usuario = AccessManagement.UserManager.FindUser("WinLogon", Page.User.Identity.Name)
        Else
            usuario = AccessManagement.UserManager.FindUser("Login", Page.User.Identity.Name)
        End If
        Configuracao.UserId = usuario.Id
        Configuracao.Key = Guid.NewGuid().ToString

        lblCreatedLink.Text = GetServiceLink()
    End Sub

    ''' <summary>
    ''' Builds an absolute URL from the current request: scheme, host, and application path without
    ''' a trailing slash, so an application at the root gives "/WFContent/..." rather than
    ''' "//WFContent/...". The ContentId is encrypted with Encryption.EncNumber and the key is
    ''' appended as is.
    ''' </summary>
    Private Function GetServiceLink() As String
        Return $"{Request.Url.Scheme}://{Request.Url.Authority}{Request.ApplicationPath.TrimEnd("/"c)}/WFContent/Modules/WFWorkflow/WFMarkerHandler.aspx?ContentId={Encryption.EncNumber(Me.Configuracao.ContentId)}&Key={Configuracao.Key}"
    End Function

#End Region

End Class
