' Runs the forms migration step of portal setup. ExecuteSetup first applies the refresh SQL
' script, and only if that adds no error result does it cache a TaskResult and start MigrateForms
' as a long-running background task. MigrateForms passes every form whose Configuration is blank
' to Migration.MigrateForm, appends one message per form to the cached result, updates its
' counters and finally sets Ended. The cache key built from ControlIdentifier is shared by
' ExecuteSetup, the task and GetThreadReturn, so while GetThreadReturn finds a result for that
' key, ExecuteSetup reports it instead of starting another run.
Imports Lorvavex.Forms.Engine.DEVOPS
Imports Lorvavex.Forms.Objects
Imports System.Web
Imports DrataVia.ValdaRex.PortalCore.PortalConfigProvider
Imports System.IO
Imports System.Web.Hosting
Imports System.Threading.Tasks
Imports Lorvavex.Forms.Management

Namespace Compatibility

    Public Class FormsMigration
        Inherits DrataVia.ValdaRex.PortalCore.PortalConfigProvider

        Public Overrides ReadOnly Property ControlIdentifier As String
            Get
                Return "ZURIFORMSMIGRATION"
            End Get
        End Property

        Public Overrides Function PrepareMigration(execParam As String) As List(Of String)
            Return Nothing
        End Function

        Public Overrides Function ExecuteMigration(execParam As String) As List(Of ExecResult)
            Return Nothing
        End Function

        Public Overrides ReadOnly Property SetupButtonText As String
            Get
                Return "Migrar formulários"
            End Get
        End Property

        Public Overrides ReadOnly Property Enabled() As Boolean
            Get
                ' Both flags must hold, so the step is disabled when forms are installed but not
                ' enabled, or the reverse.
                Return FormsInstall.IsFormsEnabled AndAlso FormsInstall.IsFormsInstalled
            End Get
        End Property

        Public Overrides ReadOnly Property ControlPriority As Integer
            Get
                Return 62
            End Get
        End Property

        Public Overrides Function ExecuteSetup(execParam As String) As List(Of ExecResult)
            ' With the current identifier the key is "Lorvavex.FormsMigration.ZURIFORMSMIGRATION";
            ' the running task's handle is cached under the same key plus ".TASK".
            Dim migrationCacheKey As String = $"Lorvavex.FormsMigration.{Me.ControlIdentifier}"
            ' When the inherited GetThreadReturn already yields a result for this key, it is
            ' returned unchanged, and neither the script nor a new task runs.
            Dim migrationResult As List(Of ExecResult) = GetThreadReturn(migrationCacheKey, "MIGRATION")
            If migrationResult IsNot Nothing Then
                Return migrationResult
            End If
            ' The header entry always comes first, so the caller's list starts with the section
            ' title even when the script adds nothing.
            migrationResult = New List(Of ExecResult) From {New ExecResult With {.ExecMessage = "Migração dos formulários:", .IsHeader = True}}
            Me.RunUpdateScript(migrationResult)
            ' At this point only RunUpdateScript can have added an error entry; any error stops
            ' the process before the migration task is created.
            If Not migrationResult.Where(Function(r) r.IsError).[Select](Function(r) r).Any Then
                ' The TaskResult is cached before the task starts because MigrateForms reads it
                ' back from the cache under the same key.
                DrataVia.Library.CacheManagement.SaveToCache(migrationCacheKey, New TaskResult With {.ReturnList = migrationResult}, 6000)
                ' The request's HttpContext and the cache key travel in a TaskConfig state object,
                ' because the worker thread has no request context of its own.
                Dim migrationTask = Task.Factory.StartNew(AddressOf Me.MigrateForms, New TaskConfig With {.Context = HttpContext.Current, .Key = migrationCacheKey}, Threading.CancellationToken.None, TaskCreationOptions.LongRunning, TaskScheduler.Default)
                DrataVia.Library.CacheManagement.SaveToCache($"{migrationCacheKey}.TASK", migrationTask)
                ' The freshly cached state is read back through GetThreadReturn, so this first
                ' call returns the same view that later calls get.
                Return GetThreadReturn(migrationCacheKey, "MIGRATION")
            Else
                Return migrationResult
            End If
        End Function

        Private Sub RunUpdateScript(retList As List(Of ExecResult))
            ' MapPath needs HttpContext.Current, so this must run on a request thread. If the file
            ' is missing, no message is added and the migration still starts.
            Dim sqlScript As String = HttpContext.Current.Server.MapPath("/WFResources/Common/Setup/LorvavexForms.Refresh.sql")
            If File.Exists(sqlScript) Then
                Try
                    DataTools.ExecuteSQLFile(sqlScript, "WFFramework")
                    retList.Add(New ExecResult With {.ExecMessage = "Scripts de funcionamento atualizados."})
                Catch ex As Exception
                    retList.Add(New ExecResult With {.ExecMessage = "Erro ao executar a atualização do script de funcionamento.", .IsError = True})
                End Try
            End If
        End Sub

        Private Sub MigrateForms(cfg As Object)
            ' The query is deferred, so its filter is re-run by Any, by Count and again by the For
            ' Each loop.
            Dim formList = From f In FormConfigManager.ListAll()
                           Where String.IsNullOrWhiteSpace(f.Configuration)
                           Select f
            Dim config = TryCast(cfg, TaskConfig)
            ' HttpContext.Current is bound to the thread, so the request context captured in
            ' ExecuteSetup is attached here for the code called below.
            HttpContext.Current = config.Context
            System.Globalization.CultureInfo.CurrentCulture = GetCulture()
            System.Globalization.CultureInfo.CurrentUICulture = GetCulture()
            ' This is the TaskResult cached by ExecuteSetup; all progress and messages from this
            ' task go into it.
            Dim results = CType(DrataVia.Library.CacheManagement.GetFromCache(config.Key), TaskResult)
            If formList IsNot Nothing AndAlso formList.Any Then
                results.TotalItems = formList.Count
                For Each formInfo In formList
                    Try
                        Dim areaInfo = DrataVia.ValdaRex.Management.Area.GetInfo(formInfo.AreaId)
                        ' A form whose area is missing or has ID 0 is reported as an error but is
                        ' not counted in ErrorItems. ExecItems is raised here because Continue For
                        ' skips the increment at the end of the loop.
                        If areaInfo Is Nothing OrElse areaInfo.ID = 0 Then
                            results.ReturnList.Add(New ExecResult With {.ExecMessage = $"Formulário {formInfo.Titulo}[{formInfo.Apelido}] localizado em área inválida!", .IsError = True})
                            results.ExecItems += 1
                            Continue For
                        End If
                        Dim migrationResult As Migration.MigrationResult = Migration.MigrateForm(formInfo.Id)
                        If migrationResult.MigrationOK Then
                            If String.IsNullOrWhiteSpace(migrationResult.Comment) Then
                                results.ReturnList.Add(New ExecResult With {.ExecMessage = $"Formulário {formInfo.Titulo}[{formInfo.Apelido}] migrado com sucesso!"})
                            Else
                                results.ReturnList.Add(New ExecResult With {.ExecMessage = $"Formulário {formInfo.Titulo}[{formInfo.Apelido}] migrado com sucesso. {migrationResult.Comment}!"})
                            End If
                        Else
                            results.ReturnList.Add(New ExecResult With {.ExecMessage = $"Formulário {formInfo.Titulo}[{formInfo.Apelido}] - ERRO:{migrationResult.ErrorMessage}", .IsError = True})
                            ' Besides the message in the list, a monitoring event records the form
                            ' id and the migration's error text.
                            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.PortalApplicationError, "MigrationError", $"FormMigration:[{formInfo.Id}]{formInfo.Titulo}/{formInfo.Apelido}::{migrationResult.ErrorMessage}")
                            results.ErrorItems += 1
                        End If
                    Catch ex As Exception
                        ' Exceptions thrown while migrating one form are caught here, so the loop
                        ' continues with the next form.
                        DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.PortalApplicationError, "MigrationError", $"FormMigration:[{formInfo.Id}]{formInfo.Titulo}/{formInfo.Apelido}")
                        results.ReturnList.Add(New ExecResult With {.ExecMessage = $"Erro ao tentar migrar o formulário {formInfo.Titulo}[{formInfo.Apelido}].", .IsError = True})
                        results.ErrorItems += 1
                    End Try
                    ' For example, with 3 pending forms, one in an invalid area and one failed
                    ' migration, TotalItems is 3, ExecItems ends at 3 and ErrorItems at 1.
                    results.ExecItems += 1
                Next
            Else
                results.ReturnList.Add(New ExecResult With {.ExecMessage = "Nenhum formulário pendente de migração."})
            End If
            ' Ended is set on both branches, but not if an exception escapes outside the per-form
            ' Try.
            results.Ended = True
        End Sub

    End Class

End Namespace
