Imports System.Configuration.Provider
Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.Hosting
Imports System.Web.Security
Imports DrataVia.AccessManagement
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.Management.Settings.Request
Imports DateTime = System.DateTime

Namespace Security

''' <summary>
''' Signs users in through the configured Membership providers, slows repeated failures with a
''' per-login cache counter, issues the forms cookie with whitelist info, and handles password
''' change and reset emails.
''' </summary>
Public Class Authentication

#Region " Whitelist Support "

    Public Shared Sub ClearWhiteList()
        Library.Security.ClearWhitelistInfo()
    End Sub

    Public Shared Sub CheckWhiteList()
        ' The logoff page is exempt so a user who fails the whitelist check can still sign out.
        ' The match is a suffix test on the lowercased full URL, so a query string after
        ' logoff.aspx means it is not exempt.
        If Library.Security.HasWhiteListValidation AndAlso Not HttpContext.Current.Request.Url.ToString().ToLower().EndsWith("logoff.aspx") Then
            If Not Library.Security.ValidateAuthenticationCookie(HttpContext.Current.Request.Cookies(FormsAuthentication.FormsCookieName)) Then
                ' Redirect without an endResponse argument ends the response, so nothing after
                ' this runs for the request.
                HttpContext.Current.Response.Redirect(Management.Settings.AppSettings.Paths.Root & "AccessDenied.htm")
            End If
        End If
    End Sub

#End Region

#Region " Authenticate User "


    ''' <summary>
    ''' Update the current authenticated user
    ''' </summary>
    ''' <param name="userLogin"></param>
    ''' <param name="keepCurrentPage"></param>
    ''' <remarks></remarks>
    Public Shared Sub UpdateAuthenticatedUser(ByVal userLogin As String, ByVal keepCurrentPage As Boolean)
        ' Armazena o novo cookie de autenticação
        Authentication.SetAuthCookie(userLogin, False)

        ' Segue para a próxima página
        Authentication.RedirectAuthenticatedUser(keepCurrentPage)
    End Sub

    ''' <summary>
    ''' Executa a autenticação do usuário
    ''' </summary>
    ''' <param name="userLogin"></param>
    ''' <param name="userPassword"></param>
    ''' <param name="newPassword"></param>
    ''' <param name="persistAuthentication"></param>
    ''' <param name="keepCurrentPage"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function AuthenticateUser(ByVal userLogin As String,
                                            ByVal userPassword As String,
                                            ByVal newPassword As String,
                                            ByVal persistAuthentication As Boolean,
                                            ByVal keepCurrentPage As Boolean) As Boolean

        ' The login is normalized before it is used in the cache key and in ValidateUser, so
        ' failures are counted under the same form that is validated.
        userLogin = Library.User.ParseNumericLogin(userLogin)

        ' Get the login tries for a given membership
        Dim cacheToken As String = "WFLogin.Fail." & userLogin

        ' Valida o usuário usando os Membership Providers configurados para o Portal
        If Not Membership.ValidateUser(userLogin, userPassword) Then
            ' In case of failure
            Dim loginFailCount As Integer
            ' The first failure counts as 1, and each failure stores double the count. Delays run
            ' 1s, 2s, 4s, 8s: the third failure sleeps 4s and stores 8. The count and the delay
            ' stay at 8 after that.
            If CacheManagement.GetFromCache(cacheToken) IsNot Nothing Then
                loginFailCount = CInt(CacheManagement.GetFromCache(cacheToken))
            Else
                loginFailCount = 1
            End If

            ' Sleep the thread for a given seconds (1000 Milliseconds multiply per attempt count)
            Threading.Thread.Sleep(1000 * Math.Min(loginFailCount, 8))

            ' Increment the fail by two
            loginFailCount = Math.Min(loginFailCount, 8) * 2
            loginFailCount = Math.Min(loginFailCount, 8)

            ' Add to Cache the new count
            CacheManagement.SaveToCache(cacheToken, loginFailCount)

            ' ... return failure
            Return False

        Else
            ' In case of success (user authenticated)

            ' ... token validated successfully, remove the token from cache
            CacheManagement.RemoveFromCache(cacheToken)

            ' if authenticated, create/renew persistent cookie
            Authentication.SetAuthCookie(userLogin, persistAuthentication)

            ' seta a nova senha do login
            If Not String.IsNullOrWhiteSpace(newPassword) Then

                ' Verifica se a senha é válida
                If Not IsPasswordValid(newPassword) Then
                    ' Policy rejection and provider refusal raise the same glossary message.
                    Throw New ProviderException(MngGlossary.GetText("errpwdsec"))
                End If

                ' Seta a nova senha somente se a troca for feita com sucesso
                If Not Membership.GetUser(userLogin).ChangePassword(userPassword, newPassword) Then
                    Throw New ProviderException(MngGlossary.GetText("errpwdsec"))
                End If

            End If

            ' ... redirect user
            Authentication.RedirectAuthenticatedUser(keepCurrentPage)

            ' ... and return success
            Return True
        End If

    End Function

    ''' <summary>
    ''' Seta o cookie de autenticação do WF
    ''' </summary>
    ''' <param name="userLogin"></param>
    ''' <param name="persistAuthentication"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetAuthCookie(ByVal userLogin As String, ByVal persistAuthentication As Boolean)

        ' The ticket is always created as persistent. persistAuthentication only controls whether
        ' SetCookieExpiration replaces the expiry.
        Dim authCookie = FormsAuthentication.GetAuthCookie(userLogin, True)

        ' CheckWhiteList later validates this cookie, so the info must be appended before the
        ' cookie is added to the response.
        Library.Security.AppendWhiteListInfo(authCookie)

        ' Set cookie expiration
        Authentication.SetCookieExpiration(authCookie, persistAuthentication)


        ' Se a requisição foi por https, força o cookie a ser secure
        authCookie.Secure = HttpContext.Current.Request.IsSecureConnection

        ' The cookie is added before any password change in AuthenticateUser, so a
        ' ProviderException thrown there still leaves this cookie on the response.
        HttpContext.Current.Response.Cookies.Add(authCookie)

    End Sub

    Public Shared Sub SetAPICookie(ByVal persistAuthentication As Boolean)
        ' POSTando o login e password para a api
        Dim myWebClient As New WebClient
        Dim pageHtml As String = String.Empty
        Try
            Dim siteUrl As String = HttpContext.Current.Request.Url.GetLeftPart(UriPartial.Authority)
            Dim apiToken As String = "YOUR-API-TOKEN"
            pageHtml = myWebClient.DownloadString($"{siteUrl}/api/v10/{apiToken}")
        Catch
            ' Any download failure becomes this single InvalidOperationException, with no
            ' InnerException.
            Throw New InvalidOperationException("Oops!! ERROR has occured, something is wrong with your address")
        End Try

        Dim authCookie = New HttpCookie("lorvavex-api", pageHtml)
        ' Set cookie expiration
        Authentication.SetCookieExpiration(authCookie, persistAuthentication)
        ' Se a requisição foi por https, força o cookie a ser secure
        authCookie.Secure = HttpContext.Current.Request.IsSecureConnection
        HttpContext.Current.Response.Cookies.Add(authCookie)
    End Sub

    Private Shared Function GetAPIToken(ByVal userlogin As String) As String
        Return Nothing
    End Function

    ''' <summary>
    ''' When persistAuthentication is False, Expires is left as the cookie already has it.
    ''' </summary>
    Public Shared Sub SetCookieExpiration(ByVal cookie As HttpCookie, ByVal persistAuthentication As Boolean)
        If persistAuthentication Then
            ' The cookie time can either be long or null
            Dim cookieTimespanValue = Library.Settings.GetSetting(Of String)("Lorvavex.Authentication.CookieExpirationTimespan", Nothing)

            ' When null or empty we will revert to the days setting. When not defined or when the defined day is empty we will result in 365 days:
            If cookieTimespanValue Is Nothing OrElse String.IsNullOrWhiteSpace(cookieTimespanValue) OrElse cookieTimespanValue = "00:00:00" Then
                cookie.Expires = Now.AddDays(Library.Settings.GetSetting(Of Integer)("Lorvavex.Authentication.CookieExpirationDays", 365))
                Return
            End If

            ' The setting is read as H:M:S, whatever the variable names say. For example,
            ' "12:30:00" gives 12*3600 + 30*60 + 0 = 45000 s (12.5 h). A part that is not numeric
            ' makes CDbl throw, and any other number of parts falls back to the days setting.
            Dim timeParts = cookieTimespanValue.Split(":"c)
            If timeParts.Length = 3 Then
                Dim daysInSeconds = CDbl(timeParts(0)) * 60 * 60  ' – Converting hours to seconds
                Dim hoursInSeconds = CDbl(timeParts(1)) * 60   ' – Converting minutes to seconds
                Dim minutesInSeconds = CDbl(timeParts(2))   ' – Converting seconds to seconds
                cookie.Expires = Now.AddSeconds(daysInSeconds + hoursInSeconds + minutesInSeconds)
            Else
                cookie.Expires = Now.AddDays(Library.Settings.GetSetting(Of Integer)("Lorvavex.Authentication.CookieExpirationDays", 365))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Targets are tried in this order: ReturnURL (if keepCurrentPage), then the current page, then
    ''' the configured ValdaRex.ReturnURL, then the request's ReturnURL, then default.ashx.
    ''' </summary>
    Public Shared Sub RedirectAuthenticatedUser(ByVal keepCurrentPage As Boolean)
        If keepCurrentPage AndAlso Not String.IsNullOrEmpty(ReturnURL) Then
            If IsExternalUrl(ReturnURL) Then
                HttpContext.Current.Response.Redirect(SiteURL)
                Return
            End If
            HttpContext.Current.Response.Redirect(ReturnURL, True)
            Return
        End If

        If keepCurrentPage Then
            ' The match is case-sensitive. Only an uppercase USERLOGIN= key is renamed to USR=,
            ' and its value stays in the URL.
            HttpContext.Current.Response.Redirect(HttpContext.Current.Request.Url.ToString.Replace("USERLOGIN=", "USR="), True)
            Return
        End If

        ' The configured URL takes precedence over the request's ReturnURL and is not passed
        ' through IsExternalUrl.
        If Not String.IsNullOrEmpty(Library.Settings.GetSetting(Of String)("ValdaRex.ReturnURL", "")) Then
            HttpContext.Current.Response.Redirect(Library.Settings.GetSetting(Of String)("ValdaRex.ReturnURL", ""))
            Return
        End If

        If Not String.IsNullOrEmpty(HttpContext.Current.Request("ReturnURL")) Then

            Dim redirectTo As String = HttpContext.Current.Request("ReturnURL")

            If IsExternalUrl(redirectTo) Then
                HttpContext.Current.Response.Redirect(SiteURL)
                Return
            End If

            Dim sbUrl = New StringBuilder
            sbUrl.Append(HttpContext.Current.Request("ReturnURL"))

            ' Other query keys are carried onto the return URL. A key is skipped if it appears
            ' anywhere in the URL as a substring, so "id" is dropped when the URL holds "pageid".
            ' Values are appended as QueryString decoded them.
            For Each key As String In HttpContext.Current.Request.QueryString.Keys
                If Not String.IsNullOrWhiteSpace(key) AndAlso Not key.Equals("ReturnURL", StringComparison.InvariantCultureIgnoreCase) Then
                    If Not sbUrl.ToString().Contains(key) Then
                        If sbUrl.ToString().Contains("?") Then
                            sbUrl.AppendFormat("&{0}={1}", key, HttpContext.Current.Request.QueryString(key))
                        Else
                            sbUrl.AppendFormat("?{0}={1}", key, HttpContext.Current.Request.QueryString(key))
                        End If
                    End If
                End If
            Next
            HttpContext.Current.Response.Redirect(sbUrl.ToString(), True)
            Return
        End If

        HttpContext.Current.Response.Redirect(SiteURL & "default.ashx")
    End Sub

    ''' <summary>
    ''' Backslashes are turned into slashes first, so "\\host/x" and "/\host/x" both become
    ''' "//host/x" and count as external. An http(s) URL is internal only when it starts with
    ''' SiteURL.
    ''' </summary>
    Private Shared Function IsExternalUrl(ByVal url As String) As Boolean
        Dim candidate As String = url.Trim().Replace("\"c, "/"c).ToLower()
        If candidate.StartsWith("//") Then Return True
        If candidate.StartsWith("http") AndAlso Not candidate.StartsWith(SiteURL.ToLower()) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' The current request's friendly page address and site address (Management.Settings.Request).
    ''' </summary>
    Private Shared ReadOnly Property ReturnURL As String
        Get
            Return Management.Settings.Request.ReturnURL
        End Get
    End Property

    Private Shared ReadOnly Property SiteURL As String
        Get
            Return Management.Settings.Request.SiteURL
        End Get
    End Property
#End Region

#Region " Change password Support "

    ''' <summary>
    ''' This applies the same limits the Membership provider exposes, so a password can be rejected
    ''' before ChangePassword is called.
    ''' </summary>
    Public Shared Function IsPasswordValid(ByVal newPassword As String) As Boolean

        ' Check if the minimum allowed password length is set
        If Membership.MinRequiredPasswordLength > 0 AndAlso newPassword.Length < Membership.MinRequiredPasswordLength Then
            Return False
        End If

        ' Check if the minimum allowed non-alphanumeric characters is set
        If Membership.MinRequiredNonAlphanumericCharacters > 0 AndAlso Regex.Replace(newPassword, "\w", String.Empty).Length < Membership.MinRequiredNonAlphanumericCharacters Then
            Return False
        End If

        ' Check if the defined password strength validation is set
        If Not String.IsNullOrWhiteSpace(Membership.PasswordStrengthRegularExpression) AndAlso Not Regex.IsMatch(newPassword, Membership.PasswordStrengthRegularExpression) Then
            Return False
        End If

        Return True
    End Function

#End Region

#Region "Send Reset Password email"

    ''' <summary>
    ''' Envia um email de reset, caso esta funcionalidade esteja habilitada
    ''' </summary>
    ''' <param name="login">Login do usuário</param>
    ''' <remarks></remarks>
    Public Shared Sub ResetPasswordEmail(ByVal login As String)
        ' Validações
        login = Library.User.ParseNumericLogin(login)

        ' When the feature is disabled or the login is blank, the method returns silently, and the
        ' caller gets no signal.
        If Not CanResetPasswordEmail OrElse String.IsNullOrWhiteSpace(login) Then Return

        ' Obtendo o usuário
        Dim portalUser = UserManager.GetUser(login, False)

        ' An Id of 0 is treated the same as no user found.
        If portalUser Is Nothing OrElse portalUser.Id = 0 Then
            Throw New ApplicationException($"Não foi possível encontrar o usuário '{login}' para realizar o redefinição de senha")
        End If

        ' Obtendo o membership
        Dim membershipUser As MembershipUser = Membership.GetUser(login)

        If membershipUser Is Nothing Then
            Throw New ApplicationException($"Não foi possível encontrar o membership '{login}' para realizar a redefinição de senha")
        End If

        ' Obtendo o conteúdo do email
        Dim emailContent As String = GetResetPasswordEmailTemplate()

        ' The template is loaded first, so a missing template throws before the password is
        ' changed. If the send fails after this line, the password stays reset.
        Dim newPassword As String = membershipUser.ResetPassword()

        ' Pre-replaces
        emailContent = emailContent.Replace("%%FULLNAME%%", portalUser.FullName)
        ' This uses the stored login, not the normalized argument.
        emailContent = emailContent.Replace("%%USERNAME%%", portalUser.Login)
        emailContent = emailContent.Replace("%%PASSWORD%%", newPassword)
        emailContent = emailContent.Replace("%%DATETIME%%", DateTime.Now.Date.ToString("dd/MM/yyyy"))

        ' Trocando settings e resources
        emailContent = ContextManagement.ContextManager.ReplaceContextValues(emailContent)

        ' Obtendo o subject
        Dim title As String = Nothing
        ' The subject comes from the template's <title>. The match is case-insensitive and may
        ' span lines.
        Dim detectedTitle As Match = Regex.Match(emailContent, "(?is)\<title\>(?<t>.+?)\</title\>")

        If detectedTitle.Success Then
            title = detectedTitle.Groups("t").Value
        End If

        If String.IsNullOrWhiteSpace(title) Then
            title = "LORVAVEX - Redefinição de Senha"
        End If

        ' Preparando o email
        Using mMessage As New MailMessage()
            With mMessage
                .To.Add(portalUser.Email)
                .IsBodyHtml = True
                .Body = emailContent
                .Subject = title
            End With

            ' Disparando
            Using client As New SmtpClient()
                ' SmtpClient with no arguments takes host and sender settings from the system.net
                ' mailSettings configuration.
                client.Send(mMessage)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Obtém o conteúdo de email de restart password
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function GetResetPasswordEmailTemplate() As String
        ' The configured path is used only if the file exists. Otherwise the fixed path is used,
        ' and if that is missing too the method throws. Encoding.Default is the system ANSI code
        ' page.
        Dim filePath As String = ResetPasswordEmailTemplate

        Dim fileContent As String

        If String.IsNullOrWhiteSpace(filePath) OrElse Not File.Exists(filePath) Then
            filePath = HostingEnvironment.MapPath("~/WFResources/Templates/email/WFPasswordReset.html")

            If File.Exists(filePath) Then
                fileContent = File.ReadAllText(filePath, Encoding.Default)
            Else
                Throw New FileNotFoundException($"O arquivo de template de email de reset não foi encontrado ({filePath}).")
            End If

            Return fileContent
        End If

        fileContent = File.ReadAllText(filePath, Encoding.Default)

        Return fileContent
    End Function

    Public Shared ReadOnly Property CanResetPasswordEmail() As Boolean
        Get
            Return Library.Settings.GetSetting(Of Boolean)("ValdaRex.Security.CanResetPassword", False)
        End Get
    End Property

    Public Shared ReadOnly Property ResetPasswordEmailTemplate() As String
        Get
            Return Library.Settings.GetSetting(Of String)("ValdaRex.Security.ResetPasswordTemplate", "")
        End Get
    End Property


#End Region

End Class

End Namespace
