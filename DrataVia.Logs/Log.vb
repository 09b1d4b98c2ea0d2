' Stores, reads, lists and purges application log records, and deletes old log files from disk.
' The public static methods forward to one shared private instance that works through the data
' mapper. That instance may map the log record type to a configured connection alias when it is
' created. It catches failures, raises an error event and returns -1, False, 0 or Nothing instead
' of throwing. Purging computes one cut date from the configured days to keep, deletes older
' database rows with raw SQL, then deletes old files in the folder named by the application
' configuration file.
Imports System.Text
Imports System.Xml.XPath
Imports DrataVia.Library
Imports DrataVia.DataAccess
Imports DrataVia.Objects
Imports DrataVia.DataAccess.Controls
Imports DrataVia.Library.CacheManagement
Imports DrataVia.Monitoring
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces

Public Class Log

    ''' <summary>
    ''' Setting name read once, when the type is first used; changing the setting later has no
    ''' effect until the process restarts.
    ''' </summary>
    Private Const LogDaysToKeepKey As String = "WFFramework.Logs.DaysToKeep"
    Private Const DefaultDaysToKeep As Integer = 42
    ''' <summary>
    ''' Retention values below this turn purging off rather than deleting almost everything.
    ''' </summary>
    Private Const MinDaysKeepLog As Integer = 7
    Private Const PurgeLogCategory As String = "PurgeOutdatedLogs"

    ''' <summary>
    ''' Created during type initialization, so its constructor, including any connection alias
    ''' mapping, runs before the first call through this facade.
    ''' </summary>
    Private Shared _LogManagement As New LogManagement
    Private Shared _DaysToKeep As Integer = Settings.GetSetting(LogDaysToKeepKey, DefaultDaysToKeep)

    Public Shared ReadOnly Property DaysToKeep As Integer
        Get
            Return Log._DaysToKeep
        End Get
    End Property

    Public Shared Function AddLog(ByVal LogInfo As LogMessage) As Integer
        Return _LogManagement.AddLog(LogInfo)
    End Function

    Public Shared Function DeleteLog(ByVal LogId As Integer) As Boolean
        Return _LogManagement.DeleteLog(LogId)
    End Function

    Public Shared Function DeleteLog(Optional ByVal startDate As Date? = Nothing,
                                     Optional ByVal endDate As Date? = Nothing,
                                     Optional ByVal category As String = Nothing,
                                     Optional ByVal eventType As Integer = Nothing) As Integer
        ' An omitted date arrives at LogManagement as missing, so that side of the range is open.
        Return _LogManagement.DeleteLog(startDate, endDate, category, eventType)
    End Function

    Public Shared Function GetLog(ByVal Id As Integer) As LogMessage
        Return _LogManagement.GetLog(Id)
    End Function

    Public Shared Function UpdateLog(ByVal LogInfo As LogMessage) As Boolean
        Return _LogManagement.UpdateLog(LogInfo)
    End Function

    ''' <summary>
    ''' The IList arguments are converted to List(Of ISortCriteria) and FilterItem at this call, so
    ''' they must hold those runtime types. Other types fail here, outside the inner error handling.
    ''' </summary>
    Public Shared Function ListLog(Optional ByVal SortFields As IList = Nothing, Optional ByVal ListFilters As IList = Nothing) As IEnumerable(Of LogMessage)
        Return _LogManagement.ListLog(SortFields, ListFilters)
    End Function

    Public Shared Function ListLogMessages(Optional ByVal SortColumn As String = Nothing,
                                           Optional ByVal SortDirection As String = Nothing,
                                           Optional ByVal Category As String = Nothing,
                                           Optional ByVal LogType As Integer = Nothing,
                                           Optional ByVal StartDate As Nullable(Of Date) = Nothing,
                                           Optional ByVal EndDate As Nullable(Of Date) = Nothing,
                                           Optional ByVal MaximumRows As Integer = Nothing,
                                           Optional ByVal StartRowIndex As Integer = Nothing) As IEnumerable(Of LogMessage)

        Return _LogManagement.ListLogMessages(SortColumn, SortDirection, _
                                            Category, LogType, StartDate, EndDate, _
                                            MaximumRows, StartRowIndex)

    End Function

    ''' <summary>
    ''' Returns the distinct category values; a blank pattern lists every category.
    ''' </summary>
    Public Shared Function ListLogCategories(ByVal SearchPattern As String) As System.Collections.IEnumerable
        Return _LogManagement.ListLogCategories(SearchPattern)
    End Function

    ''' <summary>
    ''' Example: with DaysToKeep 42 the result is local midnight 42 days before today; with 6, 0 or
    ''' a negative value it is Nothing and no purge runs.
    ''' </summary>
    Public Shared Function GetLogsCutDate() As Nullable(Of DateTimeOffset)
        If DaysToKeep >= MinDaysKeepLog Then
            ' Today has local kind, so the offset is the machine's current local offset and the
            ' cut point is that local midnight.
            Return New DateTimeOffset(Today.AddDays(-DaysToKeep))
        End If
        'Purge disable (DaysToKeep < MinDaysKeepLog)
        Return Nothing
    End Function

    Public Shared Sub PurgeOutdatedLogs(Optional ByVal logger As Action(Of String, String, Exception) = Nothing)
        Dim cutdate As Nullable(Of DateTimeOffset) = GetLogsCutDate()
        If cutdate.HasValue Then
            If logger IsNot Nothing Then
                ' The logger is started asynchronously through BeginInvoke, so the purge never
                ' waits for it, and messages need not arrive in the order they were sent.
                logger.BeginInvoke(PurgeLogCategory, $"Purging logs older than {cutdate.Value.ToString("o")}", Nothing, Nothing, Nothing)
            End If
            ' Database rows are purged before files; the file purge does not depend on the row
            ' count.
            Dim purgeLogRegisters = PurgeDatabaseOutdatedLogs(cutdate.Value, logger)
            Dim purgeLogFiles = PurgeOudatedLogFiles(cutdate.Value, logger)
            If logger IsNot Nothing Then
                logger.BeginInvoke(PurgeLogCategory, $"Purged {purgeLogRegisters} log records and {purgeLogFiles} log files older than {cutdate.Value.ToString("o")}", Nothing, Nothing, Nothing)
            End If
        Else
            If logger IsNot Nothing Then
                logger.BeginInvoke(PurgeLogCategory,
                                   $"No purge cut date available. Days to keep is set to {DaysToKeep} days. Anything lower than {MinDaysKeepLog} disables the log purge.",
                                   Nothing, Nothing, Nothing)
            End If
        End If
    End Sub

    Public Shared Function PurgeDatabaseOutdatedLogs(ByVal cutdate As DateTimeOffset, Optional ByVal logger As Action(Of String, String, Exception) = Nothing) As Integer
        ' The fixed lower bound keeps the range closed on both sides. The helper widens the end
        ' date to 23:59:59 of its day, so rows stamped any time on the cut day itself are deleted
        ' too.
        Return DeleteLog(New Date(1900, 1, 1), cutdate.DateTime)
    End Function

    Public Shared Function PurgeOudatedLogFiles(ByVal cutdate As DateTimeOffset, Optional ByVal logger As Action(Of String, String, Exception) = Nothing) As Integer
        Try
            Dim logFilesPath As String = GetLogFilePath()
            If logger IsNot Nothing Then
                logger.BeginInvoke(PurgeLogCategory, $"Log files path [{If(logFilesPath, String.Empty)}]", Nothing, Nothing, Nothing)
            End If
            If Not String.IsNullOrWhiteSpace(logFilesPath) Then
                If IO.Directory.Exists(logFilesPath) Then
                    ' Only .log files directly in the folder are considered; subfolders are left
                    ' untouched.
                    Dim logFiles() As String = IO.Directory.GetFiles(logFilesPath, "*.log", IO.SearchOption.TopDirectoryOnly)
                    If logFiles IsNot Nothing Then
                        Dim deletedfilecount As Integer = 0
                        For Each logPath In logFiles
                            'local file time UTC
                            'Avoiding file deletion dependent of the current system timezone 
                            Try
                                ' The UTC write time becomes a zero-offset DateTimeOffset.
                                ' DateTimeOffset comparison uses UTC instants, so the result does
                                ' not depend on the machine's time zone.
                                Dim fileLastWriteTime As DateTimeOffset = IO.File.GetLastWriteTimeUtc(logPath)
                                If fileLastWriteTime < cutdate Then
                                    ' A file that cannot be read or deleted is skipped by the
                                    ' inner handler and is not counted.
                                    IO.File.Delete(logPath)
                                    deletedfilecount += 1
                                End If
                            Catch ex As Exception
                                'Just proceeding to the next file
                            End Try
                        Next
                        Return deletedfilecount
                    End If
                End If
            End If

        Catch ex As Exception
            'just fails on purge file logs
        End Try
        ' Reached when no path is configured, the folder is missing, or any outer step throws,
        ' such as a malformed configuration file.
        Return 0
    End Function

    Public Shared Function GetLogFilePath() As String

        'Implementation derived from log provider defined in app config file 
        'System.web -> healthMonitoring -> providers -> add name="LogFileProvider" LogPath="{path}"
        Dim currentAppConfigFile As String = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile

        If Not String.IsNullOrWhiteSpace(currentAppConfigFile) Then
            If IO.File.Exists(currentAppConfigFile) Then
                ' Matches only an add element named LogFileProvider that also carries a LogPath
                ' attribute, so a provider entry without the attribute yields Nothing.
                Dim logProviderElement As XElement = XDocument.Load(currentAppConfigFile).XPathSelectElement("/configuration/system.web/healthMonitoring/providers/add[@name='LogFileProvider'][@LogPath]")
                If logProviderElement IsNot Nothing Then
                    Return logProviderElement.Attribute("LogPath")?.Value
                End If
            End If
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Performs the data work behind the static facade. Each method catches its own exceptions,
    ''' raises an error event, and returns a sentinel value instead of throwing.
    ''' </summary>
    Private Class LogManagement

        ''' <summary>
        ''' Alias used by raw SQL deletes; it stays at its default unless the constructor finds a
        ''' non-blank setting.
        ''' </summary>
        Private ReadOnly _ConnectionAlias As String = "WFFramework"

        Public Sub New()
            Dim ConnectionAlias As String = Settings.GetSetting("WFFramework.ConnectionAlias", String.Empty)
            If Not String.IsNullOrWhiteSpace(ConnectionAlias) Then
                ' Registers the alias for the log record type so mapper calls use the same
                ' connection as the raw delete command.
                DBContext.AddConnStringMapping(GetType(LogMessage).FullName, ConnectionAlias)
                _ConnectionAlias = ConnectionAlias
            End If
        End Sub

        ''' <summary>
        '''     AddLog
        ''' </summary>
        Public Function AddLog(ByVal LogInfo As LogMessage) As Integer
            Try
                DBContext.AddItem(LogInfo)
                ' Returns whatever Id the object holds after AddItem; -1 marks a failure.
                Return LogInfo.Id
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Log Management", "AddLog Error : " & ex.Message, EventCodes.Err_ObjectMapper, ex)
                Return -1
            End Try
        End Function

        ''' <summary>
        '''     DeleteLog
        ''' </summary>
        Public Function DeleteLog(ByVal LogId As Integer) As Boolean
            Try
                ' Returns True whenever DeleteItem does not throw, whether or not a matching row
                ' existed.
                DBContext.DeleteItem(Of LogMessage)(LogId.ToString, String.Empty, False)
                Return True
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Log Management", "DeleteLog Error : " & ex.Message, EventCodes.Err_ObjectMapper, ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Each supplied criterion narrows the delete, and all of them must match. Returns the
        ''' number of rows removed. Returns 0 when nothing is removed, when no criterion is given,
        ''' or on error, so callers cannot tell failure from an empty match.
        ''' </summary>
        Public Function DeleteLog(Optional ByVal startDate As Date? = Nothing,
                                  Optional ByVal endDate As Date? = Nothing,
                                  Optional ByVal category As String = Nothing,
                                  Optional ByVal eventType As Integer = Nothing) As Integer
            Dim sb As StringBuilder
            ' The always-true condition lets every later filter be appended uniformly with AND.
            sb = New StringBuilder("DELETE from WFLOG_LOGMESSAGE where 1=1 ")
            Dim cmd As New DACommand
            Try

                ' With no criteria the statement would empty the whole table, so it is never run.
                ' An eventType of 0 counts as absent, because Nothing for Integer is 0.
                If Not startDate.HasValue And
                   Not endDate.HasValue And
                   String.IsNullOrWhiteSpace(category) And
                   eventType = Nothing Then
                    Return 0
                End If

                If startDate.HasValue Then
                    sb.Append("AND LOG_D_TIMESTAMP >= @startDate ")
                    ' The start is truncated to midnight, so the whole start day is included.
                    Dim startDateParam As New DAParameter("@startDate", startDate.Value.Date, DATypes.DADateTime)
                    cmd.Parameters.Add(startDateParam)
                End If
                If endDate.HasValue Then
                    ' Example: an end date at 14:30 on some day becomes 23:59:59 of that same day.
                    endDate = endDate.Value.Date.AddHours(23).AddMinutes(59).AddSeconds(59) 'Include the whole day pick 
                    sb.Append("AND LOG_D_TIMESTAMP <=  @endDate ")
                    Dim endDateParam As New DAParameter("@endDate", endDate, DATypes.DADateTime)
                    cmd.Parameters.Add(endDateParam)
                End If

                If Not String.IsNullOrWhiteSpace(category) Then
                    sb.Append("AND LOG_C_CATEGORY LIKE @category ")
                    ' The value is wrapped in % on both sides, so the match is a substring match;
                    ' any LIKE wildcards inside the category also act as wildcards.
                    Dim categoryParam As New DAParameter("@category", "%" & category & "%", DATypes.DAVARCHAR)
                    cmd.Parameters.Add(categoryParam)
                End If

                ' Event type 0 can never be used as a filter, since it is indistinguishable from
                ' an omitted value.
                If Not eventType = Nothing Then
                    sb.Append("AND LOG_N_TYPE = @eventType ")
                    Dim eventTypeParam As New DAParameter("@eventType", eventType, DATypes.DAInt)
                    cmd.Parameters.Add(eventTypeParam)
                End If

                cmd.CommandText = sb.ToString()

                ' This raw command runs against the same alias as the mapping registered in the
                ' constructor.
                Dim rowCount As Integer = DAContext.ExecuteNonQuery(_ConnectionAlias, cmd, "")
                ' Cached list results for log records would still show the deleted rows, so the
                ' list cache is cleared after every executed delete.
                DBContext.ClearListCache(GetType(LogMessage))

                ' A zero or negative count from the command is reported as 0.
                If rowCount > 0 Then
                    Return rowCount
                End If

                Return 0

            Catch ex As Exception
                Events.Raise(EventTypes.Error, "LogAudit Management", "DeleteLog Error : " & ex.Message, EventCodes.Err_ObjectMapper, ex)
                Return 0
            End Try
        End Function

        ''' <summary>
        '''     GetLog
        ''' </summary>
        Public Function GetLog(ByVal Id As Integer) As LogMessage
            Try
                Return (DBContext.GetItem(Of LogMessage)(Id))
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Log Management", "GetLog Error : " & ex.Message, EventCodes.Err_ObjectMapper, ex)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        '''     UpdateLog
        ''' </summary>
        Public Function UpdateLog(ByVal LogInfo As LogMessage) As Boolean
            Try
                DBContext.UpdateItem(LogInfo)
                Return True
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Log Management", "UpdateLog Error : " & ex.Message, EventCodes.Err_ObjectMapper, ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Passes sorting and filtering straight to the mapper; returns Nothing on error rather
        ''' than an empty sequence.
        ''' </summary>
        Public Function ListLog(Optional ByVal SortFields As List(Of ISortCriteria) = Nothing,
                                Optional ByVal ListFilter As FilterItem = Nothing) As IEnumerable(Of LogMessage)
            Try
                Return DBContext.ListItems(Of LogMessage)(SortFields, ListFilter)
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Log Management", "ListLog Error : " & ex.Message, EventCodes.Err_ObjectMapper, ex)
                Return Nothing
            End Try
        End Function

        Public Function ListLogMessages(Optional ByVal SortColumn As String = Nothing,
                                        Optional ByVal SortDirection As String = Nothing,
                                        Optional ByVal Category As String = Nothing,
                                        Optional ByVal LogType As Integer = Nothing,
                                        Optional ByVal StartDate As Nullable(Of Date) = Nothing,
                                        Optional ByVal EndDate As Nullable(Of Date) = Nothing,
                                        Optional ByVal MaximumRows As Integer = Nothing,
                                        Optional ByVal StartRowIndex As Integer = Nothing) As IEnumerable(Of LogMessage)

            Try

                ' Without a start date the listing begins at today's midnight.
                If Not StartDate.HasValue OrElse _
                    Not StartDate.HasValue Then

                    StartDate = Now.Date
                End If
                If Not EndDate.HasValue OrElse _
                    Not EndDate.HasValue Then

                    ' Without an end date the listing stops at 23:59:59 today, so omitting both
                    ' dates lists only today's entries. A supplied EndDate is used as given and is
                    ' not widened to the end of its day.
                    EndDate = Now.Date.AddHours(23).AddMinutes(59).AddSeconds(59)
                End If

                Dim SortFields As New List(Of ISortCriteria)
                If Not String.IsNullOrWhiteSpace(SortColumn) Then
                    ' Descending applies only when the trimmed, lower-cased direction is exactly
                    ' "desc": "DESC " sorts descending, while "descending" sorts ascending.
                    If Not String.IsNullOrWhiteSpace(SortDirection) AndAlso SortDirection.ToLower.Trim = "desc" Then
                        SortFields.Add(DrataVia.DataMapper.Sort.CreateSortCriteria(SortColumn, True))
                    Else
                        SortFields.Add(DrataVia.DataMapper.Sort.CreateSortCriteria(SortColumn))
                    End If
                    'Always sort second level by timestamp unless first sort criteria is timestamp 
                    If SortColumn <> "EventTimeStamp" Then
                        ' The ascending timestamp key orders rows that tie on the chosen column.
                        SortFields.Add(DrataVia.DataMapper.Sort.CreateSortCriteria("EventTimeStamp"))
                    End If
                Else
                    'If no sort criteria is given logs are sorted by event timestamp
                    SortFields.Add(DrataVia.DataMapper.Sort.CreateSortCriteria("EventTimeStamp"))
                End If

                Dim ListFilter As FilterItem
                ' The timestamp range filter is always present, so every listing is limited to the
                ' chosen date span.
                ListFilter = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateRangeFilter(
                                                    "EventTimeStamp", StartDate, EndDate))
                If Not String.IsNullOrEmpty(Category) Then
                    ListFilter.AndFilter.Add(DataMapper.Filter.CreateFilter(
                                                DataMapper.Expressions.CreateFilter(
                                                    "EventCategory",
                                                    IListFilter.CompareType.FullContains,
                                                    Category,
                                                    True)))
                End If
                ' A LogType of 0 is treated as omitted, so type 0 cannot be listed on its own.
                If Not LogType = Nothing Then
                    ListFilter.AndFilter.Add(DataMapper.Filter.CreateFilter(
                                                DataMapper.Expressions.CreateFilter(
                                                    "EventType",
                                                    IListFilter.CompareType.Equal,
                                                    LogType,
                                                    True)))
                End If

                ' MaximumRows and StartRowIndex are passed to the mapper unchanged; when omitted,
                ' both are 0.
                Dim logList As List(Of LogMessage) = DBContext.ListItems(Of LogMessage)(SortFields,
                                                            ListFilter,
                                                            Nothing,
                                                            MaximumRows,
                                                            StartRowIndex)

                Return logList

            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Log Management", "ListLog Error : " & ex.Message, EventCodes.Err_ObjectMapper, ex)
                ' Callers receive Nothing, not an empty list, when listing fails.
                Return Nothing
            End Try

        End Function

        Public Function ListLogCategories(ByVal SearchPattern As String) As System.Collections.IEnumerable
            Try

                Dim ListFilter As FilterItem = Nothing

                If Not String.IsNullOrWhiteSpace(SearchPattern) Then
                    ListFilter = DataMapper.Filter.CreateFilter(
                                DataMapper.Expressions.CreateFilter(
                                    "EventCategory",
                                    IListFilter.CompareType.FullContains,
                                    SearchPattern,
                                    True))
                End If

                ' Returns distinct categories for the log record type, unfiltered when ListFilter
                ' is still Nothing.
                Return DBContext.ListDistinctValues(
                                    Of LogMessage)("EventCategory", True, ListFilter)

            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Log Management", "ListLogCategories Error : " & ex.Message, EventCodes.Err_ObjectMapper, ex)
                Return Nothing
            End Try
        End Function

    End Class

End Class
