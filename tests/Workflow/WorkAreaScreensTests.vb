' Drives the workflow portal modules' configuration pages through the site, as a browser would.
' Each test opens a page for a random content id, changes fields, posts, clears the cache, and
' reads the saved settings back through the services. Postbacks that the pages' script would make
' are rebuilt by finding the controls' client names in the returned HTML with regular expressions.
' NewProcess supplies a process whose start is linked to one step, for the pages that list
' processes.
Imports System.Text.RegularExpressions
Imports DrataVia.Library
Imports DrataVia.WFWorkflow.Objects
Imports Services = DrataVia.WFWorkflow.Services
Imports Xunit
Imports WFO = DrataVia.WFWorkflow.Objects

Namespace Workflow

    ''' <summary>
    ''' The workflow portal modules' configuration pages through the site's markup, at the paths the modules' ConfigPage
    ''' resolves (WFContent/Modules/WFWorkflow/): each keeps the settings of its module's content. (The modules
    ''' themselves ask the licence on their first load, so their screens stop at the refusal.)
    ''' </summary>
    Public Class WorkAreaScreensTests
        Inherits UsersTest

        ''' <summary>A content of a module, as the portal numbers it.</summary>
        Private Shared Function NewContent() As Integer
            ' A content id in the range 100000 to 899999; it is not checked against existing
            ' contents.
            Return New Random().Next(100000, 900000)
        End Function

        Private Shared Function Configure(page As String, contentId As Integer, Optional login As String = Nothing) As Browser
            ' The content id travels encrypted by EncNumber in the ID query parameter.
            Return New Browser(login).Open("WFContent/Modules/WFWorkflow/" & page, "ID=" & Encryption.EncNumber(contentId))
        End Function

        ''' <summary>An active process "Início" -> "Pedido" of area 1, which the signed-in user made (and may start).</summary>
        Private Shared Function NewProcess() As WFO.Processo
            ' The process has an alias and a random name suffix, and it is active in area 1, the
            ' area the process-list test picks.
            Dim proc As New WFO.Processo With {.Nome = "Portal " & Guid.NewGuid().ToString("N").Substring(0, 6), .AreaId = 1, .Ativo = True, .Alias = "portal"}
            Services.Processo.Create(proc)
            Dim nodes = {New Node With {.ProcessId = proc.Id, .ModuleGuid = Constantes.ClassIds.Inicio, .Title = "Início"},
                         New Node With {.ProcessId = proc.Id, .ModuleGuid = Constantes.ClassIds.Etapa, .Title = "Pedido"}}
            For Each n In nodes
                n.Ports = {New NodePort With {.IsInputPort = True, .Title = "in"}, New NodePort With {.IsInputPort = False, .Title = "out"}}
                Services.Processo.Configuration.Node.Create(n)
            Next
            Services.Processo.Configuration.NodeLink.Create(New NodeLink With {.OriginPortId = nodes(0).Ports.First(Function(p) Not p.IsInputPort).Id,
                                                                               .DestinationPortId = nodes(1).Ports.First(Function(p) p.IsInputPort).Id})
            ' Returns the process as GetInfo reads it back from the services, not the object
            ' handed to Create.
            Return Services.Processo.GetInfo(proc.Id)
        End Function

        <Fact>
        Public Sub StartProcessListKeepsItsAreaAndTheProcessesChosen()
            SignInNewUser("wap")
            Dim proc As WFO.Processo = NewProcess()
            Dim contentId As Integer = NewContent()
            Dim b = Configure("processos.aspx", contentId)

            ' The portal of area 1 is selected first, then area 1 itself, in the order the page
            ' offers them.
            b.Change("ddlPortal", DrataVia.ValdaRex.Management.Area.GetInfo(1).Portal.Id.ToString()).Change("ddlArea", "1")
            ' the process moves from the area's processes to the chosen ones
            b.Set("selProcessos_LEFTLST", proc.Id.ToString())
            ' The ToRight move is a __doPostBack on the left list. Its client name, captured up to
            ' selProcessos_LEFTLST, is replayed as the event target with the argument ToRight.
            Dim toRight = Regex.Match(b.Html, "__doPostBack\('([^']*selProcessos_LEFTLST)','ToRight'\)")
            b.PostBack(toRight.Groups(1).Value, "ToRight")
            b.Set("chkdetails", "on").Click("btnok")

            ' Clearing the cache makes the GetInfo calls below read what the page stored.
            CacheManagement.ClearAllCache()
            Dim saved = Services.Configuration.AreaDeTrabalho.ItemOpenConfig.GetInfo(contentId)
            Assert.Equal(1, saved.AreaId)
            ' Processos holds the chosen process ids as text; with one process chosen, it equals
            ' that process's id.
            Assert.Equal(proc.Id.ToString(), saved.Processos)
            Assert.True(saved.MostrarDescricao)
        End Sub

        <Fact>
        Public Sub WorkAreaKeepsItsPanelsPageSizeAndFieldTitles()
            Dim contentId As Integer = NewContent()
            Dim b = Configure("WFAreaTrabalho.aspx", contentId)

            ' the first field of the list, renamed
            Dim field As String = b.Field("identificador")
            ' The page size of 25 is expected back as TamanhodaPagina, and the unchecked
            ' chkShowOutlook as MostrarObservadores = False.
            b.Set("txtTitulo", "Pedido").Set("txtTamPagina", "25").Uncheck("chkShowOutlook").Click("btnok")

            CacheManagement.ClearAllCache()
            Dim saved = Services.Configuration.AreaDeTrabalho.GetInfo(contentId)
            Assert.Equal(25, saved.TamanhodaPagina)
            Assert.False(saved.MostrarObservadores)
            Assert.Equal("Pedido", saved.Campos.Single(Function(c) c.Identificador = field).TituloCampo)
        End Sub

        <Fact>
        Public Sub WorkAreaSavedWithoutOpeningTheGroupingTabKeepsItsGroupField()
            Dim contentId As Integer = NewContent()
            ' AgruparCampo is stored directly through the services; the page is then saved without
            ' its grouping tab being touched.
            Dim settings = Services.Configuration.AreaDeTrabalho.GetInfo(contentId)
            settings.AgruparCampo = "NomeEtapa"
            Services.Configuration.AreaDeTrabalho.SaveInfo(settings)

            Configure("WFAreaTrabalho.aspx", contentId).Click("btnok")

            CacheManagement.ClearAllCache()
            Assert.Equal("NomeEtapa", Services.Configuration.AreaDeTrabalho.GetInfo(contentId).AgruparCampo)
        End Sub

        <Fact>
        Public Sub WorkAreaFieldDroppedBelowTheLastRowGoesLast()
            Dim contentId As Integer = NewContent()
            Dim b = Configure("WFAreaTrabalho.aspx", contentId)
            Dim first As String = b.Field("identificador")
            ' The grid's client name is taken from its RadGridDrop call, where the quote may
            ' appear HTML-encoded as &#39;.
            Dim grid As String = Regex.Match(b.Html, "RadGridDrop\(event,(?:'|&#39;)([^'&]*grdCampos)").Groups(1).Value
            ' The highest data-i index found on the page is taken as the last row.
            Dim last As Integer = Regex.Matches(b.Html, "data-i=""(\d+)""").Cast(Of Match)().Max(Function(m) CInt(m.Groups(1).Value))

            ' The argument RowDrop$0$<last>$Below drops row 0 below the last row; after saving,
            ' the first field must have the highest Ordem.
            b.PostBack(grid, "RowDrop$0$" & last & "$Below").Click("btnok")

            CacheManagement.ClearAllCache()
            Assert.Equal(first, Services.Configuration.AreaDeTrabalho.GetInfo(contentId).Campos.OrderBy(Function(c) c.Ordem).Last().Identificador)
        End Sub

        <Fact>
        Public Sub AnalyticsKeepsItsPanelsAndWhatItListsFirst()
            Dim contentId As Integer = NewContent()
            Dim b = Configure("WFAnalytics.aspx", contentId)

            ' lstCarregamento 2 is expected back as AcaoInicial 2, and txtpagesize 30 as
            ' TamanhodaPagina 30.
            b.Set("chkShowGroups", "on").Set("lstCarregamento", "2").Set("txtpagesize", "30").Click("btnok")

            CacheManagement.ClearAllCache()
            Dim saved = Services.Configuration.Analytics.GetInfo(contentId)
            Assert.True(saved.MostraGrupos)
            Assert.Equal(2, CInt(saved.AcaoInicial))
            Assert.Equal(30, saved.TamanhodaPagina)
        End Sub

        <Fact>
        Public Sub FavouriteProcessesAreKeptInTheUsersProfile()
            SignInNewUser("waf")
            Dim login As String = DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser.Login
            Dim proc As WFO.Processo = NewProcess()
            ' The page is opened with content id 0 and the signed-in user's login, and it is
            ' reopened below with the same login.
            Dim b = Configure("ProcessosFavoritos.aspx", 0, login)

            ' Finds the row whose hidden hdfID input holds the process id; that input's name
            ' prefix is also the prefix of the row's chkFavorito checkbox.
            Dim row = Regex.Match(b.Html, "name=""([^""]*)hdfID"" [^>]*value=""" & proc.Id & """")
            b.Set(row.Groups(1).Value & "chkFavorito", "on").Click("btnsalvar")

            Dim again = Configure("ProcessosFavoritos.aspx", 0, login)
            ' A new browser for the same login must show the box checked, read from the stored
            ' favourites.
            Assert.Equal("on", again.Field(row.Groups(1).Value & "chkFavorito"))
        End Sub

    End Class

End Namespace
