Imports System.Text.RegularExpressions
Imports System.Web
Imports DrataVia.WFWorkflow.Objects
Imports Newtonsoft.Json.Linq
Imports Xunit
Imports Enc = DrataVia.Library.Encryption
Imports RequestAction = DrataVia.ValdaRex.ValueObjects.RequestSettings.RequestAction
Imports Services = DrataVia.WFWorkflow.Services
Imports WFO = DrataVia.WFWorkflow.Objects

Namespace Workflow

    ''' <summary>
    ''' The workflow's portal modules on a page of the site, as a site's editor puts them there (inserted in the page
    ''' editor and published), and as a user of the site then sees them, behind the licence of the workflow runtime and
    ''' of the modules (their ModuleGUIDs), by the test's own call.
    ''' </summary>
    Public Class WorkflowModulesTests
        Inherits UsersTest
        Implements IDisposable

        Private Const WorkArea As String = "17876C8B-9924-4DC0-A6CE-AF28AB250CFE"
        Private Const Pendencies As String = "CD4A0224-5B4C-4567-9E6E-85E0ED415DB1"
        Private Const PendenciesOverTime As String = "9EC13EE0-6B6F-4A97-8921-0B3833C11257"
        Private Const Analytics As String = "31B11AD9-7BCA-411B-BB74-692D85C93D02"
        Private Const Statistics As String = "387D501A-CA69-4165-A8F3-AC443D4F313B"
        Private Const ControlPanel As String = "CE408435-14CB-4aa3-A3C0-BF3C7803D3FD"
        Private Const StartProcessList As String = "AD3C73BA-2701-4352-B2C8-AA8A6F6A97B3"
        Private Const StartProcess As String = "55E7B439-901F-4c1b-B0EB-2D7DC502CC4C"
        Private Const Favourites As String = "028667e9-abfa-40b9-a6c0-60b7afa26aec"
        Private Const ItemControl As String = "3FCA43CF-052A-47B7-A0B6-31C341E6F184"
        Private Const ItemInfoModule As String = "C54FD91E-6D86-488E-B448-F2BEED66537D"

        ''' <summary>
        ''' A new page of the home area with the modules inserted in the page editor (the page's address with ACTION
        ''' DisplayPageEditor) by an administrator of the site, and published with its Publish button, whose hidden frame
        ''' requests the page with the action that publishes it; with page export on (the site's configuration), as the setup
        ''' leaves a new site, until Dispose: a published page is then written as an .aspx that loads its modules (without
        ''' export the zones are parsed by Page.ParseControl, which compiles nothing on Mono).
        ''' </summary>
        Private Class ModulePage
            Implements IDisposable

            Private ReadOnly editor As Browser
            Private ReadOnly path As String
            Private ReadOnly pageId As Integer
            ''' <summary>The modules' contents, in the order inserted (a content's id is its module control's ID).</summary>
            Public ReadOnly ContentIds As New List(Of Integer)

            Public Sub New(editor As Browser, ParamArray moduleNames As String())
                Me.editor = editor
                Dim page As New DrataVia.ValdaRex.ValueObjects.PortalPage With {.Alias = NewLogin("p"), .Title = moduleNames(0),
                    .Area = DrataVia.ValdaRex.Management.Area.GetInfo(1), .Readers = "", .Editors = "", .Keywords = "", .MetaTags = "", .Published = True}
                NewRequest()
                DrataVia.ValdaRex.Management.PortalPage.Create(page)
                path = "site/Home/" & page.Alias & ".ashx"
                pageId = page.Id
                For Each moduleName In moduleNames
                    Dim entry As Match = Regex.Match(Edit().Html, "<option[^>]*value=""(\d+)"">" & Regex.Escape(moduleName) & "</option>")
                    Assert.True(entry.Success, "the tool bar offers no module " & moduleName)
                    editor.Set("lstmodules", entry.Groups(1).Value).Set("lstareas", "DZMain").Set("txttitle", moduleName).Click("btninsert")
                    ContentIds.Add(Regex.Matches(Edit().Html, "id=""LOADER_(\d+)""").Cast(Of Match).Select(Function(m) CInt(m.Groups(1).Value)).Except(ContentIds).Single())
                Next
            End Sub

            Private Function Edit() As Browser
                Return editor.Open(path, "ACTION=" & Enc.EncNumber(RequestAction.DisplayPageEditor))
            End Function

            ''' <summary>A content's settings dialog (its module's metadata), as the page editor opens it.</summary>
            Public Function Settings(contentId As Integer) As Browser
                Return editor.Open("WFContent/Modules/ModuleMetaData.aspx", "ID=" & HttpUtility.UrlEncode(Enc.EncNumber(contentId)) & "&PAGEID=" & HttpUtility.UrlEncode(Enc.EncNumber(pageId)) &
                                   "&ACTION=" & HttpUtility.UrlEncode(Enc.EncNumber(RequestAction.DisplayPageEditor)))
            End Function

            Public Sub Publish()
                editor.Open("WFAdmin/Management/Configuration.aspx").Set("chkexport", "on").Click("btnok")
                Edit().Click("btnpublish")
                Dim frame As Match = Regex.Match(editor.Html, "<iframe[^>]*src=""[^""?]*" & Regex.Escape(IO.Path.GetFileName(path)) & "\?ACTION=([^""]+)""")
                Assert.True(frame.Success, "Publish requests no page")
                editor.Open(path, "ACTION=" & frame.Groups(1).Value)
            End Sub

            ''' <summary>The page as a user of the site (by login) opens it, on the site given (the site's, if none).</summary>
            Public Function Visit(login As String, Optional site As SiteHost = Nothing) As Browser
                Return New Browser(login, site).Open(path)
            End Function

            Public Sub Dispose() Implements IDisposable.Dispose
                editor.Open("WFAdmin/Management/Configuration.aspx").Uncheck("chkexport").Click("btnok")
            End Sub
        End Class

        ''' <summary>
        ''' A process of area 1 drawn in the designer by the administrator and activated: "Início" -> "Nome" (the item-data
        ''' step, which names the item) -> "Pedido" (a step of the site's administrators) -> its decision "Aprovar" -> "Revisão", or the end; its id.
        ''' </summary>
        Private Shared Function NewProcess(designer As Browser, itemName As String, Optional ends As Boolean = False) As Integer
            Dim code As String = JObject.Parse(designer.Service("LorvavexServices/Process", JObject.FromObject(New With {
                .Name = NewLogin("Pedidos"), .AreaId = Enc.EncNumber(1), .IsActive = False}).ToString())).Value(Of String)("Id")
            Dim nodes = {ItemWindowTests.Draw(designer, code, Constantes.ClassIds.Inicio, "Início"), ItemWindowTests.Draw(designer, code, ItemInfoModule, "Nome"),
                         ItemWindowTests.Draw(designer, code, Constantes.ClassIds.Etapa, "Pedido"), ItemWindowTests.Draw(designer, code, Constantes.ClassIds.Decisao, "Aprovar"),
                         If(ends, ItemWindowTests.Draw(designer, code, Constantes.ClassIds.Fim, "Fim"), ItemWindowTests.Draw(designer, code, Constantes.ClassIds.Etapa, "Revisão"))}
            For i As Integer = 0 To nodes.Length - 2
                ItemWindowTests.Link(designer, code, nodes(i), nodes(i + 1))
            Next
            ' the item's name, in the step's settings dialog as the designer opens it
            Dim naming = nodes(1)
            designer.Open("WFAdmin/WFWorkflow/Components/ItemInfo.aspx", String.Format("ITEMID={0}&PARTID={1}&PROCID={2}",
                HttpUtility.UrlEncode(Enc.EncNumber(naming.Value(Of Integer)("ActivityId"))), HttpUtility.UrlEncode(Enc.EncNumber(naming.Value(Of Integer)("Id"))),
                HttpUtility.UrlEncode(Enc.EncNumber(naming.Value(Of Integer)("ProcessId")))))
            designer.Set("txtNomeItem", itemName).Click("btnok")
            Assert.Contains("CloseAndRefresh(", designer.Html)
            ItemWindowTests.Activate(designer, code)
            Return Enc.DecNumber(code)
        End Function

        <Fact>
        Public Sub WorkAreaListsTheUsersPendingItemAndOpensItInTheItemsWindow()
            Using Licence.Grant(Features.Workflow, Features.Administration, WorkArea)
                Dim adminLogin As String = Nothing
                Dim admin = Portal.AdminScreensTests.NewAdmin(login:=adminLogin)
                Dim itemName As String = NewLogin("Urgent ")
                Dim procId As Integer = NewProcess(admin, itemName)
                ' a user of the site starts an item, which the item-data step names and sends on to the request step
                Dim requesterLogin As String = NewLogin("req")
                Dim requesterId As Integer = CInt(CreateUser(requesterLogin, "Secret#123").ProviderUserKey)
                Dim mgr As New Services.Manager(requesterId, Constantes.InterfaceType.API)
                mgr.CreateItem(requesterId, procId, 0, 1, "Pedido", 1)
                mgr.ExecWorkflow()

                Using page As New ModulePage(admin, "zworkspace")
                    page.Publish()
                    ' the administrator's inbox: the item at the request step, whose editors the site's administrators are
                    Dim inbox As Browser = page.Visit(adminLogin)
                    Dim link As Match = Regex.Match(inbox.Html, "href=""javascript:ProcessItem\(&#39;([^&]+)&#39;,&#39;([^&]+)&#39;\);"">" & Regex.Escape(itemName) & "</a>")
                    Assert.True(link.Success, "the inbox lists no " & itemName)
                    ' opened as the module's script opens it: the item's number and step, and its decision
                    Dim window = New Browser(adminLogin).Open("WFContent/Modules/WFWorkflow/ItemProcesso/LorvavexItem.aspx", "ETAPAITEMID=" & link.Groups(1).Value & "&CFGID=" & link.Groups(2).Value)
                    Assert.Matches(Regex.Escape(itemName) & " No\. \d+ Step: Pedido ", window.Text)
                    window.Click("btndecisao")
                    ' decided: the inbox lists it at the review step
                    Dim after = page.Visit(adminLogin).Html
                    Assert.Matches(">" & Regex.Escape(itemName) & "</a>.*?<td class=""etapa"">" & HttpUtility.HtmlEncode("Revisão") & "</td>", after)

                    ' the requester's own items
                    Dim mine = page.Visit(requesterLogin).Click("lnkMyItems")
                    Assert.Contains(">" & itemName & "</a>", mine.Html)
                End Using
            End Using
        End Sub

        <Fact>
        Public Sub TwoWorkAreasOnAPageEachToggleTheirFinishedItems()
            Using Licence.Grant(Features.Workflow, Features.Administration, WorkArea)
                Dim adminLogin As String = Nothing
                Dim admin = Portal.AdminScreensTests.NewAdmin(login:=adminLogin)
                ' an item of a user of the site at a step of the administrators
                Dim procId As Integer = NewProcess(admin, NewLogin("Urgent "))
                Dim requesterId As Integer = CInt(CreateUser(NewLogin("req"), "Secret#123").ProviderUserKey)
                Dim mgr As New Services.Manager(requesterId, Constantes.InterfaceType.API)
                mgr.CreateItem(requesterId, procId, 0, 1, "Pedido", 1)
                mgr.ExecWorkflow()
                Using page As New ModulePage(admin, "zworkspace", "zworkspace")
                    page.Publish()
                    ' both inboxes hide their finished-items switch
                    Dim html As String = page.Visit(adminLogin).Html
                    Assert.Contains("HideFinished" & page.ContentIds(0) & "();", html)
                    Assert.Contains("HideFinished" & page.ContentIds(1) & "();", html)
                End Using
            End Using
        End Sub

        <Fact>
        Public Sub PendenciesCountTheUsersItemsBySLALevelAndOverTime()
            Using Licence.Grant(Features.Workflow, Features.Administration, Pendencies, PendenciesOverTime)
                Dim adminLogin As String = Nothing
                Dim admin = Portal.AdminScreensTests.NewAdmin(login:=adminLogin)
                Dim procId As Integer = NewProcess(admin, NewLogin("Order "))
                Dim requesterLogin As String = NewLogin("req")
                Dim requesterId As Integer = CInt(CreateUser(requesterLogin, "Secret#123").ProviderUserKey)
                Dim mgr As New Services.Manager(requesterId, Constantes.InterfaceType.API)
                mgr.CreateItem(requesterId, procId, 0, 1, "Pedido", 1)
                mgr.ExecWorkflow()
                ' the SLA level the engine gave the item's step
                Dim level As String = Services.ItemProcesso.EtapaItem.List(-1, Services.Processo.Configuration.Etapa.List(procId).Single(Function(s) s.Nome = "Pedido").Id, True).Single().EtapaSla.Nome

                Using page As New ModulePage(admin, "zpendencies", "zpendenciesovertime")
                    page.Publish()
                    ' the requester: one request of its own, and no pendency
                    Dim requester As String = page.Visit(requesterLogin).Text
                    Assert.Contains("1 My requests 1 Access", requester)
                    Assert.Contains("0 My pendencies", requester)
                    Assert.Contains("0 My group pendencies", requester)
                    ' the administrator, an editor of the step: the item among its group's pendencies, in the step's SLA level
                    Dim pending As String = page.Visit(adminLogin).Html
                    Assert.Matches("title=""" & Regex.Escape(level) & ": \d+""", pending)
                    Assert.Contains("0 My requests 0 Access", page.Visit(adminLogin).Text)
                End Using
            End Using
        End Sub

        ''' <summary>The texts of the page's module containers, in the order the modules were inserted.</summary>
        Private Shared Function Containers(page As Browser) As String()
            Return Regex.Split(page.Html, "<!-- wfcontainer").Skip(1).Select(Function(c) Regex.Replace(HttpUtility.HtmlDecode(Regex.Replace(Regex.Replace(c, "(?s)<script.*?</script>", ""), "<[^>]+>", " ")), "\s+", " ")).ToArray()
        End Function

        <Fact>
        Public Sub AnalyticsStatisticsAndTheControlPanelShowTheManagersProcessItsOpenAndClosedItems()
            Using Licence.Grant(Features.Workflow, Features.Administration, Analytics, Statistics, ControlPanel)
                ' the process, which its designer manages; two items, the first decided in its window, so that it ends
                Dim adminLogin As String = Nothing
                Dim admin = Portal.AdminScreensTests.NewAdmin(login:=adminLogin)
                Dim procId As Integer = NewProcess(admin, NewLogin("Order "), ends:=True)
                Dim procName As String = Services.Processo.GetInfo(procId).Nome
                Dim requesterId As Integer = CInt(CreateUser(NewLogin("req"), "Secret#123").ProviderUserKey)
                For i As Integer = 1 To 2
                    Dim mgr As New Services.Manager(requesterId, Constantes.InterfaceType.API)
                    mgr.CreateItem(requesterId, procId, 0, 1, "Pedido", 1)
                    mgr.ExecWorkflow()
                Next
                Dim stepItem = Services.ItemProcesso.EtapaItem.List(-1, Services.Processo.Configuration.Etapa.List(procId).Single(Function(s) s.Nome = "Pedido").Id, True).First()
                Call New Browser(adminLogin).Open("WFContent/Modules/WFWorkflow/ItemProcesso/LorvavexItem.aspx", "ETAPAITEMID=" & HttpUtility.UrlEncode(Enc.EncNumber(stepItem.Id))).Click("btndecisao")
                ' the items started by the test's domain reach the site's lists through its cache-sync handler
                Portal.AdminScreensTests.SyncCache()

                Using page As New ModulePage(admin, "analytics", "stats", "ctrlpanel")
                    page.Publish()
                    Dim visit = page.Visit(adminLogin)
                    Dim shown = Containers(visit)
                    ' the statistics of the ended items: the process with its one item
                    Assert.Contains("Process " & procName & " (1 items) Items: 1 ", shown(1))
                    ' the control panel: among the processes the user manages, this one with its open item and its pendency
                    Assert.True(shown(2).Contains(" Process " & procName & " 1 items 1 pendencies "), "the control panel shows: " & shown(2))
                    ' the analytics: its processes, the open item counted
                    visit.Click("lnkProcess")
                    Assert.Matches(">" & Regex.Escape(procName) & "</a></td><td><span[^>]*>[^<]*</span></td><td>1</td>", visit.Html)
                End Using
            End Using
        End Sub

        ''' <summary>The item-window preset a test made (0: none), removed when it ends, in the site's domain where the presets are cached.</summary>
        Private presetMade As Integer

        Private Sub RemovePreset() Implements IDisposable.Dispose
            If presetMade <> 0 Then SiteHost.Current.Call("DrataVia.WFWorkflow.Services.Configuration.AreaDeTrabalho+PopUpConfig, DrataVia.WFWorkflow.Services", "DeleteInfo", presetMade, "")
            Dispose()
        End Sub

        <Fact>
        Public Sub StartProcessModulesOfferAUserTheProcessAndItsItemStartsThere()
            Using Licence.Grant(Features.Workflow, Features.Administration, StartProcessList, StartProcess, Favourites)
                Dim adminLogin As String = Nothing
                Dim admin = Portal.AdminScreensTests.NewAdmin(login:=adminLogin)
                Dim procId As Integer = NewProcess(admin, NewLogin("Order "))
                Dim procName As String = Services.Processo.GetInfo(procId).Nome
                Dim userLogin As String = NewLogin("usr")
                CreateUser(userLogin, "Secret#123")

                Using page As New ModulePage(admin, "wfprocs", "wfiniproc", "wfprfav")
                    ' the start-process module's process and item window (a preset made on its administration page), chosen in
                    ' its settings
                    Dim preset As String = NewLogin("Window")
                    admin.Open("WFAdmin/WFWorkflow/PopupPreset.aspx").Set("txtNome", preset).Click("btnok")
                    Assert.Contains("CloseAndRebind();", admin.Html)
                    Dim settings = page.Settings(page.ContentIds(1))
                    Dim presetId As String = Regex.Match(settings.Html, "<option[^>]*value=""(\d+)""[^>]*>" & preset & "</option>").Groups(1).Value
                    Assert.True(presetId <> "", "the settings offer no preset " & preset)
                    ' (the site's first preset becomes its item window's default; it goes when the test ends)
                    presetMade = Integer.Parse(presetId)
                    settings.Set("META_process", procId.ToString()).Set("META_popupalias", presetId).Click("btnok")
                    page.Publish()
                    Dim visit = page.Visit(userLogin)
                    Dim shown = Containers(visit)
                    ' the processes the user may start, each with its start link
                    Assert.Contains(" " & procName & " Start ", shown(0))
                    ' the chosen process with its start link, which opens the item's window and starts an item there
                    Assert.Contains(" " & procName & " Click start ", shown(1))
                    Dim start As Match = Regex.Match(visit.Html, "href=""javascript:CreateItem\(&#39;([^&]+)&#39;,&#39;([^&]+)&#39;\);"">Click start<")
                    Dim area As String = Regex.Match(visit.Html, "&AREAID=([^']+)'").Groups(1).Value
                    Dim window = New Browser(userLogin).Open("WFContent/Modules/WFWorkflow/ItemProcesso/LorvavexItem.aspx", "PROCESSOID=" & start.Groups(1).Value & "&AREAID=" & area & "&CFGID=" & start.Groups(2).Value)
                    DrataVia.Library.CacheManagement.ClearAllCache()
                    Assert.Single(Services.ItemProcesso.EtapaItem.List(-1, Services.Processo.Configuration.Etapa.List(procId).Single(Function(s) s.Nome = "Pedido").Id, True))
                    ' favourites chosen in the module's dialog, listed once it refreshes
                    Dim favs = New Browser(userLogin).Open("WFContent/Modules/WFWorkflow/ProcessosFavoritos.aspx")
                    Dim row = Regex.Match(favs.Html, "name=""([^""]*)hdfID"" [^>]*value=""" & procId & """")
                    favs.Set(row.Groups(1).Value & "chkFavorito", "on").Click("btnsalvar")
                    visit.Click("lnkRefresh")
                    Assert.Contains(procName & " Start", Containers(visit)(2))
                End Using
            End Using
        End Sub

        <Fact>
        Public Sub FavouritesModuleOfASiteWithoutItsProfilePropertyHidesAndThePageStillOpens()
            Using Licence.Grant(Features.Workflow, Features.Administration, Favourites)
                Dim admin = Portal.AdminScreensTests.NewAdmin()
                Dim userLogin As String = NewLogin("usr")
                CreateUser(userLogin, "Secret#123")
                Using page As New ModulePage(admin, "wfprfav")
                    page.Publish()
                    ' a site whose web.config adds no profile property WFWFavoritos (the module's warning asks for it)
                    Dim copy As String = SiteHost.CopyOfWeb("nofav-site", False, "dratavia")
                    Dim config As String = IO.Path.Combine(copy, "web.config")
                    IO.File.WriteAllText(config, Regex.Replace(IO.File.ReadAllText(config), "<add name=""WFWFavoritos""[^>]*/>", ""))
                    Dim site As SiteHost = SiteHost.Over(copy)
                    Using Licence.GrantOn({site}, Features.Workflow, Features.Administration, Favourites)
                        ' the page shows, without sending the browser on to itself with the module's load error (ERRITEM), and
                        ' without the module
                        Dim visit = page.Visit(userLogin, site)
                        Assert.True(visit.Answer.Location Is Nothing, "the page sent the browser on to " & visit.Answer.Location)
                        Assert.Empty(Containers(visit))
                    End Using
                End Using
            End Using
        End Sub

        <Fact>
        Public Sub ItemControlRestartsAnEndedItemOfTheManagersProcessAtAStep()
            Using Licence.Grant(Features.Workflow, Features.Administration, ItemControl)
                Dim adminLogin As String = Nothing
                Dim admin = Portal.AdminScreensTests.NewAdmin(login:=adminLogin)
                Dim itemName As String = NewLogin("Order ")
                Dim procId As Integer = NewProcess(admin, itemName, ends:=True)
                Dim requestStep As Integer = Services.Processo.Configuration.Etapa.List(procId).Single(Function(s) s.Nome = "Pedido").Id
                Dim requesterId As Integer = CInt(CreateUser(NewLogin("req"), "Secret#123").ProviderUserKey)
                Dim mgr As New Services.Manager(requesterId, Constantes.InterfaceType.API)
                mgr.CreateItem(requesterId, procId, 0, 1, "Pedido", 1)
                Dim itemId As Integer = mgr.CurrentItem.ExecParams.ItemInfo.ItemProcesso.Item.Id
                mgr.ExecWorkflow()
                ' decided in its window: it ends
                Dim stepItem = Services.ItemProcesso.EtapaItem.List(-1, requestStep, True).Single()
                Call New Browser(adminLogin).Open("WFContent/Modules/WFWorkflow/ItemProcesso/LorvavexItem.aspx", "ETAPAITEMID=" & HttpUtility.UrlEncode(Enc.EncNumber(stepItem.Id))).Click("btndecisao")

                Using page As New ModulePage(admin, "wfitemcontrol")
                    ' the restart of items, chosen in the module's settings
                    page.Settings(page.ContentIds(0)).Set("META_restartitem", "True").Click("btnok")
                    page.Publish()
                    Dim control = page.Visit(adminLogin)
                    control.Set("ddlRstProcess", procId.ToString()).Set("txtItemId", itemId.ToString()).Click("btnSearch")
                    Assert.Contains("Item " & itemName & " of " & Services.Processo.GetInfo(procId).Nome & " finished on ", control.Text)
                    control.Set("ddlSteps", requestStep.ToString()).Click("btnRestart")
                    Assert.Contains("alert('Item " & itemName & " was restarted.');", control.Html)
                End Using
                DrataVia.Library.CacheManagement.ClearAllCache()
                Assert.Single(Services.ItemProcesso.EtapaItem.List(-1, requestStep, True))
            End Using
        End Sub

    End Class

End Namespace
