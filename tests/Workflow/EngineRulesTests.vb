' Checks the settings and services behind the work area and analytics screens, and two data-source
' paths of forms, against stored data and local HTTP servers. StartedOnARolesStep builds a
' two-step process whose second step is open to a role with one member, starts an item and runs
' the workflow; the analytics tests then list that process's steps, roles and users as the
' signed-in owner. The form tests start an HttpListener on a free loopback port, point a data
' source at it, and check both what the server was asked and what came back into the control or
' table. Several tests only compare enum members, pinning the values the screens' code maps
' between.
Imports System.Net
Imports System.Web.Security
Imports DrataVia.WFWorkflow.Objects
Imports Services = DrataVia.WFWorkflow.Services
Imports Xunit
Imports WFO = DrataVia.WFWorkflow.Objects

Namespace Workflow

    ''' <summary>
    ''' The lists the work area and the analytics open on, which their modules' code-behind (DrataVia.WFWorkflow.UI's WFAreaTrabalho,
    ''' WFAnalytics) picks from the stored start list and the link's list and filter values: tried here at the
    ''' configuration and the services those screens call, their markup being another area's. The analytics'
    ''' steps, roles and users of a process. An old form's list filled from a SOAP service called with the source's
    ''' stored credentials.
    ''' </summary>
    Public Class EngineRulesTests
        Inherits UsersTest

        <Fact>
        Public Sub WorkAreaOpensOnItsConfiguredStartList()
            ' the start list as the work area's settings page stores it: "load inbox" (1)
            Dim contentId As Integer = New Random().Next(100000, 900000)
            ' A random content id keeps these stored settings apart from other runs; the value is
            ' read back after SaveInfo, so the check covers what was stored and not the object in
            ' hand.
            Dim settings = Services.Configuration.AreaDeTrabalho.GetInfo(contentId)
            ' Cast from the raw 1 the settings page stores, so the check also covers which member
            ' that number maps to.
            settings.AcaoInicial = CType(1, AreadeTrabalho.TipoAcaoInicial)
            Services.Configuration.AreaDeTrabalho.SaveInfo(settings)
            Dim stored = Services.Configuration.AreaDeTrabalho.GetInfo(contentId).AcaoInicial

            ' WFAreaTrabalho.GetFilterParams opens INBOX on Itens, MYITEMS on MeusItens, OBSERVERS on Observando
            Assert.Equal(AreadeTrabalho.TipoAcaoInicial.Itens, stored)
            Assert.NotEqual(AreadeTrabalho.TipoAcaoInicial.MeusItens, stored)
            ' a visit without LISTTYPE (0) keeps the stored start list; a link's "tasks", "requests" and "both" open a list
            Assert.NotEqual(Constantes.ListType.Both, CType(0, Constantes.ListType))
            ' Each of these must equal one of the three members the filter branches test, so a
            ' start list picked from a link still lands on a branch; this holds only where the
            ' enum gives them shared values.
            For Each chosen In {AreadeTrabalho.TipoAcaoInicial.Tarefas, AreadeTrabalho.TipoAcaoInicial.Historico, AreadeTrabalho.TipoAcaoInicial.Ambos}
                Assert.Contains(chosen, {AreadeTrabalho.TipoAcaoInicial.Itens, AreadeTrabalho.TipoAcaoInicial.MeusItens, AreadeTrabalho.TipoAcaoInicial.Observando})
            Next
        End Sub

        <Fact>
        Public Sub DashboardLinksCarryTheFilterTheWorkAreaApplies()
            ' the counters' links (WFPendencesOverTime, pendencies) against the work area's filter branches (WFAreaTrabalho.GetFilterParams)
            Assert.Equal(Constantes.FilterType.LateStart, Constantes.FilterType.Vencidas)       ' overdue: due before now
            Assert.Equal(Constantes.FilterType.Overdue, Constantes.FilterType.Hoje)             ' due within today
            Assert.Equal(Constantes.FilterType.WeekToComplete, Constantes.FilterType.EstaSemana)
            Assert.Equal(Constantes.FilterType.MonthToComplete, Constantes.FilterType.ENestaData)
            Assert.Equal(Constantes.FilterType.MyFiles, Constantes.FilterType.MinhasMyRequests) ' the user's own items
            Assert.Equal(Constantes.FilterType.MyFilesToday, Constantes.FilterType.Pendentes)   ' pending over a week
            Assert.Equal(Constantes.FilterType.NoShow, Constantes.FilterType.STAFF)             ' attached to the user
            Assert.Equal(Constantes.FilterType.Unknow, Constantes.FilterType.TEAM)              ' not attached
            ' the plain visit (FILTERTYPE 0) applies none of them: the inbox keeps its unattached items
            Dim branches = {Constantes.FilterType.NoShow, Constantes.FilterType.Unknow, Constantes.FilterType.MyFiles, Constantes.FilterType.MyFilesToday,
                            Constantes.FilterType.Overdue, Constantes.FilterType.WeekToComplete, Constantes.FilterType.MonthToComplete, Constantes.FilterType.LateStart}
            ' AllCases, the plain visit's filter, is none of the branch values.
            Assert.DoesNotContain(Constantes.FilterType.AllCases, branches)
            ' A distinct count equal to the length means no two of the eight branches share a
            ' value, so a link's filter selects exactly one of them.
            Assert.Equal(branches.Length, branches.Distinct().Count())
        End Sub

        ''' <summary>A process "Início" -> "Pedido" whose step is open to a role with one member; the item started.</summary>
        Private Shared Function StartedOnARolesStep(ByRef role As DrataVia.Objects.Interfaces.IRole, ByRef workerId As Integer) As WFO.ItemProcesso
            ' The worker, whose id goes back through workerId, joins the role in a request of its
            ' own.
            Dim worker As String = NewLogin("wfan")
            workerId = CInt(CreateUser(worker, "Secret#123").ProviderUserKey)
            role = NewRole(NewLogin("Analise"))
            NewRequest()
            Roles.AddUserToRole(worker, role.Name)
            ' SignInNewUser leaves a request signed in as a second user, the owner; the services
            ' below run as that user, and the analytics tests read the same current user.
            Dim ownerId As Integer = SignInNewUser("wfa")
            ' A short random suffix keeps process names apart between runs; AreaId 1 is also the
            ' area the item is created in.
            Dim proc As New WFO.Processo With {.Nome = "Analise " & Guid.NewGuid().ToString("N").Substring(0, 6), .AreaId = 1, .Ativo = True, .Gestores = String.Empty}
            Services.Processo.Create(proc)
            ' A start node and a step node; each gets an input and an output port before it is
            ' saved, and the saved ports carry the ids the link needs.
            Dim nodes = {New Node With {.ProcessId = proc.Id, .ModuleGuid = Constantes.ClassIds.Inicio, .Title = "Início"},
                         New Node With {.ProcessId = proc.Id, .ModuleGuid = Constantes.ClassIds.Etapa, .Title = "Pedido"}}
            For Each n In nodes
                n.Ports = {New NodePort With {.IsInputPort = True, .Title = "in"}, New NodePort With {.IsInputPort = False, .Title = "out"}}
                Services.Processo.Configuration.Node.Create(n)
            Next
            ' The link runs from the start node's output port to the step's input port, giving the
            ' process its one path.
            Services.Processo.Configuration.NodeLink.Create(New NodeLink With {.OriginPortId = nodes(0).Ports.First(Function(p) Not p.IsInputPort).Id,
                                                                               .DestinationPortId = nodes(1).Ports.First(Function(p) p.IsInputPort).Id})
            ' The step saved with the second node is found by its title.
            Dim request = Services.Processo.Configuration.Etapa.List(proc.Id).Single(Function(s) s.Nome = "Pedido")
            ' The step's access is an access list, the role id followed by a semicolon, which
            ' opens the step to the role's members.
            request.Acesso = role.Id & ";"
            Services.Processo.Configuration.Etapa.Update(request)
            Dim mgr As New Services.Manager(ownerId, Constantes.InterfaceType.API)
            mgr.CreateItem(ownerId, proc.Id, 0, proc.AreaId, "Pedido de compra", 1)
            ' The item is taken before ExecWorkflow runs it; the analytics tests below then find
            ' it at Pedido.
            Dim item As WFO.ItemProcesso = mgr.CurrentItem.ExecParams.ItemInfo.ItemProcesso
            mgr.ExecWorkflow()
            Return item
        End Function

        <Fact>
        Public Sub AnalyticsListAProcesssStepsRolesAndUsers()
            Dim role As DrataVia.Objects.Interfaces.IRole = Nothing
            Dim workerId As Integer
            Dim item As WFO.ItemProcesso = StartedOnARolesStep(role, workerId)
            ' The owner signed in by StartedOnARolesStep, passed as the user the analytics answer
            ' for.
            Dim me_ As Integer = DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser.Id

            Dim steps = Services.Analytics.ListAnalytics.ListSteps(item.ProcessoId, Nothing, Nothing, Nothing, Nothing, Nothing, True, False, Nothing, True, me_)
            ' Only Pedido comes back, not the start node, and it counts the one item.
            Dim stepRow = Assert.Single(steps)
            Assert.Equal("Pedido", stepRow.StepName)
            Assert.Equal(1, stepRow.ItemsCount)

            Dim roleRow = Assert.Single(Services.Analytics.ListAnalytics.ListRoles(role.Name, Nothing, Nothing, Nothing, Nothing, True, False, Nothing, True, me_))
            Assert.Equal(role.Id, roleRow.RoleId)
            ' The item may count as attached to a user or as unattached, so the sum is checked
            ' rather than either column.
            Assert.Equal(1, roleRow.AttachedItemCount + roleRow.UnattachedItemCount)
            Assert.Contains(roleRow.Users, Function(u) u.Id = workerId)

            ' The worker appears both among the role's users and in the overall user list.
            Assert.Contains(Services.Analytics.ListAnalytics.ListRoleUsers(role.Id, Nothing, Nothing, Nothing, Nothing, Nothing, True, False, Nothing, True, me_),
                            Function(u) u.UserId = workerId)
            Assert.Contains(Services.Analytics.ListAnalytics.ListUsers(Nothing, Nothing, Nothing, Nothing, Nothing, True, False, Nothing, True, me_),
                            Function(u) u.UserId = workerId)
        End Sub

        <Fact>
        Public Sub AnalyticsStepsSearchedByANameNoStepHasListNone()
            Dim role As DrataVia.Objects.Interfaces.IRole = Nothing
            Dim workerId As Integer
            Dim item As WFO.ItemProcesso = StartedOnARolesStep(role, workerId)
            Dim me_ As Integer = DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser.Id

            ' A lower-case fragment of Pedido finds the step, so the search matches part of the
            ' name regardless of case.
            Assert.Single(Services.Analytics.ListAnalytics.ListSteps(item.ProcessoId, "pedi", Nothing, Nothing, Nothing, Nothing, True, False, Nothing, True, me_))
            Dim none = Services.Analytics.ListAnalytics.ListSteps(item.ProcessoId, "no such step", Nothing, Nothing, Nothing, Nothing, True, False, Nothing, True, me_)
            ' A search with no match may give Nothing or an empty list; either passes.
            Assert.True(none Is Nothing OrElse Not none.Any())
        End Sub

        <Fact>
        Public Sub AnalyticsRowsOfOneItemAtTwoStepsAreTwoRows()
            ' one item's step rows at two of its steps: the same item name, each row its own ANS_N_ID
            Dim first As New WFO.Analytics.AnalyticsStepItems With {.Id = 1, .ItemName = "Compra 7", .StepId = 10}
            ' Same item name as the first row, with another Id and StepId.
            Dim second As New WFO.Analytics.AnalyticsStepItems With {.Id = 2, .ItemName = "Compra 7", .StepId = 11}
            Dim rows As New List(Of WFO.Analytics.AnalyticsStepItems) From {first, second}

            ' List.Remove removes the first element that Equals its argument; if rows were equal
            ' by item name it would take first and leave second, and the check below would fail.
            rows.Remove(second)
            Assert.Same(first, Assert.Single(rows))
        End Sub

        <Fact>
        Public Sub AnalyticsOpenedFromAProcessLinkOpensTheProcessesList()
            ' WFAnalytics.LoadItemConfig: the link's LISTTYPE (a process link: Processes) picks the start list, which
            ' WFAnalytics.GetFilterParams turns into a list type
            Dim fromLink As Constantes.AnalyticsType = CType(1, Constantes.AnalyticsType)
            ' The raw 1 a process link sends must be the Process member, not Item.
            Assert.Equal(Constantes.AnalyticsType.Process, fromLink)
            Assert.NotEqual(Constantes.AnalyticsType.Item, fromLink)
            ' ProcessSelectMyProcess and Processo must share a value, so the start list from a
            ' process link opens the processes list.
            Assert.Equal(Analytics.TipoAcaoInicial.ProcessSelectMyProcess, Analytics.TipoAcaoInicial.Processo)
            ' the processes list binds its grid; SLA is a list type of its own that binds none
            Assert.NotEqual(Constantes.AnalyticsType.SLA, Constantes.AnalyticsType.Process)
            ' a filtered link (Consultar) opens a list too
            Assert.NotEqual(Analytics.TipoAcaoInicial.Nenhuma, Analytics.TipoAcaoInicial.Consultar)
        End Sub

        ''' <summary>The page that holds an old (SelbeRa) form's controls and its data sources.</summary>
        Public Class FormHost
            Inherits System.Web.UI.Control
            Implements System.Web.UI.INamingContainer
            Public Property XmlDataSources As Hashtable
        End Class

        <Fact>
        Public Sub OldFormListIsFilledFromASoapSourceWithItsStoredBasicCredentials()
            ' Port 0 lets the system pick a free loopback port; the probe stops at once so
            ' HttpListener can bind that port.
            Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
            ' The Basic credential as the form designer stores it: user and password joined by a
            ' colon, base64-encoded; the server compares the Authorization header against the same
            ' value.
            Dim credential As String = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("ana:segredo"))
            Dim authorized As New Concurrent.ConcurrentQueue(Of String)
            Dim listener As New HttpListener
            listener.Prefixes.Add($"http://127.0.0.1:{port}/")
            listener.Start()
            ' The server runs on a task of its own; GetContext throws once listener.Stop is
            ' called, and the empty Catch ends the task.
            Threading.Tasks.Task.Run(
                Sub()
                    Try
                        While listener.IsListening
                            Dim ctx As HttpListenerContext = listener.GetContext()
                            ' a service behind Basic authentication
                            If ctx.Request.Headers("Authorization") <> "Basic " & credential Then
                                ' A 401 with a WWW-Authenticate challenge lets a client that sends
                                ' credentials only when challenged retry with them; this request
                                ' is not recorded.
                                ctx.Response.StatusCode = 401
                                ctx.Response.AddHeader("WWW-Authenticate", "Basic realm=""cidades""")
                                ctx.Response.Close()
                                Continue While
                            End If
                            ' Only requests that carried the credential reach here, recorded by
                            ' HTTP method.
                            authorized.Enqueue(ctx.Request.HttpMethod)
                            ' A POST is the SOAP call and gets an envelope whose GetCityResult is
                            ' Porto; any other method, such as the fetch of the service
                            ' description, gets the WSDL.
                            Dim body As Byte() = Text.Encoding.UTF8.GetBytes(If(ctx.Request.HttpMethod = "POST",
                                "<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body><GetCityResponse xmlns=""http://tempuri.org/""><GetCityResult>Porto</GetCityResult></GetCityResponse></soap:Body></soap:Envelope>",
                                Wsdl(port)))
                            ctx.Response.ContentType = "text/xml"
                            ctx.Response.OutputStream.Write(body, 0, body.Length)
                            ctx.Response.Close()
                        End While
                    Catch ex As Exception
                    End Try
                End Sub)
            Try
                ' The data sources load within a signed-in request that has the application path.
                SignInNewUser("wfs")
                Dim host As New FormHost()
                ' The drop-down's ID, Cidade, is the element name under Objetos in the control
                ' settings, which is how those settings reach this control.
                Dim city As New DrataVia.SelbeRa.Toolbox.Web.UI.DropDownList With {.ID = "Cidade"}
                Dim form As New DrataVia.SelbeRa.Toolbox.Web.UI.FormsControl()
                host.Controls.Add(city)
                host.Controls.Add(form)
                ' the form's data source and control settings as the form designer saves them (mode 1: Basic)
                form.XmlSource = $"<DATASOURCES><DATASOURCE NAME=""GetCity (0)"" TYPE=""WEBSERVICE"" URL=""http://127.0.0.1:{port}/cities.asmx"" AUTHENTICATIONMODE=""1"" CREDENTIAL=""{credential}"" PARAMETERS="""" /></DATASOURCES>"
                ' The control settings name the data source by its NAME, GetCity (0), with a
                ' String output.
                form.XmlConfig = "<ControlConfig><Objetos><Cidade><Procedure><NomeProcedure>GetCity (0)</NomeProcedure><ParametroSaidaValue>String</ParametroSaidaValue></Procedure></Cidade></Objetos></ControlConfig>"

                form.LoadDataSources()

                ' A POST among the authorized requests shows the SOAP call itself carried the
                ' stored credential, not just the fetch of the description.
                Assert.Contains("POST", authorized)
                ' Porto, taken from the SOAP answer, is now an item value of the drop-down.
                Assert.Contains(city.Items.Cast(Of System.Web.UI.WebControls.ListItem)(), Function(i) i.Value = "Porto")
            Finally
                ' Stopping the listener also ends the server task, whether the test passed or
                ' failed.
                listener.Stop()
            End Try
        End Sub

        <Fact>
        Public Sub OldFormChoiceWithAnAmpersandStillDrivesItsPanel()
            NewRequest()
            ' an old form's choice "P&D" whose panel shows only while it is chosen, as the form designer saves it
            Dim page As New System.Web.UI.HtmlControls.HtmlForm()
            Dim choice As New DrataVia.SelbeRa.Toolbox.Web.UI.RadioButtonList With {.ID = "Setor"}
            ' The item's value holds a raw ampersand; the XML settings write it as &amp;, which
            ' parses back to P&D, so the two match and the dependency applies.
            choice.Items.Add(New System.Web.UI.WebControls.ListItem("P&D", "P&D"))
            Dim panel As New DrataVia.SelbeRa.Toolbox.Web.UI.DIV With {.ID = "divPesquisa"}
            page.Controls.Add(choice)
            page.Controls.Add(panel)
            Dim config As New System.Xml.XmlDocument()
            config.LoadXml("<ControlConfig><Objetos><Setor><Items><Item Value=""P&amp;D"" DependencyValue=""divPesquisa"" DependencyCheck=""True"" /></Items></Setor></Objetos></ControlConfig>")

            ' No item is selected, so the dependency on divPesquisa, with DependencyCheck True,
            ' hides the panel.
            DrataVia.SelbeRa.Toolbox.Web.UI.FormsControl.ApplyDependencies(choice, choice.GetType(), config, config.SelectNodes("//Objetos/Setor/Items/Item"))

            ' not chosen: its panel is hidden
            Assert.False(panel.Visible)
        End Sub

        <Fact>
        Public Sub MobileFormRestSourceReadsTheServicesJsonRows()
            ' A free loopback port, picked as in the SOAP test.
            Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
            Dim asked As New Concurrent.ConcurrentQueue(Of String)
            Dim listener As New HttpListener
            listener.Prefixes.Add($"http://127.0.0.1:{port}/")
            listener.Start()
            Threading.Tasks.Task.Run(
                Sub()
                    Try
                        While listener.IsListening
                            Dim ctx As HttpListenerContext = listener.GetContext()
                            ' Each request's path and query are recorded, so the check below sees
                            ' both how many calls were made and the query string they carried.
                            asked.Enqueue(ctx.Request.Url.PathAndQuery)
                            ' The reply is a JSON array of objects; each object becomes a table
                            ' row with a city column.
                            Dim body As Byte() = Text.Encoding.UTF8.GetBytes("[{""id"":1,""city"":""Porto""},{""id"":2,""city"":""Braga""}]")
                            ctx.Response.ContentType = "application/json"
                            ctx.Response.OutputStream.Write(body, 0, body.Length)
                            ctx.Response.Close()
                        End While
                    Catch ex As Exception
                    End Try
                End Sub)
            Try
                ' a REST source as a mobile form (SELVILOR.Alvitix.Engine's FormExecution.LoadDataSources) runs it, with a field's value
                Dim source As New SELVILOR.Alvitix.Objects.RestDS With {.Title = "Cidades", .EndPointUrl = $"http://127.0.0.1:{port}/cities"}
                ' The parameter's ExecValue is sent as a query string parameter under its name.
                Dim table = source.ExecuteDataSource(New List(Of SELVILOR.Alvitix.Objects.DataSource.Parameter) From {
                    New SELVILOR.Alvitix.Objects.DataSource.Parameter With {.Name = "country", .ExecValue = "PT"}})

                ' Exactly one request, with country=PT appended to the endpoint's path.
                Assert.Equal({"/cities?country=PT"}, asked)
                ' The rows keep the order of the JSON array.
                Assert.Equal({"Porto", "Braga"}, table.Rows.Cast(Of System.Data.DataRow).Select(Function(r) CStr(r("city"))))
            Finally
                listener.Stop()
            End Try
        End Sub

        ''' <summary>
        ''' A WSDL for one document/literal operation, GetCity, with no inputs and a string result;
        ''' its address points back at the test listener's port, so calls built from it reach the
        ''' same server.
        ''' </summary>
        Private Shared Function Wsdl(port As Integer) As String
            Return $"<?xml version=""1.0"" encoding=""utf-8""?>
<wsdl:definitions xmlns:soap=""http://schemas.xmlsoap.org/wsdl/soap/"" xmlns:s=""http://www.w3.org/2001/XMLSchema"" xmlns:tns=""http://tempuri.org/"" targetNamespace=""http://tempuri.org/"" xmlns:wsdl=""http://schemas.xmlsoap.org/wsdl/"">
  <wsdl:types><s:schema elementFormDefault=""qualified"" targetNamespace=""http://tempuri.org/"">
    <s:element name=""GetCity""><s:complexType /></s:element>
    <s:element name=""GetCityResponse""><s:complexType><s:sequence><s:element minOccurs=""0"" maxOccurs=""1"" name=""GetCityResult"" type=""s:string"" /></s:sequence></s:complexType></s:element>
  </s:schema></wsdl:types>
  <wsdl:message name=""GetCitySoapIn""><wsdl:part name=""parameters"" element=""tns:GetCity"" /></wsdl:message>
  <wsdl:message name=""GetCitySoapOut""><wsdl:part name=""parameters"" element=""tns:GetCityResponse"" /></wsdl:message>
  <wsdl:portType name=""CitiesSoap""><wsdl:operation name=""GetCity""><wsdl:input message=""tns:GetCitySoapIn"" /><wsdl:output message=""tns:GetCitySoapOut"" /></wsdl:operation></wsdl:portType>
  <wsdl:binding name=""CitiesSoap"" type=""tns:CitiesSoap""><soap:binding transport=""http://schemas.xmlsoap.org/soap/http"" />
    <wsdl:operation name=""GetCity""><soap:operation soapAction=""http://tempuri.org/GetCity"" style=""document"" /><wsdl:input><soap:body use=""literal"" /></wsdl:input><wsdl:output><soap:body use=""literal"" /></wsdl:output></wsdl:operation>
  </wsdl:binding>
  <wsdl:service name=""Cities""><wsdl:port name=""CitiesSoap"" binding=""tns:CitiesSoap""><soap:address location=""http://127.0.0.1:{port}/cities.asmx"" /></wsdl:port></wsdl:service>
</wsdl:definitions>"
        End Function

    End Class

End Namespace
