' Displays a published form as one activity of a workflow step and moves the workflow on once the
' form is saved. On the first request the page turns encrypted activity and step-item ids from the
' request into numbers, loads the activity's form configuration and sets up the form container
' with the latest published version of the configured form. On each later postback the save
' handler is attached again. When the form saves, the handler links the record to the workflow
' item, stores its attachments, runs the workflow step and shows the closing or error message. The
' ids and the configuration are kept in ViewState between requests.
Imports System.Globalization
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Imports DrataVia.Library
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.ValdaRex.UI
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.ValdaRex.Management

Imports Lorvavex.Forms
Imports Lorvavex.Forms.Structs
Imports Lorvavex.Forms.Objects
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Engine
Imports Lorvavex.Forms.Engine.Workflow
Imports Lorvavex.Forms.Engine.Workflow.Configuration
Imports Lorvavex.Forms.Management


Public Class nuevosConfig
    Inherits DrataVia.ValdaRex.PortalCore.Page

#Region "Constants"

#End Region

#Region "Properties"

    ''' <summary>
    ''' Decoded with Encryption.DecNumber only on the first read and cached in ViewState, so
    ''' postbacks keep the same id even if the request no longer carries it. A missing or blank
    ''' value becomes 0, which LoadFormDefs rejects.
    ''' </summary>
    Private ReadOnly Property ActivityId() As Integer
        Get
            If ViewState("ActivityId") Is Nothing Then
                Dim actId As Integer = 0
                If Not String.IsNullOrWhiteSpace(Request("ACTIVITYID")) Then
                    actId = Encryption.DecNumber(Request("ACTIVITYID"))
                End If
                ViewState.Add("ActivityId", actId)
            End If
            Return ViewState("ActivityId")
        End Get
    End Property

    ''' <summary>
    ''' Same caching as ActivityId, read from the STEPITEMID request value.
    ''' </summary>
    Private ReadOnly Property StepItemId() As Integer
        Get
            If ViewState("StepItemId") Is Nothing Then
                Dim actId As Integer = 0
                If Not String.IsNullOrWhiteSpace(Request("STEPITEMID")) Then
                    actId = Encryption.DecNumber(Request("STEPITEMID"))
                End If
                ViewState.Add("StepItemId", actId)
            End If
            Return ViewState("StepItemId")
        End Get
    End Property

    ''' <summary>
    ''' Kept in ViewState so the save handler on a postback can use the configuration without
    ''' reloading the activity. The stored object must therefore be serializable for ViewState, and
    ''' assigning it again replaces the stored value.
    ''' </summary>
    Private Property CurrentConfig() As FormWorkflowAnConfig
        Get
            If ViewState("CurrentConfig") Is Nothing Then
                Return Nothing
            Else
                Return CType(ViewState("CurrentConfig"), FormWorkflowAnConfig)
            End If
        End Get
        Set(value As FormWorkflowAnConfig)
            ViewState.Add("CurrentConfig", value)
        End Set
    End Property

#End Region

#Region "Castellano"

    ''' <summary>
    ''' Returns the two-letter language code of the current culture, for example "pt" when the
    ''' culture is pt-BR.
    ''' </summary>
    Public Function GetRegionalization() As String
        Return CultureInfo.CurrentCulture.TwoLetterISOLanguageName
    End Function

#End Region

#Region "Page Events"
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Setup runs only on the first request. Event subscriptions do not survive between
        ' requests, so each postback must attach FormDataSaved again, or a save would not advance
        ' the workflow.
        If Not Page.IsPostBack Then
            CacheManagement.SaveToCache("ztemplate2022", "true")
            LoadFormDefs()
            Page.ClientScript.RegisterStartupScript(GetType(String), "CLOSEMENU", "retractMenu();", True)
        Else
            AddHandler LorvavexFormContainer.FormDataSaved, AddressOf FormControlDataSaved
        End If
    End Sub

    Private Sub Page_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        ' Both logo images must exist on the page before their sources are set.
        If imagelogo Is Nothing Then Return
        If imagelogo2 Is Nothing Then Return

        ' A configured logo is served from the Theme folder under the AppData path; otherwise the
        ' built-in default image is used.
        If Not String.IsNullOrWhiteSpace(DrataVia.ValdaRex.Management.Settings.AppSettings.Logo) Then
            imagelogo.Src = String.Format("{0}Theme/{1}", DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.AppData, DrataVia.ValdaRex.Management.Settings.AppSettings.Logo)
            imagelogo2.Src = String.Format("{0}Theme/{1}", DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.AppData, DrataVia.ValdaRex.Management.Settings.AppSettings.Logo)
        Else
            imagelogo.Src = "/WFResources/Themes/images/lorvavex.png"
            imagelogo2.Src = "/WFResources/Themes/images/lorvavex.png"
        End If
    End Sub

#End Region

#Region "Private Methods"

    Private Sub LoadFormDefs()
        Try
            ' Both ids are required, so a missing value in either one ends in the error path
            ' below.
            If ActivityId = 0 OrElse StepItemId = 0 Then
                Throw New Exception("The activity Id was not defined!")
            End If

            Dim atv As Atividade = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(ActivityId)
            If atv Is Nothing Then
                Throw New Exception(String.Format("The activity {0} was not found!", ActivityId))
            End If

            ' Assigning the result also stores it in ViewState for the save handler.
            CurrentConfig = Engine.Workflow.Configuration.LorvavexAnForm.GetAnFormConfig(atv)
            If CurrentConfig Is Nothing Then
                Throw New Exception(String.Format("The configuration was not found for {0}", ActivityId))
            End If

            Dim stepItem As EtapaItem = DrataVia.WFWorkflow.Services.ItemProcesso.EtapaItem.GetInfo(StepItemId, Nothing)
            ' Without a step item there is nothing left to fill, so the closing message is shown
            ' instead of the form.
            If stepItem Is Nothing Then
                ShowEndMessage()
                Return
            End If
            Dim processItem As IWItemProcesso = DrataVia.WFWorkflow.Services.ItemProcesso.GetInfo(stepItem.ItemProcessoId)

            ' The form definition always comes from the latest published version of the configured
            ' alias, and its title is shown in both title literals.
            Dim pform As Objects.PublishedForm = Management.PublishedForm.GetLastPublished(CurrentConfig.FormAlias)
            Dim frm As Formulario = FormManagement.GetInfo(pform.FormId)
            litTitle1.Text = frm.Titulo
            litTitle2.Text = litTitle1.Text

            litCloseMessage.Visible = False
            CType(LorvavexFormContainer, Control).Visible = True

            LorvavexFormContainer.FormAlias = pform.Apelido
            LorvavexFormContainer.FormId = pform.FormId
            LorvavexFormContainer.FormVersion = pform.Version
            LorvavexFormContainer.Enabled = True
            LorvavexFormContainer.SupportsPartialSave = False
            LorvavexFormContainer.EnableCancel = False
            LorvavexFormContainer.ParentGUID = String.Empty
            ' A result of 0 asks the container for a new form record rather than an existing one.
            LorvavexFormContainer.FormItemId = GetFormItemId(processItem.Item.Id, stepItem.SubProcessId)

            ' ShowDivs is set to an empty string so Split cannot fail on Nothing. An empty string
            ' splits into one empty entry.
            If CurrentConfig.ShowDivs Is Nothing Then
                CurrentConfig.ShowDivs = String.Empty
            End If

            LorvavexFormContainer.HiddenSections = Lorvavex.Forms.Engine.Configuration.FormPopupControl.ListHiddenSections(CurrentConfig.FormAlias, CurrentConfig.ShowDivs.Split(";"c))

            If Not String.IsNullOrWhiteSpace(CurrentConfig.DisabledDivs) Then
                LorvavexFormContainer.DisabledSections = CurrentConfig.DisabledDivs.Split(";"c)
            End If

            ' Initialize is called only after every container property above has been set.
            LorvavexFormContainer.Initialize()

            AddHandler LorvavexFormContainer.FormDataSaved, AddressOf FormControlDataSaved
        Catch ex As Exception
            ' Any failure is logged as an error event and the user is sent to the access-denied
            ' page.
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.[Error], "LorvavexFormContainer", ex.ToString(), DrataVia.Monitoring.EventCodes.ZF_UI_ERROR, Nothing)
            Response.Redirect("/AccessDenied.htm")
        End Try
    End Sub

    Private Sub ShowEndMessage()
        Dim msg As String = "<h3>Formulário preenchido com sucesso!<br />Encaminhado corretamente no processo.</h3>"
        ' A CloseText in the configuration replaces the default message.
        If Not String.IsNullOrWhiteSpace(CurrentConfig.CloseText) Then
            msg = CurrentConfig.CloseText
        End If

        litCloseMessage.Text = msg
        litCloseMessage.Visible = True
        CType(LorvavexFormContainer, Control).Visible = False
    End Sub

    Private Sub ShowErrorMessage()
        Dim msg As String = "<h3>Ocorreu um erro ao processar o preenchimento do formulário!</h3>"
        litCloseMessage.Text = msg
        litCloseMessage.Visible = True
        CType(LorvavexFormContainer, Control).Visible = False
    End Sub

    ''' <summary>
    ''' Chooses which existing form record to open from the configuration's SelectionType. In an
    ''' Integer function, Return Nothing yields 0, so each path that finds no record means a new
    ''' instance. For example, Selected_in_Parent with a context value of 0 returns 0 without
    ''' reading any attachment.
    ''' </summary>
    Private Function GetFormItemId(itemWorkflowId As Integer, subprocessId As Integer) As Integer
        Select Case CurrentConfig.SelectionType
            Case FormWorkflowSelectionType.New_Instance
                Return 0

            Case FormWorkflowSelectionType.Attached_Form
                ' Reads the record key stored as an attachment of this workflow item and
                ' subprocess, at the path given by the configuration.
                Dim value As Object = DrataVia.WFWorkflow.Services.ItemWorkflow.ReadAttachmentValue(itemWorkflowId, subprocessId, CurrentConfig.FormAlias, Engine.Workflow.Configuration.LorvavexAnForm.GetPKAttachmentPath(CurrentConfig))
                If value Is Nothing Then Return Nothing
                Return CInt(value)

            Case FormWorkflowSelectionType.Selected_by_Context
                ' SelectionArgument names the context value to read, with 0 as the default when it
                ' is absent.
                Return ContextManagement.ContextManager.GetContextValue(Of Integer)(CurrentConfig.SelectionArgument, 0)

            Case FormWorkflowSelectionType.Selected_in_Parent
                Dim parentId As Integer = ContextManagement.ContextManager.GetContextValue(Of Integer)(CurrentConfig.SelectionArgument, 0)
                If parentId = 0 Then Return Nothing
                ' The parent item's attachment is read with subprocess 0.
                Dim value As Object = DrataVia.WFWorkflow.Services.ItemWorkflow.ReadAttachmentValue(parentId, 0, CurrentConfig.FormAlias, Engine.Workflow.Configuration.LorvavexAnForm.GetPKAttachmentPath(CurrentConfig))
                If value Is Nothing Then Return Nothing
                Return CInt(value)
        End Select

        Return Nothing
    End Function

#End Region

#Region "Form Control Handlers"

    ''' <summary>
    ''' Runs in a fixed order: link the saved record to the workflow item, save attachments, then
    ''' execute the step. This way the workflow runs only after its data is stored. The step item
    ''' and published form are read again, because only the ids and the configuration persist in
    ''' ViewState.
    ''' </summary>
    Private Sub FormControlDataSaved(formData As Interfaces.IFormsDataObject, isPartial As Boolean)
        Try
            Dim stepItem As EtapaItem = DrataVia.WFWorkflow.Services.ItemProcesso.EtapaItem.GetInfo(StepItemId, Nothing)
            Dim processItem As IWItemProcesso = DrataVia.WFWorkflow.Services.ItemProcesso.GetInfo(stepItem.ItemProcessoId)

            Dim pform As Objects.PublishedForm = Management.PublishedForm.GetLastPublished(CurrentConfig.FormAlias)

            'Update Form Item Workflow
            Management.FormItemWorkflow.Save(CurrentConfig.FormAlias, formData.Id, pform.Version, processItem.Item.Id, stepItem.SubProcessId)

            'Save Attachments
            Engine.Workflow.Configuration.LorvavexAnForm.SaveAnAttachments(CurrentConfig, pform.Version, formData, isPartial, processItem.Item, stepItem.SubProcessId, processItem.ProcessoId, stepItem.EtapaId)

            ' The workflow runs for the user bound to the step item. A False result is turned into
            ' an exception so it reaches the same error path as other failures.
            Dim man As New DrataVia.WFWorkflow.Services.Manager(stepItem.UsuVinculado, DrataVia.WFWorkflow.Objects.Constantes.InterfaceType.Browser)
            man.AddActivityItem(StepItemId, ActivityId, Nothing)
            If Not man.ExecWorkflowSync() Then
                Throw New Exception("The workflow execution returned an error!")
            End If

            ShowEndMessage()

        Catch ex As Exception
            Dim info As String = String.Format("ActivityId: {0}; StepItemId:{1}; Form:{2}", ActivityId, StepItemId, CurrentConfig.FormAlias)
            ' Failures are logged as a failure-audit event and the user sees the generic error
            ' message in place of the form.
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Failure_Audit, "LorvavexFormContainer.ControlSaved", ex.ToString(), DrataVia.Monitoring.EventCodes.ZF_UI_ERROR, Nothing)
            ShowErrorMessage()
        End Try
    End Sub

#End Region

End Class
