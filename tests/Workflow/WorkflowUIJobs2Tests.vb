Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Security.Principal
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI.WebControls
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.UI
Imports Services = DrataVia.WFWorkflow.Services
Imports Xunit
Imports WFO = DrataVia.WFWorkflow.Objects

Namespace Workflow

    ''' <summary>
    ''' More jobs of the workflow UI (DrataVia.WFWorkflow.UI): a process exported and imported back through the import page, and
    ''' restored from a restore point (made by its activation in the designer) through the restore page, as the
    ''' site serves them; the process map drawn as an image, and the marker map's settings control served from the services
    ''' assembly; a marker's values listed through the remoting service; a message posted on an item and listed in the social
    ''' view; the mobile web app's login.
    ''' </summary>
    Public Class WorkflowUIJobs2Tests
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

        ''' <summary>
        ''' A new user, signed in on a new request of the site at the application's path (a worker request, so
        ''' Request.ApplicationPath and MapPath answer as in the site); returns its id.
        ''' </summary>
        Private Shared Function SignIn(Optional query As String = "", Optional login As String = Nothing) As Integer
            login = If(login, "uj" & Guid.NewGuid().ToString("N").Substring(0, 10))
            HttpContext.Current = New HttpContext(New Hosting.SimpleWorkerRequest("default.aspx", query, New StringWriter()))
            If Membership.GetUser(login) Is Nothing Then
                Membership.CreateUser(login, "Secret#123", login & "@example.test", "NOQUESTIONSET", "answer1", True, Nothing, Nothing)
            End If
            HttpContext.Current.User = New GenericPrincipal(New GenericIdentity(login), New String() {})
            Return UserInfoManager.CurrentUser.Id
        End Function

        Private Shared Function AddNode(processId As Integer, classId As String, title As String) As Node
            Dim item As New Node With {.ProcessId = processId, .ModuleGuid = classId, .Title = title,
                                       .Ports = {New NodePort With {.IsInputPort = True, .Title = "in"},
                                                 New NodePort With {.IsInputPort = False, .Title = "out"}}}
            Services.Processo.Configuration.Node.Create(item)
            Return item
        End Function

        ''' <summary>Start point leading to the step "Pedido", whose decision "Aprovar" leads to "Aprovação".</summary>
        Private Shared Function DesignProcess(Optional areaId As Integer = 1) As WFO.Processo
            Dim proc As New WFO.Processo With {.Nome = "Jobs " & Guid.NewGuid().ToString("N").Substring(0, 6), .AreaId = areaId, .Ativo = True, .Alias = "jobs"}
            Services.Processo.Create(proc)
            Dim nodes = {AddNode(proc.Id, Constantes.ClassIds.Inicio, "Início"), AddNode(proc.Id, Constantes.ClassIds.Etapa, "Pedido"),
                         AddNode(proc.Id, Constantes.ClassIds.Decisao, "Aprovar"), AddNode(proc.Id, Constantes.ClassIds.Etapa, "Aprovação")}
            For i As Integer = 0 To 2
                Services.Processo.Configuration.NodeLink.Create(New NodeLink With {.OriginPortId = nodes(i).Ports.First(Function(p) Not p.IsInputPort).Id,
                                                                                   .DestinationPortId = nodes(i + 1).Ports.First(Function(p) p.IsInputPort).Id,
                                                                                   .Title = If(i = 2, "Aprovado", Nothing)})
            Next
            Return Services.Processo.GetInfo(proc.Id)
        End Function

        <Fact>
        Public Sub ExportedProcessIsImportedAsANewProcessThroughTheImportPage()
            Dim area = NewArea("Processos")
            SignIn()
            Dim proc As WFO.Processo = DesignProcess(area.Id)
            ' the export as the process's restore point writes it
            Dim package As String = Services.Processo.Import.CreateRestorePoint(proc.Id, "IMPORT")
            Assert.True(File.Exists(package), package)

            ' the import page: the package uploaded; the process of the same identifier is offered for update, the
            ' user picks "add new", confirms, names the new process and imports it
            Dim page As New Browser(UserInfoManager.CurrentUser.Login)
            page.Open("WFAdmin/WFWorkflow/ProcessoImport.aspx", "AREAID=" & HttpUtility.UrlEncode(DrataVia.Library.Encryption.EncNumber(area.Id)))
            page.Upload("fuarquivo", IO.Path.GetFileName(package), IO.File.ReadAllBytes(package)).Click("btnUploadOk")
            Assert.Contains(proc.Nome, page.Text)
            page.Set("lstProcesses", "0").Click("btnokUpdate")
            page.Click("btnConfirmOk")
            Dim name As String = proc.Nome & " B"
            page.Set("txtName", name).Click("btnOKImport")

            DrataVia.Library.CacheManagement.ClearAllCache()
            Dim imported = Services.Processo.List(area.Id, False).Cast(Of WFO.Processo)().Single(Function(p) p.Nome = name)
            Assert.NotEqual(proc.Id, imported.Id)
            Assert.Contains(name, page.Text)
            Assert.Contains(Services.Processo.Configuration.Etapa.List(imported.Id), Function(s) s.Nome = "Aprovação")
        End Sub

        <Fact>
        Public Sub RestorePageBringsBackTheProcessOfARestorePoint()
            SignIn()
            Dim proc As WFO.Processo = DesignProcess(NewArea("Processos").Id)
            ' an activity with an attachment, removed after the restore point
            Dim notice = AddNode(proc.Id, "368BE043-E052-4e8e-A6A8-1B242960EEC8", "Aviso")
            Dim activity = Services.Processo.Configuration.Atividade.List(proc.Id).Single()
            DrataVia.DataMapper.DBContext.AddItem(New AtividadeAnexo With {.Nome = "Contrato", .AliasAnexo = "contrato", .Atividade = activity})
            ' the restore point the site makes when the process is activated in the designer
            Dim page As New Browser(UserInfoManager.CurrentUser.Login)
            Dim code As String = HttpUtility.UrlEncode(DrataVia.Library.Encryption.EncNumber(proc.Id))
            page.Service("LorvavexServices/LockProcess/" & code, "{}")
            Dim drawn = Newtonsoft.Json.Linq.JObject.Parse(page.Service("LorvavexServices/Process/" & code))
            For Each readOnlyPart In {"Items", "Priorities", "DateCreated", "DateChanged"}
                drawn.Remove(readOnlyPart)
            Next
            drawn("IsActiveButtonClick") = True
            page.Service("LorvavexServices/Process", drawn.ToString())
            Services.Processo.Configuration.Node.Delete(notice.Id)
            ' a step renamed after the restore point
            Dim request = Services.Processo.Configuration.Etapa.List(proc.Id).Single(Function(s) s.Nome = "Pedido")
            request.Nome = "Pedido alterado"
            Services.Processo.Configuration.Etapa.Update(request)

            ' the restore page: the restore point chosen from its list (which posts back), then confirmed
            page.Open("WFAdmin/WFWorkflow/ProcessoRestore.aspx", "ID=" & code)
            Dim choice As String = HttpUtility.HtmlDecode(Regex.Match(page.Html, "<option value=""([^""]+)"">[^<]*</option>").Groups(1).Value)
            Assert.EndsWith(".wex", choice)
            page.Set("ddlpoints", choice).PostBack("ddlpoints")
            page.Click("btnConfirmOk")

            DrataVia.Library.CacheManagement.ClearAllCache()
            Assert.Contains(proc.Nome, page.Text)
            Assert.Equal("Pedido", Services.Processo.Configuration.Etapa.GetInfo(request.Id).Nome)
            ' the activity is back under its saved id (its attachment went through wrest_RestoreActivityAtt)
            Assert.Equal("Aviso", Services.Processo.Configuration.Atividade.GetInfo(activity.Id).Nome)
        End Sub

        <Fact>
        Public Sub TheProcessMapIsDrawnAsAnImage()
            SignIn()
            Dim proc As WFO.Processo = DesignProcess()
            ' an activity of a step module: the map draws the nodes of the process's modules
            AddNode(proc.Id, "368BE043-E052-4e8e-A6A8-1B242960EEC8", "Aviso")
            ' a view of the process's map provider, as the GPS settings page adds one (its settings left as they come)
            Dim provider As String = Services.GPSViewProvider.List(proc.Id).First().Identifier

            Dim map = Services.GPS.PreviewGPS(proc.Id, provider, String.Empty, Services.GPS.ViewRenderMode.Image)

            Assert.StartsWith("image/", map.info.ContentType)
            Assert.True(map.GPS.Length > 0)
        End Sub

        <Fact>
        Public Sub TheMarkerMapsSettingsControlIsServedFromTheServicesAssembly()
            ' MarkerGPSProviderBase.CreateConfigurator loads it by this path, which LorvavexAppLoader's provider serves
            Dim path As String = "~/EmbeddedResource/DrataVia.WFWorkflow.Services/DrataVia.WFWorkflow.Services.MarkerGPSConfig.ascx"
            Assert.Equal(GetType(Services.MarkerGPSConfig).FullName, SiteHost.Current.CompiledClass(path))
        End Sub

        ''' <summary>A site whose DrataVia/Remoting names the remoting service (tests/DataAccess/RemotingClient.config).</summary>
        Public Class MarkersClient
            Inherits MarshalByRefObject

            Public Function PossibleValues(processId As Integer, markerName As String) As Object()
                Dim values = Services.Listagens.Markers.ListPossibleValues(New List(Of Integer) From {processId}, markerName)
                Dim remote As Boolean = Runtime.Remoting.RemotingServices.IsTransparentProxy(New Services.MarkersProxy())
                Return {String.Join("|", values), remote}
            End Function
        End Class

        <Fact>
        Public Sub AMarkersValuesAreListedThroughTheRemotingServiceWhenTheSiteNamesIt()
            SignIn()
            Dim proc As WFO.Processo = DesignProcess()
            Dim name As String = "Fase" & Guid.NewGuid().ToString("N").Substring(0, 6).ToUpper()
            Dim request = Services.Processo.Configuration.Etapa.List(proc.Id).Single(Function(s) s.Nome = "Pedido")
            Services.Configuration.Marker.Create(New WFO.Marker With {.NodeId = Services.Processo.Configuration.Node.List(proc.Id).Single(Function(n) n.Title = "Pedido").Id, .Nome = name, .Valor = "Em pedido", .ProcessId = proc.Id,
                                                                      .Componente = Constantes.ComponenteProcesso.Etapa, .IdComponente = request.Id})
            Using New DataAccess.RemotingServiceFixture()
                Dim setup As New AppDomainSetup With {
                    .ApplicationBase = AppDomain.CurrentDomain.BaseDirectory,
                    .ConfigurationFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RemotingClient.config")}
                Dim domain As AppDomain = AppDomain.CreateDomain("MarkersClient", Nothing, setup)
                Try
                    Dim client = CType(domain.CreateInstanceAndUnwrap(GetType(MarkersClient).Assembly.FullName, GetType(MarkersClient).FullName), MarkersClient)
                    Dim result As Object() = client.PossibleValues(proc.Id, name)
                    Assert.Equal("Em pedido", result(0))
                    Assert.True(CBool(result(1)))
                Finally
                    AppDomain.Unload(domain)
                End Try
            End Using
        End Sub

        <Fact>
        Public Sub MessagePostedOnAnItemIsListedAndCommentedInTheSocialView()
            Dim userId As Integer = SignIn()
            Dim proc As WFO.Processo = DesignProcess()
            Dim mgr As New Services.Manager(userId, Constantes.InterfaceType.API)
            mgr.CreateItem(userId, proc.Id, 0, 1, "Pedido social", 1)
            Dim item As WFO.ItemProcesso = mgr.CurrentItem.ExecParams.ItemInfo.ItemProcesso
            Dim message As New WFO.Mensagens With {.ItemProcessId = item.Id, .ProcessId = proc.Id, .DateCreated = Now.AddMinutes(-1), .SenderId = userId,
                .Message = "Chegou o orçamento", .Subject = "Pedido", .ParentId = 0, .Recipient = "|", .CarbonCopy = "|", .SenderStep = "Pedido"}
            Dim messageId As Integer = Services.Listagens.Mensagens.Save(message)

            Dim posted = Services.Social.List(userId, Now, False, False, False, proc.Id, -1).Single()
            Assert.Equal(messageId, posted.Id)
            Assert.Equal("Chegou o orçamento", posted.Message)

            ' the message's control, as the social list shows it: a comment is added and listed
            Dim control = PageDriver.Build(Of SocialMessage)()
            GetType(SocialMessage).GetProperty("Message", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(control, posted)
            PageDriver.Raise(control, "Page_Load")
            PageDriver.Ctl(Of TextBox)(control, "txtComment").Text = "Aprovado"
            PageDriver.Raise(control, "Comment_Click")
            Dim comments = CType(PageDriver.Ctl(Of Repeater)(control, "rptComments").DataSource, IEnumerable(Of WFO.Social.Message))
            Assert.Equal("Aprovado", comments.Single().Message)
            Assert.Equal(1, Services.Social.List(userId, Now, False, False, False, proc.Id, -1).Single().CommentCount)
        End Sub

        <Fact>
        Public Sub PWALoginSignsInWithThePortalPasswordOnly()
            Dim login As String = "pwa" & Guid.NewGuid().ToString("N").Substring(0, 10)
            SignIn(login:=login)
            HttpContext.Current = New HttpContext(New Hosting.SimpleWorkerRequest("default.aspx", "", New StringWriter()))
            Dim control = PageDriver.Build(Of PWALogin)()
            PageDriver.Ctl(Of TextBox)(control, "txtLogin").Text = login
            PageDriver.Ctl(Of TextBox)(control, "txtpwd").Text = "errada"
            PageDriver.Raise(control, "btnOk_Click")
            Assert.NotEmpty(PageDriver.Ctl(Of Label)(control, "lblMessage").Text)
            Assert.DoesNotContain(FormsAuthentication.FormsCookieName, HttpContext.Current.Response.Cookies.AllKeys)

            PageDriver.Ctl(Of TextBox)(control, "txtpwd").Text = "Secret#123"
            PageDriver.Raise(control, "btnOk_Click")
            Assert.Empty(PageDriver.Ctl(Of Label)(control, "lblMessage").Text)
            Dim ticket = FormsAuthentication.Decrypt(HttpContext.Current.Response.Cookies(FormsAuthentication.FormsCookieName).Value)
            Assert.Equal(login, ticket.Name)
        End Sub

    End Class

End Namespace
