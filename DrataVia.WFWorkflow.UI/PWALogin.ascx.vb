' Logs a user in either through the forms membership check or, when the LDAP paths setting is
' non-blank, by validating credentials against a directory domain. On the first request it fills
' the labels from the glossary and, in directory mode, binds the domain list. PreRender then
' decides what is visible: the domain picker appears only when there is a real choice, and the
' message label only when it has text. Clicking OK goes through Authenticate, which rejects blank
' input and sends the credentials to the forms handler or the directory handler. The
' directory-mode flag is read once per control instance and cached in a nullable field.
Imports DrataVia.BaseProviders
Imports DrataVia.Globalization
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.BaseModules.UI
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.ValdaRex.PortalCore.Security
Imports DrataVia.AccessManagement.AdvancedManagement
Imports System.Web.UI
Imports DrataVia.Monitoring

Partial Public Class PWALogin
    Inherits System.Web.UI.UserControl


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Put user code to initialize the page here
        Settings.Request.ReturnURL = String.Empty

        ' Labels and domains are set only on the first request, so postbacks rely on the controls
        ' keeping their state.
        If Not Page.IsPostBack Then
            LoadScreen()
        End If
    End Sub
    Private Sub LoadScreen()
        LoadGlobalization()
        If UseActiveDirectoryAuth Then
            ddlDomain.Items.Clear()
            ddlDomain.DataSource = ADLogin.ListDomains()
            ddlDomain.DataBind()
        End If
    End Sub

    Private Sub LoadGlobalization()
        lblDomain.Text = Global.DrataVia.ValdaRex.BaseModules.Management.MngGlossary.GetText("domain")
        lblLogin.Text = Glossary.GetText("login")
        lblpwd.Text = Glossary.GetText("password")
        btnOk.Text = Glossary.GetText("ok")
    End Sub

    Private Sub PWALogin_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        ' A list with one domain or none offers no choice, so the picker stays hidden.
        phDomain.Visible = UseActiveDirectoryAuth AndAlso ddlDomain.Items.Count > 1
        ' Authenticate clears the text at the start of each attempt, so only a message from the
        ' current attempt shows.
        lblMessage.Visible = Not String.IsNullOrWhiteSpace(lblMessage.Text)
    End Sub

    Private Sub btnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click
        Authenticate(txtLogin.Text, txtpwd.Text, chkremember.Checked)
    End Sub

    Private Sub Authenticate(login As String, pwd As String, remember As Boolean)
        lblMessage.Text = String.Empty

        ' Blank input fails with the generic message and never reaches either authentication
        ' handler.
        If String.IsNullOrWhiteSpace(login) OrElse
           String.IsNullOrWhiteSpace(pwd) Then
            lblMessage.Text = MngGlossary.LoginFailedMsg()
            Exit Sub
        End If

        ' Forms is the default, and the directory handler replaces it when the setting is present.
        ' Both handlers share one signature, so a single call serves either mode.
        Dim auth As Action(Of String, String, Boolean) = AddressOf AuthenticateForms
        If (UseActiveDirectoryAuth) Then
            auth = AddressOf AuthenticateActiveDirectory
        End If

        auth.Invoke(login, pwd, remember)
    End Sub

    Private Sub AuthenticateForms(login As String, pwd As String, remember As Boolean)
        Try
            ' A False result gives the generic message, and an expired password shows the
            ' exception's own text. Other exceptions are not caught here.
            If (Not Authentication.AuthenticateUser(login, pwd, String.Empty, remember, True)) Then
                lblMessage.Text = MngGlossary.LoginFailedMsg
            End If
        Catch ex As WFMembershipProvider.PasswordExpiredException
            lblMessage.Text = ex.Message
        End Try
    End Sub

    Private Sub AuthenticateActiveDirectory(login As String, pwd As String, remember As Boolean)
        ' This is resolved outside the Try, so anything thrown while looking up the path is not
        ' caught below.
        Dim ldapSelected As KeyValuePair(Of String, String) = SelectedLDAPPath
        Try
            If ADLogin.ValidateLogin(ldapSelected.Value, login, pwd) Then
                ' The lookup key is the domain key, a backslash and the typed login. For example,
                ' key "CORP" and login "jdoe" give "CORP\jdoe".
                Dim userInfo = UserInfoManager.FindUser("WinLogon", $"{ldapSelected.Key}\{login}")
                If userInfo Is Nothing Then
                    Monitoring.Events.Raise(EventTypes.Warning, "User Login (PWA)", $"Lorvavex user information not found for '{ldapSelected.Key}\{login}'.", EventCodes.LoginFailed)
                    lblMessage.Text = MngGlossary.LoginFailedMsg()
                Else
                    ' The cookie is issued for the stored login from userInfo, not for the typed
                    ' name.
                    Authentication.SetAuthCookie(userInfo.Login, remember)
                End If
            Else
                lblMessage.Text = MngGlossary.LoginFailedMsg()
            End If
        Catch ex As Exception
            lblMessage.Text = MngGlossary.LoginFailedMsg()
            Monitoring.Events.Raise(EventTypes.Error, "User Login (PWA)", ex.ToString, EventCodes.LoginFailed)
        End Try
    End Sub

    Private ReadOnly Property SelectedLDAPPath As KeyValuePair(Of String, String)
        Get
            ' When nothing is selected, the first configured path is used. If there are no paths
            ' at all, FirstOrDefault yields a pair whose key and value are both Nothing.
            Dim domain As String = ddlDomain?.SelectedValue
            Dim ldapSelected As KeyValuePair(Of String, String) = ADLogin.LDAPPaths.FirstOrDefault()
            If (Not String.IsNullOrWhiteSpace(domain)) Then
                ' A selection "CORP" yields the pair ("CORP", LDAPPaths("CORP")).
                ldapSelected = New KeyValuePair(Of String, String)(domain, ADLogin.LDAPPaths(domain))
            End If
            Return ldapSelected
        End Get
    End Property

    Private _useActiveDirectoryAuth As Boolean?

    Private ReadOnly Property UseActiveDirectoryAuth As Boolean
        Get
            If (Not _useActiveDirectoryAuth.HasValue) Then
                ' Any non-blank setting value switches the control to directory login, and the
                ' result is cached for the life of this instance.
                _useActiveDirectoryAuth = Not String.IsNullOrWhiteSpace(Library.Settings.GetSetting(Of String)("ValdaRex.ADLogin.LDAPPaths"))
            End If
            Return _useActiveDirectoryAuth.Value
        End Get
    End Property

End Class
