' Tests of the tags web service and of tag deletion, run inside a hand-built HttpContext whose
' user is an administrator. SiteWorkerRequest supplies that context. The application sits at "/"
' in the test's base folder, and virtual paths map beneath it.
Imports System.IO
Imports System.Web
Imports Xunit
Imports Management = DrataVia.ValdaRex.Management
Imports UI = DrataVia.ValdaRex.UI

Namespace Portal

    ''' <summary>
    ''' The portal's administration services (DrataVia.ValdaRex.UI) that no screen's markup carries: the tags web service
    ''' (WFTags.asmx) that the tag box asks for suggestions. The screens themselves are tried through the site
    ''' (AdminScreensTests).
    ''' </summary>
    Public Class AdminJobsTests
        Inherits UsersTest

        <Fact>
        Public Sub WFTagsSuggestsSavedTagsFromThreeLetters()
            ' Code under test reads HttpContext.Current, so it is set before any tag is made or
            ' asked for.
            HttpContext.Current = New HttpContext(New SiteWorkerRequest("WFAdmin/page.aspx", ""))
            HttpContext.Current.User = New System.Security.Principal.GenericPrincipal(New System.Security.Principal.GenericIdentity("admin"), New String() {})
            Dim tag As String = NewLogin("tag")
            Management.Tags.Create(New DrataVia.ValdaRex.ValueObjects.Tags With {.Name = tag, .Identifier = "1", .Qualifier = "PAGE", .ViewURL = "", .Readers = ""})
            Dim service As New UI.WFTags1()
            ' The first nine characters of the new name find just that tag, with at most ten
            ' results; two letters find none.
            Assert.Equal({tag}, service.GetTags(tag.Substring(0, 9), 10))
            Assert.Empty(service.GetTags("ta", 10))
        End Sub

        <Fact>
        Public Sub DeletingTagsOfABlankIdentifierAndQualifierDeletesNoTag()
            HttpContext.Current = New HttpContext(New SiteWorkerRequest("WFAdmin/page.aspx", ""))
            HttpContext.Current.User = New System.Security.Principal.GenericPrincipal(New System.Security.Principal.GenericIdentity("admin"), New String() {})
            Dim tag As New DrataVia.ValdaRex.ValueObjects.Tags With {.Name = NewLogin("tag"), .Identifier = "1", .Qualifier = "PAGE", .ViewURL = "", .Readers = ""}
            Management.Tags.Create(tag)
            Try
                ' A blank identifier and qualifier must not match the saved tag, which stays
                ' listed exactly once.
                Management.Tags.Delete("", "")
                Assert.Single(Management.Tags.List(tag.Name))
            Finally
                Management.Tags.Delete(tag.Id)
            End Try
        End Sub

    End Class

    ''' <summary>A request as the host hands it: the application at "/" in the test's folder, site paths mapped under it.</summary>
    Friend Class SiteWorkerRequest
        Inherits Hosting.SimpleWorkerRequest

        Public Sub New(page As String, query As String, Optional output As TextWriter = Nothing)
            MyBase.New("/", AppDomain.CurrentDomain.BaseDirectory, page, query, If(output, New StringWriter()))
            ' When no writer is given, the base request writes to a fresh StringWriter, while text
            ' sent through SendResponseFromFile goes to TextWriter.Null.
            Me.output = If(output, TextWriter.Null)
        End Sub

        Private ReadOnly output As TextWriter

        Public Overrides Sub SendResponseFromFile(filename As String, offset As Long, length As Long)
            output.Write(File.ReadAllText(filename).Substring(CInt(offset), CInt(length)))
        End Sub

        Public Overrides Function MapPath(virtualPath As String) As String
            ' The leading slash is trimmed because Path.Combine drops the base folder when its
            ' second part is rooted; "/WFAdmin/page.aspx" maps to WFAdmin\page.aspx under the base
            ' folder.
            Return Path.Combine(GetAppPathTranslated(), virtualPath.TrimStart("/"c))
        End Function
    End Class

End Namespace
