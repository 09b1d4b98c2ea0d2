Imports System.Text
Imports System.Web
Imports DrataVia.Library

''' <summary>
''' The events module's calendar link (_Event, "AddEventOutlook.aspx?EID="): answers the event
''' whose encrypted id EID names as an iCalendar file (RFC 5545), which the user's calendar adds.
''' The link is relative to the portal page, so web.config maps this handler to the file name in
''' any folder.
''' </summary>
Public Class AddEventOutlook
    Implements IHttpHandler

    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim eventId As Integer = 0
        If Not String.IsNullOrEmpty(context.Request("EID")) Then eventId = Encryption.DecNumber(context.Request("EID"))
        Dim item As ValueObjects.Events = Nothing
        If eventId > 0 Then item = Management.Events.GetInfo(eventId)
        If item Is Nothing Then
            context.Response.StatusCode = 404
            Exit Sub
        End If

        Dim ics As New StringBuilder
        ics.Append("BEGIN:VCALENDAR" & vbCrLf)
        ics.Append("VERSION:2.0" & vbCrLf)
        ics.Append("PRODID:-//DrataVia//ValdaRex Events//EN" & vbCrLf)
        ics.Append("BEGIN:VEVENT" & vbCrLf)
        ics.Append("UID:event-" & item.Id & "@" & context.Request.Url.Host & vbCrLf)
        ics.Append("DTSTAMP:" & ToCalendarTime(Now) & vbCrLf)
        If item.BeginDate.HasValue Then ics.Append("DTSTART:" & ToCalendarTime(item.BeginDate.Value) & vbCrLf)
        If item.EndDate.HasValue Then ics.Append("DTEND:" & ToCalendarTime(item.EndDate.Value) & vbCrLf)
        ics.Append("SUMMARY:" & ToCalendarText(item.Title) & vbCrLf)
        If Not String.IsNullOrEmpty(item.Local) Then ics.Append("LOCATION:" & ToCalendarText(item.Local) & vbCrLf)
        If Not String.IsNullOrEmpty(item.Description) Then ics.Append("DESCRIPTION:" & ToCalendarText(item.Description) & vbCrLf)
        ics.Append("END:VEVENT" & vbCrLf)
        ics.Append("END:VCALENDAR" & vbCrLf)

        context.Response.Clear()
        context.Response.ContentType = "text/calendar"
        context.Response.ContentEncoding = Encoding.UTF8
        context.Response.AddHeader("Content-Disposition", "attachment; filename=event" & item.Id & ".ics")
        context.Response.Write(ics.ToString())
    End Sub

    ''' <summary>
    ''' The server's local time, as the module shows it, written in UTC.
    ''' </summary>
    Private Shared Function ToCalendarTime(ByVal value As Date) As String
        Return value.ToUniversalTime().ToString("yyyyMMdd\THHmmss\Z", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' A text value as iCalendar escapes it: backslash, semicolon, comma and line breaks.
    ''' </summary>
    Private Shared Function ToCalendarText(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("\", "\\").Replace(";", "\;").Replace(",", "\,").Replace(vbCrLf, "\n").Replace(vbLf, "\n").Replace(vbCr, "\n")
    End Function

End Class
