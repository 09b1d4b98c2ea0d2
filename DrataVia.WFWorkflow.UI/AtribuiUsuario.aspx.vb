' Edits an activity's name and its "seluser" setting, which holds either a process field value
' from lstcampos or a single selection from userAcesso. On first load, Page_Load sets the labels,
' fills the field list and only then restores the stored choice, because RecuperaItem can only
' select items that MontaCombos has added. On confirm, btnok_Click checks that some choice exists,
' fetches the activity again by AtividadeId, writes seluser, and saves, then either closes with a
' refresh or shows a localized alert.
Imports DrataVia.Globalization
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services

Partial Public Class AtribuiUsuario
    Inherits ComponentEditorFactory

    Public Overrides ReadOnly Property ModuloGuid() As String
        Get
            Return "ACFDE8CE-9386-4C0D-A6B5-E6E8FA7EC3C7"
        End Get
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            TrataRegionalization()
            MontaCombos()
            RecuperaItem()
        End If
        ' This is set on every request, postbacks included, by lowercasing the action name and
        ' placing it in the localized edition format.
        Page.Title = String.Format(Glossary.GetText("edition"), MngGlossary.GetText("attach").ToLower)
    End Sub
    Private Sub TrataRegionalization()
        lblnome.Text = MngGlossary.GetText("name")
        lblrole.Text = Glossary.GetText("accesslist")
        btnok.Text = Glossary.GetText("ok")
        btncancel.Value = Glossary.GetText("cancel")
        btncancel.Attributes.Add("onclick", "CancelEdit();")
    End Sub
    Private Sub MontaCombos()
        Dim dic As Dictionary(Of String, String) = Services.Tools.GetValueList(ProcessId)
        ' With no values for the process, the field list is hidden and left empty, so the user
        ' selector is the only source.
        If dic.Keys.Count = 0 Then lstcampos.Visible = False : Exit Sub
        lstcampos.Items.Clear()
        For Each Key As String In dic.Keys
            lstcampos.Items.Add(New System.Web.UI.WebControls.ListItem(Key, dic(Key)))
        Next
        ' The prompt at index 0 has an empty value, so leaving it selected counts as no field
        ' choice in btnok_Click.
        lstcampos.Items.Insert(0, New System.Web.UI.WebControls.ListItem(Glossary.GetText("msgselect"), ""))
    End Sub
    Private Sub RecuperaItem()
        Dim atividade As Atividade
        atividade = Services.Processo.Configuration.Atividade.GetInfo(AtividadeId)
        If atividade Is Nothing OrElse atividade.Id < 1 Then Exit Sub
        txtnome.Text = atividade.Nome
        Dim varUser As String = atividade.LeConfiguracao(Of String)("seluser", String.Empty)
        ' A value starting with "%%" is a field reference and is selected only when an item with
        ' that exact value exists; otherwise the prompt stays selected.
        If varUser IsNot Nothing AndAlso varUser.StartsWith("%%") Then
            If lstcampos.Items.FindByValue(varUser) IsNot Nothing Then
                lstcampos.ClearSelection()
                lstcampos.Items.FindByValue(varUser).Selected = True
            End If
        ElseIf Not String.IsNullOrWhiteSpace(atividade.LeConfiguracao(Of String)("seluser", String.Empty)) Then
            userAcesso.SelectedValue = atividade.LeConfiguracao(Of String)("seluser", String.Empty)
        End If
        ' The name can be edited only when PrazoId is 0.
        If PrazoId = 0 Then
            txtnome.Enabled = True
        Else
            txtnome.Enabled = False
        End If
    End Sub

    Protected Sub btnok_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnok.Click
        ' Both sources empty means nothing to store, so an alert is registered and the handler
        ' stops before touching the activity.
        If String.IsNullOrWhiteSpace(userAcesso.SelectedValue) AndAlso String.IsNullOrWhiteSpace(lstcampos.SelectedValue) Then
            Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" & MngGlossary.GetText("erraccesslist") & "');", True)
            Exit Sub
        End If
        Dim atividade As Atividade = Services.Processo.Configuration.Atividade.GetInfo(AtividadeId)
        ' The activity is loaded again instead of reused from the first request; if no valid one
        ' is returned, the window is cancelled.
        If atividade Is Nothing OrElse atividade.Id < 1 Then CancelWindow() : Exit Sub
        atividade.Nome = txtnome.Text
        ' A field choice takes priority: if both are set, the selected user is not saved.
        If Not String.IsNullOrWhiteSpace(lstcampos.SelectedValue) Then
            atividade.GravaConfiguracao("seluser", lstcampos.SelectedValue)
        Else
            atividade.GravaConfiguracao("seluser", userAcesso.SelectedValue)
        End If
        Try
            Services.Processo.Configuration.Atividade.Update(atividade)
            CloseAndRefresh()
        Catch ex As Exception
            ' Update failures are caught and shown as a localized alert while the window stays
            ' open.
            Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" & String.Format(Glossary.GetText("errupdatem"), MngGlossary.GetText("attach")) & "');", True)
        End Try
    End Sub
End Class
