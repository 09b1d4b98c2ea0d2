Imports System.IO
Imports Xunit

Namespace Portal

    ''' <summary>
    ''' The Studio (the administration) of the installed site, through its pages' markup: the setup's menu of the
    ''' administration (alias admin, emptycontent.sql), whose items admit their readers, the site's administrators, to
    ''' each administration page (DrataVia.ValdaRex.PortalCore's User.HasAdminAccess, User.CheckAdminItemAccess), and which the admin master's
    ''' navigation lists (DrataVia.ServerControls' menu control).
    ''' </summary>
    Public Class StudioTests
        Inherits UsersTest

        ''' <summary>The administration and the features that the menu's pages ask (IsFeatureLicensed), by the test's own call.</summary>
        Public Sub New()
            Licensed(Features.Administration, Features.PortalAdministration, Features.SubPortals, Features.News, Features.Processes,
                     Features.FormsDesigner, Features.MobileForms, Features.RssFeeds)
        End Sub

        ''' <summary>
        ''' The pages of the admin menu as the program's menus (DrataVia.Menu) read it, those that stand in web/ (the menu's
        ''' Prioridades.aspx, which PrioridadeEdit's check names, stands nowhere).
        ''' </summary>
        Private Shared Function AdminPages() As String()
            NewRequest()
            Return DrataVia.Menu.Management.MenuConfig.GetInfobyAlias("admin").Items.Select(Function(i) i.Url).
                Where(Function(url) Not String.IsNullOrEmpty(url) AndAlso File.Exists(Path.Combine(SiteHost.WebFolder, url.TrimStart("/"c)))).ToArray()
        End Function

        <Fact>
        Public Sub AnAdministratorOpensEachPageOfTheAdminMenuWhichTheStudiosNavigationLists()
            Dim pages As String() = AdminPages()
            Assert.Contains("/WFAdmin/Management/Configuration.aspx", pages)
            Dim b As New Browser(NewAdministrator("adm"))
            For Each page In pages
                b.Open(page.TrimStart("/"c))
                Assert.True(b.Answer.Location Is Nothing, page & " sent the administrator to " & b.Answer.Location)
            Next
            ' the admin master's navigation links each page of the menu
            Dim html As String = b.Open("WFAdmin/Registration/Users.aspx").Html
            Dim navigation As String = html.Substring(html.IndexOf("divNavigation"), html.IndexOf("portalbuttonlabel") - html.IndexOf("divNavigation"))
            For Each page In pages
                Assert.Contains("<a href=""" & page & """", navigation)
            Next
        End Sub

        ''' <summary>
        ''' A pattern validator with no expression fails every filled value in the browser (its script's pattern then matches
        ''' an empty value only): each one that the site's markup shows carries its expression.
        ''' </summary>
        <Fact>
        Public Sub EachPatternValidatorOfTheSitesMarkupCarriesItsExpression()
            Dim missing As New List(Of String)
            For Each page In Directory.GetFiles(SiteHost.WebFolder, "*", SearchOption.AllDirectories).
                    Where(Function(f) {".aspx", ".ascx", ".master"}.Contains(Path.GetExtension(f).ToLower()))
                For Each tag As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(File.ReadAllText(page), "<asp:RegularExpressionValidator\b[^>]*>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                    If Not System.Text.RegularExpressions.Regex.IsMatch(tag.Value, "\b(ValidationExpression=""[^""]+""|Visible=""false"")", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                        missing.Add(page.Substring(SiteHost.WebFolder.Length) & ": " & tag.Value)
                    End If
                Next
            Next
            Assert.Empty(missing)
        End Sub

        <Fact>
        Public Sub AUserNotInTheAdministratorsRoleIsTurnedAwayFromEachPage()
            Dim login As String = NewLogin("usr")
            CreateUser(login, "Secret#123")
            Dim b As New Browser(login)
            For Each page In AdminPages()
                Assert.Equal("/AccessDenied.htm", b.Open(page.TrimStart("/"c)).Answer.Location)
            Next
        End Sub

    End Class

End Namespace
