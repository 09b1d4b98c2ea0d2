''' <summary>
''' A user control with no behavior of its own; its load handler is empty.
''' </summary>
Public Class Tutorial
    Inherits System.Web.UI.UserControl

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

End Class
