' Reverts the forms installation as a setup step of the portal configuration framework. It runs an
' SQL rollback script and strips the new-format data from form records, deleting their published
' versions. It then restores page form and page report content configs from binary backup files
' and moves that content to another module. Last, it restores workflow processes from backup
' files. ExecuteSetup caches a TaskResult under a key built from ControlIdentifier and starts
' FullRollBack on a background task, which runs the steps in order; each step appends messages and
' counters to that shared result, which callers read back through MigrationTools.GetThreadReturn.
Imports DrataVia.ValdaRex.PortalCore
Imports Lorvavex.Forms.Management
Imports System.Web
Imports DrataVia.Library
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services
Imports System.Threading
Imports System.Globalization
Imports DrataVia.Monitoring
Imports Lorvavex.Forms.Objects
Imports System.IO
Imports DrataVia.ValdaRex.Management
Imports System.Configuration

Namespace Compatibility
Public Class FormsRollBack
    Inherits PortalConfigProvider

#Region "Constants"

    ''' <summary>
    ''' Backup type names, each used as a subfolder of the backup root by GetRollbackFolder, so
    ''' PAGEFORM with id 15 maps to .../ZURIFORMSBKP/PAGEFORM/BKP_15.BAK; they are Friend so other
    ''' code in the assembly can locate the same files.
    ''' </summary>
    Friend Const PAGEFORM As String = "PAGEFORM"
    Friend Const PAGEREPORT As String = "PAGEREPORT"
    Friend Const PROCESS As String = "PROCESS"

#End Region

    Public Overrides ReadOnly Property ControlIdentifier As String
        Get
            ' This value also builds the cache key in ExecuteSetup, giving
            ' "Lorvavex.FormsMigration.ZURIFORMSROLLBACK", so changing it changes where progress
            ' is stored and looked up.
            Return "ZURIFORMSROLLBACK"
        End Get
    End Property

    ''' <summary>
    ''' Both migration entry points return Nothing; this provider does its work only through
    ''' ExecuteSetup.
    ''' </summary>
    Public Overrides Function PrepareMigration(execParam As String) As System.Collections.Generic.List(Of String)
        Return Nothing
    End Function

    Public Overrides Function ExecuteMigration(execParam As String) As System.Collections.Generic.List(Of PortalConfigProvider.ExecResult)
        Return Nothing
    End Function

    Public Overrides ReadOnly Property SetupButtonText As String
        Get
            Return "RollBack formulários"
        End Get
    End Property

    Public Overrides ReadOnly Property Enabled As Boolean
        Get
            ' The step is offered only when forms are enabled and installed and
            ' Lorvavex.Forms.AllowRollback is explicitly true. That setting defaults to false.
            Return FormsInstall.IsFormsEnabled AndAlso FormsInstall.IsFormsInstalled AndAlso DrataVia.Library.Settings.GetSetting(Of Boolean)("Lorvavex.Forms.AllowRollback", False)
        End Get
    End Property

    Public Overrides ReadOnly Property ControlPriority As Integer
        Get
            Return 90
        End Get
    End Property

    ''' <summary>
    ''' Returns rollback progress, starting a run only when none is found under the cache key. On
    ''' the first call it seeds a list with a header, caches a TaskResult for 6000 (in
    ''' CacheManagement's units), starts FullRollBack and caches the Task under the key plus
    ''' ".TASK". Later calls that find a result return it without starting a second run.
    ''' </summary>
    Public Overrides Function ExecuteSetup(execParam As String) As System.Collections.Generic.List(Of PortalConfigProvider.ExecResult)

        Dim cacheKey = String.Format("Lorvavex.FormsMigration.{0}", ControlIdentifier)
        Dim returnList = MigrationTools.GetThreadReturn(cacheKey, "ROLLBACK")

        If Not returnList Is Nothing Then
            Return returnList
        End If

        returnList = New List(Of PortalConfigProvider.ExecResult)
        returnList.Add(New PortalConfigProvider.ExecResult With {.ExecMessage = "Rollback NOVO FORMS:", .IsHeader = True})
        ' The TaskResult has to be cached before the task starts, because FullRollBack reads it
        ' back by key as one of its first steps.
        CacheManagement.SaveToCache(cacheKey, New MigrationTools.TaskResult With {.ReturnList = returnList}, 6000)

        ' The current HttpContext is handed to the worker in TaskConfig because the steps call
        ' Server.MapPath, which needs a request context on that thread.
        Dim task = Threading.Tasks.Task.Factory.StartNew(AddressOf FullRollBack, New MigrationTools.TaskConfig With {.Context = HttpContext.Current, .Key = cacheKey})
        CacheManagement.SaveToCache(cacheKey & ".TASK", task)

        ' Reads the result back through GetThreadReturn so the first call returns the same form of
        ' data that later polls receive.
        Return MigrationTools.GetThreadReturn(cacheKey, "ROLLBACK")

    End Function

    ''' <summary>
    ''' Worker body. It restores the request context and culture on this thread, fetches the shared
    ''' TaskResult, then runs the install script, forms, page forms, page reports and processes in
    ''' that fixed order. Per-item failures are caught and recorded inside each loop so the run
    ''' continues, and Ended is set once all five steps return.
    ''' </summary>
    Private Sub FullRollBack(cfg As Object)

        Dim config = TryCast(cfg, MigrationTools.TaskConfig)
        HttpContext.Current = config.Context
        ' Both formatting and UI culture on the worker come from MigrationTools.GetCulture, so
        ' messages and formatting done here use that culture.
        CultureInfo.CurrentCulture = MigrationTools.GetCulture
        CultureInfo.CurrentUICulture = MigrationTools.GetCulture
        Dim result = CType(CacheManagement.GetFromCache(config.Key), MigrationTools.TaskResult)

        Me.RollBackSetup(result)
        Me.RollBackForms(result)
        Me.RollBackFormsPages(result)
        Me.RollBackReportsPages(result)
        Me.RollBackProcesses(result)

        result.Ended = True

    End Sub

    ''' <summary>
    ''' Runs the rollback SQL script from the site's common setup folder against the "WFFramework"
    ''' connection. A missing script adds an error entry and returns; a failing script is logged as
    ''' a debug event with the full exception text and reported as an error. Neither case touches
    ''' the item counters.
    ''' </summary>
    Private Sub RollBackSetup(ByVal result As MigrationTools.TaskResult)

        Dim prss As ExecResult
        prss = New PortalConfigProvider.ExecResult With {.ExecMessage = "Rollback da instalação:", .IsHeader = True}
        result.ReturnList.Add(prss)

        Dim scriptPath = HttpContext.Current.Server.MapPath("/WFResources/Common/Setup/LorvavexForms.Rollback.sql")

        If Not File.Exists(scriptPath) Then
            prss = New PortalConfigProvider.ExecResult With {.ExecMessage = "Script não encontrado!", .IsError = True}
            result.ReturnList.Add(prss)
            Return
        End If

        Try
            DataTools.ExecuteSQLFile(scriptPath, "WFFramework")
            prss = New PortalConfigProvider.ExecResult With {.ExecMessage = "Script executado com sucesso!"}
            result.ReturnList.Add(prss)
        Catch ex As Exception
            Events.Raise(EventTypes.Debug, "LorvavexForms.RollBack", ex.ToString, EventCodes.NotImplementedException)
            prss = New PortalConfigProvider.ExecResult With {.ExecMessage = "Erro na execução do script!", .IsError = True}
            result.ReturnList.Add(prss)
        End Try

    End Sub

    ''' <summary>
    ''' Reverts every form with a non-blank Configuration whose configuration file exists on disk:
    ''' it clears the new-format fields, saves through RollBackUpdate and deletes every published
    ''' version. Forms without the file add no message but still count as executed. TotalItems is
    ''' assigned here rather than added, so it starts the run's count; later steps add to it.
    ''' </summary>
    Private Sub RollBackForms(ByVal result As MigrationTools.TaskResult)

        Dim prss As ExecResult
        prss = New PortalConfigProvider.ExecResult With {.ExecMessage = "Rollback dos formulários:", .IsHeader = True}
        result.ReturnList.Add(prss)
        ' allForms is a deferred query, so the Where filter is evaluated again for Any, for Count
        ' and for the loop.
        Dim allForms = (From f As FormularioConfig In FormConfigManager.ListAll Where Not String.IsNullOrWhiteSpace(f.Configuration) Select f)
        If allForms IsNot Nothing AndAlso allForms.Any Then
            result.TotalItems = allForms.Count
            For Each v As FormularioConfig In allForms
                Try
                    ' The form's configuration file path is built from its area and id; only forms
                    ' whose file exists are rolled back.
                    Dim fullFilePath = Management.Ferramentas.Diretorios.GetPathName(v.AreaId, v.Id, Management.Ferramentas.Diretorios.TipoArquivo.Configuracoes)
                    If File.Exists(fullFilePath) Then
                        v.Configuration = Nothing
                        v.FormLayout = Nothing
                        v.DataSources = Nothing
                        v.ExecConfig = Nothing
                        v.Editor = Nothing
                        v.DataEdicao = Nothing

                        ' The fields are cleared before RollBackUpdate so the saved record carries
                        ' the emptied values.
                        FormConfigManager.RollBackUpdate(v)

                        Dim publishedForms = Management.PublishedForm.List(v.Id)
                        If publishedForms IsNot Nothing AndAlso publishedForms.Any Then
                            For Each f As Objects.PublishedForm In publishedForms
                                Management.PublishedForm.Delete(f)
                            Next
                        End If

                        prss = New PortalConfigProvider.ExecResult With {.ExecMessage = String.Format("Formulário {0}[{1}] recuperado para o formato antigo com sucesso!", v.Titulo, v.Apelido)}
                        result.ReturnList.Add(prss)
                    End If
                Catch ex As Exception
                    prss = New PortalConfigProvider.ExecResult With {.ExecMessage = String.Format("Erro ao tentar fazer o rollback o formulário {0}[{1}].", v.Titulo, v.Apelido), .IsError = True}
                    result.ReturnList.Add(prss)
                    result.ErrorItems += 1
                End Try
                ' ExecItems grows for every form, whether restored, skipped or failed, while
                ' ErrorItems grows only on exceptions; five forms with one failure end at
                ' ExecItems 5 and ErrorItems 1.
                result.ExecItems += 1
            Next
        Else
            prss = New PortalConfigProvider.ExecResult With {.ExecMessage = "Nenhum formulário para rollback."}
            result.ReturnList.Add(prss)
        End If

    End Sub

    ''' <summary>
    ''' For each content instance of the config module, reads the backup stored as
    ''' PAGEFORM/BKP_&lt;content id&gt;.BAK and deserializes it from its Binary form as the current
    ''' config's type. It saves that config, then moves the content to the module of the first GUID.
    ''' A missing backup adds to ErrorItems but its message is not flagged IsError.
    ''' </summary>
    Private Sub RollBackFormsPages(ByVal result As MigrationTools.TaskResult)

        Dim prss As ExecResult
        prss = New PortalConfigProvider.ExecResult With {.ExecMessage = "Rollback dos formulários em página:", .IsHeader = True}
        result.ReturnList.Add(prss)

        ' modl is the module the content is moved to; configModule is the one whose content
        ' instances are listed and restored.
        Dim modl = Modules.GetByGuid("31A9282E-0F44-4c94-AD38-3AC5280BC275")
        Dim configModule = Modules.GetByGuid("351A6EC9-1362-456B-B827-7406D72D0CE8")
        Dim pagesConfig = DrataVia.ValdaRex.Management.Content.ListModules(configModule.Guid, False)
        If pagesConfig IsNot Nothing AndAlso pagesConfig.Any Then
            result.TotalItems += pagesConfig.Count
            For Each c In pagesConfig
                Dim cfg = DrataVia.ValdaRex.Management.Content.Config.GetInfo(c.Id)
                ' Content without a config is skipped after TotalItems was already raised, so
                ' ExecItems can end below TotalItems; four pages with one lacking config add 4 to
                ' TotalItems and 3 to ExecItems.
                If cfg Is Nothing Then
                    Continue For
                End If
                Try
                    Dim bkpContent As String = GetRollbackFilename(PAGEFORM, c.Id)
                    If Not File.Exists(bkpContent) Then
                        prss = New PortalConfigProvider.ExecResult With {.ExecMessage = String.Format("Backup da configuracao não encontrada {0}].", c.Id)}
                        result.ReturnList.Add(prss)
                        result.ErrorItems += 1
                    Else
                        Dim configStr As String = Files.ReadFile(bkpContent, Nothing, Nothing)
                        ' The target type is taken from the config GetInfo returned, so the
                        ' deserialized object has the same type that Config.Update receives.
                        cfg = CType(DrataVia.Library.Objects.GetObjectFromString(cfg.GetType, SettingsSerializeAs.Binary, configStr), DrataVia.ValdaRex.ValueObjects.ContentConfig)
                        DrataVia.ValdaRex.Management.Content.Config.Update(cfg)
                        ' The config is saved before the content's ModuleId changes and the
                        ' content record is updated.
                        c.ModuleId = modl.Id
                        DrataVia.ValdaRex.Management.Content.Update(c)
                        prss = New PortalConfigProvider.ExecResult With {.ExecMessage = String.Format("Formulário {0}[{1}] recuperado com sucesso!", cfg.Title, c.Id)}
                        result.ReturnList.Add(prss)
                    End If
                Catch ex As Exception
                    prss = New PortalConfigProvider.ExecResult With {.ExecMessage = String.Format("Erro ao recuperar o conteúdod o formulário {0}[{1}].", cfg.Title, c.Id), .IsError = True}
                    result.ReturnList.Add(prss)
                    result.ErrorItems += 1
                End Try
                result.ExecItems += 1
            Next
        Else
            prss = New PortalConfigProvider.ExecResult With {.ExecMessage = "Nenhum formulário em página encontrado."}
            result.ReturnList.Add(prss)
        End If

    End Sub

    ''' <summary>
    ''' Same flow as RollBackFormsPages, using the PAGEREPORT backup folder and its own pair of
    ''' modules.
    ''' </summary>
    Private Sub RollBackReportsPages(ByVal result As MigrationTools.TaskResult)

        Dim prss As ExecResult
        prss = New PortalConfigProvider.ExecResult With {.ExecMessage = "Rollback dos relatórios em página:", .IsHeader = True}
        result.ReturnList.Add(prss)

        Dim modl = Modules.GetByGuid("6D680019-DBDE-44c3-8807-F908F8929FD2")
        Dim configModule = Modules.GetByGuid("6573ED14-FBF3-4270-AE4F-61FC7212ACF5")
        Dim pagesConfig = DrataVia.ValdaRex.Management.Content.ListModules(configModule.Guid, False)
        If pagesConfig IsNot Nothing AndAlso pagesConfig.Any Then
            result.TotalItems += pagesConfig.Count
            For Each c In pagesConfig
                Dim cfg = DrataVia.ValdaRex.Management.Content.Config.GetInfo(c.Id)
                If cfg Is Nothing Then
                    Continue For
                End If
                Try
                    Dim bkpContent As String = GetRollbackFilename(PAGEREPORT, c.Id)
                    If Not File.Exists(bkpContent) Then
                        prss = New PortalConfigProvider.ExecResult With {.ExecMessage = String.Format("Backup da configuracao não encontrada {0}].", c.Id)}
                        result.ReturnList.Add(prss)
                        result.ErrorItems += 1
                    Else
                        Dim configStr As String = Files.ReadFile(bkpContent, Nothing, Nothing)
                        cfg = CType(DrataVia.Library.Objects.GetObjectFromString(cfg.GetType, SettingsSerializeAs.Binary, configStr), DrataVia.ValdaRex.ValueObjects.ContentConfig)
                        DrataVia.ValdaRex.Management.Content.Config.Update(cfg)
                        c.ModuleId = modl.Id
                        DrataVia.ValdaRex.Management.Content.Update(c)
                        prss = New PortalConfigProvider.ExecResult With {.ExecMessage = String.Format("Relatório {0}[{1}] recuperado com sucesso!", cfg.Title, c.Id)}
                        result.ReturnList.Add(prss)
                    End If
                Catch ex As Exception
                    prss = New PortalConfigProvider.ExecResult With {.ExecMessage = String.Format("Erro ao recuperar o conteúdo do relatório {0}[{1}].", cfg.Title, c.Id), .IsError = True}
                    result.ReturnList.Add(prss)
                    result.ErrorItems += 1
                End Try
                result.ExecItems += 1
            Next
        Else
            prss = New PortalConfigProvider.ExecResult With {.ExecMessage = "Nenhum relatório em página encontrado."}
            result.ReturnList.Add(prss)
        End If

    End Sub

    ''' <summary>
    ''' Gathers distinct process ids from five fixed workflow modules, plus six more when
    ''' Lorvavex.Forms.RollbackNotMigrated is true. Each id is restored from
    ''' PROCESS/BKP_&lt;id&gt;.BAK with RestoreProcess. One Try surrounds the whole step, so an
    ''' exception ends the remaining restores and is not added to ErrorItems.
    ''' </summary>
    Private Sub RollBackProcesses(ByVal result As MigrationTools.TaskResult)

        Dim prss As ExecResult
        prss = New PortalConfigProvider.ExecResult With {.ExecMessage = "Rollback dos processos:", .IsHeader = True}
        result.ReturnList.Add(prss)

        Try
            'Recuperar ID dos processos do backup
            Dim processIds As New List(Of Integer)
            AppendModuleProcesses(processIds, "0FA6FCD3-77F2-4F92-BF7C-D4748D429C24")
            AppendModuleProcesses(processIds, "51E4341E-A2CC-4FFC-A0EA-8282C1E195B5")
            AppendModuleProcesses(processIds, "415973B1-A7FC-4CB1-B648-22933131141B")
            AppendModuleProcesses(processIds, "7F8C6299-322C-45DF-ACA2-6A7DFDCB1117")
            AppendModuleProcesses(processIds, "08C0F195-D685-49D3-94BA-0FFAB06E2C1A")

            'Caso o rollback de não migrados esteja ativado recupera outros modulos
            If DrataVia.Library.Settings.GetSetting(Of Boolean)("Lorvavex.Forms.RollbackNotMigrated", False) Then
                AppendModuleProcesses(processIds, "A3A3FE21-4268-4814-B2B1-AFEB23FC4B61")
                AppendModuleProcesses(processIds, "3AAA48DC-9426-4270-9B3B-407C8C094769")
                AppendModuleProcesses(processIds, "CCD110AE-A4B9-4974-B4EC-F446A296BE28")
                AppendModuleProcesses(processIds, "35E01B6F-B88C-4499-A320-A8FA2D72992F")
                AppendModuleProcesses(processIds, "3CB57AE4-1FF2-458C-BE50-D53F720FB9D3")
                AppendModuleProcesses(processIds, "E3DFBF27-FD95-48E1-869B-5221974E70A8")
            End If

            ' An empty id list only adds a message and leaves TotalItems unchanged.
            If processIds.Count = 0 Then
                prss = New PortalConfigProvider.ExecResult With {.ExecMessage = "Nenhum processo migrado encontrado."}
                result.ReturnList.Add(prss)
            Else
                'Recupera processos do backup
                result.TotalItems += processIds.Count
                For Each pid As Integer In processIds
                    Dim bkpContent As String = GetRollbackFilename(PROCESS, pid)
                    If Not File.Exists(bkpContent) Then
                        prss = New PortalConfigProvider.ExecResult With {.ExecMessage = String.Format("Backup do processo não encontrado {0}].", pid)}
                        result.ReturnList.Add(prss)
                        result.ErrorItems += 1
                    Else
                        ' The process is read before the restore so its state from before the
                        ' restore is still available afterwards.
                        Dim originalProcess As DrataVia.WFWorkflow.Objects.Processo = DrataVia.WFWorkflow.Services.Processo.GetInfo(pid)
                        Dim importRes = DrataVia.WFWorkflow.Services.Processo.Import.RestoreProcess(bkpContent, pid)
                        ' Only the Errors result type counts as a failure; any other result type
                        ' is reported as a success.
                        If importRes.Result = DrataVia.WFWorkflow.Objects.ImportResult.ResultType.Errors Then
                            prss = New PortalConfigProvider.ExecResult With {.ExecMessage = String.Format("Erro ao recuperar o processo [{0}]", pid), .IsError = True}
                            result.ReturnList.Add(prss)
                            result.ErrorItems += 1
                        Else
                            ' When the process was active before the restore, that earlier record
                            ' is saved again with Update after the import.
                            If originalProcess.Ativo Then
                                DrataVia.WFWorkflow.Services.Processo.Update(originalProcess)
                            End If
                            prss = New PortalConfigProvider.ExecResult With {.ExecMessage = String.Format("Processos [{0}] recuperado com sucesso!", pid)}
                            result.ReturnList.Add(prss)
                        End If

                    End If
                    result.ExecItems += 1
                Next
            End If

        Catch ex As Exception
            prss = New PortalConfigProvider.ExecResult With {.ExecMessage = "Erro ao fazer backup dos processos!", .IsError = True}
            result.ReturnList.Add(prss)
        End Try

    End Sub

    ''' <summary>
    ''' Creates each level of the backup path in turn (TEMP, ZURIFORMSBKP, then the type folder) and
    ''' returns the physical path. It needs HttpContext.Current, which FullRollBack sets on the
    ''' worker thread.
    ''' </summary>
    Private Shared Function GetRollbackFolder(ByVal BKPType As String) As String
        Dim relativFolder As String = String.Format("/WFContent/AppData/TEMP/ZURIFORMSBKP/{0}/", BKPType)
        Folders.Create(HttpContext.Current.Server.MapPath("/WFContent/AppData/TEMP/"), Nothing)
        Folders.Create(HttpContext.Current.Server.MapPath("/WFContent/AppData/TEMP/ZURIFORMSBKP/"), Nothing)
        Folders.Create(HttpContext.Current.Server.MapPath(relativFolder), Nothing)
        Return HttpContext.Current.Server.MapPath(relativFolder)
    End Function

    Friend Shared Function GetRollbackFilename(ByVal BKPType As String, ByVal identifier As Integer) As String
        ' For ("PROCESS", 42) this gives
        ' <site>\WFContent\AppData\TEMP\ZURIFORMSBKP\PROCESS\BKP_42.BAK; building the name also
        ' creates the folders, even when the backup itself is absent.
        Return Path.Combine(GetRollbackFolder(BKPType), String.Format("BKP_{0}.BAK", identifier))
    End Function

    ''' <summary>
    ''' Adds the ids of processes that have activities in the module found by moduleGUID, skipping
    ''' ids already present. An unknown module or one with no activities adds nothing. Order follows
    ''' first appearance, which sets the restore order: module A with processes 7, 7, 9 then module
    ''' B with 9, 12 gives [7, 9, 12].
    ''' </summary>
    Friend Shared Sub AppendModuleProcesses(ByRef processIds As List(Of Integer), ByVal moduleGUID As String)
        Dim mod1 As Modulo = DrataVia.WFWorkflow.Services.Configuration.Modulo.GetInfo(moduleGUID)
        If Not mod1 Is Nothing Then
            'Obtem os processos do modulo
            Dim activityList = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.List(0, "", mod1.Guid, Nothing)
            If activityList IsNot Nothing AndAlso activityList.Any Then
                For Each pid As Integer In (From a As Atividade In activityList Select a.ProcessoId).Distinct
                    If Not processIds.Contains(pid) Then processIds.Add(pid)
                Next
            End If
        End If
    End Sub

End Class
End Namespace
