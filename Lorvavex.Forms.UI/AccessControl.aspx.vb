Imports Lorvavex.Forms.Management

''' <summary>
''' Pop-up of the field properties panel (ConfigFrame) that sets who may view, edit or delete the field. TYPE (VIEW,
''' EDIT or DELETE) names the setting, AC_VIEW, AC_EDIT or AC_DELETE, which holds the access list.
''' </summary>
Public Class AccessControl
    Inherits System.Web.UI.Page

#Region " Propriedades "

    Public ReadOnly Property FormControl As EditorModal
        Get
            ' The page must run under the EditorModal master page.
            Return Me.Master
        End Get
    End Property

    ''' <summary>
    ''' TYPE stays in the query string on postbacks, so EDIT gives AC_EDIT on every request.
    ''' </summary>
    Private ReadOnly Property AccessProperty As String
        Get
            Return "AC_" & Request("TYPE").ToUpper
        End Get
    End Property

#End Region

#Region " Métodos Privados "

    Private Sub AccessControl_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' On postbacks the list comes back from view state.
        If Not IsPostBack Then
            Me.Title = MngGlossary.GetText("T126")
            btnOK.Text = MngGlossary.GetText("B4")
            btnCancel.Text = MngGlossary.GetText("B2")
            If FormControl.CurrentConfig IsNot Nothing Then
                Dim accessValue As String = FormControl.CurrentConfig.GetPropertyValue(Of String)(AccessProperty, String.Empty)
                ' An access that follows a data source field ("%%|ds|field%%") is no list of roles
                ' and users, so the list starts empty.
                If Not accessValue.StartsWith("%%|") Then listaacesso.SelectedValues = accessValue
            End If
        End If
        ' The expiry is set in the past and no-store is set, so the browser fetches the popup
        ' again with the current config.
        Response.Cache.SetExpires(System.DateTime.Now.AddMinutes(-1))
        Response.Cache.SetCacheability(System.Web.HttpCacheability.Private)
        Response.Cache.SetValidUntilExpires(False)
        Response.Cache.SetNoStore()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' An empty list saves an empty setting, which lets everyone in.
        FormControl.CurrentConfig.SetPropertyValue(AccessProperty, listaacesso.SelectedValues)
        FormControl.SaveCurrentConfig()
        Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "ClosePage", "CancelEdit();", True)
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "ClosePage", "CancelEdit();", True)
    End Sub

#End Region

End Class
