' Tests the workflow UI end to end and through its service controller. The designer tests drive
' the LorvavexServices endpoints from a Browser as the page's script would, then check the saved
' process through the Services layer and start an item on it. The rule tests call
' LorvavexServicesController directly under a user made by SignIn, which replaces the current
' HttpContext and principal, so the lock, save and StartItem rules are seen without a page. Ids
' cross the service boundary encrypted with EncNumber and are read back with DecNumber; tests that
' need data make their own users and processes with random name suffixes.
Imports System.IO
Imports System.Security.Principal
Imports System.Web
Imports System.Web.Mvc
Imports System.Web.Security
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.ViewModels
Imports DrataVia.WFWorkflow.UI
Imports Services = DrataVia.WFWorkflow.Services
Imports Xunit
Imports WFO = DrataVia.WFWorkflow.Objects

Namespace Workflow

    ''' <summary>
    ''' The workflow UI (DrataVia.WFWorkflow.UI) as the site serves it: a process drawn, saved and activated in the designer's page through
    ''' the services its script calls; the process list of an area; the item popup's controls found by the lower-cased
    ''' paths the popup loads them by; the rules of the designer's services (LorvavexServicesController: a process is
    ''' locked for its editor, and changed only while that user holds the lock) and of StartItem.
    ''' </summary>
    Public Class WorkflowUITests
        Inherits UsersTest

        ''' <summary>Behind the licence of the features its pages ask, by the test's own call.</summary>
        Public Sub New()
            Licensed(Features.Administration, Features.Processes, Features.SubPortals)
        End Sub

        ''' <summary>A new user, signed in on a new request; returns its login.</summary>
        Private Shared Function SignIn() As String
            ' The login is "ui" plus the first 10 hex digits of a new GUID, 12 characters in all,
            ' so repeated runs do not collide on an existing user name.
            Dim login As String = "ui" & Guid.NewGuid().ToString("N").Substring(0, 10)
            ' Any earlier context is replaced, so each call starts from a bare request; calling
            ' SignIn a second time, as OnlyTheUserHoldingTheLockReleasesIt does, switches the
            ' current user.
            HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/default.ashx", ""), New HttpResponse(New StringWriter()))
            ' StartItemCreatesTheItemForTheUserOfTheRequest encrypts this same password and sends
            ' it back, so the two must stay equal.
            Membership.CreateUser(login, "Secret#123", login & "@example.test", "NOQUESTIONSET", "answer1", True, Nothing, Nothing)
            ' The principal has no roles; only the identity's name ties the request to the
            ' membership user just created.
            HttpContext.Current.User = New GenericPrincipal(New GenericIdentity(login), New String() {})
            Return login
        End Function

        ''' <summary>
        ''' Creates an active process in area 1 straight through the service layer, with no lock
        ''' taken and no nodes drawn.
        ''' </summary>
        Private Shared Function NewProcess() As WFO.Processo
            Dim proc As New WFO.Processo With {.Nome = "Desenho " & Guid.NewGuid().ToString("N").Substring(0, 6), .AreaId = 1, .Ativo = True}
            Services.Processo.Create(proc)
            Return proc
        End Function

        ''' <summary>
        ''' Neither the node nor its ports carry ids; the StartItem test reads the port ids back
        ''' from these same objects after SaveNode.
        ''' </summary>
        Private Shared Function NewStep(title As String) As Node
            Return New Node With {.ModuleGuid = Constantes.ClassIds.Etapa, .Title = title,
                                  .Ports = {New NodePort With {.IsInputPort = True, .Title = "in"},
                                            New NodePort With {.IsInputPort = False, .Title = "out"}}}
        End Function

        Private Shared Function Content(result As ActionResult) As String
            ' The controller actions used here return a ContentResult; any other result type makes
            ' this cast throw and fails the test.
            Return CType(result, ContentResult).Content
        End Function

        ''' <summary>A node as the designer's script sends it: its module, title, place and ports.</summary>
        Private Shared Function DrawnNode(moduleGuid As String, title As String, x As Integer, ports As Object()) As String
            ' Y is fixed at 40, so only X differs between drawn nodes.
            Return Newtonsoft.Json.Linq.JObject.FromObject(New With {.ModuleGuid = moduleGuid, .Title = title, .X = x, .Y = 40, .Ports = ports}).ToString()
        End Function

        Private Shared Function Json(text As String) As Newtonsoft.Json.Linq.JObject
            Return Newtonsoft.Json.Linq.JObject.Parse(text)
        End Function

        Private Shared Function PortOf(node As Newtonsoft.Json.Linq.JObject, input As Boolean) As Integer
            ' Returns the Id of the first port whose IsInputPort matches; First throws when none
            ' matches, e.g. asking the start node, which has only an output port, for its input.
            Return node("Ports").Children().First(Function(p) p.Value(Of Boolean)("IsInputPort") = input).Value(Of Integer)("Id")
        End Function

        <Fact>
        Public Sub AProcessIsDrawnSavedAndActivatedInTheDesignerAndItsItemsStartAtItsStep()
            Dim login As String = NewAdministrator("wfd")
            Dim designer As New Browser(login)
            ' The area is sent as EncNumber(1), URL-encoded for the query string; the asserts
            ' below only check that the page carries its translations and the designer script.
            designer.Open("WFAdmin/WFWorkflow/ProcessoDesign.aspx", "AREAID=" & HttpUtility.UrlEncode(DrataVia.Library.Encryption.EncNumber(1)))
            Assert.Contains("Lorvavex.translations", designer.Html)
            Assert.Contains("wf-designer.js", designer.Html)

            ' as the page's script does: the new process saved under its name, its start, a step and a spare step
            ' drawn, start linked to the step, the step moved, the spare one removed; then the process activated
            Dim name As String = "Compras " & Guid.NewGuid().ToString("N").Substring(0, 6)
            ' A process posted without an Id is created; the Id in the response is the encrypted
            ' code used in every later path and decoded with DecNumber for the service-layer
            ' checks.
            Dim code As String = Json(designer.Service("LorvavexServices/Process", Newtonsoft.Json.Linq.JObject.FromObject(New With {
                .Name = name, .AreaId = DrataVia.Library.Encryption.EncNumber(1), .IsActive = False}).ToString())).Value(Of String)("Id")
            Dim inOut As Object() = {New With {.IsInputPort = True, .Title = "in"}, New With {.IsInputPort = False, .Title = "out"}}
            ' The start node gets a single output port, which the link below and the final Links
            ' check rely on.
            Dim start = Json(designer.Service("LorvavexServices/Node/" & code, DrawnNode(Constantes.ClassIds.Inicio, "Início", 40, {New With {.IsInputPort = False, .Title = "out"}})))
            Dim request = Json(designer.Service("LorvavexServices/Node/" & code, DrawnNode(Constantes.ClassIds.Etapa, "Pedido", 200, inOut)))
            Dim spare = Json(designer.Service("LorvavexServices/Node/" & code, DrawnNode(Constantes.ClassIds.Etapa, "Rascunho", 400, inOut)))
            ' The link joins start's output port to the request step's input port, both ids taken
            ' from the service's responses.
            designer.Service("LorvavexServices/Link/" & code, Newtonsoft.Json.Linq.JObject.FromObject(New With {.OriginPortId = PortOf(start, False), .DestinationPortId = PortOf(request, True)}).ToString())
            ' a moved node is sent as read back, with its new place (but not its process, which the path names)
            request("X") = 260
            request.Remove("ProcessId")
            designer.Service("LorvavexServices/Node/" & code, request.ToString())
            ' RemoveNode is addressed by the plain node id, not the encrypted process code, and
            ' posts an empty JSON body.
            designer.Service("LorvavexServices/RemoveNode/" & spare.Value(Of Integer)("Id"), "{}")
            Dim drawn = Json(designer.Service("LorvavexServices/Process/" & code))
            ' The process read back is posted whole except for its items, priorities and the two
            ' dates.
            For Each readOnlyPart In {"Items", "Priorities", "DateCreated", "DateChanged"}
                drawn.Remove(readOnlyPart)
            Next
            drawn("IsActive") = True
            ' IsActiveButtonClick goes with IsActive, as when the activate button is pressed.
            drawn("IsActiveButtonClick") = True
            designer.Service("LorvavexServices/Process", drawn.ToString())

            ' A new request for the same login, so the Services reads below run under a fresh
            ' context rather than the browser's.
            NewRequest(login)
            Dim userId As Integer = UserInfoManager.CurrentUser.Id
            Dim proc As WFO.Processo = Services.Processo.GetInfo(DrataVia.Library.Encryption.DecNumber(code))
            Assert.Equal(name, proc.Nome)
            Assert.True(proc.Ativo)
            Dim nodes = Services.Processo.Configuration.Node.List(proc.Id).ToList()
            ' Titles are sorted so the node list's order does not matter; the missing "Rascunho"
            ' shows the spare step was removed.
            Assert.Equal({"Início", "Pedido"}, nodes.Select(Function(n) n.Title).OrderBy(Function(t) t).ToArray())
            Assert.Equal(260, nodes.Single(Function(n) n.Title = "Pedido").X)
            Assert.Contains(nodes.Single(Function(n) n.Title = "Início").Ports.Single().Links, Function(l) l.DestinationPortId = PortOf(request, True))

            ' an item of the drawn process starts at its step
            Dim answer = XElement.Parse(New LorvavexControls().IniciaProcesso(userId, proc.Id)).Element("RESULT")
            Assert.True(answer.@ExecResult = "OK", answer.@ExecMessage)
            Dim item = CType(Services.ItemProcesso.List(CInt(answer.@ItemId)).Single(), WFO.ItemProcesso)
            Dim requestStep = Services.Processo.Configuration.Etapa.List(proc.Id).Single(Function(s) s.Nome = "Pedido")
            ' Exactly one step record for the new item at "Pedido", the step linked from the start
            ' node.
            Assert.Single(Services.ItemProcesso.EtapaItem.List(item.Id, requestStep.Id, True))
        End Sub

        <Fact>
        Public Sub ANodesSettingsDialogSavesItsSettingsAndHasTheDesignerReadTheNodeAgain()
            Dim login As String = NewAdministrator("wfc")
            ' a process drawn in the designer with an activity that closes the item
            Dim designer As New Browser(login)
            Dim code As String = Json(designer.Service("LorvavexServices/Process", Newtonsoft.Json.Linq.JObject.FromObject(New With {
                .Name = "Encerramento " & Guid.NewGuid().ToString("N").Substring(0, 6), .AreaId = DrataVia.Library.Encryption.EncNumber(1), .IsActive = False}).ToString())).Value(Of String)("Id")
            ' Its only port is an input; the response carries Id, ProcessId and ActivityId, all
            ' used to open the dialog below.
            Dim closing = Json(designer.Service("LorvavexServices/Node/" & code, DrawnNode("D7841B5B-FDFE-40B8-9A4B-2B01935236C6", "Encerrar", 40,
                                                                                              {New With {.IsInputPort = True, .Title = "in"}})))
            Dim nodeId As Integer = closing.Value(Of Integer)("Id")
            Dim processId As Integer = closing.Value(Of Integer)("ProcessId")

            ' its settings dialog, opened as the designer opens a node's settings page: renamed and saved
            Dim dialog As New Browser(login)
            ' ITEMID takes the activity id, PARTID the node id and PROCID the process id, each
            ' encrypted and URL-encoded.
            dialog.Open("WFAdmin/WFWorkflow/Components/FinalizaItem.aspx", String.Format("ITEMID={0}&PARTID={1}&PROCID={2}",
                        HttpUtility.UrlEncode(DrataVia.Library.Encryption.EncNumber(closing.Value(Of Integer)("ActivityId"))),
                        HttpUtility.UrlEncode(DrataVia.Library.Encryption.EncNumber(nodeId)), HttpUtility.UrlEncode(DrataVia.Library.Encryption.EncNumber(processId))))
            ' The dialog opens showing the name given when the node was drawn.
            Assert.Equal("Encerrar", dialog.Field("txtnome"))
            dialog.Set("txtnome", "Encerrar pedido").Click("btnok")

            ' After saving, the page writes this CloseAndRefresh call with the node and process
            ' ids, which has the designer read the node again.
            Assert.Contains(String.Format("CloseAndRefresh({0},'NODE',{1});", nodeId, processId), dialog.Html)
            ' The cache is cleared so the reads below come from the store and not from values
            ' cached before the save.
            DrataVia.Library.CacheManagement.ClearAllCache()
            Assert.True(Services.Processo.Configuration.Node.GetInfo(nodeId).IsConfigured)
            Assert.Equal("Encerrar pedido", Services.Processo.Configuration.Atividade.GetInfo(closing.Value(Of Integer)("ActivityId")).Nome)
        End Sub

        <Fact>
        Public Sub TheProcessListShowsTheChosenAreasProcesses()
            Dim login As String = NewAdministrator("wfl")
            ' a new portal (SubPortalEdit), whose root area holds a process
            Dim b As New Browser(login)
            ' The portal is made through the admin screens by the shared helper, with the same
            ' browser.
            Dim subPortal = Portal.AdminScreensTests.NewPortal(b)
            NewRequest(login)
            Dim proc As New WFO.Processo With {.Nome = "Listado " & Guid.NewGuid().ToString("N").Substring(0, 6), .AreaId = subPortal.RootAreaId, .Ativo = True}
            Services.Processo.Create(proc)
            ' This process sits in area 1, outside the new portal, so it must not be listed.
            Dim other As WFO.Processo = NewProcess()

            b.Open("WFAdmin/WFWorkflow/Processos.aspx")
            ' the portal chosen: its (only) area's processes
            b.Change("ddlPortal", subPortal.Id.ToString())
            Assert.Contains(proc.Nome, b.Text)
            Assert.DoesNotContain(other.Nome, b.Text)
        End Sub

        <Fact>
        Public Sub TheItemPopupsCreationControlIsFoundByTheLowerCasedPathItIsLoadedBy()
            ' LorvavexItem.CarregaControle lower-cases the control's path before Page.LoadControl (ItemProcesso/Criacao.ascx)
            Assert.Equal(GetType(Criacao).FullName, SiteHost.Current.CompiledClass("/wfcontent/modules/wfworkflow/itemprocesso/criacao.ascx"))
        End Sub

        <Fact>
        Public Sub SaveNodeIsRefusedWhileTheProcessIsNotLocked()
            SignIn()
            Dim proc As WFO.Processo = NewProcess()
            Dim before As Integer = Services.Processo.Configuration.Node.List(proc.Id).Count()

            ' No LockProcess was called, so SaveNode answers with JSON null.
            Dim result As String = Content(New LorvavexServicesController().SaveNode(DrataVia.Library.Encryption.EncNumber(proc.Id), NewStep("Fora")))

            Assert.Equal("null", result)
            ' The node count is unchanged, so the refused save wrote nothing.
            Assert.Equal(before, Services.Processo.Configuration.Node.List(proc.Id).Count())
        End Sub

        <Fact>
        Public Sub OnlyTheUserHoldingTheLockReleasesIt()
            SignIn()
            Dim proc As WFO.Processo = NewProcess()
            Dim code As String = DrataVia.Library.Encryption.EncNumber(proc.Id)
            ' The first user takes the lock and gets true.
            Assert.Contains("true", Content(New LorvavexServicesController().LockProcess(code)))

            ' A second user replaces the first in the current context.
            SignIn()
            Assert.Contains("false", Content(New LorvavexServicesController().UnlockProcess(code)))
            ' Edicao stays true after the refused unlock, so the first user still holds the
            ' process.
            Assert.True(Services.Processo.GetInfo(proc.Id).Edicao)
        End Sub

        <Fact>
        Public Sub StartItemCreatesTheItemForTheUserOfTheRequest()
            Dim login As String = SignIn()
            Dim proc As WFO.Processo = NewProcess()
            Dim code As String = DrataVia.Library.Encryption.EncNumber(proc.Id)
            Dim controller As New LorvavexServicesController()
            ' SaveNode is refused without a lock, so the lock is taken first; its answer is not
            ' checked.
            controller.LockProcess(code)
            Dim start As New Node With {.ModuleGuid = Constantes.ClassIds.Inicio, .Title = "Início",
                                        .Ports = {New NodePort With {.IsInputPort = False, .Title = "out"}}}
            Dim request As Node = NewStep("Pedido")
            controller.SaveNode(code, start)
            controller.SaveNode(code, request)
            ' The port ids come from the node objects, which SaveNode filled in.
            controller.SaveLink(code, New NodeLink With {.OriginPortId = start.Ports.First().Id, .DestinationPortId = request.Ports.First(Function(p) p.IsInputPort).Id})

            ' StartItem is given the login and the encrypted password rather than using the
            ' signed-in user, and takes the plain process id.
            Dim result As String = Content(controller.StartItem(New LorvavexItemStart With {
                .Login = login, .UserPWD = DrataVia.Library.Encryption.Encrypt("Secret#123"), .ProcessId = proc.Id}))

            Assert.Contains("""StatusCode"":200", result)
            ' A 200 status alone is not enough; an ItemId of 0 would mean no item was made.
            Assert.DoesNotContain("""ItemId"":0", result)
        End Sub

        <Fact>
        Public Sub StartItemRefusesAWrongPassword()
            Dim login As String = SignIn()
            Dim result As String = Content(New LorvavexServicesController().StartItem(New LorvavexItemStart With {
                .Login = login, .UserPWD = DrataVia.Library.Encryption.Encrypt("wrong"), .ProcessId = NewProcess().Id}))
            ' The process here has no nodes; only the 403 status is checked.
            Assert.Contains("""StatusCode"":403", result)
        End Sub

    End Class

End Namespace
