''' <summary>
''' Master page for the module configuration page; its load handler does nothing.
''' </summary>
Public Class ModuleConfig1
    Inherits System.Web.UI.MasterPage

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load

    End Sub

End Class
