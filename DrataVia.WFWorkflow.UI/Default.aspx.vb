' Default page; its load handler is empty, adding nothing to the inherited page.
Imports DrataVia.ValdaRex.PortalCore

Public Class _Default
    Inherits ValdaRex.PortalCore.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

End Class
