' User control whose Page_Load handler is empty, so it adds no behavior.
Partial Public Class TagHeadAdmin
    Inherits System.Web.UI.UserControl

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

End Class
