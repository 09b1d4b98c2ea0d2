' Answers RSS requests by decrypting the RSSPARAMS query value into a query string name, an area
' name and a portal id. It then writes the XML feed that GetMessageRSS builds for them.
Imports System.Web
Imports DrataVia.ValdaRex.Management.Xml
Imports DrataVia.Library

Namespace Handlers

''' <summary>
''' Handles RSS request and output XML format result.
''' </summary>
Public Class RSSHandler
    Implements IHttpHandler

    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim response As HttpResponse = context.Response
        ' Clients may reuse the feed for thirty seconds.
        response.ExpiresAbsolute = Now.AddSeconds(30)
        response.ContentType = "text/xml"
        response.Clear()
        Dim queryStringName As String = ""
        Dim areaName As String = ""
        Dim portalId As Integer = 0
        ' Without RSSPARAMS the names stay empty and the portal id is 0; with it, the decrypted
        ' text must hold at least three semicolon-separated parts.
        If Not String.IsNullOrEmpty(context.Request.Item("RSSPARAMS")) Then
            Dim iArrParams() As String = DrataVia.Library.Encryption.DecQueryStr(context.Request.Item("RSSPARAMS")).Split(CChar(";"))
            queryStringName = iArrParams(0)
            areaName = iArrParams(1)
            portalId = CInt(iArrParams(2))
        End If
        Dim sXMLOutput As String = DrataVia.Logs.Message.GetMessageRSS(String.Format(Management.MngGlossary.GetText("rssdescr"), areaName, queryStringName), Management.Settings.Request.SiteURL, Management.MngGlossary.GetText("rssdescr"), queryStringName, areaName, portalId)
        response.Write(sXMLOutput)
        response.End()
    End Sub
End Class
End Namespace
