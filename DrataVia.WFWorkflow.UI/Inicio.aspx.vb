' Editor page for the start step of a workflow process: it shows and saves the step's access list,
' its auto-execution and hidden flags, and one due-time setting per SLA level. On the first
' request it localizes the labels, binds one repeater row per SLA, and then reads the stored
' values into those rows, so binding must come before restoring. Each row keeps its SLA id in a
' hidden field, and that id forms the config keys SLA_{id} and SLA_{id}_TYPE used by both restore
' and save. A client function swaps the due field's watermark when the unit changes, and PreRender
' sets the initial watermark.
Imports DrataVia.Globalization.Glossary
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Services.UI
Imports DrataVia.WFWorkflow.Services.Processo.Configuration
Imports System.Text
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Public Class Inicio
    Inherits ComponentEditorFactory
    Public Overrides ReadOnly Property ModuloGuid As String
        Get
            Return "36D24F1D-15DE-47F8-9300-F85057D28737"
        End Get
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Binding and restoring run only on the first request; on postback the repeater rows and
        ' their selections come back from view state, and rebinding here would discard the user's
        ' edits.
        If Not IsPostBack Then
            TrataRegionalization()
            LoadSLAs()
            RestoreItem()
        End If
        ' Registered on every request, postbacks included, so changeWatermark is defined on each
        ' rendered page.
        LoadScripts()
        ' The glossary text is lower-cased and placed into the {0} slot of the localized edition
        ' title.
        Page.Title = String.Format(GetText("edition"), MngGlossary.GetText("wfstart").ToLower)
    End Sub

    Private Sub TrataRegionalization()
        lblrole.Text = MngGlossary.GetText("accesslist")
        btnok.Text = GetText("ok")
        btncancel.Value = GetText("cancel")
        btncancel.Attributes.Add("onclick", "CancelEdit();")
        chkautoexec.Text = MngGlossary.GetText("autoexec")
        chkhidden.Text = MngGlossary.GetText("hiddenprocess")
        tbConfig.Tabs(0).Text = MngGlossary.GetText("configurations")
        tbConfig.Tabs(1).Text = MngGlossary.GetText("procsla")
    End Sub

    Private Sub LoadScripts()
        ' Builds changeWatermark(selValue, controlName), which maps a unit value to the combo's
        ' empty message: 0 gives the localized date format, 1 and 2 give hh:mm, 3 and 6 give dd, 4
        ' and 5 give a localized day-hour text, and anything else gives an empty message. If the
        ' combo has no value and its text still equals the old watermark, the selection is cleared
        ' so the new watermark shows.
        Dim strScript As New StringBuilder
        strScript.AppendLine("function changeWatermark(selValue, controlName) {")
        strScript.AppendLine("    if ($find(controlName)) {")
        strScript.AppendLine("    var oldValue = $find(controlName).get_emptyMessage();")
        strScript.AppendLine("    switch(selValue) {")
        strScript.AppendLine("        case '0':")
        strScript.AppendFormat("            $find(controlName).set_emptyMessage('{0}');", MngGlossary.GetText("dateformat"))
        strScript.AppendLine()
        strScript.AppendLine("            break;")
        strScript.AppendLine("        case '1':")
        strScript.AppendLine("        case '2':")
        strScript.AppendLine("            $find(controlName).set_emptyMessage('hh:mm');")
        strScript.AppendLine("            break;")
        strScript.AppendLine("        case '3':")
        strScript.AppendLine("        case '6':")
        strScript.AppendLine("            $find(controlName).set_emptyMessage('dd');")
        strScript.AppendLine("            break;")
        strScript.AppendLine("        case '4':")
        strScript.AppendLine("        case '5':")
        strScript.AppendFormat("            $find(controlName).set_emptyMessage('{0}');", MngGlossary.GetText("msgdayhour"))
        strScript.AppendLine()
        strScript.AppendLine("            break;")
        strScript.AppendLine("        default:")
        strScript.AppendLine("            $find(controlName).set_emptyMessage('');")
        strScript.AppendLine("    }")
        strScript.AppendLine("    if ($find(controlName).get_value() == '' && $find(controlName).get_text() == oldValue) {$find(controlName).clearSelection();}")
        strScript.AppendLine("    }")
        strScript.AppendLine("}")
        ' The fixed type and key make any repeated registration on the same page a no-op, and the
        ' final True wraps the block in script tags.
        Me.Page.ClientScript.RegisterClientScriptBlock(GetType(String), "pagescripts", strScript.ToString, True)
    End Sub

    Private Sub RestoreItem()
        Dim etapaAtual As EtapaProcesso = Services.Processo.Configuration.Etapa.GetInfo(Me.ItemId)
        If etapaAtual Is Nothing OrElse etapaAtual.Id < 1 Then CancelWindow()

        listaacesso.SelectedValues = etapaAtual.Acesso
        chkautoexec.Checked = etapaAtual.AutoExec
        chkhidden.Checked = etapaAtual.Hidden

        ' Row 0 is skipped because ItemDataBound pins the first SLA to working hours and 00:00.
        ' Other rows look up their values by SLA id, so id 7 reads SLA_7 and SLA_7_TYPE, both
        ' defaulting to empty.
        For Each sla As RepeaterItem In rptSLA.Items
            If sla.ItemIndex <> 0 Then
                Dim slaId As HiddenField = sla.FindControl("slaID")
                Dim slaCombo As LorvavexContextList = sla.FindControl("ddlSLA")
                slaCombo.SetSelectedValue(etapaAtual.GetConfig(String.Format("SLA_{0}", slaId.Value), String.Empty))

                Dim slaType As DropDownList = sla.FindControl("ddlType")
                ' The stored unit is selected only when it matches an existing option; otherwise
                ' the row keeps its default selection.
                If slaType.Items.FindByValue(etapaAtual.GetConfig(String.Format("SLA_{0}_TYPE", slaId.Value), String.Empty)) IsNot Nothing Then
                    slaType.ClearSelection()
                    slaType.Items.FindByValue(etapaAtual.GetConfig(String.Format("SLA_{0}_TYPE", slaId.Value), String.Empty)).Selected = True
                End If
            End If
        Next

    End Sub

    Protected Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        ' The step is loaded again instead of being kept from the first request, so fields this
        ' page does not edit keep their stored values.
        Dim etapaAtual As EtapaProcesso = Services.Processo.Configuration.Etapa.GetInfo(Me.ItemId)
        If etapaAtual Is Nothing OrElse etapaAtual.Id < 1 Then CancelWindow() : Exit Sub

        etapaAtual.Acesso = listaacesso.SelectedValues
        etapaAtual.AutoExec = chkautoexec.Checked
        etapaAtual.Hidden = chkhidden.Checked
        etapaAtual.TipoGPS = Constantes.ApresentacaoControle.Mostrar
        For Each sla As RepeaterItem In rptSLA.Items
            Dim slaId As HiddenField = sla.FindControl("slaID")
            Dim slaCombo As LorvavexContextList = sla.FindControl("ddlSLA")
            Dim comboSLAType As DropDownList = sla.FindControl("ddlType")
            ' An empty due field clears a previously stored SLA and resets its unit to 0; if
            ' nothing was stored, no keys are written for that row.
            If String.IsNullOrWhiteSpace(slaCombo.GetSelectedValue) Then
                If Not String.IsNullOrWhiteSpace(etapaAtual.GetConfig(String.Format("SLA_{0}", slaId.Value), String.Empty)) Then
                    etapaAtual.AddConfig(String.Format("SLA_{0}", slaId.Value), String.Empty)
                    etapaAtual.AddConfig(String.Format("SLA_{0}_TYPE", slaId.Value), "0")
                End If
            Else

                ' Values go into the in-memory step before validation. When validation fails, the
                ' method exits before Update, so nothing from this click is saved, including rows
                ' that were already processed.
                etapaAtual.AddConfig(String.Format("SLA_{0}", slaId.Value), slaCombo.GetSelectedValue)
                etapaAtual.AddConfig(String.Format("SLA_{0}_TYPE", slaId.Value), comboSLAType.SelectedValue)

                ' The unit text is converted to Short and then cast to TipoPrazo, so every option
                ' value has to be a numeric string.
                If Not Tools.ValidaPrazo(CType(CShort(comboSLAType.SelectedValue), Constantes.TipoPrazo), slaCombo.GetSelectedValue, Nothing) Then
                    Me.Page.ClientScript.RegisterStartupScript(GetType(String), "ERR", String.Format("alert('{0}');", MngGlossary.GetText("errinvdue")), True)
                    Exit Sub
                End If
            End If
        Next

        ' Only a successful update closes and refreshes the window; any exception leaves it open
        ' and shows a localized error that names the start step.
        Try
            Services.Processo.Configuration.Etapa.Update(etapaAtual)
            CloseAndRefresh()
        Catch ex As Exception
            Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & String.Format(GetText("errupdatem"), MngGlossary.GetText("wfstart")) & "');", True)
        End Try
    End Sub

    Private Sub LoadSLAs()
        rptSLA.DataSource = SLA.List
        rptSLA.DataBind()
    End Sub

    Private Sub rptSLA_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rptSLA.ItemDataBound
        If e.Item.ItemType = ListItemType.Header Then
            CType(e.Item.FindControl("lblSLA"), Literal).Text = MngGlossary.GetText("msgsla")
            CType(e.Item.FindControl("lblPrazo"), Literal).Text = MngGlossary.GetText("due")
            CType(e.Item.FindControl("lblUnidade"), Literal).Text = MngGlossary.GetText("wftype")
        End If
        If e.Item.ItemType = ListItemType.Item OrElse e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim sla As Objects.EtapaSla = e.Item.DataItem

            ' The hidden SLA id is what restore and save use to build this row's config keys.
            CType(e.Item.FindControl("slaID"), HiddenField).Value = sla.Id.ToString
            CType(e.Item.FindControl("divCor"), HtmlGenericControl).Attributes.CssStyle.Add("background-color", sla.Cor)
            CType(e.Item.FindControl("lblSLAName"), Label).Text = sla.Nome

            Dim ddlType As DropDownList = e.Item.FindControl("ddlType")
            LoadSLATypes(ddlType)

            Dim ddlSLA As LorvavexContextList = e.Item.FindControl("ddlSLA")
            ddlSLA.ProcessId = Me.ProcessId

            ' The first SLA row is fixed at working hours with 00:00 and disabled so it cannot be
            ' edited, which is also why RestoreItem skips it.
            If e.Item.ItemIndex = 0 Then
                ddlType.ClearSelection()
                ddlType.Items.FindByValue("1").Selected = True
                ddlType.Enabled = False

                ddlSLA.SetSelectedValue("00:00")
                ddlSLA.Enabled = False
            End If
            ' Changing the unit calls changeWatermark with this row's combo client id, so only
            ' that row's watermark changes.
            ddlType.Attributes.Add("onchange", String.Format("changeWatermark(this.value,'{0}');", ddlSLA.ClientID))
        End If
    End Sub

    Private Sub LoadSLATypes(ddlType As DropDownList)
        ' These values feed both the TipoPrazo cast on save and the switch in changeWatermark.
        ' Because the options are listed in the order 0, 1, 2, 3, 6, 4, the first option is the
        ' date unit.
        ddlType.Items.Add(New ListItem(MngGlossary.GetText("frmdate"), "0"))
        ddlType.Items.Add(New ListItem(MngGlossary.GetText("workinghours"), "1"))
        ddlType.Items.Add(New ListItem(MngGlossary.GetText("hours"), "2"))
        ddlType.Items.Add(New ListItem(MngGlossary.GetText("workingdays"), "3"))
        ddlType.Items.Add(New ListItem(MngGlossary.GetText("wfdays"), "6"))
        ddlType.Items.Add(New ListItem(MngGlossary.GetText("duedatetime"), "4"))
    End Sub

    Private Sub Inicio_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        ' PreRender runs after RestoreItem, so on the first request each watermark reflects the
        ' row's restored unit; a row with no selection falls back to its first option, the date
        ' unit.
        If Not IsPostBack Then
            For Each sla As RepeaterItem In rptSLA.Items
                Dim slaCombo As LorvavexContextList = sla.FindControl("ddlSLA")
                Dim slaType As DropDownList = sla.FindControl("ddlType")
                If String.IsNullOrWhiteSpace(slaType.SelectedValue) Then slaType.SelectedIndex = 0
                slaCombo.EmptyMessage = GetWatermark(CInt(slaType.SelectedValue))

            Next
        End If

    End Sub
End Class
