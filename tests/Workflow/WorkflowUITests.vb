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
    ''' The process designer's services of the workflow UI (064): LorvavexServicesController locks a process
    ''' for its editor and saves the designed nodes only while that user holds the lock.
    ''' </summary>
    Public Class WorkflowUITests
        Implements IDisposable

        Shared Sub New()
            If AppDomain.CurrentDomain.GetData(".appVPath") Is Nothing Then
                AppDomain.CurrentDomain.SetData(".appVPath", "/")
                AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            HttpContext.Current = Nothing
        End Sub

        ''' <summary>A new user, signed in on a new request; returns its login.</summary>
        Private Shared Function SignIn() As String
            Dim login As String = "ui" & Guid.NewGuid().ToString("N").Substring(0, 10)
            HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/default.ashx", ""), New HttpResponse(New StringWriter()))
            Membership.CreateUser(login, "Secret#123", login & "@example.test", "NOQUESTIONSET", "answer1", True, Nothing, Nothing)
            HttpContext.Current.User = New GenericPrincipal(New GenericIdentity(login), New String() {})
            Return login
        End Function

        Private Shared Function NewProcess() As WFO.Processo
            Dim proc As New WFO.Processo With {.Nome = "Desenho " & Guid.NewGuid().ToString("N").Substring(0, 6), .AreaId = 1, .Ativo = True}
            Services.Processo.Create(proc)
            Return proc
        End Function

        Private Shared Function NewStep(title As String) As Node
            Return New Node With {.ModuleGuid = Constantes.ClassIds.Etapa, .Title = title,
                                  .Ports = {New NodePort With {.IsInputPort = True, .Title = "in"},
                                            New NodePort With {.IsInputPort = False, .Title = "out"}}}
        End Function

        Private Shared Function Content(result As ActionResult) As String
            Return CType(result, ContentResult).Content
        End Function

        <Fact>
        Public Sub SaveNodeStoresTheStepOfTheProcessItsEditorLocked()
            SignIn()
            Dim proc As WFO.Processo = NewProcess()
            Dim code As String = DrataVia.Library.Encryption.EncNumber(proc.Id)
            Dim controller As New LorvavexServicesController()

            Assert.Contains("true", Content(controller.LockProcess(code)))
            Assert.NotEqual("null", Content(controller.SaveNode(code, NewStep("Revisão"))))

            Dim saved = Services.Processo.Configuration.Node.List(proc.Id)
            Assert.Contains(saved, Function(n) n.Title = "Revisão" AndAlso n.Id > 0)
        End Sub

        <Fact>
        Public Sub SaveNodeIsRefusedWhileTheProcessIsNotLocked()
            SignIn()
            Dim proc As WFO.Processo = NewProcess()
            Dim before As Integer = Services.Processo.Configuration.Node.List(proc.Id).Count()

            Dim result As String = Content(New LorvavexServicesController().SaveNode(DrataVia.Library.Encryption.EncNumber(proc.Id), NewStep("Fora")))

            Assert.Equal("null", result)
            Assert.Equal(before, Services.Processo.Configuration.Node.List(proc.Id).Count())
        End Sub

        <Fact>
        Public Sub OnlyTheUserHoldingTheLockReleasesIt()
            SignIn()
            Dim proc As WFO.Processo = NewProcess()
            Dim code As String = DrataVia.Library.Encryption.EncNumber(proc.Id)
            Assert.Contains("true", Content(New LorvavexServicesController().LockProcess(code)))

            SignIn()
            Assert.Contains("false", Content(New LorvavexServicesController().UnlockProcess(code)))
            Assert.True(Services.Processo.GetInfo(proc.Id).Edicao)
        End Sub

        <Fact>
        Public Sub StartItemCreatesTheItemForTheUserOfTheRequest()
            Dim login As String = SignIn()
            Dim proc As WFO.Processo = NewProcess()
            Dim code As String = DrataVia.Library.Encryption.EncNumber(proc.Id)
            Dim controller As New LorvavexServicesController()
            controller.LockProcess(code)
            Dim start As New Node With {.ModuleGuid = Constantes.ClassIds.Inicio, .Title = "Início",
                                        .Ports = {New NodePort With {.IsInputPort = False, .Title = "out"}}}
            Dim request As Node = NewStep("Pedido")
            controller.SaveNode(code, start)
            controller.SaveNode(code, request)
            controller.SaveLink(code, New NodeLink With {.OriginPortId = start.Ports.First().Id, .DestinationPortId = request.Ports.First(Function(p) p.IsInputPort).Id})
            If Not Services.Processo.Configuration.SLA.List().Any() Then
                Services.Processo.Configuration.SLA.Create(New WFO.EtapaSla With {.Nome = "Normal", .Cor = "green", .Ordem = 1, .Ativo = True})
            End If
            ' an item started without a priority takes the first one of the common list (process 1)
            If Not Services.Configuration.Prioridade.List().Any() Then
                Services.Configuration.Prioridade.Create(New WFO.Prioridade With {.ProcessoId = 1, .Titulo = "Normal", .Valor = 1})
            End If

            Dim result As String = Content(controller.StartItem(New LorvavexItemStart With {
                .Login = login, .UserPWD = DrataVia.Library.Encryption.Encrypt("Secret#123"), .ProcessId = proc.Id}))

            Assert.Contains("""StatusCode"":200", result)
            Assert.DoesNotContain("""ItemId"":0", result)
        End Sub

        <Fact>
        Public Sub StartItemRefusesAWrongPassword()
            Dim login As String = SignIn()
            Dim result As String = Content(New LorvavexServicesController().StartItem(New LorvavexItemStart With {
                .Login = login, .UserPWD = DrataVia.Library.Encryption.Encrypt("wrong"), .ProcessId = NewProcess().Id}))
            Assert.Contains("""StatusCode"":403", result)
        End Sub

        <Fact>
        Public Sub AccessListStringCodesUsersGroupsAndRolesAndSkipsMissingOnes()
            Dim users As Identity() = {New Identity With {.Id = 5, .IdentityType = "u"}, Nothing,
                                       New Identity With {.Id = 3, .IdentityType = String.Empty},
                                       New Identity With {.Id = 7, .IdentityType = "p"}}
            Assert.Equal("u5;3;p7", users.ToAccessListString())
            Assert.Null(New Identity() {}.ToAccessListString())
            Assert.Null(" ".ToAccessList())
        End Sub

    End Class

End Namespace
