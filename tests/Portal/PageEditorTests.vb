Imports System.Text.RegularExpressions
Imports Xunit
Imports ModuleValues = DrataVia.ValdaRex.BaseModules.ValueObjects

Namespace Portal

    ''' <summary>
    ''' The page editor (DrataVia.ValdaRex.Controls' Manager and Repository on the page's template, DrataVia.ValdaRex.PortalCore's Page), as the page's editor uses
    ''' it through the markup, behind the licence of the administration and the modules it inserts.
    ''' </summary>
    Public Class PageEditorTests
        Inherits UsersTest

        Private Const HtmlView As String = "B05473C3-6DE0-4d81-9E81-F4E90E947E26"
        Private Const LoginModule As String = "BE635139-7383-4ba1-AF27-1FC018543B4A"

        <Fact>
        Public Sub AnHtmlViewInsertedAndPublishedInTheEditorShowsItsHtmlToAVisitor()
            Licensed(Features.Administration, HtmlView)
            Dim page As New EditedPage("edited")
            ' one tool bar, the page banner's, which the editor fills
            Assert.Single(Regex.Matches(page.Editor.Html, "name=""[^""]*\$lstmodules"""))
            Dim content As Integer = page.Insert("htmlview", "Opening hours")
            DrataVia.ValdaRex.BaseModules.Management.HTMLView.Create(New ModuleValues.HtmlView With {.ContentId = content, .Content = "<p class=""hours"">Open 9 to 5</p>"})
            AdminScreensTests.SyncCache()
            ' the editor shows the module with its content in the zone chosen
            Assert.Matches("(?s)id=""DZMain"".*id=""LOADER_" & content & """.*<p class=""hours"">Open 9 to 5</p>", page.OpenEditor().Html)

            EditedPage.WithPageExport(page.Editor,
                Sub()
                    page.Publish()
                    Assert.Contains("<p class=""hours"">Open 9 to 5</p>", page.Visit().Html)
                End Sub)
            ' and the publication ended: the page list shows when it was published
            Dim b As Browser = page.Editor.Open("WFAdmin/Pages/Pages.aspx").Change("ddlPortal", page.Info.Area.Portal.Id.ToString()).Change("ddlArea", page.Info.Area.Id.ToString())
            Assert.Contains("<td>" & Today.ToString("d", New Globalization.CultureInfo("en-US")) & " ", Assert.Single(AdminScreensTests.Rows(b)))
        End Sub

        <Fact>
        Public Sub APageHoldingTheLoginModulePublishes()
            Licensed(Features.Administration, LoginModule)
            Dim page As New EditedPage("signin")
            page.Insert("Login")
            EditedPage.WithPageExport(page.Editor,
                Sub()
                    ' Publish checks none of the module's fields (a browser's Publish stopped at its "Required")
                    Assert.DoesNotContain("Required", page.Publish())
                    ' the module's own OK does, on the published page
                    Assert.Contains("Required", page.Visit().Click("btnok").Text)
                End Sub)
        End Sub

    End Class

End Namespace
