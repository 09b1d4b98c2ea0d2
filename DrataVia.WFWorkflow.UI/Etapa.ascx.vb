' Edits the configuration of one workflow step. On the first request it localizes the labels,
' fills the lists of other steps and SLA rows, sets up the message editor and copies the stored
' step into the controls. On a postback it only recreates the dynamically loaded message editor.
' btnok_Click validates the form, writes the controls back into the step and SLA config keys, then
' saves. After saving it pushes changed owners down to the step's items, processes dependencies
' and saves the work hours. The chosen message module, its editor control path and its
' configuration travel between requests in ViewState through ModuloMensagem, ControleMensagem and
' ConfigMensagem.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.ValdaRex.Management
Imports Telerik.Web.UI
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Domain
Imports System.Web.UI.HtmlControls
Imports System.Text
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services.UI
Imports DrataVia.Library
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.Globalization

''' <summary>
''' Editor for the step identified by ItemId within the process ProcessId; both are read here and
''' never assigned.
''' </summary>
Public Class Etapa
    Inherits ComponentEditorFactory

    ''' <summary>
    ''' List value of the built-in text message option. Choosing it clears ModuloMensagem and
    ''' ControleMensagem, so the ControleMensagem getter falls back to its default editor control.
    ''' </summary>
    Private Const MensagemPadrao As String = "TEXTMESSAGE"

#Region "Public Properties (override ComponentEditorFactory)"

    Public Overrides ReadOnly Property ModuloGuid As String
        Get
            Return "CA4F303D-F89E-4B92-9D4B-D8071358C57F"
        End Get
    End Property
#End Region

#Region "Page Events"

    ''' <summary>
    ''' Order matters on the first load. LoadCombos and LoadSLAs must fill lstetapa and rptSLA
    ''' before RestoreItem selects entries in them. ConfigMessage must fill ddlTipoMensagem before
    ''' any module can be selected. On postback the message editor is reloaded without touching the
    ''' selection, so that its posted values exist when btnok_Click looks it up with FindControl.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load

        If Not IsPostBack Then

            TrataRegionalization()

            LoadCombos()

            LoadSLAs()

            ConfigMessage()

            RestoreItem()

        Else

            LoadModuloMensagem(False)

        End If

        ' Registered on every request, because the SLA type dropdowns call changeWatermark from
        ' their onchange handler.
        LoadScripts()

        ' The title is the "edition" pattern filled with the lowercased step word, followed by the
        ' step name in brackets, for example "... [Approval]".
        Me.Page.Title = String.Format(Glossary.GetText("edition", Nothing), Services.MngGlossary.GetText("wfstep").ToLower) & " [" & txtNome.Text & "]"

    End Sub

    ''' <summary>
    ''' Builds the client function changeWatermark, which sets a SLA value box's watermark from the
    ''' selected SLA type. The case labels are the values added by LoadSLATypes: 0 gets a date
    ''' format, 1 and 2 get hh:mm, 3 and 6 get dd, and 4 gets the day-and-hour text.
    ''' </summary>
    Private Sub LoadScripts()

        Dim sc As New System.Text.StringBuilder

        sc.AppendLine("function changeWatermark(selValue, controlName) {")
        sc.AppendLine("    if ($find(controlName)) {")
        sc.AppendLine("    var oldValue = $find(controlName).get_emptyMessage();")
        sc.AppendLine("    switch(selValue) {")
        sc.AppendLine("        case '0':")
        ' AppendFormat adds no line break, so an AppendLine follows it. The glossary text is
        ' placed inside a single-quoted script literal.
        sc.AppendFormat("            $find(controlName).set_emptyMessage('{0}');", Services.MngGlossary.GetText("dateformat"))
        sc.AppendLine()
        sc.AppendLine("            break;")
        sc.AppendLine("        case '1':")
        sc.AppendLine("        case '2':")
        sc.AppendLine("            $find(controlName).set_emptyMessage('hh:mm');")
        sc.AppendLine("            break;")
        sc.AppendLine("        case '3':")
        sc.AppendLine("        case '6':")
        sc.AppendLine("            $find(controlName).set_emptyMessage('dd');")
        sc.AppendLine("            break;")
        sc.AppendLine("        case '4':")
        sc.AppendLine("        case '5':")
        sc.AppendFormat("            $find(controlName).set_emptyMessage('{0}');", Services.MngGlossary.GetText("msgdayhour"))
        sc.AppendLine()
        sc.AppendLine("            break;")
        sc.AppendLine("        default:")
        sc.AppendLine("            $find(controlName).set_emptyMessage('');")
        sc.AppendLine("    }")
        ' The selection is cleared only while the box has no value and still shows the old
        ' watermark as its text, so anything the user typed is kept.
        sc.AppendLine("    if ($find(controlName).get_value() == '' && $find(controlName).get_text() == oldValue) {$find(controlName).clearSelection();}")
        sc.AppendLine("    }")
        sc.AppendLine("}")

        ' ClientScriptManager keys blocks by type and key, so registering "pagescripts" again on
        ' the same page adds no second copy.
        Page.ClientScript.RegisterClientScriptBlock(GetType(String), "pagescripts", sc.ToString, True)

    End Sub

    ''' <summary>
    ''' Fills every visible caption from two sources: Services.MngGlossary.GetText(key) and
    ''' Glossary.GetText(key, Nothing).
    ''' </summary>
    Private Sub TrataRegionalization()
        lblModuleName.Text = Services.MngGlossary.GetText("wfstep")
        lblNome.Text = Services.MngGlossary.GetText("name")

        lblAccessList.Text = Services.MngGlossary.GetText("stepaccess")
        chketapas.Text = Services.MngGlossary.GetText("autoattach")
        lblUsuGestor.Text = Services.MngGlossary.GetText("stepowner")

        chkVinculada.Text = Services.MngGlossary.GetText("attachexec")
        chkVinculadaG.Text = Services.MngGlossary.GetText("attachcreator")
        chkAtribuicao.Text = Services.MngGlossary.GetText("enableattach")
        chkattribreq.Text = Services.MngGlossary.GetText("requiredattach")
        chkdelegate.Text = Services.MngGlossary.GetText("enabledelegate")
        lblgrupodelega.Text = Glossary.GetText("group", Nothing)

        btnok.Text = Glossary.GetText("ok", Nothing)
        btncancel.Value = Glossary.GetText("cancel", Nothing)
        ' Cancel is an HTML button; its click runs the client CancelEdit function instead of
        ' posting back.
        btncancel.Attributes.Add("onclick", "CancelEdit();")
        obrNome.ErrorMessage = Glossary.GetText("required", Nothing)

        lblsegsex.Text = Services.MngGlossary.GetText("segsex")
        lblsabado.Text = Services.MngGlossary.GetText("saturn")
        lbldomingo.Text = Services.MngGlossary.GetText("sunday")
        lbla1.Text = Services.MngGlossary.GetText("msgto")
        lbla2.Text = Services.MngGlossary.GetText("msgto")
        lbla3.Text = Services.MngGlossary.GetText("msgto")
        vlsegsexini.Text = Services.MngGlossary.GetText("errtime")
        vlsegsexfim.Text = Services.MngGlossary.GetText("errtime")
        vlsabadoini.Text = Services.MngGlossary.GetText("errtime")
        vlsabadofim.Text = Services.MngGlossary.GetText("errtime")
        vldomingoini.Text = Services.MngGlossary.GetText("errtime")
        vldomingofim.Text = Services.MngGlossary.GetText("errtime")

        lblAlias.Text = Services.MngGlossary.GetText("identifier")
        chkautoexec.Text = Services.MngGlossary.GetText("autoexec")
        lblTipoMensagem.Text = Services.MngGlossary.GetText("selmessagetype")

        chkContinuous.Text = Services.MngGlossary.GetText("contexec")
        chkAutoDetach.Text = Services.MngGlossary.GetText("autodetach")
        chkdelAttachments.Text = Services.MngGlossary.GetText("stepdelattachments")
        chkDelHistory.Text = Services.MngGlossary.GetText("stepdelhistory")

        ' The wipe-execution-history option is shown only when the setting is true; a missing
        ' setting counts as False.
        pnkDelHistory.Visible = DrataVia.Library.Settings.GetSetting(Of Boolean)("Lorvavex.Steps.AllowWipeExecData", False)

        ' Tabs are addressed by position, so tbConfig must have at least five tabs in this order.
        tbConfig.Tabs(0).Text = Services.MngGlossary.GetText("configurations")
        tbConfig.Tabs(1).Text = Services.MngGlossary.GetText("wfmessage")
        tbConfig.Tabs(2).Text = Services.MngGlossary.GetText("msgsla")
        tbConfig.Tabs(3).Text = Services.MngGlossary.GetText("advconfig")
        tbConfig.Tabs(4).Text = Services.MngGlossary.GetText("workhours")
    End Sub

    ''' <summary>
    ''' Offers every other step of the same process as the step whose executors get access to this
    ''' one; the current step is left out by comparing Id with ItemId.
    ''' </summary>
    Private Sub LoadCombos()

        Dim liEtapa As IEnumerable(Of Objects.EtapaProcesso) = Services.Processo.Configuration.Etapa.List(ProcessId)

        lstetapa.Items.Clear()

        For Each etapa As Objects.EtapaProcesso In liEtapa

            If etapa.Id <> ItemId Then

                lstetapa.Items.Add(New ListItem(etapa.Nome, etapa.Id))

            End If

        Next

    End Sub

    Private Sub LoadSLAs()

        ' One repeater row per SLA; rptSLA_ItemDataBound builds each row.
        rptSLA.DataSource = Services.Processo.Configuration.SLA.List()
        rptSLA.DataBind()

    End Sub

    Private Sub rptSLA_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rptSLA.ItemDataBound

        ' The header row only gets column captions; data and alternating rows get the per-SLA
        ' controls below.
        If e.Item.ItemType = ListItemType.Header Then

            DirectCast(e.Item.FindControl("lblSLA"), Literal).Text = Services.MngGlossary.GetText("msgsla")
            DirectCast(e.Item.FindControl("lblPrazo"), Literal).Text = Services.MngGlossary.GetText("due")
            DirectCast(e.Item.FindControl("lblUnidade"), Literal).Text = Services.MngGlossary.GetText("wftype")

        End If

        If e.Item.ItemType = ListItemType.Item OrElse e.Item.ItemType = ListItemType.AlternatingItem Then

            Dim sla As Objects.EtapaSla = DirectCast(e.Item.DataItem, Objects.EtapaSla)

            ' The hidden SLA id builds the config keys SLA_{id} and SLA_{id}_TYPE in RestoreItem
            ' and btnok_Click.
            DirectCast(e.Item.FindControl("slaID"), HiddenField).Value = sla.Id.ToString

            DirectCast(e.Item.FindControl("divCor"), HtmlGenericControl).Attributes.CssStyle.Add("background-color", sla.Cor)

            DirectCast(e.Item.FindControl("lblSLAName"), Label).Text = sla.Nome

            Dim ddlType As DropDownList = DirectCast(e.Item.FindControl("ddlType"), DropDownList)

            LoadSLATypes(ddlType)

            Dim ddlSLA As LorvavexContextList = DirectCast(e.Item.FindControl("ddlSLA"), LorvavexContextList)

            ddlSLA.ProcessId = ProcessId


            ' The first SLA row is fixed at type 1 with value "00:00", and both controls are
            ' disabled. RestoreItem skips index 0, so stored values never replace these.
            If e.Item.ItemIndex = 0 Then

                ddlType.ClearSelection()

                ' Relies on LoadSLATypes having just added an item with value "1".
                ddlType.Items.FindByValue("1").Selected = True

                ddlType.Enabled = False

                ddlSLA.SetSelectedValue("00:00")

                ddlSLA.Enabled = False

            End If

            ' Passes the new type value and the client id of this row's value box, so only that
            ' row's watermark changes.
            ddlType.Attributes.Add("onchange", String.Format("changeWatermark(this.value,'{0}');", ddlSLA.ClientID))

        End If

    End Sub

    ''' <summary>
    ''' Item order is display order only. The values are what is stored under SLA_{id}_TYPE and
    ''' later converted with CShort for ValidaPrazo; value 6 is listed between 3 and 4.
    ''' </summary>
    Private Sub LoadSLATypes(ddlType As DropDownList)

        ddlType.Items.Add(New ListItem(Services.MngGlossary.GetText("frmdate"), "0"))

        ddlType.Items.Add(New ListItem(Services.MngGlossary.GetText("workinghours"), "1"))

        ddlType.Items.Add(New ListItem(Services.MngGlossary.GetText("hours"), "2"))

        ddlType.Items.Add(New ListItem(Services.MngGlossary.GetText("workingdays"), "3"))

        ddlType.Items.Add(New ListItem(Services.MngGlossary.GetText("wfdays"), "6"))

        ddlType.Items.Add(New ListItem(Services.MngGlossary.GetText("duedatetime"), "4"))

    End Sub

    Private Sub chketapas_CheckedChanged(sender As Object, e As EventArgs) Handles chketapas.CheckedChanged

        ' Exactly one of the two access modes is shown: Etapas for access taken from another step,
        ' Acesso for an explicit access list.
        If chketapas.Checked Then

            Etapas.Visible = True
            Acesso.Visible = False

        Else

            Etapas.Visible = False
            Acesso.Visible = True

        End If

    End Sub

    Private Sub chkdelegate_CheckedChanged(sender As Object, e As EventArgs) Handles chkdelegate.CheckedChanged

        If chkdelegate.Checked Then

            delegar.Visible = True

        Else

            delegar.Visible = False

        End If

    End Sub

#End Region

#Region "CRUD"

    ''' <summary>
    ''' Copies the stored step into the controls. A step whose TipoEtapa is NaoConfigurada keeps
    ''' every control at its default.
    ''' </summary>
    Private Sub RestoreItem()

        Dim objItem As Objects.EtapaProcesso = Services.Processo.Configuration.Etapa.GetInfo(ItemId)

        If objItem Is Nothing OrElse objItem.Id < 1 Then

            CancelWindow()

        End If

        With objItem

            If .TipoEtapa <> Constantes.TipoEtapa.NaoConfigurada Then

                ' An Acesso that starts with AcessoExecEtapa means access comes from another step,
                ' and the rest of the string is that step's id. With the prefix followed by "42",
                ' the lstetapa item with value "42" is selected.
                If .Acesso.StartsWith(AgentesProcesso.AcessoExecEtapa) Then

                    Acesso.Visible = False
                    Etapas.Visible = True
                    chketapas.Checked = True

                    ' If that step is no longer in the list, nothing is selected, and btnok_Click
                    ' refuses to save until one is chosen.
                    If lstetapa.Items.FindByValue(.Acesso.Replace(AgentesProcesso.AcessoExecEtapa, "")) IsNot Nothing Then

                        lstetapa.ClearSelection()
                        lstetapa.Items.FindByValue(.Acesso.Replace(AgentesProcesso.AcessoExecEtapa, "")).Selected = True

                    End If

                Else

                    'Restaura lista de acesso
                    Acesso.Visible = True
                    Etapas.Visible = False
                    listaacesso.SelectedValues = .Acesso

                End If

                'Restaura as propriedades de atribuição
                chkAtribuicao.Checked = .Atribuicao
                ' Required attachment implies attachment enabled; btnok_Click enforces the same
                ' rule before saving.
                chkattribreq.Checked = .AtribuicaoObrigatoria

                If chkattribreq.Checked Then

                    chkAtribuicao.Checked = True

                End If

                ' A GrpDelegavel of 0 means no delegation group, so the delegation panel stays as
                ' it is.
                If .GrpDelegavel <> 0 Then

                    chkdelegate.Checked = True
                    delegar.Visible = True

                    Dim role = AccessManagement.RoleManager.RoleManagement.GetRole(.GrpDelegavel)

                    If role IsNot Nothing Then

                        ' The picker value is the role name followed by the EncNumber result of
                        ' the group id in brackets.
                        myRolePicker.SelectedValue = role.Name & " [" & Encryption.EncNumber(.GrpDelegavel) & "]"

                    End If

                End If

                'Restaura as propriedades gerais
                txtNome.Text = .Nome

                ' Vinculada_Usuario maps to chkVinculadaG and Vinculada to chkVinculada; any other
                ' type leaves both unchecked.
                If .TipoEtapa = TipoEtapa.Vinculada_Usuario Then

                    chkVinculadaG.Checked = True

                ElseIf .TipoEtapa = TipoEtapa.Vinculada Then

                    chkVinculada.Checked = True

                End If

                ' A blank Gestores leaves aclGestores empty, and btnok_Click then falls back to
                ' the current user as owner.
                If Not String.IsNullOrWhiteSpace(.Gestores) Then
                    aclGestores.SelectedValues = .Gestores
                End If

                'Mensagem
                If Not String.IsNullOrWhiteSpace(.Mensagem) Then

                    ' The stored module and config go into ViewState first. A control path is
                    ' looked up only for a non-empty module; otherwise the getter's default
                    ' control is used. LoadModuloMensagem(True) replaces the editor and selects
                    ' the module, and LoadMensagem then applies the config to that new editor.
                    ModuloMensagem = .ModuloMensagem
                    ConfigMensagem = .Mensagem

                    If Not String.IsNullOrWhiteSpace(ModuloMensagem) Then
                        ControleMensagem = Services.Processo.Configuration.Etapa.GetControleConfigMensagem(ModuloMensagem)
                    End If

                    LoadModuloMensagem(True)

                    LoadMensagem()

                End If

                'SLA
                For Each item As RepeaterItem In rptSLA.Items

                    ' Row 0 is skipped because rptSLA_ItemDataBound has already fixed its values.
                    If item.ItemIndex <> 0 Then

                        Dim hidden As HiddenField = DirectCast(item.FindControl("slaID"), HiddenField)

                        ' A missing SLA_{id} key yields String.Empty, which leaves the value box
                        ' empty.
                        DirectCast(item.FindControl("ddlSLA"), LorvavexContextList).SetSelectedValue(.GetConfig(String.Format("SLA_{0}", hidden.Value), String.Empty))


                        Dim ddlType As DropDownList = DirectCast(item.FindControl("ddlType"), DropDownList)

                        ' The stored type is applied only if it matches an item. Otherwise the row
                        ' keeps its current selection, and PreRender falls back to index 0 if none
                        ' is selected.
                        If ddlType.Items.FindByValue(.GetConfig(String.Format("SLA_{0}_TYPE", hidden.Value), String.Empty)) IsNot Nothing Then

                            ddlType.ClearSelection()
                            ddlType.Items.FindByValue(.GetConfig(String.Format("SLA_{0}_TYPE", hidden.Value), String.Empty)).Selected = True

                        End If

                    End If

                Next

                'Avançadas
                txtAlias.Text = .ApelidoEtapa
                chkautoexec.Checked = .AutoExec
                chkContinuous.Checked = .ContinuousExec
                chkAutoDetach.Checked = .AutoDetach

                chkdelAttachments.Checked = .DelStepAttachments
                chkDelHistory.Checked = .DelStepHistory

                ' Work hours come from a separate WorkDays record keyed by the step, not from
                ' objItem.
                LoadJornada()

                Me.Page.Title = String.Format(Glossary.GetText("edition", Nothing), Services.MngGlossary.GetText("wfstep").ToLower) & " [" & txtNome.Text & "]"

            End If

        End With

    End Sub

    ''' <summary>
    ''' Steps run in this order: validate the form, copy the controls into objItem, write the SLA
    ''' keys, save the step, propagate owners, process dependencies, save the work hours, then
    ''' close. Any early Exit Sub before the Update call leaves the stored step unchanged.
    ''' </summary>
    Protected Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click

        Dim objItem As Objects.EtapaProcesso = Services.Processo.Configuration.Etapa.GetInfo(ItemId)

        ' Default owner string for the current user; a user id of 7 gives "u7;". It is replaced
        ' whenever aclGestores has a selection.
        Dim newgestores As String = String.Format("u{0};", DrataVia.ValdaRex.Management.Settings.CurrentUser.Id)

        If Not String.IsNullOrWhiteSpace(aclGestores.SelectedValues) Then

            newgestores = aclGestores.SelectedValues

        End If

        ' A missing or non-positive item closes the window and saves nothing.
        If objItem Is Nothing OrElse objItem.Id < 1 Then

            CancelWindow()
            Exit Sub

        End If

        ' Both access checks share one message: the step mode needs a selected step, and the list
        ' mode needs a non-empty access list.
        If chketapas.Checked And lstetapa.SelectedIndex = -1 Then

            Page.ClientScript.RegisterStartupScript(Me.Page.GetType, "Error", "alert('" & Services.MngGlossary.GetText("erraccesslist") & "');", True)
            Exit Sub

        End If

        If listaacesso.SelectedValues = "" And Not chketapas.Checked Then
            Page.ClientScript.RegisterStartupScript(Me.Page.GetType, "Error", "alert('" & Services.MngGlossary.GetText("erraccesslist") & "');", True)
            Exit Sub

        End If

        ' Negative picker values are rejected, except -2.
        If CInt(myRolePicker.SelectedValue) < 0 And CInt(myRolePicker.SelectedValue) <> -2 Then
            Page.ClientScript.RegisterStartupScript(Me.Page.GetType, "Error", "alert('" & Services.MngGlossary.GetText("errdelegar") & "');", True)
            Exit Sub

        End If

        Dim changeOwner As Boolean = False

        ' Compared against the stored owners before the With block overwrites Gestores. Steps
        ' still NaoConfigurada never trigger propagation.
        If objItem.TipoEtapa <> Constantes.TipoEtapa.NaoConfigurada AndAlso objItem.Gestores <> newgestores Then

            changeOwner = True

        End If

        ' Reset first, so that if the editor control cannot be found, the message is saved empty.
        ConfigMensagem = String.Empty

        Dim Message As MessageModule = phConfigMensagem.FindControl(Me.ID & "_Message")

        If Message IsNot Nothing Then

            ConfigMensagem = Message.MessageConfig

        End If

        With objItem

            'Acessos
            If chketapas.Checked Then

                ' Stored as the prefix plus the chosen step id, the form RestoreItem parses back.
                .Acesso = String.Concat(AgentesProcesso.AcessoExecEtapa, lstetapa.SelectedValue)

            Else

                .Acesso = listaacesso.SelectedValues

            End If

            'Atribuição
            If chkattribreq.Checked Then

                chkAtribuicao.Checked = True

            End If

            .Atribuicao = chkAtribuicao.Checked
            .AtribuicaoObrigatoria = chkattribreq.Checked

            ' Unchecked clears the group to 0. Checked with a picker value of 0 keeps the
            ' previously stored group.
            If Not chkdelegate.Checked Then

                .GrpDelegavel = 0

            ElseIf CInt(myRolePicker.SelectedValue) <> 0 Then

                .GrpDelegavel = CInt(myRolePicker.SelectedValue)

            End If


            'identificação
            .Nome = txtNome.Text

            'restrição de acesso
            .PerfilRestricao = 0


            ' If both boxes are checked, chkVinculadaG wins; if neither is checked, the step
            ' becomes Normal.
            If chkVinculadaG.Checked Then

                .TipoEtapa = Constantes.TipoEtapa.Vinculada_Usuario

            ElseIf chkVinculada.Checked Then

                .TipoEtapa = Constantes.TipoEtapa.Vinculada

            Else

                .TipoEtapa = Constantes.TipoEtapa.Normal

            End If

            ' Overwrites the stored owners only after changeOwner has been computed.
            .Gestores = newgestores

            .Mensagem = ConfigMensagem

            .ModuloMensagem = ModuloMensagem

            .AutoExec = chkautoexec.Checked

            .ApelidoEtapa = txtAlias.Text

            .ContinuousExec = chkContinuous.Checked

            .AutoDetach = chkAutoDetach.Checked

            .DelStepAttachments = chkdelAttachments.Checked
            .DelStepHistory = chkDelHistory.Checked

        End With

        'SLA
        For Each item As RepeaterItem In rptSLA.Items

            Dim Hidden As HiddenField = DirectCast(item.FindControl("slaID"), HiddenField)

            Dim slaValue As LorvavexContextList = item.FindControl("ddlSLA")

            Dim ddlType As DropDownList = DirectCast(item.FindControl("ddlType"), DropDownList)

            ' An empty value clears a previously stored SLA and resets its type to "0"; if nothing
            ' was stored, no keys are written. A non-empty value is stored with its type and then
            ' checked by ValidaPrazo. A failure stops before Update, so the changes made so far
            ' exist only in memory.
            If String.IsNullOrWhiteSpace(slaValue.GetSelectedValue) Then

                If Not String.IsNullOrWhiteSpace(objItem.GetConfig(String.Format("SLA_{0}", Hidden.Value), String.Empty)) Then

                    'deixa vázio
                    objItem.AddConfig(String.Format("SLA_{0}", Hidden.Value), String.Empty)

                    objItem.AddConfig(String.Format("SLA_{0}_TYPE", Hidden.Value), "0")

                End If

            Else

                objItem.AddConfig(String.Format("SLA_{0}", Hidden.Value), slaValue.GetSelectedValue)

                objItem.AddConfig(String.Format("SLA_{0}_TYPE", Hidden.Value), ddlType.SelectedValue)

                If Not Services.Tools.ValidaPrazo(CShort(ddlType.SelectedValue), slaValue.GetSelectedValue, Nothing) Then

                    Page.ClientScript.RegisterStartupScript(GetType(String), "ERR", String.Format("alert('{0}');", Services.MngGlossary.GetText("errinvdue")), True)
                    Exit Sub

                End If


            End If

        Next

        ' If Update fails, a generic error is shown, and owner propagation, dependency processing
        ' and work hours are all skipped.
        Try

            Services.Processo.Configuration.Etapa.Update(objItem)

        Catch ex As Exception

            Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & String.Format(Glossary.GetText("errupdatef", Nothing), Services.MngGlossary.GetText("wfstep")) & "');", True)
            Exit Sub

        End Try

        '[Change Owner records.]

        If changeOwner Then

            ' Copies the new owners onto every item of this step, one Update call per item.
            Dim itemList As IEnumerable(Of Objects.EtapaItem) = Services.ItemProcesso.EtapaItem.List(-1, objItem.Id, False, 0, Nothing)

            For Each Item As Objects.EtapaItem In itemList

                Item.Gestores = objItem.Gestores

                Services.ItemProcesso.EtapaItem.Update(Item)

            Next

        End If

        '[Dependencias]
        Services.Processo.Configuration.Etapa.ProcessaDependencias(objItem.Id)

        'Jornadas
        GravaJornada()


        ' Reached only after every earlier step has completed without an early exit.
        CloseAndRefresh()

    End Sub

    ''' <summary>
    ''' Without a stored record, the six time boxes keep their defaults.
    ''' </summary>
    Private Sub LoadJornada()

        Dim work As Objects.Workdays = DrataVia.WFWorkflow.Services.Configuration.WorkDays.GetInfoByEtapa(ItemId)

        If work IsNot Nothing Then

            With work

                txtsegsexini.Text = .SegSexIni
                txtsegsexfim.Text = .SegSexFim
                txtsabadoini.Text = .SabadoIni
                txtsabadofim.Text = .SabadoFim
                txtdomingoini.Text = .DomingoIni
                txtdomingofim.Text = .DomingoFim

            End With

        End If

    End Sub

    ''' <summary>
    ''' A missing record or one with Id 0 is treated as new: it is bound to ItemId and ProcessId and
    ''' then created; otherwise the existing record is updated. The six time texts are stored
    ''' exactly as typed.
    ''' </summary>
    Private Sub GravaJornada()

        Dim work As Objects.Workdays = DrataVia.WFWorkflow.Services.Configuration.WorkDays.GetInfoByEtapa(ItemId)

        If work Is Nothing OrElse work.Id = 0 Then

            work = New Objects.Workdays

            work.EtapaId = ItemId
            work.ProcessoId = ProcessId

        End If

        With work

            .SegSexIni = txtsegsexini.Text
            .SegSexFim = txtsegsexfim.Text
            .SabadoIni = txtsabadoini.Text
            .SabadoFim = txtsabadofim.Text
            .DomingoIni = txtdomingoini.Text
            .DomingoFim = txtdomingofim.Text

        End With

        If work.Id <> 0 Then

            DrataVia.WFWorkflow.Services.Configuration.WorkDays.Update(work)

        Else

            DrataVia.WFWorkflow.Services.Configuration.WorkDays.Create(work)

        End If

    End Sub


#End Region

#Region "Mensagem"

    ''' <summary>
    ''' The type list must be filled before LoadModuloMensagem(True) so that the saved module can be
    ''' selected in it.
    ''' </summary>
    Private Sub ConfigMessage()
        CarregaTiposMensagem()

        LoadModuloMensagem(True)

    End Sub

    ''' <summary>
    ''' Module key held in ViewState; a missing or blank value reads as String.Empty, which means
    ''' the text option.
    ''' </summary>
    Public Property ModuloMensagem As String
        Get

            If String.IsNullOrWhiteSpace(ViewState("ModuloMensagem")) Then
                Return String.Empty
            Else
                Return ViewState("ModuloMensagem")
            End If


        End Get
        Set(value As String)
            Me.ViewState.Add("ModuloMensagem", value)
        End Set
    End Property

    ''' <summary>
    ''' A missing or blank value reads as "EtapaMensagem.ascx", so clearing it makes
    ''' LoadModuloMensagem load that default editor.
    ''' </summary>
    Public Property ControleMensagem As String
        Get
            If String.IsNullOrWhiteSpace(ViewState("ControleMensagem")) Then
                Return "EtapaMensagem.ascx"
            Else
                Return ViewState("ControleMensagem")
            End If
        End Get
        Set(value As String)
            Me.ViewState.Add("ControleMensagem", value)
        End Set
    End Property

    ''' <summary>
    ''' Only Nothing reads as String.Empty; a blank string is returned as stored.
    ''' </summary>
    Public Property ConfigMensagem As String
        Get
            If ViewState("Mensagem") Is Nothing Then
                Return String.Empty
            Else
                Return DirectCast(ViewState("Mensagem"), String)
            End If

        End Get

        Set(value As String)
            Me.ViewState.Add("Mensagem", value)
        End Set
    End Property

    ''' <summary>
    ''' Loads the editor control and gives it the fixed ID Me.ID &amp; "_Message", which
    ''' LoadMensagem and btnok_Click use with FindControl. The placeholder is cleared first, so only
    ''' one editor exists at a time. updateSelect is True only on the first-load paths; on postback
    ''' the user's dropdown choice is kept.
    ''' </summary>
    Private Sub LoadModuloMensagem(updateSelect As Boolean)

        If Not String.IsNullOrWhiteSpace(ControleMensagem) Then

            Dim msg As MessageModule = LoadControl(ControleMensagem)

            msg.ID = Me.ID & "_Message"
            msg.ProcessId = ProcessId
            msg.MessageConfig = ConfigMensagem

            phConfigMensagem.Controls.Clear()

            phConfigMensagem.Controls.Add(msg)

            If updateSelect Then
                If Not String.IsNullOrWhiteSpace(ModuloMensagem) Then
                    If ddlTipoMensagem.Items.FindByValue(ModuloMensagem) IsNot Nothing Then

                        ddlTipoMensagem.ClearSelection()
                        ddlTipoMensagem.Items.FindByValue(ModuloMensagem).Selected = True

                    End If
                End If
            End If

        End If
    End Sub


    Private Sub LoadMensagem()

        ' Assumes the editor was added just before by LoadModuloMensagem; it only reapplies the
        ' current config to it.
        Dim msg As MessageModule = phConfigMensagem.FindControl(Me.ID & "_Message")

        msg.MessageConfig = ConfigMensagem
    End Sub

    Private Sub CarregaTiposMensagem()

        ' Fills the list only once. The text option comes first, followed by one item per module,
        ' with the dictionary key as the text and its value as the item value.
        If ddlTipoMensagem.Items.Count <= 0 Then

            ddlTipoMensagem.Items.Add(New ListItem("Texto", MensagemPadrao))

            Dim modulos As Dictionary(Of String, String) = Services.Processo.Configuration.Etapa.ModulosMensagem(ProcessId)

            For Each keyItem As String In modulos.Keys

                ddlTipoMensagem.Items.Add(New ListItem(keyItem, modulos(keyItem)))

            Next

            ' With no modules there is nothing to choose, so the type selector is hidden and the
            ' text option stays in effect.
            If ddlTipoMensagem.Items.Count < 2 Then

                tipoMensagem.Visible = False
                ddlTipoMensagem.Visible = False
                lblTipoMensagem.Visible = False

                Exit Sub

            End If

            ' On the first load this runs before RestoreItem, so ModuloMensagem is still empty and
            ' index 0 is chosen. RestoreItem selects the saved module later.
            If Not String.IsNullOrWhiteSpace(ModuloMensagem) AndAlso ddlTipoMensagem.Items.FindByValue(ModuloMensagem) IsNot Nothing Then
                ddlTipoMensagem.ClearSelection()
                ddlTipoMensagem.Items.FindByValue(ModuloMensagem).Selected = True
            Else
                ddlTipoMensagem.SelectedIndex = 0
            End If

        End If

    End Sub

    ''' <summary>
    ''' Switching the type discards the current message config. This runs after Page_Load has
    ''' reloaded the old editor on postback, so the editor is replaced here.
    ''' </summary>
    Private Sub ddlTipoMensagem_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlTipoMensagem.SelectedIndexChanged

        phConfigMensagem.Controls.Clear()

        ConfigMensagem = String.Empty

        ' The text option clears both ViewState keys, so the default editor is loaded; any other
        ' choice looks up that module's control path.
        If ddlTipoMensagem.SelectedValue = MensagemPadrao Then
            ControleMensagem = String.Empty
            ModuloMensagem = String.Empty
        Else
            ControleMensagem = Services.Processo.Configuration.Etapa.GetControleConfigMensagem(ddlTipoMensagem.SelectedValue)
            ModuloMensagem = ddlTipoMensagem.SelectedValue
        End If

        phConfigMensagem.Controls.Clear()

        ' False, because the dropdown already shows the user's choice.
        LoadModuloMensagem(False)

    End Sub

    ''' <summary>
    ''' Runs after RestoreItem, so each SLA box gets the watermark for its restored type. Later type
    ''' changes are handled in the browser by changeWatermark.
    ''' </summary>
    Private Sub Etapa_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender

        If Not IsPostBack Then

            For Each item As RepeaterItem In rptSLA.Items

                Dim ddlSLA As LorvavexContextList = DirectCast(item.FindControl("ddlSLA"), LorvavexContextList)
                Dim ddlType As DropDownList = DirectCast(item.FindControl("ddlType"), DropDownList)

                ' A row with no selected type falls back to the first item, value "0", so CInt
                ' below always receives a value from the list.
                If String.IsNullOrWhiteSpace(ddlType.SelectedValue) Then
                    ddlType.SelectedIndex = 0

                End If

                ddlSLA.EmptyMessage = GetWatermark(CInt(ddlType.SelectedValue))

            Next

        End If

    End Sub

#End Region

End Class
