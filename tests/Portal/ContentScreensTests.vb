Imports System.Text.RegularExpressions
Imports System.Web
Imports Xunit
Imports Enc = DrataVia.Library.Encryption
Imports Modules = DrataVia.ValdaRex.BaseModules.Management
Imports ModuleValues = DrataVia.ValdaRex.BaseModules.ValueObjects

Namespace Portal

    ''' <summary>
    ''' The content modules' administration screens (DrataVia.ValdaRex.BaseModules.UI under WFAdmin/Modules), opened and posted back through
    ''' their markup as the site compiles it (tests/Site.vb). Areas are made through their own screen, so that
    ''' the site's pickers know them.
    ''' </summary>
    Public Class ContentScreensTests
        Inherits UsersTest

        ''' <summary>Behind the licence of the features its pages ask, by the test's own call.</summary>
        Public Sub New()
            Licensed(Features.Administration, Features.SubPortals, Features.News, Features.Gallery)
        End Sub

        <Fact>
        Public Sub GalleriesAddsAGalleryThatItListsInTheAreaPicked()
            Dim login As String = Nothing
            Dim b = AdminScreensTests.NewAdmin(login:=login).Open("WFAdmin/Modules/Gallery/Galleries.aspx")
            ' the area as a site with one portal offers it; Add (ShowNewForm) opens the dialog on the area searched
            AdminScreensTests.PickAreaOfTheFirstPortal(b)
            b.Click("btnbuscar")
            Dim name As String = NewLogin("Trip")
            Dim dialog = New Browser(login).Open("WFAdmin/Modules/Gallery/GalleryEdit.aspx", "AREAID=" & b.Field("AreaId"))
            dialog.Set("txtGaleria", name).Set("txtGalleryPath", name.ToLower()).Click("btnNextStepImagem").Click("btnConcluir")
            Assert.Contains("CloseAndRebind();", dialog.Html)

            ' the dialog's close has the list rebind (refreshGrid)
            b.Change("PostBackHidden", "1")
            Assert.Single(AdminScreensTests.Rows(b), Function(r) r.Contains(">" & name & "<"))
        End Sub

        <Fact>
        Public Sub PollListsThePollsOfTheAreaPicked()
            Dim b = AdminScreensTests.NewAdmin()
            Dim area = AdminScreensTests.NewArea(b, AdminScreensTests.NewPortal(b))
            Dim poll As New ModuleValues.Poll With {.AreaId = area.Id, .Question = "Coffee or tea?", .Published = True, .GraphType = 1, .Image = "", .Message = "", .Voted = "", .Answers = New List(Of ModuleValues.PollAnswer)}
            Modules.Poll.Create(poll)
            AdminScreensTests.SyncCache()

            b.Open("WFAdmin/Modules/Poll/Poll.aspx").Change("ddlPortal", area.Portal.Id.ToString()).Set("ddlArea", area.Id.ToString()).Click("btnbuscar")
            Assert.Contains("Coffee or tea?", Assert.Single(AdminScreensTests.Rows(b)))
        End Sub

        <Fact>
        Public Sub NewsAdminListsTheSectionsAndTheNewsOfASection()
            Dim section As New ModuleValues.Editoria With {.Nome = NewLogin("Section"), .Readers = "", .Editors = ""}
            Modules.Editoria.Save(section)
            Dim title As String = NewLogin("Headline")
            Modules.Noticia.Save(New ModuleValues.Noticia With {.Titulo = title, .Subtitulo = "", .OlhoNoticia = "", .Fonte = "", .Conteudo = "Body", .ImgOlho = "", .ImgBanner = "", .Criacao = Now, .Readers = "", .Editorias = New List(Of ModuleValues.Editoria) From {section}})

            AdminScreensTests.SyncCache()
            Dim b = AdminScreensTests.NewAdmin().Open("WFAdmin/Modules/CentralNoticias/Editoria.aspx")
            Assert.Single(AdminScreensTests.Rows(b), Function(r) r.Contains(">" & section.Nome & "<"))

            b.Open("WFAdmin/Modules/CentralNoticias/Noticia.aspx").Set("ddlEditoriasSearch", section.Id.ToString()).Set("txtTitleSearch", title).Click("btnbuscar")
            Assert.Contains(">" & title & "<", Assert.Single(AdminScreensTests.Rows(b)))
        End Sub

        <Fact>
        Public Sub FilesConfigurationListsTheFolderFilesAndItsEditorRetitlesOne()
            NewRequest()
            Dim content As New DrataVia.ValdaRex.ValueObjects.Content With {.PageId = 1, .Published = True}
            DrataVia.ValdaRex.Management.Content.Create(content)
            DrataVia.DataMapper.DBContext.AddItem(New ModuleValues.WFFile With {.ContentId = content.Id, .Title = "Price list", .Filename = "prices.pdf", .Description = "", .Category = "", .Creator = "tester", .CreationDate = Now})

            ' opened as the module's frame on its portal page opens it
            Dim b = AdminScreensTests.NewAdmin().Open("WFContent/Modules/Files/Files.aspx", "ID=" & HttpUtility.UrlEncode(Enc.EncNumber(content.Id)) & "&PAGEID=" & HttpUtility.UrlEncode(Enc.EncNumber(1)))
            ' the files tab lists the folder's files
            Dim tab = Regex.Match(b.Html, "__doPostBack\(&#39;([^&]*configTabs)&#39;,&#39;1&#39;\)")
            b.PostBack(tab.Groups(1).Value, "1")
            Assert.Contains(">Price list</a>", b.Html)
            ' a file's link opens it in the editor, which saves it under its new title
            b.Click("lnkEditFile_0").Set("txttitle", "Price list 2025").Click("btSave")
            Assert.Contains(">Price list 2025</a>", b.Html)
        End Sub

    End Class

End Namespace
