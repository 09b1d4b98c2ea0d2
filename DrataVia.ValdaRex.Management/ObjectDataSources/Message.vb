' Reads messages for one category over a whole-day date window that defaults to today. The caller
' supplies no sorting or paging, and 0 is passed for both paging values.
Imports DrataVia.Logs
Imports DrataVia.Monitoring.Constants

Namespace ObjectDataSources
Public Class Message


    Public Function GetItems(Category As String, FromDate As String, ToDate As String) As IList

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

        Return DrataVia.Logs.Message.ListMessage(Category, DateFrom, DateTo, 0, 0)

    End Function

End Class
End Namespace
