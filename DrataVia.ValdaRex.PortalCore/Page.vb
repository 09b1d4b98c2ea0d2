' Base page for portal pages that times rendering, sets the title, registers client scripts, turns
' off response caching, picks where view state is stored and post-processes the rendered HTML.
' OnInit records a start time only when the load-time threshold is positive, and Render measures
' from that time to the end of rendering. On plain page views, OnLoad makes the response depend on
' per-user cache entries, so changing or removing those entries invalidates cached output.
' Page_Error and Page_LoadComplete share the StartLoad request item: an error raised before
' LoadComplete removes it leads to a redirect that names the failing item. Page_Unload completes
' or rolls back a publish, depending on the PUBLISHERROR request item.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.ValueObjects
Imports SELVILOR.License.Objects
Imports Convert = DrataVia.Library.Convert
Imports PortalSettings = DrataVia.ValdaRex.Management.Settings
Imports DateTime = System.DateTime

Public Class Page
    Inherits System.Web.UI.Page
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Threshold in seconds, read from the ValdaRex.WatchLoadTime setting. Zero, the default, turns
    ''' load-time logging off, and then _StartTime and _EndTime are never set.
    ''' </summary>
    Private _MinTime As Integer = 0
    Private _StartTime As DateTime
    Private _EndTime As DateTime


    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        _MinTime = DrataVia.Library.Settings.GetSetting(Of Integer)("ValdaRex.WatchLoadTime", 0)
        If _MinTime > 0 Then
            _StartTime = Now
        End If

        MyBase.OnInit(e)
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        ' When no current page is resolved, none of the steps below run: no title, scripts, cache
        ' headers or tracking.
        If PortalSettings.Request.CurrentPage Is Nothing Then

        Else
            ' A title that is already set is kept. Otherwise it becomes the site title and the
            ' page title, for example "Portal - Home".
            If String.IsNullOrEmpty(Header.Title) Then
                Header.Title = PortalSettings.AppSettings.SiteTitle & " - " & PortalSettings.Request.CurrentPage.Title
            End If

            ' Cache dependencies and license notices apply only to plain page views, not to other
            ' request actions such as publishing.
            If PortalSettings.Request.Action = RequestSettings.RequestAction.ViewPage Then
                AddDynamicAccessDependency()
                VerifyCacheDependency()

                Dim info As SELVILOR.License.Objects.License = SELVILOR.License.Manager.GetLicenseInfo()
                ' Demo and developer-type licenses show an alert with a glossary text on about one
                ' load in three. Random is seeded with the current second, so every load within
                ' the same second makes the same choice.
                If info.LicenseType = SELVILOR.License.Constantes.LicenseTypes.Demo Then
                    Dim rnd As New Random(Now.Second)
                    If rnd.Next() Mod 3 = 0 Then
                        Page.ClientScript.RegisterStartupScript(Page.GetType(), "DemoLic", "alert('" & Management.MngGlossary.GetText("demolic") & "');", True)
                    End If
                ElseIf info.LicenseType = SELVILOR.License.Constantes.LicenseTypes.Developer OrElse info.LicenseType = SELVILOR.License.Constantes.LicenseTypes.DevForNonProd Then
                    Dim rnd As New Random(Now.Second)
                    If rnd.Next() Mod 3 = 0 Then
                        ' This uses the same script key as the demo branch, and only one of the
                        ' two branches can run for a request.
                        Page.ClientScript.RegisterStartupScript(Page.GetType(), "DemoLic", "alert('" & Management.MngGlossary.GetText("devlic") & "');", True)

                    End If
                End If

            End If


            ' Replaces the Telerik client viewport-size function only when that library is present
            ' on the page. The canvas becomes the document element on standards-mode non-Safari
            ' browsers and on Chrome 61 or later, and the returned width and height are each
            ' reduced by 6 pixels.
            Dim sScript As New StringBuilder

            sScript.AppendLine("if (typeof ($telerik) != ""undefined"" ) {")
            sScript.AppendLine("    $telerik.getViewPortSize = function () {")
            sScript.AppendLine("        var width = 0;")
            sScript.AppendLine("        var height = 0;")
            sScript.AppendLine("        var canvas = document.body;")
            sScript.AppendLine("        if ((!$telerik.quirksMode && !$telerik.isSafari) || (Telerik.Web.Browser.chrome && Telerik.Web.Browser.version >= 61))")
            sScript.AppendLine("        {")
            sScript.AppendLine("            canvas = document.documentElement;")
            sScript.AppendLine("        }")
            sScript.AppendLine("        if (window.innerWidth) {")
            ' Takes the larger of the document and body client sizes. If that exceeds the window's
            ' inner size, it falls back to the document element size; for example, a body 1400
            ' wide in a 1200 window yields documentElement.clientWidth.
            sScript.AppendLine("            width = Math.max(document.documentElement.clientWidth, document.body.clientWidth);")
            sScript.AppendLine("            height = Math.max(document.documentElement.clientHeight, document.body.clientHeight);")
            sScript.AppendLine("            if (width > window.innerWidth) width = document.documentElement.clientWidth;")
            sScript.AppendLine("            if (height > window.innerHeight) height = document.documentElement.clientHeight;")
            sScript.AppendLine("        }")
            sScript.AppendLine("        else {")
            sScript.AppendLine("            width = canvas.clientWidth;")
            sScript.AppendLine("            height = canvas.clientHeight;")
            sScript.AppendLine("        }")
            ' Scroll offsets are added so the size covers the scrolled position. Mobile Safari
            ' also adds the page offsets.
            sScript.AppendLine("        width += canvas.scrollLeft;")
            sScript.AppendLine("        height += canvas.scrollTop;")
            sScript.AppendLine("        if ($telerik.isMobileSafari) {")
            sScript.AppendLine("            width += window.pageXOffset;")
            sScript.AppendLine("            height += window.pageYOffset;")
            sScript.AppendLine("        }")
            sScript.AppendLine("        console.log({width: width -6, height: height -6 });")
            sScript.AppendLine("        return {width: width -6, height: height -6 };")
            sScript.AppendLine("    }")
            sScript.AppendLine("}")

            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Telerik patch", sScript.ToString(), True)

            ' An expiry in the past, private cacheability and no-store together keep browsers and
            ' proxies from reusing this response.
            Response.Cache.SetExpires(DateTime.Now.AddMinutes(-1))
            Response.Cache.SetCacheability(HttpCacheability.Private)
            Response.Cache.SetValidUntilExpires(False)
            Response.Cache.SetNoStore()


            ' These values are not used here. The lines only evaluate the current-user and
            ' user-complement settings properties during load.
            Dim dummy As DrataVia.Objects.Interfaces.IUserInfo = Management.Settings.CurrentUser
            Dim dummy2 As ValueObjects.UserComplement = Management.Settings.CurrentUserComplement

            ' Push info to Mixpanel
            MixPanel.Control.InitializeMixPanel(Header, "Lorvavex.Pages")
            ' Mixpanel is initialized in the header before the PageLoad event is appended to the
            ' client script, under the same "Lorvavex.Pages" name.
            MixPanel.Control.AppendEvent(ClientScript, "Lorvavex.Pages", "PageLoad", Nothing)


        End If

    End Sub


    ''' <summary>
    ''' Acts only when the security configuration is enabled, has dynamic sets and the user Id is 1
    ''' or more. It makes the response depend on the entry WFDYNAMICACCESS_&lt;userId&gt;, for
    ''' example WFDYNAMICACCESS_42. That entry is created empty, never expires and is not removable,
    ''' so only removing that key invalidates output that depends on it.
    ''' </summary>
    Private Sub AddDynamicAccessDependency()
        'Set a control to detect dynamic access changes
        Dim oConfig As Management.SecurityConfig = New Management.SecurityConfig
        If Not oConfig Is Nothing AndAlso oConfig.Config.Enabled Then
            If Not oConfig.Config.DynamicSetIds Is Nothing AndAlso oConfig.Config.DynamicSetIds.Count > 0 Then
                If Not Management.Settings.CurrentUser Is Nothing AndAlso Management.Settings.CurrentUser.Id >= 1 Then
                    Dim DACacheKey As String = "WFDYNAMICACCESS_" & Management.Settings.CurrentUser.Id
                    If HttpContext.Current.Cache.Item(DACacheKey) Is Nothing Then
                        HttpContext.Current.Cache.Insert(DACacheKey, String.Empty, Nothing, DateTime.MaxValue, TimeSpan.Zero, Caching.CacheItemPriority.NotRemovable, Nothing)
                    End If
                    HttpContext.Current.Response.AddCacheItemDependency(DACacheKey)
                End If
            End If
        End If

    End Sub


    ''' <summary>
    ''' Keeps an entry UPC&lt;pageId&gt;_&lt;userId&gt;, for example UPC7_42, for users and pages
    ''' with positive Ids. On a first GET with no entry, it inserts the entry and makes the response
    ''' depend on it. Otherwise it reinserts the entry, which invalidates output cached against the
    ''' earlier one. Exceptions are caught and ignored, so failures here do not reach the page.
    ''' </summary>
    Private Sub VerifyCacheDependency()

        Try
            If Not Management.Settings.CurrentUser Is Nothing AndAlso Management.Settings.CurrentUser.Id > 0 Then
                If Not Management.Settings.Request Is Nothing AndAlso Not Management.Settings.Request.CurrentPage Is Nothing AndAlso Management.Settings.Request.CurrentPage.Id > 0 Then
                    Dim UPCacheKey As String = "UPC" & Management.Settings.Request.CurrentPage.Id & "_" & Management.Settings.CurrentUser.Id
                    If (Not Page.IsPostBack And HttpContext.Current.Cache.Item(UPCacheKey) Is Nothing) Then
                        HttpContext.Current.Cache.Insert(UPCacheKey, Now.ToString(DateTime.Now.ToString("yyyyMMddHHmmss")), Nothing, DateTime.MaxValue, TimeSpan.Zero, Caching.CacheItemPriority.NotRemovable, Nothing)
                        HttpContext.Current.Response.AddCacheItemDependency(UPCacheKey)
                    Else
                        HttpContext.Current.Cache.Insert(UPCacheKey, Now.ToString(DateTime.Now.ToString("yyyyMMddHHmmss")), Nothing, DateTime.MaxValue, TimeSpan.Zero, Caching.CacheItemPriority.NotRemovable, Nothing)
                    End If
                End If
            End If
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' View state is compressed in the page or kept in session, depending on application settings.
    ''' Any other setting value uses the base class persister.
    ''' </summary>
    Protected Overrides ReadOnly Property PageStatePersister() As System.Web.UI.PageStatePersister
        Get

            Select Case PortalSettings.AppSettings.ViewstateType
                Case ValueObjects.Settings.ViewStateTypes.Compressed
                    Return New CompressedStatePersister(Me)
                Case ValueObjects.Settings.ViewStateTypes.Session
                    Return New System.Web.UI.SessionPageStatePersister(Me)
            End Select

            Return MyBase.PageStatePersister
        End Get

    End Property

    ''' <summary>
    ''' Renders the whole page into a buffer first, so that PortalCore.Render.RenderPage can rewrite
    ''' the complete HTML before anything is written to the response. Information events mark the
    ''' start and end of this step.
    ''' </summary>
    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        Monitoring.Events.Raise(EventTypes.Information, "Page Render", "Start Render Replacement", EventCodes.DefaultEventId, Nothing)

        Dim html As StringBuilder = New StringBuilder()

        Dim htmlWriter As System.Web.UI.HtmlTextWriter = New System.Web.UI.HtmlTextWriter(New System.IO.StringWriter(html))

        MyBase.Render(htmlWriter)

        Dim newHtml As String
        newHtml = PortalCore.Render.RenderPage(html.ToString())

        writer.Write(newHtml)

        Monitoring.Events.Raise(EventTypes.Information, "Page Render", "End Render Replacement", EventCodes.DefaultEventId, Nothing)


        ' Load time runs from OnInit to the end of rendering. With a threshold of 3 and 4.2
        ' seconds elapsed, the log reads "alias - LoadTime - 00:00:04.2000000".
        If _MinTime > 0 Then
            If Not Management.Settings.Request.CurrentPage Is Nothing Then
                _EndTime = Now
                Dim _Delta As TimeSpan
                _Delta = _EndTime - _StartTime
                If _Delta.TotalSeconds > _MinTime Then
                    Monitoring.Events.RaiseDetailed(EventTypes.Information, "PAGELOAD", PortalSettings.Request.CurrentPage.Alias & " - LoadTime - " & _Delta.ToString, EventCodes.Null, 200001, Nothing)


                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Handles an error only while StartLoad is set, that is before LoadComplete, and only when
    ''' WFFramework.Monitoring.RaiseAllErrors is off. It logs the error, clears it and redirects to
    ''' the return URL plus the current query, with the StartLoad value appended.
    ''' </summary>
    Private Sub Page_Error(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Error

        If HttpContext.Current.Items("StartLoad") Is Nothing OrElse DrataVia.Library.Settings.GetSetting(Of Boolean)("WFFramework.Monitoring.RaiseAllErrors", False) Then
            Return
        End If

        Dim serverErr As Exception = HttpContext.Current.Server.GetLastError()

        Monitoring.Events.Raise(EventTypes.Error, "LoadModule Error", serverErr.ToString, EventCodes.DefaultEventId, serverErr)

        ' clear the error
        Server.ClearError()

        ' go back to the first valid module
        Dim returnUrl = PortalSettings.Request.ReturnURL & HttpContext.Current.Request.Url.Query
        ' The first error adds ERRITEM with "?" or "&". Each later error appends a semicolon and
        ' the value at the end of the URL, so "page?x=1&ERRITEM=a" becomes "page?x=1&ERRITEM=a;b".
        If returnUrl.IndexOf("ERRITEM") = -1 Then
            If returnUrl.IndexOf("?") = -1 Then
                returnUrl = returnUrl & "?ERRITEM=" & HttpContext.Current.Items("StartLoad")
            Else
                returnUrl = returnUrl & "&ERRITEM=" & HttpContext.Current.Items("StartLoad")
            End If
        Else
            returnUrl = returnUrl & ";" & HttpContext.Current.Items("StartLoad")
        End If

        ' Redirect with the default endResponse ends the current request here.
        HttpContext.Current.Response.Redirect(returnUrl)
    End Sub

    ''' <summary>
    ''' Because StartLoad is removed here, errors raised after LoadComplete skip the redirect
    ''' handling in Page_Error.
    ''' </summary>
    Private Sub Page_LoadComplete(sender As Object, e As EventArgs) Handles Me.LoadComplete
        If HttpContext.Current.Items("StartLoad") IsNot Nothing Then
            HttpContext.Current.Items.Remove("StartLoad")
        End If

    End Sub

    ''' <summary>
    ''' After a publish-type request, PUBLISHERROR chooses between rolling back and completing the
    ''' publish for the current page. The outcome is stored in the session as PUBLISHRESULT: ERROR,
    ''' ONAPPROVAL or PUBLISHED.
    ''' </summary>
    Private Sub Page_Unload(sender As Object, e As EventArgs) Handles Me.Unload
        Select Case PortalSettings.Request.Action
            Case RequestSettings.RequestAction.Publish, RequestSettings.RequestAction.PublishAndExit, RequestSettings.RequestAction.Unpublish

                If (HttpContext.Current.Items("PUBLISHERROR") IsNot Nothing AndAlso HttpContext.Current.Items("PUBLISHERROR") = True) Then
                    Publish.RollbackPublish(PortalSettings.Request.CurrentPage.Id)
                    Session("PUBLISHRESULT") = "ERROR"

                Else
                    ' Unpublish (contents kept in files for approval) ends awaiting approval and does not
                    ' call EndPublish. Publish and PublishAndExit complete the publish.
                    If (PortalSettings.Request.Action = RequestSettings.RequestAction.Unpublish) Then
                        Session("PUBLISHRESULT") = "ONAPPROVAL"
                    Else

                        Session("PUBLISHRESULT") = "PUBLISHED"

                        Publish.EndPublish(PortalSettings.Request.CurrentPage.Id)
                    End If
                End If
            ' PublishParts has no approval path; it either rolls back or ends the publish.
            Case RequestSettings.RequestAction.PublishParts

                If (HttpContext.Current.Items("PUBLISHERROR") IsNot Nothing AndAlso HttpContext.Current.Items("PUBLISHERROR") = True) Then
                    Publish.RollbackPublish(PortalSettings.Request.CurrentPage.Id)
                    Session("PUBLISHRESULT") = "ERROR"
                Else
                    Session("PUBLISHRESULT") = "PUBLISHED"

                    Publish.EndPublish(PortalSettings.Request.CurrentPage.Id)


                End If

        End Select


    End Sub
End Class
