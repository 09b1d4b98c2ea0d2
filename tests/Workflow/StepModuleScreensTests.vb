' Drives the workflow step modules' configuration pages through a Browser signed in as a site
' administrator, and checks what each page stores. Each test first builds, through the services, a
' process with a start node, a step "Pedido" linked from it and a node of the module under test
' (StepNode). It then opens that module's page with the node's encrypted ids (Configure), fills in
' and clicks its controls and, once the page has closed itself, checks the designer's refresh call
' and clears the cache (AssertSaved) before reading the stored configuration back. Outside input
' is built in memory: a loopback HTTP listener that answers REST and SOAP calls (Serve), an xlsx
' workbook and a PDF form. Each test records its process ids so that disposal can delete the
' folders kept for them under the web root's WFContent.
Imports DrataVia.Library
Imports DrataVia.WFWorkflow.Objects
Imports Services = DrataVia.WFWorkflow.Services
Imports Xunit
Imports WFO = DrataVia.WFWorkflow.Objects

Namespace Workflow

    ''' <summary>
    ''' The step modules' screens through the site's markup: a step of a process is configured on its module's
    ''' configuration page (as the designer opens it) and its settings are saved; a step's screen in the item runs.
    ''' </summary>
    Public Class StepModuleScreensTests
        Inherits UsersTest
        Implements IDisposable

        ''' <summary>The step modules' pages admit the site's administrators, whose roles the access provider reads behind the licence (the test's own call).</summary>
        Public Sub New()
            ' xUnit builds a new instance of the class for every test, so this runs before each
            ' test, ahead of any page being opened.
            Licensed(Features.Administration)
        End Sub

        ''' <summary>
        ''' Two folders above the test binaries' base directory, where the site's web folder is
        ''' expected; disposal searches its WFContent folder.
        ''' </summary>
        Private Shared ReadOnly webRoot As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "web")
        ''' <summary>
        ''' Ids of the processes that StepNode created in this test; xUnit disposes each instance
        ''' after its test, so the list only ever holds that one test's processes.
        ''' </summary>
        Private ReadOnly processes As New List(Of Integer)

        ''' <summary>The files the pages kept for the test's processes (their folders under the area's data) go.</summary>
        Private Sub RemoveProcessFiles() Implements IDisposable.Dispose
            ' An empty list, as in a test that never called StepNode, deletes nothing.
            For Each id In processes
                ' Matches folders at any depth whose names end in an underscore and the id padded
                ' to three digits: id 7 gives the pattern "*_007", while id 1234 gives "*_1234"
                ' because the format only pads and never cuts. GetDirectories throws if the
                ' WFContent folder itself is missing.
                For Each folder In IO.Directory.GetDirectories(IO.Path.Combine(webRoot, "WFContent"), "*_" & id.ToString("000"), IO.SearchOption.AllDirectories)
                    ' The recursive delete removes each folder together with everything it holds.
                    IO.Directory.Delete(folder, True)
                Next
            Next
            ' Runs only after the process folders are gone.
            Dispose()
        End Sub

        ''' <summary>An administrator of the site, whom the step modules' pages admit (the admin menu's process list).</summary>
        Protected Shared Function Admin() As Browser
            ' Admin() is called again for each page a test opens, so every Configure call starts
            ' from a Browser of its own.
            Return New Browser(NewAdministrator("sms"))
        End Function

        ''' <summary>A process "Início" -> "Pedido" beside a step of the module; the step's node as the designer saved it.</summary>
        Protected Function StepNode(moduleGuid As String, title As String) As Node
            ' The process, its nodes and its link are created under this signed-in user, before
            ' any page is opened.
            SignInNewUser("smd")
            ' Guid "N" format is 32 hex digits with no hyphens; taking the first six gives names
            ' such as "Modulos 3fa2c1", so processes from different tests and runs do not share a
            ' name.
            Dim proc As New WFO.Processo With {.Nome = "Modulos " & Guid.NewGuid().ToString("N").Substring(0, 6), .AreaId = 1, .Ativo = True}
            Services.Processo.Create(proc)
            ' Recorded at once, so disposal still removes the process's folders if a later step or
            ' assertion fails.
            processes.Add(proc.Id)
            ' Three nodes: the start, the step "Pedido", and the node of the module under test,
            ' which is the only one returned and the one the pages configure.
            Dim nodes = {New Node With {.ModuleGuid = Constantes.ClassIds.Inicio, .Title = "Início"}, New Node With {.ModuleGuid = Constantes.ClassIds.Etapa, .Title = "Pedido"},
                         New Node With {.ModuleGuid = moduleGuid, .Title = title}}
            For Each n In nodes
                n.ProcessId = proc.Id
                ' Every node gets one input and one output port. The link below reads the ports'
                ' Id after Node.Create, so it relies on Create having filled those ids in.
                n.Ports = {New NodePort With {.IsInputPort = True, .Title = "in"}, New NodePort With {.IsInputPort = False, .Title = "out"}}
                Services.Processo.Configuration.Node.Create(n)
            Next
            ' Only start -> "Pedido" is linked: the start's output port feeds the step's input
            ' port, and the module's node is left without links.
            Services.Processo.Configuration.NodeLink.Create(New NodeLink With {.OriginPortId = nodes(0).Ports.First(Function(p) Not p.IsInputPort).Id,
                                                                               .DestinationPortId = nodes(1).Ports.First(Function(p) p.IsInputPort).Id})
            ' The node is read back rather than returned as built, because the built node never
            ' had an ActivityId set, and the tests pass that ActivityId both to the pages and to
            ' the readers of saved settings.
            Return Services.Processo.Configuration.Node.GetInfo(nodes(2).Id)
        End Function

        ''' <summary>Opens the module's configuration page for the step, as the designer's node does.</summary>
        Protected Shared Function Configure(b As Browser, page As String, node As Node) As Browser
            ' ITEMID carries the node's activity, PARTID the node itself and PROCID its process,
            ' each passed through Encryption.EncNumber. For example, the Email test opens
            ' "WFAdmin/WFWorkflow/Modules/Email.aspx" with those three encrypted values.
            Return b.Open("WFAdmin/WFWorkflow/" & page, $"ITEMID={Encryption.EncNumber(node.ActivityId)}&PARTID={Encryption.EncNumber(node.Id)}&PROCID={Encryption.EncNumber(node.ProcessId)}")
        End Function

        ''' <summary>The page closed itself with the designer's refresh of the node; what it saved is read anew.</summary>
        Private Shared Sub AssertSaved(b As Browser, node As Node)
            ' For node 42 of process 7 the markup must contain "CloseAndRefresh(42,'NODE',7);".
            ' The page writes this call only after its save has gone through.
            Assert.Contains($"CloseAndRefresh({node.Id},'NODE',{node.ProcessId});", b.Html)
            ' Must come before the stored settings are read back; otherwise those reads could
            ' return values cached before the page saved.
            CacheManagement.ClearAllCache()
        End Sub

        <Fact>
        Public Sub EmailStepIsConfiguredWithItsRecipientTitleAndText()
            ' The module id passed here decides which module's node is built; the page opened next
            ' must be that module's configuration page.
            Dim node = StepNode("5DA76359-A239-467b-8B94-EDBF05A542B5", "Aviso")
            Dim b = Configure(Admin(), "Modules/Email.aspx", node)
            ' The address only joins the recipient list when btnAdd is clicked. Typing it without
            ' the click would leave the list empty.
            b.Set("txtemail", "ana@example.test").Click("btnAdd")
            b.Set("txttitulo", "Pedido recebido").Change("chkUsePlainText", "on")
            ' btnok saves the title, the plain-text choice and the text together, then closes the
            ' page.
            b.Set("txtPlainText", "O pedido chegou").Click("btnok")

            AssertSaved(b, node)
            Dim saved = DrataVia.WFWorkflow.Modules.Domain.Email.GetInfo(node.ActivityId)
            ' With a single recipient the stored Destinatarios is exactly that address, with no
            ' separator around it.
            Assert.Equal("ana@example.test", saved.Destinatarios)
            Assert.Equal("Pedido recebido", saved.Titulo)
            Assert.True(saved.PlainText)
            Assert.Equal("O pedido chegou", saved.Texto)
        End Sub

        <Fact>
        Public Sub EmailStepTakesARecipientWhoseDomainIsShort()
            Dim node = StepNode("5DA76359-A239-467b-8B94-EDBF05A542B5", "Aviso")
            Dim b = Configure(Admin(), "Modules/Email.aspx", node)
            ' a valid address whose only dot comes right after a one-letter domain name
            b.Set("txtemail", "jo@x.pt").Click("btnAdd")
            b.Set("txttitulo", "Pedido recebido").Change("chkUsePlainText", "on")
            b.Set("txtPlainText", "O pedido chegou").Click("btnok")

            AssertSaved(b, node)
            ' The short-domain address must be stored exactly as typed.
            Assert.Equal("jo@x.pt", DrataVia.WFWorkflow.Modules.Domain.Email.GetInfo(node.ActivityId).Destinatarios)
        End Sub

        <Fact>
        Public Sub DownloadFileStepOffersTheProcesssAttachmentsAndKeepsTheOneChosen()
            ' An attachment is added to the step's own activity below, so the page's list has
            ' something to offer.
            Dim node = StepNode("0E91097C-C199-4C77-8727-65B1A6EA8833", "Baixar")
            ' an activity of the process that makes an attachment, under its alias
            DrataVia.DataMapper.DBContext.AddItem(New WFO.AtividadeAnexo With {.Atividade = Services.Processo.Configuration.Atividade.GetInfo(node.ActivityId),
                                                                              .Nome = "Contrato", .FormatoAnexo = "PDF", .AliasAnexo = "contrato", .TipoAnexoNum = 1})

            Dim b = Configure(Admin(), "Modules/DownloadFile.aspx", node)
            ' The list's value is the attachment's alias "contrato", not its name "Contrato", and
            ' that alias is what the page stores.
            b.Set("lstAttachment", "contrato").Click("btnok")

            AssertSaved(b, node)
            ' AnexoIdentifier holds the alias chosen in the list.
            Assert.Equal("contrato", DrataVia.WFWorkflow.Modules.Domain.DownloadFile.GetInfo(node.ActivityId).AnexoIdentifier)
        End Sub

        <Fact>
        Public Sub DeadlineStepTakesADeadlineWithoutAContextValueAsUserDefined()
            ' The deadline is created before the page is opened, so that the page's lists of steps
            ' and deadlines can offer it.
            Dim node = StepNode("B84B5761-79EC-4773-AF92-9D00E2843DE1", "Prazos")
            ' a deadline of the step "Pedido", as the deadline editor saves it
            Dim request = Services.Processo.Configuration.Etapa.List(node.ProcessId).Single(Function(s) s.Nome = "Pedido")
            ' Empty ParamAcao and Intervalo are given as "" rather than left as Nothing; Valor is
            ' the text "2", not a number.
            Dim prazo As New WFO.Prazo With {.Etapa = request, .Nome = "Resposta", .PrioridadeId = -1, .Tipo = Constantes.TipoPrazo.HorasCorridas, .Valor = "2",
                                             .Acao = Constantes.TipoAcao.Email, .ParamAcao = "", .Intervalo = ""}
            Services.Processo.Configuration.Prazo.Create(prazo)

            Dim b = Configure(Admin(), "Modules/Deadline.aspx", node)
            ' the deadline chosen in its step's list, no context value: the user gives its date when the step runs
            b.Set("lstetapa", request.Id.ToString()).Set("lstprazo", prazo.Id.ToString()).Click("btnadd")

            ' Read straight after btnadd, with no AssertSaved and no btnok, so the add on its own
            ' must store the row. Assert.Single also fails if the row was added twice.
            Dim added = Assert.Single(DrataVia.WFWorkflow.Modules.Domain.Deadline.List(node.ActivityId))
            Assert.Equal(prazo.Id, added.PrazoId)
            ' Null and empty both count as "no context value".
            Assert.True(String.IsNullOrEmpty(added.ValorDinamico))
        End Sub

        <Fact>
        Public Sub SubProcessStepCallsASubProcessWithItsParameters()
            Dim node = StepNode("1D6755CE-6FDB-423F-9DB4-897662DA1BD5", "Chamar compras")
            ' the sub-process "Compras" of the process, whose start takes an id
            Dim start As New Node With {.ProcessId = node.ProcessId, .ModuleGuid = "E673CA71-CA02-48F4-9FAF-701B880E39E2", .Title = "Compras",
                                        .Ports = {New NodePort With {.IsInputPort = False, .Title = "out"}}}
            ' Create fills in the ActivityId of the start node, and the sub-process definition and
            ' the page's list below both use it.
            Services.Processo.Configuration.Node.Create(start)
            ' Parameters holds the names of the parameters the start takes, each followed by ";":
            ' here IDTEXT and id.
            Services.Processo.Configuration.SubProcess.Create(New WFO.SubProcess With {.AtividadeId = start.ActivityId, .ProcessoId = node.ProcessId, .Titulo = "Compras", .Parameters = "IDTEXT;id;"})

            Dim b = Configure(Admin(), "Components/SubProcess.aspx", node)
            ' Changing the selection reloads the page with that sub-process's parameters, so the
            ' value field for "id" exists before it is filled in.
            b.Change("lstSubProcess", start.ActivityId.ToString())
            b.Set("txtTitle", "Compra do pedido").Set("ddlParValue$Input", "%%WFLParams.ItemProcesso.Item.Id%%").Click("btnok")

            AssertSaved(b, node)
            Dim saved = Services.Processo.Configuration.SubProcess.GetInfo(node.ActivityId)
            ' CallAtividade is the activity of the start node chosen in the list.
            Assert.Equal(start.ActivityId, saved.CallAtividade)
            ' Each parameter is stored as name, "þ", value, ";". IDTEXT takes the title typed in
            ' txtTitle, and id takes the expression, giving "IDTEXTþCompra do
            ' pedido;idþ%%WFLParams.ItemProcesso.Item.Id%%;".
            Assert.Equal("IDTEXTþCompra do pedido;idþ%%WFLParams.ItemProcesso.Item.Id%%;", saved.Parameters)
        End Sub

        <Fact>
        Public Sub SubProcessStepKeepsATitleWithASemicolon()
            Dim node = StepNode("1D6755CE-6FDB-423F-9DB4-897662DA1BD5", "Chamar compras")
            Dim start As New Node With {.ProcessId = node.ProcessId, .ModuleGuid = "E673CA71-CA02-48F4-9FAF-701B880E39E2", .Title = "Compras",
                                        .Ports = {New NodePort With {.IsInputPort = False, .Title = "out"}}}
            Services.Processo.Configuration.Node.Create(start)
            Services.Processo.Configuration.SubProcess.Create(New WFO.SubProcess With {.AtividadeId = start.ActivityId, .ProcessoId = node.ProcessId, .Titulo = "Compras", .Parameters = "IDTEXT;id;"})

            Dim b = Configure(Admin(), "Components/SubProcess.aspx", node)
            b.Change("lstSubProcess", start.ActivityId.ToString())
            ' The title contains ";", the same character that ends each entry of the stored
            ' parameter list.
            b.Set("txtTitle", "Compra; urgente").Set("ddlParValue$Input", "%%WFLParams.ItemProcesso.Item.Id%%").Click("btnok")
            AssertSaved(b, node)

            ' the dialog opened again shows the whole title, and the sub-process the step calls takes it whole
            Assert.Equal("Compra; urgente", Configure(Admin(), "Components/SubProcess.aspx", node).Field("txtTitle"))
            ' The configurator is built from the stored settings with Nothing, 0 and SubProcessId
            ' 1, and is used only to read back the title that the called sub-process would get.
            Dim config As New DrataVia.WFWorkflow.UI.SubProcess.SubProcessConfigurator(Services.Processo.Configuration.SubProcess.GetInfo(node.ActivityId), Nothing, 0) With {.SubProcessId = 1}
            Assert.Equal("Compra; urgente", config.GetSubProcessTitle())
        End Sub

        <Fact>
        Public Sub SubProcessStartTakesNoSecondIdTextParameter()
            ' Here the module's own node is the sub-process start, and its page defines the
            ' parameters the start takes.
            Dim node = StepNode("E673CA71-CA02-48F4-9FAF-701B880E39E2", "Compras")
            Dim b = Configure(Admin(), "Components/SubProcessStart.aspx", node)
            ' the IDTEXT the page saves first anyway, typed as a parameter in lower case
            b.Set("txtfield", "idtext").PostBack("imgAddField")
            b.Set("txtnome", "Compras").Click("btnok")

            AssertSaved(b, node)
            ' Only one IDTEXT entry survives, in upper case: the typed "idtext" counts as the same
            ' name whatever its case, and it is not stored a second time.
            Assert.Equal("IDTEXT;", Services.Processo.Configuration.SubProcess.GetInfo(node.ActivityId).Parameters)
        End Sub

        <Fact>
        Public Sub UserCodeStepIsTestedAndSavedWithItsCode()
            Dim node = StepNode("9E900659-89D6-4134-9C0A-2DBB53166824", "Saudacao")
            Dim b = Configure(Admin(), "Modules/UserCodeConfig.aspx", node)
            ' Change posts the return type, so the test run below checks the code against a Text
            ' result.
            b.Set("txtName", "Saudacao").Set("txtAlias", "saudacao").Change("ddlReturnType", "Text")
            ' The code is a single return of the literal "Ola". The page's test button posts it
            ' without saving.
            b.Set("source", "return ""Ola"";").PostBack("test")
            ' The success message must show before save is clicked, since the stored configuration
            ' records whether the code was tested.
            Assert.Contains("Test succeeded.", b.Text)
            b.Click("save")

            AssertSaved(b, node)
            Dim saved = DrataVia.WFWorkflow.Modules.Domain.UserCode.ReadConfig(node.ActivityId)
            Assert.Equal("return ""Ola"";", saved.Code)
            Assert.Equal(DrataVia.WFWorkflow.Modules.Objects.UserCodeConfig.UserCodeResultMode.Text, saved.ResultMode)
            ' True because the test run succeeded before the save in the same session.
            Assert.True(saved.IsTested)
        End Sub

        <Fact>
        Public Sub ProcedureStepLoadsItsParametersIsTestedAndSaved()
            Dim node = StepNode("9B13B80D-2A64-4266-B023-9A9C48E88C54", "Resumo")
            ' an item of the process, which the procedure's test run reads
            Dim userId As Integer = DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser.Id
            Dim mgr As New Services.Manager(userId, Constantes.InterfaceType.API)
            ' Creates an item of the process, which the procedure's test run reads;
            ' mgr.CurrentItem then holds it.
            mgr.CreateItem(userId, node.ProcessId, 0, 1, "Resumo", 1)
            Dim b = Configure(Admin(), "Modules/Procedure.aspx", node)
            ' Loading the procedure by name on the WFFramework connection lists its parameters.
            ' The assertion below expects ITEMID to be among them.
            b.Set("lstconnection", "WFFramework").Set("txtprocname", "wfj_ItemResumo").Click("btnloadproc")
            Assert.Contains("ITEMID", b.Text)
            ' The test run is given the id of the item just created, so the procedure has a real
            ' item to read.
            b.Set("txtpartstvalue", mgr.CurrentItem.ExecParams.ItemInfo.ItemProcesso.Item.Id.ToString()).Click("btntestproc")
            b.Set("txtAttachmentAlias", "resumo").Click("btnok")

            AssertSaved(b, node)
            Dim saved = DrataVia.WFWorkflow.Modules.Domain.Procedure.GetInfo(node.ActivityId)
            Assert.Equal("wfj_ItemResumo", saved.NomeProcedure)
            Assert.Equal("resumo", saved.AliasAnexo)
            ' The test sets no such field itself, yet expects the stored configuration to have
            ' ExportXML set.
            Assert.True(saved.ExportXML)
        End Sub

        ''' <summary>A small HTTP service on 127.0.0.1 that answers each request (by its method) with a content type and body.</summary>
        Private Shared Function Serve(answer As Func(Of String, String())) As Net.HttpListener
            ' Binding to port 0 lets the system choose a free port. Stopping the probe at once
            ' frees that port for the HttpListener to bind.
            Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
            probe.Start()
            Dim port As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
            probe.Stop()
            Dim listener As New Net.HttpListener()
            listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
            listener.Start()
            ' The loop runs in the background, so the test thread can go on to drive the page
            ' while the listener answers.
            Threading.Tasks.Task.Run(
                Sub()
                    While listener.IsListening
                        Try
                            ' GetContext blocks until a request arrives, and throws once the
                            ' listener is stopped; the catch then ends the loop.
                            Dim ctx = listener.GetContext()
                            ' The answer receives the request's HTTP method and returns two
                            ' strings: the content type first, then the body.
                            Dim reply As String() = answer(ctx.Request.HttpMethod)
                            Dim bytes = System.Text.Encoding.UTF8.GetBytes(reply(1))
                            ctx.Response.ContentType = reply(0)
                            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
                            ' Closing the response is what sends it; requests are answered one at
                            ' a time, in order.
                            ctx.Response.Close()
                        Catch ex As Exception
                            ' Any failure, including one raised by the answer function, ends the
                            ' loop, and later requests then go unanswered.
                            Exit While
                        End Try
                    End While
                End Sub)
            Return listener
        End Function

        <Fact>
        Public Sub RestApiStepIsTestedAgainstItsServiceAndSaved()
            Dim node = StepNode("A89369F6-55F7-4854-B216-79F394BAB6EE", "Consulta")
            ' Every request gets the same JSON body, whatever its method.
            Dim service = Serve(Function(method) {"application/json", "{""situacao"":""aprovado""}"})
            Try
                Dim url As String = service.Prefixes.First() & "situacao"
                Dim b = Configure(Admin(), "Modules/RestApiConfig.aspx", node)
                ' btnTest calls the local service with GET before the save, through the same page
                ' session.
                b.Set("txtName", "Consulta").Set("ddlMethod", "GET").Set("txtUrl", url).Set("ddlResultType", "application/json").Click("btnTest")
                b.Set("txtAttachmentAlias", "consulta").Click("btnOK")

                AssertSaved(b, node)
                Dim saved = DrataVia.WFWorkflow.Modules.Domain.ServiceModules.Tools.GetRESTConfig(node.ActivityId)
                ' The stored endpoint is the full URL typed, port included.
                Assert.Equal(url, saved.RESTCfg.Endpoint)
                Assert.Equal("GET", saved.RESTCfg.Method)
                Assert.Equal("consulta", saved.AttachmentAlias)
            Finally
                ' Stopping the listener in Finally, even after a failed assertion, makes its
                ' background loop end.
                service.Stop()
            End Try
        End Sub

        <Fact>
        Public Sub WebServiceStepLoadsTheServicesMethodsIsTestedAndSaved()
            Dim node = StepNode("E8588324-A835-408D-A85B-41803920A1E2", "Situacao")
            Dim service As Net.HttpListener = Nothing
            Dim url As String = Nothing
            ' A SOAP 1.2 description of one document-style operation "Situacao", which takes an
            ' optional string "codigo" and returns "SituacaoResult". The service address is put
            ' into the description when it is built.
            Dim wsdl = Function(address As String) <definitions xmlns="http://schemas.xmlsoap.org/wsdl/" xmlns:soap12="http://schemas.xmlsoap.org/wsdl/soap12/"
                                                       xmlns:s="http://www.w3.org/2001/XMLSchema" xmlns:tns="http://tempuri.org/" targetNamespace="http://tempuri.org/">
                                                       <types><s:schema elementFormDefault="qualified" targetNamespace="http://tempuri.org/">
                                                           <s:element name="Situacao"><s:complexType><s:sequence><s:element minOccurs="0" maxOccurs="1" name="codigo" type="s:string"/></s:sequence></s:complexType></s:element>
                                                           <s:element name="SituacaoResponse"><s:complexType><s:sequence><s:element minOccurs="0" maxOccurs="1" name="SituacaoResult" type="s:string"/></s:sequence></s:complexType></s:element>
                                                       </s:schema></types>
                                                       <message name="SituacaoIn"><part name="parameters" element="tns:Situacao"/></message>
                                                       <message name="SituacaoOut"><part name="parameters" element="tns:SituacaoResponse"/></message>
                                                       <portType name="ConsultaSoap"><operation name="Situacao"><input message="tns:SituacaoIn"/><output message="tns:SituacaoOut"/></operation></portType>
                                                       <binding name="ConsultaSoap12" type="tns:ConsultaSoap"><soap12:binding transport="http://schemas.xmlsoap.org/soap/http"/>
                                                           <operation name="Situacao"><soap12:operation soapAction="http://tempuri.org/Situacao" style="document"/>
                                                               <input><soap12:body use="literal"/></input><output><soap12:body use="literal"/></output></operation></binding>
                                                       <service name="Consulta"><port name="ConsultaSoap12" binding="tns:ConsultaSoap12"><soap12:address location=<%= address %>/></port></service>
                                                   </definitions>
            ' The fixed SOAP 1.2 envelope returned for every POST, with "aprovado" as the result.
            Dim answer As String = "<?xml version=""1.0"" encoding=""utf-8""?><soap12:Envelope xmlns:soap12=""http://www.w3.org/2003/05/soap-envelope""><soap12:Body>" &
                "<SituacaoResponse xmlns=""http://tempuri.org/""><SituacaoResult>aprovado</SituacaoResult></SituacaoResponse></soap12:Body></soap12:Envelope>"
            ' the service's description names its own address
            service = Serve(Function(method) If(method = "POST", {"application/soap+xml; charset=utf-8", answer}, {"text/xml", wsdl(url).ToString()}))
            ' The lambda reads url when a request comes in, not when Serve is called, so setting
            ' url here, before any page call, is enough for the description to carry the right
            ' address.
            url = service.Prefixes.First() & "Consulta.asmx"
            Try
                Dim b = Configure(Admin(), "Modules/WebService.aspx", node)
                ' btnCheckUrl fetches the description with GET, which the listener answers with
                ' the WSDL, and fills the page's list of methods.
                b.Set("txtnome", "Situacao").Set("txtUrl", url).Click("btnCheckUrl")
                b.Change("ddlMethod", "Situacao")
                ' Choosing the method must bring up its one parameter, "codigo", taken from the
                ' description's schema.
                Assert.Contains("codigo", b.Html)
                ' The test call is a POST and gets the fixed envelope back.
                b.Set("txtParTestValue", "1").Click("btnTestWeb")
                b.Set("txtAttachmentAlias", "situacao").Click("btnOk")

                AssertSaved(b, node)
                Dim saved = DrataVia.WFWorkflow.Modules.Domain.ServiceModules.Tools.GetSOAPConfig(Services.Processo.Configuration.Atividade.GetInfo(node.ActivityId))
                Assert.Equal(url, saved.SOAPCfg.Endpoint)
                Assert.Equal("Situacao", saved.SOAPCfg.MethodName)
                ' The saved method has exactly one parameter, the one from the description.
                Assert.Equal("codigo", Assert.Single(saved.SOAPCfg.Parameters).ParameterName)
            Finally
                service.Stop()
            End Try
        End Sub

        <Fact>
        Public Sub WebServiceStepSavesItsAttachmentFormatUnderTheAliasGivenAfterTheTest()
            ' The same local service as in the test above; only the checks on the stored
            ' attachment differ.
            Dim node = StepNode("E8588324-A835-408D-A85B-41803920A1E2", "Situacao")
            Dim service As Net.HttpListener = Nothing
            Dim url As String = Nothing
            Dim wsdl = Function(address As String) <definitions xmlns="http://schemas.xmlsoap.org/wsdl/" xmlns:soap12="http://schemas.xmlsoap.org/wsdl/soap12/"
                                                       xmlns:s="http://www.w3.org/2001/XMLSchema" xmlns:tns="http://tempuri.org/" targetNamespace="http://tempuri.org/">
                                                       <types><s:schema elementFormDefault="qualified" targetNamespace="http://tempuri.org/">
                                                           <s:element name="Situacao"><s:complexType><s:sequence><s:element minOccurs="0" maxOccurs="1" name="codigo" type="s:string"/></s:sequence></s:complexType></s:element>
                                                           <s:element name="SituacaoResponse"><s:complexType><s:sequence><s:element minOccurs="0" maxOccurs="1" name="SituacaoResult" type="s:string"/></s:sequence></s:complexType></s:element>
                                                       </s:schema></types>
                                                       <message name="SituacaoIn"><part name="parameters" element="tns:Situacao"/></message>
                                                       <message name="SituacaoOut"><part name="parameters" element="tns:SituacaoResponse"/></message>
                                                       <portType name="ConsultaSoap"><operation name="Situacao"><input message="tns:SituacaoIn"/><output message="tns:SituacaoOut"/></operation></portType>
                                                       <binding name="ConsultaSoap12" type="tns:ConsultaSoap"><soap12:binding transport="http://schemas.xmlsoap.org/soap/http"/>
                                                           <operation name="Situacao"><soap12:operation soapAction="http://tempuri.org/Situacao" style="document"/>
                                                               <input><soap12:body use="literal"/></input><output><soap12:body use="literal"/></output></operation></binding>
                                                       <service name="Consulta"><port name="ConsultaSoap12" binding="tns:ConsultaSoap12"><soap12:address location=<%= address %>/></port></service>
                                                   </definitions>
            Dim answer As String = "<?xml version=""1.0"" encoding=""utf-8""?><soap12:Envelope xmlns:soap12=""http://www.w3.org/2003/05/soap-envelope""><soap12:Body>" &
                "<SituacaoResponse xmlns=""http://tempuri.org/""><SituacaoResult>aprovado</SituacaoResult></SituacaoResponse></soap12:Body></soap12:Envelope>"
            ' the service's description names its own address
            service = Serve(Function(method) If(method = "POST", {"application/soap+xml; charset=utf-8", answer}, {"text/xml", wsdl(url).ToString()}))
            url = service.Prefixes.First() & "Consulta.asmx"
            Try
                Dim b = Configure(Admin(), "Modules/WebService.aspx", node)
                b.Set("txtnome", "Situacao").Set("txtUrl", url).Click("btnCheckUrl")
                b.Change("ddlMethod", "Situacao")
                Assert.Contains("codigo", b.Html)
                b.Set("txtParTestValue", "1").Click("btnTestWeb")
                b.Set("txtAttachmentAlias", "situacao").Click("btnOk")

                AssertSaved(b, node)
                ' the test named the answer SITUACAO; the alias typed afterwards names its format too
                Dim attachment = Assert.Single(Services.Processo.Configuration.Atividade.GetInfo(node.ActivityId).Anexos)
                Assert.Equal("situacao", attachment.AliasAnexo)
                ' FormatoAnexo is XML whose root element takes the alias's name, so the alias
                ' typed after the test renames the format as well.
                Assert.Equal("situacao", XElement.Parse(attachment.FormatoAnexo).Name.LocalName)
                ' The format's source path starts from the alias, here "situacao/ITEM/@VALUE".
                Assert.Contains("sourcepath=""situacao/ITEM/@VALUE""", attachment.FormatoAnexo)
            Finally
                service.Stop()
            End Try
        End Sub

        ''' <summary>A workbook of one sheet, "Produto" and "Quantidade" over one row.</summary>
        Private Shared Function Workbook() As Byte()
            ' Namespaces of the spreadsheet markup and of the package relationships used by the
            ' parts below.
            Const main As String = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
            Const rels As String = "http://schemas.openxmlformats.org/package/2006/relationships"
            Const officeDocument As String = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"
            ' The five parts of a minimal xlsx package: content types, the package's relationship
            ' to the workbook, the workbook with one sheet "Pedidos", its relationship to that
            ' sheet, and the sheet itself. The header row uses inline strings, and row 2 holds
            ' "Caneta" and the number 3.
            Dim parts As New Dictionary(Of String, String) From {
                {"[Content_Types].xml", "<Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/>" &
                    "<Override PartName=""/xl/workbook.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml""/><Override PartName=""/xl/worksheets/sheet1.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml""/></Types>"},
                {"_rels/.rels", $"<Relationships xmlns=""{rels}""><Relationship Id=""rId1"" Type=""{officeDocument}/officeDocument"" Target=""xl/workbook.xml""/></Relationships>"},
                {"xl/workbook.xml", $"<workbook xmlns=""{main}"" xmlns:r=""{officeDocument}""><sheets><sheet name=""Pedidos"" sheetId=""1"" r:id=""rId1""/></sheets></workbook>"},
                {"xl/_rels/workbook.xml.rels", $"<Relationships xmlns=""{rels}""><Relationship Id=""rId1"" Type=""{officeDocument}/worksheet"" Target=""worksheets/sheet1.xml""/></Relationships>"},
                {"xl/worksheets/sheet1.xml", $"<worksheet xmlns=""{main}""><sheetData><row r=""1""><c r=""A1"" t=""inlineStr""><is><t>Produto</t></is></c><c r=""B1"" t=""inlineStr""><is><t>Quantidade</t></is></c></row>" &
                    "<row r=""2""><c r=""A2"" t=""inlineStr""><is><t>Caneta</t></is></c><c r=""B2""><v>3</v></c></row></sheetData></worksheet>"}}
            ' The zip is built in memory, and neither the archive nor the stream is written to
            ' disk.
            Using zip As New Ionic.Zip.ZipFile(), file As New IO.MemoryStream()
                For Each part In parts
                    ' Each part is added with its path inside the package as the entry name and
                    ' its text as the content.
                    zip.AddEntry(part.Key, part.Value)
                Next
                zip.Save(file)
                ' Read after Save, while the stream is still open inside the Using.
                Return file.ToArray()
            End Using
        End Function

        <Fact>
        Public Sub ExcelImportStepTakesItsColumnsFromAnUploadedWorkbook()
            Dim node = StepNode("BA01C413-589D-44D0-BF47-981A85BBC389", "Pedidos")
            Dim b = Configure(Admin(), "Modules/ExcelImporter.aspx", node)
            ' Uploading alone is not enough; btnFileExcel makes the page take the file, whose name
            ' then shows on the page.
            b.Upload("uplFileExcel", "pedidos.xlsx", Workbook()).Click("btnFileExcel")
            Assert.Contains("pedidos.xlsx", b.Text)
            ' With the first row used as column names, the columns become "Produto" and
            ' "Quantidade" instead of generic names. btnUpdateColumns rebuilds the column list
            ' before the save.
            b.Set("txtPageIndex", "1").Set("txtColumnIndex", "0").Set("chkUseFirstRowColumnNames", "on").Click("btnUpdateColumns")
            b.Set("txtName", "Pedidos").Set("txtAlias", "PEDIDOS").Click("btnOK")

            AssertSaved(b, node)
            ' The module keeps its settings as JSON in the activity's "CONFIG" entry, read with ""
            ' as the fallback.
            Dim saved = Newtonsoft.Json.Linq.JObject.Parse(Services.Processo.Configuration.Atividade.GetInfo(node.ActivityId).LeConfiguracao("CONFIG", ""))
            ' The names are compared in upper case, so only their order and spelling matter, not
            ' their case.
            Assert.Equal({"PRODUTO", "QUANTIDADE"}, saved("ColumnsConfig").Select(Function(c) c.Value(Of String)("ColumnName").ToUpper()))
            ' The file is kept in a folder named after the activity: activity 15, for example,
            ' gives a FileName ending "/ATV15/pedidos.xlsx".
            Assert.EndsWith("/ATV" & node.ActivityId & "/pedidos.xlsx", saved.Value(Of String)("FileName"))
        End Sub

        ''' <summary>A PDF form with one text field, "cliente".</summary>
        Private Shared Function PdfForm() As Byte()
            Using file As New IO.MemoryStream()
                ' The document is written straight into the memory stream through the writer bound
                ' below.
                Dim doc As New iTextSharp.text.Document()
                Dim writer = iTextSharp.text.pdf.PdfWriter.GetInstance(doc, file)
                doc.Open()
                doc.Add(New iTextSharp.text.Paragraph("Pedido"))
                ' The field "cliente" is added as an annotation, a text box spanning (100, 700) to
                ' (300, 720) on the first page.
                writer.AddAnnotation(New iTextSharp.text.pdf.TextField(writer, New iTextSharp.text.Rectangle(100, 700, 300, 720), "cliente").GetTextField())
                ' Closing the document completes the PDF in the stream. ToArray is read
                ' afterwards, which a MemoryStream allows even once it is closed.
                doc.Close()
                Return file.ToArray()
            End Using
        End Function

        <Fact>
        Public Sub PdfStepMapsTheFieldsOfAnUploadedFormToTheItemsValues()
            Dim node = StepNode("E7A2F199-EF79-40BD-B5F3-E99D97CC91F2", "Pedido")
            Dim b = Configure(Admin(), "Modules/PDFCreator.aspx", node)
            ' btnLoad reads the uploaded form and fills ddlPDFFields with its field names, so
            ' "cliente" can be chosen next.
            b.Upload("pdfFile", "pedido.pdf", PdfForm()).Click("btnLoad")
            ' Maps the field to an item expression; btnAdd adds the pair to the page's list, and
            ' the assertion below finds it on the page.
            b.Set("ddlPDFFields", "cliente").Set("PDFFieldValue$Input", "%%WFLParams.ItemProcesso.Item.Nome%%").Click("btnAdd")
            Assert.Contains("%%WFLParams.ItemProcesso.Item.Nome%%", b.Text)
            b.Set("txtnome", "Pedido").Click("btnok")

            AssertSaved(b, node)
            Dim saved = DrataVia.WFWorkflow.Modules.Domain.PDFCreator.GetInfo(node.ActivityId)
            ' Only the uploaded file's name is stored here, not a path.
            Assert.Equal("pedido.pdf", saved.FileName)
            ' Exactly one field mapping was stored.
            Dim field = Assert.Single(saved.Parameters)
            Assert.Equal("cliente", field.FieldName)
            Assert.Equal("%%WFLParams.ItemProcesso.Item.Nome%%", field.FieldValue)
        End Sub

    End Class

End Namespace
