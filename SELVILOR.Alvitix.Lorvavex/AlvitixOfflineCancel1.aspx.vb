' Editor page that links one workflow activity to a published form for offline deletion. On first
' load it localizes the labels, fills the form list and preselects the form already stored for
' this activity. On OK, the chosen form's GUID is resolved to a form and copied into an offline
' form config keyed by ItemId, which is created or updated. The workflow activity with the same
' ItemId is then renamed to the form title. Validation and save errors are shown as client-side
' alerts.
Imports DrataVia.Globalization
Imports DrataVia.WFWorkflow.Services.UI
Imports DrataVia.WFWorkflow.Services.Processo.Configuration
Imports System.Text
Imports SELVILOR.Alvitix.Lorvavex.Management
Imports SELVILOR.Alvitix.Lorvavex.Services
Imports SELVILOR.Alvitix.Services.Management

Partial Public Class AlvitixOfflineCancel1
    Inherits ComponentEditorFactory

    Public Overrides ReadOnly Property ModuloGuid As String
        Get
            Return "A7933258-C5B6-4172-B3D8-4F841A892A26"
        End Get
    End Property

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Runs only on the first request, so a postback keeps the user's dropdown selection
        ' instead of rebinding and reselecting.
        If Not IsPostBack Then
            Me.TrataRegionalization()
            Me.LoadCombos()
            Me.RecuperaItem()
        End If
    End Sub

    Private Sub TrataRegionalization()
        Me.lblformname.Text = MngGlossary.GetText("formname")
        Me.btnok.Text = Glossary.GetText("ok", Nothing)
        Me.btncancel.Value = Glossary.GetText("cancel", Nothing)
        ' The cancel button is a client-side control, so it has a script handler rather than a
        ' server click event.
        Me.btncancel.Attributes.Add("onclick", "CancelEdit();")
    End Sub

    Private Sub LoadCombos()
        ' Binding happens only while the list is empty, so calling this again does not duplicate
        ' items.
        If Me.ddlForms.Items.Count <= 0 Then
            Me.ddlForms.DataSource = FormInfo.ListPublished(0)
            Me.ddlForms.DataTextField = "Title"
            Me.ddlForms.DataValueField = "GUID"
            Me.ddlForms.DataBind()
        End If
    End Sub

    Private Sub RecuperaItem()
        Dim Info As Global.SELVILOR.Alvitix.Lorvavex.Objects.OfflineFormConfig = Global.SELVILOR.Alvitix.Lorvavex.Management.OfflineFormConfig.GetInfo(Me.ItemId)
        ' A stored GUID that is no longer in the published list is ignored, and the dropdown keeps
        ' its default first item.
        If Not Info Is Nothing AndAlso Not Me.ddlForms.Items.FindByValue(Info.FormGuid) Is Nothing Then
            Me.ddlForms.ClearSelection()
            Me.ddlForms.Items.FindByValue(Info.FormGuid).Selected = True
        End If
    End Sub

    Protected Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        Try
            Dim Info As Global.SELVILOR.Alvitix.Objects.Form = FormInfo.GetInfobyGuid(Me.ddlForms.SelectedValue)
            Dim FormId As Integer = Info.Id

            Dim ConfigInfo As Global.SELVILOR.Alvitix.Lorvavex.Objects.OfflineFormConfig = Global.SELVILOR.Alvitix.Lorvavex.Management.OfflineFormConfig.GetInfo(Me.ItemId)
            ' With no config stored for this ItemId a new one is built, and Insert picks Create
            ' over Update.
            Dim Insert As Boolean = False

            If ConfigInfo Is Nothing Then
                ConfigInfo = New Global.SELVILOR.Alvitix.Lorvavex.Objects.OfflineFormConfig()
                Insert = True
            End If

            ConfigInfo.ActivityId = Me.ItemId
            ConfigInfo.FormId = FormId
            ConfigInfo.FormGuid = Info.GUID
            ConfigInfo.FormAlias = LorvavexForm.GetActivityAlias(Info)
            ' Every field except the form link is reset to zero, empty or Nothing, so an edit
            ' never keeps earlier values for them.
            ConfigInfo.EntryPointId = 0
            ConfigInfo.AccessList = String.Empty
            ConfigInfo.UsersList = String.Empty
            ConfigInfo.FormTitle = String.Empty
            ConfigInfo.Predecessor = 0
            ConfigInfo.MappedDataSources = Nothing

            ConfigInfo.DeleteOfflineForm = True

            If Not Me.ValidateObject(ConfigInfo) Then
                Exit Sub
            End If

            If Insert Then
                Global.SELVILOR.Alvitix.Lorvavex.Management.OfflineFormConfig.Create(ConfigInfo)
            Else
                Global.SELVILOR.Alvitix.Lorvavex.Management.OfflineFormConfig.Update(ConfigInfo)
            End If

            Dim AtividadeInfo As Global.DrataVia.WFWorkflow.Objects.Atividade = Global.DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(Me.ItemId)

            ' The config is already saved at this point, so a missing activity only closes the
            ' window without renaming anything.
            If AtividadeInfo Is Nothing OrElse AtividadeInfo.Id < 1 Then
                Me.CancelWindow()
                Exit Sub
            End If

            AtividadeInfo.Nome = Info.Title
            Global.DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.Update(AtividadeInfo)

            Me.CloseAndRefresh()
        Catch ex As Exception
            ' A failed GUID lookup or a failed save lands here, and the page stays open with a
            ' localized alert.
            Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType, "Error", String.Format("alert('{0} !');", String.Format(Glossary.GetText("errupdatem", Nothing), MngGlossary.GetText("forminfo").ToLower)), True)
        End Try
    End Sub

    Private Function ValidateObject(configInfo As Global.SELVILOR.Alvitix.Lorvavex.Objects.OfflineFormConfig) As Boolean
        Dim sb As New StringBuilder()

        If configInfo.FormId = 0 Then
            ' The literal \n becomes a line break inside the JavaScript alert, so each message
            ' starts on its own line.
            sb.AppendFormat("\n{0}", MngGlossary.GetText("errform"))
        End If

        ' An empty builder means no check failed.
        If String.IsNullOrWhiteSpace(sb.ToString()) Then
            Return True
        Else
            Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType, "Error", String.Format("alert('{0}{1}');", MngGlossary.GetText("errsummary"), sb.ToString()), True)
            Return False
        End If
    End Function

End Class
