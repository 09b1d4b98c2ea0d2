' Publishes two contents into a fresh content area of page 1, one current and one whose end date
' has passed, then renders that area's repository control in browse mode and checks that only the
' current content shows once the page rendering fills its placeholders. Each test sets a fake
' HttpContext for the request path, and Dispose clears it. Publish creates a content and its
' published entry, and the finally block deletes both.
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports Xunit
Imports Management = DrataVia.ValdaRex.Management
Imports ValueObjects = DrataVia.ValdaRex.ValueObjects

Namespace Portal

    ''' <summary>
    ''' A page's content area (DrataVia.ValdaRex.Controls' Content.Repository) shows its published contents, and the page's
    ''' final rendering (DrataVia.ValdaRex.PortalCore's Render.RenderPage) fills their placeholders.
    ''' </summary>
    Public Class RepositoryTests
        Implements IDisposable

        ''' <summary>
        ''' Sets the application's virtual and physical paths once per AppDomain, so HttpContext and
        ''' HttpRequest can be built outside a web host.
        ''' </summary>
        Shared Sub New()
            If AppDomain.CurrentDomain.GetData(".appVPath") Is Nothing Then
                AppDomain.CurrentDomain.SetData(".appVPath", "/")
                AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            HttpContext.Current = Nothing
        End Sub

        Private Shared Function Publish(area As String, html As String, Optional endDate As Date? = Nothing) As ValueObjects.PublishedContent
            Dim info As New ValueObjects.Content With {.PageId = 1, .Published = True}
            Management.Content.Create(info)
            Dim item As New ValueObjects.PublishedContent With {.ContentId = info.Id, .PageId = 1, .ContentArea = area, .Content = html, .Readers = "", .ContentIndex = "", .EndDate = endDate}
            Management.Content.Published.Create(item)
            Return item
        End Function

        <Fact>
        Public Sub PublishedContentIsShownWithItsPlaceholdersFilled()
            HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/site/Home/home.ashx", ""), New HttpResponse(New StringWriter()))
            Management.Settings.Request.CurrentPage = Management.PortalPage.GetInfo(1)
            ' A random area name keeps other runs' contents out of the area; the repository's ID
            ' is the name without its "DZ" prefix.
            Dim area As String = "DZ" & Guid.NewGuid().ToString("N").Substring(0, 8)
            Dim shown = Publish(area, "<p>Page %%IDPAGINA%% of %%PORTAL%%site</p>")
            ' Its end date was yesterday, so it must not show.
            Dim ended = Publish(area, "<p>ended</p>", Now.AddDays(-1))
            Try
                Dim repository As New DrataVia.ValdaRex.Controls.Content.Repository With {.ID = area.Substring(2)}
                repository.LoadBrowseMode()
                Dim html As New StringWriter()
                repository.RenderControl(New HtmlTextWriter(html))
                ' %%IDPAGINA%% becomes 1 and %%PORTAL%% becomes "/", which turns "%%PORTAL%%site"
                ' into "/site".
                Assert.Equal("<p>Page 1 of /site</p>", DrataVia.ValdaRex.PortalCore.Render.RenderPage(html.ToString()))
            Finally
                ' Each published entry is deleted before its content.
                For Each item In {shown, ended}
                    Management.Content.Published.Delete(item)
                    Management.Content.Delete(item.ContentId)
                Next
            End Try
        End Sub

    End Class

End Namespace
