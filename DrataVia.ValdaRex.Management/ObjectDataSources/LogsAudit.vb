' Serves audit messages for a grid and counts them. It uses the same sort parsing and whole-day
' date window as the plain log source, but returns LogAudit's rows without re-encoding.
Imports DrataVia.Logs
Imports DrataVia.Monitoring.Constants
Imports DrataVia.Objects

Namespace ObjectDataSources
Public Class LogsAudit

    Public Function GetItems(Column As String, Category As String, LogType As Integer, FromDate As String, ToDate As String, MaximumRows As Integer, StartRowIndex As Integer) As IList

        Dim SortColumn As String = ""
        Dim SortDirection As String = ""

        Dim DateFrom As DateTime
        Dim DateTo As DateTime

        If Column.LastIndexOf(".") <> -1 Then Column = Column.Substring(Column.LastIndexOf(".") + 1)

        If Column.LastIndexOf(" ") <> -1 Then

            Dim args() As String = Column.Split(" "c)
            SortColumn = args(0)
            SortDirection = args(1)

        Else
            SortColumn = Column

        End If

        ' EventMessage cannot be sorted on, so both values are cleared and empty sort text is
        ' passed on.
        If SortColumn.ToLower = "eventmessage" Then
            SortColumn = ""
            SortDirection = ""
        End If

        ' Missing or unparsable dates give today's window, from midnight to 23:59:59.
        If IsDate(FromDate) Then
            DateFrom = FromDate
        Else
            DateFrom = Now.Date
        End If

        If IsDate(ToDate) Then
            DateTo = CDate(ToDate).AddHours(23).AddMinutes(59).AddSeconds(59)
        Else
            DateTo = Now.Date.AddHours(23).AddMinutes(59).AddSeconds(59)
        End If

        Return LogAudit.ListAuditMessages(SortColumn, SortDirection, Category, LogType, DateFrom, DateTo, MaximumRows, StartRowIndex)

    End Function

    Public Function CountItems(Category As String, LogType As Integer, FromDate As String, ToDate As String) As Integer

        Dim DateFrom As DateTime
        Dim DateTo As DateTime

        If IsDate(FromDate) Then
            DateFrom = FromDate
        Else
            DateFrom = Now.Date
        End If

        ' ToDate is stretched by 23:59:59 so the whole named day falls inside the range.
        If IsDate(ToDate) Then
            DateTo = CDate(ToDate).AddHours(23).AddMinutes(59).AddSeconds(59)
        Else
            DateTo = Now.Date.AddHours(23).AddMinutes(59).AddSeconds(59)
        End If

        ' Counts with no sort and 0 for both paging values, over the same window GetItems would
        ' build from identical inputs.
        Return LogAudit.ListAuditMessages(Nothing, Nothing, Category, LogType, DateFrom, DateTo, 0, 0).Count

    End Function

End Class
End Namespace
