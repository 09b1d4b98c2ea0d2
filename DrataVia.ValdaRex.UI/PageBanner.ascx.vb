' Renders the control into a string buffer, passes that markup through ReplaceEnvironment, and
' writes the transformed result to the real writer.
Imports System.IO
Imports System.Web.UI

Partial Public Class PageBanner
    Inherits System.Web.UI.UserControl

    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        Dim sb = New StringWriter()
        MyBase.Render(New HtmlTextWriter(sb))
        Dim html As String = sb.ToString()
        html = DrataVia.ValdaRex.PortalCore.Render.ReplaceEnvironment(html)
        writer.Write(html)
    End Sub

End Class
