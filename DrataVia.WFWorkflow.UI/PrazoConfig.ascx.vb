' Drives the edit form for one deadline (Prazo) of a workflow step, with a name, priority,
' deadline type, deadline value, loop flag and, for the interval type, an interval value. On the
' first load it fills the priority and type lists and, when PrazoId is not 0, copies the saved
' deadline into the controls. LoadScripts runs on every request and emits the client functions
' that switch the value watermark, the interval panel and the loop checkbox when the type changes.
' btnok_Click validates the input, checks IsAllowed for the module, creates or updates the
' deadline and its activity, then closes or redirects to the module's admin page.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.Monitoring
Imports DrataVia.Globalization
Imports Telerik.Web.UI

Public Class PrazoConfig

    Inherits ComponentEditorFactory

#Region "Page_Load"

    Private Sub PrazoConfig_Load(sender As Object, e As EventArgs) Handles Me.Load
        '' Just need to load once
        If Not IsPostBack Then
            TrataRegionalization()
            '' Editing
            MontaPrioridades()
            MontaPrazos()
            RecuperaItem()
        End If
        Me.LoadScripts()
        Page.Title = String.Format(Glossary.GetText("edition"), MngGlossary.GetText("trigger").ToLower)
    End Sub
#End Region
#Region "UI"
    Private Sub VerificaPainelIntervalo()
        'Verifica se é edição de prazo. Caso seja com tipo de prazo intervalo, mostra controles referentes ao prazo
        Dim prz As Objects.Prazo = Services.Processo.Configuration.Prazo.GetInfo(Me.PrazoId)
        If prz IsNot Nothing Then
            If prz.Tipo = Constantes.TipoPrazo.Intervalo Then
                Me.pnlIntervalo.Style.Remove("display")
                Me.pnlIntervalo.Style.Add("display", "block")
            End If
        End If
    End Sub
    Private Sub MontaPrioridades()
        Dim lstprio As IEnumerable(Of Objects.Prioridade) = DrataVia.WFWorkflow.Services.Configuration.Prioridade.List()
        Me.lstprioridades.DataTextField = "Titulo"
        Me.lstprioridades.DataValueField = "Valor"
        Me.lstprioridades.DataSource = lstprio
        Me.lstprioridades.DataBind()

        '' Add Select
        Me.lstprioridades.Items.Insert(0, New ListItem(MngGlossary.GetText("any"), "-1"))

    End Sub
    Private Sub MontaPrazos()
        Me.ddlPrazo.ProcessId = Me.ProcessId
        ' The option values are the TipoPrazo members, and the client switch in LoadScripts
        ' compares against these values as strings.
        Me.ddlType.Items.Add(New ListItem(MngGlossary.GetText("datetime"), Constantes.TipoPrazo.DataHora))
        Me.ddlType.Items.Add(New ListItem(MngGlossary.GetText("workinghours"), Constantes.TipoPrazo.HoraUtil))
        Me.ddlType.Items.Add(New ListItem(MngGlossary.GetText("hours"), Constantes.TipoPrazo.HorasCorridas))
        Me.ddlType.Items.Add(New ListItem(MngGlossary.GetText("workingdays"), Constantes.TipoPrazo.DiaUtil))
        Me.ddlType.Items.Add(New ListItem(MngGlossary.GetText("wfdays"), Constantes.TipoPrazo.Dias))
        Me.ddlType.Items.Add(New ListItem(MngGlossary.GetText("duedatetime"), Constantes.TipoPrazo.Expression))
        Me.ddlType.Items.Add(New ListItem(MngGlossary.GetText("workspaceitems"), Constantes.TipoPrazo.Intervalo))
        ' Each type change passes the spinner's client id, so changeWatermark can find it with
        ' $find.
        Me.ddlType.Attributes.Add("onchange", String.Format("changeWatermark(this.value,'{0}');", Me.ddlPrazo.ClientID))
    End Sub
    Private Sub TrataRegionalization()

        lblnome.Text = MngGlossary.GetText("name")
        lblprioridade.Text = MngGlossary.GetText("priority")
        lblprazo.Text = MngGlossary.GetText("trigger")
        chkloop.Text = MngGlossary.GetText("loopaction")

        obrnome.ErrorMessage = Glossary.GetText("required")

        btnok.Text = Glossary.GetText("ok")
        btncancel.Value = Glossary.GetText("cancel")
        btncancel.Attributes.Add("onclick", "CancelEdit();")


        lbltitle.Text = MngGlossary.GetText("triggerconfiguration")
        lblIntervalo.Text = MngGlossary.GetText("interval")
    End Sub
    Private Sub LoadScripts()
        Dim sb As Text.StringBuilder = New System.Text.StringBuilder

        '' Toggle Loop option
        sb.AppendLine("function toggleLoopOption(selValue) {")
        ' The checkbox id is baked into the script at render time; the function returns silently
        ' when the checkbox is not on the page.
        sb.AppendFormat("    var chk = document.getElementById('{0}');", Me.chkloop.ClientID)
        sb.AppendLine()
        sb.AppendLine("    if (!chk) { return; }")
        ' Only the DataHora type hides and unchecks the loop option, which matches the server rule
        ' in btnok_Click that never saves Loop for DataHora.
        sb.AppendFormat("    var hide = (selValue == '{0}');", CInt(Constantes.TipoPrazo.DataHora))
        sb.AppendLine()
        sb.AppendLine("    chk.disabled = hide;")
        sb.AppendLine("    if (hide) { chk.checked = false; }")
        sb.AppendLine("    document.getElementById('pnlLoop').style.display = hide ? 'none' : 'block';")
        sb.AppendLine("}")

        '' Watermark
        sb.AppendLine("function changeWatermark(selValue, controlName) {")
        ' The interval panel is hidden first on every change and is shown again only in the '7'
        ' branch below.
        sb.AppendLine("document.getElementById('pnlIntervalo').style.display = 'none';")
        sb.AppendLine("toggleLoopOption(selValue);")
        sb.AppendLine("    if ($find(controlName)) {")
        sb.AppendLine("    var oldValue = $find(controlName).get_emptyMessage();")
        sb.AppendLine("    switch(selValue) {")
        sb.AppendLine("        case '0':")
        sb.AppendFormat("            $find(controlName).set_emptyMessage('{0}');", MngGlossary.GetText("dateformat"))
        sb.AppendLine()
        sb.AppendLine("            break;")
        sb.AppendLine("        case '1':")
        sb.AppendLine("        case '2':")
        sb.AppendLine("            $find(controlName).set_emptyMessage('hh:mm:ss');")
        sb.AppendLine("            break;")
        sb.AppendLine("        case '3':")
        sb.AppendLine("        case '6':")
        sb.AppendLine("            $find(controlName).set_emptyMessage('dd');")
        sb.AppendLine("            break;")
        sb.AppendLine("        case '4':")
        sb.AppendLine("        case '5':")
        sb.AppendFormat("            $find(controlName).set_emptyMessage('{0}');", MngGlossary.GetText("msgdayhour"))
        sb.AppendLine()
        sb.AppendLine("            break;")
        sb.AppendLine("        case '7':")
        sb.AppendFormat("            $find(controlName).set_emptyMessage('9999');", MngGlossary.GetText("workspaceitems"))
        sb.AppendLine("              document.getElementById('pnlIntervalo').style.display = 'block' ;                   ")
        sb.AppendLine()
        sb.AppendLine("            break;")
        sb.AppendLine("        default:")
        sb.AppendLine("            $find(controlName).set_emptyMessage('');")
        sb.AppendLine("    }")
        ''Se o spinner não tiver nome, o set_emptyMessage não funciona direito, e o valor fica em branco.
        ''Então, caso esteja em branco, faz isso, que dá certo: http://stackoverflow.com/questions/3030991/telerikrad-spinner-set-emptymessage-not-showing
        sb.AppendLine("    if ($find(controlName).get_value() == '' && $find(controlName).get_text() == oldValue) {$find(controlName).clearSelection();}")
        sb.AppendLine("    }")
        sb.AppendLine("}")

        ' The script is registered under the fixed key "pagescripts", so a second registration
        ' with the same type and key during one request is ignored.
        Me.Page.ClientScript.RegisterClientScriptBlock(GetType(String), "pagescripts", sb.ToString, True)

        '' Start toggling loop option state to match dropdown value (just once)
        Me.Page.ClientScript.RegisterStartupScript(GetType(String), "initloopoption", String.Format("toggleLoopOption(document.getElementById('{0}').value);", Me.ddlType.ClientID), True)

    End Sub
#End Region

#Region "Data"
    Private Sub RecuperaItem()
        '' recupera item, caso esteja editando
        If Me.PrazoId = 0 Then
            Return
        End If
        Dim item As Prazo = DrataVia.WFWorkflow.Services.Processo.Configuration.Prazo.GetInfo(Me.PrazoId)
        If (item Is Nothing OrElse item.Id < 1) Then
            Return
        End If
        txtnome.Text = item.Nome

        ' Priority and type are selected only when the saved value exists among the options;
        ' otherwise the list keeps its current selection.
        Me.ddlPrazo.SetSelectedValue(item.Valor)
        If Me.lstprioridades.Items.FindByValue(item.PrioridadeId) IsNot Nothing Then
            Me.lstprioridades.ClearSelection()
            Me.lstprioridades.Items.FindByValue(item.PrioridadeId).Selected = True
        End If
        If Me.ddlType.Items.FindByValue(CInt(item.Tipo)) IsNot Nothing Then
            Me.ddlType.ClearSelection()
            Me.ddlType.Items.FindByValue(CInt(item.Tipo)).Selected = True
        End If
        Me.chkloop.Checked = item.Loop


        ' Shows the interval panel server-side for saved interval deadlines, since the client
        ' script reveals it only after the type changes.
        If item.Tipo = Constantes.TipoPrazo.Intervalo Then
            Me.pnlIntervalo.Style.Remove("display")
            Me.pnlIntervalo.Style.Add("display", "block")
            Me.txtIntervalo.Text = item.Intervalo
        End If


    End Sub
    Protected Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        ' A ThreadAbortException is caught on its own and ignored, so only other failures,
        ' including the missing-module exception below, are logged through Monitoring and shown as
        ' an alert.
        Try
            Dim tipoprazo As Constantes.TipoPrazo = CType(Me.ddlType.SelectedValue, Constantes.TipoPrazo)


            ' An empty deadline value stops the save with the errmdue alert before any
            ' type-specific check runs.
            If (String.IsNullOrWhiteSpace(Me.ddlPrazo.GetSelectedValue())) Then
                Me.Page.ClientScript.RegisterStartupScript(GetType(String), "ERR", String.Format("alert('{0}');", MngGlossary.GetText("errmdue")), True)
                Return
            End If

            If Not ValidaPrazo(tipoprazo, Me.ddlPrazo.GetSelectedValue(), Me.txtIntervalo.Text) Then
                Me.Page.ClientScript.RegisterStartupScript(GetType(String), "ERR", String.Format("alert('{0}');", MngGlossary.GetText("errinvdue")), True)
                Return
            End If

            '' Item e Module
            Dim item As Prazo
            ' New deadlines take the control's ModuloId; existing ones keep the module stored with
            ' them, which is then looked up for the permission check and the redirect.
            If Me.PrazoId = 0 Then
                item = New Prazo()
                item.ModuloId = Me.ModuloId
            Else
                item = Services.Processo.Configuration.Prazo.GetInfo(Me.PrazoId)
            End If
            Dim _module As Objects.Modulo = Configuration.Modulo.GetInfo(item.ModuloId)
            If (_module Is Nothing OrElse _module.Id < 1) Then
                Throw New Exception("Module not found for Due configuration!")
            End If

            Dim exectype As Integer = CInt(Me.ddlType.SelectedValue)
            ' A false result stops the save with the errdec00 alert, so nothing is created or
            ' updated.
            If (Not IsAllowed(_module, tipoprazo)) Then
                Me.Page.ClientScript.RegisterStartupScript(GetType(String), "ERR", String.Format("alert('{0}');", MngGlossary.GetText("errdec00")), True)
                Return
            End If

            With item
                .Etapa = DrataVia.WFWorkflow.Services.Processo.Configuration.Etapa.GetInfo(Me.EtapaId)

                '' Loop só será true quando a opção estiver habilitada e for diferente de Date/Time
                .Loop = Me.chkloop.Checked AndAlso tipoprazo <> Constantes.TipoPrazo.DataHora

                .Nome = Me.txtnome.Text
                .PrioridadeId = CInt(Me.lstprioridades.SelectedValue)
                .Tipo = tipoprazo
                .Valor = Me.ddlPrazo.GetSelectedValue()
                .Acao = Constantes.TipoAcao.DecoratorPrazo
                .Intervalo = Me.txtIntervalo.Text

                ' An activity is created only when the deadline has no ParamAcao yet, and its new
                ' id is stored as text, so on later edits the same activity is reused.
                If String.IsNullOrWhiteSpace(.ParamAcao) Then

                    Dim actitem As New DrataVia.WFWorkflow.Objects.Atividade
                    With actitem
                        .ModuloId = _module.Id
                        .ModuloGUID = _module.Guid
                        .Nome = item.Nome
                        .PartId = 0
                        .ProcessoId = Me.ProcessId
                    End With
                    .ParamAcao = Services.Processo.Configuration.Atividade.Create(actitem).ToString()
                End If

            End With
            ' The same PrazoId test that chose between a new and a loaded item decides between
            ' Create and Update.
            If Me.PrazoId = 0 Then
                Services.Processo.Configuration.Prazo.Create(item)
            Else
                Services.Processo.Configuration.Prazo.Update(item)
            End If

            ' Modules without an admin page just close the editor; the others get a redirect
            ' carrying the encrypted ids.
            If String.IsNullOrWhiteSpace(_module.ASPXAdm) Then
                Me.CloseAndRefresh()
            Else
                '' Redirect
                Dim url As New Text.StringBuilder()

                url.Append(DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.Admin)
                url.Append("WFWorkflow/")
                url.Append(_module.ASPXAdm)
                url.AppendFormat("?PRAZOID={0}", Library.Encryption.EncNumber(item.Id))
                url.AppendFormat("&ETAPAID={0}", Library.Encryption.EncNumber(Me.EtapaId))
                url.AppendFormat("&PROCID={0}", Library.Encryption.EncNumber(Me.ProcessId))
                url.AppendFormat("&MODULOID={0}", Library.Encryption.EncNumber(Me.ModuloId))
                ' ParamAcao holds the activity id as text, so it is converted back to a number and
                ' sent as both ATIVIDADEID and ITEMID.
                url.AppendFormat("&ATIVIDADEID={0}", Library.Encryption.EncNumber(CInt(item.ParamAcao)))
                url.AppendFormat("&ITEMID={0}", Library.Encryption.EncNumber(CInt(item.ParamAcao)))

                ' Passing False lets the current response finish instead of ending the request
                ' right away.
                Response.Redirect(url.ToString, False)

            End If

        Catch ex As System.Threading.ThreadAbortException

        Catch ex As System.Exception
            Monitoring.Events.Raise(EventTypes.Error, "Due Configuration", ex.ToString, EventCodes.GeneralError)
            Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & String.Format(Glossary.GetText("errupdatem"), MngGlossary.GetText("addrole")) & "');", True)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Expression deadlines and modules whose Guid is not among the three listed are always
    ''' allowed; for listed modules the deadline value must not be zero. Examples: "0" returns
    ''' False, "00:00:00" has no nonzero numeric part and returns False, "01:00" returns True at its
    ''' first part, and a value without ":" that is not numeric returns True.
    ''' </summary>
    Public Function IsAllowed(ByVal moduleinfo As Modulo, ByVal execType As Constantes.TipoPrazo) As Boolean

        '' SOMENTE liberado para estes módulos
        If execType = Constantes.TipoPrazo.Expression Then Return True
        Dim _modLiberados As New List(Of String) From {"5e1b5704-9a42-48b6-9dc0-a8625cfeb7b1", "b190949d-2519-4a59-be72-3dd0f1033810", "d7841b5b-fdfe-40b8-9a4b-2b01935236c6"}
        ' The Guid is lower-cased before comparison, so listed modules match whatever case they
        ' are stored in.
        If Not (_modLiberados.Contains(moduleinfo.Guid.ToLower)) Then Return True

        '' Aqui, testamos o prazo, e se for 0, retornamos False
        Dim pz As String = Me.ddlPrazo.GetSelectedValue().Trim()
        '' Verifica se vai salvar valor 0
        If (IsNumeric(pz) AndAlso CInt(pz) = 0) Then
            Return False
        End If

        '' Só se tiver ":", verifica o valor em todos os lugares e pode retornar false
        If (pz.Contains(":")) Then
            For Each part As String In pz.Split(":")
                If (IsNumeric(part) AndAlso CInt(part) <> 0) Then
                    Return True
                End If
            Next
            Return False
        End If

        Return True

    End Function

#Region "PreRender"
    Private Sub PrazoConfig_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        If Not IsPostBack Then
            If (String.IsNullOrWhiteSpace(Me.ddlType.SelectedValue)) Then Me.ddlType.SelectedIndex = 0
            ' On the first render the first type is selected if none is, and the spinner's
            ' watermark is set from that type, because the client script changes it only on later
            ' changes.
            Me.ddlPrazo.EmptyMessage = GetWatermark(CInt(Me.ddlType.SelectedValue))
        End If

    End Sub
#End Region
End Class
