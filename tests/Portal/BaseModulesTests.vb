' Exercises the base modules' management code directly against the database, with no page
' rendered: each test saves news sections, news items, polls or galleries and reads them back
' through the load, list and filter calls. Names get a GUID suffix and polls and galleries a
' random area, so rows left by earlier runs do not enter the tests' Single and Equal checks; only
' the deletion test removes what it creates. The management code runs inside a fake HttpContext
' for an anonymous request, which the constructor installs before each test and Dispose clears
' afterwards. The shared constructor runs first and supplies the application paths that context
' needs.
Imports System.IO
Imports System.Web
Imports Xunit
Imports Management = DrataVia.ValdaRex.BaseModules.Management
Imports ValueObjects = DrataVia.ValdaRex.BaseModules.ValueObjects

Namespace Portal

    ''' <summary>
    ''' The base modules' management (DrataVia.ValdaRex.BaseModules.Management) on their tables (db/45_basemodules.sql): news sections and
    ''' news items of the news centre, polls and galleries.
    ''' </summary>
    Public Class BaseModulesTests
        Implements IDisposable

        ''' <summary>
        ''' Runs once, before the first instance is built. It fills the app-domain's virtual and
        ''' physical application paths so that constructing HttpRequest and HttpContext works with
        ''' no web server hosting the code. The Nothing check leaves paths already set by a host or
        ''' by another test class untouched.
        ''' </summary>
        Shared Sub New()
            If AppDomain.CurrentDomain.GetData(".appVPath") Is Nothing Then
                AppDomain.CurrentDomain.SetData(".appVPath", "/")
                AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
            End If
        End Sub

        Public Sub New()
            ' xUnit builds a new instance for each test, so every test gets a fresh context. The
            ' request carries no query string and no signed-in user, which makes it the anonymous
            ' request that the reader checks in ItemReadersComeBeforeSectionReaders depend on.
            HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/site/Home/home.ashx", ""), New HttpResponse(New StringWriter()))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Clears the shared static context so that it does not carry over into later tests.
            HttpContext.Current = Nothing
        End Sub

        ''' <summary>
        ''' The suffix is the first 8 hex digits of a new GUID, so Sport becomes something like
        ''' "Sport 3f2a9c1b" and differs on every run. Callers then read the section's Id, relying
        ''' on Save to fill it in once it has returned a positive value.
        ''' </summary>
        Private Shared Function NewEditoria(name As String) As ValueObjects.Editoria
            Dim editoria As New ValueObjects.Editoria With {.Nome = name & " " & Guid.NewGuid().ToString("N").Substring(0, 8)}
            Assert.True(Management.Editoria.Save(editoria) > 0)
            Return editoria
        End Function

        ''' <summary>
        ''' Builds an item that takes effect at once: it has no Inicio and no Final, its creation
        ''' time is Now and its creator is user 1. Its content wraps the title in a paragraph.
        ''' Passing no sections is allowed and gives an item with an empty section list.
        ''' </summary>
        Private Shared Function NewNoticia(title As String, ParamArray editorias As ValueObjects.Editoria()) As ValueObjects.Noticia
            Dim noticia As New ValueObjects.Noticia With {.Titulo = title, .Conteudo = "<p>" & title & "</p>", .Criacao = Now, .Criador = 1}
            For Each e As ValueObjects.Editoria In editorias
                noticia.Editorias.Add(e)
            Next
            Assert.True(Management.Noticia.Save(noticia) > 0)
            Return noticia
        End Function

        <Fact>
        Public Sub EditoriaAndNoticiaAreSavedAndListedBack()
            Dim sport As ValueObjects.Editoria = NewEditoria("Sport")
            Dim noticia As ValueObjects.Noticia = NewNoticia("Final tonight", sport)
            ' the same title in another section, which the section filter leaves out
            NewNoticia("Final tonight", NewEditoria("Music"))

            ' List returns every section, including those from earlier runs, so the check looks
            ' for this one by Id and name instead of asserting a single result.
            Assert.Contains(Management.Editoria.List(), Function(e) e.Id = sport.Id AndAlso e.Nome = sport.Nome)

            Dim loaded As ValueObjects.Noticia = Management.Noticia.Load(noticia.Id)
            Assert.Equal("Final tonight", loaded.Titulo)
            ' Load brings the item back together with its sections.
            Assert.Equal(sport.Id, Assert.Single(loaded.Editorias).Id)

            Dim total As Integer = 0
            ' total is passed by reference and receives the number of matches; the call asks for
            ' page 1 with 10 rows per page and title text "Final tonight". Items with that title
            ' also exist from earlier runs and in the Music section. The list of section ids
            ' restricts the result to this run's unique Sport section, which is why exactly one
            ' item and a total of 1 come back.
            Dim listed As IEnumerable(Of ValueObjects.NoticiaList) = Management.Noticia.ListAdm(total, 1, 10, "Final tonight", Nothing, Nothing, New ArrayList From {sport.Id})
            Dim item As ValueObjects.NoticiaList = Assert.Single(listed)
            Assert.Equal(1, total)
            Assert.Equal(noticia.Id, item.Id)
            ' In this admin list Editorias is a collection of section objects, whereas in the
            ' portal view model it is a delimited string (see
            ' PortalListShowsOnlyPublishedItemsOfTheSection).
            Assert.Equal(sport.Nome, Assert.Single(item.Editorias).Nome)
        End Sub

        <Fact>
        Public Sub DeletedNoticiaAndEditoriaAreGone()
            Dim politics As ValueObjects.Editoria = NewEditoria("Politics")
            Dim noticia As ValueObjects.Noticia = NewNoticia("Vote count", politics)

            ' The item is removed before its section, so the section being deleted no longer has
            ' an item that names it. Load returns Nothing for an id that is gone.
            Assert.True(Management.Noticia.Delete(noticia.Id))
            Assert.Null(Management.Noticia.Load(noticia.Id))
            Assert.True(Management.Editoria.Delete(politics.Id))
            Assert.DoesNotContain(Management.Editoria.List(), Function(e) e.Id = politics.Id)
        End Sub

        <Fact>
        Public Sub PortalListShowsOnlyPublishedItemsOfTheSection()
            Dim local As ValueObjects.Editoria = NewEditoria("Local")
            Dim world As ValueObjects.Editoria = NewEditoria("World")
            Dim current As ValueObjects.Noticia = NewNoticia("Fair opens", local)
            ' Final was yesterday, so this item has ended; the next item's Inicio is tomorrow, so
            ' it has not begun. Both are in the Local section, and neither may appear in the
            ' portal list.
            Dim ended As New ValueObjects.Noticia With {.Titulo = "Fair closed", .Conteudo = "x", .Criacao = Now, .Final = Now.AddDays(-1)}
            ended.Editorias.Add(local)
            Management.Noticia.Save(ended)
            Dim coming As New ValueObjects.Noticia With {.Titulo = "Fair next year", .Conteudo = "x", .Criacao = Now, .Inicio = Now.AddDays(1)}
            coming.Editorias.Add(local)
            Management.Noticia.Save(coming)
            NewNoticia("Summit", world)

            ' The named argument leaves every other filter at its default. Single proves that the
            ' ended item, the coming item and the World item are all left out.
            Dim listed As ValueObjects.NoticiaViewModel = Assert.Single(Management.Noticia.ListNonPaged(Editorias:=New ArrayList From {local.Id}))
            Assert.Equal(current.Id, listed.Id)
            ' Sections come back as ids wrapped in commas, so section 42 gives ",42,".
            Assert.Equal(String.Format(",{0},", local.Id), listed.Editorias)
            ' An item saved without a start date reports Date.MinValue.
            Assert.Equal(Date.MinValue, listed.Inicio)
        End Sub

        <Fact>
        Public Sub PortalListWithATagShowsOnlyTheTaggedItems()
            Dim market As ValueObjects.Editoria = NewEditoria("Market")
            Dim tagged As ValueObjects.Noticia = NewNoticia("Market day", market)
            NewNoticia("Road works", market)
            Dim tag As String = "fair" & Guid.NewGuid().ToString("N").Substring(0, 8)
            ' The tag links a name to an item: Identifier holds the item id as text and Qualifier
            ' holds the news module's GUID. The tag filter therefore matches this one item of this
            ' module.
            DrataVia.ValdaRex.Management.Tags.Create(New DrataVia.ValdaRex.ValueObjects.Tags With {.Name = tag, .Identifier = CStr(tagged.Id), .Qualifier = Management.Noticia.GetModuleGUID(), .ViewURL = "", .Readers = ""})

            Dim ids As Integer() = Management.Noticia.ListNonPaged(Editorias:=New ArrayList From {market.Id}, TagFilter:=tag).Select(Function(n) n.Id).ToArray()
            Assert.Equal({tagged.Id}, ids)
        End Sub

        <Fact>
        Public Sub PortalListFromAStartDateLeavesOutOlderItems()
            Dim archive As ValueObjects.Editoria = NewEditoria("Archive")
            Dim recent As ValueObjects.Noticia = NewNoticia("This week", archive)
            Dim old As ValueObjects.Noticia = NewNoticia("Last month", archive)
            ' The same object is saved again with Criacao moved back 30 days, so this Save updates
            ' the existing row. With a start date of 7 days ago, only the item created now passes.
            old.Criacao = Now.AddDays(-30)
            Management.Noticia.Save(old)

            Dim ids As Integer() = Management.Noticia.ListNonPaged(Editorias:=New ArrayList From {archive.Id}, StartDate:=Today.AddDays(-7)).Select(Function(n) n.Id).ToArray()
            Assert.Equal({recent.Id}, ids)
        End Sub

        <Fact>
        Public Sub PortalListWithTheHighlightOrBannerFilterAtTwoShowsTheItemsWithout()
            Dim board As ValueObjects.Editoria = NewEditoria("Board")
            Dim plain As ValueObjects.Noticia = NewNoticia("Minutes", board)
            ' This one item is both highlighted and has a banner, so it serves both filters below.
            ' Each filter at 2 must leave only the plain item.
            Dim marked As New ValueObjects.Noticia With {.Titulo = "Election", .Conteudo = "x", .Criacao = Now, .Destaque = True, .ImgBanner = "vote.png"}
            marked.Editorias.Add(board)
            Management.Noticia.Save(marked)

            ' 2: only the items not highlighted; only the items without a banner
            Assert.Equal({plain.Id}, Management.Noticia.ListNonPaged(Destaques:=2, Editorias:=New ArrayList From {board.Id}).Select(Function(n) n.Id).ToArray())
            Assert.Equal({plain.Id}, Management.Noticia.ListNonPaged(Banners:=2, Editorias:=New ArrayList From {board.Id}).Select(Function(n) n.Id).ToArray())
        End Sub

        <Fact>
        Public Sub ItemReadersComeBeforeSectionReaders()
            ' -2 is every registered user, -6 every anonymous visitor; this request is anonymous.
            Dim members As ValueObjects.Editoria = NewEditoria("Members")
            ' The readers are set on a section that already exists, and Save is called again to
            ' update it.
            members.Readers = "-2"
            Management.Editoria.Save(members)
            ' This item has no readers of its own, so the section's registered-users rule applies
            ' and the anonymous request cannot see it. The next item's own "-6" overrides the
            ' section and makes it visible.
            Dim forMembers As ValueObjects.Noticia = NewNoticia("Members meeting", members)
            Dim forAll As New ValueObjects.Noticia With {.Titulo = "Open day", .Conteudo = "x", .Criacao = Now, .Readers = "-6"}
            forAll.Editorias.Add(members)
            Management.Noticia.Save(forAll)

            Dim ids As Integer() = Management.Noticia.ListNonPaged(Editorias:=New ArrayList From {members.Id}).Select(Function(n) n.Id).ToArray()
            Assert.Equal({forAll.Id}, ids)
        End Sub

        <Fact>
        Public Sub PollWithAnswersIsListedForItsArea()
            ' Next excludes its upper bound, so area lies between 1000 and 99999. A random area
            ' keeps earlier runs' polls out of the Single check.
            Dim area As Integer = New Random().Next(1000, 100000)
            Dim poll As New DrataVia.ValdaRex.BaseModules.ValueObjects.Poll With {.AreaId = area, .Question = "Lunch at noon?", .Published = True}
            ' Each answer points back to its poll before Create stores the poll with its answers.
            poll.Answers = New List(Of ValueObjects.PollAnswer) From {
                New ValueObjects.PollAnswer With {.Answer = "Yes", .Poll = poll},
                New ValueObjects.PollAnswer With {.Answer = "No", .Poll = poll}}
            Assert.True(Management.Poll.Create(poll) > 0)

            Dim listed As ValueObjects.Poll = Assert.Single(Management.Poll.List(area))
            Assert.Equal("Lunch at noon?", listed.Question)
            ' GetInfo is the call that loads the poll's answers, both of them.
            Assert.Equal(2, Management.Poll.GetInfo(poll.Id).Answers.Count)
            Assert.Empty(Management.Poll.List(area + 1))
        End Sub

        <Fact>
        Public Sub GalleryItemsAreListedInOrder()
            ' A random area, as in the poll test, so that Gallery.List returns only this gallery.
            Dim area As Integer = New Random().Next(1000, 100000)
            Dim gallery As New ValueObjects.Gallery With {.AreaId = area, .Description = "Party", .Path = "party"}
            Management.Gallery.Create(gallery)
            ' The items are created out of order, second before first, so the list below shows
            ' they come back sorted by Order and not by insertion.
            Management.GalleryItem.Create(New ValueObjects.GalleryItem With {.Gallery = gallery, .Title = "second", .FileName = "b.jpg", .Order = 2})
            Management.GalleryItem.Create(New ValueObjects.GalleryItem With {.Gallery = gallery, .Title = "first", .FileName = "a.png", .Order = 1})

            Assert.Equal("Party", Assert.Single(Management.Gallery.List(area)).Description)
            Assert.Equal({"first", "second"}, Management.GalleryItem.List(gallery.Id).Select(Function(i) i.Title).ToArray())
            ' The file pattern "*.JPG" matches b.jpg but not a.png, so the match ignores the case
            ' of the extension.
            Assert.Equal({"second"}, Management.GalleryItem.List(gallery.Id, "*.JPG").Select(Function(i) i.Title).ToArray())
        End Sub

    End Class

End Namespace
