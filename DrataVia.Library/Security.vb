' Adds optional checks on top of forms authentication, each turned on by a setting or by the
' presence of an external provider: one active login per user, binding the auth ticket to the
' session and client address, and delegation to a MEF-discovered validator. AppendWhiteListInfo
' stamps a cookie's ticket and caches its identifier. ValidateAuthenticationCookie later runs the
' login-token, external and ticket checks in that order and signs out on failure. All checks share
' the ASP.NET cache, where AddToCache stores entries with the forms timeout and ClearWhitelistInfo
' removes them.
Option Strict On
Option Explicit On
Option Compare Binary


Imports System.ComponentModel.Composition
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.Configuration
Imports System.Web.Security
Imports System.Xml.Serialization
Imports DrataVia.Monitoring

Public Module Security


#Region " White List Validation "

    ''' <summary>
    ''' True when at least one check is active: either setting is on or a validation provider is
    ''' found. The provider lookup runs again on each call.
    ''' </summary>
    Public Function HasWhiteListValidation() As Boolean
        Return PreventSessionHijacking OrElse PreventMultipleLogin OrElse HasExternalValidation()
    End Function

    ''' <summary>
    ''' Clears only when some check is active. It removes the user's login-token cookie and cache
    ''' entry, then the cached identifier for the current session and address.
    ''' </summary>
    Public Sub ClearWhitelistInfo()
        If HasWhiteListValidation() Then
            ClearUserLoginInfo()
            ClearSessionHijackingInfo()
        End If
    End Sub

#Region " Session Hijacking "

    ''' <summary>
    ''' Key that ties a ticket to where it was issued, such as "sessionid|address", or just the
    ''' address when no session exists yet. ValidateAuthenticationCookie reads the address as the
    ''' text after the last "|", which works for both forms.
    ''' </summary>
    Private ReadOnly Property HijackingIdentifier() As String
        Get
            If HttpContext.Current.Session Is Nothing Then
                Return HttpContext.Current.Request.ServerVariables("REMOTE_ADDR")
            Else
                Return String.Format("{0}|{1}", HttpContext.Current.Session.SessionID, HttpContext.Current.Request.ServerVariables("REMOTE_ADDR"))
            End If

        End Get
    End Property

    ''' <summary>
    ''' Off unless the setting says otherwise.
    ''' </summary>
    Private ReadOnly Property PreventSessionHijacking() As Boolean
        Get
            Return Settings.GetSetting(Of Boolean)("WFFramework.Security.PreventSessionHijacking", False)
        End Get
    End Property

    ''' <summary>
    ''' The ticket is rebuilt with the same name, dates and persistence, but its user data is
    ''' replaced by the encrypted identifier. The cookie's value is changed in place. The plain
    ''' identifier becomes the cache key that ValidateAuthenticationCookie looks up after decrypting
    ''' that user data.
    ''' </summary>
    Public Sub AppendWhiteListInfo(ByRef authCookie As System.Web.HttpCookie)
        If (HasWhiteListValidation()) Then
            Dim authTicket As FormsAuthenticationTicket = FormsAuthentication.Decrypt(authCookie.Value)
            Dim updatedAuth = New FormsAuthenticationTicket(authTicket.Version, authTicket.Name, authTicket.IssueDate, authTicket.Expiration, authTicket.IsPersistent, Encryption.Encrypt(HijackingIdentifier, True))
            authCookie.Value = FormsAuthentication.Encrypt(updatedAuth)
            AddToCache(HijackingIdentifier, True)
        End If

    End Sub

    ''' <summary>
    ''' Each check runs only when it is enabled and the earlier ones passed. The non-short-circuit
    ''' And still evaluates HasExternalValidation and PreventSessionHijacking when result is already
    ''' False, but their bodies are skipped.
    ''' </summary>
    Public Function ValidateAuthenticationCookie(authCookie As HttpCookie) As Boolean
        Dim result As Boolean = True
        Try
            If (PreventMultipleLogin) Then
                result = ValidateAuthentication()
            End If
            If (result And HasExternalValidation()) Then
                result = ValidateExternalAuth()
            End If

            If (result And PreventSessionHijacking) Then
                ' A request with no auth cookie, or an empty one, passes this check.
                If (authCookie Is Nothing OrElse String.IsNullOrWhiteSpace(authCookie.Value)) Then
                    Return True
                End If

                Dim authTicket As FormsAuthenticationTicket = FormsAuthentication.Decrypt(authCookie.Value)
                Dim encryptedPath As String = Encryption.Decrypt(authTicket.UserData)
                ' Fails when the ticket's user data decrypts to nothing or whitespace.
                If (String.IsNullOrWhiteSpace(encryptedPath)) Then
                    Return False
                End If

                ' The cookie is checked in AuthenticateRequest, before the session exists, so the
                ' address the ticket was issued to (after the last "|") is compared with the caller's.
                Dim issuedAddress As String = encryptedPath.Substring(encryptedPath.LastIndexOf("|"c) + 1)
                ' For example, identifier "s1|addr" passes only when the request's REMOTE_ADDR
                ' equals addr and the key "s1|addr" is still cached. An expired or cleared entry
                ' fails.
                result = String.Equals(issuedAddress, HttpContext.Current.Request.ServerVariables("REMOTE_ADDR"), StringComparison.Ordinal) AndAlso HttpContext.Current.Cache(encryptedPath) IsNot Nothing
            End If
            Return result
        Finally
            ' Runs on every exit path and signs out whenever the local result is False at that
            ' point.
            If (Not result) Then
                FormsAuthentication.SignOut()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Removes only the entry for the current request's session and address.
    ''' </summary>
    Private Sub ClearSessionHijackingInfo()
        If (HttpContext.Current.Cache(HijackingIdentifier) IsNot Nothing) Then
            HttpContext.Current.Cache.Remove(HijackingIdentifier)
        End If
    End Sub
#End Region

#Region " Multiple Login "

    ''' <summary>
    ''' Builds the cache key for a user's login token. The "[Mobile]." marker is added only when the
    ''' user agent matches the mobile pattern (case-insensitive) and the URL lies under the site's
    ''' ~/mobile path. For example, "WhitelistInfo.User.[Mobile].user1" and
    ''' "WhitelistInfo.User.user1" are separate keys, so one desktop login and one mobile login can
    ''' exist together.
    ''' </summary>
    Private Function GetUserLoginIdentifier(ByVal userName As String) As String
        Dim deviceMarker = String.Empty
        If (HttpContext.Current IsNot Nothing) Then
            Dim ua = If(HttpContext.Current.Request.UserAgent, String.Empty)
            Dim isMobile = Regex.IsMatch(ua, "(?is)windows phone|android|ipad|iphone|ipod")
            If (isMobile) Then
                Dim mobileVirtualPath = $"{HttpContext.Current.Request.Url.Scheme}://{HttpContext.Current.Request.Url.Authority}{VirtualPathUtility.ToAbsolute("~/mobile")}"
                If (HttpContext.Current.Request.Url.ToString().StartsWith(mobileVirtualPath, StringComparison.InvariantCultureIgnoreCase)) Then
                    deviceMarker = "[Mobile]."
                End If
            End If
        End If
        Return String.Format("WhitelistInfo.User.{0}{1}", deviceMarker, userName)
    End Function

    ''' <summary>
    ''' A new GUID on each call makes every issued token unique.
    ''' </summary>
    Private Function GetAuthIdentifier(ByVal userName As String) As String
        Return String.Format("{0}|{1}", userName, Guid.NewGuid().ToString())
    End Function

#End Region

#End Region

#Region " Levels of Validation "

    Private ReadOnly Property PreventMultipleLogin() As Boolean
        Get
            Return Settings.GetSetting(Of Boolean)("WFFramework.Security.PreventMultipleLogin", False)
        End Get
    End Property

    ''' <summary>
    ''' An explicit name wins; otherwise the current identity's name is used, else Nothing.
    ''' </summary>
    Private Function GetUserName(Optional ByVal userName As String = Nothing) As String
        If (Not String.IsNullOrWhiteSpace(userName)) Then
            Return userName
        ElseIf (HttpContext.Current.User IsNot Nothing AndAlso HttpContext.Current.User.Identity IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(HttpContext.Current.User.Identity.Name)) Then
            Return HttpContext.Current.User.Identity.Name
        Else
            Return Nothing
        End If
    End Function

#Region " Login Validation "

    ''' <summary>
    ''' When a user has no cached token, a fresh token is written to the ZURIAUTH cookie and cached.
    ''' Later requests must present exactly that cookie value, so a second browser is refused with a
    ''' security warning until the cached token expires or is cleared. The check passes when the
    ''' setting is off, no user name is known, or there is no HTTP context.
    ''' </summary>
    Public Function ValidateAuthentication(Optional ByVal userName As String = Nothing) As Boolean
        If (Not PreventMultipleLogin) Then
            Return True
        End If

        userName = GetUserName(userName)

        If (String.IsNullOrWhiteSpace(userName)) Then
            Return True
        End If
        If (HttpContext.Current Is Nothing) Then
            Return True
        End If

        Dim userLoginKey = GetUserLoginIdentifier(userName)
        If (HttpContext.Current.Cache(userLoginKey) Is Nothing) Then
            Dim authCookieContent = GetAuthIdentifier(userName)
            HttpContext.Current.Response.Cookies.Add(New HttpCookie("ZURIAUTH", authCookieContent))
            AddToCache(userLoginKey, authCookieContent)
        Else
            Dim cachedValue = CStr(HttpContext.Current.Cache.Get(userLoginKey))
            Dim authCookie = HttpContext.Current.Request.Cookies.Get("ZURIAUTH")
            ' Compared by exact string equality with the cached token.
            If (authCookie Is Nothing OrElse authCookie.Value <> cachedValue) Then
                Events.Raise(EventTypes.SecurityWarning, "Authentication", $"Simultaneous login atempt detected for user '{userName}'. Session access blocked by whitelist validation.", Monitoring.EventCodes.WFFrameworkLibraryEvent, Nothing)
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Expires the ZURIAUTH cookie and drops the user's cached token, so the next request issues a
    ''' new one. The key follows the current request's URL, so mobile and desktop entries are
    ''' cleared separately.
    ''' </summary>
    Private Sub ClearUserLoginInfo()
        '' remove some settings in case user still has old one.
        If (HttpContext.Current.Response.Cookies("ZURIAUTH") IsNot Nothing) Then
            HttpContext.Current.Response.Cookies("ZURIAUTH").Expires = Now.AddDays(-1)
        End If
        If (HttpContext.Current.User IsNot Nothing) Then
            If (HttpContext.Current.User.Identity IsNot Nothing) Then
                If (Not String.IsNullOrWhiteSpace(HttpContext.Current.User.Identity.Name)) Then
                    Dim userLoginKey = GetUserLoginIdentifier(HttpContext.Current.User.Identity.Name)
                    If (HttpContext.Current.Cache(userLoginKey) IsNot Nothing) Then
                        HttpContext.Current.Cache.Remove(userLoginKey)
                    End If
                End If
            End If
        End If
    End Sub
#End Region

#Region " External Validation "

    Public Function HasExternalValidation() As Boolean
        Return AuthenticationProvider.GetProvider() IsNot Nothing
    End Function

    ''' <summary>
    ''' Delegates to the first provider found. Having no user name or no provider counts as success;
    ''' an exception is logged as a security warning and counts as failure.
    ''' </summary>
    Public Function ValidateExternalAuth(Optional ByVal userName As String = Nothing) As Boolean
        Try
            userName = GetUserName(userName)

            If (String.IsNullOrWhiteSpace(userName)) Then
                Return True
            End If

            Dim provider = AuthenticationProvider.GetProvider()
            If (provider IsNot Nothing) Then
                Return provider.ValidateAuthentication(userName)
            End If
        Catch ex As Exception
            Events.Raise(EventTypes.SecurityWarning, "External Validation", ex.ToString(), Monitoring.EventCodes.WFFrameworkLibraryEvent, Nothing)
            Return False
        End Try
        Return True
    End Function

#End Region

#End Region

#Region " Util "

    ''' <summary>
    ''' Module-level fields, shared by all requests. A zero AuthTimeout means the forms settings
    ''' have not been loaded yet.
    ''' </summary>
    Private IsSlidingExpiration As Boolean = True
    Private AuthTimeout As TimeSpan = New TimeSpan(0L)

    ''' <summary>
    ''' Reads the forms timeout and sliding flag from the root web.config once and keeps them. A
    ''' timeout of two whole days or more is capped at 24 hours: 3 days becomes 24:00:00, while 1
    ''' day 12 hours stays as it is because Days is 1. A configured zero timeout makes this re-read
    ''' the settings on each call.
    ''' </summary>
    Private Function GetAuthTimeout() As TimeSpan
        If AuthTimeout.Ticks <> 0L Then
            Return AuthTimeout
        End If
        Dim config = CType(WebConfigurationManager.OpenWebConfiguration("/").GetSection("system.web/authentication"), AuthenticationSection).Forms
        Select Case config.Timeout.Days
            Case Is > 1
                config.Timeout = New TimeSpan(24, 0, 0)
        End Select
        IsSlidingExpiration = config.SlidingExpiration
        AuthTimeout = config.Timeout
        Return AuthTimeout
    End Function

    ''' <summary>
    ''' Sliding entries expire after the timeout passes without access. Absolute entries expire
    ''' after the timeout plus one minute, so a 30-minute timeout gives 31 minutes. Cache.Add keeps
    ''' any existing entry under the same key.
    ''' </summary>
    Private Sub AddToCache(cacheKey As String, cacheValue As Object)
        Dim timeout As TimeSpan = GetAuthTimeout()
        If (IsSlidingExpiration) Then
            HttpContext.Current.Cache.Add(cacheKey, cacheValue, Nothing, Date.MaxValue, timeout, Caching.CacheItemPriority.Normal, Nothing)
        Else
            Dim offset As Double = timeout.TotalMinutes + 1
            HttpContext.Current.Cache.Add(cacheKey, cacheValue, Nothing, Now.AddMinutes(offset), TimeSpan.Zero, Caching.CacheItemPriority.Normal, Nothing)
        End If
    End Sub

#End Region

#Region " SubClasses "

    Public Class AuthenticationProvider

        ''' <summary>
        ''' InheritedExport makes every subclass a MEF export of this base type, which GetProvider
        ''' collects. ValidateAuthentication gets the user name and decides whether validation
        ''' passes.
        ''' </summary>
        <InheritedExport()>
        <Serializable()>
        Public MustInherit Class ValidationProviderBase

            Public MustOverride Function ValidateAuthentication(userLogin As String) As Boolean

            Protected Sub New()
                MyBase.New()
            End Sub

            Public Overridable ReadOnly Property ControlPriority As Integer
                Get
                    Return 1
                End Get
            End Property

        End Class

        ''' <summary>
        ''' Takes the first provider in the order the list returns them; ControlPriority is not
        ''' consulted here. Returns Nothing when the list is Nothing or empty.
        ''' </summary>
        Friend Shared Function GetProvider() As ValidationProviderBase
            Dim providers As IEnumerable(Of ValidationProviderBase) = MEFHelper.List(Of ValidationProviderBase)(True)
            If (providers Is Nothing) Then
                Return Nothing
            End If
            Return providers.FirstOrDefault()
        End Function


    End Class

#End Region

End Module
