''' <summary>
''' The site's sign-in page (login.aspx), which hosts the portal's sign-in control. The pages that send a visitor here
''' name the page to return to (ReturnUrl); it becomes the request's return address, to which a sign-in that keeps the
''' current page goes (Authentication.RedirectAuthenticatedUser), as it does on a portal page.
''' </summary>
Public Class LoginPage
    Inherits System.Web.UI.Page

    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        If Not String.IsNullOrEmpty(Request("ReturnURL")) Then Management.Settings.Request.ReturnURL = Request("ReturnURL")
    End Sub

End Class
