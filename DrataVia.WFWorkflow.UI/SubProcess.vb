' Runs a workflow activity that starts sub processes. It reads the activity's sub process
' configuration, creates sub process records and attachments, queues the called activity for each
' sub process, and handles the run that comes back to this activity afterwards. ExecMethod picks
' one of three paths. With no loop attachment it starts a single sub process. With a loop
' attachment it starts one sub process per XML node, run one at a time (sequential) or all at once
' (parallel, optionally split into scheduled chunks). A chunk is stored as a scheduled action
' whose "þ"-separated parameter string the scheduled ExecMethod overload parses and runs on a
' background task through ExecuteParalelSub. SubProcessConfigurator carries the configuration, the
' item parameters and the sub process id set by CreateSubProcessInfo, and it needs that id before
' it builds identifiers, titles or attachments.
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Threading
Imports System.Web.HttpContext
Imports System.Web
Imports System.Text
Imports System.Web.UI.WebControls
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.Library.Objects
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Services.Processo
Imports DrataVia.WFWorkflow.Services.UI
Imports System.Xml
Imports DrataVia.Monitoring
Imports DrataVia.WFWorkflow.Objects.Execucao
'Imports DrataVia.WFWorkflow.Objects.Interfaces.IWFLModule (an interface cannot be imported)
Imports System.Threading.Tasks

''' <summary>
''' Workflow module for the sub process activity; it declares no fields of its own, so each call
''' works only from its arguments and the stored configuration.
''' </summary>
<Serializable()> _
Public Class SubProcess
    Inherits LorvavexComponentFactory
    Implements Objects.Interfaces.IWFLModule, IWFLBlindExec, IWFLDocumentation, IWFLDueExec

    ''' <summary>
    ''' Where an entry of the ";"-separated parameters ends: at a ";" followed by the next "nameþ" or
    ''' by the end, so a ";" typed in a value, such as the title "A; B", stays in it.
    ''' </summary>
    Friend Const ParameterEntryEnd As String = ";(?=[^;þ]*þ|$)"


#Region "Attributes"


#End Region

#Region "Constructors"

#End Region

#Region "Properties"

    ''' <summary>
    ''' Reported as not interactive; the activity's work is done by ExecMethod without user input.
    ''' </summary>
    Public ReadOnly Property IsInteractive As Boolean Implements IWFLModule.IsInteractive
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property ModuleGuid As String Implements IWFLModule.ModuleGuid
        Get
            Return "1D6755CE-6FDB-423F-9DB4-897662DA1BD5"
        End Get
    End Property


#End Region

#Region "Methods"
    ''' <summary>
    ''' Always reports success without doing anything; the real work of this activity is in
    ''' ExecMethod.
    ''' </summary>
    Public Function BlindExecute(AtividadeId As Integer) As Boolean Implements IWFLBlindExec.BlindExecute
        BlindExecute = True
    End Function

    ''' <summary>
    ''' Removes the stored configuration of the activity; any exception is swallowed and reported
    ''' only as False.
    ''' </summary>
    Public Function DeleteItem(ByVal AtividadeId As Integer) As Boolean Implements IWFLModule.DeleteItem

        Try
            Services.Processo.Configuration.SubProcess.Delete(AtividadeId)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Serializes the stored configuration to a string, the form GravaConfig reads back with
    ''' GetObjectFromString.
    ''' </summary>
    Public Function RecuperaConfig(ByVal AtividadeId As Integer) As String Implements IWFLModule.RecuperaConfig
        Return Library.Objects.ConvertObjectToString(Services.Processo.Configuration.SubProcess.GetInfo(AtividadeId))
    End Function
    Public Function RelatedItems(ByVal atividadeId As Integer) As System.Collections.Generic.IEnumerable(Of DrataVia.WFWorkflow.Objects.RelatedItemsInfo) Implements IWFLModule.RelatedItems
        Return Nothing
    End Function

    ''' <summary>
    ''' Stores a configuration given as a serialized string, as during a process import, remapping
    ''' the ids inside it through importIdentifier before saving. If deserialization gives Nothing,
    ''' nothing is saved.
    ''' </summary>
    Public Sub GravaConfig(ByVal importIdentifier As String, ByVal processoId As Integer, ByVal atividadeId As Integer, ByVal configuracao As String, ByVal updateValue As Boolean) Implements IWFLModule.GravaConfig
        Dim ConfigSubProcess As Objects.SubProcess = Library.Objects.GetObjectFromString(GetType(Objects.SubProcess), configuracao)
        If Not ConfigSubProcess Is Nothing Then
            ConfigSubProcess.AtividadeId = atividadeId
            ConfigSubProcess.ProcessoId = processoId

            'Mapeamento de Campos
            ConfigSubProcess.Titulo = Services.Processo.Import.ReplaceActivityIds(importIdentifier, ConfigSubProcess.Titulo)
            ' Activity ids referenced in the parameter placeholders are rewritten to the imported
            ' process's ids, as the title is on the line above.
            ConfigSubProcess.Parameters = Services.Processo.Import.ReplaceActivityIds(importIdentifier, ConfigSubProcess.Parameters)
            If Not String.IsNullOrWhiteSpace(ConfigSubProcess.Attachment) Then
                ' Only a loop configuration has the table id in its parameters remapped and its
                ' attachment name mapped.
                ConfigSubProcess.Parameters = ReplaceFormId(importIdentifier, ConfigSubProcess.Parameters)
                Dim newAttNameId As String = Services.Processo.Import.GetMappedValue(importIdentifier, Constantes.Importacao.TipoMapeamento.Anexo, ConfigSubProcess.Attachment)
                ' Keeps the old attachment name when the import has no mapping for it; e.g.
                ' "ORDERS" mapped to an empty result stays "ORDERS", while a mapping to "ORDERS2"
                ' stores "ORDERS2".
                ConfigSubProcess.Attachment = IIf(String.IsNullOrWhiteSpace(newAttNameId) AndAlso Not String.IsNullOrWhiteSpace(ConfigSubProcess.Attachment), ConfigSubProcess.Attachment, newAttNameId).ToString
            End If
            ' The called activity id is looked up in the import mapping and converted to the
            ' Integer property.
            ConfigSubProcess.CallAtividade = Services.Processo.Import.GetMappedValue(importIdentifier, Constantes.Importacao.TipoMapeamento.Anexo, ConfigSubProcess.CallAtividade)
            ' An update happens only when it is asked for and a configuration already exists for
            ' the activity; otherwise a new one is created, so a missing row is never updated.
            If updateValue AndAlso Not Services.Processo.Configuration.SubProcess.GetInfo(atividadeId) Is Nothing Then
                Services.Processo.Configuration.SubProcess.Update(ConfigSubProcess)
            Else
                Services.Processo.Configuration.SubProcess.Create(ConfigSubProcess)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Takes the first %%[ … %% token in conteudo, reads the id between its first pair of
    ''' underscores, and replaces every "_id_" in conteudo with the mapped id, e.g. "_15_" becomes
    ''' "_40_" when 15 maps to 40; without a mapping the text is returned unchanged.
    ''' </summary>
    Private Function ReplaceFormId(ByVal importIdentifier As String, ByVal conteudo As String) As String
        Dim xmlData As String = Library.Text.GetEnclosedContent(conteudo, "%%[", "%%", 0, True)
        Dim tableName As String = Library.Text.GetEnclosedContent(xmlData, "%%[", "]", 0, False)
        Dim TableId As String = Library.Text.GetEnclosedContent(xmlData, "_", "_", 0, False)
        Dim TabImportId As String = Services.Processo.Import.GetMappedValue(importIdentifier, Constantes.Importacao.TipoMapeamento.Anexo, TableId)
        If Not String.IsNullOrWhiteSpace(TabImportId) Then
            Return conteudo.Replace(String.Format("_{0}_", TableId), String.Format("_{0}_", TabImportId))
        End If
        Return conteudo
    End Function


    Public Event ReturnItem As IWFLModule.ReturnItemEventHandler Implements IWFLModule.ReturnItem


    ''' <summary>
    ''' No setup is needed here; each execution reads its configuration by activity id.
    ''' </summary>
    Public Sub Initialize(ByVal Item As ItemParametro, ByVal ParamId As Integer) Implements IWFLModule.Initialize

    End Sub

    ''' <summary>
    ''' Builds the documentation text from the glossary entry "execsubp" and the configured title; a
    ''' configuration must exist for itemId, because the result of GetInfo is used without a check.
    ''' </summary>
    Public Function GetDescription(ByVal itemId As Integer) As String Implements IWFLDocumentation.GetDescription
        Dim SubProcess = WFWorkflow.Services.Processo.Configuration.SubProcess.GetInfo(itemId)
        Return String.Format(MngGlossary.GetText("execsubp"), SubProcess.Titulo)
    End Function

    Public Function GetExternalDependencies(ByVal itemId As Integer) As List(Of String) Implements IWFLDocumentation.GetExternalDependencies
        Return Nothing
    End Function

    Public Function GetComments(ByVal itemId As Integer) As String Implements IWFLDocumentation.GetComments
        Return Nothing
    End Function

    Public Function GetInternalDependencies(ByVal itemId As Integer) As List(Of String) Implements IWFLDocumentation.GetInternalDependencies
        Return Nothing
    End Function
#End Region
#Region "Workflow"
    ''' <summary>
    ''' Entry point for each run of the activity. A missing configuration or a zero called activity
    ''' raises an error event and stops the item (Parar). Otherwise the presence of a loop
    ''' attachment and the Parallel flag pick the path. Any exception is logged and also stops the
    ''' item.
    ''' </summary>
    Public Function ExecMethod(ByRef execParams As ExecParametros) As RetornoAtividade Implements IWFLBlindExec.ExecMethod
        Try
            Dim SubProcessConfig = DrataVia.WFWorkflow.Services.Processo.Configuration.SubProcess.GetInfo(execParams.ItemInfo.AtividadeId)
            If SubProcessConfig Is Nothing OrElse SubProcessConfig.CallAtividade = 0 Then
                Monitoring.Events.Raise(Monitoring.EventTypes.ErrorEvent, "SubProcess", String.Format("Item configuration not found for {0}", execParams.ItemInfo.AtividadeId), Monitoring.EventCodes.SubProcessingComponent, Nothing)
                Return Constantes.RetornoAtividade.Parar

            End If
            ' The configurator starts with SubProcessId 0, so each path must create a sub process
            ' record before asking it for identifiers, titles or attachments.
            Dim execConfig As SubProcessConfigurator = New SubProcessConfigurator(SubProcessConfig, execParams.ItemInfo, execParams.UserId)


            If Not String.IsNullOrWhiteSpace(SubProcessConfig.Attachment) Then
                If SubProcessConfig.Parallel Then
                    Return TrataExecucaoParalela(execParams, execConfig)
                Else
                    Return TrataExecucaoSequencial(execParams, execConfig)
                End If
            End If

            Return TrataExecucaoSimples(execParams, execConfig)
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.ErrorEvent, "SubProcess", ex.ToString, Monitoring.EventCodes.SubProcessingComponent, Nothing)
            Return Constantes.RetornoAtividade.Parar
        End Try
    End Function

    ''' <summary>
    ''' A deadline that runs this activity starts it as a planned chunk does (ScheduleNextChunk):
    ''' "activityþstepþstartþstep itemþsub process" of the step item the deadline belongs to.
    ''' </summary>
    Public Function PrepareExec(ByRef itemParams As ItemParametro) As String Implements IWFLDueExec.PrepareExec
        Return String.Join("þ", itemParams.AtividadeId, itemParams.EtapaItem.EtapaId, itemParams.EtapaItem.SubProcessStart, itemParams.EtapaItem.Id, itemParams.EtapaItem.SubProcessId)
    End Function

    ''' <summary>
    ''' Runs a scheduled chunk or deadline. executeParams holds "activityþstepþstartþstep itemþsub
    ''' process". The first two fields are required and the others default to 0 when missing, e.g.
    ''' "7þ3" gives start 0, step item 0 and sub process 0. A missing required field or a
    ''' non-numeric field throws, and the exception is only logged.
    ''' </summary>
    Public Sub ExecMethod(atividadeId As Integer, etapaItemId As Integer, itemProcessoId As Integer, userId As Integer, executeParams As String) Implements IWFLDueExec.ExecMethod
        Try
            Dim [paramArray]() As String = executeParams.Split("þ"c)
            Dim actId As Integer = [paramArray](0)
            Dim stageId As Integer = [paramArray](1)
            Dim startItem As Integer = 0
            If UBound([paramArray]) > 1 Then
                startItem = [paramArray](2)
            End If
            Dim etStageId As Integer = 0
            If UBound([paramArray]) > 2 Then
                etStageId = [paramArray](3)
            End If
            Dim SubProcessId As Integer = 0
            If UBound([paramArray]) > 3 Then
                SubProcessId = [paramArray](4)
            End If
            ' The string must belong to the activity the scheduler is running; on a mismatch the
            ' exception is logged and nothing runs.
            If actId <> atividadeId Then
                Throw New Exception(String.Format("Activity ID mismatch between scheduler id [{0}] and execution id [{1}] !", atividadeId, actId))
            End If
            Dim itemProcess As Objects.Interfaces.IWItemProcesso = Services.ItemProcesso.GetInfo(itemProcessoId)
            ' The workflow runs on a long-running background task and this method returns at once;
            ' failures on that task are logged inside ExecuteParalelSub, not here.
            Task.Factory.StartNew(Sub()
                                      Me.ExecuteParalelSub(userId, itemProcess, stageId, startItem, etStageId, SubProcessId, atividadeId)
                                  End Sub, System.Threading.Tasks.TaskCreationOptions.LongRunning)
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.ErrorEvent, "SubProcess", ex.ToString, Monitoring.EventCodes.SubProcessingComponent, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Creates a new step item carrying the sub process context and the start index, then runs the
    ''' workflow from this activity as the scheduler user. The start index stored in the new step
    ''' item is what TrataExecucaoParalela reads as SubProcessStart on the next run.
    ''' </summary>
    Public Sub ExecuteParalelSub(ByVal userId As Integer, ByVal itemProcesso As IWItemProcesso, ByVal etapaId As Integer, ByVal startItem As Integer, ByVal etapaItemId As Integer, ByVal subprocessId As Integer, ByVal atividadeId As Integer)
        Try
            Dim WFMngr As Services.Manager = New Services.Manager(userId, Constantes.InterfaceType.Scheduler)
            Dim CurrItem As EtapaItem = New EtapaItem()
            With CurrItem
                .Id = etapaItemId
                .EtapaId = etapaId
                .ItemProcessoId = itemProcesso.Id
                .ListaEdicao = String.Empty
                .Users = New List(Of EtapaItemEditors)
                .UsuCriador = -1
                .UsuVinculado = -1
                .SubProcessId = subprocessId
                .SubProcessStart = startItem
            End With
            Services.ItemProcesso.EtapaItem.Create(CurrItem)

            'Set the created item and start home
            WFMngr.AddExecActivity(itemProcesso, CurrItem, atividadeId)
            ' A missing current item, or one whose item id is 0, means the execution was not set
            ' up; the exception is caught below and logged.
            If WFMngr.CurrentItem Is Nothing OrElse WFMngr.CurrentItem.ExecParams.ItemInfo.ItemProcesso.Item.Id = 0 Then Throw New Exception("ITEM CANNOT BE CREATED")
            WFMngr.ExecWorkflow()
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.ErrorEvent, "Threaded Paralel Exec", ex.ToString, Monitoring.EventCodes.SubProcessingComponent, Nothing)
        End Try

    End Sub

#Region "Trata Execucoes"

    ''' <summary>
    ''' Single sub process. On the first visit it creates one sub process record, its parameter
    ''' attachment and a pending call, then waits (Aguarde_Encerramento). On a run back inside that
    ''' sub process, it either leaves the context and continues (Proxima) or, with "additeration"
    ''' set, applies the parallel return rules.
    ''' </summary>
    Private Function TrataExecucaoSimples(ByRef execParams As ExecParametros, ByVal execConfig As SubProcessConfigurator) As Constantes.RetornoAtividade
        'Create or destroy subProcess Context
        Dim itAddIteration As Boolean = False

        itAddIteration = Services.Processo.Configuration.Atividade.GetInfo(execParams.ItemInfo.AtividadeId).LeConfiguracao("additeration", False)

        If IsExecReturn(execParams, execConfig.SubProcessConfig) Then
            If itAddIteration Then
                Return TrataRetornoParalelo(execParams, execConfig)
            Else
                RemoveSubProcessContext(execParams)
                Return Constantes.RetornoAtividade.Proxima
            End If
        End If
        ' Must come first: it creates the record and sets execConfig.SubProcessId, without which
        ' the identifier, title and attachment calls throw.
        Dim spInfo = CreateSubProcessInfo(execParams.ItemInfo, execConfig, itAddIteration)
        spInfo.Identifier = execConfig.GetSubProcessIdentifier
        spInfo.Title = execConfig.GetSubProcessTitle

        'Create attachment
        Services.ItemProcesso.SubProcess.Update(spInfo)
        ' The step item id is passed as the loop counter here, so %%COUNTER%% in the parameters
        ' gives that id plus one, e.g. step item 120 gives "121".
        Dim anexo = execConfig.GetItemAttachment(execParams.ItemInfo.EtapaItem.EtapaId, Nothing, execParams.ItemInfo.EtapaItem.Id)
        ' A result below 1 counts as failure; the exception reaches ExecMethod, which logs it and
        ' stops the item.
        If Services.ItemWorkflow.Anexo.Create(anexo, False) < 1 Then
            Throw New Exception("Item attachment could not be created!")
        End If

        'Call Activity
        CreatePendingActivity(execParams, execConfig.SubProcessConfig.CallAtividade, spInfo.Id)
        Return Constantes.RetornoAtividade.Aguarde_Encerramento
    End Function


    ''' <summary>
    ''' One sub process per loop node, run one at a time. The first visit creates the records and
    ''' attachments for every node and calls only the lowest id. Each return deletes the finished
    ''' node's partial attachment and asks for the next sub process id; a 0 leaves the context and
    ''' continues.
    ''' </summary>
    Private Function TrataExecucaoSequencial(ByRef execParams As ExecParametros, ByVal execConfig As SubProcessConfigurator) As Constantes.RetornoAtividade
        'Create or destroy subProcess Context

        Dim newsubid As Integer = 0
        If Not IsExecReturn(execParams, execConfig.SubProcessConfig) Then
            newsubid = CreateAttachments(execParams, execConfig).FirstOrDefault
        Else
            'Delete partial Attachment
            DeletePartialAtt(execConfig, execParams.ItemInfo)
            ' Asks for the next sub process of this activity, given the one just finished.
            newsubid = Services.ItemProcesso.SubProcess.GetNextSubProcessId(execParams.ItemInfo.ItemProcesso.Id, execConfig.SubProcessConfig.AtividadeId, execParams.ItemInfo.EtapaItem.SubProcessId)

        End If

        If newsubid = 0 Then
            RemoveSubProcessContext(execParams)
            Return Constantes.RetornoAtividade.Proxima
        Else
            'Call Activity
            CreatePendingActivity(execParams, execConfig.SubProcessConfig.CallAtividade, newsubid)
            Return Constantes.RetornoAtividade.Aguarde_Encerramento
        End If

    End Function

    ''' <summary>
    ''' One sub process per loop node, all called at once. With the setting
    ''' "WFWorkflow.SubProcessCount" above 0, only that many nodes are created now, and the rest is
    ''' left to a scheduled chunk.
    ''' </summary>
    Private Function TrataExecucaoParalela(ByRef execParams As ExecParametros, ByVal execConfig As SubProcessConfigurator) As Constantes.RetornoAtividade
        'Create or destroy subProcess Context
        If IsExecReturn(execParams, execConfig.SubProcessConfig) Then
            Return TrataRetornoParalelo(execParams, execConfig)
        End If

        'Create Parallel Execution
        Dim ChunkSize As Integer = Library.Settings.GetSetting("WFWorkflow.SubProcessCount", 0)
        Dim newSubIDs As IEnumerable(Of Integer)
        If ChunkSize > 0 Then
            Dim attCount As Integer = GetAttachmentsCount(execParams, execConfig)
            ' Example with chunk size 10 and 25 nodes: start 1 creates nodes 1–10 and schedules
            ' start 11. Start 11 creates 11–20 and schedules 21. At start 21, 10 > 25 − 21, so the
            ' size drops to 0 and nodes 21–25 are created with no further schedule.
            If ChunkSize > attCount - execParams.ItemInfo.EtapaItem.SubProcessStart Then ChunkSize = 0

        End If
        If ChunkSize = 0 Then
            newSubIDs = CreateAttachments(execParams, execConfig, execParams.ItemInfo.EtapaItem.SubProcessStart)
        Else

            ' The range is 1-based and inclusive: start 11 with size 10 ends at node 20.
            newSubIDs = CreateAttachments(execParams, execConfig, execParams.ItemInfo.EtapaItem.SubProcessStart, execParams.ItemInfo.EtapaItem.SubProcessStart + ChunkSize - 1)
            ' Passes the current start; ScheduleNextChunk adds the chunk size itself.
            ScheduleNextChunk(execParams, execParams.ItemInfo.EtapaItem.SubProcessStart)

        End If

        'Call Activity
        For Each subid As Integer In newSubIDs
            CreatePendingActivity(execParams, execConfig.SubProcessConfig.CallAtividade, subid)
        Next


        Return Constantes.RetornoAtividade.Aguarde_Encerramento

    End Function

#End Region

#Region "Utils"
    ''' <summary>
    ''' Handles the return of one loop branch, or of an additeration single run. It deletes the
    ''' branch's attachment while the step item still points at its sub process, and only then
    ''' leaves the context. The item continues only when nothing else is outstanding; otherwise this
    ''' step item ends (Encerra).
    ''' </summary>
    Private Function TrataRetornoParalelo(ByRef execParams As ExecParametros, ByVal execConfig As SubProcessConfigurator) As Constantes.RetornoAtividade
        ' Saved before RemoveSubProcessContext resets the step item's sub process id.
        Dim currSPId As Integer = execParams.ItemInfo.EtapaItem.SubProcessId
        DeletePartialAtt(execConfig, execParams.ItemInfo)
        RemoveSubProcessContext(execParams)
        ' Pending events end this step item without marking it for deletion.
        If Services.ItemProcesso.HasPendingEvents(execParams.ItemInfo.ItemProcesso.Id, execParams.ItemInfo.EtapaItem.Id, currSPId) Then Return Constantes.RetornoAtividade.Encerra

        ' If any step item of the item process is still in a sibling or child sub process, this
        ' step item ends and is marked for deletion.
        Dim subprocessList = Services.ItemProcesso.SubProcess.GetSiblingsAndChildren(currSPId)
        If WFWorkflow.Services.ItemProcesso.EtapaItem.List( _
                execParams.ItemInfo.ItemProcesso.Id, -1, False, 0, Nothing).Where(Function(e) subprocessList.Contains(e.SubProcessId)).Select(Function(e) e).Any Then
            execParams.DeleteEtapaItemId = execParams.ItemInfo.EtapaItem.Id
            Return Constantes.RetornoAtividade.Encerra
        Else
            ' A pending sub process of this activity likewise ends this step item and marks it for
            ' deletion.
            If Services.ItemProcesso.HasPendingSubProcess(execParams.ItemInfo.ItemProcesso.Id, execParams.ItemInfo.AtividadeId) Then
                execParams.DeleteEtapaItemId = execParams.ItemInfo.EtapaItem.Id
                Return Constantes.RetornoAtividade.Encerra
            Else
                ' No sibling, child or pending sub process is left, so the item moves on from this
                ' activity.
                Return Constantes.RetornoAtividade.Proxima
            End If

        End If
    End Function
    ''' <summary>
    ''' Writes a scheduled action that resumes the parallel loop at the next chunk; the scheduled
    ''' ExecMethod overload parses its parameter string.
    ''' </summary>
    Private Sub ScheduleNextChunk(ByRef execParams As ExecParametros, Optional ByVal startItem As Integer = 0)
        Dim chunkExecParams = New StringBuilder()
        ' The scheduler takes the first field as the activity id and hands the rest to ExecMethod,
        ' which reads the activity id again.
        chunkExecParams.AppendFormat("{0}þ", execParams.ItemInfo.AtividadeId)
        chunkExecParams.AppendFormat("{0}þ", execParams.ItemInfo.AtividadeId)
        chunkExecParams.AppendFormat("{0}þ", execParams.ItemInfo.EtapaItem.EtapaId)
        ' The next start is the current start plus the chunk size read again from the setting,
        ' e.g. 11 + 10 gives 21.
        chunkExecParams.AppendFormat("{0}þ", startItem + Library.Settings.GetSetting("WFWorkflow.SubProcessCount", 0))
        chunkExecParams.AppendFormat("{0}þ", execParams.ItemInfo.EtapaItem.Id)
        chunkExecParams.AppendFormat("{0}", execParams.ItemInfo.EtapaItem.SubProcessId)

        ' When startItem is 0 the action runs three minutes from now; otherwise it runs
        ' immediately.
        Services.ItemProcesso.AcaoItem.Create(New AcaoItem() With {.EtapaId = execParams.ItemInfo.EtapaItem.EtapaId,
                                                          .EtapaItemId = 0,
                                                          .Execucao = If(startItem = 0, Now.AddMinutes(3), Now),
                                                          .ItemProcessoId = execParams.ItemInfo.ItemProcesso.Id,
                                                          .Loop = False,
                                                          .Nome = String.Format("SUBPROCESS_ASYNC_{0}", execParams.ItemInfo.AtividadeId),
                                                          .Parametro = chunkExecParams.ToString,
                                                          .PrazoId = 0,
                                                          .PrazoProcesso = False,
                                                          .Tipo = Constantes.TipoAcao.SubProcess
                                                          })

    End Sub
    ''' <summary>
    ''' True only when the step item is inside a sub process whose record exists and was created by
    ''' this same activity, so this run follows one that this activity started. A step item outside
    ''' any sub process (id 0) always counts as a first visit.
    ''' </summary>
    Private Function IsExecReturn(ByRef execParams As ExecParametros, ByVal execConfig As Objects.SubProcess) As Boolean
        If execParams.ItemInfo.EtapaItem.SubProcessId = 0 Then Return False
        Dim currSP = Services.ItemProcesso.SubProcess.GetInfo(execParams.ItemInfo.EtapaItem.SubProcessId)
        If currSP Is Nothing Then
            Return False
        Else
            Return execParams.ItemInfo.AtividadeId = currSP.ActivityId
        End If
    End Function

    ''' <summary>
    ''' Leaves the current sub process: the step item falls back to the parent sub process, or to 0
    ''' at the top level, and is saved. E.g. sub process 12 with parent 5 leaves the step item in 5,
    ''' and with parent 0 it goes to 0.
    ''' </summary>
    Private Sub RemoveSubProcessContext(ByRef execParams As ExecParametros)
        Dim currSP = Services.ItemProcesso.SubProcess.GetInfo(execParams.ItemInfo.EtapaItem.SubProcessId)
        execParams.ItemInfo.EtapaItem.SubProcessId = 0
        execParams.ItemInfo.SubProcessInfo = Nothing
        If Not currSP Is Nothing AndAlso currSP.ParentSubprocessId > 0 Then
            execParams.ItemInfo.EtapaItem.SubProcessId = currSP.ParentSubprocessId
        End If
        Services.ItemProcesso.EtapaItem.Update(execParams.ItemInfo.EtapaItem)
    End Sub

    ''' <summary>
    ''' Creates a sub process record as a child of the step item's current sub process. Its scope is
    ''' taken from the node that owns the called activity, when both can be found. The new id is
    ''' stored in execConfig.SubProcessId, and the configurator's later calls use that shared id, so
    ''' in a loop each iteration's calls must follow its own CreateSubProcessInfo.
    ''' </summary>
    Private Function CreateSubProcessInfo(ByVal itemParams As ItemParametro, ByRef execConfig As SubProcessConfigurator, Optional ByVal isLoopItem As Boolean = False) As ItemSubprocess
        Dim newSubProcess As IWSubprocess = New ItemSubprocess()
        With newSubProcess
            .ActivityId = itemParams.AtividadeId
            .ParentSubprocessId = itemParams.EtapaItem.SubProcessId
            .IsLoopItem = isLoopItem
            .ItemProcessId = itemParams.ItemProcesso.Id
            Dim actInfo = Services.Processo.Configuration.Atividade.GetInfo(execConfig.SubProcessConfig.CallAtividade)
            If Not actInfo Is Nothing Then
                Dim partInfo = Services.Processo.Configuration.Node.GetInfo(actInfo.PartId)
                If Not partInfo Is Nothing Then
                    .Scope = partInfo.Scope
                End If
            End If
        End With
        execConfig.SubProcessId = Services.ItemProcesso.SubProcess.Create(newSubProcess)
        Return newSubProcess
    End Function

    ''' <summary>
    ''' Adds the called activity, with the sub process it runs in, to execParams.Atividades; nothing
    ''' is executed here.
    ''' </summary>
    Private Sub CreatePendingActivity(ByRef execParams As ExecParametros, ByVal activityId As Integer, ByVal subProcessId As Integer)
        execParams.Atividades.Add(New ExecParametros.ExecAtividade() With {.Id = activityId,
                                                                           .SubProcessId = subProcessId,
                                                                           .Tipo = Constantes.ComponenteProcesso.Subprocess})


    End Sub
    ''' <summary>
    ''' Counts the loop nodes the same way CreateAttachments finds them, so chunk limits match the
    ''' items that get created.
    ''' </summary>
    Private Function GetAttachmentsCount(ByVal execParams As ExecParametros, ByVal execConfig As SubProcessConfigurator) As Integer

        Return GetLoopNodes(execParams.ItemInfo.ItemProcesso.Id,
                          execParams.ItemInfo.EtapaItem.SubProcessId,
                          execParams.ItemInfo.AtividadeId,
                          execConfig.SubProcessConfig.Attachment).Count

    End Function
    ''' <summary>
    ''' For each loop node in the 1-based inclusive range, creates a sub process record and two
    ''' attachments: the parameter attachment from the configurator and a copy of the base
    ''' attachment cut down to that node. EndIndex 0, or an end past the last node, means all
    ''' remaining nodes. Records and attachments are saved in batches after the loop, and the ids
    ''' come back sorted ascending.
    ''' </summary>
    Private Function CreateAttachments(ByRef execParams As ExecParametros, ByVal execConfig As SubProcessConfigurator, Optional ByVal startIndex As Integer = 1, Optional ByVal EndIndex As Integer = 0) As IEnumerable(Of Integer)
        'Get object Identifiers
        Dim BaseItemProcessID As Integer = execParams.ItemInfo.ItemProcesso.Id
        Dim BaseSubProcessId As Integer = execParams.ItemInfo.EtapaItem.SubProcessId
        Dim baseAttName As String = execConfig.SubProcessConfig.Attachment
        Dim BaseActId As Integer = execParams.ItemInfo.AtividadeId
        'Identify the root element
        Dim allAttts As XElement() = GetLoopNodes(BaseItemProcessID, BaseSubProcessId, BaseActId, baseAttName)

        'Get base attachment name
        If baseAttName.Contains("/") Then
            ' The base attachment name is the part of the path before the first "/", e.g.
            ' "ORDERS/ITEMS/LINE" gives "ORDERS".
            baseAttName = baseAttName.Substring(0, baseAttName.IndexOf("/"))
        End If
        'Get baseAttachment information
        Dim baseAttachment As WFWorkflow.Objects.Interfaces.IWAnexo = Services.ItemWorkflow.Anexo.GetInfo(BaseItemProcessID, baseAttName, BaseSubProcessId, True)

        Dim attsSourceIDs As List(Of String) = New List(Of String)()
        Dim createdAtts As List(Of AnexoItem) = New List(Of AnexoItem)
        Dim createdSps As List(Of ItemSubprocess) = New List(Of ItemSubprocess)()
        'Create Attachment and Subprocess Info
        If EndIndex = 0 OrElse EndIndex > allAttts.Count Then
            EndIndex = allAttts.Count
        End If

        ' Pending sub processes of this activity are cleared only when starting from the first
        ' node, and not when "additemstoloop" is set, so later chunks keep the records created
        ' before them.
        If startIndex = 1 AndAlso Not Services.Processo.Configuration.Atividade.GetInfo(BaseActId).LeConfiguracao("additemstoloop", False) Then
            Services.ItemProcesso.SubProcess.ClearPending(BaseActId, BaseSubProcessId, execParams.ItemInfo.ItemProcesso.Id)

        End If
        ' idx is zero-based and is passed as the loop counter, so %%COUNTER%% shows idx + 1, while
        ' the description below shows idx itself, e.g. "[0]" for the first node.
        For idx = startIndex - 1 To EndIndex - 1
            ' Sets execConfig.SubProcessId to this node's record before the configurator builds
            ' its attachment, identifier and title.
            Dim newSp As ItemSubprocess = CreateSubProcessInfo(execParams.ItemInfo, execConfig, True)
            createdAtts.Add(execConfig.GetItemAttachment(execParams.ItemInfo.StepId, allAttts(idx), idx))

            Dim newAttInfo As New AnexoItem()
            With newAttInfo
                .AliasAtiv = baseAttachment.AliasAtiv
                .AtividadeId = baseAttachment.AtividadeId
                .Ativo = True
                ' Copies the base attachment's content with the repeated list reduced to this node
                ' only.
                .Content = GetAttXMLDocument(baseAttachment.Content, execConfig.SubProcessConfig.Attachment, allAttts(idx))
                .Descricao = String.Format("{0} [{1}]", execConfig.SubProcessConfig.Titulo, idx)
                .SubProcessId = newSp.Id
                .Inclusao = Now
                .Item = execParams.ItemInfo.ItemProcesso.Item
                .ListaAcesso = baseAttachment.ListaAcesso
                .Modulo = baseAttachment.Modulo
                .Nome = baseAttachment.Nome
                .NomeArquivo = baseAttachment.NomeArquivo
                .ProcessoId = baseAttachment.ProcessoId
                .TipoAnexo = baseAttachment.TipoAnexo
                .UserId = baseAttachment.UserId
            End With
            newSp.Identifier = execConfig.GetSubProcessIdentifier(allAttts(idx), idx)
            newSp.Title = execConfig.GetSubProcessTitle(allAttts(idx), idx)
            createdSps.Add(newSp)
            createdAtts.Add(newAttInfo)

        Next

        Services.ItemWorkflow.Anexo.BatchCreate(createdAtts)
        Services.ItemProcesso.SubProcess.BatchUpdate(createdSps)
        ' Sorted so the sequential path takes the lowest id first.
        Return createdSps.Select(Function(s) s.Id).ToArray().OrderBy(Function(i) i).ToArray()

    End Function
    ''' <summary>
    ''' Rebuilds the base attachment's XML for one node. With a path, its first segment (the
    ''' attachment name) is replaced by "item", and GetChildNode keeps everything except the
    ''' repeated list. Without a path, the result is the root with only the node as its child.
    ''' </summary>
    Private Function GetAttXMLDocument(ByVal baseContent As String, ByVal attPath As String, ByVal attNode As XElement) As String
        Dim xmlItem As XElement = XElement.Parse(baseContent)
        If attPath.Contains("/") Then
            Dim xArray As String() = attPath.Split("/")
            xArray = xArray.Where(Function(p) Not String.IsNullOrWhiteSpace(p)).Select(Function(p) p).ToArray
            xArray(0) = "item"
            If Not xmlItem Is Nothing Then
                Return GetChildNode(xmlItem, xArray, attNode).ToString
            End If
        End If
        Return New XElement(xmlItem.Name, attNode).ToString
    End Function
    ''' <summary>
    ''' Copies baseNode's name and children, descending along paths with names compared
    ''' case-insensitively; at the last segment the element keeps only attNode. Attributes of
    ''' rebuilt elements are not copied. E.g.
    ''' &lt;R&gt;&lt;item&gt;&lt;ITEMS&gt;&lt;LINE/&gt;&lt;LINE/&gt;&lt;/ITEMS&gt;&lt;H/&gt;&lt;/item&gt;&lt;/R&gt;
    ''' with paths item/ITEMS/LINE gives the same tree, with ITEMS holding just attNode and H kept.
    ''' </summary>
    Private Function GetChildNode(ByVal baseNode As XElement, ByVal paths As String(), ByVal attNode As XElement) As XElement
        Dim newNode As XElement = New XElement(baseNode.Name)
        If paths.Length = 1 Then
            newNode.Add(attNode)
        Else
            For Each node In baseNode.Elements
                If node.Name.LocalName.ToLower = paths(0).ToLower Then
                    paths = paths.Skip(1).ToArray
                    newNode.Add(GetChildNode(node, paths, attNode))
                Else
                    newNode.Add(node)
                End If
            Next
        End If
        Return newNode

    End Function
    ''' <summary>
    ''' Finds the repeated elements of a loop path in the attachment visible to the given sub
    ''' process. For "ORDERS/ITEMS/LINE" it steps from the root into "item" and then "ITEMS"
    ''' (case-insensitively), and returns the children named "LINE". Without a path it returns all
    ''' children of the root. A missing attachment throws.
    ''' </summary>
    Private Function GetLoopNodes(ByVal itemProcessId As Integer, ByVal subProcessId As Integer, ByVal activityId As Integer, ByVal attPath As String) As XElement()
        Dim attName As String = attPath
        If attName.Contains("/") Then
            attName = attName.Substring(0, attName.IndexOf("/"))
        End If
        Dim attInfo As IWAnexo = Services.ItemWorkflow.Anexo.GetInfo(itemProcessId, attName, subProcessId, True)
        If attInfo Is Nothing Then Throw New Exception(String.Format("Attachment not found to run activity {0} loop [{1}]", activityId, attPath))
        Dim xmlItem As XElement = XElement.Parse(attInfo.Content)
        If attPath.Contains("/") Then
            Dim xArray As String() = attPath.Split("/")
            xArray = xArray.Where(Function(p) Not String.IsNullOrWhiteSpace(p)).Select(Function(p) p).ToArray
            xArray(0) = "item"

            ' If no child matches a segment, the search stays at the current element and looks for
            ' the next segment there.
            For ii As Integer = 0 To UBound(xArray) - 1
                For Each node In xmlItem.Elements
                    If node.Name.LocalName.ToLower = xArray(ii).ToLower Then
                        xmlItem = node
                        Exit For
                    End If
                Next
            Next
            ' The last segment is compared with the exact, case-sensitive element name.
            Return xmlItem.Elements.Where(Function(f) f.Name = xArray(UBound(xArray))).Select(Function(f) f).ToArray
        End If
        Return xmlItem.Elements.Select(Function(f) f).ToArray
    End Function
    ''' <summary>
    ''' Setting "Lorvavex.Subprocess.KeepLoopAttachments" to True keeps them, and at the top level
    ''' (SubProcessId 0) nothing is deleted. Only an attachment owned by the current sub process
    ''' is removed; one belonging to another sub process is left in place.
    ''' </summary>
    Private Sub DeletePartialAtt(ByVal execConfig As SubProcessConfigurator, ByVal itemParams As ItemParametro)
        If Not Library.Settings.GetSetting("Lorvavex.Subprocess.KeepLoopAttachments", False) AndAlso
            itemParams.EtapaItem.SubProcessId <> 0 Then
            Dim attName As String = execConfig.SubProcessConfig.Attachment
            If attName.Contains("/") Then attName = attName.Substring(0, attName.IndexOf("/"))
            Dim attInfo = Services.ItemWorkflow.Anexo.GetInfo(itemParams.ItemProcesso.Id, attName, itemParams.EtapaItem.SubProcessId, True)
            If Not attInfo Is Nothing AndAlso attInfo.SubProcessId = itemParams.EtapaItem.SubProcessId Then
                Services.ItemWorkflow.Anexo.Delete(attInfo.Id)
            End If
        End If
    End Sub
#End Region

#End Region

#Region "Support Objects"
    ''' <summary>
    ''' Builds the texts and the parameter attachment of one sub process from its configuration,
    ''' replacing %% placeholders with loop or item values. SubProcessId is set from outside once
    ''' the record exists. XMLNode and LoopCounter are overwritten by each public Get call, so one
    ''' instance serves one node at a time.
    ''' </summary>
    Public Class SubProcessConfigurator

#Region "Attributes"
        Private _SubProcessConfig As Objects.SubProcess

        Private _UserId As Integer
        Private _ItemParams As ItemParametro
        ''' <summary>
        ''' Loop node read by ReplacePattern; Nothing for a single sub process.
        ''' </summary>
        Private _XMLNode As XElement
        ''' <summary>
        ''' Zero-based loop position; %%COUNTER%% shows it plus one.
        ''' </summary>
        Private _LoopCounter As Integer
        ''' <summary>
        ''' Stays 0 until CreateSubProcessInfo sets it; the Get methods throw while it is 0.
        ''' </summary>
        Private _SubProcessId As Integer


#End Region

#Region "Properties"
        Public ReadOnly Property SubProcessConfig As Objects.SubProcess
            Get
                Return _SubProcessConfig
            End Get
        End Property
        Private Property UserId As Integer
            Get
                Return _UserId
            End Get
            Set(value As Integer)
                _UserId = value
            End Set
        End Property
        Private Property ItemParams As ItemParametro
            Get
                Return _ItemParams
            End Get
            Set(value As ItemParametro)
                _ItemParams = value
            End Set
        End Property

        Private Property XMLNode As XElement
            Get
                Return _XMLNode
            End Get
            Set(ByVal value As XElement)
                _XMLNode = value
            End Set
        End Property
        Private Property LoopCounter As Integer
            Get
                Return _LoopCounter
            End Get
            Set(ByVal value As Integer)
                _LoopCounter = value
            End Set
        End Property
        Public Property SubProcessId As Integer
            Get
                Return _SubProcessId
            End Get
            Set(ByVal value As Integer)
                _SubProcessId = value
            End Set
        End Property

#End Region

#Region "collection methods"
        Sub New(ByVal subProcessCfg As Objects.SubProcess, ByVal itParams As ItemParametro, ByVal usrId As Integer)

            _SubProcessConfig = subProcessCfg
            Me.ItemParams = itParams
            Me.UserId = usrId
        End Sub

        ''' <summary>
        ''' Returns the upper-cased cleared title followed by the sub process id in brackets, after
        ''' placeholder replacement, e.g. id 42 gives "&lt;TITLE&gt; [42]".
        ''' </summary>
        Public Function GetSubProcessIdentifier(Optional ByVal XMLNodeValue As XElement = Nothing, Optional ByVal loopCntr As Integer = 1) As String
            If SubProcessId = 0 Then Throw New Exception(String.Format("The subprocess id for {0} is not set !", SubProcessConfig.Titulo))
            Me.XMLNode = XMLNodeValue
            Me.LoopCounter = loopCntr
            Dim fieldvalue As String = GetSPField("ID")
            If fieldvalue Is Nothing Then fieldvalue = SubProcessId.ToString()
            Dim retValue As String = String.Format("{0} [{1}]", ClearStr(SubProcessConfig.Titulo).ToUpper(), SubProcessId)
            Return ReplaceContextStrs(retValue)
        End Function

        ''' <summary>
        ''' Returns the "IDTEXT" parameter with its placeholders replaced, or Nothing when no such
        ''' parameter exists; empty Parameters give an empty title.
        ''' </summary>
        Public Function GetSubProcessTitle(Optional ByVal XMLNodeValue As XElement = Nothing, Optional ByVal loopCntr As Integer = 1) As String
            If SubProcessId = 0 Then Throw New Exception(String.Format("The subprocess id for {0} is not set !", SubProcessConfig.Titulo))
            Me.XMLNode = XMLNodeValue
            Me.LoopCounter = loopCntr
            Dim fieldvalue As String = GetSPField("IDTEXT")
            If fieldvalue Is Nothing Then Return Nothing
            Dim retValue As String = ReplaceContextStrs(fieldvalue)
            If retValue Is Nothing Then
                retValue = String.Format("{0} [{1}]", ClearStr(SubProcessConfig.Titulo).ToUpper(), SubProcessId)
            End If
            Return retValue
        End Function

        ''' <summary>
        ''' Parameters hold "name þ value" entries separated by ";"; a ";" that is not followed by
        ''' the next "nameþ" or the end belongs to the value. Names are compared after
        ''' ClearStr and case-insensitively, and the first match wins. Empty Parameters gives
        ''' String.Empty; no match gives Nothing.
        ''' </summary>
        Private Function GetSPField(ByVal fieldName As String) As String
            If String.IsNullOrWhiteSpace(SubProcessConfig.Parameters) Then Return String.Empty
            Dim params As List(Of String) = New List(Of String)()
            params.AddRange(System.Text.RegularExpressions.Regex.Split(SubProcessConfig.Parameters, ParameterEntryEnd))
            Return params.Where(Function(p) Not String.IsNullOrWhiteSpace(p) AndAlso
                                 ClearStr(p.Split("þ"c)(0)).Equals(fieldName, StringComparison.InvariantCultureIgnoreCase)).
                             Select(Function(p) p.Split("þ"c)(1)).FirstOrDefault
        End Function

        ''' <summary>
        ''' The cleared, upper-cased title names both the attachment alias and the root element of
        ''' its XML.
        ''' </summary>
        Public Function GetSubProcessAttAlias() As String
            Return ClearStr(SubProcessConfig.Titulo)
        End Function

        ''' <summary>
        ''' Builds, without saving, the attachment that carries this sub process's parameters, tied
        ''' to the current sub process id and the given step.
        ''' </summary>
        Public Function GetItemAttachment(ByVal stepId As Integer, Optional ByVal XMLNodeValue As XElement = Nothing, Optional ByVal loopCntr As Integer = 1) As AnexoItem
            If SubProcessId = 0 Then Throw New Exception(String.Format("The subprocess id for {0} is not set !", SubProcessConfig.Titulo))
            Me.XMLNode = XMLNodeValue
            Me.LoopCounter = loopCntr
            Return New AnexoItem() With {
                .AliasAtiv = GetSubProcessAttAlias(),
                .AtividadeId = ItemParams.AtividadeId,
                .Ativo = True,
                .Content = GetAttData(),
                .Descricao = MngGlossary.GetText("subpprep"),
                .Inclusao = Now,
                .Item = ItemParams.ItemProcesso.Item,
                .ListaAcesso = String.Empty,
                .Modulo = MngGlossary.GetText("subprocess"),
                .Nome = SubProcessConfig.Titulo,
                .NomeArquivo = "",
                .ProcessoId = ItemParams.ItemProcesso.ProcessoId,
                .TipoAnexo = Constantes.TipoAnexo.Arquivo,
                .UserId = UserId,
                .SubProcessId = SubProcessId,
                .EtapaId = stepId}
        End Function

        ''' <summary>
        ''' Writes the parameters as XML: a root named after the alias, one &lt;ITEM&gt; holding the
        ''' sub process id in &lt;SPID&gt;, and one element per entry, named by its cleared name,
        ''' with the replaced value in CDATA. E.g. an entry whose value is %%COUNTER%% gets 1 at
        ''' loop position 0. Empty Parameters give empty content.
        ''' </summary>
        Private Function GetAttData() As String
            If String.IsNullOrWhiteSpace(SubProcessConfig.Parameters) Then Return String.Empty
            Dim Content As StringBuilder = New StringBuilder()
            Content.AppendLine("<?xml version=""1.0"" encoding=""ISO-8859-1""?>")
            Content.AppendFormat("<{0}>", GetSubProcessAttAlias())
            Content.AppendLine()
            Content.AppendLine("<ITEM>")
            Content.AppendFormat("<SPID><![CDATA[{0}]]></SPID>", SubProcessId.ToString)
            Dim params As List(Of String) = New List(Of String)()
            ' Split as in GetSPField, so a ";" in a value stays in it.
            params.AddRange(System.Text.RegularExpressions.Regex.Split(SubProcessConfig.Parameters, ParameterEntryEnd))
            For spidx = 0 To params.Count - 1
                If Not String.IsNullOrWhiteSpace(params(spidx)) Then
                    Dim fieldName As String = ClearStr(params(spidx).Split("þ"c)(0))
                    Dim fieldValue As String = params(spidx).Split("þ"c)(1)
                    Content.AppendFormat("<{0}><![CDATA[{1}]]></{2}>", ClearStr(fieldName), ReplaceContextStrs(fieldValue), ClearStr(fieldName))
                    Content.AppendLine()
                End If
            Next
            Content.AppendLine("</ITEM>")
            Content.AppendFormat("</{0}>", GetSubProcessAttAlias())
            Content.AppendLine()
            Return Content.ToString()
        End Function

        ''' <summary>
        ''' Text without "%%" is returned as is. Otherwise each %%…%% token (optional leading
        ''' spaces, then a run without spaces or %) is replaced through ReplacePattern.
        ''' </summary>
        Private Function ReplaceContextStrs(ByVal ReplaceText As String) As String
            If ReplaceText.IndexOf("%%") = -1 Then Return ReplaceText
            Dim regexCollection As String = "%% *[A-Za-z0-9]*[^%\s]*[A-Za-z0-9]*%%"
            Dim matchEvaluator As New System.Text.RegularExpressions.MatchEvaluator(AddressOf ReplacePattern)
            Return System.Text.RegularExpressions.Regex.Replace(ReplaceText, regexCollection, matchEvaluator)
        End Function

        ''' <summary>
        ''' Blank input, including Nothing, is returned unchanged; otherwise
        ''' Library.Text.ClearString's result is upper-cased, and this is how parameter names are
        ''' compared and turned into element names.
        ''' </summary>
        Private Function ClearStr(ByVal itemText As String) As String
            If String.IsNullOrWhiteSpace(itemText) Then Return itemText
            Return Library.Text.ClearString(itemText).ToUpper
        End Function

        ''' <summary>
        ''' Resolves one token. %%SPID%% and %%COUNTER%% come from this instance, and tokens naming
        ''' the loop attachment in brackets are read from the current node. Every other token, and
        ''' any loop value that is not found, goes to GetContextValue.
        ''' </summary>
        Private Function ReplacePattern(ByVal objMatch As System.Text.RegularExpressions.Match) As String
            Dim currCode = objMatch.ToString
            If currCode.Equals("%%SPID%%", StringComparison.InvariantCultureIgnoreCase) Then
                Return SubProcessId.ToString
            End If

            If currCode.Equals("%%COUNTER%%", StringComparison.InvariantCultureIgnoreCase) Then
                Return (LoopCounter + 1).ToString
            End If

            If String.IsNullOrWhiteSpace(SubProcessConfig.Attachment) OrElse XMLNode Is Nothing Then
                Return GetContextValue(currCode)
            End If

            Dim codeAtt As String = Library.Text.GetEnclosedContent(currCode, "[", "]", 0, False)
            Dim subAtt = SubProcessConfig.Attachment
            If subAtt.Contains("/") Then subAtt = subAtt.Substring(0, subAtt.IndexOf("/"))
            If Not codeAtt.Equals(subAtt, StringComparison.InvariantCultureIgnoreCase) Then
                Return GetContextValue(currCode)
            End If

            'At this moment this is an child attachment, the evaluated path is based in the base attachment off the subProcess
            Dim evalValue As String
            ' The value name is what follows the last "@" if there is one, else the last "/", e.g.
            ' "%%[ORDERS]/LINE@sku%%" gives "sku" and "%%[ORDERS]/LINE/QTY%%" gives "QTY".
            If currCode.Contains("@") Then
                evalValue = currCode.Substring(currCode.LastIndexOf("@") + 1).Replace("%%", "")
            Else
                evalValue = currCode.Substring(currCode.LastIndexOf("/") + 1).Replace("%%", "")

            End If
            Dim veryNode As XNode = Nothing
            ' With more than one child, the node is searched for an element of that name. With one
            ' child or none, the node's own value is returned whatever the name, e.g.
            ' <LINE>7</LINE> gives "7".
            If XMLNode.Nodes.Count > 1 Then
                veryNode = XMLNode.Nodes.Where(Function(n) CType(n, XElement).Name.ToString.ToLower = evalValue.ToLower).Select(Function(n) n).FirstOrDefault()
            Else
                veryNode = XMLNode
            End If

            If Not veryNode Is Nothing Then
                Return CType(veryNode, XElement).Value
            End If

            ' Reached only when the node has several children and none matches; an attribute of
            ' that name is used instead, e.g. <LINE sku="A1"> gives "A1" for "sku". If there is
            ' none, a warning is raised and the item's context value is used.
            Dim veryAttribute As XAttribute = XMLNode.Attributes.Where(Function(n) n.Name.ToString.ToLower = evalValue.ToLower).Select(Function(n) n).FirstOrDefault
            If veryAttribute Is Nothing Then
                Monitoring.Events.Raise(Monitoring.EventTypes.WarningEvent, "Subprocess Exec", String.Format("The value for {0} on subprocess {1} was not found !", evalValue, Me.SubProcessConfig.Titulo), Monitoring.EventCodes.SubProcessingComponent, Nothing)
                Return GetContextValue(currCode)
            End If
            Return veryAttribute.Value
        End Function

        ''' <summary>
        ''' Resolves the token through the item's dynamic fields. A result starting with "&lt;span"
        ''' is cut to its text up to the next "&lt;", e.g. "&lt;span class='x'&gt;Open&lt;/span&gt;"
        ''' gives "Open".
        ''' </summary>
        Private Function GetContextValue(ByVal valorCampo As String) As String
            Dim retValue As String = Services.Tools.TrataCamposDinamicos(valorCampo, ItemParams)
            If retValue.StartsWith("<span") Then
                Dim valueSplit() As String = retValue.Split(">"c)
                retValue = valueSplit(1).Substring(0, valueSplit(1).IndexOf("<"))
            End If
            Return retValue
        End Function

        Private Function RemoveMultipleItems(ByVal itemContent As String) As String
            Dim spanItem As String = Library.Text.GetEnclosedContent(itemContent, "<span", "</span>", 0, True)
            Dim valueSplit() As String = spanItem.Split("<"c)
            Dim value As String = valueSplit(0).Substring(valueSplit(0).IndexOf(">") + 1)
            Return itemContent.Replace(spanItem, value)
        End Function
#End Region

    End Class

#End Region

End Class
