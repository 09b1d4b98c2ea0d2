' Serves an admin page that builds an RSS feed link with optional filters. The feature license is
' checked on the first request and admin access on every request. The first load also localizes
' the labels and fills the category list. Clicking create turns the chosen category, user and
' record count into a link to rssfeed.ashx.
Imports Telerik.Web.UI
Imports DrataVia.AccessManagement
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.PortalCore.Security
Imports DrataVia.Globalization
Imports DrataVia.Library
Imports DrataVia.ValdaRex.Management.Settings
Partial Class RSSFeeds
    Inherits System.Web.UI.Page
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            If SELVILOR.License.Manager.IsFeatureLicensed("47218778-4694-41b7-A98D-C66B87B13574") = False Then
                Response.Redirect(AppSettings.Paths.Root & "AccessDenied.htm?FEATURENOTALLOWED=47218778-4694-41b7-A98D-C66B87B13574")
            End If
        End If
        PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/Reports/RSSFeeds.aspx")
        If Not IsPostBack Then
            TrataRegionalization()
        End If
        Me.Page.Title = MngGlossary.GetText("rsslist")
    End Sub

    Private Sub TrataRegionalization()
        lblfiltros.Text = MngGlossary.GetText("filters")
        Me.Page.Title = MngGlossary.GetText("rsslist")
        lstcategory.DataSource = DrataVia.Logs.Message.ListMessageCategories("")
        lstcategory.DataBind()
        lstcategory.Items.Insert(0, New ListItem(Glossary.GetText("msgselect"), ""))
        lblcategory.Text = Glossary.GetText("category")
        lbluser.Text = Glossary.GetText("login")
        lblrecords.Text = MngGlossary.GetText("records")
        lblobs.Text = MngGlossary.GetText("rssobs")
        btncreate.Text = MngGlossary.GetText("create")
        lbllink.Text = MngGlossary.GetText("link")
    End Sub

    Protected Sub btncreate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btncreate.Click
        Dim category, user As String
        Dim num As Integer
        lnkrss.Text = Management.Settings.Request.SiteURL + "rssfeed.ashx"
        category = ""
        ' Index 0 is the prompt item inserted during localization, so it means no category.
        If lstcategory.SelectedIndex > 0 Then category = lstcategory.SelectedValue
        If txtcounter.Text <> "" Then
            ' The text is converted to a number implicitly, and a value of 0 or below leaves num
            ' at 0.
            If txtcounter.Text > 0 Then num = txtcounter.Text
        End If
        user = ""
        ' A picker value of 0 means no user; otherwise the chosen user's login is looked up.
        If userpicker.SelectedValue <> 0 Then user = AdvancedManagement.UserInfoManager.GetUser(userpicker.SelectedValue).Login
        ' Parameters are appended only when at least one filter is set. With user admin, no
        ' category and 10 records, the string encrypted is admin;;10.
        If num > 0 Or category <> "" Or user <> "" Then
            lnkrss.Text += "?RSSPARAMS=" + Encryption.EncQueryStr(user + ";" + category + ";" + CStr(num))
        End If
        lnkrss.Visible = True
        lnkrss.NavigateUrl = lnkrss.Text
    End Sub
End Class
