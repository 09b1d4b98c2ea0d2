''' <summary>
''' The site's sign-in page (login.aspx), which hosts the portal's sign-in control. The pages that send a visitor here
''' name the page to return to (ReturnUrl); it becomes the request's return address, to which a sign-in that keeps the
''' current page goes (Authentication.RedirectAuthenticatedUser), as it does on a portal page; where they name none,
''' it is the site's default page (default.ashx), as it is for a sign-in that keeps no page.
''' </summary>
Public Class LoginPage
    Inherits System.Web.UI.Page

    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        Management.Settings.Request.ReturnURL = If(String.IsNullOrEmpty(Request("ReturnURL")), Management.Settings.Request.SiteURL & "default.ashx", Request("ReturnURL"))
    End Sub

End Class
