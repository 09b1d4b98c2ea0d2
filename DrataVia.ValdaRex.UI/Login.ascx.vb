' A login user control: on load it takes a return URL from an optional "loadparams" label, wires
' the registration button, and on the first request fills labels, validator messages and captions
' with localized text. The login button checks the fields, validates an optional new password,
' then calls Authentication; each failure shows a browser alert, and success redirects to the
' stored return URL when one exists.
Imports System.Web.UI.WebControls
Imports DrataVia.BaseProviders.WFMembershipProvider
Imports DrataVia.Globalization

Imports DrataVia.ValdaRex.PortalCore.Security
Imports DrataVia.ValdaRex.Management.Settings
Imports System.Configuration
Imports DrataVia.ValdaRex.Management

Public Class Login1
    Inherits System.Web.UI.UserControl

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load

        Dim UnRequest As Label = DirectCast(Me.FindControl("loadparams"), Label)
        ' When the label exists its text replaces Retorno on every load; otherwise the value kept
        ' in ViewState from earlier requests stays.
        If (UnRequest IsNot Nothing) Then Retorno = UnRequest.Text

        ' Navigation happens in the browser, to Registration.aspx under the configured root path.
        btnCadastro.Attributes.Add("onClick", "window.location='" & AppSettings.Paths.Root & "Registration.aspx';")
        If (Not AppSettings.EnableSelfRegistering) Then btnCadastro.Visible = False

        ' Localized texts are set only on the first request.
        If Not Page.IsPostBack Then TrataRegionalization()
        lblerro.Visible = False
    End Sub

    Private Property Retorno As String
        Get
            ' A missing entry yields an empty string, which btlogin_Click reads as "no redirect".
            Return If(ViewState("Retorno") Is Nothing, "", CType(ViewState("Retorno"), String))
        End Get
        Set(value As String)
            ViewState.Add("Retorno", value)
        End Set
    End Property

    Private Sub TrataRegionalization()
        If lbllogin IsNot Nothing Then
            ' A nonblank configured LoginText takes precedence over the glossary "login" entry.
            If AppSettings.LoginText.Trim() <> "" Then lbllogin.Text = AppSettings.LoginText.Trim() Else lbllogin.Text = Glossary.GetText("login", Nothing)
        End If

        If lblsenha IsNot Nothing Then lblsenha.Text = Glossary.GetText("password", Nothing)
        If lblnsenha IsNot Nothing Then lblnsenha.Text = String.Format(Glossary.GetText("newm", Nothing), Glossary.GetText("password", Nothing))
        If lblconf IsNot Nothing Then lblconf.Text = Glossary.GetText("newpwdconf", Nothing)
        If lbllembra IsNot Nothing Then lbllembra.Text = Glossary.GetText("rememberpwd", Nothing)

        If validauser IsNot Nothing Then validauser.ErrorMessage = Glossary.GetText("errreqlogin", Nothing)
        If validasenha IsNot Nothing Then validasenha.ErrorMessage = Glossary.GetText("errreqpassword", Nothing)
        If validaconf IsNot Nothing Then validaconf.ErrorMessage = Glossary.GetText("errpwdconf", Nothing)
        If validaconf2 IsNot Nothing Then validaconf2.ErrorMessage = Glossary.GetText("errconfirmation", Nothing)

        If btlogin IsNot Nothing Then btlogin.Text = Glossary.GetText("login", Nothing)
        If btnCadastro IsNot Nothing Then btnCadastro.Value = Glossary.GetText("register", Nothing)
    End Sub

    Private Sub btlogin_Click(sender As Object, e As EventArgs) Handles btlogin.Click
        ' In edit mode the click does nothing, so no login is attempted.
        If DrataVia.ValdaRex.Management.Settings.Request.IsEditMode Then Exit Sub

        ' AndAlso means the redirect follows only a successful login; with an empty Retorno the
        ' user stays on the page.
        If Authenticate() AndAlso Retorno <> "" Then Response.Redirect(Retorno)
    End Sub

    Private Function Authenticate() As Boolean
        Try
            ' A blank login or password gets the same message as wrong credentials.
            If (String.IsNullOrWhiteSpace(UserName) OrElse String.IsNullOrWhiteSpace(signonsenha.Text)) Then
                Page.ClientScript.RegisterStartupScript(Page.[GetType](), "LoginNOK", "alert('" & MngGlossary.LoginFailedMsg() & "');", True)
                Return False
            End If

            ' The new password is optional; when given, it is rejected before any authentication
            ' call if it fails the validity rule.
            If (Not String.IsNullOrWhiteSpace(signonnsenha.Text) AndAlso Not Authentication.IsPasswordValid(signonnsenha.Text)) Then
                Page.ClientScript.RegisterStartupScript(Page.[GetType](), "Error", "alert('" & MngGlossary.GetText("errpwdsec") & "');", True)
                Return False
            End If

            If (Not Authentication.AuthenticateUser(UserName, signonsenha.Text, signonnsenha.Text, chklembrar.Checked, True)) Then
                Page.ClientScript.RegisterStartupScript(Page.[GetType](), "LoginNOK", "alert('" & MngGlossary.LoginFailedMsg() & "');", True)
                Return False
            End If

            Return True
        Catch ex As System.Configuration.Provider.ProviderException
            Page.ClientScript.RegisterStartupScript(Page.[GetType](), "ErrChangePWD", "alert('" & MngGlossary.GetText("errpwdsec") & "');", True)
            Return False
        Catch ex As PasswordExpiredException
            Page.ClientScript.RegisterStartupScript(Page.[GetType](), "Error", "alert('" & ex.Message & "');", True)
            Return False
        Catch ex As System.Exception
            Page.ClientScript.RegisterStartupScript(Page.[GetType](), "Error", "alert('" & MngGlossary.GetText("errpwd") & "');", True)
            Return False
        End Try
    End Function

    Private ReadOnly Property UserName As String
        Get
            ' The login text passes through ParseNumericLogin, so the blank check and
            ' authentication both use the parsed form.
            Return DrataVia.Library.User.ParseNumericLogin(signonlogin.Text)
        End Get
    End Property

End Class
