' Writes an XML string held in session straight to the response, with caching disabled.
Imports System.Web
Namespace WFWorkflow.Modules.UI
Partial Public Class OutputXmlContent
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        Response.Cache.SetExpires(DateTime.Now)
        Response.Cache.SetCacheability(HttpCacheability.Private)
        Response.Cache.SetValidUntilExpires(False)
        Response.Cache.SetNoStore()
        Response.ContentType = "text/xml"

        ' The default key applies only when the parameter is absent.
        Dim key = If(Request("key"), "RESTAPIOUTPUT")

        Response.Write(Session(key))

        Response.OutputStream.Flush()
        ' Ends the request so that no page markup follows the XML.
        Response.[End]()
    End Sub
End Class
End Namespace
