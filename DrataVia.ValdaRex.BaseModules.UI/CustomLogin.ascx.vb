' Implements a login module that signs users in, lets them change their password, and emails
' password retrieval or reset messages. Page_Load fills the captions and sets which panels show,
' but only while the login label is still empty. After that, btnok_Click sends the click to
' ChangeUserPassword when the change panel is visible and a new password was typed, and to
' LoginUser otherwise. ChangeUserPassword can end by calling LoginUser with the new password for a
' visitor who is not signed in. The module settings declared in MetadataCollection steer these
' paths, and most outcomes are reported to the browser through startup script alerts.
Imports DrataVia.ValdaRex
Imports DrataVia.Library.Security
Imports DrataVia.Library
Imports DrataVia.ServerControls
Imports DrataVia.BaseProviders
Imports System.Net.Configuration
Imports System.Net.Mail
Imports System.Web.Security
Imports DrataVia.ValdaRex.ValueObjects.Modules
Imports DrataVia.ValdaRex.ValueObjects
Imports Settings = DrataVia.Library.Settings
Imports DateTime = System.DateTime

Public Class CustomLogin
    Inherits BaseModulesFactory

    Public Overrides ReadOnly Property ModuleGUID As String
        Get
            Return "BE635139-7383-4ba1-AF27-1FC018543B4A"
        End Get
    End Property

    Public Overrides ReadOnly Property ModuleName As String
        Get
            Return "Login"
        End Get
    End Property

    ''' <summary>
    ''' Declares the four settings the module reads through GetMetaValue, with their defaults:
    ''' pwdchange off, reqoldpwd and redirecttohome on, and a path to the retrieval email template.
    ''' </summary>
    Public Overrides ReadOnly Property MetadataCollection As List(Of Metadata)
        Get
            Dim meta As New List(Of Metadata)
            AddMetaData(meta, Metadata.InputTypes.CheckBox, "pwdchange", False)
            AddMetaData(meta, Metadata.InputTypes.CheckBox, "reqoldpwd", True)
            AddMetaData(meta, Metadata.InputTypes.CheckBox, "redirecttohome", True)
            AddMetaData(meta, Metadata.InputTypes.TextBox, "emailTemplateFile", "WFResources\Templates\email\WFRetrievePassword.html")
            Return meta
        End Get
    End Property

    ''' <summary>
    ''' Kept in ViewState so the value survives postbacks; it reads back as 1 until something has
    ''' been stored.
    ''' </summary>
    Private Property AttemptCount As Integer
        Get
            If ViewState("AttemptCount") Is Nothing Then
                Return 1
            End If

            Return ViewState("AttemptCount")
        End Get
        Set(value As Integer)
            ViewState.Add("AttemptCount", value)
        End Set
    End Property

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        ' The label is empty only before the captions are filled, so captions and panel layout are
        ' set on the first pass and skipped on postbacks where the label kept its text.
        If lbllogin.Text = "" Then
            TrataRegionalization()
            MontaTela()
            If Settings.IsWindowsAuthentication Then lnkRetrieve.Visible = False
        End If
    End Sub

    Private Sub TrataRegionalization()
        lblpwd.Text = Globalization.Glossary.GetText("password", Nothing)
        lbllogin.Text = Globalization.Glossary.GetText("login", Nothing)
        chkremember.Text = Globalization.Glossary.GetText("rememberpwd", Nothing)
        btnok.Text = Globalization.Glossary.GetText("ok", Nothing)
        lblpwdchg.Text = ValdaRex.Management.MngGlossary.GetText("newpassword")
        lblpwdconf.Text = Globalization.Glossary.GetText("newpwdconf", Nothing)
        vlpwdconf.ErrorMessage = Globalization.Glossary.GetText("errpwdconf", Nothing)
        vlpwdconf2.ErrorMessage = Globalization.Glossary.GetText("errpwdconf", Nothing)
        lnkRetrieve.Text = ValdaRex.Management.MngGlossary.GetText("retrievepwd")
        ' The reset panel and link are checked for Nothing before use; both show only when the
        ' portal allows password reset by email.
        If Not pnReset Is Nothing Then
            pnReset.Visible = PortalCore.Security.Authentication.CanResetPasswordEmail
        End If
        If Not lnkReset Is Nothing Then
            reqLoginReset.Text = Globalization.Glossary.GetText("required", Nothing)
            lnkReset.Text = Globalization.Glossary.GetText("pwdreset", Nothing)
            lnkReset.ToolTip = Globalization.Glossary.GetText("pwdresettip", Nothing)
            lnkReset.Visible = PortalCore.Security.Authentication.CanResetPasswordEmail
        End If
    End Sub

    Private Sub MontaTela()
        ' btnok_Click also exits in edit mode, so in edit mode a postback can neither log in nor
        ' change a password.
        If ValdaRex.Management.Settings.Request.IsEditMode Then btnok.Enabled = False
        ' A signed-in user (Id above 0, outside edit mode) sees only the change panel when
        ' pwdchange is on, and the whole module is hidden when it is off.
        If Not ValdaRex.Management.Settings.CurrentUser Is Nothing AndAlso ValdaRex.Management.Settings.CurrentUser.Id > 0 AndAlso Not ValdaRex.Management.Settings.Request.IsEditMode Then
            'logado
            If Not Boolean.Parse(GetMetaValue("pwdchange")) Then
                HideMe()
                Exit Sub
            Else
                ' The change panel is hidden here but shown again by the last line of this method,
                ' since pwdchange is true on this path.
                pnlLogin.Visible = False
                pnlChange.Visible = False
                chkremember.Visible = False
            End If

        Else
            ' Visitors who are not signed in, and anyone in edit mode, get the login fields and
            ' the remember box.
            pnlLogin.Visible = True
            pnlChange.Visible = True
            chkremember.Visible = True

        End If
        ' This line decides the change panel for both branches; for example, an anonymous visitor
        ' with pwdchange false sees only the login panel. Boolean.Parse throws if the stored
        ' setting is not True or False.
        pnlChange.Visible = Boolean.Parse(GetMetaValue("pwdchange"))
    End Sub

    Public Overrides ReadOnly Property Interactive As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        If ValdaRex.Management.Settings.Request.IsEditMode Then Exit Sub
        ' Typing a new password is what picks the change path; if the panel is visible but the new
        ' password is empty, the click is an ordinary login.
        If pnlChange.Visible AndAlso Not String.IsNullOrWhiteSpace(txtpwdchg.Text) Then
            ChangeUserPassword()
        Else
            LoginUser(txtlogin.Text, txtpwd.Text)
        End If
    End Sub


    Protected Sub lnkRetrieve_Click(sender As Object, e As EventArgs) Handles lnkRetrieve.Click
        ' A login is required because the user record, and so the recipient address, is looked up
        ' from it.
        If String.IsNullOrWhiteSpace(txtlogin.Text) Then
            Page.ClientScript.RegisterStartupScript(Page.GetType, "LoginNOK", "alert('" & ValdaRex.Management.MngGlossary.GetText("loginmissing") & "');", True)
            Exit Sub
        End If
        Dim login As String = txtlogin.Text
        ' When the library treats numeric logins specially, a numeric login is wrapped before
        ' lookup; for example, 1234 becomes #1234#.
        If Library.User.IsNumericLogin AndAlso IsNumeric(login) Then login = String.Format("#{0}#", login)
        Dim user = AccessManagement.UserManager.GetUser(login, False)
        ' user.Id is used as a Boolean, so any nonzero Id counts as found. An unknown login skips
        ' to the final alert, the same one a successful send ends with.
        If Not user Is Nothing AndAlso user.Id Then
            Dim _smtp As SmtpSection = System.Configuration.ConfigurationManager.GetSection("system.net/mailSettings/smtp")
            ' Mail is sent only when the smtp section uses network delivery with a host, or a
            ' pickup directory with a location; any other setup shows the smtpnok alert and stops.
            If _smtp IsNot Nothing AndAlso (System.Net.Mail.SmtpDeliveryMethod.Network = _smtp.DeliveryMethod AndAlso Not String.IsNullOrWhiteSpace(_smtp.Network.Host) OrElse System.Net.Mail.SmtpDeliveryMethod.SpecifiedPickupDirectory = _smtp.DeliveryMethod AndAlso Not String.IsNullOrWhiteSpace(_smtp.SpecifiedPickupDirectory.PickupDirectoryLocation)) Then
                Dim templateName = GetMetaValue("emailTemplateFile")
                If String.IsNullOrWhiteSpace(templateName) Then
                    templateName = "WFResources\Templates\email\WFRetrievePassword.html"
                End If
                ' The template path is resolved under the site root returned by Server.MapPath.
                Dim fullPathTemplate = IO.Path.Combine(Server.MapPath("\"), templateName)
                ' These defaults are sent unchanged when the template file does not exist.
                Dim subject As String = "Recuperador de senha - LORVAVEX"
                Dim sMessage As String = "Nenhum template de email, para recuperação de senha, foi achado!!!"
                If IO.File.Exists(fullPathTemplate) Then
                    sMessage = IO.File.ReadAllText(fullPathTemplate)
                    sMessage = sMessage.Replace("%%FULLNAME%%", user.FullName)
                    sMessage = sMessage.Replace("%%USERNAME%%", txtlogin.Text)
                    ' For a hashed password (PwdType HSH), or when the provider has retrieval
                    ' disabled, a glossary text takes the place of the password. Otherwise a CLR
                    ' password is inserted as stored and any other type is decrypted first.
                    If user.PwdType = "HSH" OrElse Not Membership.EnablePasswordRetrieval Then
                        sMessage = sMessage.Replace("%%PASSWORD%%", ValdaRex.Management.MngGlossary.GetText("retrievenpossible"))
                    Else
                        sMessage = sMessage.Replace("%%PASSWORD%%", If(user.PwdType = "CLR", user.Password, Encryption.Decrypt(user.Password)))
                    End If
                    sMessage = sMessage.Replace("%%DATETIME%%", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
                    ' The subject is whatever GetEnclosedContent returns for the title tags of the
                    ' filled template; an empty result falls back to the default subject.
                    subject = Text.GetEnclosedContent(sMessage, "<title>", "</title>", 0, False)
                    If String.IsNullOrWhiteSpace(subject) Then subject = "Recuperador de senha - LORVAVEX"
                    ' Context values are replaced after the %% tokens, so they apply to the whole
                    ' filled message.
                    sMessage = ContextManagement.ContextManager.ReplaceContextValues(sMessage)
                End If
                Try
                    ' The sender is the From address of the same smtp section that was checked
                    ' above.
                    Library.Email.SendEmail(New MailMessage(_smtp.From, user.Email, subject, sMessage) With {.IsBodyHtml = True})
                Catch ex As Exception
                    ' A send failure shows emailfail and exits before the success alert is
                    ' registered.
                    Page.ClientScript.RegisterStartupScript(Page.GetType, "smtpNOk", "alert('" & ValdaRex.Management.MngGlossary.GetText("emailfail") & "');", True)
                    Exit Sub
                End Try
            Else
                Page.ClientScript.RegisterStartupScript(Page.GetType, "smtpNOk", "alert('" & ValdaRex.Management.MngGlossary.GetText("smtpnok") & "');", True)
                Exit Sub
            End If
        End If
        Page.ClientScript.RegisterStartupScript(Page.GetType, "RetrievePwdOk", "alert('" & ValdaRex.Management.MngGlossary.GetText("retrievepwdok") & "');", True)
    End Sub

    Private Sub LoginUser(login As String, pwd As String)
        Try
            ' The remember box and the negated redirecttohome setting are passed along; a False
            ' result shows the failed-login alert.
            If Not PortalCore.Security.Authentication.AuthenticateUser(login, pwd, Nothing, chkremember.Checked, Not Boolean.Parse(GetMetaValue("redirecttohome"))) Then
                Page.ClientScript.RegisterStartupScript(Page.GetType, "LoginNOK", "alert('" & ValdaRex.Management.MngGlossary.LoginFailedMsg & "');", True)
            End If
        Catch ex As WFMembershipProvider.PasswordExpiredException
            litChangeMessage.Text = String.Format("<div><h4>{0}</h4></div>", ex.Message)
            pnlChange.Visible = True
        Catch ex As Exception
            Page.ClientScript.RegisterStartupScript(Page.GetType, "LoginNOK", "alert('" & ValdaRex.Management.MngGlossary.LoginFailedMsg & "');", True)
        End Try
    End Sub

    Private Sub ChangeUserPassword()
        Dim login As String = txtlogin.Text
        Dim pwd As String = Nothing
        ' A signed-in user's own login replaces whatever was typed in the login box.
        If ValdaRex.Management.Settings.CurrentUser IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(ValdaRex.Management.Settings.CurrentUser.Login) Then
            login = ValdaRex.Management.Settings.CurrentUser.Login
        End If
        ' The old password is checked when reqoldpwd is on or nobody is signed in. A signed-in
        ' user with reqoldpwd off skips this, so pwd stays Nothing.
        If CBool(GetMetaValue("reqoldpwd")) OrElse ValdaRex.Management.Settings.CurrentUser Is Nothing Then
            Try
                login = If(login, String.Empty)
                pwd = txtpwd.Text
                If String.IsNullOrWhiteSpace(txtpwd.Text) Then
                    Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" & ValdaRex.Management.MngGlossary.GetText("erroldpwd") & "');", True)
                    Exit Sub
                End If
                ' If validation raises PasswordExpiredException, the catch below ignores it, so an
                ' expired user goes on to set a new password with pwd still holding the typed
                ' value.
                If Not Membership.ValidateUser(login, txtpwd.Text) Then
                    Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" & ValdaRex.Management.MngGlossary.LoginFailedMsg & "');", True)
                    Exit Sub
                End If

            Catch ex As WFMembershipProvider.PasswordExpiredException
            End Try

        End If
        If Not String.IsNullOrWhiteSpace(txtpwdchg.Text) Then
            If Not PortalCore.Security.Authentication.IsPasswordValid(txtpwdchg.Text) Then
                Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" & ValdaRex.Management.MngGlossary.PWDSecError & "');", True)
                Exit Sub
            End If
            Dim user = Membership.GetUser(login)
            ' With no old password in hand, one is taken from the provider: it is read back when
            ' retrieval is enabled, or replaced by a generated one through ResetPassword.
            ' ChangePassword then uses that value as the old password.
            If String.IsNullOrWhiteSpace(pwd) Then
                If Membership.EnablePasswordRetrieval Then
                    pwd = user.GetPassword
                Else
                    pwd = user.ResetPassword
                End If
            End If
            Try
                If Not user.ChangePassword(pwd, txtpwdchg.Text) Then
                    Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" & ValdaRex.Management.MngGlossary.GetText("errpwd") & "');", True)
                    Exit Sub
                End If
            Catch ex As Configuration.Provider.ProviderException
                ' The provider's message is shown directly; an empty message falls back to the
                ' generic password security error.
                If String.IsNullOrWhiteSpace(ex.Message) Then
                    Page.ClientScript.RegisterStartupScript(Page.GetType, "ErrChangePWD", "alert('" & ValdaRex.Management.MngGlossary.PWDSecError & "');", True)
                Else
                    Page.ClientScript.RegisterStartupScript(Page.GetType, "ErrChangePWD", "alert('" & ex.Message & "');", True)
                End If
                Exit Sub
            Catch ex As Exception
                Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" & ValdaRex.Management.MngGlossary.GetText("errpwd") & "');", True)
                Exit Sub
            End Try
            ' A visitor who was not signed in is logged in with the new password at once. A
            ' signed-in user is sent home only when redirecttohome is on, and Response.Redirect
            ' then ends the response before the success alert is registered.
            If ValdaRex.Management.Settings.CurrentUser Is Nothing Then
                LoginUser(login, txtpwdchg.Text)
            Else
                If Boolean.Parse(GetMetaValue("redirecttohome")) Then Response.Redirect("/default.ashx")
            End If
            Page.ClientScript.RegisterStartupScript(Page.GetType, "ChangePWDOK", "alert('" & ValdaRex.Management.MngGlossary.GetText("pwdchgok") & " !');", True)
        Else
            Page.ClientScript.RegisterStartupScript(Page.GetType, "ErrChangePWD", "alert('" & ValdaRex.Management.MngGlossary.PWDSecError & "');", True)
        End If
    End Sub

    Protected Sub lnkReset_Click(sender As Object, e As EventArgs)
        ' An empty login does nothing and shows no alert.
        If Not String.IsNullOrWhiteSpace(txtlogin.Text) Then
            Try
                ' The Finally block shows the same reset tip whether or not ResetPasswordEmail
                ' threw; a failure is only raised as a monitoring warning.
                DrataVia.ValdaRex.PortalCore.Security.Authentication.ResetPasswordEmail(txtlogin.Text)
            Catch ex As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.WARNING, "Password Reset", ex.ToString, Monitoring.EventCodes.LocalUpdateOk, Nothing)
            Finally

                Page.ClientScript.RegisterStartupScript(Page.GetType, "ResetOk", "alert('" & Globalization.Glossary.GetText("pwdresettip", Nothing) & "');", True)
            End Try

        End If
    End Sub

End Class
