' Sends each trace message to the ASP.NET request trace when a request is active, and in every
' case to Raise as a Trace event. The one-argument overload passes an empty category.
Imports DrataVia.Monitoring.Events
Imports System.Web

Public Class Trace
    Public Shared Sub Write(Message As String)
        If System.Web.HttpContext.Current IsNot Nothing Then
            System.Web.HttpContext.Current.Trace.Write(Message)
        End If
        Raise(Monitoring.EventTypes.Trace, String.Empty, Message, Monitoring.EventCodes.Trace, Nothing)
    End Sub

    Public Shared Sub Write(Category As String, Message As String)
        If System.Web.HttpContext.Current IsNot Nothing Then
            System.Web.HttpContext.Current.Trace.Write(Category, Message)
        End If
        Raise(Monitoring.EventTypes.Trace, Category, Message, Monitoring.EventCodes.Trace, Nothing)
    End Sub

End Class
