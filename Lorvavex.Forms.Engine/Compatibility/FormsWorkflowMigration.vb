' Moves workflow activities, process-graph nodes and step messages from older form modules onto
' newer form modules, running the work on a background task whose progress lives in a cache entry.
' ExecuteSetup seeds a TaskResult in the cache and starts MigrateWorkflowModules. That worker
' counts the affected activities, walks each process returned by GetProcessList, and finally runs
' the module-update SQL file. For each process the work goes through an optional backup, then the
' select, execution, filler, export, attach/details and step-message handlers in that order, all
' sharing one node list and one TaskResult. Each handler rewrites an activity's module id and
' configuration, persists it and repoints the matching node, and failures are recorded as error
' items rather than stopping the run.
Imports System.Web
Imports Newtonsoft.Json
Imports DrataVia.DataAccess.Controls
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services
Imports Processo = DrataVia.WFWorkflow.Services.Processo
Imports Modulo = DrataVia.WFWorkflow.Services.Configuration.Modulo

Imports Lorvavex.Forms.Engine.Workflow
Imports System.IO
Imports System.Web.Hosting
Imports Lorvavex.Forms.Compatibility
Imports Lorvavex.Forms.Engine.Configuration
Imports Lorvavex.Forms.Engine.Keywords
Imports DrataVia.DataAccess
Imports DrataVia.ValdaRex.PortalCore
Imports System.Threading.Tasks
Imports Lorvavex.Forms.Structs

Namespace Compatibility
  Public Class FormsWorkflowMigration
    Inherits PortalConfigProvider
    ''' <summary>
    ''' Source module GUIDs: activities under FORMSELECTMODULE are moved to FORMFILLSELECT, and
    ''' those under FORMFILLMODULE and FORMEXECMODULE are moved to FORMFILLFILLER.
    ''' </summary>
    Private Const FORMSELECTMODULE As String = "A3A3FE21-4268-4814-B2B1-AFEB23FC4B61"
    Private Const FORMFILLMODULE As String = "CCD110AE-A4B9-4974-B4EC-F446A296BE28"
    Private Const FORMEXECMODULE As String = "3AAA48DC-9426-4270-9B3B-407C8C094769"

    ''' <summary>
    ''' Target module GUIDs assigned by the handlers: DATAATTACHMENT receives both attach and
    ''' details activities, and EXPORTATTACHMENT receives export activities.
    ''' </summary>
    Private Const FORMFILLSELECT As String = "0FA6FCD3-77F2-4F92-BF7C-D4748D429C24"
    Private Const FORMFILLFILLER As String = "08C0F195-D685-49D3-94BA-0FFAB06E2C1A"
    Private Const DATAATTACHMENT As String = "415973B1-A7FC-4CB1-B648-22933131141B"
    Private Const EXPORTATTACHMENT As String = "7F8C6299-322C-45DF-ACA2-6A7DFDCB1117"

    ''' <summary>
    ''' More source modules; together with the first three they are the six modules counted by
    ''' CountAllActivities and scanned by GetProcessList.
    ''' </summary>
    Private Const FORMEXPORTMODULE As String = "35E01B6F-B88C-4499-A320-A8FA2D72992F"
    Private Const FORMATTACHMODULE As String = "3CB57AE4-1FF2-458C-BE50-D53F720FB9D3"
    Private Const FORMDETAILSMODULE As String = "E3DFBF27-FD95-48E1-869B-5221974E70A8"

    ''' <summary>
    ''' Forms part of the cache key of the background run, so a run stored under an earlier value
    ''' would no longer be found by ExecuteSetup.
    ''' </summary>
    Public Overrides ReadOnly Property ControlIdentifier As String
      Get
        Return "ZURIFORMSWORKFLOWMIGRATION"
      End Get
    End Property

    'not used in this class/setup
    Public Overrides Function PrepareMigration(execParam As String) As List(Of String)
      Return Nothing
    End Function

    'not used in this class/setup
    Public Overrides Function ExecuteMigration(execParam As String) As List(Of ExecResult)
      Return Nothing
    End Function

    Public Overrides ReadOnly Property SetupButtonText As String
      Get
        Return "Migrar formulários em processos"
      End Get
    End Property

    Public Overrides ReadOnly Property Enabled As Boolean
      Get
        Return FormsInstall.IsFormsEnabled() AndAlso FormsInstall.IsFormsInstalled()
      End Get
    End Property

    Public Overrides ReadOnly Property ControlPriority As Integer
      Get
        Return 65
      End Get
    End Property

    Public Overrides Function ExecuteSetup(execParam As String) As List(Of ExecResult)
      ' The same key names the cached TaskResult, and the key with a .TASK suffix names the Task
      ' itself.
      Dim threadKey = $"Lorvavex.FormsMigration.{ControlIdentifier}"
      ' A non-Nothing return ends the call here, so a second call does not start another worker
      ' while GetThreadReturn still yields a result for this key.
      Dim threadResult = MigrationTools.GetThreadReturn(threadKey, "WORKFLOW")
      If threadResult IsNot Nothing Then
        Return threadResult
      End If

      ' Seeds the progress list with a header entry; the worker appends to the list held by the
      ' cached TaskResult.
      Dim execResult = New List(Of ExecResult) From {
        New ExecResult With {
          .ExecMessage = "Migração dos módulos de formulário em processos:",
          .IsHeader = True
        }
      }
      Dim taskResult = New MigrationTools.TaskResult With {
        .ReturnList = execResult
      }
      ' The entry must be in the cache before the worker starts, because MigrateWorkflowModules
      ' reads it back under taskConfig.Key.
      CacheManagement.SaveToCache(threadKey, taskResult, 100 * 3600)

      'creating a new thread to run the task
      Dim taskConfig = New MigrationTools.TaskConfig With {.Context = HttpContext.Current, .Key = threadKey}
      ' HttpContext.Current belongs to the request thread, so it travels in taskConfig and the
      ' worker reassigns it. Code called by the worker may still read it. LongRunning asks the
      ' scheduler for a dedicated thread instead of a pool thread.
      Dim workerTask = Task.Factory.StartNew(AddressOf MigrateWorkflowModules, taskConfig, Threading.CancellationToken.None, TaskCreationOptions.LongRunning, TaskScheduler.Default)
      ' Stores the running Task under the .TASK key so it can be reached by key; ExecuteSetup
      ' itself reads only the result entry.
      CacheManagement.SaveToCache($"{threadKey}.TASK", workerTask)

      ' Reads the freshly seeded entry, so the caller gets the header at once while the worker
      ' carries on.
      Return MigrationTools.GetThreadReturn(threadKey, "WORKFLOW")
    End Function

    ''' <summary>
    ''' Entry point of the background task; cfg is the TaskConfig built in ExecuteSetup.
    ''' </summary>
    Private Sub MigrateWorkflowModules(cfg As Object)
      Dim taskConfig = TryCast(cfg, MigrationTools.TaskConfig)
      HttpContext.Current = taskConfig.Context
      ' Sets the culture on the worker thread from MigrationTools, so formatting during the run
      ' follows that culture rather than the thread's default.
      System.Globalization.CultureInfo.CurrentCulture = MigrationTools.GetCulture()
      System.Globalization.CultureInfo.CurrentUICulture = MigrationTools.GetCulture()
      Dim currentResult = CType(CacheManagement.GetFromCache(taskConfig.Key), MigrationTools.TaskResult)
      ' Counted with process id 0 before any process is touched. Step messages are not in this
      ' count, so MigrateStepMessages raises TotalItems as it finds them.
      currentResult.TotalItems = CountAllActivities(0)
      MigrateFormsWorkflow(currentResult)
      ' Ended is set only after MigrateFormsWorkflow, including DisableOldModules, has returned;
      ' an exception escaping earlier leaves it unset.
      currentResult.Ended = True
    End Sub

    ''' <summary>
    ''' Sums CountActivities over the six source modules; for example, 2 select, 3 execution and 1
    ''' filler activity give 6.
    ''' </summary>
    Private Function CountAllActivities(processId As Integer) As Integer
      Dim totalActivities As Integer = 0

      totalActivities += CountActivities(FORMSELECTMODULE, processId)
      totalActivities += CountActivities(FORMEXECMODULE, processId)
      totalActivities += CountActivities(FORMFILLMODULE, processId)
      totalActivities += CountActivities(FORMEXPORTMODULE, processId)
      totalActivities += CountActivities(FORMATTACHMODULE, processId)
      totalActivities += CountActivities(FORMDETAILSMODULE, processId)
      Return totalActivities
    End Function

    ''' <summary>
    ''' Returns 0 when the module is not registered or the activity list is Nothing, so an absent
    ''' module adds nothing to the totals.
    ''' </summary>
    Private Function CountActivities(moduleGUID As String, processId As Integer) As Integer
      Dim execModule = Modulo.GetInfo(moduleGUID)
      If execModule IsNot Nothing Then
        Dim formExecActivities = Processo.Configuration.Atividade.List(processId, String.Empty, execModule.Guid)
        If formExecActivities IsNot Nothing Then
          Return formExecActivities.Count()
        End If
      End If

      Return 0
    End Function

    Private Sub MigrateFormsWorkflow(result As MigrationTools.TaskResult)
      Dim processosList = GetProcessList()
      ' With ?.Any, a Nothing list behaves like an empty one and falls through to the
      ' nothing-pending message.
      If processosList?.Any Then
        'check for skip list
        Dim skipIds As New List(Of Integer)
        ' Semicolon-separated process ids to leave alone; entries that fail IsNumeric are dropped
        ' and duplicates removed, so "12; 7;abc;12" yields 12 and 7.
        Dim skipList = DrataVia.Library.Settings.GetSetting(Of String)("Lorvavex.Forms.Migration.SkipProcessIds", "")
        If Not String.IsNullOrWhiteSpace(skipList) Then
          skipIds = skipList.Split(";"c).Where(Function(a) IsNumeric(a)).Select(Function(a) CInt(a)).Distinct.ToList
        End If

        For Each processId In processosList
          ' Counted per process before the checks, so skipped or failed processes still advance
          ' ExecItems by their full activity count and progress stays in step with TotalItems.
          Dim totalActivities = CountAllActivities(processId)

          If skipIds.Contains(processId) Then
            result.ReturnList.Add(New ExecResult With {.ExecMessage = $"Processo [{processId}] não migrado (skiplist)", .IsHeader = True})
            ' A skipped process counts as executed but not as an error.
            result.ExecItems += totalActivities
            Continue For
          End If

          Dim processInfo = Processo.GetInfo(processId)

          ' Id 0 is treated the same as a missing process.
          If processInfo Is Nothing OrElse processInfo.Id = 0 Then
            result.ReturnList.Add(New ExecResult With {.ExecMessage = $"Processo [{processId}] não encontrado!", .IsError = True})
            result.ErrorItems += totalActivities
            result.ExecItems += totalActivities
            Continue For
          End If
          Dim processArea = DrataVia.ValdaRex.Management.Area.GetInfo(processInfo.AreaId)
          ' A process whose area cannot be loaded is reported as an error, and none of its
          ' activities are migrated.
          If processArea Is Nothing OrElse processArea.Id = 0 Then
            result.ReturnList.Add(New ExecResult With {.ExecMessage = $"Processo {processInfo.Nome}[{processInfo.Id}] localizado em área inválida!", .IsError = True})
            result.ErrorItems += totalActivities
            result.ExecItems += totalActivities
            Continue For
          End If

          result.ReturnList.Add(New ExecResult With {.ExecMessage = $"Migrando Processo {processInfo.Nome} [{processInfo.Id}]:", .IsHeader = True})

          ' The backup runs unless the setting is False. A failed backup skips the whole process
          ' and charges all its activities as errors, so none of them is rewritten without a
          ' restore point.
          If DrataVia.Library.Settings.GetSetting(Of Boolean)("Lorvavex.Forms.Migration.ProcessBackup", True) Then
            If BackupProcesses(processInfo.Id) Then
              result.ReturnList.Add(New ExecResult With {.ExecMessage = "Backup executado com sucesso!"})
            Else
              result.ReturnList.Add(New ExecResult With {.ExecMessage = "Erro ao executar o backup!", .IsError = True})
              result.ErrorItems += totalActivities
              result.ExecItems += totalActivities
              Continue For
            End If
          End If
          result.ReturnList.Add(New ExecResult With {.ExecMessage = "Migrando módulos encontrados:"})

          ' Nodes are listed once per process and the same list goes to each handler;
          ' UpdateNodeModule edits and saves nodes taken from it.
          Dim processNodes = Processo.Configuration.Node.List(processId)
          Dim selectList As New List(Of ExecResult)

          ' Each handler lists activities by its own source module GUID, so an activity is picked
          ' up by at most one handler.
          MigrateFormsSelect(processInfo.Id, result, processNodes)

          MigrateFormsExecution(processInfo.Id, result, processNodes)

          MigrateFormsFiller(processInfo.Id, result, processNodes)

          MigrateFormsExport(processInfo.Id, result, processNodes)

          MigrateFormsAttach(processInfo.Id, result, processNodes)

          ' Step messages run last and raise TotalItems as well as ExecItems, because they were
          ' not in the initial count.
          MigrateStepMessages(processInfo.Id, result)

        Next

      Else
        result.ReturnList.Add(New ExecResult With {.ExecMessage = "Nenhum processo pendente de migração.", .IsHeader = True})
      End If
      ' Runs once after the loop, whether or not any process was found.
      DisableOldModules()

    End Sub

    ''' <summary>
    ''' Shared and Friend, so it is callable without an instance; it collects process ids for the
    ''' six source modules by appending through FormsRollBack.
    ''' </summary>
    Friend Shared Function GetProcessList() As List(Of Integer)
      Dim processList As New List(Of Integer)

      FormsRollBack.AppendModuleProcesses(processList, FORMSELECTMODULE)
      FormsRollBack.AppendModuleProcesses(processList, FORMEXECMODULE)
      FormsRollBack.AppendModuleProcesses(processList, FORMFILLMODULE)
      FormsRollBack.AppendModuleProcesses(processList, FORMEXPORTMODULE)
      FormsRollBack.AppendModuleProcesses(processList, FORMATTACHMODULE)
      FormsRollBack.AppendModuleProcesses(processList, FORMDETAILSMODULE)

      Return processList
    End Function

    ''' <summary>
    ''' Returns False after logging any failure, which makes MigrateFormsWorkflow skip the process.
    ''' </summary>
    Private Function BackupProcesses(pId As Integer) As Boolean
      Try
        'create restore point
        Dim restoreFile = Processo.Import.CreateRestorePoint(pId)
        'local workflow folder
        Dim rollBackFile = FormsRollBack.GetRollbackFilename("PROCESS", pId)
        'delete backup file if it already exists
        Files.DeleteFile(rollBackFile)
        ' The earlier rollback file is deleted first because File.Copy without the overwrite flag
        ' throws when the target exists.
        File.Copy(restoreFile, rollBackFile)
        Return True
      Catch ex As Exception
        Events.Raise(EventTypes.Error, "Forms Process Migration", ex.ToString, EventCodes.DatabaseError)
        Return False
      End Try
    End Function

    ''' <summary>
    ''' Moves form-select activities to FORMFILLSELECT, carrying over only the form alias found
    ''' through the old integer formid.
    ''' </summary>
    Private Sub MigrateFormsSelect(pId As Integer, result As MigrationTools.TaskResult, nodesList As IEnumerable(Of Node))
      Dim selectModule = Modulo.GetInfo(FORMSELECTMODULE)
      If selectModule IsNot Nothing Then
        Dim formSelectActivities = Processo.Configuration.Atividade.List(pId, "", selectModule.Guid)
        If formSelectActivities IsNot Nothing AndAlso formSelectActivities.Any Then
          Dim newModule = Modulo.GetInfo(FORMFILLSELECT)
          ' ToArray snapshots the list before the loop starts updating activities.
          For Each selectActivity In formSelectActivities.ToArray
            Try
              selectActivity.ModuloId = newModule.Id
              ' formid must be read before ClearConfig removes the old settings.
              Dim formDefinition = Management.FormManagement.GetInfo(selectActivity.LeConfiguracao(Of Integer)("formid", 0))
              selectActivity.ClearConfig()
              ' When no form is found, the activity still moves to the new module, with an empty
              ' configuration.
              If formDefinition IsNot Nothing Then
                Workflow.Configuration.LorvavexFormSelect.UpdateFormSelect(selectActivity, formDefinition.Apelido)
              End If
              Processo.Configuration.Atividade.Update(selectActivity)
              result.ReturnList.Add(New ExecResult With {.ExecMessage = $"{selectModule.Titulo} :{selectActivity.Nome} migrado com sucesso."})
              'update node content
              UpdateNodeModule(selectActivity.Id, nodesList, selectModule.Guid, FORMFILLSELECT)
            Catch ex As Exception
              result.ReturnList.Add(New ExecResult With {.ExecMessage = $"{selectModule.Titulo} :{selectActivity.Nome} - ATV:{selectActivity.Id}|PR:{selectActivity.ProcessoId} [ERROR]", .IsError = True})
              result.ErrorItems += 1
            End Try
            ' Counted once per activity, whether it succeeded or failed.
            result.ExecItems += 1
          Next

        End If
      End If

    End Sub

    ''' <summary>
    ''' Execution activities move to FORMFILLFILLER. Their form settings come from the
    ''' FormWorkflowConfigManager record keyed by activity id, while selection and modal settings
    ''' come from the activity's own configuration.
    ''' </summary>
    Private Sub MigrateFormsExecution(pId As Integer, result As MigrationTools.TaskResult, nodesList As IEnumerable(Of Node))
      'Formularios execução
      Dim execModule = Modulo.GetInfo(FORMEXECMODULE)
      If execModule IsNot Nothing Then
        Dim formExecActivities = Processo.Configuration.Atividade.List(pId, "", execModule.Guid)
        If formExecActivities IsNot Nothing AndAlso formExecActivities.Any Then
          Dim newModule = Modulo.GetInfo(FORMFILLFILLER)
          For Each execActivity In formExecActivities.ToArray
            Try
              execActivity.ModuloId = newModule.Id
              'get form definition from form alias
              Dim formConfig = Management.Compatibility.FormWorkflowConfigManager.GetInfo(execActivity.Id)
              ' Without a form alias there is nothing to carry over, so the activity is saved
              ' under the new module with a cleared configuration, and its node is not repointed.
              If formConfig Is Nothing OrElse String.IsNullOrWhiteSpace(formConfig.Apelido) Then
                'if have no configuration, just save the module change
                execActivity.ClearConfig()
                Processo.Configuration.Atividade.Update(execActivity)
                result.ReturnList.Add(New ExecResult With {.ExecMessage = $"{execModule.Titulo}: Formulário sem configuração [{execActivity.Id}] migrado com sucesso!"})
                ' ExecItems is raised here because Continue For skips the counter at the end of
                ' the loop body.
                result.ExecItems += 1
                Continue For
              End If
              'create new configuration
              Dim newConfig = New FormWorkflowConfig With {
                .ActivityId = execActivity.Id,
                .AllowPartialSave = False,
                .AttachmentAccess = formConfig.ListaAcessoAnexo,
                .FillFields = Nothing,
                .FormAlias = formConfig.Apelido,
                .FormFillOnly = False,
                .SavePDFFile = True,
                .SelectionType = FormWorkflowSelectionType.ByProcess,
                .UpdateRoot = False,
                .ShowDivs = formConfig.DIV,
                .DisabledDivs = formConfig.DIVEdit
              }
              'verifying if the form is published
              Dim lastPub = Management.PublishedForm.GetLastPublished(formConfig.Apelido)
              ' For an unpublished form the activity is not persisted: ModuloId changed only in
              ' memory, and Update is never reached.
              If lastPub Is Nothing Then
                result.ReturnList.Add(New ExecResult With {.ExecMessage = $"{execModule.Titulo}:{execActivity.Nome} - ATV:{execActivity.Id}|PR:{execActivity.ProcessoId}: Formulário {formConfig.Apelido} não publicado", .IsError = True})
                result.ErrorItems += 1
                result.ExecItems += 1
                Continue For
              End If

              ' GetSelectionConfig keeps only numeric values or values containing %%, so "42"
              ' passes and "abc" becomes empty.
              Dim relatedItemId = GetSelectionConfig(execActivity.LeConfiguracao(Of String)("RelatedItemId", ""))
              Dim relatedItemAlias = GetSelectionConfig(execActivity.LeConfiguracao(Of String)("RelatedCodigoAutomatico", ""))

              'do we have related item or alias?
              If formConfig.Multiplo Then
                'setting alias to existing ids
                newConfig.AttachmentAlias = GetMultipleAlias(formConfig.Apelido, execActivity.Id)
                ' A multiple form takes precedence over the related id and alias; AttachmentAlias
                ' becomes alias_activityId, so form orders on activity 42 gives orders_42.
                newConfig.SelectionType = FormWorkflowSelectionType.MultipleIds

              ElseIf Not String.IsNullOrWhiteSpace(relatedItemId) Then
                'if keyword is in the relatedItem field, it will be transfered to the new field SelectionArgument
                newConfig.SelectionArgument = relatedItemId
                ' A related id wins over a related alias when both are present; with neither,
                ' SelectionType stays ByProcess from the initializer.
                newConfig.SelectionType = FormWorkflowSelectionType.ById
              ElseIf Not String.IsNullOrWhiteSpace(relatedItemAlias) Then
                newConfig.SelectionArgument = relatedItemAlias
                newConfig.SelectionType = FormWorkflowSelectionType.ByAlias
              End If

              'check configuration for message modal
              Dim modalMessage = execActivity.LeConfiguracao(Of String)("FORMMESSAGE", String.Empty)
              ' The old modal settings are decoded only when non-blank, and copied only when
              ' MustShowMessage is set.
              If Not String.IsNullOrWhiteSpace(modalMessage) Then
                Dim oldModalMessage = New DrataVia.SelbeRa.Structs.FormMessage
                oldModalMessage.DesserializeMessage(modalMessage)
                If oldModalMessage.MustShowMessage Then
                  newConfig.MessageTabContent = oldModalMessage.Message
                  newConfig.MessageTabTitle = oldModalMessage.TitleTabMessage
                  newConfig.FormTabTitle = oldModalMessage.TitleTabForm
                  ' A value of "0" in StartScreen or FirstTab maps to True; any other value, blank
                  ' included, maps to False.
                  newConfig.FormTabFirst = oldModalMessage.StartScreen = "0"
                  newConfig.StartWithFormTab = oldModalMessage.FirstTab = "0"
                End If
              End If

              'configure divs
              If Not String.IsNullOrWhiteSpace(formConfig.DIVEdit) Then
                newConfig.DisabledDivs = formConfig.DIVEdit
              End If

              ' Clearing happens after every old setting has been read; SaveActivityConfig then
              ' writes the new configuration onto the cleared activity before Update persists it.
              execActivity.ClearConfig()
              'send configuration an activityID to assign configuration to the activity
              Workflow.Configuration.LorvavexFormFill.SaveActivityConfig(execActivity, newConfig)
              Processo.Configuration.Atividade.Update(execActivity)
              'update node content
              UpdateNodeModule(execActivity.Id, nodesList, execModule.Guid, FORMFILLFILLER)

              ' When HasConfigData reports data on the old record, the activity is still migrated,
              ' but the message says it must be reconfigured.
              If MigrationTools.HasConfigData(formConfig) Then
                result.ReturnList.Add(New ExecResult With {.ExecMessage = $"{execModule.Titulo}:{execActivity.Nome}. DADOS DEVEM SER RECONFIGURADOS!"})
              Else
                result.ReturnList.Add(New ExecResult With {.ExecMessage = $"{execModule.Titulo}:{execActivity.Nome} migrado com sucesso."})
              End If
            Catch ex As Exception
              result.ReturnList.Add(New ExecResult With {.ExecMessage = $"{execModule.Titulo}:{execActivity.Nome} - ATV:{execActivity.Id}|PR:{execActivity.ProcessoId} [ERROR]", .IsError = True})
              result.ErrorItems += 1
            End Try
            result.ExecItems += 1
          Next

        End If
      End If
    End Sub

    ''' <summary>
    ''' Blank input gives empty; a numeric value or any value containing %% is returned unchanged;
    ''' anything else becomes empty.
    ''' </summary>
    Private Function GetSelectionConfig(baseConfig As String) As String
      If String.IsNullOrWhiteSpace(baseConfig) Then
        Return String.Empty
      End If

      If IsNumeric(baseConfig) Then
        Return baseConfig
      End If

      If baseConfig.Contains("%%") Then
        Return baseConfig
      End If

      Return String.Empty

    End Function

    ''' <summary>
    ''' Per-activity alias for multiple-item forms. MigrateFormsAttach builds the same value for
    ''' detail parents, so both places depend on this one format.
    ''' </summary>
    Private Function GetMultipleAlias(formAlias As String, activityId As Integer) As String
      Return $"{formAlias}_{activityId}"
    End Function

    ''' <summary>
    ''' Filler activities also move to FORMFILLFILLER. The form comes from FormConfigManager through
    ''' the old formid, and the selection mode and field values come from the activity's own
    ''' settings.
    ''' </summary>
    Private Sub MigrateFormsFiller(pId As Integer, result As MigrationTools.TaskResult, nodesList As IEnumerable(Of Node))
      'Formularios preenchimento
      Dim fillModule = Modulo.GetInfo(FORMFILLMODULE)
      If fillModule IsNot Nothing Then
        Dim formFillActivities = Processo.Configuration.Atividade.List(pId, "", fillModule.Guid)
        If formFillActivities IsNot Nothing AndAlso formFillActivities.Any Then
          Dim newModule = Modulo.GetInfo(FORMFILLFILLER)
          For Each fillActivity In formFillActivities.ToArray
            Try
              fillActivity.ModuloId = newModule.Id
              Dim fillKey = fillActivity.LeConfiguracao(Of Integer)("formid", 0)
              Dim alias1 = String.Empty
              Dim fillConfig = Management.FormConfigManager.GetInfo(fillKey)
              ' When no form config is found, alias1 stays empty, the publish check is skipped and
              ' no new configuration is saved further down.
              If fillConfig IsNot Nothing Then
                alias1 = fillConfig.Apelido
                'verifying if the form is published
                Dim lastPub = Management.PublishedForm.GetLastPublished(alias1)
                If lastPub Is Nothing Then
                  result.ReturnList.Add(New ExecResult With {.ExecMessage = $"{fillModule.Titulo}:{fillActivity.Nome} - ATV:{fillActivity.Id}|PR:{fillActivity.ProcessoId}: Formulário {alias1} não publicado", .IsError = True})
                  result.ErrorItems += 1
                  result.ExecItems += 1
                  Continue For
                End If
              End If
              Dim newConfig = New FormWorkflowConfig With {
                .ActivityId = fillActivity.Id,
                .AllowPartialSave = False,
                .FormAlias = alias1,
                .FormFillOnly = True,
                .SavePDFFile = False,
                .SelectionType = FormWorkflowSelectionType.ByProcess,
                .UpdateRoot = fillActivity.LeConfiguracao(Of Boolean)("updateparent", False)
              }
              'updated item selection. "1" = multiple items
              If fillActivity.LeConfiguracao(Of Integer)("itemselection", -1) = 1 Then
                newConfig.SelectionType = FormWorkflowSelectionType.MultipleIds
              ElseIf Not String.IsNullOrWhiteSpace(fillActivity.LeConfiguracao(Of String)("itemid", "")) Then
                newConfig.SelectionType = FormWorkflowSelectionType.ByAlias
                newConfig.SelectionArgument = fillActivity.LeConfiguracao(Of String)("itemid", "0")
                If newConfig.SelectionArgument = "0" Then newConfig.SelectionType = FormWorkflowSelectionType.MultipleIds
              End If
              If fillConfig IsNot Nothing Then
                Dim newDict As New Dictionary(Of String, String)
                ' Only fields listed by the form configuration are copied, and a field whose
                ' stored value is blank is left out of FillFields.
                For Each buildFieldKey In ConfigurationManager.GetFieldsConfiguration(fillConfig, True).Select(Function(f) f.Apelido)
                  Dim fillVal = fillActivity.LeConfiguracao(Of String)(buildFieldKey, String.Empty)
                  If Not String.IsNullOrWhiteSpace(fillVal) Then
                    newDict.Add(buildFieldKey, fillVal)
                  End If
                Next
                newConfig.FillFields = newDict
              End If
              fillActivity.ClearConfig()
              ' Without an alias the activity is still switched to the new module and its node
              ' repointed, but no form configuration is saved for it.
              If Not String.IsNullOrWhiteSpace(alias1) Then
                Workflow.Configuration.LorvavexFormFill.SaveActivityConfig(fillActivity, newConfig)
              End If
              Processo.Configuration.Atividade.Update(fillActivity)
              'update node content
              UpdateNodeModule(fillActivity.Id, nodesList, fillModule.Guid, FORMFILLFILLER, fillActivity.Nome)
              result.ReturnList.Add(New ExecResult With {.ExecMessage = $"{fillModule.Titulo}: {fillActivity.Nome} migrado com sucesso."})
            Catch ex As Exception
              result.ReturnList.Add(New ExecResult With {.ExecMessage = $"{fillModule.Titulo}:{fillActivity.Nome} - ATV:{fillActivity.Id}|PR:{fillActivity.ProcessoId} [ERROR]", .IsError = True})
              result.ErrorItems += 1
            End Try
            result.ExecItems += 1
          Next

        End If
      End If
    End Sub

    ''' <summary>
    ''' Export activities become EXPORTATTACHMENT activities that export the current item, with
    ''' children and file content, into the activity's existing AliasAnexo.
    ''' </summary>
    Private Sub MigrateFormsExport(pId As Integer, result As MigrationTools.TaskResult, nodesList As IEnumerable(Of Node))
      'Formulários Exportação
      Dim exportModule = Modulo.GetInfo(FORMEXPORTMODULE)
      If exportModule IsNot Nothing Then
        Dim formExportActivities = Processo.Configuration.Atividade.List(pId, "", exportModule.Guid)
        If formExportActivities IsNot Nothing AndAlso formExportActivities.Any Then
          Dim newModule = Modulo.GetInfo(EXPORTATTACHMENT)
          For Each exportActivity In formExportActivities.ToArray
            Try
              exportActivity.ModuloId = newModule.Id
              Dim exportKey = exportActivity.LeConfiguracao(Of Integer)("formid", 0)
              Dim alias1 = String.Empty
              ' A missing form leaves FormAlias empty rather than failing the activity.
              Dim exportConfig = Management.FormManagement.GetInfo(exportKey)
              If exportConfig IsNot Nothing Then
                alias1 = exportConfig.Apelido
              End If
              Dim newConfig = New FormWorkflowExportConfig With {
                .ActivityId = exportActivity.Id,
                .AddFileContent = True,
                .AttachmentAlias = exportActivity.AliasAnexo,
                .Filters = Nothing,
                .FormAlias = alias1,
                .IncludeChildren = True,
                .IsCurrentItem = True,
                .Name = exportActivity.Nome
              }
              exportActivity.ClearConfig()
              'send configuration an activityID to assign configuration to the activity
              Workflow.Configuration.LorvavexFormExport.SaveActivityConfig(exportActivity, newConfig)
              Processo.Configuration.Atividade.Update(exportActivity)
              result.ReturnList.Add(New ExecResult With {.ExecMessage = $"{exportModule.Titulo}:{exportActivity.Nome} migrado com sucesso."})
              'update node content
              UpdateNodeModule(exportActivity.Id, nodesList, exportModule.Guid, EXPORTATTACHMENT)
            Catch ex As Exception
              result.ReturnList.Add(New ExecResult With {.ExecMessage = $"{exportModule.Titulo}:{exportActivity.Nome} - ATV:{exportActivity.Id}|PR:{exportActivity.ProcessoId} [ERROR]", .IsError = True})
              result.ErrorItems += 1
            End Try
            result.ExecItems += 1
          Next
        End If
      End If
    End Sub

    ''' <summary>
    ''' Handles two source modules in turn, attach then details, moving both onto DATAATTACHMENT
    ''' with single-item data configurations.
    ''' </summary>
    Private Sub MigrateFormsAttach(pId As Integer, result As MigrationTools.TaskResult, nodesList As IEnumerable(Of Node))
      'Formulários Anexo
      Dim attachModule = Modulo.GetInfo(FORMATTACHMODULE)
      If attachModule IsNot Nothing Then
        Dim formAttachActivities = Processo.Configuration.Atividade.List(pId, "", attachModule.Guid)
        If formAttachActivities IsNot Nothing AndAlso formAttachActivities.Any Then
          Dim newModule = Modulo.GetInfo(DATAATTACHMENT)
          For Each attachActivity In formAttachActivities.ToArray
            Try
              attachActivity.ModuloId = newModule.Id
              'need to map attach codes to automatic codes
              Dim attachKey = attachActivity.LeConfiguracao(Of Integer)("formid", 0)
              Dim alias1 = String.Empty
              Dim attachConfig = Management.FormManagement.GetInfo(attachKey)
              If attachConfig IsNot Nothing Then
                alias1 = attachConfig.Apelido
              End If
              Dim newConfig = New FormWorkflowDataConfig With {
                .ActivityId = attachActivity.Id,
              .AttachmentAlias = attachActivity.AliasAnexo,
              .Filters = Nothing,
              .FormAlias = alias1,
              .IsSingleItem = True,
              .SaveAsJSON = False
              }
              ' The old itemid becomes a CodigoAutomatico equality filter with a fresh GUID as
              ' identifier; a blank itemid gives a filter with an empty value.
              Dim listFilters = New List(Of ReportFilter)
              'This configuration stays
              listFilters.Add(New ReportFilter With {
                                                            .Alias = "CodigoAutomatico",
                                                            .Identifier = Guid.NewGuid.ToString,
                                                            .Operation = "==",
                                                            .Value = attachActivity.LeConfiguracao(Of String)("itemid", String.Empty)
                                                          })
              newConfig.Filters = listFilters
              attachActivity.ClearConfig()
              'send configuration an activityID to assign configuration to the activity
              Workflow.Configuration.LorvavexFormData.SaveActivityConfig(attachActivity, newConfig)
              Processo.Configuration.Atividade.Update(attachActivity)
              result.ReturnList.Add(New ExecResult With {.ExecMessage = $"{attachModule.Titulo}:{attachActivity.Nome} migrado com sucesso."})
              'update node content
              UpdateNodeModule(attachActivity.Id, nodesList, attachModule.Guid, DATAATTACHMENT)

            Catch ex As Exception
              result.ReturnList.Add(New ExecResult With {.ExecMessage = $"{attachModule.Titulo}:{attachActivity.Nome} - ATV:{attachActivity.Id}|PR:{attachActivity.ProcessoId} [ERROR]", .IsError = True})
              result.ErrorItems += 1
            End Try
            result.ExecItems += 1
          Next

        End If
      End If

      'Formulários Detalhes
      Dim detailModule = Modulo.GetInfo(FORMDETAILSMODULE)
      If detailModule IsNot Nothing Then
        Dim formDetailsActivities = Processo.Configuration.Atividade.List(pId, "", detailModule.Guid)
        If formDetailsActivities IsNot Nothing AndAlso formDetailsActivities.Any Then
          Dim newModule = Modulo.GetInfo(DATAATTACHMENT)
          For Each detailActivity In formDetailsActivities.ToArray
            Try
              detailActivity.ModuloId = newModule.Id

              ' Details settings come from the child-form record; a Nothing record or an unknown
              ' child alias throws inside the Try and is counted as an error for this activity.
              Dim detailas = Management.Compatibility.FormWorkflowConfigManager.GetFormChildConfig(detailActivity.Id)
              Dim parentField = detailas.ParentFormAlias
              ' For a multiple parent, the bracketed part uses the alias from GetMultipleAlias,
              ' matching the AttachmentAlias that MigrateFormsExecution assigns to multiple forms.
              If detailas.IsParentMultiple Then
                parentField = GetMultipleAlias(detailas.ParentFormAlias, detailas.ParentFormActivity)
              End If

              Dim childForm = Management.FormManagement.GetByAlias(detailas.ChildFormAlias)

              Dim newConfig = New FormWorkflowDataConfig With {
                .ActivityId = detailActivity.Id,
                .AttachmentAlias = detailActivity.AliasAnexo,
                .Filters = Nothing,
                .FormAlias = childForm.Apelido,
                .IsSingleItem = True,
                .SaveAsJSON = False
              }
              ' The parent filter is a %% keyword expression: with parent alias orders on activity
              ' 42 it reads %%[orders_42]orders/Item/@GUID%% for a multiple parent, and
              ' %%[orders]orders/Item/@GUID%% otherwise.
              Dim listFilters = New List(Of ReportFilter)
              'This configuration stays
              listFilters.Add(New ReportFilter With {
                                  .Alias = "ParentGUID",
                                  .Identifier = Guid.NewGuid.ToString,
                                  .Operation = "==",
                                  .Value = $"%%[{parentField}]{detailas.ParentFormAlias}/Item/@GUID%%"
                                  })
              newConfig.Filters = listFilters
              detailActivity.ClearConfig()
              'send configuration an activityID to assign configuration to the activity
              Workflow.Configuration.LorvavexFormData.SaveActivityConfig(detailActivity, newConfig)
              Processo.Configuration.Atividade.Update(detailActivity)
              result.ReturnList.Add(New ExecResult With {.ExecMessage = $"{detailModule.Titulo} :{detailActivity.Nome}"})
              'update node content
              UpdateNodeModule(detailActivity.Id, nodesList, detailModule.Guid, DATAATTACHMENT)

            Catch ex As Exception
              result.ReturnList.Add(New ExecResult With {.ExecMessage = $"{detailModule.Titulo} :{detailActivity.Nome} - ATV:{detailActivity.Id}|PR:{detailActivity.ProcessoId} [ERROR]", .IsError = True})
              result.ErrorItems += 1
            End Try
            ' Counted once per detail activity, success or failure.
            result.ExecItems += 1
          Next

        End If
      End If
    End Sub

    ''' <summary>
    ''' Converts step messages whose display module is the old execution or filler module into a
    ''' serialized FormMessageConfig shown by FORMFILLFILLER.
    ''' </summary>
    Private Sub MigrateStepMessages(pId As Integer, result As MigrationTools.TaskResult)
      '2. Mensagens de etapa
      Dim processInfo = Processo.GetInfo(pId)
      Dim applyList As New List(Of String) From {FORMEXECMODULE, FORMFILLMODULE}
      ' The process is loaded again here; the caller has already checked that it exists.
      Dim allSteps = Processo.Configuration.Etapa.List(processInfo.Id)
      ' Blank module values map to "NO" so they never match; other values are trimmed and
      ' upper-cased before comparison with the upper-case GUID constants.
      For Each etapa In allSteps.
                          Where(Function(s) applyList.Contains(If(String.IsNullOrWhiteSpace(s.ModuloMensagem), "NO", s.ModuloMensagem.ToUpper.Trim))).
                          Select(Function(s) s)
        Try
          'muda módulo de exibição para LorvavexForm-Fill
          etapa.ModuloMensagem = FORMFILLFILLER
          ' Tags are read from the old message text before it is overwritten; the attachment alias
          ' defaults to the form alias unless an ATTALIAS tag is present.
          Dim lorvavexForm = DrataVia.Library.Text.GetEnclosedContent(etapa.Mensagem, "<ALIAS>", "</ALIAS>")
          Dim attachAlias = lorvavexForm
          If etapa.Mensagem.Contains("<ATTALIAS>") Then
            'message has its own attachment alias
            attachAlias = DrataVia.Library.Text.GetEnclosedContent(etapa.Mensagem, "<ATTALIAS>", "</ATTALIAS>")
          End If
          Dim divs = DrataVia.Library.Text.GetEnclosedContent(etapa.Mensagem, "<DIVS>", "</DIVS>")
          Dim customMessage = etapa.Mensagem
          Dim message1 = New FormMessageConfig With {
            .AttachmentAlias = attachAlias,
            .FormAlias = lorvavexForm,
            .ShowDivs = divs
          }
          ' The tagged text is replaced entirely by the JSON, so nothing beyond the three
          ' extracted values carries over.
          etapa.Mensagem = JsonConvert.SerializeObject(message1)
          Processo.Configuration.Etapa.Update(etapa)
          result.ReturnList.Add(New ExecResult With {.ExecMessage = $"Mensagem da etapa PR:{processInfo.Nome} STP:{etapa.Nome}[{etapa.Id}] migrada com sucesso."})
        Catch ex As Exception
          result.ReturnList.Add(New ExecResult With {.ExecMessage = $"Mensagem de etapa PR:{processInfo.Nome} STP:{etapa.Nome}[{etapa.Id}] [ERROR]", .IsError = True})
          result.ErrorItems += 1
        End Try
        ' Each matched step adds one to both TotalItems and ExecItems, keeping progress consistent
        ' for work the initial count did not include.
        result.TotalItems += 1
        result.ExecItems += 1
      Next
    End Sub

    ''' <summary>
    ''' Repoints the first node tied to the activity whose ModuleGuid matches the old module,
    ''' compared case-insensitively; when nothing matches, no node is changed.
    ''' </summary>
    Private Sub UpdateNodeModule(activityId As Integer, nodesList As IEnumerable(Of Node), fromModule As String, toModule As String, Optional newTitle As String = Nothing)
      Dim updateNode = nodesList.Where(Function(n) n.ActivityId = activityId AndAlso
                                                    Not String.IsNullOrWhiteSpace(n.ModuleGuid) AndAlso
                                                    n.ModuleGuid.Equals(fromModule, StringComparison.OrdinalIgnoreCase)).
        Select(Function(n) n).FirstOrDefault
      If updateNode IsNot Nothing Then
        ' Every repointed node gets this description; only the filler handler passes a title, so
        ' other nodes keep theirs.
        updateNode.Description = "FILLERONLY"
        updateNode.ModuleGuid = toModule
        If Not String.IsNullOrWhiteSpace(newTitle) Then
          updateNode.Title = newTitle
        End If
        Processo.Configuration.Node.Update(updateNode)
      End If

    End Sub

    ''' <summary>
    ''' Runs the stored procedure for one process on the WFWorkflow connection; errors are logged
    ''' and not rethrown.
    ''' </summary>
    Private Sub RunUpdateScript(pId As Integer)
      Try
        Dim updateCmd = New DACommand With {
          .CommandText = "frm_MigrateLorvavexForms",
          .CommandType = CommandType.StoredProcedure
        }

        updateCmd.Parameters.Add(New DAParameter("@IN_PROCESSID", DATypes.DAInteger))
        updateCmd.Parameters("@IN_PROCESSID").Value = pId
        DAContext.ExecuteNonQuery("WFWorkflow", updateCmd)

      Catch ex As Exception
        Events.Raise(EventTypes.Error, "WorkflowMigration.RunUpdateScript", ex.ToString, EventCodes.DatabaseError)
      End Try
    End Sub

    ''' <summary>
    ''' Applies the module-update SQL file once per run; a missing file is skipped without a
    ''' message, and an execution error is only logged.
    ''' </summary>
    Private Sub DisableOldModules()
      ' MapPath goes through the hosting environment, so it does not depend on a request context.
      Dim updateFile = HostingEnvironment.MapPath("/WFResources/Common/Setup/LorvavexForms.UpdateModules.sql")
      If File.Exists(updateFile) Then
        'apply updates
        Try
          Management.DataTools.ExecuteSQLFile(updateFile, "WFFramework")
        Catch ex As Exception
          Events.Raise(EventTypes.Error, "WorkflowMigration.DisableModules", ex.ToString, EventCodes.DatabaseError)
        End Try
      End If

    End Sub


  End Class


End Namespace
