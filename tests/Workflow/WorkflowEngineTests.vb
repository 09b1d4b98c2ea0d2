' Exercises the workflow engine through its Services facade against a real membership store, with
' no web server. Each test first signs in a new user on a synthetic HttpContext, which Dispose
' clears after the test. DesignProcess builds a four-node chain through AddNode and Link. Link
' finds ports by direction, so a node's ports must already have ids when it is linked.
Imports System.IO
Imports System.Security.Principal
Imports System.Web
Imports System.Web.Security
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.WFWorkflow.Objects
Imports Services = DrataVia.WFWorkflow.Services
Imports Xunit
Imports WFO = DrataVia.WFWorkflow.Objects

Namespace Workflow

    ''' <summary>
    ''' The workflow engine through its Services facade (DrataVia.WFWorkflow.Services): a process designed as nodes and links,
    ''' read back, and an item started on it.
    ''' </summary>
    Public Class WorkflowEngineTests
        Implements IDisposable

        ''' <summary>
        ''' Runs once before any test. System.Web reads the application's virtual and physical paths
        ''' from these domain keys, so they are filled with the root and the test directory when no
        ''' ASP.NET host has set them.
        ''' </summary>
        Shared Sub New()
            If AppDomain.CurrentDomain.GetData(".appVPath") Is Nothing Then
                AppDomain.CurrentDomain.SetData(".appVPath", "/")
                AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Drops the request made by SignIn so that a later test on the same thread does not
            ' inherit its signed-in user.
            HttpContext.Current = Nothing
        End Sub

        ''' <summary>A new user, signed in on a new request; returns its id.</summary>
        Private Shared Function SignIn() As Integer
            ' Ten hex digits of a new GUID keep logins unique across runs that share one
            ' membership store.
            Dim login As String = "wf" & Guid.NewGuid().ToString("N").Substring(0, 10)
            HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/default.ashx", ""), New HttpResponse(New StringWriter()))
            Membership.CreateUser(login, "Secret#123", login & "@example.test", "NOQUESTIONSET", "answer1", True, Nothing, Nothing)
            ' The principal is set before CurrentUser is read, so the id returned belongs to the
            ' user just created.
            HttpContext.Current.User = New GenericPrincipal(New GenericIdentity(login), New String() {})
            Return UserInfoManager.CurrentUser.Id
        End Function

        Private Shared Function AddNode(processId As Integer, classId As String, title As String) As Node
            Dim item As New Node With {.ProcessId = processId, .ModuleGuid = classId, .Title = title,
                                       .Ports = {New NodePort With {.IsInputPort = True, .Title = "in"},
                                                 New NodePort With {.IsInputPort = False, .Title = "out"}}}
            ' Link reads port ids from the returned object, so it relies on Create filling in the
            ' ids of the node and its ports.
            Services.Processo.Configuration.Node.Create(item)
            Return item
        End Function

        Private Shared Sub Link(origin As Node, destination As Node, Optional title As String = Nothing)
            ' Uses the origin's first output port and the destination's first input port. First
            ' throws when a node has no port of that direction.
            Dim item As New NodeLink With {.OriginPortId = origin.Ports.First(Function(p) Not p.IsInputPort).Id,
                                           .DestinationPortId = destination.Ports.First(Function(p) p.IsInputPort).Id,
                                           .Title = title}
            Services.Processo.Configuration.NodeLink.Create(item)
        End Sub

        ''' <summary>
        ''' Start point, request step, decision "Aprovar" on it leading to the approval step.
        ''' </summary>
        Private Shared Function DesignProcess() As WFO.Processo
            Dim proc As New WFO.Processo With {.Nome = "Compra " & Guid.NewGuid().ToString("N").Substring(0, 6), .AreaId = 1, .Ativo = True}
            Services.Processo.Create(proc)
            Dim start As Node = AddNode(proc.Id, Constantes.ClassIds.Inicio, "Início")
            Dim request As Node = AddNode(proc.Id, Constantes.ClassIds.Etapa, "Pedido")
            Dim decision As Node = AddNode(proc.Id, Constantes.ClassIds.Decisao, "Aprovar")
            Dim approval As Node = AddNode(proc.Id, Constantes.ClassIds.Etapa, "Aprovação")
            Link(start, request)
            Link(request, decision)
            ' Only the decision's outgoing link has a title, naming the outcome that leads to the
            ' approval step.
            Link(decision, approval, "Aprovado")
            Return proc
        End Function

        <Fact>
        Public Sub NodesOfTwoScopesAreNotLinked()
            SignIn()
            Dim proc As New WFO.Processo With {.Nome = "Escopos " & Guid.NewGuid().ToString("N").Substring(0, 6), .AreaId = 1}
            Services.Processo.Create(proc)
            Dim first As New Node With {.ProcessId = proc.Id, .ModuleGuid = Constantes.ClassIds.Etapa, .Title = "A", .Scope = "sub1",
                                        .Ports = {New NodePort With {.IsInputPort = False, .Title = "out"}}}
            Dim second As New Node With {.ProcessId = proc.Id, .ModuleGuid = Constantes.ClassIds.Etapa, .Title = "B", .Scope = "sub2",
                                         .Ports = {New NodePort With {.IsInputPort = True, .Title = "in"}}}
            Services.Processo.Configuration.Node.Create(first)
            Services.Processo.Configuration.Node.Create(second)

            ' Each node has only the port Link needs, so the differing scopes alone make the link
            ' fail.
            Assert.Throws(Of DrataVia.WFWorkflow.Domain.NodeLink.NodeScopeConflictException)(Sub() Link(first, second))
            ' The refused link leaves no events listed for the process.
            Assert.Empty(Services.Processo.Configuration.Evento.List(proc.Id))
        End Sub

        <Fact>
        Public Sub InactiveProcessStartsNoItem()
            Dim userId As Integer = SignIn()
            ' The process is reloaded through GetInfo before being changed, and Update stores
            ' Ativo = False.
            Dim proc As WFO.Processo = Services.Processo.GetInfo(DesignProcess().Id)
            proc.Ativo = False
            Services.Processo.Update(proc)

            Dim mgr As New Services.Manager(userId, Constantes.InterfaceType.API)
            ' ThrowsAny accepts any exception type, so only the message INACTIVE is checked.
            Assert.Equal("INACTIVE", Assert.ThrowsAny(Of Exception)(Sub() mgr.CreateItem(userId, proc.Id, 0)).Message)
        End Sub

        <Fact>
        Public Sub AStepMadeContinuousChainsItsProcess()
            SignIn()
            Dim proc As WFO.Processo = DesignProcess()
            ' A newly designed process has no chained steps. The step named Pedido comes from the
            ' Etapa node with that title.
            Assert.False(DrataVia.WFWorkflow.Domain.Processo.HasChainedSteps(proc.Id))

            Dim request As EtapaProcesso = Services.Processo.Configuration.Etapa.List(proc.Id).Single(Function(s) s.Nome = "Pedido")
            request.ContinuousExec = True
            Services.Processo.Configuration.Etapa.Update(request)

            ' Setting ContinuousExec on that one step and saving it is enough to make the process
            ' report chained steps.
            Assert.True(DrataVia.WFWorkflow.Domain.Processo.HasChainedSteps(proc.Id))
        End Sub

    End Class

End Namespace
