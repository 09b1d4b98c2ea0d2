' Links a content item to a workflow setup: a process, an entry point, an activity, a user, and
' either a redirect URL or an ending text. On the first request the "ID" query value is decrypted
' into ContentId, and its setter fills the process list and restores any saved choices from the
' content's meta values. Changing the process rebinds the entry-point and activity lists for that
' process. OK validates the inputs, packs them into a Hashtable, serializes it in binary into the
' content config and saves it. Success closes the editor with a refresh, and failure shows a
' browser alert.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.ValdaRex
Partial Public Class FormContainer1
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Kept in ViewState so it survives postbacks. A missing entry reads as 0, which the page
    ''' treats as no content selected.
    ''' </summary>
    Public Property ContentId() As Integer
        Get
            Return If(Me.ViewState("ContentId") Is Nothing, 0, CType(Me.ViewState("ContentId"), Integer))
        End Get
        Set(ByVal value As Integer)
            ' Each assignment reloads the form, including an assignment of 0. The process list is
            ' rebuilt, and for a non-zero id the saved selections are restored.
            Me.ViewState.Add("ContentId", value)
            RestoreValues()
        End Set
    End Property

    ''' <summary>
    ''' The stylesheet link is added on every request because the header is rebuilt each time.
    ''' Labels and ContentId are set only on the first request, since controls and ViewState carry
    ''' them after that.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Header.Controls.Add(New LiteralControl("<link href=""" & ValdaRex.Management.Settings.AppSettings.Paths.Root & "WFResources/themes/styles/admin/admin.css""  rel=""stylesheet"" type=""text/css"" />"))
        Header.Title = Management.MngGlossary.GetText("selbera")
        If Not IsPostBack Then
            TrataRegionalization()
            If Not String.IsNullOrEmpty(Request("ID")) Then
                ContentId = Library.Encryption.DecNumber(Request("ID"))
            Else
                ContentId = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Four labels get fixed Portuguese text and the rest come from glossary lookups.
    ''' </summary>
    Private Sub TrataRegionalization()
        lblSelProcess.Text = "Processo"
        lblselActivity.Text = "Atividade"
        lblSelEntryPoint.Text = "Ponto de entrada"
        lblUserId.Text = "Gerador do item"
        lblEndingText.Text = Management.MngGlossary.GetText("T55")
        lblUrlRedirect.Text = Management.MngGlossary.GetText("T57")
        btnok.Text = Globalization.Glossary.GetText("ok", Nothing)
        btncancel.Value = Globalization.Glossary.GetText("cancel", Nothing)
    End Sub

    ''' <summary>
    ''' The order matters here. LoadEntryPoints and LoadActivities each select the saved process and
    ''' rebind their list with the placeholder selected, so the saved entry point and activity can
    ''' only be selected after each rebind. If the saved process is not in the filtered process
    ''' list, both loaders return early and their lists stay as they were.
    ''' </summary>
    Private Sub RestoreValues()
        LoadProcesses()
        If ContentId <> 0 Then
            Dim parameters = ValdaRex.Management.Content.GetMetaValues(ContentId)
            If parameters IsNot Nothing Then
                LoadEntryPoints(parameters("processid"))
                ddlEntryPoint.ClearSelection()
                If ddlEntryPoint.Items.FindByValue(parameters("entrypointid")) IsNot Nothing Then _
                        ddlEntryPoint.Items.FindByValue(parameters("entrypointid")).Selected = True
                LoadActivities(parameters("processid"))
                ddlActivities.ClearSelection()
                If ddlActivities.Items.FindByValue(parameters("activityid")) IsNot Nothing Then _
                        ddlActivities.Items.FindByValue(parameters("activityid")).Selected = True
                serviceUser.SelectedValue = parameters("processuserid")
                ' Both fields are cleared first and then at most one is filled. A saved URL takes
                ' precedence over an ending text, matching btnok_Click, which stores only one of
                ' the two.
                urlpkURL.PageURL = String.Empty
                txtEndingText.Text = String.Empty
                If Not String.IsNullOrWhiteSpace(parameters("urlredirectfield")) Then
                    urlpkURL.PageURL = parameters("urlredirectfield")
                ElseIf Not String.IsNullOrWhiteSpace(parameters("endingtextfield")) Then
                    txtEndingText.Text = parameters("endingtextfield")
                End If
            End If
        End If
    End Sub

    Protected Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        If ValidateValues() Then
            Dim ContentConfig = ValdaRex.Management.Content.Config.GetInfo(ContentId)
            ' These keys are the same ones RestoreValues reads back from the meta values.
            Dim parameters As New Hashtable
            parameters.Add("activityid", ddlActivities.SelectedValue)
            parameters("processid") = ddlProcess.SelectedValue
            parameters("processuserid") = serviceUser.SelectedValue
            parameters("entrypointid") = ddlEntryPoint.SelectedValue
            ' A non-blank URL means any typed ending text is not stored at all.
            If Not String.IsNullOrWhiteSpace(urlpkURL.PageURL) Then
                parameters.Add("urlredirectfield", urlpkURL.PageURL)
            Else
                parameters.Add("endingtextfield", txtEndingText.Text)
            End If
            ContentConfig.MetaValues = Library.Objects.ConvertObjectToString(parameters, System.Configuration.SettingsSerializeAs.Binary)
            If ValdaRex.Management.Content.Config.Update(ContentConfig) Then
                EditorManager1.CloseRefresh()
            Else
                ShowMessage(String.Format(Globalization.Glossary.GetText("errupdatem", Nothing), Management.MngGlossary.GetText("T92").ToLower))
            End If
        End If
    End Sub

    ''' <summary>
    ''' The checks run in order and only the first failure produces a message. Finally makes
    ''' ShowMessage run on every exit path; on success the message is still Nothing, so nothing is
    ''' shown. The dropdown checks treat a blank value or "0" as unselected. For example, the
    ''' "Selecione" placeholder has value "0", which CType turns into 0, so that check fails.
    ''' </summary>
    Private Function ValidateValues() As Boolean
        Dim message As String = Nothing
        Try
            If ContentId = 0 Then
                message = String.Format(Globalization.Glossary.GetText("errupdatem", Nothing), Management.MngGlossary.GetText("T92").ToLower)
                Return False
            ElseIf String.IsNullOrWhiteSpace(ddlActivities.SelectedValue) OrElse CType(ddlActivities.SelectedValue, Integer) = 0 Then
                message = "Uma atividade deve ser selecionada !"
                Return False
            ElseIf String.IsNullOrWhiteSpace(ddlEntryPoint.SelectedValue) OrElse CType(ddlEntryPoint.SelectedValue, Integer) = 0 Then
                message = "Um ponto de entrada deve ser informado !"
                Return False
            ElseIf String.IsNullOrWhiteSpace(serviceUser.SelectedValue) OrElse CType(serviceUser.SelectedValue, Integer) = 0 Then
                message = "O usuário associado ao item deve ser informado !"
                Return False
            ElseIf String.IsNullOrWhiteSpace(txtEndingText.Text) AndAlso String.IsNullOrWhiteSpace(urlpkURL.PageURL) Then
                message = "O endereço da página ou texto deve ser informado !"
                Return False
            Else
                Return True
            End If
        Finally
            ShowMessage(message)
        End Try
    End Function

    ''' <summary>
    ''' When the "updActions" UpdatePanel exists, the script is registered through ScriptManager so
    ''' the alert also runs after a partial postback. Otherwise it falls back to a normal page
    ''' startup script. Blank messages are ignored.
    ''' </summary>
    Private Sub ShowMessage(ByVal message As String)
        If Not String.IsNullOrWhiteSpace(message) Then
            Dim RegisterElement As UpdatePanel = CType(Me.FindControl("updActions"), UpdatePanel)
            If RegisterElement IsNot Nothing Then
                ScriptManager.RegisterStartupScript(RegisterElement, RegisterElement.GetType, "ErrorMsg", String.Format("alert('{0}');", message), True)
            Else
                Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", String.Format("alert('{0}');", message), True)
            End If
        End If
    End Sub


    Private Sub ddlProcess_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlProcess.SelectedIndexChanged
        LoadEntryPoints(ddlProcess.SelectedValue)
        LoadActivities(ddlProcess.SelectedValue)
    End Sub

    ''' <summary>
    ''' The list is bound only while it is empty; after that, its items persist across postbacks and
    ''' repeat calls keep them. Only processes with at least one entry point and one matching
    ''' activity are shown, ordered by Nome, with a "0" placeholder at index 0.
    ''' </summary>
    Private Sub LoadProcesses()
        If ddlProcess.Items.Count <= 0 Then
            Dim parameters As Generic.IEnumerable(Of Global.DrataVia.WFWorkflow.Objects.Processo) = Global.DrataVia.WFWorkflow.Services.Processo.List(0, False)
            ddlProcess.DataTextField = "Nome"
            ddlProcess.DataValueField = "Id"
            ddlProcess.DataSource = parameters.Where(Function(p) HasEntryPoint(p.Id) AndAlso HasForms(p.Id)).Select(Function(p) p).OrderBy(Function(p) p.Nome)
            ddlProcess.DataBind()
            ddlProcess.Items.Insert(0, New ListItem("Selecione", "0"))
            ddlProcess.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' LoadProcesses calls this once per listed process, so each call adds a service request.
    ''' </summary>
    Private Function HasEntryPoint(processId As Integer)
        Dim entrypoints As Generic.IEnumerable(Of Global.DrataVia.WFWorkflow.Objects.PontoEntrada) = Global.DrataVia.WFWorkflow.Services.Processo.Configuration.PontoEntrada.List(processId, 0)
        Return entrypoints IsNot Nothing AndAlso entrypoints.Any()
    End Function

    ''' <summary>
    ''' The arguments are identical to those in LoadActivities, so a process is offered only if its
    ''' activity list will not be empty.
    ''' </summary>
    Private Function HasForms(processId As Integer)
        Dim items As Generic.IEnumerable(Of Global.DrataVia.WFWorkflow.Objects.Atividade) = Global.DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.List(processId, "", "3AAA48DC-9426-4270-9B3B-407C8C094769", Nothing)
        Return items IsNot Nothing AndAlso items.Any()
    End Function

    ''' <summary>
    ''' When the given id differs from the current process selection, it is selected first. An id
    ''' absent from the list leaves every list unchanged. If the placeholder is picked, "0" equals
    ''' the selected value, so the list is rebound for process 0.
    ''' </summary>
    Private Sub LoadEntryPoints(processId As String)
        If ddlProcess.SelectedValue <> processId Then
            If ddlProcess.Items.FindByValue(processId) Is Nothing Then
                Return
            End If
            ddlProcess.ClearSelection()
            ddlProcess.Items.FindByValue(processId).Selected = True
        End If
        ddlEntryPoint.Items.Clear()
        ddlEntryPoint.DataTextField = "Nome"
        ddlEntryPoint.DataValueField = "Id"
        ddlEntryPoint.DataSource = Global.DrataVia.WFWorkflow.Services.Processo.Configuration.PontoEntrada.List(CInt(processId), 0)
        ddlEntryPoint.DataBind()
        ddlEntryPoint.Items.Insert(0, New ListItem("Selecione", "0"))
        ddlEntryPoint.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' This follows the same selection and early-return rules as LoadEntryPoints, which keeps the
    ''' two lists tied to the same process.
    ''' </summary>
    Private Sub LoadActivities(processId As String)
        If ddlProcess.SelectedValue <> processId Then
            If ddlProcess.Items.FindByValue(processId) Is Nothing Then
                Return
            End If
            ddlProcess.ClearSelection()
            ddlProcess.Items.FindByValue(processId).Selected = True
        End If
        ddlActivities.Items.Clear()
        ddlActivities.DataTextField = "Nome"
        ddlActivities.DataValueField = "Id"
        ddlActivities.DataSource = Global.DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.List(CInt(processId), "", "3AAA48DC-9426-4270-9B3B-407C8C094769", Nothing)
        ddlActivities.DataBind()
        ddlActivities.Items.Insert(0, New ListItem("Selecione", "0"))
        ddlActivities.SelectedIndex = 0
    End Sub
End Class
