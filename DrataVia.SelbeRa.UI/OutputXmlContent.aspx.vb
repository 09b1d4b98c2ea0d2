' Sends a session value as XML that clients and proxies must not cache or store.
Imports System.Web
Imports System.Web.UI

Namespace DrataVia.SelbeRa.UI
Public Class OutputXmlContent
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        'Put user code to initialize the page here
        Response.Cache.SetExpires(DateTime.Now)
        Response.Cache.SetCacheability(HttpCacheability.Private)
        Response.Cache.SetValidUntilExpires(False)
        Response.Cache.SetNoStore()
        Response.ContentType = "text/xml"
        ' Only a missing key falls back to RESTAPIOUTPUT; an empty key is used as given.
        Dim VarName As String = If(Request("key"), "RESTAPIOUTPUT")

        Response.Write(Session(VarName))
        Response.OutputStream.Flush()
        Response.End()

    End Sub

End Class
End Namespace
