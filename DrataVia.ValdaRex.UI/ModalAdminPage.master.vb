''' <summary>
''' Master page whose load handler is empty and adds no behaviour.
''' </summary>
Public Class ModalAdminPage
    Inherits System.Web.UI.MasterPage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

End Class
