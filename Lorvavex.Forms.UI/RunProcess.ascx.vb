' Configures and runs a workflow-process action for a form. In the editor, Initialize fills the
' process list for the content's portal area. It then restores any saved settings through
' LoadConfig, and GetConfiguration packs the selections into Base64-encoded JSON of
' RunProcessConfig. When the form is submitted, Execute decodes the same format and resolves the
' user. It then creates or reuses the process item tied to the hosting form, saves the form link
' and attachments, optionally adds the item at a chosen entry point, and runs the workflow
' synchronously. Every failure is raised as an exception.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Newtonsoft.Json
Imports DrataVia.WFWorkflow
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Providers
Imports Lorvavex.Forms.Structs

Public Class RunProcess
    Inherits ActionProvider
    Implements IActionExecutionModule

    ''' <summary>
    ''' Lazily filled cache of the nearest LorvavexForm ancestor, used by the FormControl property.
    ''' </summary>
    Private _FormControl As LorvavexForm = Nothing

    'Campos derivados da interface da convenção - IBaseModule 
    Public Overrides ReadOnly Property Identifier() As String
        Get
            ' Initialize matches stored actions against this value, so configurations saved under
            ' another identifier are not loaded.
            Return "RUNPROCESS"
        End Get
    End Property

    Public Overrides ReadOnly Property Title As String
        Get
            Return Management.MngGlossary.GetText("runprocess")
        End Get
    End Property

    Public Overrides ReadOnly Property Enabled As Boolean
        Get
            Return True
        End Get
    End Property

    'Indica que o módulo possui multiplas instâncias por formulário
    Public Overrides ReadOnly Property SupportsMultipleInstance As Boolean
        Get
            Return True
        End Get
    End Property

    'Implementação do módulo
    'Método de inicialização
    Public Overrides Sub Initialize(formCfg As ContentModuleConfig)
        ' The dropdowns must be populated before LoadConfig selects the saved values in them.
        PreparePage(formCfg.ContentId)
        ' The alias is kept in a hidden field so GetConfiguration can store it; Execute uses it to
        ' find the last published form.
        hidAlias.Value = formCfg.FormAlias
        'Carrega as configurações existentes para este módulo na instância
        If formCfg.Actions IsNot Nothing Then
            ' When several actions carry this identifier, only the first one is loaded into the
            ' controls.
            Dim action = formCfg.Actions.Where(Function(c) c.ModuleIdentifier.Equals(Identifier)).Select(Function(c) c).FirstOrDefault()
            If action IsNot Nothing Then
                LoadConfig(action.Configuration)
            End If
        End If
    End Sub

    Public Overrides ReadOnly Property ConfigControl As String
        Get
            Return "runprocess.ascx"
        End Get
    End Property

    Public Overrides Function GetConfiguration() As String
        ' With the blank prompt selected there is no configuration, and Nothing is returned
        ' instead of an encoded string.
        If String.IsNullOrWhiteSpace(ddlProcess.SelectedValue) Then
            Return Nothing
        End If

        Dim currentUserId = 0

        If Not String.IsNullOrWhiteSpace(upkUser.SelectedValue) Then
            currentUserId = CInt(upkUser.SelectedValue)
        End If

        ' A missing or zero user is stored as use-current-user; Execute also falls back to the
        ' authenticated user when UserId is 0, so the two flags agree.
        If currentUserId = 0 Then
            chkUseCurrentUser.Checked = True
        End If

        Dim config As New RunProcessConfig() With {
            .FormAlias = hidAlias.Value,
            .ProcessGUID = ddlProcess.SelectedValue,
            .StartPoint = ddlStartPoint.SelectedValue,
            .UseCurrentUser = chkUseCurrentUser.Checked,
            .UserId = currentUserId
        }

        Dim jsonstring = JsonConvert.SerializeObject(config)
        ' JSON text is turned into UTF-8 bytes and then Base64; LoadConfig and Execute reverse
        ' exactly these steps.
        Return Convert.ToBase64String(System.Text.Encoding.GetEncoding("UTF-8").GetBytes(jsonstring))
    End Function

    Private Sub PreparePage(contentId As Integer)
        lblSelProcess.Text = Management.MngGlossary.GetText("selprocess")
        lblStartPoint.Text = Management.MngGlossary.GetText("selstartpoint")
        lblUserId.Text = Management.MngGlossary.GetText("selserviceuser")
        chkUseCurrentUser.Text = Management.MngGlossary.GetText("useauthuser")

        Dim cnt = DrataVia.ValdaRex.Management.Content.GetInfo(contentId)
        Dim areaId = 1 'Default to public area
        If cnt IsNot Nothing Then
            Dim pageInfo = DrataVia.ValdaRex.Management.PortalPage.GetInfo(cnt.PageId)

            If pageInfo IsNot Nothing Then
                areaId = pageInfo.Area.Id
            End If
        End If

        'Carrega a lista de processos da área
        ddlProcess.DataSource = Services.Processo.List(areaId, True)
        ddlProcess.DataTextField = "Nome"
        ddlProcess.DataValueField = "Identifier"
        ddlProcess.DataBind()
        ' The blank-valued prompt is inserted after DataBind, so binding does not remove it;
        ' choosing it makes GetConfiguration return Nothing.
        ddlProcess.Items.Insert(0, New ListItem(Management.MngGlossary.GetText("selprocess"), String.Empty))

        'Set the default start point
        ddlStartPoint.Items.Clear()
        ' Until a process is chosen, the list holds only the blank "process start" entry; a blank
        ' StartPoint makes Execute skip adding an entry point.
        ddlStartPoint.Items.Add(New ListItem(Management.MngGlossary.GetText("processstart"), String.Empty))
    End Sub

    Private Sub ddlProcess_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlProcess.SelectedIndexChanged
        UpdateEntryPoints()
    End Sub

    ''' <summary>
    ''' Rebuilds the start points for the selected process and keeps only the default entry when no
    ''' process is selected, the GUID is unknown or the process has no entry points. Item values are
    ''' entry point identifiers, which Execute later matches case-insensitively.
    ''' </summary>
    Private Sub UpdateEntryPoints()
        'Set the default start point
        ddlStartPoint.Items.Clear()
        ddlStartPoint.Items.Add(New ListItem(Management.MngGlossary.GetText("processstart"), String.Empty))

        If String.IsNullOrWhiteSpace(ddlProcess.SelectedValue) Then
            Return
        End If

        Dim localProcess = Services.Processo.GetInfobyGuid(ddlProcess.SelectedValue)

        If localProcess Is Nothing Then
            Return
        End If

        Dim entryPoints = Services.Processo.Configuration.PontoEntrada.List(localProcess.Id, 0)

        If entryPoints Is Nothing OrElse Not entryPoints.Any() Then
            Return
        End If

        For Each entryPoint In entryPoints
            ddlStartPoint.Items.Add(New ListItem(entryPoint.Nome, entryPoint.Identifier))
        Next
    End Sub

    Private Sub LoadConfig(configuration As String)
        Dim jstr = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(configuration))
        Dim config As RunProcessConfig = JsonConvert.DeserializeObject(Of RunProcessConfig)(jstr)

        ' The process must be selected before UpdateEntryPoints, which reads it; the saved start
        ' point only matches an item after the list is rebuilt.
        ddlProcess.SelectedValue = config.ProcessGUID

        UpdateEntryPoints()

        ddlStartPoint.SelectedValue = config.StartPoint

        chkUseCurrentUser.Checked = config.UseCurrentUser

        ' A stored UserId of 0 is written back as the value "0".
        upkUser.SelectedValue = config.UserId.ToString()
    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '''''''''''''''''''''' Implementação específica do módulo ''''''''''''''''''''''''''
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private ReadOnly Property ItemWorkflowId As Integer
        Get
            ' This is the workflow item id of the hosting form; 0 makes Execute create a new item.
            Return FormControl.ItemWorkflowId
        End Get
    End Property

    ''' <summary>
    ''' Walks up the Parent chain to the first LorvavexForm and caches it in _FormControl.
    ''' </summary>
    Private ReadOnly Property FormControl As LorvavexForm
        Get
            'Check if the property control has already been filled
            If _FormControl Is Nothing Then
                'If not then look at the hierachy until we find it and cache it.
                Dim parentControl = Parent

                While parentControl IsNot Nothing
                    If (TypeOf parentControl Is LorvavexForm) Then
                        Exit While
                    End If
                    parentControl = parentControl.Parent
                End While
                ' If no ancestor is a LorvavexForm, the loop ends with Nothing, the cache stays
                ' empty and the walk repeats on every access.
                _FormControl = DirectCast(parentControl, LorvavexForm)
            End If
            Return _FormControl
        End Get
    End Property

    ''' <summary>
    ''' This is the manager used by Execute; it is replaced when an entry point is added, and the
    ''' last instance runs the workflow.
    ''' </summary>
    Private MyManager As Services.Manager

    Public Overloads Sub Execute(formData As IFormsDataObject, isPartial As Boolean, configuration As String, currentPage As Page, identifier As String) Implements IActionExecutionModule.Execute
        ' Decodes the Base64 JSON written by GetConfiguration.
        Dim jstr = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(configuration))
        Dim config As RunProcessConfig = JsonConvert.DeserializeObject(Of RunProcessConfig)(jstr)
        ' The latest published version of the form is used, and that version is recorded in the
        ' link saved below.
        Dim formInfo = Management.PublishedForm.GetLastPublished(config.FormAlias)

        Dim processInfo As DrataVia.WFWorkflow.Objects.Processo = Services.Processo.GetInfobyGuid(config.ProcessGUID)

        If processInfo Is Nothing Then
            Throw New Exception($"Process [{config.ProcessGUID}] not found!")
        End If

        Dim currentUserId As Integer = config.UserId

        ' The configured user is kept only when it is nonzero and UseCurrentUser is false. For
        ' example, UserId 42 with False gives 42. UserId 0 with nobody signed in stays 0, and the
        ' lookup below then throws.
        If currentUserId = 0 OrElse config.UseCurrentUser Then
            If DrataVia.AccessManagement.AdvancedManagement.UserBaseManager.CurrentUser IsNot Nothing Then
                currentUserId = DrataVia.AccessManagement.AdvancedManagement.UserBaseManager.CurrentUser.Id
            End If
        End If

        'Check the user access to the page
        Dim currentUser = DrataVia.AccessManagement.UserManager.GetUser(currentUserId.ToString(), False)

        If currentUser Is Nothing OrElse currentUser.Id = 0 Then
            Throw New Exception("Cannot find user for process execution!")
        End If

        MyManager = New Services.Manager(currentUserId, DrataVia.WFWorkflow.Objects.Constantes.InterfaceType.Browser)

        Dim processItemInstance As DrataVia.WFWorkflow.Objects.ItemProcesso

        ' A form without a workflow item gets a new item for this process; otherwise the existing
        ' process item is reused and must not be finished.
        If ItemWorkflowId = 0 Then
            MyManager.CreateItem(currentUserId, processInfo.Id, 1, 1, "", 0, "")

            If MyManager.CurrentItem Is Nothing OrElse MyManager.CurrentItem.ExecParams.ItemInfo.ItemProcesso.Item.Id = 0 Then
                Throw New Exception($"The workflow item could not be created on {processInfo.Nome} [{processInfo.Id}] for user {currentUser.FullName}[{currentUser.Id}]!")
            End If

            processItemInstance = MyManager.CurrentItem.ExecParams.ItemInfo.ItemProcesso
        Else
            ' The first process item matching both the item id and the process is taken.
            Dim currentProcessItem = Services.ItemProcesso.List(ItemWorkflowId, processInfo.Id).FirstOrDefault()

            If currentProcessItem Is Nothing Then
                Throw New Exception($"The item process for item {ItemWorkflowId} on process {processInfo.Id} was not found!")
            End If

            If currentProcessItem.Finalizado Then
                Throw New Exception($"The item process for item {ItemWorkflowId} on process {processInfo.Id} is finished and cannot be called after form fill!")
            End If

            processItemInstance = DirectCast(currentProcessItem, DrataVia.WFWorkflow.Objects.ItemProcesso)
        End If

        ' Links the submitted form record to the workflow item under the form's alias and
        ' published version.
        Management.FormItemWorkflow.Save(formInfo.Apelido, formData.Id, formInfo.Version, processItemInstance.Item.Id, 0)

        ' Attachments are saved against the item, using the activity that the process associates
        ' with this form alias.
        Engine.Workflow.Configuration.Attachments.SaveAttachments(New FormWorkflowConfig() With {
            .ActivityId = Engine.Workflow.Configuration.Attachments.GetFormActivityId(processInfo.Id, formInfo.Apelido),
            .AttachmentAccess = String.Empty,
            .FormAlias = formInfo.Apelido,
            .AttachmentAlias = String.Empty,
            .SavePDFFile = False
        }, formInfo.Version, formData, False, processItemInstance.Item.Id, 0, processInfo.Id, 0)

        ' A value of 0 means no entry point; the item then runs from where it was created or left.
        Dim entryPoint = 0

        If Not String.IsNullOrWhiteSpace(config.StartPoint) Then
            Dim entryPoints = Services.Processo.Configuration.PontoEntrada.List(processInfo.Id, 0)

            If entryPoints Is Nothing Then
                Throw New Exception($"Entry point [{config.StartPoint}] not found!")
            End If

            ' The stored identifier is compared ignoring case, so "abc" matches "ABC".
            Dim localPoint = entryPoints.Where(Function(e) e.Identifier.Equals(config.StartPoint, StringComparison.OrdinalIgnoreCase)).Select(Function(e) e).FirstOrDefault()

            If localPoint Is Nothing Then
                Throw New Exception($"Entry point [{config.StartPoint}] not found!")
            End If

            entryPoint = localPoint.Id
        End If

        ' A fresh manager replaces the one that created the item, and the item is added at the
        ' resolved entry point; ExecWorkflowSync below then runs on this new manager.
        If entryPoint <> 0 Then
            'Add a new Item
            MyManager = New Services.Manager(currentUserId, DrataVia.WFWorkflow.Objects.Constantes.InterfaceType.Browser)
            MyManager.AddItem(processItemInstance, entryPoint)
        End If

        ' A False result becomes an exception, so the caller sees a thrown error like every other
        ' failure in this method.
        If Not MyManager.ExecWorkflowSync() Then
            Throw New Exception("The workflow execution returned an error!")
        End If
    End Sub

    ''' <summary>
    ''' Property names are the JSON keys of stored configurations, so a rename leaves values saved
    ''' under the old name unread and at their defaults.
    ''' </summary>
    <Serializable>
    Public Class RunProcessConfig
        Public Property FormAlias() As String
        Public Property ProcessGUID() As String
        Public Property StartPoint() As String
        Public Property UserId() As Integer
        Public Property UseCurrentUser() As Boolean
    End Class
End Class
