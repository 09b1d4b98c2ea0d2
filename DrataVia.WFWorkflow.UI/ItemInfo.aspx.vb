' Edits the item settings stored on one workflow activity: its name, item name, status, ten item
' parameters, priority and the subprocess options. On the first request, labels are localized, the
' priority list is filled, and each parameter drop-down is given the current ProcessId. The
' activity's stored configuration is then read into the controls. OK re-reads the activity, writes
' every value back under the same keys used for reading, saves it with Atividade.Update and closes
' the window. IsSubProcessItem and the update-main checkbox decide which subprocess controls
' appear and whether priority can be changed.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Services.Processo

Partial Class ItemInfo
    Inherits ComponentEditorFactory

    ''' <summary>
    ''' Fixed identifier returned for this editor module; it is the same on every request.
    ''' </summary>
    Public Overrides ReadOnly Property ModuloGuid As String
        Get
            Return "C54FD91E-6D86-488E-B448-F2BEED66537D"
        End Get
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Controls are filled only on the first request, so a postback does not overwrite what the
        ' user typed with the stored values.
        If Not IsPostBack Then

            TrataRegionalization()
            ' The priority list must be bound before RecuperaItem runs, because RecuperaItem
            ' selects the stored priority with FindByValue on the items that already exist.
            CarregaPrioridades()
            RecuperaItem()

            ' The subprocess controls are shown only for subprocess items. btnok_Click later
            ' checks Visible to decide what to store.
            chkUpdateMain.Visible = IsSubProcessItem
            lblSubprocessName.Visible = IsSubProcessItem
            txtSubProcessName.Visible = IsSubProcessItem
            ' Priority is editable for plain steps, or when "update main" is checked. This matches
            ' the checkbox handler below.
            ddlPrioridade.Enabled = chkUpdateMain.Checked OrElse Not IsSubProcessItem

        End If

        ' Set on every request, postbacks included, because the title is not kept between
        ' requests.
        Page.Title = String.Format(Globalization.Glossary.GetText("edition"), MngGlossary.GetText("iteminfo").ToLower())

    End Sub

    Private Sub TrataRegionalization()

        lblnome.Text = MngGlossary.GetText("name")
        lblstatus.Text = MngGlossary.GetText("status")
        lblNomeItem.Text = MngGlossary.GetText("itemname")
        btnok.Text = Globalization.Glossary.GetText("ok")
        btncancel.Value = Globalization.Glossary.GetText("cancel")
        ' The cancel control's text goes in Value and its click runs the client-side CancelEdit
        ' script.
        btncancel.Attributes.Add("onclick", "CancelEdit();")

        ' Each parameter label uses the same glossary key and passes its number as the extra
        ' argument.
        lblItemParam1.Text = MngGlossary.GetText("itemparam", "1")
        lblItemParam2.Text = MngGlossary.GetText("itemparam", "2")
        lblItemParam3.Text = MngGlossary.GetText("itemparam", "3")
        lblItemParam4.Text = MngGlossary.GetText("itemparam", "4")
        lblItemParam5.Text = MngGlossary.GetText("itemparam", "5")
        lblItemParam6.Text = MngGlossary.GetText("itemparam", "6")
        lblItemParam7.Text = MngGlossary.GetText("itemparam", "7")
        lblItemParam8.Text = MngGlossary.GetText("itemparam", "8")
        lblItemParam9.Text = MngGlossary.GetText("itemparam", "9")
        lblItemParam10.Text = MngGlossary.GetText("itemparam", "10")

        lblPrioridade.Text = MngGlossary.GetText("priority")

        chkUpdateMain.Text = MngGlossary.GetText("updmain")
        lblSubprocessName.Text = MngGlossary.GetText("sptitle")

    End Sub

    Private Sub CarregaPrioridades()

        ' The list is bound only while it is empty, so a repeated call does not add the priorities
        ' or the "keep" entry a second time.
        If ddlPrioridade.Items.Count <= 0 Then

            ddlPrioridade.DataTextField = "Titulo"
            ddlPrioridade.DataValueField = "Valor"
            ddlPrioridade.DataSource = WFWorkflow.Services.Configuration.Prioridade.List()
            ddlPrioridade.DataBind()

            ' The "keep" entry is added after binding, so it is the last item. Its value is empty,
            ' so choosing it saves an empty priority.
            ddlPrioridade.Items.Add(New ListItem(MngGlossary.GetText("keep"), ""))

            ddlParam1.ProcessId = ProcessId
            ddlParam2.ProcessId = ProcessId
            ddlParam3.ProcessId = ProcessId
            ddlParam4.ProcessId = ProcessId
            ddlParam5.ProcessId = ProcessId
            ddlParam6.ProcessId = ProcessId
            ddlParam7.ProcessId = ProcessId
            ddlParam8.ProcessId = ProcessId
            ddlParam9.ProcessId = ProcessId
            ddlParam10.ProcessId = ProcessId

        End If

    End Sub

    Private Sub RecuperaItem()

        ' If the activity is not found or its Id is below 1, the controls stay empty.
        Dim atv As Atividade = WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(AtividadeId)

        If atv IsNot Nothing AndAlso atv.Id >= 1 Then

            txtnome.Text = atv.Nome

            txtNomeItem.Text = atv.LeConfiguracao(Of String)("nomeitem", String.Empty)
            txtstatus.Text = atv.LeConfiguracao(Of String)("statusitem", String.Empty)

            atv.LeConfiguracao(Of String)("slaitem", String.Empty)

            ' A missing key is read as an empty string, so that parameter gets no stored
            ' selection.
            ddlParam1.SetSelectedValue(atv.LeConfiguracao(Of String)("itemparam1", String.Empty))
            ddlParam2.SetSelectedValue(atv.LeConfiguracao(Of String)("itemparam2", String.Empty))
            ddlParam3.SetSelectedValue(atv.LeConfiguracao(Of String)("itemparam3", String.Empty))
            ddlParam4.SetSelectedValue(atv.LeConfiguracao(Of String)("itemparam4", String.Empty))
            ddlParam5.SetSelectedValue(atv.LeConfiguracao(Of String)("itemparam5", String.Empty))
            ddlParam6.SetSelectedValue(atv.LeConfiguracao(Of String)("itemparam6", String.Empty))
            ddlParam7.SetSelectedValue(atv.LeConfiguracao(Of String)("itemparam7", String.Empty))
            ddlParam8.SetSelectedValue(atv.LeConfiguracao(Of String)("itemparam8", String.Empty))
            ddlParam9.SetSelectedValue(atv.LeConfiguracao(Of String)("itemparam9", String.Empty))
            ddlParam10.SetSelectedValue(atv.LeConfiguracao(Of String)("itemparam10", String.Empty))

            Dim prioridade As String = atv.LeConfiguracao(Of String)("prioridade", String.Empty)

            ' A stored value is selected only if the list has it; otherwise the list keeps its
            ' default selection. Example: a stored "" matches the "keep" entry, so "keep" is
            ' selected.
            If ddlPrioridade.Items.FindByValue(prioridade) IsNot Nothing Then

                ddlPrioridade.ClearSelection()
                ddlPrioridade.Items.FindByValue(prioridade).Selected = True

            End If

            ' The flag is stored as text. A missing key is read as "false", so CBool gives False.
            chkUpdateMain.Checked = CBool(atv.LeConfiguracao(Of String)("updatemain", "false"))
            txtSubProcessName.Text = atv.LeConfiguracao(Of String)("updatesptitle", String.Empty)

        End If

    End Sub

    Protected Sub btnok_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnok.Click

        ' The save is refused only when every listed field is blank; txtnome is not checked.
        ' Example: all fields empty with "keep" selected shows the alert, but picking any bound
        ' priority that has a non-empty value lets the save go ahead.
        If String.IsNullOrWhiteSpace(txtNomeItem.Text) AndAlso
           String.IsNullOrWhiteSpace(txtstatus.Text) AndAlso
           String.IsNullOrWhiteSpace(ddlParam1.GetSelectedValue()) AndAlso
           String.IsNullOrWhiteSpace(ddlParam2.GetSelectedValue()) AndAlso
           String.IsNullOrWhiteSpace(ddlParam3.GetSelectedValue()) AndAlso
           String.IsNullOrWhiteSpace(ddlParam4.GetSelectedValue()) AndAlso
           String.IsNullOrWhiteSpace(ddlParam5.GetSelectedValue()) AndAlso
           String.IsNullOrWhiteSpace(ddlParam6.GetSelectedValue()) AndAlso
           String.IsNullOrWhiteSpace(ddlParam7.GetSelectedValue()) AndAlso
           String.IsNullOrWhiteSpace(ddlParam8.GetSelectedValue()) AndAlso
           String.IsNullOrWhiteSpace(ddlParam9.GetSelectedValue()) AndAlso
           String.IsNullOrWhiteSpace(ddlParam10.GetSelectedValue()) AndAlso
           String.IsNullOrWhiteSpace(txtSubProcessName.Text) AndAlso
           String.IsNullOrWhiteSpace(ddlPrioridade.SelectedValue) Then

            ' The alert is registered to run when the page reloads in the browser; nothing has
            ' been saved at this point.
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" + MngGlossary.GetText("errfieldmissing") + "');", True)

            Exit Sub

        End If

        ' The activity is loaded again here rather than kept from the first request, and the form
        ' values are then applied to it.
        Dim atv As Atividade = WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(AtividadeId)

        If atv IsNot Nothing AndAlso atv.Id >= 1 Then

            atv.Nome = txtnome.Text

            atv.GravaConfiguracao("nomeitem", txtNomeItem.Text)
            atv.GravaConfiguracao("statusitem", txtstatus.Text)

            atv.GravaConfiguracao("itemparam1", ddlParam1.GetSelectedValue())
            atv.GravaConfiguracao("itemparam2", ddlParam2.GetSelectedValue())
            atv.GravaConfiguracao("itemparam3", ddlParam3.GetSelectedValue())
            atv.GravaConfiguracao("itemparam4", ddlParam4.GetSelectedValue())
            atv.GravaConfiguracao("itemparam5", ddlParam5.GetSelectedValue())
            atv.GravaConfiguracao("itemparam6", ddlParam6.GetSelectedValue())
            atv.GravaConfiguracao("itemparam7", ddlParam7.GetSelectedValue())
            atv.GravaConfiguracao("itemparam8", ddlParam8.GetSelectedValue())
            atv.GravaConfiguracao("itemparam9", ddlParam9.GetSelectedValue())
            atv.GravaConfiguracao("itemparam10", ddlParam10.GetSelectedValue())

            atv.GravaConfiguracao("prioridade", ddlPrioridade.SelectedValue)

            ' Visible was set from IsSubProcessItem on the first request, so a plain step always
            ' stores "false" whatever the checkbox holds.
            If chkUpdateMain.Visible Then
                atv.GravaConfiguracao("updatemain", chkUpdateMain.Checked)
            Else
                atv.GravaConfiguracao("updatemain", "false")
            End If

            ' Only the subprocess name is trimmed; a plain step clears it.
            If txtSubProcessName.Visible Then
                atv.GravaConfiguracao("updatesptitle", txtSubProcessName.Text.Trim())
            Else
                atv.GravaConfiguracao("updatesptitle", String.Empty)
            End If

            ' If Update throws, CloseAndRefresh is skipped. The window stays open with an error
            ' alert and the edited values stay in the form.
            Try

                WFWorkflow.Services.Processo.Configuration.Atividade.Update(atv)

                CloseAndRefresh()

            Catch ex As Exception
                Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" + String.Format(Globalization.Glossary.GetText("errupdatem"), MngGlossary.GetText("iteminfo")) + "');", True)
            End Try

        Else
            ' If the activity no longer exists, the window is closed without saving.
            CancelWindow()
        End If

    End Sub

    ''' <summary>
    ''' Uses the same rule as Page_Load. Checking the box always enables priority; clearing it
    ''' enables priority only for plain steps.
    ''' </summary>
    Protected Sub chkUpdateMain_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        If chkUpdateMain.Checked Then
            ddlPrioridade.Enabled = True
        Else
            ddlPrioridade.Enabled = Not IsSubProcessItem
        End If
    End Sub

End Class
