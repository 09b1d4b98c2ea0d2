' On first load, preselects the access list's values from the request's "access" value.
Imports DrataVia.ValdaRex.Management

Partial Class ProcessListAccess
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Skipped on postback so the user's changed selection is kept.
        If Page.IsPostBack = False Then
            listaacesso.SelectedValues = Request("access")
        End If
    End Sub
End Class
