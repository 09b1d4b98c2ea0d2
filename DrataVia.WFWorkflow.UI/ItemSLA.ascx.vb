' Edits the SLA settings of one workflow activity. On first load it fills the labels, binds one
' repeater row per SLA definition and then copies the activity's stored configuration into those
' rows. Before rendering, it sets each row's input hint from the row's chosen type, and a
' registered client script keeps the hint in step when the type changes. On OK, the activity's
' configuration is cleared and rebuilt from the rows, the SLA scope and the step before the
' activity is updated. The repeater must be bound before stored values are read back, because both
' loading and saving walk rptSLA.Items.
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports DrataVia.Globalization
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Services.UI
Public Class ItemSLA
    Inherits ComponentEditorFactory

    Protected WithEvents lblModuleName As Global.System.Web.UI.WebControls.Label
    Protected WithEvents pnlConfig As Global.System.Web.UI.UpdatePanel
    Protected WithEvents lblnome As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtnome As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblType As Global.System.Web.UI.WebControls.Label
    Protected WithEvents selType As Global.System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents selSteps As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblStepName As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ddlStep As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents rptSLA As Global.System.Web.UI.WebControls.Repeater
    Protected WithEvents btnok As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btncancel As Global.System.Web.UI.HtmlControls.HtmlInputButton

#Region " Propriedades Herdadas "

    ''' <summary>
    ''' Returns a fixed identifier string that is the same for every instance of this editor.
    ''' </summary>
    Public Overrides ReadOnly Property ModuloGuid As String
        Get
            Return "C4BBBE8E-E24A-473E-8B7B-692FDF939F6C"
        End Get
    End Property

#End Region

    ''' <summary>
    ''' The order matters: LoadSLAs creates the repeater rows that RecuperaItem fills. On postback
    ''' the controls keep their state, so only the script and the title are rebuilt.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            TrataRegionalization()
            LoadSLAs()
            RecuperaItem()
        End If
        ' Runs on every request so the changeWatermark function is still on the page after
        ' postbacks; the "pagescripts" key keeps it to one copy.
        LoadScripts()

        ' The "edition" text is used as a format string, with the lower-cased item label in place
        ' of {0}.
        Page.Title = String.Format(Glossary.GetText("edition"), (MngGlossary.GetText("iteminfo")).ToLower())
    End Sub

#Region " Métodos Carga Interface UI "

    ''' <summary>
    ''' Builds changeWatermark, which maps a type code to the hint shown in an empty SLA input. For
    ''' example, code '3' or '6' sets 'dd' and codes '1' and '2' set 'hh:mm'. If the input has no
    ''' value and its text still equals the old hint, the selection is cleared so the old hint is
    ''' not left as text.
    ''' </summary>
    Private Sub LoadScripts()
        Dim sbScript As New System.Text.StringBuilder
        sbScript.AppendLine("function changeWatermark(selValue, controlName) {")
        sbScript.AppendLine("    if ($find(controlName)) {")
        sbScript.AppendLine("    var oldValue = $find(controlName).get_emptyMessage();")
        sbScript.AppendLine("    switch(selValue) {")
        sbScript.AppendLine("        case '0':")
        ' AppendFormat adds no line break, so an empty AppendLine follows it. The localized text
        ' is placed inside single quotes in the script.
        sbScript.AppendFormat("            $find(controlName).set_emptyMessage('{0}');", MngGlossary.GetText("dateformat"))
        sbScript.AppendLine()
        sbScript.AppendLine("            break;")
        sbScript.AppendLine("        case '1':")
        sbScript.AppendLine("        case '2':")
        sbScript.AppendLine("            $find(controlName).set_emptyMessage('hh:mm');")
        sbScript.AppendLine("            break;")
        sbScript.AppendLine("        case '3':")
        sbScript.AppendLine("        case '6':")
        sbScript.AppendLine("            $find(controlName).set_emptyMessage('dd');")
        sbScript.AppendLine("            break;")
        sbScript.AppendLine("        case '4':")
        sbScript.AppendLine("        case '5':")
        sbScript.AppendFormat("            $find(controlName).set_emptyMessage('{0}');", MngGlossary.GetText("msgdayhour"))
        sbScript.AppendLine()
        sbScript.AppendLine("            break;")
        sbScript.AppendLine("        default:")
        sbScript.AppendLine("            $find(controlName).set_emptyMessage('');")
        sbScript.AppendLine("    }")
        sbScript.AppendLine("    if ($find(controlName).get_value() == '' && $find(controlName).get_text() == oldValue) {$find(controlName).clearSelection();}")
        sbScript.AppendLine("    }")
        sbScript.AppendLine("}")
        Page.ClientScript.RegisterClientScriptBlock(GetType(String), "pagescripts", sbScript.ToString, True)
    End Sub

    ''' <summary>
    ''' Called only on first load, and the added items persist across postbacks. PROC is index 0 and
    ''' STEP is index 1; the other methods test SelectedIndex against this order.
    ''' </summary>
    Private Sub TrataRegionalization()
        lblnome.Text = MngGlossary.GetText("name")
        lblType.Text = MngGlossary.GetText("slatype")
        selType.Items.Add(New ListItem(MngGlossary.GetText("process"), "PROC"))
        selType.Items.Add(New ListItem(MngGlossary.GetText("wfstep"), "STEP"))
        lblStepName.Text = MngGlossary.GetText("wfstep")
        btnok.Text = Glossary.GetText("ok")
        btncancel.Value = Glossary.GetText("cancel")
        btncancel.Attributes.Add("onclick", "CancelEdit();")
    End Sub

    Private Sub LoadSteps()
        ' The count guard binds the step list only once, so a user's selection is not lost when
        ' the list is loaded again after a postback.
        If ddlStep.Items.Count <= 0 Then
            ddlStep.DataSource = Services.Processo.Configuration.Etapa.List(ProcessId)
            ddlStep.DataTextField = "Nome"
            ddlStep.DataValueField = "Id"
            ddlStep.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' Each SLA definition becomes one row, and rptSLA_ItemDataBound builds the row's controls.
    ''' </summary>
    Private Sub LoadSLAs()
        rptSLA.DataSource = Services.Processo.Configuration.SLA.List()
        rptSLA.DataBind()
    End Sub

    Private Sub rptSLA_ItemDataBound(ByVal sender As Object, ByVal e As RepeaterItemEventArgs) Handles rptSLA.ItemDataBound
        ' Header, footer and separator rows have no data item, so only data rows are filled.
        If e.Item.ItemType = ListItemType.Item OrElse e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim sla As Objects.EtapaSla = DirectCast(e.Item.DataItem, Objects.EtapaSla)
            ' The hidden id is later used to build the configuration keys SLA_{id} and
            ' SLA_{id}_TYPE.
            DirectCast(e.Item.FindControl("slaID"), HiddenField).Value = sla.Id.ToString
            DirectCast(e.Item.FindControl("divCor"), HtmlGenericControl).Attributes.CssStyle.Add("background-color", sla.Cor)
            DirectCast(e.Item.FindControl("lblSLAName"), Label).Text = sla.Nome
            Dim ddlType As DropDownList = DirectCast(e.Item.FindControl("ddlType"), DropDownList)
            LoadSLATypes(ddlType)
            Dim ddlSLA As LorvavexContextList = CType(e.Item.FindControl("ddlSLA"), LorvavexContextList)
            ddlSLA.ProcessId = ProcessId
            ' Passes the client id of the row's SLA input, so a type change updates only the hint
            ' in the same row.
            ddlType.Attributes.Add("onchange", String.Format("changeWatermark(this.value,'{0}');", ddlSLA.ClientID))
        End If
    End Sub

    ''' <summary>
    ''' These codes match the cases of the client-side switch and the integer passed to
    ''' GetWatermark. The options are added in display order, not in numeric order.
    ''' </summary>
    Private Sub LoadSLATypes(ByVal ddlType As DropDownList)
        ddlType.Items.Add(New ListItem(MngGlossary.GetText("frmdate"), "0"))
        ddlType.Items.Add(New ListItem(MngGlossary.GetText("workinghours"), "1"))
        ddlType.Items.Add(New ListItem(MngGlossary.GetText("hours"), "2"))
        ddlType.Items.Add(New ListItem(MngGlossary.GetText("workingdays"), "3"))
        ddlType.Items.Add(New ListItem(MngGlossary.GetText("wfdays"), "6"))
        ddlType.Items.Add(New ListItem(MngGlossary.GetText("duedatetime"), "4"))
    End Sub

    Private Sub selType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles selType.SelectedIndexChanged
        ' Index 0 means the SLA applies to the whole process, so no step is needed. Any other
        ' index shows the step list and loads it.
        If selType.SelectedIndex = 0 Then
            selSteps.Visible = False
        Else
            selSteps.Visible = True
            LoadSteps()
        End If
    End Sub

    Private Sub RecuperaItem()
        ' Sets the process defaults first, so the form is consistent even when the activity is not
        ' found.
        selType.SelectedIndex = 0
        selSteps.Visible = False

        Dim atv As Atividade = Services.Processo.Configuration.Atividade.GetInfo(AtividadeId)
        If atv IsNot Nothing AndAlso atv.Id >= 1 Then
            txtnome.Text = atv.Nome
            If atv.LeConfiguracao(Of String)("tipoSLA", String.Empty) <> "STEP" Then
                selType.SelectedIndex = 0
                selSteps.Visible = False
            Else
                selType.SelectedIndex = 1
                selSteps.Visible = True
                LoadSteps()
                ' Uses 0 when no step was stored. If the stored id is not in the list, the list
                ' keeps its bound default selection.
                Dim etpId As Integer = atv.LeConfiguracao(Of Integer)("etapaid", 0)
                If ddlStep.Items.FindByValue(etpId.ToString) IsNot Nothing Then
                    ddlStep.ClearSelection()
                    ddlStep.Items.FindByValue(etpId.ToString).Selected = True
                End If

            End If

            ' Reads keys per SLA id; for example, SLA id 7 reads SLA_7 for the value and
            ' SLA_7_TYPE for the type. A type code that is not in the list leaves the first option
            ' selected.
            For Each item As RepeaterItem In rptSLA.Items
                Dim hdfId As HiddenField = DirectCast(item.FindControl("slaID"), HiddenField)
                DirectCast(item.FindControl("ddlSLA"), LorvavexContextList).SetSelectedValue(atv.LeConfiguracao(Of String)(String.Format("SLA_{0}", hdfId.Value), String.Empty))
                Dim ddl As DropDownList = DirectCast(item.FindControl("ddlType"), DropDownList)
                If ddl.Items.FindByValue(atv.LeConfiguracao(Of String)(String.Format("SLA_{0}_TYPE", hdfId.Value), String.Empty)) IsNot Nothing Then
                    ddl.ClearSelection()
                    ddl.Items.FindByValue(atv.LeConfiguracao(Of String)(String.Format("SLA_{0}_TYPE", hdfId.Value), String.Empty)).Selected = True
                End If
            Next
        End If
    End Sub

#End Region

#Region " Manuseio UI "

    ''' <summary>
    ''' Reloads the activity instead of using a copy from the first load. A missing activity closes
    ''' the window without saving.
    ''' </summary>
    Protected Sub btnok_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnok.Click
        Dim atv As Atividade = Services.Processo.Configuration.Atividade.GetInfo(AtividadeId)
        If atv Is Nothing OrElse atv.Id < 1 Then
            CancelWindow()
            Exit Sub
        End If

        Dim hasItem As Boolean = False
        atv.Nome = txtnome.Text
        ' Clears all stored settings so that rows left empty lose their old keys. The activity is
        ' only saved after the checks below pass, so an early exit leaves the stored configuration
        ' unchanged.
        atv.ClearConfig()
        For Each item As RepeaterItem In rptSLA.Items
            Dim hdfId As HiddenField = DirectCast(item.FindControl("slaID"), HiddenField)
            Dim ddlSLA As LorvavexContextList = DirectCast(item.FindControl("ddlSLA"), LorvavexContextList)
            Dim ddlType As DropDownList = DirectCast(item.FindControl("ddlType"), DropDownList)
            ' A row counts only when its SLA value is not blank, and its type is stored only
            ' together with a value.
            If Not String.IsNullOrWhiteSpace(ddlSLA.GetSelectedValue) Then
                atv.GravaConfiguracao(String.Format("SLA_{0}", hdfId.Value), ddlSLA.GetSelectedValue)
                atv.GravaConfiguracao(String.Format("SLA_{0}_TYPE", hdfId.Value), ddlType.SelectedValue)
                hasItem = True
            End If
        Next

        ' At least one SLA value is required; otherwise an alert is shown and nothing is saved.
        If Not hasItem Then
            Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" & MngGlossary.GetText("errfieldmissing") & "');", True)
            Exit Sub
        End If

        ' etapaid is written only for step scope. Because the configuration was cleared, switching
        ' back to process scope drops the old step.
        If selType.SelectedIndex = 0 Then
            atv.GravaConfiguracao("tipoSLA", "PROC")
        Else
            atv.GravaConfiguracao("tipoSLA", "STEP")
            atv.GravaConfiguracao("etapaid", ddlStep.SelectedValue)
        End If

        ' If the update fails, an alert is shown and the window stays open for another attempt.
        Try
            Services.Processo.Configuration.Atividade.Update(atv)
            CloseAndRefresh()
        Catch ex As Exception
            Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" & String.Format(Glossary.GetText("errupdatem"), MngGlossary.GetText("iteminfo")) & "');", True)
        End Try
    End Sub

    ''' <summary>
    ''' Runs only on first load, after RecuperaItem has restored the stored types. A row with no
    ''' type falls back to the first option (code 0) before its hint is set from that code.
    ''' </summary>
    Private Sub ItemSLA_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        If Not IsPostBack Then
            For Each item As RepeaterItem In rptSLA.Items
                Dim ddlSLA As LorvavexContextList = DirectCast(item.FindControl("ddlSLA"), LorvavexContextList)
                Dim ddlType As DropDownList = DirectCast(item.FindControl("ddlType"), DropDownList)
                If String.IsNullOrWhiteSpace(ddlType.SelectedValue) Then
                    ddlType.SelectedIndex = 0
                End If
                ddlSLA.EmptyMessage = GetWatermark(CInt(ddlType.SelectedValue))
            Next
        End If
    End Sub

#End Region


End Class
