' Each test stores a menu and its items through DrataVia.Menu.Management and then reads them back
' through the tag renderer, the hierarchical data source, the object list or a style pattern. The
' tests that store rows first set HttpContext.Current to a request for a page under /site/Home,
' and Dispose clears it afterwards. Each of these tests makes a random alias so that separate runs
' never share a stored menu. Cleanup in Finally deletes the items first and the menu after them.
Imports System.IO
Imports System.Web
Imports Xunit
Imports DrataVia.Objects

Namespace Portal

    ''' <summary>
    ''' A stored menu (WFMEN_MENU, WFMEI_MENUITEM) rendered by DrataVia.Menu's Render.Tags as nested
    ''' lists, the way the portal's menu controls show it.
    ''' </summary>
    Public Class MenuTests
        Implements IDisposable

        ''' <summary>
        ''' Runs once, before any test of the class. It gives the AppDomain the root virtual path
        ''' "/" and its base directory as the application path, but only when no virtual path is set
        ''' yet, so a host's own values are kept.
        ''' </summary>
        Shared Sub New()
            If AppDomain.CurrentDomain.GetData(".appVPath") Is Nothing Then
                AppDomain.CurrentDomain.SetData(".appVPath", "/")
                AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
            End If
        End Sub

        ''' <summary>
        ''' xUnit makes a new instance for each test and disposes it afterwards, so the context a
        ''' test sets never reaches the next test.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            HttpContext.Current = Nothing
        End Sub

        <Fact>
        Public Sub MenuRendersItsItemsAsNestedLists()
            HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/site/Home/home.ashx", ""), New HttpResponse(New StringWriter()))
            ' The alias is "mnu" plus the first 8 hex digits of a new GUID, for example
            ' "mnu3f2a9c1b".
            Dim menuAlias As String = "mnu" & Guid.NewGuid().ToString("N").Substring(0, 8)
            Dim menu As New Menu With {.MenuAlias = menuAlias, .Readers = "", .Editors = "", .Languages = ""}
            menu.Id = DrataVia.Menu.Management.MenuConfig.Add(menu)
            ' Hierarchy takes three digits per level: "001001" is a child of "001", and "002" is a
            ' second top-level item.
            Dim items As New List(Of MenuItem) From {
                New MenuItem With {.ParentMenu = menu, .Hierarchy = "001", .Name = "News", .Url = "/site/Home/news.ashx", .Readers = ""},
                New MenuItem With {.ParentMenu = menu, .Hierarchy = "001001", .Name = "Sports", .Url = "/site/Home/sports.ashx", .Readers = ""},
                New MenuItem With {.ParentMenu = menu, .Hierarchy = "002", .Name = "Contact", .Url = "/site/Home/contact.ashx", .Readers = ""}}
            ' The Try starts only once the menu is stored, so Finally always has a menu Id to
            ' delete.
            Try
                For Each item In items
                    item.Id = DrataVia.Menu.Management.MenuItem.Add(item)
                Next

                ' The second argument becomes the id of the wrapping div.
                Dim html As String = DrataVia.Menu.Render.Tags.MenuTags(menuAlias, "topmenu")
                Assert.StartsWith("<div id=""topmenu"">", html)
                Assert.Contains("<ul id=""" & menuAlias & "_Menu"" class='wfmenu'>", html)
                ' Sports is a child of News: its list opens after News and before Contact
                Dim news As Integer = html.IndexOf("news.ashx")
                Dim sports As Integer = html.IndexOf("sports.ashx")
                Dim contact As Integer = html.IndexOf("contact.ashx")
                ' news > 0 holds because the div and ul tags come before the first link.
                Assert.True(news > 0 AndAlso news < sports AndAlso sports < contact)
                ' A nested list has to open between the News link and the Sports link, which shows
                ' that Sports is rendered inside News.
                Assert.True(html.IndexOf("<ul", news) < sports)
            Finally
                For Each item In items
                    DrataVia.Menu.Management.MenuItem.Delete(item.Id)
                Next
                DrataVia.Menu.Management.MenuConfig.Delete(menu.Id)
            End Try
        End Sub

        <Fact>
        Public Sub MenuDataSourceGivesAPathsChildrenOnly()
            HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/site/Home/home.ashx", ""), New HttpResponse(New StringWriter()))
            Dim menuAlias As String = "mnu" & Guid.NewGuid().ToString("N").Substring(0, 8)
            Dim menu As New Menu With {.MenuAlias = menuAlias, .Readers = "", .Editors = "", .Languages = ""}
            menu.Id = DrataVia.Menu.Management.MenuConfig.Add(menu)
            Dim items As New List(Of MenuItem) From {
                New MenuItem With {.ParentMenu = menu, .Hierarchy = "001", .Name = "News", .Url = "/site/Home/news.ashx", .Readers = ""},
                New MenuItem With {.ParentMenu = menu, .Hierarchy = "001001", .Name = "Sports", .Url = "/site/Home/sports.ashx", .Readers = ""},
                New MenuItem With {.ParentMenu = menu, .Hierarchy = "001001001", .Name = "Football", .Url = "/site/Home/football.ashx", .Readers = ""}}
            Try
                For Each item In items
                    item.Id = DrataVia.Menu.Management.MenuItem.Add(item)
                Next

                ' a bound control asks the subtree of News by its node's path
                Dim source As System.Web.UI.IHierarchicalDataSource = New DrataVia.ServerControls.MenuDataSource With {.MenuAlias = menuAlias}
                ' The view of path "001" yields only its direct child "001001". The grandchild
                ' "001001001" is absent, which shows the view does not flatten the subtree.
                Dim children = source.GetHierarchicalView("001").Select().Cast(Of System.Web.UI.IHierarchyData)().Select(Function(h) h.Path)
                Assert.Equal({"001001"}, children)
            Finally
                For Each item In items
                    DrataVia.Menu.Management.MenuItem.Delete(item.Id)
                Next
                DrataVia.Menu.Management.MenuConfig.Delete(menu.Id)
            End Try
        End Sub

        <Fact>
        Public Sub ReadingAPatternsStylesLeavesItsRootStylesAsTheyWere()
            Dim pattern As New DrataVia.ValueObjects.MenuPattern With {
                .RootStyles = New List(Of DrataVia.ValueObjects.MenuStyle) From {New DrataVia.ValueObjects.MenuStyle With {.Id = 1}},
                .SubStyles = New List(Of DrataVia.ValueObjects.MenuStyle) From {New DrataVia.ValueObjects.MenuStyle With {.Id = 2}}}

            ' Styles gives the root styles first and then the sub styles, so here the ids are 1
            ' and then 2.
            Assert.Equal({1, 2}, pattern.Styles.Select(Function(s) s.Id))
            ' the styles whose root is the pattern are still only the one
            Assert.Equal(1, Assert.Single(pattern.RootStyles).Id)
        End Sub

        <Fact>
        Public Sub TheSameMenuUnderAnotherDivNameCarriesThatName()
            HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/site/Home/home.ashx", ""), New HttpResponse(New StringWriter()))
            Dim menuAlias As String = "mnu" & Guid.NewGuid().ToString("N").Substring(0, 8)
            Dim menu As New Menu With {.MenuAlias = menuAlias, .Readers = "", .Editors = "", .Languages = ""}
            menu.Id = DrataVia.Menu.Management.MenuConfig.Add(menu)
            Dim item As New MenuItem With {.ParentMenu = menu, .Hierarchy = "001", .Name = "News", .Url = "/site/Home/news.ashx", .Readers = ""}
            Try
                item.Id = DrataVia.Menu.Management.MenuItem.Add(item)

                ' the first render is cached; a second placement of the same menu names its own div
                Assert.StartsWith("<div id=""topmenu"">", DrataVia.Menu.Render.Tags.MenuTags(menuAlias, "topmenu"))
                ' The second call uses the same alias with a different div id, so a cached first
                ' render must not bring back "topmenu".
                Assert.StartsWith("<div id=""sidemenu"">", DrataVia.Menu.Render.Tags.MenuTags(menuAlias, "sidemenu"))
            Finally
                DrataVia.Menu.Management.MenuItem.Delete(item.Id)
                DrataVia.Menu.Management.MenuConfig.Delete(menu.Id)
            End Try
        End Sub

        <Fact>
        Public Sub AMenuWhoseLanguageListEndsWithASemicolonStillLoads()
            HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/site/Home/home.ashx", ""), New HttpResponse(New StringWriter()))
            Dim menuAlias As String = "mnu" & Guid.NewGuid().ToString("N").Substring(0, 8)
            ' "en;" splits into "en" and an empty entry
            Dim menu As New Menu With {.MenuAlias = menuAlias, .Readers = "", .Editors = "", .Languages = "en;"}
            menu.Id = DrataVia.Menu.Management.MenuConfig.Add(menu)
            Dim item As New MenuItem With {.ParentMenu = menu, .Hierarchy = "001", .Name = "News", .Url = "/site/Home/news.ashx", .Readers = ""}
            Try
                item.Id = DrataVia.Menu.Management.MenuItem.Add(item)

                ' a reader in another culture falls back to the default culture and still sees the item
                Dim items = DrataVia.Menu.Render.ObjectList.GetMenuObjects(menuAlias, "pt-BR")
                ' The match is by Url, because Url is the only value set on the stored item that
                ' the result is checked against.
                Assert.Contains(items, Function(i) i.Url = "/site/Home/news.ashx")
            Finally
                DrataVia.Menu.Management.MenuItem.Delete(item.Id)
                DrataVia.Menu.Management.MenuConfig.Delete(menu.Id)
            End Try
        End Sub

    End Class

End Namespace
