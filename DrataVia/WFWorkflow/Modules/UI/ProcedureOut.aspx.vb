' Sends the XML text stored in session key WFPROCOUTPUT as the entire response body, with caching
' disabled so each request reads the current session value.
Option Strict Off
Imports System.Web.UI
Imports System.Runtime.Serialization.Formatters
Imports DrataVia.ValdaRex.ValueObjects
Imports System.Xml.Serialization
Imports Telerik.Web.UI
Imports DrataVia.WFWorkflow.Objects


Namespace WFWorkflow.Modules.UI
Public Class ProcedureOut
    Inherits System.Web.UI.Page


    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Expiring immediately plus no-store keeps browsers and proxies from reusing stale output.
        Response.Cache.SetExpires(Date.Now())
        Response.Cache.SetCacheability(System.Web.HttpCacheability.Private)
        Response.Cache.SetValidUntilExpires(False)
        Response.Cache.SetNoStore()

        Response.ContentType = "text/xml"
        Response.Write(Session("WFPROCOUTPUT"))
        Response.OutputStream.Flush()
        ' Ending here keeps any page markup from being appended after the XML.
        Response.End()

    End Sub
End Class
End Namespace
