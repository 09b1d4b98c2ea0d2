Imports System.IO
Imports Xunit

Namespace Portal

    ''' <summary>
    ''' The Studio (the administration) of the installed site, through its pages' markup: the setup's menu of the
    ''' administration (alias admin, emptycontent.sql), whose items admit their readers, the site's administrators, to
    ''' each administration page (030 User.HasAdminAccess, User.CheckAdminItemAccess), and which the admin master's
    ''' navigation lists (059's menu control).
    ''' </summary>
    Public Class StudioTests
        Inherits UsersTest

        ''' <summary>The administration's feature (the admin master's) and those that the menu's pages ask (IsFeatureLicensed).</summary>
        Private Shared ReadOnly Features As String() = {"94FE5D41-99B9-44b1-B4C0-3EFE7205913B", "B2A67DE3-DC04-42b3-8401-FA3E0B9659A9",
            "F78CAF5A-2369-4a20-9E4A-F5B749B2EDFF", "48B88648-9379-4986-BFBC-313AE5334C12", "1812EFD9-98E8-4059-AFBD-47F3752C25C7",
            "ED8E462C-FACD-47b0-A6E6-6B082281F43C", "3E74D746-C5AA-4D97-B7F3-CECD67340A39", "47218778-4694-41b7-A98D-C66B87B13574"}

        ''' <summary>
        ''' The pages of the admin menu as the program's menus (049) read it, those that stand in web/ (the menu's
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
            Using Licence.Grant(Features)
                Dim b As Browser = AdminScreensTests.NewAdmin()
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
            End Using
        End Sub

        <Fact>
        Public Sub AUserNotInTheAdministratorsRoleIsTurnedAwayFromEachPage()
            Dim login As String = NewLogin("usr")
            CreateUser(login, "Secret#123")
            Using Licence.Grant(Features)
                Dim b As New Browser(login)
                For Each page In AdminPages()
                    Assert.Equal("/AccessDenied.htm", b.Open(page.TrimStart("/"c)).Answer.Location)
                Next
            End Using
        End Sub

    End Class

End Namespace
