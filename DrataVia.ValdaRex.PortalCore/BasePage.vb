' Base page that marks every response as expired, private and not to be stored, and on load may
' tie the output to a per-user cache key. The view-state persister is chosen from application
' settings on each request. Render captures the whole page markup as a string, passes it through
' PortalCore.Render.RenderPage and writes the result to the real writer. Page_Error and
' Page_LoadComplete share the "StartLoad" entry in HttpContext.Items. If an error occurs while
' that entry is still present, the error is logged and the user is redirected with its value added
' to an ERRITEM query parameter.
Imports System.IO
Imports System.Web
Imports System.Web.UI

Public Class BasePage
  Inherits System.Web.UI.Page

  Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
    MyBase.OnLoad(e)

    ' A dependency is added only when security config is enabled with a non-empty DynamicSetIds
    ' list and the current user id is 1 or more.
    AddDynamicAccessDependency()

    ' An expiry one minute in the past, together with no-store, tells clients not to reuse this
    ' response.
    Response.Cache.SetExpires(DateTime.Now.AddMinutes(-1))
    Response.Cache.SetCacheability(HttpCacheability.Private)
    Response.Cache.SetValidUntilExpires(False)
    Response.Cache.SetNoStore()

    Dim objUser As DrataVia.Objects.Interfaces.IUserInfo = Management.Settings.CurrentUser
    Dim objExtraUserInfo As ValueObjects.UserComplement = Management.Settings.CurrentUserComplement

  End Sub

  Private Sub AddDynamicAccessDependency()
    Dim objSecurityConfig As New Management.SecurityConfig
    If (objSecurityConfig IsNot Nothing AndAlso objSecurityConfig.Config.Enabled AndAlso objSecurityConfig.Config.DynamicSetIds IsNot Nothing AndAlso objSecurityConfig.Config.DynamicSetIds.Count <> 0) Then
      If (Management.Settings.CurrentUser IsNot Nothing AndAlso Management.Settings.CurrentUser.Id >= 1) Then
        ' The key is unique per user id; user 42 gives "WFDYNAMICACCESS_42".
        Dim strCachekey As String = "WFDYNAMICACCESS_" & Management.Settings.CurrentUser.Id
        If System.Web.HttpContext.Current.Cache(strCachekey) Is Nothing Then
          ' The entry is inserted once, with no absolute or sliding expiry and NotRemovable
          ' priority, so it stays until code removes or replaces it.
          System.Web.HttpContext.Current.Cache.Insert(strCachekey, "", Nothing, Date.MaxValue, TimeSpan.Zero, Caching.CacheItemPriority.NotRemovable, Nothing)
        End If
        ' Cached output of this response becomes invalid when the per-user key is removed or
        ' replaced.
        System.Web.HttpContext.Current.Response.AddCacheItemDependency(strCachekey)
      End If
    End If

  End Sub

  Protected Overrides ReadOnly Property PageStatePersister As System.Web.UI.PageStatePersister
    Get
      ' Compressed uses the portal's CompressedStatePersister and Session keeps view state in
      ' session. Any other value falls back to the default persister of Page.
      Select Case Management.Settings.AppSettings.ViewstateType
        Case ValueObjects.Settings.ViewStateTypes.Compressed
          Return New Portalcore.CompressedStatePersister(Me)
        Case ValueObjects.Settings.ViewStateTypes.Session
          Return New SessionPageStatePersister(Me)
        Case Else
          Return MyBase.PageStatePersister
      End Select
    End Get
  End Property

  Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
    Monitoring.Events.Raise(Monitoring.EventTypes.Profile, "Page Render", "Start Render Replacement", Monitoring.EventCodes.ValdaRex, Nothing)
    Dim textWriter As New StringWriter()
    ' Rendering into an in-memory StringWriter first lets RenderPage rewrite the complete markup
    ' before anything reaches the real writer; the profile events bracket this step.
    MyBase.Render(New HtmlTextWriter(textWriter))

    Dim html As String = PortalCore.Render.RenderPage(textWriter.ToString())

    writer.Write(html)
    Monitoring.Events.Raise(Monitoring.EventTypes.Profile, "Page Render", "End Render Replacement", Monitoring.EventCodes.ValdaRex, Nothing)
  End Sub

#Region "Error Control fall Back"
  Private Sub Page_Error(sender As Object, e As EventArgs) Handles Me.Error
    ' The handler returns without acting when the "StartLoad" marker is absent or the
    ' RaiseAllErrors setting is "true", so normal ASP.NET error handling then applies.
    If System.Web.HttpContext.Current.Items("StartLoad") Is Nothing OrElse Boolean.Parse(Library.Settings.GetSetting("WFFramework.Monitoring.RaiseAllErrors", "false")) Then
      Exit Sub
    End If

    Dim ex As Exception = System.Web.HttpContext.Current.Server.GetLastError()
    Monitoring.Events.Raise(Monitoring.EventTypes.Warning, "LoadModule Error", ex.ToString, Monitoring.EventCodes.ValdaRex, ex)

    ' Clearing the error here stops ASP.NET from showing its own error page before the redirect.
    Server.ClearError()
    Dim URL As String = Management.Settings.Request.ReturnURL & System.Web.HttpContext.Current.Request.Url.Query
    ' Without an ERRITEM parameter, the marker is added as "?ERRITEM=x" or, if a query already
    ' exists, as "&ERRITEM=x". Otherwise ";x" goes on the end of the URL, so "...?ERRITEM=a"
    ' becomes "...?ERRITEM=a;b".
    If URL.IndexOf("ERRITEM") = -1 Then
      If URL.IndexOf("?") = -1 Then
        URL &= "?ERRITEM=" & System.Web.HttpContext.Current.Items("StartLoad")
      Else
        URL &= "&ERRITEM=" & System.Web.HttpContext.Current.Items("StartLoad")
      End If
    Else
      URL &= ";" & System.Web.HttpContext.Current.Items("StartLoad")
    End If
    System.Web.HttpContext.Current.Response.Redirect(URL)
  End Sub

  Private Sub Page_LoadComplete(sender As Object, e As EventArgs) Handles Me.LoadComplete
    ' Once the marker is removed at load complete, later errors such as render failures skip the
    ' redirect in Page_Error.
    If System.Web.HttpContext.Current.Items("StartLoad") IsNot Nothing Then
      System.Web.HttpContext.Current.Items.Remove("StartLoad")
    End If
  End Sub
#End Region

End Class
