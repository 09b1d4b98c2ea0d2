' Hosts a form inside a workflow activity, both interactively and as an unattended step.
' Initialize or ExecMethod loads the activity's form-fill configuration and stores the workflow
' identifiers in view state. They then resolve the subprocess context and either pre-fill and save
' a form record through FillFormFields or only choose an existing record id through GetFormItemId.
' In the interactive path the form container shows the latest published form version; when the
' user saves, FormControlDataSaved links the record to the workflow item, writes attachments and
' raises ReturnItem with the matching output ids. The unattended path does the same linking and
' attachment writing directly and returns a status instead of raising the event.
Imports System.IO
Imports System.Web
Imports DrataVia
Imports DrataVia.WFWorkflow
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Objects
Imports Lorvavex.Forms.Management
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.Library
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports Lorvavex.Forms.Engine.Workflow.Configuration.Attachments
Imports System.Linq.Dynamic
Imports Processo = DrataVia.WFWorkflow.Services.Processo
Imports MngGlossary = Lorvavex.Forms.Management.MngGlossary

Partial Public Class LorvavexFormFill
    Inherits System.Web.UI.UserControl
    Implements IWFLModule, IWMessage, IWFLDocumentation, IWFLBlindExec

    ''' <summary>
    ''' Raised only from FormControlDataSaved. The list carries the ids of the activity outputs
    ''' whose value matches the kind of save, or is empty on error.
    ''' </summary>
    Public Event ReturnItem As IWFLModule.ReturnItemEventHandler Implements IWFLModule.ReturnItem

    ''' <summary>
    ''' Has no body, so calls to store a configuration through this module keep nothing here; the
    ''' configuration is read through GetFormFillConfig instead.
    ''' </summary>
    Public Sub GravaConfig(ByVal importIdentifier As String, ByVal processoId As Integer, ByVal atividadeId As Integer, ByVal configuracao As String, ByVal updateValue As Boolean) Implements IWFLModule.GravaConfig

    End Sub

    Public Function RecuperaConfig(ByVal atividadeId As Integer) As String Implements IWFLModule.RecuperaConfig
        Return String.Empty
    End Function

    Public Function RelatedItems(ByVal atividadeId As Integer) As IEnumerable(Of RelatedItemsInfo) Implements IWFLModule.RelatedItems
        Return Nothing
    End Function

    ''' <summary>
    ''' Removes only the first stored form-workflow configuration entry for the activity, when one
    ''' exists, and reports success even when there was nothing to delete.
    ''' </summary>
    Public Function DeleteItem(ByVal AtividadeId As Integer) As Boolean Implements IWFLModule.DeleteItem
        Dim activityConfig = FormWorkflow.List(AtividadeId)
        If activityConfig IsNot Nothing AndAlso activityConfig.Any() Then
            FormWorkflow.Delete(activityConfig.First)
        End If
        Return True
    End Function

    Public Function GetDescription(itemId As Integer) As String Implements IWFLDocumentation.GetDescription
        Return Engine.Workflow.Configuration.Attachments.GetActivityDescription(itemId)
    End Function

    ''' <summary>
    ''' Returns Nothing rather than an empty list when no dependencies are reported, so callers must
    ''' check for Nothing before iterating.
    ''' </summary>
    Public Function GetExternalDependencies(itemId As Integer) As List(Of String) Implements IWFLDocumentation.GetExternalDependencies
        Dim result As List(Of String)
        Dim rs = Engine.Workflow.Configuration.LorvavexFormFill.GetExternalDependencies(itemId)
        If rs IsNot Nothing AndAlso rs.Any() Then
            result = rs.ToList()
        Else
            result = Nothing
        End If
        Return result
    End Function

    ''' <summary>
    ''' Same shape as GetExternalDependencies: a non-empty result is copied into a list, otherwise
    ''' Nothing is returned.
    ''' </summary>
    Public Function GetInternalDependencies(itemId As Integer) As List(Of String) Implements IWFLDocumentation.GetInternalDependencies
        Dim result As List(Of String)
        Dim rs = Engine.Workflow.Configuration.LorvavexFormFill.GetInternalDependencies(itemId)
        If rs IsNot Nothing AndAlso rs.Any() Then
            result = rs.ToList()
        Else
            result = Nothing
        End If
        Return result
    End Function

    Public Function GetComments(itemId As Integer) As String Implements IWFLDocumentation.GetComments
        Return String.Empty
    End Function

    ''' <summary>
    ''' The configuration is kept in view state so it survives postbacks. Load relies on it being
    ''' set to rebuild the tabs, and Nothing means Initialize has not yet run for this control.
    ''' </summary>
    Private Property CurrentConfig() As Structs.FormWorkflowConfig
        Get
            If (ViewState("CurrentConfig") Is Nothing) Then
                Return Nothing
            Else
                Return DirectCast(ViewState("CurrentConfig"), Structs.FormWorkflowConfig)
            End If
        End Get
        Set(ByVal value As Structs.FormWorkflowConfig)
            ViewState.Add("CurrentConfig", value)
        End Set
    End Property

    ''' <summary>
    ''' This and the other identifier properties share one pattern: they are backed by view state
    ''' and read 0 until first set, so code running before Initialize or ExecMethod sees 0 rather
    ''' than failing.
    ''' </summary>
    Private Property ActivityId() As Integer
        Get
            If (ViewState("ActivityId") Is Nothing) Then
                Return 0
            Else
                Return CInt(ViewState("ActivityId"))
            End If
        End Get
        Set(value As Integer)
            ViewState.Add("ActivityId", value)
        End Set
    End Property

    Private Property ItemWorkflowId() As Integer
        Get
            If (ViewState("ItemWorkflowId") Is Nothing) Then
                Return 0
            Else
                Return CInt(ViewState("ItemWorkflowId"))
            End If
        End Get
        Set(value As Integer)
            ViewState.Add("ItemWorkflowId", value)
        End Set
    End Property

    ''' <summary>
    ''' Holds the raw subprocess id only briefly during Initialize and ExecMethod. It is then
    ''' overwritten with the context-resolved value from GetFormContextSubProcessId.
    ''' </summary>
    Private Property SubProcessId() As Integer
        Get
            If (ViewState("SubProcessId") Is Nothing) Then
                Return 0
            Else
                Return CInt(ViewState("SubProcessId"))
            End If
        End Get
        Set(value As Integer)
            ViewState.Add("SubProcessId", value)
        End Set
    End Property

    Private Property ProcessId() As Integer
        Get
            If (ViewState("ProcessId") Is Nothing) Then
                Return 0
            Else
                Return CInt(ViewState("ProcessId"))
            End If
        End Get
        Set(value As Integer)
            ViewState.Add("ProcessId", value)
        End Set
    End Property

    Private Property StepId() As Integer
        Get
            If (ViewState("StepId") Is Nothing) Then
                Return 0
            Else
                Return CInt(ViewState("StepId"))
            End If
        End Get
        Set(value As Integer)
            ViewState.Add("StepId", value)
        End Set
    End Property

    Private Property StepItemId() As Integer
        Get
            If (ViewState("StepItemId") Is Nothing) Then
                Return 0
            Else
                Return CInt(ViewState("StepItemId"))
            End If
        End Get
        Set(value As Integer)
            ViewState.Add("StepItemId", value)
        End Set
    End Property

    Private Property FormId() As Integer
        Get
            If (ViewState("FormId") Is Nothing) Then
                Return 0
            Else
                Return CInt(ViewState("FormId"))
            End If
        End Get
        Set(value As Integer)
            ViewState.Add("FormId", value)
        End Set
    End Property

    ''' <summary>
    ''' Version of the latest published form, captured at initialization and reused when the saved
    ''' record is linked to the workflow item.
    ''' </summary>
    Private Property FormVersion() As Integer
        Get
            If (ViewState("FormVersion") Is Nothing) Then
                Return 0
            Else
                Return CInt(ViewState("FormVersion"))
            End If
        End Get
        Set(value As Integer)
            ViewState.Add("FormVersion", value)
        End Set
    End Property

    ReadOnly Property IsInteractive As Boolean Implements IWFLModule.IsInteractive
        Get
            Return True
        End Get
    End Property

    ReadOnly Property ModuleGuid As String Implements IWFLModule.ModuleGuid
        Get
            Return "08C0F195-D685-49D3-94BA-0FFAB06E2C1A"
        End Get
    End Property

    ReadOnly Property MessageConfigurationControl As String Implements IWMessage.MessageConfigurationControl
        Get
            Return "LorvavexFormsMsg.ascx"
        End Get
    End Property

    ReadOnly Property MessagePresentationControl As String Implements IWMessage.MessagePresentationControl
        Get
            Return "LorvavexFormsMsg.ascx"
        End Get
    End Property

    ''' <summary>
    ''' Decides whether the step may run without a user by returning the FormFillOnly flag of the
    ''' activity's form-fill configuration.
    ''' </summary>
    Public Function BlindExecute(AtividadeId As Integer) As Boolean Implements IWFLBlindExec.BlindExecute
        Return Engine.Workflow.Configuration.LorvavexFormFill.GetFormFillConfig(Processo.Configuration.Atividade.GetInfo(AtividadeId)).FormFillOnly
    End Function

    ''' <summary>
    ''' Order matters here. CurrentConfig must be loaded and the raw SubProcessId stored before
    ''' GetFormContextSubProcessId runs, because that helper reads both. The context parameters must
    ''' also be set before any field value or context variable is resolved.
    ''' </summary>
    Public Sub Initialize(Item As ItemParametro, ParamId As Integer) Implements IWFLModule.Initialize
        Dim Atividade = Processo.Configuration.Atividade.GetInfo(Item.AtividadeId)
        CurrentConfig = Engine.Workflow.Configuration.LorvavexFormFill.GetFormFillConfig(Atividade)
        ItemWorkflowId = Item.ItemProcesso.Item.Id
        ActivityId = Item.AtividadeId
        ProcessId = Item.Processo.Id
        StepId = Item.EtapaItem.EtapaId
        StepItemId = Item.EtapaItem.Id
        SubProcessId = Item.SubProcessId
        SubProcessId = GetFormContextSubProcessId()
        Dim FormItemId As Integer = 0
        Tools.SetContextParams(ProcessId, ItemWorkflowId, StepItemId, SubProcessId)
        ' With fill fields configured, the record is pre-filled and saved at once so the container
        ' opens the saved record. Otherwise only a record id is chosen, which is 0 for the Create
        ' selection type and for any lookup that finds nothing.
        If CurrentConfig.FillFields IsNot Nothing AndAlso CurrentConfig.FillFields.Keys.Count > 0 Then
            FormItemId = FillFormFields(CurrentConfig, Item.ItemProcesso.Item.Id, SubProcessId).Id
        Else
            FormItemId = GetFormItemId(CurrentConfig, Item.ItemProcesso.Item.Id, SubProcessId)
        End If
        ' The container always gets the latest published version of the configured alias, not a
        ' version stored with an earlier record.
        Dim pubForm = PublishedForm.GetLastPublished(CurrentConfig.FormAlias)
        FormId = pubForm.FormId
        FormVersion = pubForm.Version
        LorvavexFormContainer.FormAlias = pubForm.Apelido
        LorvavexFormContainer.FormId = pubForm.FormId
        LorvavexFormContainer.FormVersion = pubForm.Version
        LorvavexFormContainer.Enabled = True
        LorvavexFormContainer.SupportsPartialSave = CurrentConfig.AllowPartialSave
        LorvavexFormContainer.EnableCancel = False
        LorvavexFormContainer.ParentGUID = String.Empty
        LorvavexFormContainer.FormItemId = FormItemId
        ' When ShowDivs is blank, a one-element default list is passed so ListHiddenSections still
        ' receives a list. Otherwise the semicolon-separated names are used; for example
        ' "head;body" gives two entries.
        Dim sections As List(Of String) = New List(Of String) From {"xyz"}
        If Not String.IsNullOrWhiteSpace(CurrentConfig.ShowDivs) Then
            sections = CurrentConfig.ShowDivs.Split(";").ToList
        End If
        LorvavexFormContainer.HiddenSections = Engine.Configuration.FormPopupControl.ListHiddenSections(CurrentConfig.FormAlias, sections)
        ' Disabled sections are assigned only when configured, so the container keeps its own
        ' default otherwise.
        If Not String.IsNullOrWhiteSpace(CurrentConfig.DisabledDivs) Then
            LorvavexFormContainer.DisabledSections = CurrentConfig.DisabledDivs.Split(";").ToList
        End If
        ' The container is initialized only after all its properties are set. The handler is
        ' attached afterwards so a save raised by the container reaches FormControlDataSaved.
        LorvavexFormContainer.Initialize()
        InitializeTabs()
        AddHandler LorvavexFormContainer.FormDataSaved, AddressOf FormControlDataSaved
    End Sub

    ''' <summary>
    ''' Repeats the Initialize setup without any UI and always pre-fills and saves the record
    ''' through FillFormFields. It then links the record to the workflow item and writes
    ''' attachments. Any exception is logged and turned into RetornoAtividade.Erro instead of
    ''' propagating.
    ''' </summary>
    Public Function ExecMethod(ByRef ExecParams As ExecParametros) As RetornoAtividade Implements IWFLBlindExec.ExecMethod
        Try
            Dim Atividade = Processo.Configuration.Atividade.GetInfo(ExecParams.ItemInfo.AtividadeId)
            CurrentConfig = Engine.Workflow.Configuration.LorvavexFormFill.GetFormFillConfig(Atividade)
            ItemWorkflowId = ExecParams.ItemInfo.ItemProcesso.Item.Id
            ActivityId = ExecParams.ItemInfo.AtividadeId
            ' The process id comes from ItemProcesso.ProcessoId here, whereas Initialize reads it
            ' from Item.Processo.Id.
            ProcessId = ExecParams.ItemInfo.ItemProcesso.ProcessoId
            StepId = ExecParams.ItemInfo.EtapaItem.EtapaId
            StepItemId = ExecParams.ItemInfo.EtapaItem.Id
            SubProcessId = ExecParams.ItemInfo.SubProcessId
            SubProcessId = GetFormContextSubProcessId()
            Dim formData = FillFormFields(CurrentConfig, ItemWorkflowId, SubProcessId)
            Dim pubForm = PublishedForm.GetLastPublished(CurrentConfig.FormAlias)
            FormId = pubForm.FormId
            FormVersion = pubForm.Version
            FormItemWorkflow.Save(CurrentConfig.FormAlias, formData.Id, FormVersion, ItemWorkflowId, SubProcessId)
            ' isPartial is False because an unattended run is always written as a complete save.
            SaveAttachments(CurrentConfig, FormVersion, formData, False, ItemWorkflowId, SubProcessId, ProcessId, StepId)
            Return RetornoAtividade.Ok
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "LorvavexFormFill ExecMethod", ex.ToString(), Monitoring.EventCodes.LorvavexEmbedded, Nothing)
            Return RetornoAtividade.Erro
        End Try
    End Function

    ''' <summary>
    ''' Create yields 0. Previous reads the record id stored in an attachment of the current item
    ''' and subprocess. CtxVariable reads the id from the context variable named by
    ''' SelectionArgument. pItemWorkflow reads another workflow item id from that variable, then
    ''' reads that item's attachment at subprocess 0. A missing attachment value or an unmatched
    ''' selection type leaves 0, and a non-numeric attachment value makes CInt throw.
    ''' </summary>
    Private Function GetFormItemId(cfg As Structs.FormWorkflowConfig, wfItemId As Integer, sprocId As Integer) As Integer
        Dim formItemId As Integer
        Select Case (cfg.SelectionType)
            Case Structs.FormWorkflowSelectionType.Create
                formItemId = 0
            Case Structs.FormWorkflowSelectionType.Previous
                Dim aliasValue = Services.ItemWorkflow.ReadAttachmentValue(wfItemId, sprocId, Engine.Workflow.Configuration.LorvavexFormFill.GetAttAlias(cfg), Engine.Workflow.Configuration.LorvavexFormFill.GetPKAttachmentPath(cfg))
                If aliasValue IsNot Nothing Then
                    formItemId = CInt(aliasValue)
                End If
            Case Structs.FormWorkflowSelectionType.CtxVariable
                formItemId = ContextManagement.ContextManager.GetContextValue(Of Integer)(cfg.SelectionArgument, 0)
            Case Structs.FormWorkflowSelectionType.pItemWorkflow
                Dim pItemWorkflowId = Library.ContextManagement.ContextManager.GetContextValue(Of Integer)(cfg.SelectionArgument, 0)
                ' A context value of 0 means there is no other item to read, so the attachment
                ' lookup is skipped.
                If (pItemWorkflowId = 0) Then
                    formItemId = 0
                Else
                    Dim aliasValue = Services.ItemWorkflow.ReadAttachmentValue(pItemWorkflowId, 0, Engine.Workflow.Configuration.LorvavexFormFill.GetAttAlias(cfg), Engine.Workflow.Configuration.LorvavexFormFill.GetPKAttachmentPath(cfg))
                    If aliasValue IsNot Nothing Then
                        formItemId = CInt(aliasValue)
                    End If
                End If
        End Select
        Return formItemId
    End Function

    ''' <summary>
    ''' Loads the chosen record, or the one returned for id 0, and gives it a GUID when it has none.
    ''' It ensures a per-record folder exists, writes each configured field value and saves the
    ''' record once at the end. The returned object carries the saved Id that both callers use.
    ''' </summary>
    Private Function FillFormFields(cfg As Structs.FormWorkflowConfig, wfItemId As Integer, sprocId As Integer) As Interfaces.IFormsDataObject
        ' The context parameters are refreshed with the given item id so context expressions in
        ' field values resolve against that item.
        Tools.SetContextParams(ProcessId, wfItemId, StepItemId, SubProcessId)
        Dim pubForm = PublishedForm.GetLastPublished(cfg.FormAlias)
        Dim ctrlManager As Engine.FormControl.DataManager = New Engine.FormControl.DataManager(pubForm.FormId, pubForm.Version)
        Dim targetObject As Interfaces.IFormsDataObject = ctrlManager.GetInfo(GetFormItemId(cfg, wfItemId, sprocId))
        Dim ctrlConfig = Engine.Configuration.ConfigurationManager.GetFieldsConfiguration(pubForm, False)
        If String.IsNullOrWhiteSpace(targetObject.GUID) Then
            targetObject.GUID = Guid.NewGuid.ToString
        End If
        ' The folder is the form's path followed by the record GUID and a trailing slash; for
        ' example, base "/f/12/" and GUID g give "/f/12/g/". Copied files are placed in this
        ' folder.
        Dim folderPath As String = String.Format("{0}{1}/", Management.FormManagement.GetFormPath(pubForm.FormId, True), targetObject.GUID)
        Folders.Create(GetPath(folderPath), Nothing)
        For Each key In cfg.FillFields.Keys
            ' Both markers clear the field instead of storing the literal text.
            If cfg.FillFields(key) = "%%EMPTY%%" OrElse cfg.FillFields(key) = "%%NULL%%" Then
                targetObject.ObjSetValue(key, Nothing)
            Else
                Dim value As String = cfg.FillFields(key)
                ' Values containing either marker sequence are resolved as context expressions,
                ' with an empty string as the fallback.
                If value.Contains("%%") OrElse value.Contains("%#") Then
                    value = ContextManagement.ContextManager.GetContextValue(Of String)(value, "")
                End If
                targetObject.ObjSetValue(key, value)
                Dim configItem = ctrlConfig.Where(Function(f) f.Apelido.Equals(key)).Select(Function(f) f).FirstOrDefault
                If configItem IsNot Nothing AndAlso configItem.ModuleIdentifier = "DE8A3AAA-D888-4117-860A-7CDE4DF3F3E3" Then 'Pode ser um controle file!
                    Try
                        ' File-valued fields are copied into the record's own folder, so the new
                        ' record does not share the source file. A missing source or a copy
                        ' failure only raises a warning, and the field keeps the value already
                        ' written.
                        Dim sourceFile As String = GetPath(value)
                        If IO.File.Exists(sourceFile) Then
                            Dim targetFile As String = String.Format("{0}{1}", folderPath, value.Substring(value.LastIndexOf("/") + 1))
                            Dim counter = 2
                            ' Name clashes get a numbered suffix before the extension, starting at
                            ' 2: report.pdf becomes report_V2_.pdf, then report_V3_.pdf. A dot
                            ' before the last slash is ignored, so a name without an extension
                            ' just gets the suffix appended, as in report_V2_.
                            While IO.File.Exists(GetPath(targetFile))
                                targetFile = String.Format("{0}{1}", folderPath, value.Substring(value.LastIndexOf("/") + 1))
                                Dim dotIndex As Integer = targetFile.LastIndexOf(".")
                                If dotIndex <= targetFile.LastIndexOf("/") Then dotIndex = targetFile.Length
                                targetFile = String.Format("{0}_V{1}_{2}", targetFile.Substring(0, dotIndex), counter, targetFile.Substring(dotIndex))
                                counter += 1
                            End While
                            File.Copy(sourceFile, GetPath(targetFile))
                            ' The field is rewritten to the copied file's virtual path.
                            targetObject.ObjSetValue(key, targetFile)
                        Else
                            Monitoring.Events.Raise(Monitoring.EventTypes.Warning, "FormFill.FileValue", String.Format("Cannot copy the file {0} to the new form!", value), Monitoring.EventCodes.LorvavexEmbedded, Nothing)
                        End If
                    Catch ex As Exception
                        Monitoring.Events.Raise(Monitoring.EventTypes.Warning, "FormFill.FileValue", ex.ToString(), Monitoring.EventCodes.LorvavexEmbedded, Nothing)
                    End Try
                End If
            End If
        Next
        ' All field changes are persisted by this single save.
        ctrlManager.Save(targetObject)
        Return targetObject
    End Function

    ''' <summary>
    ''' Maps a virtual path to a physical one. Inside a web request Server.MapPath is used. Without
    ''' a request, paths containing /appdata/ or /wfcontent/ are rebased onto a configured folder,
    ''' trying a second setting when the first is blank. Blank input, unmatched paths and missing
    ''' settings return the input unchanged.
    ''' </summary>
    Private Function GetPath(relativePath As String) As String
        If Not String.IsNullOrWhiteSpace(relativePath) Then
            If HttpContext.Current IsNot Nothing Then
                Return HttpContext.Current.Server.MapPath(relativePath)
            Else
                'Precisamos analisar a memoria de trabalho:
                If relativePath.ToLower.Contains("/appdata/") Then
                    'path base é o diretório que deve conter o conteúdo de /AppData/
                    Dim appDataPath As String = Settings.GetSetting(Of String)("Lorvavex.AppDataPath", String.Empty)
                    If String.IsNullOrWhiteSpace(appDataPath) Then
                        'Vamos tentar outro Path se for o Configuration Tool
                        appDataPath = Settings.GetSetting(Of String)("WFTools.AppDataPath", String.Empty)
                    End If
                    'Nos fall Backs, nos usamos um link relativo do Forms
                    If Not String.IsNullOrWhiteSpace(appDataPath) Then
                        ' 9 is the length of "/appdata/", so only the part after it is kept:
                        ' "/Site/AppData/f/a.txt" with base D:\data becomes D:\data\f\a.txt. The
                        ' index is found on the lowercased copy, which has the same length, so the
                        ' match ignores case.
                        relativePath = relativePath.Substring(relativePath.ToLower().IndexOf("/appdata/") + 9)
                        If appDataPath.EndsWith("\") Then
                            Return String.Format("{0}{1}", appDataPath, relativePath.Replace("/", "\"))
                        Else
                            Return String.Format("{0}\{1}", appDataPath, relativePath.Replace("/", "\"))
                        End If
                    End If
                ElseIf relativePath.ToLower().Contains("/wfcontent/") Then
                    ' tentar obter o path do WF Content:
                    Dim wfcontentPath = Library.Settings.GetSetting(Of String)("Lorvavex.WFContentPath", String.Empty)
                    If String.IsNullOrWhiteSpace(wfcontentPath) Then
                        wfcontentPath = Library.Settings.GetSetting(Of String)("ValdaRex.WFContentPath", String.Empty)
                    End If
                    If Not String.IsNullOrWhiteSpace(wfcontentPath) Then
                        ' 11 is the length of "/wfcontent/". A separator is added only when the
                        ' base does not already end with a backslash.
                        relativePath = relativePath.Substring(relativePath.ToLower().IndexOf("/wfcontent/") + 11)
                        If Not wfcontentPath.EndsWith("\") Then
                            Return String.Format("{0}\{1}", wfcontentPath, relativePath.Replace("/", "\"))
                        Else
                            Return String.Format("{0}{1}", wfcontentPath, relativePath.Replace("/", "\"))
                        End If
                    End If
                End If
            End If
        End If
        Return relativePath
    End Function

    ''' <summary>
    ''' Runs on every request. Tabs are rebuilt from the view-state configuration once Initialize
    ''' has stored it, and the save handler is attached again because event subscriptions are not
    ''' kept across postbacks.
    ''' </summary>
    Private Sub LorvavexFormFill_Load(sender As Object, e As EventArgs) Handles Me.Load
        If CurrentConfig IsNot Nothing Then
            InitializeTabs()
        End If
        AddHandler LorvavexFormContainer.FormDataSaved, AddressOf FormControlDataSaved
    End Sub

    ''' <summary>
    ''' Shows the tab strip only when the message tab has content. Tab positions swap with
    ''' FormTabFirst, while page index 0 stays the form page and 1 the message page. For example,
    ''' FormTabFirst false with StartWithFormTab true selects tab 1 and page 0.
    ''' </summary>
    Private Sub InitializeTabs()
        If Not String.IsNullOrWhiteSpace(CurrentConfig.MessageTabContent) Then
            tsTabs.Visible = True
            Dim pFirst = 0
            Dim pSecond = 1
            If Not CurrentConfig.FormTabFirst Then
                pSecond = 0
                pFirst = 1
            End If
            tsTabs.Tabs(pFirst).Text = If(String.IsNullOrWhiteSpace(CurrentConfig.FormTabTitle), MngGlossary.GetText("form"), CurrentConfig.FormTabTitle)
            tsTabs.Tabs(pFirst).PageViewID = "pagForm"
            tsTabs.Tabs(pSecond).Text = If(String.IsNullOrWhiteSpace(CurrentConfig.MessageTabTitle), MngGlossary.GetText("message"), CurrentConfig.MessageTabTitle)
            tsTabs.Tabs(pSecond).PageViewID = "pagMessage"
            If CurrentConfig.StartWithFormTab Then
                tsTabs.SelectedIndex = pFirst
                mpPages.SelectedIndex = 0
            Else
                tsTabs.SelectedIndex = pSecond
                mpPages.SelectedIndex = 1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles the container's save. The subprocess id for attachments is resolved with the same
    ''' rules as GetFormContextSubProcessId; then the record is linked to the workflow item and
    ''' attachments are written. ReturnItem carries the outputs valued SAVE for a partial save when
    ''' partial saves are allowed, or the outputs valued OK otherwise.
    ''' </summary>
    Private Sub FormControlDataSaved(formData As Interfaces.IFormsDataObject, isPartial As Boolean)
        Try
            CurrentConfig.ActivityId = ActivityId
            Dim subprocId = SubProcessId
            If CurrentConfig.UpdateRoot Then subprocId = 0
            If subprocId > 0 Then
                Dim sp = Services.ItemProcesso.SubProcess.GetInfo(subprocId)
                Dim atv = Processo.Configuration.Atividade.GetInfo(sp.ActivityId)
                Dim subprocConfig = Processo.Configuration.SubProcess.GetInfo(sp.ActivityId)
                If String.IsNullOrWhiteSpace(subprocConfig.Attachment) AndAlso Not atv.LeConfiguracao("additeration", False) Then
                    subprocId = 0
                End If
            End If
            FormItemWorkflow.Save(CurrentConfig.FormAlias, formData.Id, FormVersion, ItemWorkflowId, SubProcessId)
            SaveAttachments(CurrentConfig, FormVersion, formData, isPartial, ItemWorkflowId, subprocId, ProcessId, StepId)
            Dim saídasAtividade As IEnumerable(Of AtividadeSaida) = Processo.Configuration.Atividade.ListSaidas(ActivityId)
            If CurrentConfig.AllowPartialSave AndAlso isPartial Then
                RaiseEvent ReturnItem(RetornoAtividade.OK, saídasAtividade.Where(Function(s) s.Valor = "SAVE").Select(Function(s) s.Id).ToList())
            Else
                RaiseEvent ReturnItem(RetornoAtividade.OK, saídasAtividade.Where(Function(s) s.Valor = "OK").Select(Function(s) s.Id).ToList())
            End If

        Catch ex As Exception
            ' Any failure is logged and reported as Erro with an empty output list.
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "LorvavexFormFill.ControlSaved", ex.ToString(), Monitoring.EventCodes.LorvavexEmbedded, Nothing)
            RaiseEvent ReturnItem(RetornoAtividade.Erro, New List(Of Integer))
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0, meaning the root item, when the configuration forces root updates. It also
    ''' returns 0 when the subprocess has no attachment path and its activity is not configured with
    ''' additeration; otherwise it keeps the current SubProcessId. It reads CurrentConfig and
    ''' SubProcessId, so both must be set first.
    ''' </summary>
    Private Function GetFormContextSubProcessId() As Integer
        Dim subprocId = SubProcessId
        If CurrentConfig.UpdateRoot Then subprocId = 0
        'Vamos validar as configurações de DocSet (Attachment path) em sub-processos verificando se são "de atualização" ou não
        If subprocId > 0 Then
            Dim sp = Services.ItemProcesso.SubProcess.GetInfo(subprocId)
            Dim atv = Processo.Configuration.Atividade.GetInfo(sp.ActivityId)
            Dim subprocConfig = Processo.Configuration.SubProcess.GetInfo(sp.ActivityId)
            If String.IsNullOrWhiteSpace(subprocConfig.Attachment) AndAlso Not atv.LeConfiguracao("additeration", False) Then
                subprocId = 0
            End If
        End If
        Return subprocId
    End Function
End Class
