Imports DrataVia.DataAccess
Imports DrataVia.DataAccess.Controls
Imports DrataVia.DataMapper
Imports DrataVia.Library
Imports DrataVia.Objects
Imports DrataVia.WFWorkflow.Domain.Helpers
Imports DrataVia.WFWorkflow.Domain.Tools
Imports DrataVia.WFWorkflow.Domain.Services
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.Monitoring
Imports DrataVia.WFWorkflow.Objects.MarkerList
Imports System.Data
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Web

Namespace Markers
#Region "Public"
    ''' <summary>
    '''    Métodos responsáveis por atualizar os Markers
    ''' </summary>
    Public Module MarkersUpdate
        ''' <summary>
        ''' Shared by UpdateMarkerValues and ResetMarkerValues. An async refresh only holds it while
        ''' checking and starting the task; the task itself runs outside the lock.
        ''' </summary>
        Private objMakerUpdate As New Object
        ''' <summary>
        '''  Faz a checagem se deve atualizar o marker ou não, se foi marcado como atualização essa é feito,
        '''  Se for marcado como não atualizar não é feito essa atualização. Marcar como não atualiar utilizar pouco
        '''  processamento
        ''' </summary>
        Friend Sub CheckOnlineUpdate(ByVal markerConfig As Configuracao, forceUpdate As Boolean)
            Dim updateVerifier As New UpdateCheck(markerConfig)

            If forceUpdate OrElse updateVerifier.HasOnlineUpdate() Then
                updateVerifier.UpdateValues(False, Not forceUpdate)
            End If
        End Sub


        Friend Function UpdateMarkerValues(markerName As String, runAsync As Boolean) As Boolean
            SyncLock objMakerUpdate
                ' Checamos se a tarefa de atualização já está em execução
                If runAsync Then
                    If Library.CacheManagement.CacheContains(String.Format("LORVAVEX.MARKERUPDATE.EXEC.{0}", markerName)) Then
                        Dim updateTask As Task = DirectCast(CacheManagement.GetFromCache(String.Format("LORVAVEX.MARKERUPDATE.EXEC.{0}", markerName)), Task)

                        ' Only a task that has not completed blocks a new start. A finished or faulted
                        ' task in the cache is replaced by a new one.
                        If updateTask IsNot Nothing AndAlso Not updateTask.IsCompleted Then
                            Return False
                        End If
                    End If

                    ' markerName is passed as the task state Object, which is why UpdateMarker
                    ' takes an Object. LongRunning gives the refresh its own thread instead of a
                    ' pool thread.
                    CacheManagement.SaveToCache(String.Format("LORVAVEX.MARKERUPDATE.EXEC.{0}", markerName), Task.Factory.StartNew(AddressOf UpdateMarker, markerName, CancellationToken.None, TaskCreationOptions.LongRunning, TaskScheduler.Default))
                Else
                    ' A synchronous refresh runs inside the lock, so other updates and resets wait
                    ' until the stored procedure returns.
                    UpdateMarker(markerName)
                End If
            End SyncLock

            ' Also returned when ExecUpdateMarker skipped the procedure because of the interval
            ' key.
            Return True
        End Function

        Private Sub UpdateMarker(parName As Object)
            Dim markerName As String = CStr(parName)

            ' Exceptions are logged and swallowed, so the task never faults and callers never see
            ' the failure.
            Try
                ExecUpdateMarker(markerName)
                ' LastUpdated is stamped even when ExecUpdateMarker skipped the procedure inside
                ' the minimum interval.
                Dim markerExec = DBContext.GetItem(Of MarkerExec)(markerName, Nothing, Nothing)

                If markerExec IsNot Nothing Then
                    markerExec.LastUpdated = Now
                    DBContext.UpdateItem(markerExec, Nothing)
                Else
                    markerExec = New MarkerExec(markerName, "MARKER")
                    DBContext.AddItem(markerExec, Nothing)
                End If


            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Update Markers Values", String.Format("Could not update marker {0}", markerName) & vbCrLf & ex.ToString(), EventCodes.Markers_ErrorUpdatingKSF, Nothing)
            End Try

        End Sub

        Private Sub ExecUpdateMarker(markerName As String)
            ' This key differs from the "LORVAVEX.MARKERUPDATE.EXEC" task key. It limits how often
            ' the procedure runs, not whether a task is running.
            If Not Library.CacheManagement.CacheContains(String.Format("Exec.MarkerUpdate.{0}", markerName)) Then


                ' The key is set before the procedure runs, so a failed run still blocks retries
                ' until it expires. With the default of 15 minutes the lifetime is 900 seconds.
                Library.CacheManagement.SaveToCache($"Exec.MarkerUpdate.{markerName}", True, CInt(Settings.MinUpdateInterval().TotalSeconds), Nothing)

                Dim commandDB As New DACommand
                With commandDB
                    .CommandText = "wpr_UpdateMarkerValues"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add(New DAParameter("@MARKERNAME", markerName, DATypes.typeString))
                End With
                DAContext.ExecuteNonQuery("WFWorkflow", commandDB, "")
            End If
        End Sub

        ''' <summary>
        ''' Takes the same lock but ignores the interval key and does not set it, so a reset can run
        ''' right after an update.
        ''' </summary>
        Friend Sub ResetMarkerValues(markerName As String)
            SyncLock objMakerUpdate
                Try
                    Dim commandDB As New DACommand
                    With commandDB
                        .CommandText = "wpr_ResetALLMarkerValues"
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.Add(New DAParameter("@MARKERNAME", markerName, DATypes.typeString))
                    End With
                    DAContext.ExecuteNonQuery("WFWorkflow", commandDB, "")

                    Dim markerExec = DBContext.GetItem(Of MarkerExec)(markerName, Nothing, Nothing)

                    If markerExec IsNot Nothing Then
                        markerExec.LastUpdated = Now
                        DBContext.UpdateItem(markerExec, Nothing)
                    Else
                        markerExec = New MarkerExec(markerName, "MARKER")
                        DBContext.AddItem(markerExec, Nothing)
                    End If
                Catch ex As Exception
                    Events.Raise(EventTypes.Error, "Update Markers Values", String.Format("Could not update marker {0}", markerName) & vbCrLf & ex.ToString(), EventCodes.Markers_ErrorUpdatingKSF, Nothing)
                End Try


            End SyncLock
        End Sub

        Public Sub SaveUpdateConfig(config As MarkerUpdateConfig)
            ' Only one record exists (alias and id 1), so saving overwrites the previous schedule.
            Dim configInfo = LorvavexConfig.GetInfo("ZURIMARKERUPDATECONFIG", 1)

            If configInfo Is Nothing Then
                configInfo = New Objects.LorvavexConfig
            End If

            With configInfo
                .ConfigAlias = "ZURIMARKERUPDATECONFIG"
                .ConfigData = Newtonsoft.Json.JsonConvert.SerializeObject(config)
                .ConfigType = "ZURIMARKERUPDATECONFIG"
                .ConfigId = 1
            End With
            LorvavexConfig.SaveInfo(configInfo)
        End Sub
        Public Function GetUpdateConfig() As MarkerUpdateConfig
            Dim configInfo = LorvavexConfig.GetInfo("ZURIMARKERUPDATECONFIG", 1)

            If configInfo Is Nothing Then
                ' With no saved record, a default-constructed config is returned instead of
                ' Nothing.
                Return New MarkerList.MarkerUpdateConfig
            Else
                Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of MarkerList.MarkerUpdateConfig)(configInfo.ConfigData)
            End If
        End Function

    End Module

#End Region
    ''' <remarks>
    '''  Ao adicionar uma configuração adicionar propagação dela nas controllers de marker
    ''' </remarks>
    Public Module Settings
        ''' <summary>
        ''' Informa se o sistema possui marker com atualização global
        ''' </summary>
        Friend Function HasGlobalOnlineMarkers() As Boolean
            Return Library.Settings.GetSetting(Of Boolean)("Lorvavex.Markers.HasGlobalOnlineMarkers", False)
        End Function

        ''' <summary>
        '''  Tempo de atualização do serviço de marker (tenta chamar a atualização do marker com esse
        '''  intervalo de tempo, mas não quer dizer que ocorra sempre (validações)
        ''' </summary>
        Friend Function ServiceUpdateTimespan() As TimeSpan
            ' Applies when the setting is absent. The default is 1 hour.
            Return If(Dados.GetTimespanFromConfig("Lorvavex.Markers.UpdateTimespan"), New TimeSpan(1, 0, 0))
        End Function

        ''' <summary>
        '''  Tempo máximo que se espera do serviço trabalhando (durante a execução do serviço ele marca um flag
        '''  para identificar que o mesmo está trabalhando). Se esse tempo estourar é executado um alerta.
        '''  Esse tempo deve ser superior NA MAIORIA das execuções do marker.
        ''' </summary>
        Friend Function ServiceMaxProcessingTime() As TimeSpan
            Return If(Dados.GetTimespanFromConfig("Lorvavex.Markers.MaxElapsedTime"), New TimeSpan(0, 10, 0))
        End Function

        ''' <summary>
        ''' Obtém a configuração de cache de marker
        ''' </summary>
        ''' <remarks>Se configurado com valor menor ou igual a 0 o marker não utiliza cache</remarks>
        Friend Function CacheTimespan() As TimeSpan
            ' The fallback order is Lorvavex.Markers.CacheTime, then WFWorkflow.MarkerCacheTime,
            ' then 30 minutes.
            Dim cacheSpan = Dados.GetTimespanFromConfig("Lorvavex.Markers.CacheTime")

            If cacheSpan Is Nothing OrElse Not cacheSpan.HasValue Then
                cacheSpan = Dados.GetTimespanFromConfig("WFWorkflow.MarkerCacheTime")
            End If

            If cacheSpan Is Nothing OrElse Not cacheSpan.HasValue Then
                Return New TimeSpan(0, 30, 0)
            End If

            ' A configured value of zero or less is returned as is, and UseCache then turns
            ' caching off.
            Return cacheSpan.Value
        End Function


        ''' <summary>
        ''' Tempo mínimo para que o sistema possa re-atualizar a marker. Caso tenha sido fei-ta esta ação esse é o tempo que o sistema espera para liberar a re atualização
        ''' </summary>
        Friend Function MinValueUpdateInterval() As TimeSpan?
            ' Unlike MinUpdateInterval, this has no default and returns Nothing when the setting
            ' is unset.
            Return Dados.GetTimespanFromConfig("Lorvavex.Markers.MinValueUpdateTimespan")
        End Function

        ''' <summary>
        '''  Tempo mínimo para que o sistema possa re-atualizar a marker. Caso tenha sido fei-ta esta ação esse é o tempo que o sistema espera para liberar a re atualização
        ''' </summary>
        Friend Function MinUpdateInterval() As TimeSpan
            ' ExecUpdateMarker turns this into whole seconds for the cache lifetime.
            Return If(Dados.GetTimespanFromConfig("Lorvavex.Markers.MinUpdateTimespan"), New TimeSpan(0, 15, 0))
        End Function

        Friend Function UseCache() As Boolean
            Return CacheTimespan().TotalSeconds > 0
        End Function

        Friend Function WaitMarkerExecute() As Boolean
            Return Library.Settings.GetSetting(Of Boolean)("Lorvavex.Markers.WaitMarkerExecution", False)
        End Function

        Friend Function MarkerUpdateWindowStart() As TimeSpan
            ' The defaults are 20:00 to 08:00, so the window crosses midnight and the start is
            ' later than the end.
            Return If(Dados.GetTimespanFromConfig("Lorvavex.Markers.MarkerUpdateWindowStart"), New TimeSpan(20, 0, 0))
        End Function

        Friend Function MarkerUpdateWindowEnd() As TimeSpan
            Return If(Dados.GetTimespanFromConfig("Lorvavex.Markers.MarkerUpdateWindowEnd"), New TimeSpan(8, 0, 0))
        End Function


        Friend Function UseTotalHours() As Boolean
            Return Library.Settings.GetSetting(Of Boolean)("Lorvavex.Markers.PrazoFull", False)
        End Function
    End Module

    ''' <summary>
    ''' Configuração do Marker (coisa ruim, uma pra cada parâmetro passado to method REST)
    ''' </summary>
    Friend Class ListConfig
        Public Property Key As String
        Public Property MarkerConfig As MarkerList.Configuracao
        Public Property Filters As IEnumerable(Of FiltroListagem)
        Public Property MaximumRows As Integer
        Public Property StartRowIndex As Integer
        Public Property Context As HttpContext
        Public Property SleepSeconds As Integer
        Public Property WaitKey As String
    End Class

    Friend Class MarkerListRequests
        Public Property ListType As ListTypes
        Public Property HasCounter As Boolean
        Public Property HasSteps As Boolean
        Public Property OnlyLastValues As Boolean
        Public Enum ListTypes
            Full
            Active
            Finished
        End Enum
    End Class

    ''' <summary>
    ''' Marked Serializable so lists of results can be serialized with their element type.
    ''' </summary>
    <Serializable()>
    Public Class WaitingResults(Of T)
        Inherits List(Of T)

    End Class
End Namespace
