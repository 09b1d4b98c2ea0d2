' Runs per-request pipeline logic for the portal. BeginRequest first bounces plain HTTP to HTTPS
' when enforcement is on. Then, for .aspx and .ashx paths, it records the requested action, checks
' license status, site-online and setup-mode settings, and handles auto-login. It then resolves
' the current portal page and, for .ashx paths, rewrites the URL to that page's physical file.
' Settings.Request (Action, CurrentPage, ReturnURL) is the shared state, which SetCurrentPage
' fills before RewriteURL reads it. OnPreSendRequestHeaders is a separate entry point that strips
' server-identification headers and adds security headers taken from configuration.
Imports System.Web
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Library.Encryption
Imports DrataVia.ValdaRex.PortalCore.Security
Imports DrataVia.ValdaRex.PortalCore.ExportPages
Imports DrataVia.Library.Files
Imports System.Configuration
Imports Settings = DrataVia.ValdaRex.Management.Settings
Imports HttpRequest = System.Web.HttpRequest

Namespace Configuration

    Public Class PageRequest

#Region " Public Methods "

        ''' <summary>
        ''' Per-request entry point. Each check below either returns early, which leaves the request
        ''' untouched, or issues a redirect, so the order of checks decides which pages stay
        ''' reachable in which state.
        ''' </summary>
        Public Shared Sub BeginRequest()
            Try
                Trace.Write("ValdaRex", "Init PageRequest")
                ' Verify redirect to HTTPS if enabled. 
                ' Redirection begins immediately, 
                ' Due to caching issues continuing the 
                ' execution of the request beyond 
                ' authorization is problematic.
                If (VerifyRequiresHttpsRedirect(HttpContext.Current)) Then _
                    Exit Sub

                ' Uses Contains rather than EndsWith, so a path such as "/x.ashx/extra" is also
                ' processed. Any other path, such as a static file, passes through with no action
                ' parsed.
                If (HttpContext.Current.Request.Url.AbsolutePath.ToLower().Contains(".aspx") OrElse HttpContext.Current.Request.Url.AbsolutePath.ToLower().Contains(".ashx")) Then

                    'Determine what the user is requesting in the querystring
                    Dim request As HttpRequest = HttpContext.Current.Request

                    ' Parse the Action Requested
                    If (Not String.IsNullOrEmpty(request("ACTION"))) Then
                        ' The raw ACTION value is passed through DecNumber. An absent or empty
                        ' value gives None, and RewriteURL later relies on None to choose the
                        ' page-export branch.
                        Settings.Request.Action = DecNumber(request("ACTION"))
                    Else
                        Settings.Request.Action = RequestSettings.RequestAction.None
                    End If

                    ' Returning here, before the license check, keeps the configuration page
                    ' reachable even when the license is not legitimate.
                    If (request.Url.AbsolutePath.ToLower().EndsWith("configuration.aspx")) Then Return

                    ' A status other than Legitimate triggers one reset followed by a fresh read,
                    ' and only that second status drives the redirects below.
                    Dim lic As SELVILOR.License.Objects.License = SELVILOR.License.Manager.GetLicenseInfo()
                    If (lic.Status <> SELVILOR.License.Constantes.LicenseStatusValues.Legitimate) Then
                        SELVILOR.License.Manager.ResetLicense()
                        lic = SELVILOR.License.Manager.GetLicenseInfo()
                    End If
                    ' Response.Redirect with its default arguments ends the response, so the later
                    ' steps do not run. Statuses not listed here fall through and the request
                    ' continues.
                    Select Case lic.Status
                        Case SELVILOR.License.Constantes.LicenseStatusValues.Expired
                            System.Web.HttpContext.Current.Response.Redirect(Settings.AppSettings.Paths.Root & "maintenance.htm?ERROR=LICENSEEXPIRED")
                        Case SELVILOR.License.Constantes.LicenseStatusValues.Invalid
                            System.Web.HttpContext.Current.Response.Redirect(Settings.AppSettings.Paths.Root & "maintenance.htm?ERROR=INVALIDLICENSE")
                        Case SELVILOR.License.Constantes.LicenseStatusValues.NotFound
                            System.Web.HttpContext.Current.Response.Redirect(Settings.AppSettings.Paths.Root & "maintenance.htm?ERROR=LICENSENOTFOUND")
                    End Select

                    ' These pages and the admin area skip the online check, setup mode, auto-login
                    ' and page resolution, so login and administration keep working while the site
                    ' is offline.
                    If (request.Url.AbsolutePath.ToLower().EndsWith("rssfeed.ashx")) Then Return
                    If (request.Url.AbsolutePath.ToLower().EndsWith("underconstruction.aspx")) Then Return
                    If (request.Url.AbsolutePath.ToLower().EndsWith("login.aspx")) Then Return
                    If (request.Url.AbsolutePath.ToLower().EndsWith("logoff.aspx")) Then Return
                    If (request.Url.AbsolutePath.ToLower().EndsWith("adminpage.aspx")) Then Return
                    ' Matches the admin path anywhere in the request path, not only as a prefix.
                    If (request.Url.AbsolutePath.ToLower().IndexOf(Settings.AppSettings.Paths.Admin.ToLower()) <> -1) Then Return

                    ' The offline check comes before setup mode, so an offline site shows
                    ' maintenance even while setup mode is on.
                    If (Not Settings.AppSettings.SiteOnline) Then
                        System.Web.HttpContext.Current.Response.Redirect(Settings.AppSettings.Paths.Root & "maintenance.htm#offline")
                    End If

                    If (Library.Settings.GetSetting(Of Boolean)("ValdaRex.SetupMode", False)) Then
                        System.Web.HttpContext.Current.Response.Redirect(Settings.AppSettings.Paths.Root + "Configuration.aspx")
                    End If

                    ' Verify if Autologin request was made
                    VerifyAutoLogin()

                    ' Load the requested page
                    SetCurrentPage()

                    ' Only .ashx requests are rewritten, and .aspx requests stop after
                    ' SetCurrentPage. An .ashx path that ends the URL and resolves to no page goes
                    ' to underconstruction. An .ashx path followed by extra path info still
                    ' reaches RewriteURL, which falls back to the home page.
                    If (Settings.Request.CurrentPage Is Nothing And request.Url.AbsolutePath.ToLower().EndsWith(".ashx")) Then
                        'Invalid Location
                        HttpContext.Current.Response.Redirect(Settings.AppSettings.Paths.Root + "underconstruction.aspx")
                    ElseIf (request.Url.AbsolutePath.ToLower().Contains(".ashx")) Then
                        ' Redirect to the page
                        RewriteURL()
                    End If
                End If
            Finally
                Trace.Write("ValdaRex", "End PageRequest")
            End Try
        End Sub

#End Region

#Region " Private Methods "

        ''' <summary>
        ''' Looks for an encrypted USERLOGIN value that decrypts to pipe-separated text. For
        ''' example, "a|b" authenticates with "a" and "b" as the first two arguments, and any
        ''' further segments are ignored. A value without a pipe does nothing.
        ''' </summary>
        Private Shared Sub VerifyAutoLogin()
            Dim request As HttpRequest = HttpContext.Current.Request
            If (Not String.IsNullOrEmpty(request("USERLOGIN"))) Then
                Dim au As String = Encryption.DecQueryStr(request("USERLOGIN"))
                If au.IndexOf("|") > -1 Then
                    Authentication.AuthenticateUser(au.Split("|")(0), au.Split("|")(1), String.Empty, False, True)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Resolution order is PAGEID first, then the friendly URL, then a page number embedded in
        ''' the file name, then the home page. The last step also marks the request as PageNotFound.
        ''' </summary>
        Private Shared Sub SetCurrentPage()
            ' Determine what the user is requesting in the querystring
            Dim request As HttpRequest = HttpContext.Current.Request

            ' Parse the Action Requested
            If (Not String.IsNullOrEmpty(request("PAGEID")) AndAlso DecNumber(request("PAGEID")) > 0) Then
                ' Takes precedence only when DecNumber gives a positive number, so a zero or
                ' negative PAGEID falls through to URL lookup.
                Settings.Request.CurrentPage = Management.PortalPage.GetInfo(DecNumber(request("PAGEID")))
            Else
                ' Verify what is the requested page
                Settings.Request.CurrentPage = Management.PortalPage.GetPageFromURL(request.Url.AbsolutePath)
                If Settings.Request.CurrentPage Is Nothing Then
                    'Verify if the request is to a page number instead of a friendly name
                    Dim page = request.Url.AbsolutePath.ToLower
                    ' Uses the last "page" in the lowercased path. For example,
                    ' "/pages/page012.aspx" leaves "012.aspx", then "012", then CInt gives 12.
                    ' Without ".aspx", IndexOf returns -1, Math.Max clamps the length to 0, and
                    ' the empty result is skipped.
                    If page.Contains("page") Then
                        page = page.Substring(page.LastIndexOf("page") + 4)
                        page = page.Substring(0, Math.Max(0, page.IndexOf(".aspx")))
                        If Not String.IsNullOrEmpty(page) AndAlso IsNumeric(page) Then
                            Settings.Request.CurrentPage = Management.PortalPage.GetInfo(CInt(page))
                        End If
                    End If
                End If

                If Settings.Request.CurrentPage Is Nothing Then
                    'an invalid page is detected, redirect to home
                    Settings.Request.Action = RequestSettings.RequestAction.PageNotFound
                    ' Compared with Nothing, a numeric id tests as zero. A zero id leaves
                    ' CurrentPage as Nothing and skips setting ReturnURL, which is why
                    ' BeginRequest must still check for Nothing.
                    If Settings.AppSettings.HomePageId <> Nothing Then
                        Settings.Request.CurrentPage = Management.PortalPage.GetInfo(Settings.AppSettings.HomePageId)
                    Else
                        Return
                    End If

                End If

            End If
            ' ReturnURL is the friendly URL of the resolved page. RewriteURL later appends the
            ' query string to it as the postback address.
            Settings.Request.ReturnURL = Management.PortalPage.GetURL(Settings.Request.CurrentPage.Id)
        End Sub

        ''' <summary>
        ''' Maps the friendly .ashx request onto either an exported static page or the page's
        ''' template file, and carries the query string across.
        ''' </summary>
        Private Shared Sub RewriteURL()
            ' Falls back to the home page when SetCurrentPage left no usable page.
            If Settings.Request.CurrentPage Is Nothing OrElse Settings.Request.CurrentPage.Id = Nothing Then
                Settings.Request.CurrentPage = Management.PortalPage.GetInfo(Settings.AppSettings.HomePageId)
            End If
            Dim p As ValueObjects.PortalPage = Settings.Request.CurrentPage
            'Req. 11420 - After a page is deleted, the Homepage property is not properly set
            If p.Id = Nothing Then
                Dim msg As String = "The current page could not be detected for URL " & HttpContext.Current.Request.Url.ToString & " --  HomepageId  = " & Settings.AppSettings.HomePageId
                Events.Raise(EventTypes.Error_, "Page not set", msg, EventCodes.InvalidPageId, Nothing)
                Settings.ReloadSettings()
                If (Settings.AppSettings.HomePageId < 1) Then
                    Dim m1 As String = "The home page setting could not be read."
                    Events.Raise(EventTypes.Warning, "Page not set", m1, EventCodes.InvalidPageId, Nothing)
                Else
                    Settings.Request.CurrentPage = Management.PortalPage.GetInfo(Settings.AppSettings.HomePageId)
                    p = Settings.Request.CurrentPage
                End If
            End If
            '---------End Req. 11420 -----------------------

            Dim ru As String
            ' Url.Query includes its leading "?" when a query is present and is empty otherwise.
            Dim queryString As String = HttpContext.Current.Request.Url.Query
            'Replace "'" in the querystring for the </script> found in XSS request
            queryString = queryString.Replace("'", "%26quote%3B")
            'keep any query string beyond the ajax file name
            If HttpContext.Current.Request.Url.AbsolutePath.ToLower.Contains(".ashx") AndAlso Not HttpContext.Current.Request.Url.AbsolutePath.ToLower.EndsWith(".ashx") Then
                Dim url = HttpContext.Current.Request.Url.AbsolutePath
                queryString = url.Substring(url.ToLower.IndexOf(".ashx") + 5) & queryString
            End If

            ' Verify if the Page Exporting Option is enabled
            If (Settings.Request.Action = RequestSettings.RequestAction.None And Settings.AppSettings.EnablePageExport AndAlso p.Id > 0) Then
                ' Pads the id to at least three digits: id 7 gives "PAGE007.aspx" and id 1234
                ' gives "PAGE1234.aspx" under the Pages path.
                ru = Settings.AppSettings.Paths.Pages & "PAGE" & p.Id.ToString("000") & ".aspx"

                ' Exports the page on first use, so later requests reuse the generated file until
                ' it is removed.
                If (Not FileExists(HttpContext.Current.Server.MapPath(ru))) Then
                    ' File not found export it
                    ExportPage.Export(p)
                End If
                ' Rewrite URL
                HttpContext.Current.RewritePath(ru & queryString, False)
            Else

                ' A case-sensitive substring test, so any existing PAGEID text in the query
                ' prevents a second one from being added.
                If (queryString.IndexOf("PAGEID") = -1) Then
                    'If pageId is in querystring dont add again
                    queryString &= IIf(queryString <> "", "&", "?")
                    queryString &= "PAGEID=" & EncNumber(p.Id)
                End If

                ru = Management.PortalPage.GetPageTemplateFile(p)
                ' Rewrite URL
                HttpContext.Current.RewritePath(ru & queryString, False)
            End If
            ' Stores the rewritten target and the friendly URL plus query in the per-request items
            ' for later stages of the same request.
            HttpContext.Current.Items.Add("URLREWRITED", ru & queryString)
            'Keep a reference to the original request
            HttpContext.Current.Items.Add("POSTBACKURL", Settings.Request.ReturnURL & queryString)
        End Sub

#End Region

#Region " Secure Socket layer"

        ''' <summary>
        ''' Returns True only after issuing a permanent redirect, and the caller then abandons the
        ''' request. It returns False when there is no context, enforcement is off, the request is
        ''' already secure, or the request is local.
        ''' </summary>
        Private Shared Function VerifyRequiresHttpsRedirect(ctx As HttpContext) As Boolean
            Try
                Trace.Write("ValdaRex", "Begin VerifyRequiresHttps")

                ' Nothing to do.
                If ctx Is Nothing OrElse Not IsEnforceHttpsEnabled _
                    OrElse IsHttpsRequest Then Return False

                ' Redirecting from Dev act weird, disabling localhost redirection.
                If ctx.Request.IsLocal Then
                    Trace.Write("ValdaRex", "No redirect to https because request is local.")
                    Return False
                End If

                Dim requestUri As String = ctx.Request.Url.AbsoluteUri
                Dim secureUri As String = System.Text.RegularExpressions.Regex.Replace(requestUri, "(?is)^http://", "https://")
                Trace.Write("ValdaRex", String.Format("Redirecting from {0} to {1}.", requestUri, secureUri))
                ctx.Response.RedirectPermanent(secureUri)
                Return True

            Finally
                Trace.Write("ValdaRex", "End VerifyRequiresHttps")
            End Try
        End Function

        Public Shared ReadOnly Property IsEnforceHttpsEnabled As Boolean
            Get
                ' Defaults to False when the setting is absent, which disables both the HTTPS
                ' redirect and the HSTS header.
                Return Library.Settings.GetSetting(Of Boolean)("ValdaRex.EnforceHttps", False)
            End Get
        End Property

        ''' <summary>
        ''' Reports False when there is no current context or request, which makes the header
        ''' defaults below behave as for plain HTTP.
        ''' </summary>
        Friend Shared ReadOnly Property IsHttpsRequest As Boolean
            Get
                Dim shsr As Boolean = False
                If HttpContext.Current IsNot Nothing AndAlso HttpContext.Current.Request IsNot Nothing Then
                    shsr = HttpContext.Current.Request.IsSecureConnection
                End If
                Return shsr
            End Get
        End Property

#End Region

#Region "Secue Headers"

        ''' <summary>
        ''' An absent setting yields nothing over HTTP and SAMEORIGIN over HTTPS. A configured value
        ''' is used over either scheme.
        ''' </summary>
        Private Shared ReadOnly Property FrameOptionsHeader() As String
            Get
                ' Value must be set to an empty string to not emit the attribute.
                Dim foh As String = Library.Settings.GetSetting(Of String)("ValdaRex.Headers.FrameOptions", Nothing)
                If foh Is Nothing Then
                    If Not IsHttpsRequest Then
                        Return String.Empty
                    Else
                        foh = "SAMEORIGIN"
                    End If
                End If
                Return foh
            End Get
        End Property

        ''' <summary>
        ''' Has no default, so the header is sent only when the setting is configured.
        ''' </summary>
        Private Shared ReadOnly Property ContentTypeOptionsHeader() As String
            Get
                ' Value must be set to an empty string to not emit the attribute.
                Return Library.Settings.GetSetting(Of String)("ValdaRex.Headers.ContentTypeOptions", Nothing)
            End Get
        End Property

        Private Shared ReadOnly Property XSSProtectionHeader() As String
            Get
                ' Reads application settings directly rather than through Library.Settings. The
                ' default applies only when the key is missing, and an empty value suppresses the
                ' header.
                Return If(ConfigurationManager.AppSettings("ValdaRex.Headers.XSSProtection"),
                    "1; mode=block")
            End Get
        End Property

        Private Shared ReadOnly Property ReferrerPolicyHeader() As String
            Get
                ' Follows the same rule as the XSS protection header: a missing key gives the
                ' default, and an empty value sends nothing.
                Return If(ConfigurationManager.AppSettings("ValdaRex.Headers.ReferrerPolicy"),
                    "origin-when-cross-origin")
            End Get
        End Property

        Private Shared ReadOnly Property HSTSHeaderMaxAge() As Long
            Get
                ' The default of 15768000 seconds equals 182.5 days.
                Return Library.Settings.GetSetting(Of Long)("ValdaRex.Headers.HSTS.MaxAgeSeconds", 15768000L)
            End Get
        End Property

        ''' <summary>
        ''' Appended after "max-age=N;". For example, "includeSubDomains" yields
        ''' "max-age=15768000;includeSubDomains".
        ''' </summary>
        Private Shared ReadOnly Property HSTSHeaderComplement() As String
            Get
                ' Set complement to ";" to send semi-colon with value.
                Return Library.Settings.GetSetting(Of String)("ValdaRex.Headers.HSTS.Complement", String.Empty)
            End Get
        End Property

        'CSP (Content Security Policy)
        'See for more details. https://content-security-policy.com/examples/
        Private Shared ReadOnly Property CSPHeader() As String
            Get
                ' Value must be set to an empty string to not emit the header.
                Dim csp As String = ConfigurationManager.AppSettings("ValdaRex.Headers.CSP")
                ' Follows the same pattern as the frame options header: a missing key gives no
                ' policy over HTTP and a default policy over HTTPS.
                If (csp Is Nothing) Then
                    If Not IsHttpsRequest Then
                        Return String.Empty
                    Else
                        csp = "upgrade-insecure-requests; frame-ancestors 'self';"
                    End If
                End If
                Return csp
            End Get
        End Property

#End Region

#Region " Headers "

        ''' <summary>
        ''' Removes headers that identify the server stack, then adds each security header only when
        ''' its value is not blank.
        ''' </summary>
        Public Shared Sub OnPreSendRequestHeaders(response As HttpResponse, request As HttpRequest)
            Try
                response.Headers.Remove("Server")
                response.Headers.Remove("X-AspNet-Version")
                response.Headers.Remove("X-AspNetMvc-Version")
                response.Headers.Remove("X-Powered-By")

                Dim cto As String = ContentTypeOptionsHeader
                If (Not String.IsNullOrWhiteSpace(cto)) Then _
                    response.Headers.Add("X-Content-Type-Options", cto)

                Dim xfo As String = FrameOptionsHeader
                If (Not String.IsNullOrWhiteSpace(xfo)) Then _
                    response.Headers.Add("X-Frame-Options", xfo)

                Dim xssp As String = XSSProtectionHeader
                If (Not String.IsNullOrWhiteSpace(xssp)) Then _
                    response.Headers.Add("X-XSS-Protection", xssp)

                Dim rp As String = ReferrerPolicyHeader
                If (Not String.IsNullOrWhiteSpace(rp)) Then _
                    response.Headers.Add("Referrer-Policy", rp)

                Dim csp As String = CSPHeader
                If (Not String.IsNullOrWhiteSpace(csp)) Then _
                    response.Headers.Add("Content-Security-Policy", csp)

                'The header not be sent on localhost and if enforceHTTPs is false.
                If IsEnforceHttpsEnabled And Not request.IsLocal Then
                    'HTTP Strict Transport Security (HSTS)  https://developer.mozilla.org/en-US/docs/Web/HTTP/Headers/Strict-Transport-Security
                    'Value must be set to zero (0) to not emit the header.
                    Dim hstsMaxAge As Int64 = HSTSHeaderMaxAge
                    If (hstsMaxAge > 0) Then _
                        response.Headers.Add("Strict-Transport-Security", String.Format("max-age={0};{1}", hstsMaxAge, HSTSHeaderComplement))
                End If

            Catch ex As Exception

            End Try
        End Sub

#End Region

    End Class

End Namespace
