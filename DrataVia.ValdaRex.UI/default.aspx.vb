' Entry page of the site: it can stop ASP.NET's subdirectory file-change monitoring once per
' application and then redirects to a page, area or portal URL, or to the default or login page.
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Library

Partial Public Class _Default
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Boolean.Parse accepts only "true" or "false" (in any letter case), and any other value
        ' in the setting throws.
        Dim DisableSubFolderWatch As Boolean = Boolean.Parse(DrataVia.Library.Settings.GetSetting("ValdaRex.DisableSubFolderWatch", "false"))
        ' The Application flag is set only after monitoring has been stopped, so when the setting
        ' is false this check runs again on every load and does nothing.
        If System.Web.HttpContext.Current.Application("ValdaRex.DisableSubFolderWatch") Is Nothing Then
            If (DisableSubFolderWatch) Then
                'Reflection BS to change internal property that cannot be set
                'Disable subdirectory monitor
                Dim propertyInfo As System.Reflection.PropertyInfo = GetType(System.Web.HttpRuntime).GetProperty("FileChangesMonitor", System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.NonPublic)
                Dim filechangesmonitor As Object = propertyInfo.GetValue(Nothing, Nothing)
                Dim lClassInstance As Object = filechangesmonitor.GetType().GetField("_dirMonSubdirs", System.Reflection.BindingFlags.IgnoreCase Or System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic).GetValue(filechangesmonitor)
                lClassInstance.[GetType]().GetMethod("StopMonitoring", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic).Invoke(lClassInstance, New Object(-1) {})
                System.Web.HttpContext.Current.Application.Lock()
                System.Web.HttpContext.Current.Application.Add("ValdaRex.DisableSubFolderWatch", True)
                System.Web.HttpContext.Current.Application.UnLock()
            End If
        End If
        ' The first non-empty value among pagid, areaid and portalid wins. Each is an encrypted
        ' number that DecNumber turns into the id whose URL is looked up.
        If (Not Request("pagid") Is Nothing) AndAlso (Request("pagid") <> "") Then
            Response.Redirect(Management.PortalPage.GetURL(DrataVia.Library.Encryption.DecNumber(Request("pagid"))))
        ElseIf (Not Request("areaid") Is Nothing) AndAlso (Request("areaid") <> "") Then
            Response.Redirect(Management.Area.GetURL(DrataVia.Library.Encryption.DecNumber(Request("areaid"))))
        ElseIf (Not Request("portalid") Is Nothing) AndAlso (Request("portalid") <> "") Then
            Response.Redirect(Management.Portal.GetURL(DrataVia.Library.Encryption.DecNumber(Request("portalid"))))
        ElseIf (Request.IsAuthenticated) Then
            'Redirect To Default Page
            Response.Redirect("default.ashx")
        Else
            'Redirect To Login Page
            Response.Redirect("login.aspx")
        End If
    End Sub

End Class
