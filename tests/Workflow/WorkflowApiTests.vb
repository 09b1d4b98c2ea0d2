' Calls the workflow Web API controllers directly, without hosting them. Each controller gets a
' GET request message carrying a new HttpConfiguration, and responses are unpacked from their
' ObjectContent. A user signed in on a new request plays the caller. DesignProcess builds start ->
' Pedido -> decision Aprovar -> Aprovação with that user as a manager, and the process, lock and
' item tests query it through the controllers.
Imports System.Net
Imports System.Net.Http
Imports System.Security.Principal
Imports System.Web
Imports System.Web.Http
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.ViewModels
Imports DrataVia.WFWorkflow.Services
Imports Processo = DrataVia.WFWorkflow.Services.Processo
Imports Xunit
Imports WFO = DrataVia.WFWorkflow.Objects

Namespace Workflow

    ''' <summary>
    ''' The workflow Web API (DrataVia.WFWorkflow.Services, routes of LorvavexAppLoader): modules, processes, starting an item,
    ''' the inbox and an item's details, through the controllers' actions.
    ''' </summary>
    Public Class WorkflowApiTests
        Inherits UsersTest

        ''' <summary>A new user, signed in on a new request; returns its id.</summary>
        ''' <summary>A new user (an administrator of the site if asked), signed in on a new request; its id.</summary>
        Private Shared Function SignIn(Optional administrator As Boolean = False) As Integer
            ' Creates the login and the user with a fixed password or, when asked, an
            ' administrator; it then signs in on a new request and reads the id from the current
            ' user.
            Dim login As String = NewLogin("wfapi")
            If administrator Then login = NewAdministrator("wfapi") Else CreateUser(login, "Secret#123")
            NewRequest(login)
            Return UserInfoManager.CurrentUser.Id
        End Function

        Private Shared Function Api(Of T As ApiController)(controller As T, Optional url As String = "http://localhost/api/lorvavex/") As T
            controller.Request = New HttpRequestMessage(HttpMethod.Get, url)
            controller.Request.SetConfiguration(New HttpConfiguration())
            Return controller
        End Function

        Private Shared Function Value(Of T)(response As HttpResponseMessage) As T
            ' DirectCast throws InvalidCastException when the content is not an ObjectContent or
            ' its value is not a T.
            Return DirectCast(DirectCast(response.Content, ObjectContent).Value, T)
        End Function

        Private Shared Function AddNode(processId As Integer, classId As String, title As String) As Node
            Dim item As New Node With {.ProcessId = processId, .ModuleGuid = classId, .Title = title,
                                       .Ports = {New NodePort With {.IsInputPort = True, .Title = "in"},
                                                 New NodePort With {.IsInputPort = False, .Title = "out"}}}
            Processo.Configuration.Node.Create(item)
            Return item
        End Function

        ''' <summary>Start point leading to the step "Pedido", whose decision "Aprovar" leads to "Aprovação".</summary>
        Private Shared Function DesignProcess(userId As Integer) As WFO.Processo
            ' Gestores names the user as "u" followed by the user's id.
            Dim proc As New WFO.Processo With {.Nome = "Api " & Guid.NewGuid().ToString("N").Substring(0, 6), .AreaId = 1, .Ativo = True, .Gestores = "u" & userId}
            Processo.Create(proc)
            Dim nodes = {AddNode(proc.Id, Constantes.ClassIds.Inicio, "Início"), AddNode(proc.Id, Constantes.ClassIds.Etapa, "Pedido"),
                         AddNode(proc.Id, Constantes.ClassIds.Decisao, "Aprovar"), AddNode(proc.Id, Constantes.ClassIds.Etapa, "Aprovação")}
            ' Links node i's output port to node i+1's input port for i = 0, 1, 2, chaining the
            ' four nodes in order.
            For i As Integer = 0 To 2
                Processo.Configuration.NodeLink.Create(New NodeLink With {.OriginPortId = nodes(i).Ports.First(Function(p) Not p.IsInputPort).Id,
                                                                          .DestinationPortId = nodes(i + 1).Ports.First(Function(p) p.IsInputPort).Id})
            Next
            Return proc
        End Function

        ''' <summary>Starts an item of the process through api/lorvavex/startitem; returns the item workflow id.</summary>
        Private Shared Function StartItem(proc As WFO.Processo) As Integer
            ' ProcessIdentifier takes the process id as text; an identifier that matches no
            ' process gives BadRequest, as the last test shows.
            Dim response = Api(New LorvavexExecController()).StartItem(New LorvavexItemExec With {.ProcessIdentifier = proc.Id.ToString()})
            Assert.Equal(HttpStatusCode.OK, response.StatusCode)
            Return Value(Of LorvavexItemStartResult)(response).ItemId
        End Function

        <Fact>
        Public Sub ListModules_GivesTheModulesOfTheDesigner()
            SignIn()
            Dim modules = Api(New LorvavexProcessController()).ListModules()
            ' The API must return as many modules as the services list.
            Assert.Equal(Configuration.Modulo.List().Count(), modules.Count())
            ' Icon is read late-bound through CallByName; each icon must be an absolute URL on the
            ' request's host.
            Assert.All(modules, Sub(m) Assert.StartsWith("http://localhost/", CStr(CallByName(m, "Icon", CallType.Get))))
        End Sub

        <Fact>
        Public Sub GetProcess_ByEncodedIdWithItsSteps_AndNotFoundForAnUnknownId()
            Dim proc = DesignProcess(SignIn())
            Dim controller = Api(New LorvavexProcessController())
            ' The process endpoints take the id encrypted by EncNumber.
            Dim code As String = DrataVia.Library.Encryption.EncNumber(proc.Id)

            Dim response = controller.GetProcess(code)
            Assert.Equal(HttpStatusCode.OK, response.StatusCode)
            Assert.Equal(proc.Nome, Value(Of WFO.Processo)(response).Nome)
            Assert.Contains(controller.ListSteps(code), Function(s) CStr(CallByName(s, "Name", CallType.Get)) = "Pedido")
            Dim request = controller.ListNodes(code).Single(Function(n) n.Title = "Pedido")
            ' Pedido carries the two ports AddNode gave it.
            Assert.Equal(2, request.Ports.Count())
            ' An unencrypted "0" finds no process, so the response is NotFound.
            Assert.Equal(HttpStatusCode.NotFound, controller.GetProcess("0").StatusCode)
        End Sub

        <Fact>
        Public Sub LockProcess_OnlyTheEditorUnlocks()
            Dim proc = DesignProcess(SignIn())
            Dim code As String = DrataVia.Library.Encryption.EncNumber(proc.Id)
            Dim status = Function(o As Object) CBool(CallByName(o, "Status", CallType.Get))
            Dim stored = Processo.GetInfo(proc.Id)
            ' Edicao is cleared first, so the first lock starts from an unlocked process.
            stored.Edicao = False
            Processo.Update(stored)

            ' The first lock reports True and a second lock reports False. After signing in as
            ' another user, that user's unlock also reports False.
            Assert.True(status(Api(New LorvavexProcessController()).LockProcess(code)))
            Assert.False(status(Api(New LorvavexProcessController()).LockProcess(code)))
            SignIn()
            Assert.False(status(Api(New LorvavexProcessController()).UnlockProcess(code)))
        End Sub

        <Fact>
        Public Sub StartItem_PutsTheItemInTheInboxWithItsDetails()
            ' the steps' editors are the site's administrators (their default access): an administrator's inbox
            Dim userId As Integer = SignIn(administrator:=True)
            Dim proc = DesignProcess(userId)
            ' The item list of processes must include the new one for this user.
            Assert.Contains(Api(New LorvavexItemsController()).ListProcesses(), Function(p) p.Id = proc.Id)

            Dim itemId As Integer = StartItem(proc)
            ' The start returns a positive item workflow id.
            Assert.True(itemId > 0)

            Dim inbox = Api(New LorvavexItemsController()).ListItemsInbox(proc.Id)
            ' The inbox must list the item at Pedido, where the engine left it after the start.
            Assert.Contains(inbox, Function(i) i.ItemWorkflowId = itemId AndAlso i.StepName = "Pedido")

            Dim detail = Api(New LorvavexItemsController()).GetItemFullDetails(itemId)
            Assert.Equal(HttpStatusCode.OK, detail.StatusCode)
            ' -1 is not an item id, so the details request gives NotFound.
            Assert.Equal(HttpStatusCode.NotFound, Api(New LorvavexItemsController()).GetItemDetails(-1).StatusCode)
        End Sub

        <Fact>
        Public Sub StartItem_RefusesAnUnknownProcess()
            SignIn()
            ' A text identifier with a GUID suffix matches no process.
            Dim response = Api(New LorvavexExecController()).StartItem(New LorvavexItemExec With {.ProcessIdentifier = "no such process " & Guid.NewGuid().ToString("N")})
            Assert.Equal(HttpStatusCode.BadRequest, response.StatusCode)
        End Sub

    End Class

End Namespace
