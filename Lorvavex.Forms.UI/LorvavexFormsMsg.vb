''' <summary>
''' Shows a workflow item's saved form data as a read-only form inside a workflow message.
''' ShowMessage reads its JSON configuration, finds the latest published version of the form and
''' loads values either from serialized data stored with the item or, failing that, from a record
''' key stored in an attachment. ShowForm then configures the FormLoader and initializes it.
''' </summary>
Public Class LorvavexFormsMsg
    Inherits DrataVia.WFWorkflow.Objects.MessageModule

    Protected WithEvents LorvavexFormContainer As Lorvavex.Forms.Engine.ServerControls.FormLoader

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Writes are ignored; nothing here reads the process id.
    ''' </summary>
    Public Overrides WriteOnly Property ProcessId As Integer
        Set(value As Integer)
            'PROCESSID NAO É UTILIZADO
        End Set
    End Property

    Private _MessageConfig As String
    Public Overrides Property MessageConfig As String
        Get
            Return _MessageConfig
        End Get
        Set(value As String)
            _MessageConfig = value
        End Set
    End Property

    Public Overrides Sub ShowMessage(messageConfig As String, itemParams As DrataVia.WFWorkflow.Objects.Execucao.ItemParametro)
        ' A blank configuration shows nothing; the parameter is used, not the MessageConfig
        ' property.
        If Not String.IsNullOrWhiteSpace(messageConfig) Then
            Dim Config As Lorvavex.Forms.Structs.FormMessageConfig = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Lorvavex.Forms.Structs.FormMessageConfig)(messageConfig)
            Dim fInfo = Lorvavex.Forms.Management.PublishedForm.GetLastPublished(Config.FormAlias)
            Dim data As String = Lorvavex.Forms.Engine.Workflow.Configuration.WorkflowAttViewer.GetSerializedData(Lorvavex.Forms.Engine.Workflow.Configuration.LorvavexFormFill.GetAttAlias(Config), fInfo, itemParams.ItemProcesso.Item.ID, itemParams.SubProcessId)
            ' Serialized data takes precedence; only when it is Nothing is the stored record key
            ' read, and if that is Nothing too no form is shown.
            If data IsNot Nothing Then
                LorvavexFormContainer.SerializedValues = data
                ShowForm(fInfo, Config)
            Else
                Dim ResultValue = DrataVia.WFWorkflow.Services.ItemWorkflow.ReadAttachmentValue(
                                    itemParams.ItemProcesso.Item.Id, itemParams.SubProcessId,
                                    Lorvavex.Forms.Engine.Workflow.Configuration.LorvavexFormFill.GetAttAlias(Config),
                                    Lorvavex.Forms.Engine.Workflow.Configuration.LorvavexFormFill.GetPKAttachmentPath(Config))
                If ResultValue IsNot Nothing Then
                    ' The attachment value is converted to Integer and used as the id of the
                    ' record to load.
                    LorvavexFormContainer.FormItemId = CType(ResultValue, Integer)
                    ShowForm(fInfo, Config)
                End If
            End If
        End If
    End Sub

    Private Sub ShowForm(finfo As Lorvavex.Forms.Objects.PublishedForm, cfg As Lorvavex.Forms.Structs.FormMessageConfig)
        LorvavexFormContainer.FormAlias = finfo.Apelido
        LorvavexFormContainer.FormId = finfo.FormId
        LorvavexFormContainer.FormVersion = finfo.Version
        ' Disabled, with no partial save, cancel or buttons, so the form can only be viewed.
        LorvavexFormContainer.Enabled = False
        LorvavexFormContainer.SupportsPartialSave = False
        LorvavexFormContainer.EnableCancel = False
        LorvavexFormContainer.ParentGUID = String.Empty
        LorvavexFormContainer.HideButtons = True
        ' ShowDivs is a semicolon-separated list; Nothing becomes empty so the Split below does
        ' not throw.
        If cfg.ShowDivs Is Nothing Then
            cfg.ShowDivs = String.Empty
        End If
        LorvavexFormContainer.HiddenSections = Lorvavex.Forms.Engine.Configuration.FormPopupControl.ListHiddenSections(cfg.FormAlias, cfg.ShowDivs.Split(";"c))
        ' Initialize runs last, after every property above is set.
        LorvavexFormContainer.Initialize()
    End Sub

End Class
