' Lists, filters and deletes audit entries, with every failure raised as an error event and turned
' into Nothing or 0 instead of an exception. Listing goes through DBContext with sort and filter
' objects, while DeleteLog builds a parameterized SQL DELETE and runs it through DAContext.
' Because that delete goes around DBContext, it clears the AuditMessage list cache afterwards. The
' shared constructor fixes one connection alias before any of these calls run, and both paths use
' it.
Imports System.Text
Imports DrataVia.Objects
Imports DrataVia.DataAccess
Imports DrataVia.DataAccess.Controls
Imports DrataVia.Monitoring
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces

''' <summary>
''' Shared entry point for the audit log (AuditMessage rows), listed, filtered and deleted the
''' same way as Log does for log entries.
''' </summary>
Public Class LogAudit

    ''' <summary>
    ''' Used when the setting below is blank. DeleteLog passes this alias to DAContext.
    ''' </summary>
    Private Shared _ConnectionAlias As String = "WFFramework"

    ''' <summary>
    ''' Runs once, before the first use of LogAudit. A non-blank setting is given to DBContext for
    ''' the AuditMessage type and also replaces _ConnectionAlias, so the listing calls and the raw
    ''' delete go to the same alias.
    ''' </summary>
    Shared Sub New()
        Dim ConnectionAlias As String = Library.Settings.GetSetting("WFFramework.ConnectionAlias", String.Empty)
        If Not String.IsNullOrWhiteSpace(ConnectionAlias) Then
            DBContext.AddConnStringMapping(GetType(AuditMessage).FullName, ConnectionAlias)
            _ConnectionAlias = ConnectionAlias
        End If
    End Sub

    ''' <summary>
    ''' Audit entries between the dates (today when none is given), sorted by SortColumn and then
    ''' by time stamp. Category is a contains match; LogType 0 means every type.
    ''' </summary>
    Public Shared Function ListAuditMessages(Optional ByVal SortColumn As String = Nothing,
                                             Optional ByVal SortDirection As String = Nothing,
                                             Optional ByVal Category As String = Nothing,
                                             Optional ByVal LogType As Integer = Nothing,
                                             Optional ByVal StartDate As Nullable(Of Date) = Nothing,
                                             Optional ByVal EndDate As Nullable(Of Date) = Nothing,
                                             Optional ByVal MaximumRows As Integer = Nothing,
                                             Optional ByVal StartRowIndex As Integer = Nothing) As IEnumerable(Of AuditMessage)
        Try
            If Not StartDate.HasValue Then StartDate = Now.Date
            ' The default end is today at 23:59:59, even when a StartDate is given. A StartDate
            ' later than today therefore gives a range that ends before it starts.
            If Not EndDate.HasValue Then EndDate = Now.Date.AddHours(23).AddMinutes(59).AddSeconds(59)

            Dim SortFields As New List(Of ISortCriteria)
            If Not String.IsNullOrWhiteSpace(SortColumn) Then
                ' The direction is trimmed and compared ignoring case, so " DESC " sorts
                ' descending. Any other value, or none, sorts ascending.
                If Not String.IsNullOrWhiteSpace(SortDirection) AndAlso SortDirection.ToLower.Trim = "desc" Then
                    SortFields.Add(DrataVia.DataMapper.Sort.CreateSortCriteria(SortColumn, True))
                Else
                    SortFields.Add(DrataVia.DataMapper.Sort.CreateSortCriteria(SortColumn))
                End If
                ' EventTimeStamp breaks ties between equal SortColumn values. It is skipped when
                ' it is already the main sort, so the column is not added twice.
                If SortColumn <> "EventTimeStamp" Then
                    SortFields.Add(DrataVia.DataMapper.Sort.CreateSortCriteria("EventTimeStamp"))
                End If
            Else
                SortFields.Add(DrataVia.DataMapper.Sort.CreateSortCriteria("EventTimeStamp"))
            End If

            ' The date range is the root filter, and the optional conditions are chained on its
            ' AndFilter, so a row must meet all of them.
            Dim ListFilter As FilterItem = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateRangeFilter("EventTimeStamp", StartDate, EndDate))
            If Not String.IsNullOrEmpty(Category) Then
                ListFilter.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("EventCategory", IListFilter.CompareType.FullContains, Category, True)))
            End If
            ' Nothing for an Integer is 0, so LogType 0 adds no type condition at all.
            If Not LogType = Nothing Then
                ListFilter.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("EventType", IListFilter.CompareType.Equal, LogType, True)))
            End If

            ' Zero paging values are passed on unchanged. On error the result is Nothing, not an
            ' empty list, so callers must check for it.
            Return DBContext.ListItems(Of AuditMessage)(SortFields, ListFilter, Nothing, MaximumRows, StartRowIndex)
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "LogAudit Management", "ListAuditMessages Error : " & ex.Message, EventCodes.Err_ObjectMapper, ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The distinct categories of the audit log, all of them for an empty pattern.
    ''' </summary>
    Public Shared Function ListLogCategories(ByVal SearchPattern As String) As System.Collections.IEnumerable
        Try
            Dim ListFilter As FilterItem = Nothing
            If Not String.IsNullOrWhiteSpace(SearchPattern) Then
                ListFilter = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("EventCategory", IListFilter.CompareType.FullContains, SearchPattern, True))
            End If
            ' With no pattern the filter stays Nothing, and every category is read.
            Return DBContext.ListDistinctValues(Of AuditMessage)("EventCategory", True, ListFilter)
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "LogAudit Management", "ListLogCategories Error : " & ex.Message, EventCodes.Err_ObjectMapper, ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Deletes the audit entries from the start day to the end of the end day, of the category
    ''' when one is given, and returns how many went; nothing is deleted when no filter is given.
    ''' </summary>
    Public Shared Function DeleteLog(Optional ByVal startDate As Date? = Nothing,
                                     Optional ByVal endDate As Date? = Nothing,
                                     Optional ByVal category As String = Nothing) As Integer
        ' "where 1=1" lets each optional condition below start with AND, whichever of them are
        ' present.
        Dim sb As New StringBuilder("DELETE from WFADL_AUDITLOG where 1=1 ")
        Dim cmd As New DACommand
        Try
            ' This guard keeps the command from becoming a DELETE with no condition, which would
            ' empty the table.
            If Not startDate.HasValue AndAlso Not endDate.HasValue AndAlso String.IsNullOrWhiteSpace(category) Then Return 0

            If startDate.HasValue Then
                sb.Append("AND ADL_D_TIMESTAMP >= @startDate ")
                ' Only the date part is kept, so a start of 14:30 still deletes from 00:00 of that
                ' day.
                cmd.Parameters.Add(New DAParameter("@startDate", startDate.Value.Date, DATypes.DADateTime))
            End If
            If endDate.HasValue Then
                sb.Append("AND ADL_D_TIMESTAMP <= @endDate ")
                cmd.Parameters.Add(New DAParameter("@endDate", endDate.Value.Date.AddHours(23).AddMinutes(59).AddSeconds(59), DATypes.DADateTime))
            End If
            If Not String.IsNullOrWhiteSpace(category) Then
                sb.Append("AND ADL_C_CATEGORY LIKE @category ")
                ' The value is wrapped in % to give a contains match, as in the listing. A % or _
                ' inside category still acts as a LIKE wildcard.
                cmd.Parameters.Add(New DAParameter("@category", "%" & category & "%", DATypes.DAVARCHAR))
            End If
            cmd.CommandText = sb.ToString()

            Dim rowCount As Integer = DAContext.ExecuteNonQuery(_ConnectionAlias, cmd, "")
            ' The rows were removed outside DBContext, so its cached AuditMessage lists are
            ' dropped to keep later listings from showing deleted entries.
            DBContext.ClearListCache(GetType(AuditMessage))
            ' A negative count from ExecuteNonQuery is reported as 0.
            Return Math.Max(rowCount, 0)
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "LogAudit Management", "DeleteLog Error : " & ex.Message, EventCodes.Err_ObjectMapper, ex)
            Return 0
        End Try
    End Function

End Class
