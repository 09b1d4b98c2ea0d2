Imports DrataVia.ValdaRex.PortalCore.PortalConfigProvider
Imports DrataVia.Library
Imports DrataVia.ValdaRex.Management.Settings
Imports DrataVia.ValdaRex.Management
Imports System.Text
Imports System.Globalization
Imports System.Web.Configuration
Imports DrataVia.Monitoring
Imports Lorvavex.Forms.Engine.FormsCompiler
Imports System.Web.HttpContext
Imports DrataVia.WFWorkflow.Objects
Imports System.Web.Security

''' <summary>
''' Tracks background migration tasks through the cache, reports their progress or errors, and
''' writes the result log.
''' </summary>
Public Module MigrationTools

    ''' <summary>
    ''' Returns Nothing when nothing is cached under cacheKey. Otherwise it returns the
    ''' collected results plus one closing status line.
    ''' </summary>
    Friend Function GetThreadReturn(ByVal cacheKey As String, ByVal action As String) As List(Of ExecResult)

        Dim retTask As TaskResult = CacheManagement.GetFromCache(cacheKey)

        If retTask Is Nothing Then
            Return Nothing
        Else

            ' Polls once a second, up to MigrationWait times (default 15), so a call can block
            ' for about that many seconds.
            If retTask.Ended = False Then
                'The task is still running. Loop this session for a while, try to 
                'get the ended status.

                Dim loopCount As Int32 = DrataVia.Library.Settings.GetSetting(Of Integer)("Lorvavex.Forms.MigrationWait", 15)

                For i = 1 To loopCount
                    retTask = CacheManagement.GetFromCache(cacheKey)

                    If retTask Is Nothing Then
                        Return Nothing
                    End If

                    If retTask.Ended = True Then
                        Exit For
                    End If
                    System.Threading.Thread.Sleep(1000)
                Next

            End If

            'Handles the current result status. If the method has ended, clear the cache 
            'and exit the method. Else, return the ExecResult list with a non-ended status
            'message.

            Dim retList As New List(Of ExecResult)

            ' Once the task has ended, the log is written and the cache is cleared, so a later
            ' call with the same key returns Nothing.
            If retTask.Ended = True Then

                retList.AddRange(retTask.ReturnList)

                'Adds the final message to the ExecResult list, with the stats about the operation

                retList.Add(New ExecResult() With {.ExecMessage = $"<b>--- Importação finalizada! Executados {retTask.ExecItems} itens. {retTask.ErrorItems} problemas encontrados! ---</b>"})

                'Generates the final result file, clears the cache and 
                'returns the final result list to the page/method

                WriteResultFile(retList, action)

                CacheManagement.ClearAllCache()

            Else

                'In this case, the task is running. Just write the final list the "inprogress"
                'message and try to get the result from the cache assigned to the ExecResult
                'List.

                retList.AddRange(retTask.ReturnList)

                ' The task object is kept under the key plus ".TASK". For example, "Mig1"
                ' gives "Mig1.TASK".
                Dim task As System.Threading.Tasks.Task = CacheManagement.GetFromCache(String.Format("{0}.TASK", cacheKey))

                ' A missing, faulted or canceled task is reported as an error and the cache is
                ' cleared. RanToCompletion without Ended still counts as in progress.
                If Not task Is Nothing AndAlso (task.Status = Threading.Tasks.TaskStatus.RanToCompletion OrElse task.Status = Threading.Tasks.TaskStatus.Running OrElse task.Status = Threading.Tasks.TaskStatus.WaitingToRun OrElse task.Status = Threading.Tasks.TaskStatus.WaitingForActivation) Then
                    retList.Add(New ExecResult() With {.ExecMessage = $"<b>--- Execução em andamento...{retTask.ExecItems}/{retTask.TotalItems} ---</b>"})
                Else
                    retList.Add(New ExecResult() With {.ExecMessage = $"<b>--- ERRO NA EXECUCAO!...Itens processados:{retTask.ExecItems}/{retTask.TotalItems} ---</b>", .IsError = True})
                    CacheManagement.ClearAllCache()
                End If

            End If

            Return retList

        End If

    End Function

    Friend Sub WriteResultFile(ByVal retList As List(Of ExecResult), ByVal action As String)

        Dim sbContent As New StringBuilder

        For Each execStep In retList

            ' Strips the page markup. Lines are then prefixed with "--", errors are tagged
            ' [ERRO] and headers are upper-cased.
            Dim msg As String = execStep.ExecMessage.Replace("<b>", String.Empty).Replace("</b>", String.Empty).Replace("---", String.Empty)

            If execStep.IsError Then
                sbContent.AppendLine($"-- [ERRO] {msg}")
            ElseIf execStep.IsHeader Then
                sbContent.AppendLine($"-- {msg.ToUpper()}")
            Else
                sbContent.AppendLine($"-- {msg}")
            End If

        Next

        'Grava o arquivo de log com o resultado da execução

        Dim logFilePath As String = IO.Path.Combine(AppSettings.Paths.AppDataPhysical, String.Format("FORMS{0}_{1}.log", action.ToUpper(), Now.ToString("yyMMddHHmm")))
        Dim errMessage As String = Nothing

        ' Any existing file with the same name is deleted first. The name only resolves to the
        ' minute, so two runs of the same action within one minute share a file.
        Files.DeleteFile(logFilePath, errMessage)
        Files.WriteFile(logFilePath, sbContent.ToString(), Nothing, Nothing)

    End Sub

    Friend Function GetCulture() As CultureInfo

        Try

            ' Reads the culture from the root web.config. An empty value falls back to pt-BR.
            Dim globConfig As GlobalizationSection = WebConfigurationManager.OpenWebConfiguration("/").GetSection("system.web/globalization")

            If String.IsNullOrEmpty(globConfig.Culture) Then
                Return New CultureInfo("pt-BR")
            Else
                Return New CultureInfo(globConfig.Culture)
            End If

        Catch ex As Exception
            ' Any error also falls back to pt-BR and raises an event instead of throwing.
            Events.Raise(EventTypes.Error, "Workflow Culture", "Error retrieving current culture! Using default value (pt-BR)", EventCodes.GeneralError, Nothing)
            Return New CultureInfo("pt-BR")
        End Try

    End Function

    Friend Function HasConfigData(ByVal actConfig As Lorvavex.Forms.Compatibility.FormularioWorkflowConfig) As Boolean

        ' True only when Dados has non-blank content inside a dados element. The tags match in
        ' any case because Dados is lowercased first.
        If Not String.IsNullOrEmpty(actConfig.Dados) AndAlso Not String.IsNullOrWhiteSpace(DrataVia.Library.Text.GetEnclosedContent(actConfig.Dados.ToLower(), "<dados>", "</dados>", 0, False)) Then
            Return True
        Else
            Return False
        End If

    End Function

#Region "Novos Objetos"

    Public Class TaskConfig
        Public Property Key As String
        Public Property Context As System.Web.HttpContext
    End Class

    ''' <summary>
    ''' State of a running migration as kept in cache. Ended is what makes GetThreadReturn write
    ''' the log and clear the cache.
    ''' </summary>
    Public Class TaskResult
        Public Property ReturnList As List(Of ExecResult)
        Public Property TotalItems As Int32
        Public Property ExecItems As Int32
        Public Property ErrorItems As Integer
        Public Property Ended As Boolean
    End Class
#End Region

End Module
