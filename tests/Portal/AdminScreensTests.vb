Imports System.Text.RegularExpressions
Imports System.Web
Imports DrataVia.AccessManagement.RoleManager
Imports DrataVia.Objects.Interfaces
Imports Xunit
Imports Enc = DrataVia.Library.Encryption
Imports Management = DrataVia.ValdaRex.Management
Imports ValueObjects = DrataVia.ValdaRex.ValueObjects

Namespace Portal

    ''' <summary>
    ''' The portal's administration screens (DrataVia.ValdaRex.UI), opened and posted back through their markup as the site compiles
    ''' it (tests/Site.vb), by an administrator of the site made through the program's membership and roles, behind
    ''' the licence of the administration's feature (the test's own call). Portals and areas are made through their own
    ''' screens, so that the site's lists know them.
    ''' </summary>
    Public Class AdminScreensTests
        Inherits UsersTest

        ''' <summary>The administration runs behind the licence of its feature, by the test's own call.</summary>
        Public Sub New()
            Licensed(Features.Administration, Features.PortalAdministration, Features.AccessReports, Features.SubPortals, Features.RssFeeds)
        End Sub

        ''' <summary>The grid's data rows as the page rendered them.</summary>
        Friend Shared Function Rows(b As Browser) As String()
            Return Regex.Matches(b.Html, "<tr class=""rg(Alt)?Row[^>]*>(.*?)</tr>", RegexOptions.Singleline).Cast(Of Match)().Select(Function(m) m.Groups(2).Value).ToArray()
        End Function

        ''' <summary>A browser signed in as a new user of the site's administrators' role (-1), whose id and login are given back.</summary>
        Friend Shared Function NewAdmin(Optional ByRef userId As Integer = 0, Optional ByRef login As String = Nothing) As Browser
            login = NewAdministrator("adm", userId)
            Return New Browser(login)
        End Function

        ''' <summary>
        ''' The user taken out of the site's administrators' role (-1), as another administrator does while the user's
        ''' page stands open, and the site told (SyncCache): from then on the user is no administrator.
        ''' </summary>
        Friend Shared Sub NoLongerAdministrator(userId As Integer)
            NewRequest()
            RoleManagement.RemoveUsersFromRole(-1, New List(Of Integer) From {userId})
            SyncCache()
        End Sub

        ''' <summary>
        ''' The site's caches cleared through its cache-sync handler (wfsynccache.axd), as the servers of a farm tell each
        ''' other that data changed: what the test's own domain wrote (logs, messages) reaches the site's lists.
        ''' </summary>
        Friend Shared Sub SyncCache()
            Call New Browser().Open("wfsynccache.axd", "methodname=" & HttpUtility.UrlEncode(Enc.EncQueryStr("ClearPattern")) & "&methodparam=" & HttpUtility.UrlEncode(Enc.EncQueryStr("CLEARALL")))
        End Sub

        ''' <summary>LocationEdit.aspx: a new location (time zone -3); its name.</summary>
        Friend Shared Function NewLocation(b As Browser) As String
            Dim name As String = NewLogin("Loc")
            b.Open("WFAdmin/Registration/LocationEdit.aspx").Set("txtname", name).Set("txttimezone", "-3").Click("btnok")
            Assert.Contains("CloseAndRebind();", b.Html)
            Return name
        End Function

        ''' <summary>SubPortalEdit.aspx: a new portal with its own administrators' role and root area.</summary>
        Friend Shared Function NewPortal(b As Browser) As ValueObjects.Portal
            Dim name As String = NewLogin("Portal")
            b.Open("WFAdmin/Registration/SubPortalEdit.aspx").Set("txtname", name).Set("txtfolder", name.ToLower() & "/").Click("btnok")
            Assert.Contains("CloseAndRebind();", b.Html)
            Return Management.Portal.GetPortalbyAlias(DrataVia.Library.Text.ClearString(name))
        End Function

        ''' <summary>AreaEdit.aspx: a new area of the portal.</summary>
        Friend Shared Function NewArea(b As Browser, portal As ValueObjects.Portal) As ValueObjects.Area
            Dim name As String = NewLogin("Area")
            b.Open("WFAdmin/Registration/AreaEdit.aspx", "PORTALID=" & HttpUtility.UrlEncode(Enc.EncNumber(portal.Id)))
            b.Set("txtname", name).Set("txtfolder", name.ToLower() & "/").Click("btnok")
            Assert.Contains("CloseAndRebind();", b.Html)
            Return Management.Area.GetAreabyAlias(portal.Id, DrataVia.Library.Text.ClearString(name))
        End Function

        ''' <summary>
        ''' A page's picker (DrataVia.ValdaRex.UI's WFPagePicker) as the user of a site with one portal meets it: the first portal it offers
        ''' (that site's only one) chosen, then the first area of the list it then shows, which is given back.
        ''' </summary>
        Friend Shared Function PickAreaOfTheFirstPortal(b As Browser) As Integer
            b.Change("ddlPortal", Options(b, "ddlPortal").First())
            Dim area As String = Options(b, "ddlArea").FirstOrDefault()
            Assert.True(area IsNot Nothing, "the picker offers no area")
            b.Set("ddlArea", area)
            Return CInt(area)
        End Function

        ''' <summary>The values of a list's options as the page shows them, but for its placeholder (Select..., 0).</summary>
        Private Shared Function Options(b As Browser, id As String) As String()
            Dim list As String = Regex.Match(b.Html, "<select[^>]*name=""[^""]*\$" & id & """[^>]*>(.*?)</select>", RegexOptions.Singleline).Groups(1).Value
            Return Regex.Matches(list, "<option[^>]*value=""([^""]*)""").Cast(Of Match).Select(Function(m) m.Groups(1).Value).Where(Function(v) v <> "0").ToArray()
        End Function

        <Fact>
        Public Sub SubPortalEditAndAreaEditMakeWhatSubPortalsAndAreasList()
            Dim b = NewAdmin()
            Dim portal = NewPortal(b)
            Dim area = NewArea(b, portal)

            b.Open("WFAdmin/Registration/SubPortals.aspx").Change("PostBackHidden", "REFRESH")
            Assert.Single(Rows(b), Function(r) r.Contains("<td>" & portal.Name & "</td><td>" & portal.Folder & "</td>"))

            b.Open("WFAdmin/Registration/Areas.aspx").Set("ddlPortal", portal.Id.ToString()).Click("btnbuscar")
            ' the portal's root area and the new one
            Assert.Equal(2, Rows(b).Length)
            Assert.Single(Rows(b), Function(r) r.Contains("<td>" & area.Name & "</td><td>" & area.Folder & "</td>"))
        End Sub

        <Fact>
        Public Sub RoleGroupsListsTheGroupsOfThePortalByName()
            Dim b = NewAdmin()
            Dim portal = NewPortal(b)
            Dim group As IRoleGroup = RoleGroupManagement.GetObject()
            group.Name = NewLogin("Grp")
            group.Enabled = True
            group.Owner = portal.Id
            group.Id = RoleGroupManagement.AddRoleGroup(group)

            b.Open("WFAdmin/Registration/RoleGroups.aspx").Set("ddlPortal", portal.Id.ToString()).Set("txtname", group.Name.Substring(3)).Click("btnbuscar")
            Assert.Contains("<td>" & group.Name & "</td>", Assert.Single(Rows(b)))
        End Sub

        <Fact>
        Public Sub LocationEditAddsALocationThatLocationsLists()
            Dim b = NewAdmin()
            Dim name As String = NewLocation(b)

            b.Open("WFAdmin/Registration/Locations.aspx").Change("PostBackHidden", "REFRESH")
            Assert.Single(Rows(b), Function(r) r.Contains("<td>" & name & "</td><td>-3</td>"))
        End Sub

        <Fact>
        Public Sub LocationsDeletesNothingForAUserNoLongerAnAdministrator()
            Dim userId As Integer
            Dim b = NewAdmin(userId)
            Dim name As String = NewLocation(b)
            b.Open("WFAdmin/Registration/Locations.aspx")
            DrataVia.Library.CacheManagement.ClearAllCache()
            Dim id As Integer = DrataVia.AccessManagement.LocationManager.ListLocations().Single(Function(l) l.Name = name).Id
            NoLongerAdministrator(userId)

            ' the list, open since the user was an administrator, posts back the location's delete
            b.Change("PostBackHidden", "DELETE" & Enc.EncNumber(id))
            Assert.Equal("/AccessDenied.htm", b.Answer.Location)
            Dim list = NewAdmin().Open("WFAdmin/Registration/Locations.aspx").Change("PostBackHidden", "REFRESH")
            Assert.Single(Rows(list), Function(r) r.Contains("<td>" & name & "</td>"))
        End Sub

        ''' <summary>
        ''' A published page of a new area, made the area's home page through Pages.aspx (its home-page link), which
        ''' also makes the site read the area's pages anew.
        ''' </summary>
        Friend Shared Function NewPage(b As Browser, [alias] As String, Optional editors As String = "") As ValueObjects.PortalPage
            Dim page As New ValueObjects.PortalPage With {.Alias = NewLogin([alias]), .Title = [alias], .Area = NewArea(b, NewPortal(b)), .Readers = "", .Editors = editors, .Keywords = "", .MetaTags = "", .Published = True}
            NewRequest()
            Management.PortalPage.Create(page)
            b.Open("WFAdmin/Pages/Pages.aspx").Change("ddlPortal", page.Area.Portal.Id.ToString()).Change("ddlArea", page.Area.Id.ToString())
            b.Change("PostBackHidden", "HP" & Enc.EncNumber(page.Id))
            Return page
        End Function

        <Fact>
        Public Sub PagesMarksTheHomePageAndPageConfigRetitlesIt()
            Dim userId As Integer
            Dim b = NewAdmin(userId)
            Dim page = NewPage(b, "first", "u" & userId & ";")
            Assert.Equal(page.Id, Management.Area.GetInfo(page.Area.Id).HomePageId)
            Dim row As String = Assert.Single(Rows(b))
            Assert.Contains(">Home</span>", row)
            Assert.Contains("<td>first</td>", row)

            b.Open("WFAdmin/Pages/PageConfig.aspx", "AREAID=" & HttpUtility.UrlEncode(Enc.EncNumber(page.Area.Id)) & "&Id=" & HttpUtility.UrlEncode(Enc.EncNumber(page.Id)))
            Assert.Equal("first", b.Field("txttitle"))
            b.Set("txttitle", "Renamed page").Click("btnok")
            Assert.Equal("Renamed page", Management.PortalPage.GetPagebyAlias(page.Area.Id, page.Alias).Title)
        End Sub

        <Fact>
        Public Sub HeaderFooterListsThePortalHeaders()
            Dim login As String = Nothing
            Dim b = NewAdmin(login:=login)
            Dim portal = NewPortal(b)
            ' the list holds the headers the user may edit; without a licence the role check grants none, so one open to all
            Dim header As New ValueObjects.HeaderFooter With {.Alias = NewLogin("hf"), .Owner = portal.Id, .Editors = ""}
            ' its own page is made in the name of the user who makes it
            NewRequest(login)
            Management.HeaderFooter.Create(header)

            b.Open("WFAdmin/Pages/HeaderFooter.aspx").Set("ddlPortal", portal.Id.ToString()).Click("btnbuscar")
            Assert.Contains("<td>" & header.Alias & "</td>", Assert.Single(Rows(b)))
        End Sub

        ''' <summary>The post-back a context-menu entry of the menu tree sends for a node.</summary>
        Private Shared Function ContextClick(b As Browser, node As String, entry As Integer) As Browser
            Dim link As Match = Regex.Match(b.Html, "__doPostBack\('([^']*menutree)','(Ctx\$" & node & "\$\d+\$" & entry & ")'\)")
            Assert.True(link.Success, "no context menu entry")
            Return b.PostBack(link.Groups(1).Value, link.Groups(2).Value)
        End Function

        Private Shared Function TreeNodes(b As Browser) As String()
            Return Regex.Matches(b.Html, "<span class=""rtIn""[^>]*>([^<]*)</span>").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToArray()
        End Function

        <Fact>
        Public Sub MenuEditBuildsTheMenuTreeThatMenusExportsAndMenuImpCopies()
            Dim b = NewAdmin()
            Dim portal = NewPortal(b)
            Dim menu As New DrataVia.Objects.Menu With {.MenuAlias = NewLogin("mnu"), .Editors = "", .Readers = "", .Languages = "", .Owner = portal.Id}
            DrataVia.Menu.Management.MenuConfig.Add(menu)
            Dim query As String = "PORTALID=" & HttpUtility.UrlEncode(Enc.EncNumber(portal.Id)) & "&Id=" & HttpUtility.UrlEncode(Enc.EncNumber(menu.Id))

            b.Open("WFAdmin/Menus/MenuEdit.aspx", query).Click("btnaddroot")
            Assert.Single(TreeNodes(b))
            b.Set("txttitle", "Contact").Set("txtnamekey", menu.MenuAlias & ".contact").Click("btnokitem")
            Assert.Equal({"Contact"}, TreeNodes(b))
            ' the tree's context menu adds a child to the item
            ContextClick(b, "0", 1)
            Assert.Equal(2, TreeNodes(b).Length)

            b.Open("WFAdmin/Menus/Menus.aspx").Set("ddlPortal", portal.Id.ToString()).Click("btnbuscar")
            Assert.Contains("<td>" & menu.MenuAlias & "</td>", Assert.Single(Rows(b)))
            b.Set("grdMenu$sel", "0").Click("lnkdownload")
            Assert.Contains("downloadfile.aspx", b.Answer.Location)
            ' MenuImp makes a new menu of the exported file
            Dim exported As String = Download(b, b.Answer.Location)
            Dim copy As String = NewLogin("imp")
            b.Open("WFAdmin/Menus/MenuImp.aspx", "PORTALID=" & HttpUtility.UrlEncode(Enc.EncNumber(portal.Id))).Set("txtalias", copy)
            b.Upload("uploadfile", menu.MenuAlias & ".info", Text.Encoding.UTF8.GetBytes(exported)).Click("btnok")
            Assert.Contains("CloseAndRebind();", b.Html)
            Assert.Equal(2, DrataVia.Menu.Management.MenuConfig.GetInfobyAlias(copy).Items.Count)

            ' and deletes the item with its child
            ContextClick(b.Open("WFAdmin/Menus/MenuEdit.aspx", query), "0", 2)
            Assert.Empty(TreeNodes(b))
        End Sub

        <Fact>
        Public Sub TranslationEditAddsATranslationThatMenuTranslationsLists()
            Dim key As String = NewLogin("key")
            Dim b = NewAdmin().Open("WFAdmin/Menus/TranslationEdit.aspx")
            b.Set("txtlanguage", "pt-BR").Set("txtnamekey", key).Set("txtmessage", "Contato").Click("btnok")
            Assert.Contains("CloseAndRebind();", b.Html)

            b.Open("WFAdmin/Menus/MenuTranslations.aspx").Change("PostBackHidden", "REFRESH")
            Assert.Single(Rows(b), Function(r) r.Contains("<td>pt-BR</td><td>" & key & "</td><td>Contato</td>"))
        End Sub

        <Fact>
        Public Sub LogsFindsTheErrorsOfACategory()
            Dim category As String = NewLogin("Cat")
            DrataVia.Logs.Log.AddLog(New DrataVia.Objects.LogMessage With {.EventCategory = category, .EventMessage = "Disk full", .EventTimeStamp = Now, .EventType = 3, .UserName = "tester", .Url = "", .UserAddress = "", .UserAuthType = "", .ServerName = ""})
            SyncCache()

            Dim b = NewAdmin().Open("WFAdmin/Reports/Logs.aspx").Set("lstcategory", category).Click("btnbuscar")
            Assert.Contains("<td>Disk full</td><td>tester</td>", Assert.Single(Rows(b)))
        End Sub

        <Fact>
        Public Sub LogDeleteDeletesNothingForAUserNoLongerAnAdministrator()
            Dim category As String = NewLogin("Cat")
            Dim logId As Integer = DrataVia.Logs.Log.AddLog(New DrataVia.Objects.LogMessage With {.EventCategory = category, .EventMessage = "Disk full", .EventTimeStamp = Now, .EventType = 3, .UserName = "tester", .Url = "", .UserAddress = "", .UserAuthType = "", .ServerName = ""})
            SyncCache()
            Dim userId As Integer
            Dim b = NewAdmin(userId).Open("WFAdmin/Reports/LogDelete.aspx")
            NoLongerAdministrator(userId)

            ' the dialog, open since the user was an administrator, posts back today's errors of the category
            b.Set("lstcategory", category).Set("lsttype", "3").Click("btnok")
            Assert.Equal("/AccessDenied.htm", b.Answer.Location)
            DrataVia.Library.CacheManagement.ClearAllCache()
            Assert.NotNull(DrataVia.Logs.Log.GetLog(logId))
        End Sub

        <Fact>
        Public Sub LogsAuditFindsTheAuditOfACategory()
            Dim category As String = NewLogin("Aud")
            DrataVia.DataMapper.DBContext.AddItem(New DrataVia.Objects.AuditMessage With {.EventCategory = category, .EventMessage = "Role changed", .EventTimeStamp = Now, .EventType = 1, .UserName = "tester", .Url = "", .UserAddress = "", .UserAuthType = "", .ServerName = ""})
            SyncCache()

            Dim b = NewAdmin().Open("WFAdmin/Reports/LogsAudit.aspx").Set("lstcategory", category).Click("btnbuscar")
            Assert.Contains("<td>Role changed</td><td>tester</td>", Assert.Single(Rows(b)))
        End Sub

        <Fact>
        Public Sub MessagesListsTheMessagesOfACategory()
            Dim category As String = NewLogin("Msg")
            DrataVia.Logs.Message.AddMessage(New DrataVia.Objects.WFMessage With {.Category = category, .Title = "Notice", .Link = "", .Message = "Server restarts tonight", .PublishDate = Now, .Readers = ""})
            SyncCache()

            Dim b = NewAdmin().Open("WFAdmin/Reports/Messages.aspx").Set("lstcategory", category).Click("btnbuscar")
            Assert.Contains("<td>Server restarts tonight</td>", Assert.Single(Rows(b)))
        End Sub

        <Fact>
        Public Sub AppReleasesListsTheAssembliesOfTheSite()
            Dim b = NewAdmin().Open("WFAdmin/Management/AppReleases.aspx")
            Assert.Contains(Rows(b), Function(r) r.Contains("<td>DrataVia.Library.dll</td>"))
        End Sub

        ''' <summary>A visit of a page, as the site's tracking provider stores it; at the time given, else now.</summary>
        Private Shared Sub Visit(page As ValueObjects.PortalPage, Optional menuItemId As Integer = 0, Optional menuPath As String = "", Optional at As Date? = Nothing)
            DrataVia.DataMapper.DBContext.AddItem(New ValueObjects.Tracking With {.PageId = page.Id, .PageAlias = page.Alias, .AreaId = page.Area.Id, .AreaName = page.Area.Name,
                .PortalId = page.Area.Portal.Id, .PortalName = page.Area.Portal.Name, .MenuItemId = menuItemId, .MenuPath = menuPath, .TimeStamp = If(at, Now), .UserId = 0, .Username = "visitor", .UserIP = "127.0.0.1"})
        End Sub

        <Theory>
        <InlineData("WFAdmin/Reports/Portals.aspx", "portal")>
        <InlineData("WFAdmin/Reports/AccessLogs.aspx", "area")>
        <InlineData("WFAdmin/Reports/pages.aspx", "page")>
        <InlineData("WFAdmin/Reports/menus.aspx", "menu")>
        Public Sub AccessReportsCountTheVisitsAndChartThem(path As String, counted As String)
            Dim b = NewAdmin()
            Dim page = NewPage(b, "visited")
            Dim menuPath As String = NewLogin("main") & ">Visited"
            Visit(page, page.Id, menuPath)
            Visit(page, page.Id, menuPath)

            b.Open(path).Click("btnbuscar")
            Dim name As String = If(counted = "portal", page.Area.Portal.Name, If(counted = "area", page.Area.Name, If(counted = "page", page.Alias, menuPath)))
            Assert.Single(Rows(b), Function(r) r.Contains("<td>" & HttpUtility.HtmlEncode(name) & "</td><td>2</td>"))
            ' the chart's column of the same count
            Assert.Contains("<th>" & HttpUtility.HtmlEncode(name) & "</th><td>2</td>", Regex.Match(b.Html, "(?s)class=""RadHtmlChart"".*?</table>").Value)
        End Sub

        <Fact>
        Public Sub PortalsListsTheVisitsOfTheMonthOnItsFirstLoad()
            Dim b = NewAdmin()
            Dim page = NewPage(b, "visited")
            Visit(page)

            ' no search: the default range (the first of the month to today) is listed as the page opens
            b.Open("WFAdmin/Reports/Portals.aspx")
            Assert.Single(Rows(b), Function(r) r.Contains("<td>" & HttpUtility.HtmlEncode(page.Area.Portal.Name) & "</td><td>1</td>"))
        End Sub

        <Theory>
        <InlineData("WFAdmin/Reports/Portals.aspx", "portal")>
        <InlineData("WFAdmin/Reports/pages.aspx", "page")>
        Public Sub AccessReportsCountAVisitInTheLastMinuteOfToday(path As String, counted As String)
            Dim b = NewAdmin()
            Dim page = NewPage(b, "late")
            ' today at 23:59:30, inside the range that ends with today
            Visit(page, at:=Today.AddHours(23).AddMinutes(59).AddSeconds(30))

            b.Open(path).Click("btnbuscar")
            Dim name As String = If(counted = "portal", page.Area.Portal.Name, page.Alias)
            Assert.Single(Rows(b), Function(r) r.Contains("<td>" & HttpUtility.HtmlEncode(name) & "</td><td>1</td>"))
        End Sub

        <Theory>
        <InlineData("WFAdmin/Reports/TrackPortal.aspx", 1)>
        <InlineData("WFAdmin/Reports/TrackArea.aspx", 2)>
        <InlineData("WFAdmin/Reports/TrackPage.aspx", 3)>
        <InlineData("WFAdmin/Reports/UserVisits.aspx", 3)>
        Public Sub TrackingReportsCountTheVisitsOfTheItemPickedPerDay(path As String, levels As Integer)
            Dim b = NewAdmin()
            Dim page = NewPage(b, "tracked")
            Visit(page)

            b.Open(path)
            If levels = 1 Then b.Set("ddlPortal", page.Area.Portal.Id.ToString())
            If levels > 1 Then b.Change("ddlPortal", page.Area.Portal.Id.ToString())
            ' the area list posts back only where its pages are listed
            If levels = 2 Then b.Set("ddlArea", page.Area.Id.ToString())
            If levels > 2 Then b.Change("ddlArea", page.Area.Id.ToString()).Set("ddlPage", page.Id.ToString())
            b.Click("btnbuscar")
            Dim row As String = Assert.Single(Rows(b))
            Assert.Contains(">" & DrataVia.Library.DateTime.ToShortDate(Now) & "</span>", row)
            ' UserVisits names the visitor
            Assert.Matches("</span></td>(<td>visitor</td>)?<td>1</td>", row)
        End Sub

        ''' <summary>Opens a download link as the browser follows it; gives back what the handler sent.</summary>
        Private Shared Function Download(b As Browser, link As String) As String
            Dim at As Integer = link.IndexOf("?"c)
            Return b.Open(link.Substring(1, at - 1), link.Substring(at + 1)).Html
        End Function

        <Fact>
        Public Sub PageExportAndPageImportCarryAPageToANewOne()
            Dim login As String = Nothing
            Dim b = NewAdmin(login:=login)
            ' Pages' import dialog offers the area of a site with one portal; a page of that area is exported
            Dim import As Browser = New Browser(login).Open("WFAdmin/Pages/PageImport.aspx")
            Dim page As New ValueObjects.PortalPage With {.Alias = NewLogin("exported"), .Title = "exported", .Area = Management.Area.GetInfo(PickAreaOfTheFirstPortal(import)), .Readers = "", .Editors = "", .Keywords = "", .MetaTags = "", .Published = True}
            NewRequest()
            Management.PortalPage.Create(page)
            Dim exportQuery As String = "AreaId=" & HttpUtility.UrlEncode(Enc.EncNumber(page.Area.Id)) & "&ExportId=" & HttpUtility.UrlEncode(Enc.EncNumber(page.Id))

            ' PageExport writes the .page file and hands a download link that expires in 5 minutes
            b.Open("WFAdmin/Pages/PageExport.aspx", exportQuery).Click("btnExport")
            Dim exported As String = Download(b, Regex.Match(b.Html, "Close\('([^']*)'\);").Groups(1).Value)
            Assert.Contains(page.Alias, Text.Encoding.UTF8.GetString(Convert.FromBase64String(exported)))

            ' PageImport reads the uploaded file back; its alias is taken in the area, so it is imported as a new page
            import.Upload("fuArquivo", page.Alias & ".page", Text.Encoding.ASCII.GetBytes(exported)).Click("btnOk")
            Assert.Contains(">" & page.Alias & "</option>", import.Html)
            import.Set("lstPages", "0").Click("btnOkUpdate")
            Assert.Equal(page.Alias, import.Field("txtAlias"))
            import.Click("btnImport")
            Assert.DoesNotContain("OpenPreview", import.Html)
            import.Set("txtAlias", page.Alias & "b").Click("btnImport")
            Assert.Contains("window.open(", import.Html)
            Dim imported As ValueObjects.PortalPage = Management.PortalPage.GetPagebyAlias(page.Area.Id, page.Alias & "b")
            Assert.Equal(page.Title, imported.Title)
        End Sub

        <Fact>
        Public Sub PageImportOverTheExportedPageSavesTheImportedSettings()
            Dim login As String = Nothing
            Dim b = NewAdmin(login:=login)
            Dim import As Browser = New Browser(login).Open("WFAdmin/Pages/PageImport.aspx")
            Dim page As New ValueObjects.PortalPage With {.Alias = NewLogin("exported"), .Title = "exported", .Area = Management.Area.GetInfo(PickAreaOfTheFirstPortal(import)), .Readers = "", .Editors = "", .Keywords = "", .MetaTags = "", .Published = True}
            NewRequest()
            Management.PortalPage.Create(page)
            b.Open("WFAdmin/Pages/PageExport.aspx", "AreaId=" & HttpUtility.UrlEncode(Enc.EncNumber(page.Area.Id)) & "&ExportId=" & HttpUtility.UrlEncode(Enc.EncNumber(page.Id))).Click("btnExport")
            Dim exported As String = Download(b, Regex.Match(b.Html, "Close\('([^']*)'\);").Groups(1).Value)
            ' the page is retitled after its export
            page.Title = "retitled"
            NewRequest()
            Assert.True(Management.PortalPage.Update(page))

            ' the file's alias is the page's own, so PageImport offers that page; picking it imports over it
            import.Upload("fuArquivo", page.Alias & ".page", Text.Encoding.ASCII.GetBytes(exported)).Click("btnOk")
            import.Set("lstPages", page.Id.ToString()).Click("btnOkUpdate")
            Assert.Contains("window.open(", import.Html)
            Dim stored As ValueObjects.PortalPage = DrataVia.DataMapper.DBContext.GetItem(Of ValueObjects.PortalPage)(page.Id, Nothing, Nothing, DrataVia.Library.CacheManagement.CacheType.NoCache)
            Assert.Equal("exported", stored.Title)
            Assert.False(stored.Published)
        End Sub

        <Fact>
        Public Sub UserEditAddsAUserThatUsersFindsAndWhoSignsIn()
            ' on a new install, whose setup made the one location that the user's list offers
            Dim login As String = NewLogin("usr")
            Dim b = NewAdmin().Open("WFAdmin/Registration/UserEdit.aspx", "PORTALID=" & HttpUtility.UrlEncode(Enc.EncNumber(-1)))
            b.Set("txtname", "User " & login).Set("txtlogin", login).Set("txtemail", login & "@example.test").Set("txtpwd", "Secret#123").Set("txtpwdconf", "Secret#123").Click("btnok")
            Assert.Contains("CloseAndRebind();", b.Html)

            b.Open("WFAdmin/Registration/Users.aspx").Set("ddlPortal", "-1").Set("txtusername", login).Click("btnbuscar")
            Assert.Contains("<td>User " & login & "</td>", Assert.Single(Rows(b)))
            NewRequest()
            Assert.True(System.Web.Security.Membership.ValidateUser(login, "Secret#123"))
        End Sub

        <Fact>
        Public Sub UsersSearchPostsBackWithinItsUpdatePanelAndTheAnswerHoldsTheList()
            ' the list comes back in its panel, so that the page's functions (Edit, Delete, Add), written on its first load only, stay
            Dim login As String = Nothing
            Dim b = NewAdmin(login:=login)
            NewRequest()
            Dim user = DrataVia.AccessManagement.UserManager.GetUser(login)
            user.FullName = "Admin " & login
            DrataVia.AccessManagement.UserManager.UpdateUser(user)
            b.Open("WFAdmin/Registration/Users.aspx").Set("ddlPortal", "-1").Set("txtusername", login).Click("btnbuscar", within:="updateform")
            Dim list As String = b.Panel("updateform")
            Assert.True(list IsNot Nothing, "no update of the panel updateform: " & b.Html.Substring(0, Math.Min(300, b.Html.Length)))
            Assert.Contains("<td>Admin " & login & "</td>", Assert.Single(Regex.Matches(list, "<tr class=""rg(Alt)?Row[^>]*>(.*?)</tr>", RegexOptions.Singleline).Cast(Of Match)()).Groups(2).Value)
            ' with the headings the page gives its columns on its first load, the Guid's column hidden
            Dim headings As String() = Regex.Matches(list, "<th[^>]*>(.*?)</th>").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToArray()
            Assert.Equal(5, headings.Length)
            Assert.DoesNotContain("", headings)
        End Sub

        ''' <summary>
        ''' The message of a validator that the page shows (its span not hidden), found by the end of its ID; Nothing where it
        ''' is hidden. A post-back's validation runs the expression that the browser's script runs before it posts.
        ''' </summary>
        Friend Shared Function Shown(b As Browser, validator As String) As String
            Dim span As Match = Regex.Match(b.Html, "<span id=""[^""]*_" & validator & """([^>]*)>([^<]*)</span>")
            Return If(span.Success AndAlso Not span.Groups(1).Value.Contains("visibility:hidden"), span.Groups(2).Value, Nothing)
        End Function

        <Fact>
        Public Sub UserEditRefusesAnEmailWithoutAtWithItsMessage()
            Dim login As String = NewLogin("usr")
            Dim b = NewAdmin().Open("WFAdmin/Registration/UserEdit.aspx", "PORTALID=" & HttpUtility.UrlEncode(Enc.EncNumber(-1)))
            b.Set("txtname", "User " & login).Set("txtlogin", login).Set("txtemail", login & ".example.test").Set("txtpwd", "Secret#123").Set("txtpwdconf", "Secret#123").Click("btnok")
            Assert.Equal("The format is not valid.", Shown(b, "vlemail"))
            Assert.Null(Shown(b, "vlLogin"))
        End Sub

        <Fact>
        Public Sub RoleEditAddsARoleThatRolesListsAndRoleGroupEditWantsTwoRoles()
            Dim name As String = NewLogin("Role")
            Dim b = NewAdmin().Open("WFAdmin/Registration/RoleEdit.aspx", "PORTALID=" & HttpUtility.UrlEncode(Enc.EncNumber(-1)))
            b.Set("txtname", name).Set("chkEnabled", "on").Click("btnok")
            Assert.Contains("CloseAndRebind();", b.Html)

            b.Open("WFAdmin/Registration/Roles.aspx").Set("ddlPortal", "-1").Set("txtname", name).Click("btnbuscar")
            Assert.Contains("<td>" & name & "</td>", Assert.Single(Rows(b)))

            ' a group needs at least two roles (picked through the access list)
            Dim group As String = NewLogin("Group")
            b.Open("WFAdmin/Registration/RoleGroupEdit.aspx", "PORTALID=" & HttpUtility.UrlEncode(Enc.EncNumber(-1))).Set("txtname", group).Click("btnok")
            Assert.DoesNotContain("CloseAndRebind();", b.Html)
            NewRequest()
            Assert.Null(RoleGroupManagement.FindRoleGroup("Name", group))
        End Sub

        <Fact>
        Public Sub RoleEditKeepsTheMemberPickedInItsUsersList()
            Dim login As String = NewLogin("mbr")
            Dim userId As Integer = CInt(CreateUser(login, "Secret#123").ProviderUserKey)
            Dim name As String = NewLogin("Role")
            Dim b = NewAdmin().Open("WFAdmin/Registration/RoleEdit.aspx", "PORTALID=" & HttpUtility.UrlEncode(Enc.EncNumber(-1)))
            ' the members' list picks users (its picker's client loads them from the access control handler)
            b.Set("selectUser$Input", login).Set("selectUser", userId.ToString())
            b.Set("txtname", name).Set("chkEnabled", "on").Click("btnok")
            Assert.Contains("CloseAndRebind();", b.Html)
            NewRequest()
            Assert.Contains(name, RoleManagement.ListUserRoles(login).Select(Function(r) r.Name))
        End Sub

        <Fact>
        Public Sub RoleGroupEditKeepsTheRolesPickedOneAfterAnotherAndItsMember()
            Dim first As IRole = NewRole(NewLogin("Revisores"))
            Dim second As IRole = NewRole(NewLogin("Auditores"))
            Dim login As String = NewLogin("mbr")
            Dim userId As Integer = CInt(CreateUser(login, "Secret#123").ProviderUserKey)
            Dim b = NewAdmin().Open("WFAdmin/Registration/RoleGroupEdit.aspx", "PORTALID=" & HttpUtility.UrlEncode(Enc.EncNumber(-1)))
            ' a role chosen in the roles' picker posts back and joins the list; the picker is then free for the next
            Assert.Matches("<select name=""[^""]*\$roles\$ACL_roles\$selectRole""[^>]* onchange=""[^""]*__doPostBack", b.Html)
            For Each role In {first, second}
                b.Set("selectRole$Input", role.Name).Change("selectRole", role.Id.ToString())
                Assert.Contains(role.Name, b.Text)
            Next
            b.Set("selectUser$Input", login).Set("selectUser", userId.ToString())
            Dim name As String = NewLogin("Group")
            b.Set("txtname", name).Set("chkEnabled", "on").Click("btnok")
            Assert.Contains("CloseAndRebind();", b.Html)

            NewRequest()
            Dim group As IRoleGroup = RoleGroupManagement.FindRoleGroup("Name", name, New List(Of String) From {"Users(0).Id", "Roles(0).Id"})
            Assert.Equal({first.Id, second.Id}.OrderBy(Function(i) i), group.Roles.Select(Function(r) r.Id).OrderBy(Function(i) i))
            Assert.Equal(userId, Assert.Single(group.Users).Id)
        End Sub

        <Fact>
        Public Sub ConfigurationSavesTheLoginTextThatItShowsAgain()
            Dim b = NewAdmin().Open("WFAdmin/Management/Configuration.aspx")
            Dim before As String = b.Field("txtlogintext")
            Dim text As String = NewLogin("Welcome ")
            Try
                b.Set("txtlogintext", text).Click("btnok")
                Assert.Equal(text, b.Open("WFAdmin/Management/Configuration.aspx").Field("txtlogintext"))
            Finally
                b.Open("WFAdmin/Management/Configuration.aspx").Set("txtlogintext", before).Click("btnok")
            End Try
        End Sub

        <Fact>
        Public Sub ConfigurationSavesTheCompatibilityModeThatItShowsAgain()
            Dim b = NewAdmin().Open("WFAdmin/Management/Configuration.aspx")
            Assert.NotEqual("on", b.Field("chkcompatibility"))
            Try
                b.Set("chkcompatibility", "on").Click("btnok")
                Assert.Equal("on", b.Open("WFAdmin/Management/Configuration.aspx").Field("chkcompatibility"))
            Finally
                b.Open("WFAdmin/Management/Configuration.aspx").Uncheck("chkcompatibility").Click("btnok")
            End Try
            Assert.NotEqual("on", b.Open("WFAdmin/Management/Configuration.aspx").Field("chkcompatibility"))
        End Sub

    End Class

End Namespace
