' Serves a grid of log messages for a category and log type within a date range, and counts the
' same range. Both methods turn the FromDate and ToDate strings into a whole-day window that
' defaults to today. GetItems also parses the sort expression and HTML-encodes each message's text
' before returning it.
Imports System.Web
Imports DrataVia.Logs
Imports DrataVia.Monitoring.Constants
Imports DrataVia.Objects

Namespace ObjectDataSources
Public Class Logs

    Public Function GetItems(Column As String, Category As String, LogType As Integer, FromDate As String, ToDate As String, MaximumRows As Integer, StartRowIndex As Integer) As IList

        Dim SortColumn As String = ""
        Dim SortDirection As String = ""

        Dim DateFrom As DateTime
        Dim DateTo As DateTime

        If Column.LastIndexOf(".") <> -1 Then Column = Column.Substring(Column.LastIndexOf(".") + 1)

        If Column.LastIndexOf(" ") <> -1 Then

            Dim args() As String = Column.Split(" "c)
            SortColumn = args(0)
            ' The direction is passed on as raw text, such as "DESC", rather than as a flag.
            SortDirection = args(1)

        Else
            SortColumn = Column

        End If

        ' Sorting by EventMessage is turned off in any letter case: both column and direction are
        ' cleared.
        If SortColumn.ToLower = "eventmessage" Then
            SortColumn = ""
            SortDirection = ""
        End If

        ' An unparsable FromDate starts the window at midnight today.
        If IsDate(FromDate) Then
            DateFrom = FromDate
        Else
            DateFrom = Now.Date
        End If

        If IsDate(ToDate) Then
            ' The end is pushed to 23:59:59 so the whole day is included. A ToDate carrying a time
            ' of 12:00 would end at 11:59:59 the next day.
            DateTo = CDate(ToDate).AddHours(23).AddMinutes(59).AddSeconds(59)
        Else
            DateTo = Now.Date.AddHours(23).AddMinutes(59).AddSeconds(59)
        End If

        Dim data As IEnumerable(Of Objects.LogMessage) = Log.ListLogMessages(SortColumn, SortDirection, Category, LogType, DateFrom, DateTo, MaximumRows, StartRowIndex)

        If data IsNot Nothing AndAlso data.Any Then
            Return data.Select(Function(l) EncodeLogMessage(l)).ToArray
        End If

        ' With no rows, an empty list is returned instead of Nothing.
        Return New List(Of LogMessage)

    End Function

    ''' <summary>
    ''' Builds a new LogMessage with every field copied and only EventMessage HTML-encoded; the
    ''' passed-in message is only read.
    ''' </summary>
    Private Function EncodeLogMessage(msg As Objects.LogMessage) As Objects.LogMessage

        Return New Objects.LogMessage() With {
            .EventCategory = msg.EventCategory,
            .EventCode = msg.EventCode,
            .EventDetail = msg.EventDetail,
            .EventMessage = HttpUtility.HtmlEncode(msg.EventMessage),
            .EventTimeStamp = msg.EventTimeStamp,
            .EventType = msg.EventType,
            .Id = msg.Id,
            .ServerName = msg.ServerName,
            .Url = msg.Url,
            .UserAddress = msg.UserAddress,
            .UserAuthType = msg.UserAuthType,
            .UserName = msg.UserName
        }

    End Function

    Public Function CountItems(Category As String, LogType As Integer, FromDate As String, ToDate As String) As Integer

        Dim DateFrom As DateTime
        Dim DateTo As DateTime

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

        Return Log.ListLogMessages(Nothing, Nothing, Category, LogType, DateFrom, DateTo, 0, 0).Count

    End Function

End Class
End Namespace
