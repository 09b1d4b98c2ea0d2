' Master page for the mobile app. On load it fills the version label, the titles, the meta tags,
' the page language and the logoff text, then binds the menu repeater from the mobile
' configuration. Before render it shows either the logged-out or the logged-in placeholders,
' depending on the current user, and sets the body class to match. The logoff link clears and
' abandons the session, clears the white list, signs out of forms authentication and redirects to
' the mobile start page.
Imports System.Threading
Imports System.Web.UI
Imports DrataVia.WFWorkflow.Objects
Imports System.Linq
Imports DrataVia.ValdaRex.Management
Imports DrataVia.AccessManagement
Imports DrataVia.Objects.Interfaces
Imports DrataVia.ValdaRex.PortalCore

Public Class PWA
    Inherits System.Web.UI.MasterPage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim assemblyFileVersion = Services.LorvavexMobileController.GetProductRelease()
        If Me.lblVersion IsNot Nothing Then
            ' With no file version, Format gives "Lorvavex " and Trim turns it into "Lorvavex".
            Me.lblVersion.InnerText = String.Format("Lorvavex {0}", assemblyFileVersion.FileVersion).Trim()
        End If
        LoadTexts()
        LoadMenu()
    End Sub

    Private Sub LoadMenu()
        Dim config As Objects.MobileConfig = Services.MobileConfig.GetConfig()

        ' Only Objects, Library and Links entries are kept. Kind is the lower-cased type name,
        ' e.g. "links".
        Dim availableMenus = _
            From m In config.Menus _
                Where (m.Type = Objects.MobileConfig.MenuDefinitionType.Objects) OrElse _
                      (m.Type = Objects.MobileConfig.MenuDefinitionType.Library) OrElse _
                      (m.Type = Objects.MobileConfig.MenuDefinitionType.Links) _
                Select New With { _
                    .Url = GetMobileUrl(m), _
                    .Kind = m.Type.ToString().ToLowerInvariant(), _
                    .Name = m.Name}

        rptMenu.DataSource = availableMenus
        rptMenu.DataBind()
    End Sub

    ''' <summary>
    ''' Objects and Library entries become hash-fragment URLs under /mobile/, built from the API
    ''' URL. Links entries keep their configured URL, and any other type yields Nothing.
    ''' </summary>
    Private Function GetMobileUrl(menu As Objects.MobileConfig.MenuDefinition) As String
        Dim url As String = Nothing
        Select Case menu.Type
            Case Objects.MobileConfig.MenuDefinitionType.Objects, Objects.MobileConfig.MenuDefinitionType.Library
                url = String.Format("/mobile/#{0}", DrataVia.Api.ZallavanAppLoader.ApiUrl(menu.Url))
            Case Objects.MobileConfig.MenuDefinitionType.Links
                url = menu.Url
        End Select
        Return url
    End Function
    Protected Overridable Sub SetSiteTitle()
        ' A blank or whitespace-only title falls back to "Lorvavex".
        Dim siteTitle As String = If(String.IsNullOrWhiteSpace(Settings.AppSettings.SiteTitle), "Lorvavex", Settings.AppSettings.SiteTitle)
        Me.Page.Title = siteTitle
        headerTitle.Text = siteTitle
        menuTitle.Text = siteTitle
        SetMetaTags(siteTitle)
    End Sub

    Private Sub SetMetaTags(siteTitle As String)
        Dim themeColor = PWAController.GetThemeColor()
        ' Falls back to a fixed colour when the controller returns Nothing.
        themeColor = If(themeColor, "#12364A")
        ' The ?. skips all three tags when the placeholder is absent. AddAt puts them at positions
        ' 0 to 2, ahead of any existing children.
        themeMetaTags?.Controls.AddAt(0, New HtmlControls.HtmlMeta() With {.Name = "theme-color", .Content = themeColor})
        themeMetaTags?.Controls.AddAt(1, New HtmlControls.HtmlMeta() With {.Name = "application-name", .Content = siteTitle})
        themeMetaTags?.Controls.AddAt(2, New HtmlControls.HtmlMeta() With {.Name = "msapplication-TileColor", .Content = themeColor})
    End Sub

    Private Sub LoadTexts()
        SetSiteTitle()
        If htmlroot IsNot Nothing Then
            ' The lang attribute takes the current UI culture name. Clearing ID keeps a generated
            ' id off the rendered element, as is also done for the body below.
            htmlroot.Attributes.Add("lang", If(Thread.CurrentThread.CurrentUICulture.Name, "pt-BR"))
            htmlroot.ID = Nothing
        End If
        lnkLogoff.Text = LorvavexMobileTranslations.mnuExit
    End Sub

    Private Sub PWA_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        Dim userInfo As IUserInfo = AdvancedManagement.UserInfoManager.CurrentUser
        ' A missing user or one whose Id is 0 counts as not authenticated. Both authenticated
        ' placeholders are always set to the opposite of that.
        phNotAuthenticated.Visible = (userInfo Is Nothing) OrElse (userInfo.Id = 0)
        phAuthenticatedHeader.Visible = Not phNotAuthenticated.Visible
        phAuthenticated.Visible = Not phNotAuthenticated.Visible

        Dim cssClass As String = If(phNotAuthenticated.Visible, "pwa login", "pwa")
        pagebody.Attributes.Add("class", cssClass)
        pagebody.ID = Nothing
    End Sub

    Private Sub lnkLogoff_Click(sender As Object, e As EventArgs) _
            Handles lnkLogoff.Click
        ' The session is cleared before Abandon so its values are gone for the rest of this
        ' request too; Redirect then ends the response.
        Session.Clear()
        Session.Abandon()
        ValdaRex.PortalCore.Security.Authentication.ClearWhiteList()
        Web.Security.FormsAuthentication.SignOut()
        Response.Redirect("~/mobile/")
    End Sub
End Class
