' Runs dashboard analytics queries (step times, step re-executions, started and closed items)
' through AnalyticsManager, each with an optional date range and process filter, and stores a
' per-content dashboard configuration as JSON in LorvavexConfig behind a cache. Each query has two
' overloads: one takes process ids as a semicolon-separated string, parsed by GetProcesses, and
' one takes integers directly. Reads of the configuration go to the cache first; saves and deletes
' evict the cache entry so the next read reloads from storage.
Imports Newtonsoft.Json
Imports DrataVia.Library
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Analytics

Namespace Analytics
    Public Class AnalyticsDashboard
        ''' <summary>
        ''' String overload: the text is turned into distinct integer ids before the same
        ''' AnalyticsManager call the integer overload makes.
        ''' </summary>
        Friend Shared Function ListStepsTime(processIds As String, Optional startDate As Date? = Nothing, Optional endDate As Date? = Nothing) As IEnumerable(Of StepsExec)
            Return AnalyticsManager.ListStepsTime(startDate, endDate, GetProcesses(processIds))
        End Function
        Friend Shared Function ListStepsTime(Optional startDate As Date? = Nothing, Optional endDate As Date? = Nothing, Optional processIds As IEnumerable(Of Integer) = Nothing) As IEnumerable(Of StepsExec)
            Return AnalyticsManager.ListStepsTime(startDate, endDate, processIds)
        End Function

        Friend Shared Function ListStepsReexec(processIds As String, Optional startDate As Date? = Nothing, Optional endDate As Date? = Nothing) As IEnumerable(Of StepsReexec)
            Return AnalyticsManager.ListStepsReexec(startDate, endDate, GetProcesses(processIds))
        End Function
        Friend Shared Function ListStepsReexec(Optional startDate As Date? = Nothing, Optional endDate As Date? = Nothing, Optional processIds As IEnumerable(Of Integer) = Nothing) As IEnumerable(Of StepsReexec)
            Return AnalyticsManager.ListStepsReexec(startDate, endDate, processIds)
        End Function

        Friend Shared Function ListStartedItems(processIds As String, Optional startDate As Date? = Nothing, Optional endDate As Date? = Nothing) As IEnumerable(Of StartedItems)
            Return AnalyticsManager.ListStartedItems(startDate, endDate, GetProcesses(processIds))
        End Function
        Friend Shared Function ListStartedItems(Optional startDate As Date? = Nothing, Optional endDate As Date? = Nothing, Optional processIds As IEnumerable(Of Integer) = Nothing) As IEnumerable(Of StartedItems)
            Return AnalyticsManager.ListStartedItems(startDate, endDate, processIds)
        End Function

        Friend Shared Function ListClosedItems(processIds As String, Optional startDate As Date? = Nothing, Optional endDate As Date? = Nothing) As IEnumerable(Of ClosedItems)
            Return AnalyticsManager.ListClosedItems(startDate, endDate, GetProcesses(processIds))
        End Function
        Friend Shared Function ListClosedItems(Optional startDate As Date? = Nothing, Optional endDate As Date? = Nothing, Optional processIds As IEnumerable(Of Integer) = Nothing) As IEnumerable(Of ClosedItems)
            Return AnalyticsManager.ListClosedItems(startDate, endDate, processIds)
        End Function

        ''' <summary>
        ''' Returns Nothing for blank input, the same as omitting the filter in the integer
        ''' overloads. Parts that are not numeric are skipped and repeated ids are kept once, so
        ''' "3;5;x;3" yields 3 and 5 in that order.
        ''' </summary>
        Private Shared Function GetProcesses(processIds As String) As IEnumerable(Of Integer)
            If String.IsNullOrWhiteSpace(processIds) Then
                Return Nothing
            End If

            Dim processIdsList As New List(Of Integer)
            For Each processId In processIds.Split(";"c)
                ' The duplicate check runs on the converted value, so "07" and "7" count as one
                ' id; a numeric part beyond Integer range makes CInt throw.
                If IsNumeric(processId) AndAlso Not processIdsList.Contains(CInt(processId)) Then
                    processIdsList.Add(CInt(processId))
                End If
            Next

            Return processIdsList
        End Function

        Public Shared Function GetConfigInfo(contentId As Integer) As DashboardConfig
            ' Read-through cache: a hit returns the cached object without touching storage.
            Dim configInfo As DashboardConfig = CType(CacheManagement.GetFromCache(GetCacheKey(contentId)), DashboardConfig)
            If configInfo IsNot Nothing Then
                Return configInfo
            End If

            Dim lorvavexConfigInfo As Objects.LorvavexConfig = LorvavexConfig.GetInfo(GetConfigPrefix(), contentId)
            ' A missing record or empty JSON returns Nothing without caching anything, so every
            ' later call queries storage again.
            If lorvavexConfigInfo Is Nothing OrElse String.IsNullOrWhiteSpace(lorvavexConfigInfo.ConfigData) Then
                Return Nothing
            End If

            configInfo = JsonConvert.DeserializeObject(Of DashboardConfig)(lorvavexConfigInfo.ConfigData)
            ' The cached entry stays until SaveConfigInfo or DeleteConfigInfo removes it.
            CacheManagement.SaveToCache(GetCacheKey(contentId), configInfo)
            Return configInfo
        End Function

        Public Shared Sub DeleteConfigInfo(contentId As Integer)
            LorvavexConfig.DeleteInfo(GetConfigPrefix(), contentId)
            CacheManagement.RemoveFromCache(GetCacheKey(contentId))
        End Sub

        Public Shared Sub SaveConfigInfo(configInfo As DashboardConfig)
            ' ContentId becomes ConfigId, and the shared prefix becomes ConfigType, so
            ' GetConfigInfo and DeleteConfigInfo address this record with the same two values.
            Dim lorvavexConfigInfo As New Objects.LorvavexConfig With {.ConfigType = GetConfigPrefix(), .ConfigData = JsonConvert.SerializeObject(configInfo), .ConfigId = configInfo.ContentId}
            LorvavexConfig.SaveInfo(lorvavexConfigInfo)
            ' The entry is evicted rather than overwritten; the next GetConfigInfo reloads it from
            ' storage.
            CacheManagement.RemoveFromCache(GetCacheKey(configInfo.ContentId))
        End Sub

        Public Shared Function GetCacheKey(contentId As Integer) As String
            ' Content 42 gives "ANALYTICS.DASHBOARD.CFG.42".
            Return $"{GetConfigPrefix()}.CFG.{contentId}"
        End Function

        Public Shared Function GetConfigPrefix() As String
            ' The same prefix is both the stored config type and the root of every cache key.
            Return "ANALYTICS.DASHBOARD"
        End Function
    End Class

End Namespace
