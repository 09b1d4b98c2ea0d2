' Tests the jobs behind the forms' screens against the database and in-process HTTP and SMTP
' endpoints. LocalService opens an HttpListener on a free loopback port. Its background loop logs
' each request and sends back whatever the caller-supplied function returns. CatchOneMail plays
' one SMTP session on a fixed port and returns the message text. SiteContext and InRequest set
' HttpContext.Current, so engine code that reads the current request, host or user sees the
' test's. The constructor switches on the run-time VB compiler before each test, because SOAP
' proxies and published forms are compiled.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Web
Imports System.Web.UI.WebControls
Imports DrataVia.Library.Services
Imports Lorvavex.Forms.Engine.DataSources
Imports Lorvavex.Forms.Engine.FormControl
Imports Lorvavex.Forms.Engine.FormsCompiler
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Objects
Imports Lorvavex.Forms.Structs
Imports Newtonsoft.Json
Imports Xunit

Namespace Forms

    ''' <summary>
    ''' The jobs of the new forms (Lorvavex.Forms, Lorvavex.Forms.Management, Lorvavex.Forms.Engine, Lorvavex.Forms.UI) behind their screens: data sources run by the engine (a
    ''' MariaDB procedure, REST and SOAP services on a local HTTP service), the after-save actions of a published
    ''' form, and the setup providers. VB code compiled at run time goes through the vbnc stand-in (stubs/vbnc).
    ''' The screens themselves: FormsScreensTests.
    ''' </summary>
    Public Class FormsJobsTests
        Inherits FormsSite

        ' --- a small HTTP service and an SMTP catcher on 127.0.0.1 ---

        Friend Class LocalService
            Implements IDisposable
            ''' <summary>
            ''' The listener is public so that Dispose can close it and stop the worker loop.
            ''' </summary>
            Public ReadOnly Listener As New HttpListener()
            ''' <summary>
            ''' Each entry is the method, the path with its query, and the body, separated by
            ''' spaces. For example, "GET /city.asmx?WSDL " is logged for a WSDL fetch.
            ''' </summary>
            Public ReadOnly Requests As New List(Of String)
            ''' <summary>
            ''' The URL always ends in "/", which HttpListener prefixes require. Callers append
            ''' their paths directly to it.
            ''' </summary>
            Public ReadOnly Url As String

            ''' <summary>
            ''' The answer function receives the request and its body, already read, and returns the
            ''' text to send back.
            ''' </summary>
            Public Sub New(answer As Func(Of HttpListenerRequest, String, String))
                ' Binding port 0 makes the OS pick a free port. The port number is kept and the
                ' probe is stopped so that HttpListener can bind that same port.
                Dim probe As New TcpListener(IPAddress.Loopback, 0)
                probe.Start()
                Url = $"http://127.0.0.1:{CType(probe.LocalEndpoint, IPEndPoint).Port}/"
                probe.Stop()
                Listener.Prefixes.Add(Url)
                Listener.Start()
                ' A background thread does not keep the test process alive after the tests finish.
                Dim worker As New Threading.Thread(
                    Sub()
                        ' After Close, the pending GetContext throws, the Catch swallows it, and
                        ' IsListening turns false, which ends the loop.
                        While Listener.IsListening
                            Try
                                Dim ctx = Listener.GetContext()
                                ' The body is read before answering, so both the log and the
                                ' answer function can inspect it.
                                Dim body = New StreamReader(ctx.Request.InputStream).ReadToEnd()
                                SyncLock Requests
                                    Requests.Add(ctx.Request.HttpMethod & " " & ctx.Request.Url.PathAndQuery & " " & body)
                                End SyncLock
                                Dim bytes = Text.Encoding.UTF8.GetBytes(answer(ctx.Request, body))
                                ' WSDL fetches and SOAP envelopes are answered as XML, and
                                ' everything else as JSON.
                                ctx.Response.ContentType = If(ctx.Request.Url.Query.ToUpper().Contains("WSDL") OrElse body.Contains("Envelope"), "text/xml; charset=utf-8", "application/json; charset=utf-8")
                                ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
                                ' Closing the response is what sends it and ends the exchange for
                                ' the client.
                                ctx.Response.Close()
                            Catch ex As Exception
                            End Try
                        End While
                    End Sub) With {.IsBackground = True}
                worker.Start()
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
                ' Closing releases the port and ends the worker loop.
                Listener.Close()
            End Sub
        End Class

        ''' <summary>Minimal SMTP on the port that tests/app.config gives the mail settings; keeps the last message.</summary>
        Private Shared Function CatchOneMail() As Threading.Tasks.Task(Of String)
            ' The listener is bound before the task starts, so it is already accepting when the
            ' test triggers the send.
            Dim server As New TcpListener(IPAddress.Loopback, 2525)
            server.Start()
            ' The task's result is the DATA section of the one session it serves.
            Return Threading.Tasks.Task.Run(
                Function()
                    Using client = server.AcceptTcpClient(), stream = client.GetStream()
                        Dim reader As New StreamReader(stream), writer As New StreamWriter(stream) With {.AutoFlush = True, .NewLine = vbCrLf}
                        Dim data As New Text.StringBuilder
                        ' In SMTP the server speaks first, so the greeting goes out before
                        ' anything is read.
                        writer.WriteLine("220 localhost")
                        Dim line As String = reader.ReadLine()
                        While line IsNot Nothing
                            ' Only a few commands get dedicated replies. Every other command, such
                            ' as MAIL FROM or RCPT TO, falls through to "250 ok".
                            If line.StartsWith("EHLO") OrElse line.StartsWith("HELO") Then
                                writer.WriteLine("250 localhost")
                            ElseIf line.StartsWith("DATA") Then
                                writer.WriteLine("354 go")
                                line = reader.ReadLine()
                                ' Every line up to the lone "." is kept, headers included, so the
                                ' test can look for the Subject and the attachment name.
                                While line <> "."
                                    data.AppendLine(line)
                                    line = reader.ReadLine()
                                End While
                                writer.WriteLine("250 queued")
                            ElseIf line.StartsWith("QUIT") Then
                                writer.WriteLine("221 bye")
                                ' QUIT ends the session. The listener is then stopped, so each
                                ' call catches one message and frees the port.
                                Exit While
                            Else
                                writer.WriteLine("250 ok")
                            End If
                            line = reader.ReadLine()
                        End While
                        server.Stop()
                        Return data.ToString()
                    End Using
                End Function)
        End Function

        ''' <summary>A request of the site served at the local service's address (the site's base URL is the request's).</summary>
        Private Class SiteRequest
            Inherits System.Web.Hosting.SimpleWorkerRequest
            Private ReadOnly _url As Uri
            Public Sub New(url As String)
                ' The page is "default.aspx" with an empty query, and the response text is
                ' discarded.
                MyBase.New("default.aspx", "", New StringWriter())
                _url = New Uri(url)
            End Sub
            ''' <summary>
            ''' Overriding the server name and port makes the request's host and port those of the
            ''' given URL. According to the summary, the site's base URL follows from this.
            ''' </summary>
            Public Overrides Function GetServerName() As String
                Return _url.Host
            End Function
            Public Overrides Function GetLocalPort() As Integer
                Return _url.Port
            End Function
        End Class

        ''' <summary>A request of the site at the address, as the application's requests have it (paths), for the user.</summary>
        Private Shared Sub SiteContext(url As String, userName As String)
            ' The principal has no roles; only the user name matters to the code under test.
            HttpContext.Current = New HttpContext(New SiteRequest(url))
            HttpContext.Current.User = New System.Security.Principal.GenericPrincipal(New System.Security.Principal.GenericIdentity(userName), New String() {})
        End Sub

        Private Shared Function RunDataSource(config As DataSourceConfig) As DataSet
            ' The record's Status is "PT", so any "$$Status" parameter resolves to "PT".
            Return New DataSourceManager().ExecuteDataSource(config, 1, 1, FormsEngineTests.Order("Status", "PT"), Nothing, Nothing)
        End Function

        ''' <summary>The request a page serves, as the page handler gives it to the page.</summary>
        Friend Shared Function InRequest(Of T As {System.Web.UI.Page, New})(url As String, query As String, Optional userName As String = Nothing) As T
            ' The response writes into a StringWriter, so anything the page renders is discarded.
            HttpContext.Current = New HttpContext(New HttpRequest("", url, query), New HttpResponse(New StringWriter()))
            If userName IsNot Nothing Then HttpContext.Current.User = New System.Security.Principal.GenericPrincipal(New System.Security.Principal.GenericIdentity(userName), New String() {})
            Dim page = PageDriver.Build(Of T)()
            ' Page keeps these three private fields, which are normally set when the page handler
            ' processes a request. Setting them by reflection gives Page.Request and Response
            ' something to return outside the pipeline.
            For Each field In {"_context", "_request", "_response"}
                ' HttpRequest and HttpResponse share no type other than Object, so CObj gives the
                ' nested If a common result type.
                Dim value As Object = If(field = "_context", HttpContext.Current, If(field = "_request", CObj(HttpContext.Current.Request), HttpContext.Current.Response))
                GetType(System.Web.UI.Page).GetField(field, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(page, value)
            Next
            Return page
        End Function

        Public Sub New()
            ' xUnit creates a new instance for each test, so this runs before every test in the
            ' class.
            AlvitixPublishTests.UseVbnc()
        End Sub

        ' --- the jobs ---

        <Fact>
        Public Sub ProcedureRestAndSoapDataSourcesAreRead()
            NewRequest()
            Dim areaId As Integer = NewArea("Jobs").Id
            Dim form As FormularioConfig = NewForm(areaId, "Nome", "Cidade")

            ' a procedure on MariaDB (db/63_forms_jobs.sql)
            Dim procedure As New Procedures.ProcedureConfig With {.Identifier = "FORMS", .Provider = "PROCEDURE", .ProcedureName = "frm_ListFormsByArea", .ConnectionAlias = "WFFramework",
                .Parameters = {New DataSourceParameter With {.ParameterName = "IN_N_AREAID", .ParameterType = "Int32", .ParameterValue = areaId.ToString()}}}
            ' The area is new, so the procedure lists exactly the one form created here.
            Dim rows = RunDataSource(procedure).Tables(0).Rows.Cast(Of DataRow)()
            Assert.Equal({form.Apelido}, rows.Select(Function(r) CStr(r("Apelido"))).ToArray())

            Using service As New LocalService(
                Function(request, body)
                    ' The country query value is echoed into the codes. This proves that
                    ' "$$Status" reached the query: PT gives PT1 and PT2.
                    If request.Url.AbsolutePath = "/cities" Then Return $"[{{""code"":""{request.QueryString("country")}1"",""name"":""Porto""}},{{""code"":""{request.QueryString("country")}2"",""name"":""Lisboa""}}]"
                    ' The WSDL's address points back to this service, so the proxy built from it
                    ' sends its POST here.
                    If request.Url.Query.ToUpper().Contains("WSDL") Then Return CityWsdl.Replace("{URL}", service.Url & "city.asmx")
                    ' Any other request, in this case the SOAP call, gets the canned GetCity
                    ' reply.
                    Return "<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body><GetCityResponse xmlns=""http://tempuri.org/""><GetCityResult>Porto</GetCityResult></GetCityResponse></soap:Body></soap:Envelope>"
                End Function)

                ' REST: the record's field goes into the query, the JSON array comes back as a table
                Dim rest As New Lorvavex.Forms.Engine.DataSources.RESTServices.RESTServiceConfig With {.Identifier = "CITIES", .Provider = "REST", .RESTConfig = New RESTConfiguration With {
                    .Endpoint = service.Url & "cities", .Method = "GET", .ContentType = "application/json", .Content = "", .AcceptedReturnFormat = "application/json",
                    .Parameters = {New ServiceParameter With {.ParameterName = "country", .ParameterValue = "$$Status"}}}}
                Dim restResult = RunDataSource(rest)
                ' A top-level JSON array comes back as a table named the identifier plus "|item".
                Assert.Equal("CITIES|item", restResult.Tables(0).TableName)
                Dim cities = restResult.Tables(0).Rows.Cast(Of DataRow)()
                Assert.Equal({"PT1", "PT2"}, cities.Select(Function(r) CStr(r("code"))).ToArray())

                ' SOAP: the WSDL is read from the service, a proxy is built from it by compiling VB code at run
                ' time, and the method's answer comes back as a table
                Dim soap As New Lorvavex.Forms.Engine.DataSources.SOAPServices.SOAPServiceConfig With {.Identifier = "CITY", .Provider = "WEBSERVICE", .SOAPConfig = New SOAPConfiguration With {
                    .Endpoint = service.Url & "city.asmx", .MethodName = "GetCity", .Parameters = {New ServiceParameter With {.ParameterName = "code", .ParameterValue = "P"}}}}
                Dim soapResult = RunDataSource(soap)
                ' The result table and its single column are both named after the identifier,
                ' CITY.
                Assert.Equal({"Porto"}, soapResult.Tables("CITY").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("CITY"))).ToArray())
                ' The WSDL fetch is logged before the POST that carries code P.
                Assert.Contains(service.Requests, Function(r) r.StartsWith("GET /city.asmx?WSDL"))
                Assert.Contains(service.Requests, Function(r) r.StartsWith("POST /city.asmx") AndAlso r.Contains(">P</code>"))
            End Using
        End Sub

        <Fact>
        Public Sub RestListOfOneFieldObjectsGivesItsRows()
            NewRequest()
            ' Every request gets the same list of one-field objects.
            Using service As New LocalService(Function(request, body) "[{""name"":""Porto""},{""name"":""Lisboa""}]")
                Dim rest As New Lorvavex.Forms.Engine.DataSources.RESTServices.RESTServiceConfig With {.Identifier = "NAMES", .Provider = "REST", .RESTConfig = New RESTConfiguration With {
                    .Endpoint = service.Url & "names", .Method = "GET", .ContentType = "application/json", .Content = "", .AcceptedReturnFormat = "application/json"}}
                Assert.Equal({"Porto", "Lisboa"}, RunDataSource(rest).Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("name"))).ToArray())
            End Using
        End Sub

        <Fact>
        Public Sub WsseSoapDataSourceSendsItsParameterValue()
            NewRequest()
            Using service As New LocalService(
                Function(request, body)
                    If request.Url.Query.ToUpper().Contains("WSDL") Then Return CityWsdl.Replace("{URL}", service.Url & "city.asmx")
                    Return "<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body><GetCityResponse xmlns=""http://tempuri.org/""><GetCityResult>Porto</GetCityResult></GetCityResponse></soap:Body></soap:Envelope>"
                End Function)
                ' WS-Security: the envelope is written by SOAPServices itself, the method's element holding its parameters
                Dim config As New SOAPConfiguration With {.Endpoint = service.Url & "city.asmx", .MethodName = "GetCity", .AuthenticationType = ServiceAuthenticationType.WSSE,
                    .Parameters = {New ServiceParameter With {.ParameterName = "code", .ParameterValue = "P"}}}
                ' The credentials switch on the WS-Security path. The service's answer is ignored,
                ' and only the request log is checked.
                config.SetCredentials("user", "secret")
                Call New DrataVia.Library.Services.SOAPServices(config).ExecuteService()
                ' The logged POST shows the method and parameter elements written with the "ns:"
                ' prefix.
                Assert.Contains(service.Requests, Function(r) r.StartsWith("POST /city.asmx") AndAlso r.Contains("<ns:GetCity>") AndAlso r.Contains("<ns:code>P</ns:code>"))
            End Using
        End Sub

        <Fact>
        Public Sub WsseBodyOfAnObjectParameterHoldsItsPropertyValues()
            NewRequest()
            ' The service answers only with the WSDL, which is all the WebServices object reads
            ' here.
            Using service As New LocalService(Function(request, body) CityWsdl.Replace("{URL}", service.Url & "city.asmx"))
                Dim ws As New DrataVia.Library.WebServices(service.Url & "city.asmx", "user", "secret", DrataVia.Library.WebServices.WebServiceAuthenticationType.WSE3)
                ' an object parameter "request" with a property "code", flattened as the WSSE call flattens it
                Assert.Contains("<ns:code>P</ns:code>", ws.CreateSoapBodyString("ns:", New Dictionary(Of String, Object) From {{"request.code", "P"}}))
            End Using
        End Sub

        <Fact>
        Public Sub RestEndpointOnAPrivateNetworkHostIsRefused()
            NewRequest()
            ' the blocked networks are 10.0.0.0/8, 172.16.0.0/12, 192.168.0.0/16 and 169.254.169.254, not only their first addresses
            Assert.Throws(Of Exception)(Function() New RESTConfiguration With {.Endpoint = "http://10.1.2.3/cities"})
        End Sub

        <Fact>
        Public Sub OldFormProcedureSourceSendsItsIntegerValue()
            NewRequest()
            Dim areaId As Integer = NewArea("Jobs").Id
            Dim form As FormularioConfig = NewForm(areaId, "Nome")

            ' an old form's PROCEDURE source (DrataVia.SelbeRa.Toolbox.Web.UI's FormsControl), its parameter as the
            ' source editor stores it: name, type, size, value and test value; the area's id is a plain integer
            Dim table = New DrataVia.SelbeRa.Toolbox.Web.UI.FormsControl().ExecuteProcedure("WFFramework", "frm_ListFormsByArea",
                {"IN_N_AREAIDþIntþ9999þ" & areaId & "þ" & areaId})
            ' The area is new, so exactly this form's alias comes back.
            Assert.Equal({form.Apelido}, table.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("Apelido"))).ToArray())
        End Sub

        <Fact>
        Public Sub AfterSaveActionsCloseTextRedirectMailAndProcess()
            ' The user is created with a password, and only the login name is kept for the
            ' requests.
            Dim login As String = CreateUser(NewLogin("frm"), "Secret#123").UserName
            Dim form As FormularioConfig = NewForm(NewArea("Jobs").Id, "Nome", "Cidade")
            ' the actions run on a published version of the form and its record
            Dim publishing As Lorvavex.Forms.Objects.PublishedForm = Publish(form)
            ' The manager and the record class come from the published version, which the actions'
            ' attachment name and workflow link carry.
            Dim data As New DataManager(form.Id, publishing.Version)
            Dim record = CType(Activator.CreateInstance(data.DataCRUDClass.GetType().Assembly.GetType("OBJ_" & data.ClassName)), Lorvavex.Forms.Interfaces.IFormsDataObject)
            ' Record id 7 reappears in the mail attachment's name and in the workflow link lookup.
            record.Id = 7
            record.GUID = Guid.NewGuid().ToString()
            ' the page that shows the form (module LorvavexForm.ascx) to a signed-in user
            Dim page = InRequest(Of System.Web.UI.Page)("http://localhost/site/pedido.ashx", "", login)
            Dim formModule = PageDriver.Build(Of Lorvavex.Forms.UI.LorvavexForm)()
            page.Controls.Add(formModule)

            ' closing text: the editor's text, shown in place of the form
            Dim closeText = PageDriver.Build(Of Lorvavex.Forms.UI.CloseText)()
            ' GetConfiguration reads this editor content, and Execute shows it as the first
            ' control in phText.
            PageDriver.Ctl(Of Telerik.Web.UI.RadEditor)(closeText, "edtText").Content = "<p>Obrigado!</p>"
            Dim shown = PageDriver.Build(Of Lorvavex.Forms.UI.CloseTextExec)()
            shown.Execute(record, False, closeText.GetConfiguration(), page, "CLOSETEXT")
            Assert.Equal("<p>Obrigado!</p>", CType(PageDriver.Ctl(Of PlaceHolder)(shown, "phText").Controls(0), System.Web.UI.LiteralControl).Text)

            ' redirect: the page picked, as a script of the page
            Dim redirect = PageDriver.Build(Of Lorvavex.Forms.UI.Redirect)()
            ' The target is the home page's URL with the site URL cleared from it, in the form the
            ' page picker stores.
            Dim target As String = DrataVia.ValdaRex.Management.Settings.ClearSiteUrl(DrataVia.ValdaRex.Management.PortalPage.GetURL(1), DrataVia.ValdaRex.Management.Settings.Request.SiteURL)
            redirect.Initialize(New ContentModuleConfig With {.Actions = New List(Of ActionConfig) From {New ActionConfig With {.ModuleIdentifier = "REDIRECT", .Configuration = target}}})
            ' (the action's setting is the address of the page picked, the site's home page, which the script goes to)
            Assert.Equal(target, redirect.GetConfiguration())
            redirect.Execute(record, False, redirect.GetConfiguration(), page, "REDIRECT")
            ' The redirect is a startup script registered under type String with the key
            ' REDIRECTPAGE.
            Assert.True(page.ClientScript.IsStartupScriptRegistered(GetType(String), "REDIRECTPAGE"))

            ' run a process: a new item of the process picked, for the signed-in user, linked to the record, which
            ' it keeps as an attachment, and the workflow runs
            Dim proc As New DrataVia.WFWorkflow.Objects.Processo With {.Nome = "Pedido " & Guid.NewGuid().ToString("N").Substring(0, 6), .AreaId = 1, .Ativo = True}
            DrataVia.WFWorkflow.Services.Processo.Create(proc)
            ' A start node and a step node are created, each with an input port and an output
            ' port. The link joins the start's output to the step's input, using the port ids read
            ' after each node is created.
            Dim nodes = {DrataVia.WFWorkflow.Objects.Constantes.ClassIds.Inicio, DrataVia.WFWorkflow.Objects.Constantes.ClassIds.Etapa}.Select(
                Function(classId) New DrataVia.WFWorkflow.Objects.Node With {.ProcessId = proc.Id, .ModuleGuid = classId, .Title = "Pedido",
                    .Ports = {New DrataVia.WFWorkflow.Objects.NodePort With {.IsInputPort = True, .Title = "in"}, New DrataVia.WFWorkflow.Objects.NodePort With {.IsInputPort = False, .Title = "out"}}}).ToArray()
            For Each node In nodes
                DrataVia.WFWorkflow.Services.Processo.Configuration.Node.Create(node)
            Next
            DrataVia.WFWorkflow.Services.Processo.Configuration.NodeLink.Create(New DrataVia.WFWorkflow.Objects.NodeLink With {
                .OriginPortId = nodes(0).Ports.First(Function(p) Not p.IsInputPort).Id, .DestinationPortId = nodes(1).Ports.First(Function(p) p.IsInputPort).Id})
            Dim process = PageDriver.Build(Of Lorvavex.Forms.UI.RunProcess)()
            formModule.Controls.Add(process)
            ' (its settings list the active processes of the page's area, the public one here, and one is picked)
            process.Initialize(New ContentModuleConfig With {.FormAlias = form.Apelido})
            PageDriver.Ctl(Of DropDownList)(process, "ddlProcess").SelectedValue = proc.Identifier
            ' Before Execute, the current request is switched to a site at the localhost root for
            ' the signed-in user.
            SiteContext("http://localhost/", login)
            process.Execute(record, False, process.GetConfiguration(), page, "RUNPROCESS")
            ' Single asserts that exactly one link exists for this alias and record 7.
            Dim link = FormItemWorkflow.List(form.Apelido, 7).Single()
            Assert.Equal(publishing.Version, link.FormVersion)
            Dim attached = DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.List(link.ItemWorkflowId)
            Assert.Contains(attached, Function(a) a.AliasAtiv = form.Apelido)

            ' e-mail: the filled form's page (asked of the site, here the local service) is saved as HTML and sent
            Using site As New LocalService(Function(request, body) "<html><body><div class=""new-template loading"">Nome: Ana</div><script>x()</script></body></html>")
                ' Pointing the current request at the service makes the mail action fetch the
                ' filled form's page from it.
                SiteContext(site.Url, login)
                Dim mail = PageDriver.Build(Of Lorvavex.Forms.UI.SendEmail)()
                mail.Initialize(New ContentModuleConfig With {.FormAlias = form.Apelido})
                ' The empty entry between the two semicolons is skipped, and both addresses still
                ' arrive.
                PageDriver.Ctl(Of TextBox)(mail, "txtMailDest").Text = "ana@example.test;;rui@example.test"
                PageDriver.Ctl(Of TextBox)(mail, "txtMailTitle").Text = "Novo pedido"
                PageDriver.Ctl(Of Telerik.Web.UI.RadEditor)(mail, "mailText").Content = "Segue o pedido."
                ' The catcher is started before Execute so the port is already listening. Reading
                ' Result then waits for the session to finish.
                Dim caught = CatchOneMail()
                mail.Execute(record, False, mail.GetConfiguration(), page, "SENDEMAIL")
                Dim message As String = caught.Result
                Assert.Contains("Subject: Novo pedido", message)
                Assert.Contains("ana@example.test", message)
                Assert.Contains("rui@example.test", message)
                ' The attachment is named alias_version_record.html; for version 1 and record 7,
                ' that is alias_1_7.html.
                Assert.Contains($"{form.Apelido}_{publishing.Version}_7.html", message)
                ' (where the action writes it: the form's folder, "FORMACTION\")
                Dim saved = Path.Combine(Lorvavex.Forms.Management.FormManagement.GetFormPath(form.Id, False), "FORMACTION\", $"{form.Apelido}_{publishing.Version}_7.html")
                ' The saved file has the script removed and the "loading" class dropped, so the
                ' comparison can be exact.
                Assert.Equal("<html><body><div class=""new-template"">Nome: Ana</div></body></html>", File.ReadAllText(saved))
            End Using
        End Sub

        <Fact>
        Public Sub RecordFilledBeforeTheFormGainedAFieldIsSavedAsTheItemsAttachment()
            Dim areaId As Integer = NewArea("Jobs").Id
            Dim form As FormularioConfig = NewForm(areaId, "Nome")
            ' a record filled on the form's version 1 ...
            Dim first As Lorvavex.Forms.Objects.PublishedForm = Publish(form)
            Dim data As New DataManager(form.Id, first.Version)
            ' The record class of version 1 has no Cidade property, so the record is filled with
            ' Nome only.
            Dim record = CType(Activator.CreateInstance(data.DataCRUDClass.GetType().Assembly.GetType("OBJ_" & data.ClassName)), Lorvavex.Forms.Interfaces.IFormsDataObject)
            record.GetType().GetProperty("Nome").SetValue(record, "Ana")
            ' ... is saved after version 2 added the field Cidade (its column made beforehand as MariaDB writes it)
            FormItems.ExecutaScript($"ALTER TABLE `{form.Apelido}` ADD Cidade VARCHAR(255)")
            Dim fields = JsonConvert.DeserializeObject(Of List(Of ControlConfig))(form.Configuration)
            ' Version 2 adds Cidade at Order 1, after Nome.
            fields.Add(New ControlConfig With {.Identifier = "TextBox2", .Apelido = "Cidade", .Titulo = "Cidade", .DBType = "nVarChar", .ModuleIdentifier = TextBoxModule, .Order = 1})
            form.Configuration = JsonConvert.SerializeObject(fields)
            FormConfigManager.Save(form)
            Assert.True(CompilerTools.Publish(form, Nothing).IsSuccess)

            ' to an item of a process, as the form fill step saves a partial fill (the record alone)
            Dim userId As Integer = SignInNewUser("frm")
            Dim proc As New DrataVia.WFWorkflow.Objects.Processo With {.Nome = "Pedido " & Guid.NewGuid().ToString("N").Substring(0, 6), .AreaId = areaId, .Ativo = True}
            DrataVia.WFWorkflow.Services.Processo.Create(proc)
            ' A start node with an output port is enough for the manager to create an item in the
            ' process.
            Dim start As New DrataVia.WFWorkflow.Objects.Node With {.ProcessId = proc.Id, .ModuleGuid = DrataVia.WFWorkflow.Objects.Constantes.ClassIds.Inicio, .Title = "Início",
                .Ports = {New DrataVia.WFWorkflow.Objects.NodePort With {.IsInputPort = False, .Title = "out"}}}
            DrataVia.WFWorkflow.Services.Processo.Configuration.Node.Create(start)
            Dim manager As New DrataVia.WFWorkflow.Services.Manager(userId, DrataVia.WFWorkflow.Objects.Constantes.InterfaceType.API)
            ' The manager runs as the signed-in user through the API interface. The new item's id
            ' is read from its current item.
            manager.CreateItem(userId, proc.Id, 0, areaId, "Pedido", 1)
            Dim itemId As Integer = manager.CurrentItem.ExecParams.ItemInfo.ItemProcesso.Item.Id
            ' The record is saved against version 1 even though version 2 is now published. The
            ' test checks that the older record still produces its attachment.
            Lorvavex.Forms.Engine.Workflow.Configuration.Attachments.SaveAttachments(New FormWorkflowConfig With {.FormAlias = form.Apelido}, first.Version, record, True, itemId, 0, proc.Id, 0)
            Dim saved = Assert.Single(DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.List(itemId, -1, True, True), Function(a) a.AliasAtiv = form.Apelido)
            ' The attachment holds the record as XML, with each value in CDATA.
            Assert.Contains("<Nome><![CDATA[Ana]]></Nome>", saved.Content)
        End Sub

        <Fact>
        Public Sub RedirectLoadsItsOwnActionNotTheOneBeforeIt()
            NewRequest()
            Dim redirect = PageDriver.Build(Of Lorvavex.Forms.UI.Redirect)()
            Dim target As String = DrataVia.ValdaRex.Management.Settings.ClearSiteUrl(DrataVia.ValdaRex.Management.PortalPage.GetURL(1), DrataVia.ValdaRex.Management.Settings.Request.SiteURL)
            ' A close-text action comes first, with its text in Base64, followed by the redirect
            ' action.
            redirect.Initialize(New ContentModuleConfig With {.Actions = New List(Of ActionConfig) From {
                New ActionConfig With {.ModuleIdentifier = "CLOSETEXT", .Configuration = System.Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("<p>Obrigado!</p>"))},
                New ActionConfig With {.ModuleIdentifier = "REDIRECT", .Configuration = target}}})
            ' Redirect returns its own REDIRECT setting, not the configuration of the action
            ' listed before it.
            Assert.Equal(target, redirect.GetConfiguration())
        End Sub

        <Fact>
        Public Sub SetupInstallsMigratesAnOldFormAndRollsItBack()
            ' install: the script runs on MariaDB, then the page modules are registered
            Assert.Contains("Script executado com sucesso!", InstallForms())
            ' (then it registers the page modules by loading their .ascx, which only the site's ASP.NET compiles: the
            ' test's domain is no web host, so that part answers its error here)

            ' an old-generation form (DrataVia.SelbeRa.Management's management) with the files its designer wrote: the fields
            ' (XMLConfig.xml) and the pages (XMLLayout.xml)
            Dim areaId As Integer = NewArea("Jobs").Id
            ' An old-generation form is added through its own management class, with a random
            ' alias and the new area.
            Dim old As New DrataVia.SelbeRa.Structs.confFormulario With {.PortalID = 1, .AreaID = areaId, .Titulo = "Antigo", .Apelido = "zo" & Guid.NewGuid().ToString("N").Substring(0, 10)}
            old.Id = New DrataVia.SelbeRa.Management.DLFormulario().Add(old, 0)
            ' The folder taken from the LAYOUT path is created first, then both files are written
            ' to their typed paths.
            Dim folder As String = Path.GetDirectoryName(Lorvavex.Forms.Management.Ferramentas.Diretorios.GetPathName(areaId, old.Id, Lorvavex.Forms.Management.Ferramentas.Diretorios.TipoArquivo.LAYOUT))
            Directory.CreateDirectory(folder)
            ' The LAYOUT-typed path receives the objects XML. TextBox1 there carries the alias
            ' Nome, the tooltip, the module id and the type nVarChar.
            File.WriteAllText(Lorvavex.Forms.Management.Ferramentas.Diretorios.GetPathName(areaId, old.Id, Lorvavex.Forms.Management.Ferramentas.Diretorios.TipoArquivo.LAYOUT),
                "<forms2005_XML><Objetos><TextBox1><Apelido>Nome</Apelido><ToolTip>Nome do cliente</ToolTip><ModItemID>67076D67-CE44-49F4-ADFA-8D36C5C0B779</ModItemID><Tipo>TextBox</Tipo><MaxLenght>50</MaxLenght><Obrigatorio>False</Obrigatorio><TipoCampo>nVarChar</TipoCampo></TextBox1></Objetos></forms2005_XML>")
            ' The CONFIG-typed path receives the pages XML. The layout HTML is escaped as the text
            ' of PAGE0001, and the file is written in code page 1252.
            File.WriteAllText(Lorvavex.Forms.Management.Ferramentas.Diretorios.GetPathName(areaId, old.Id, Lorvavex.Forms.Management.Ferramentas.Diretorios.TipoArquivo.CONFIG),
                "<PAGES><PAGE0001>" & System.Security.SecurityElement.Escape("<div id=""TextBox1"" moditemid=""67076d67-ce44-49f4-adfa-8d36c5c0b779"">Nome</div>") & "</PAGE0001></PAGES>", Text.Encoding.GetEncoding(1252))

            ' migrate: the old forms (no new configuration) get one from their files, in a background task
            Dim migration = New Lorvavex.Forms.Engine.Compatibility.FormsMigration().ExecuteSetup("")
            ' The migration's messages name the form by title and alias.
            Assert.Contains($"Formulário Antigo[{old.Apelido}] migrado com sucesso!", Messages(migration))
            Dim migrated As FormularioConfig = FormConfigManager.GetInfo(old.Id)
            ' The migrated field takes its Titulo from the old tooltip and keeps the module id.
            Dim field As ControlConfig = Lorvavex.Forms.Engine.Configuration.ConfigurationManager.GetFieldsConfiguration(migrated, False).Single(Function(f) f.Apelido = "Nome")
            Assert.Equal("67076D67-CE44-49F4-ADFA-8D36C5C0B779", field.ModuleIdentifier)
            Assert.Equal("Nome do cliente", field.Titulo)
            Assert.Contains("TextBox1", migrated.FormLayout)

            ' roll back: the script runs, and the migrated form is back to the old format
            Dim rollback = New Lorvavex.Forms.Engine.Compatibility.FormsRollBack().ExecuteSetup("")
            Assert.Contains($"Formulário Antigo[{old.Apelido}] recuperado para o formato antigo com sucesso!", Messages(rollback))
            ' After rollback, the form has no new-format configuration at all.
            Assert.Null(FormConfigManager.GetInfo(old.Id).Configuration)
        End Sub

        Private Shared Function Messages(results As IEnumerable(Of DrataVia.ValdaRex.PortalCore.PortalConfigProvider.ExecResult)) As String
            ' The results' messages are joined with " | " so a single Contains can find any one of
            ' them.
            Return String.Join(" | ", results.Select(Function(r) r.ExecMessage))
        End Function

        ''' <summary>
        ''' The WSDL describes one document-literal operation, GetCity, which takes a string code
        ''' and returns GetCityResult. Its namespace matches the canned response, and {URL} is
        ''' replaced with each service's own address.
        ''' </summary>
        Private Const CityWsdl As String =
            "<wsdl:definitions xmlns:wsdl=""http://schemas.xmlsoap.org/wsdl/"" xmlns:soap=""http://schemas.xmlsoap.org/wsdl/soap/"" xmlns:s=""http://www.w3.org/2001/XMLSchema"" xmlns:tns=""http://tempuri.org/"" targetNamespace=""http://tempuri.org/"">" &
            "<wsdl:types><s:schema elementFormDefault=""qualified"" targetNamespace=""http://tempuri.org/"">" &
            "<s:element name=""GetCity""><s:complexType><s:sequence><s:element minOccurs=""0"" name=""code"" type=""s:string""/></s:sequence></s:complexType></s:element>" &
            "<s:element name=""GetCityResponse""><s:complexType><s:sequence><s:element minOccurs=""0"" name=""GetCityResult"" type=""s:string""/></s:sequence></s:complexType></s:element>" &
            "</s:schema></wsdl:types>" &
            "<wsdl:message name=""GetCityIn""><wsdl:part name=""parameters"" element=""tns:GetCity""/></wsdl:message>" &
            "<wsdl:message name=""GetCityOut""><wsdl:part name=""parameters"" element=""tns:GetCityResponse""/></wsdl:message>" &
            "<wsdl:portType name=""CitySoap""><wsdl:operation name=""GetCity""><wsdl:input message=""tns:GetCityIn""/><wsdl:output message=""tns:GetCityOut""/></wsdl:operation></wsdl:portType>" &
            "<wsdl:binding name=""CitySoap"" type=""tns:CitySoap""><soap:binding transport=""http://schemas.xmlsoap.org/soap/http""/>" &
            "<wsdl:operation name=""GetCity""><soap:operation soapAction=""http://tempuri.org/GetCity"" style=""document""/><wsdl:input><soap:body use=""literal""/></wsdl:input><wsdl:output><soap:body use=""literal""/></wsdl:output></wsdl:operation></wsdl:binding>" &
            "<wsdl:service name=""City""><wsdl:port name=""CitySoap"" binding=""tns:CitySoap""><soap:address location=""{URL}""/></wsdl:port></wsdl:service></wsdl:definitions>"

    End Class

End Namespace
