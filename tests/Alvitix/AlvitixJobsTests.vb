' xUnit tests that drive the mobile-form modules end to end. Each test makes its own form through
' NewForm, whose random table name keeps tests apart, and then runs one job. The data-source tests
' write temporary XML files, call a stored procedure, or start a local HttpListener that serves a
' WSDL and a SOAP answer. The export tests open the produced .fex zip and read its
' FormConfiguration.xml. The Web API tests call the controller directly with a request built by
' hand, and the shared constructor prepares the app domain before any test runs.
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI
Imports SELVILOR.Alvitix
Imports SELVILOR.Alvitix.Objects
Imports DrataVia.Library.CacheManagement
Imports Newtonsoft.Json.Linq
Imports NZ = SELVILOR.Alvitix.Lorvavex
Imports Xunit

''' <summary>
''' The jobs of the mobile forms (Alvitix, SELVILOR.Alvitix.UI, SELVILOR.Alvitix.Management, SELVILOR.Alvitix.Engine, SELVILOR.Alvitix.Lorvavex): design a form, feed its fields from data
''' sources, publish it, export it, and use it in the workflow and through its Web API.
''' </summary>
Public Class AlvitixJobsTests
    Inherits UsersTest

    ''' <summary>
    ''' System.Web reads the application's virtual and physical paths from these app-domain values.
    ''' Outside a web host they are absent, so they are set to the root and the test folder; when a
    ''' host has already set them, they are left alone.
    ''' </summary>
    Shared Sub New()
        If AppDomain.CurrentDomain.GetData(".appVPath") Is Nothing Then
            AppDomain.CurrentDomain.SetData(".appVPath", "/")
            AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
        End If
    End Sub

    ''' <summary>
    ''' The table name is "T" plus the first 12 hex digits of a new GUID in upper case, 13
    ''' characters in all. The tests use form.Id after Create, so they rely on Create to fill it.
    ''' </summary>
    Private Shared Function NewForm(title As String) As Objects.Form
        Dim form As New Objects.Form With {.Title = title, .AreaId = 1,
                                           .TableName = "T" & Guid.NewGuid().ToString("N").Substring(0, 12).ToUpper()}
        Management.Form.Create(form)
        Return form
    End Function

    ''' <summary>
    ''' DefaultValue is either a literal or the token from DataSourceValue(...).Value, which tells
    ''' LoadDataSources which source and column to read.
    ''' </summary>
    Private Shared Function NewField(form As Objects.Form, title As String, Optional value As String = Nothing) As TextBoxField
        Dim field As New TextBoxField With {.FormId = form.Id, .Title = title, .DefaultValue = value}
        Management.FormField.Create(field, False)
        Return field
    End Function

    <Fact>
    Public Sub FieldsAreFilledFromAProcedureAndAnXmlFile()
        Dim form As Objects.Form = NewForm("Sources")
        ' the procedure takes the city code from the field CODE
        Dim cities As New ProcedureDS With {.FormId = form.Id, .Title = "Cities", .ProcedureName = "alv_GetCity", .ConnectionStringAlias = "ConnectionString"}
        ' Single requires alv_GetCity to have exactly one parameter. Its ExecValue "%@CODE@%"
        ' binds it to the field named CODE, so the procedure runs with that field's value.
        Dim params As List(Of DataSource.Parameter) = Management.DataSource.GetProcedureParams("ConnectionString", "alv_GetCity").ToList
        params.Single.ExecValue = "%@CODE@%"
        cities.Parameters = params
        Management.DataSource.Create(cities)
        Dim xmlFile As String = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString("N") & ".xml")
        File.WriteAllText(xmlFile, "<places><place><CODE>OPO</CODE><NAME>Porto</NAME></place></places>")
        Dim places As New XMLFileDS With {.FormId = form.Id, .Title = "Places", .FileName = xmlFile}
        Management.DataSource.Create(places)
        NewField(form, "Code", "LIS")
        ' Field names are the titles in upper case, so "City" is found below as CITY.
        NewField(form, "City", New DataSourceValue(cities.Id, "Cities", "NAME").Value)
        NewField(form, "Place", New DataSourceValue(places.Id, "Places", "NAME").Value)

        Dim fields As IEnumerable(Of Objects.FormField) = Management.FormField.List(form.Id)
        Services.Execution.LoadDataSources(fields)

        ' CODE defaults to LIS, so the procedure's NAME for LIS gives "City LIS". CODE feeds a
        ' source, hence UpdateSources, and PLACE takes the first row of the XML file.
        Assert.Equal("City LIS", fields.Single(Function(f) f.Name = "CITY").DefaultValue)
        Assert.Equal("Porto", fields.Single(Function(f) f.Name = "PLACE").DefaultValue)
        Assert.True(fields.Single(Function(f) f.Name = "CODE").UpdateSources)
        File.Delete(xmlFile)
    End Sub

    ''' <summary>
    ''' A data source whose name holds a dot ("Places.xml") still hands its NAME column to the field.
    ''' </summary>
    <Fact>
    Public Sub SourceNameWithADotFillsTheField()
        Dim form As Objects.Form = NewForm("Dotted")
        Dim xmlFile As String = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString("N") & ".xml")
        File.WriteAllText(xmlFile, "<places><place><CODE>OPO</CODE><NAME>Porto</NAME></place></places>")
        Dim places As New XMLFileDS With {.FormId = form.Id, .Title = "Places.xml", .FileName = xmlFile}
        Management.DataSource.Create(places)
        NewField(form, "Place", New DataSourceValue(places.Id, "Places.xml", "NAME").Value)

        Dim fields As IEnumerable(Of Objects.FormField) = Management.FormField.List(form.Id)
        Services.Execution.LoadDataSources(fields)

        Assert.Equal("Porto", fields.Single(Function(f) f.Name = "PLACE").DefaultValue)
        File.Delete(xmlFile)
    End Sub

    ''' <summary>
    ''' A source whose first row has no value in the column a field names (a null) leaves the field empty.
    ''' </summary>
    <Fact>
    Public Sub SourceRowWithoutTheNamedValueLeavesTheFieldEmpty()
        Dim form As Objects.Form = NewForm("Empty")
        Dim xmlFile As String = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString("N") & ".xml")
        File.WriteAllText(xmlFile, "<places><place><CODE>OPO</CODE></place><place><CODE>LIS</CODE><NAME>Lisboa</NAME></place></places>")
        Dim places As New XMLFileDS With {.FormId = form.Id, .Title = "Places", .FileName = xmlFile}
        Management.DataSource.Create(places)
        NewField(form, "Place", New DataSourceValue(places.Id, "Places", "NAME").Value)

        Dim fields As IEnumerable(Of Objects.FormField) = Management.FormField.List(form.Id)
        Services.Execution.LoadDataSources(fields)

        ' The first row has no NAME and the second row's Lisboa is not used, so only the first row
        ' feeds the field, and its missing value becomes an empty string.
        Assert.Equal("", fields.Single(Function(f) f.Name = "PLACE").DefaultValue)
        File.Delete(xmlFile)
    End Sub

    ''' <summary>
    ''' A web service source asks the service for its description, builds a proxy from it and calls the
    ''' method; a single value comes back as a one-column table (VALUE).
    ''' </summary>
    <Fact>
    Public Sub WebServiceSourceCallsTheServiceAndTabulatesItsAnswer()
        ' Binding to port 0 makes the OS choose a free port. The probe is stopped at once so
        ' HttpListener can take that port.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim listener As New HttpListener
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        ' The background task writes this queue and the test thread reads it, hence a concurrent
        ' queue; it keeps the order in which requests arrived.
        Dim asked As New Concurrent.ConcurrentQueue(Of String)
        Threading.Tasks.Task.Run(
            Sub()
                Try
                    ' GET requests get the WSDL and POST requests get the SOAP answer.
                    ' listener.Stop in the Finally makes GetContext throw, and the empty Catch
                    ' then ends the task quietly.
                    While listener.IsListening
                        Dim ctx As HttpListenerContext = listener.GetContext()
                        asked.Enqueue(ctx.Request.HttpMethod & " " & ctx.Request.Url.PathAndQuery)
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
            Dim source As New WebServiceDS With {.EndPointUrl = $"http://127.0.0.1:{port}/cities.asmx", .MethodName = "GetCity"}

            ' the service's description is read, a proxy compiled from it, and the method called through it
            Dim table As DataTable = source.ExecuteDataSource(New List(Of DataSource.Parameter))
            ' Exactly two calls, in this order: the description fetched with ?WSDL, then the SOAP
            ' call posted to the address that the WSDL names.
            Assert.Equal({"GET /cities.asmx?WSDL", "POST /cities.asmx"}, asked)
            Assert.Equal("Porto", table.Rows.Cast(Of DataRow).Single()("VALUE"))
        Finally
            listener.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' A minimal document/literal WSDL with one operation, GetCity, that takes no inputs and
    ''' returns a string. Its soap:address points back at the listener's port, so the generated
    ''' proxy posts there.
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


    ''' <summary>
    ''' A published form (tests/Alvitix/AlvitixPublishTests) gives a workflow step that shows it its fields.
    ''' </summary>
    <Fact>
    Public Sub PublishedFormGivesTheWorkflowItsFields()
        Dim form As Objects.Form = NewForm("Publish")
        NewField(form, "Name")

        AlvitixPublishTests.UseVbnc()
        Engine.Publish.PublishForm(form.Id, 1)
        NewRequest()
        ' The definition is looked up through the Lorvavex service by the form's GUID, and the
        ' published field NAME must be among its fields.
        Assert.Contains("NAME", NZ.Services.LorvavexForm.GetFormDefinition(0, form.GUID, Nothing).Fields.Select(Function(f) CStr(f.Name)))
    End Sub

    <Fact>
    Public Sub FormIsExportedToAPackage()
        Dim form As Objects.Form = NewForm("Export")
        NewField(form, "Name")
        NewField(form, "Age")
        Management.DataSource.Create(New ProcedureDS With {.FormId = form.Id, .Title = "Cities", .ProcedureName = "alv_GetCity", .ConnectionStringAlias = "ConnectionString"})

        Dim url As String = Engine.Export.GetExportedFormFiles(form.Id)

        Assert.EndsWith($"/MobileForm{form.Id}.fex", url)
        ' The returned URL is virtual; the package file itself lies in the form's physical folder.
        Dim package As String = Path.Combine(Management.Form.GetPhysicalPath(form.Id), $"MobileForm{form.Id}.fex")
        Dim config As New Global.System.Xml.XmlDocument
        Using zip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(package), content As New MemoryStream
            ' The package is a password-protected zip. Only FormConfiguration.xml is extracted,
            ' into a memory stream that is rewound before loading.
            zip.Password = "ZIP_PASSWORD"
            zip("FormConfiguration.xml").Extract(content)
            content.Position = 0
            config.Load(content)
        End Using
        ' The root's children must be exactly Form, Fields and DataSources, in that order.
        Assert.Equal({"Form", "Fields", "DataSources"}, config.DocumentElement.ChildNodes.Cast(Of Global.System.Xml.XmlNode).Select(Function(n) n.Name))
        ' FormField.List also returns SystemField entries, as the import test filters them out, so
        ' the package must hold every listed field, system fields included.
        Assert.Equal(Management.FormField.List(form.Id).Count, config.SelectNodes("/ALVITIX/Fields/FormField").Count)
        Assert.Contains("alv_GetCity", config.SelectSingleNode("/ALVITIX/DataSources/DataSource").InnerText)
        Assert.Contains(form.GUID, config.SelectSingleNode("/ALVITIX/Form").InnerText)
    End Sub

    <Fact>
    Public Sub PackageIsImportedAsANewForm()
        Dim form As Objects.Form = NewForm("Import")
        NewField(form, "Name")
        NewField(form, "Age")
        Engine.Export.GetExportedFormFiles(form.Id)
        Dim package As String = Path.Combine(Management.Form.GetPhysicalPath(form.Id), $"MobileForm{form.Id}.fex")

        ' the package's form, as the import dialog shows it, then its import as a new form with its own table
        Assert.Equal(form.GUID, Engine.Export.PrepareImport(package).GUID)
        Dim tableName As String = "T" & Guid.NewGuid().ToString("N").Substring(0, 12).ToUpper()
        ' Read back with CacheType.NoCache, so the title and table name come from the store and
        ' not from a cached copy.
        Dim imported As Objects.Form = Management.Form.GetInfo(Engine.Export.ImportForm(package, 0, tableName, "Imported", 1), CacheType.NoCache)
        Assert.Equal({"Imported", tableName}, {imported.Title, imported.TableName})
        Assert.NotEqual(form.Id, imported.Id)
        ' System fields are left out and the names sorted, so only the two user fields are
        ' compared, whatever order they were created in.
        Assert.Equal({"AGE", "NAME"}, Management.FormField.List(imported.Id).Where(Function(f) Not TypeOf f Is SystemField).Select(Function(f) f.Name).OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub FormWithTwoSourcesOnOneXmlFileIsExported()
        Dim form As Objects.Form = NewForm("Two sources")
        NewField(form, "Name")
        ' The file is written under the physical folder, while both sources name it by the form's
        ' virtual path plus "/cities.xml". The two sources share that one file, and the test
        ' passes when the export still produces its package.
        File.WriteAllText(Path.Combine(Management.Form.GetPhysicalPath(form.Id), "cities.xml"), "<cities><city><NAME>Porto</NAME></city></cities>")
        For Each title As String In {"Cities", "Towns"}
            Management.DataSource.Create(New XMLFileDS With {.FormId = form.Id, .Title = title, .FileName = Management.Form.GetPath(form.Id) & "/cities.xml"})
        Next

        Assert.EndsWith($"/MobileForm{form.Id}.fex", Engine.Export.GetExportedFormFiles(form.Id))
    End Sub

    Private Shared Function Api(controller As NZ.AlvitixLorvavexController) As NZ.AlvitixLorvavexController
        ' A controller made outside the Web API pipeline has no request, so this gives it a POST
        ' request with its own configuration for building its responses.
        controller.Request = New HttpRequestMessage(HttpMethod.Post, "http://localhost/api/alvitix/forms/offline/")
        controller.Request.SetConfiguration(New HttpConfiguration())
        Return controller
    End Function

    <Fact>
    Public Sub OfflineRoutesListTheUsersFormsAndRefuseASyncWithoutData()
        Dim login As String = NewLogin("alvitix")
        CreateUser(login, "Secret#123")
        NewRequest(login)
        Dim userId As Integer = DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser.Id
        ' one offline form handed to the user, one to someone else
        Dim offline = {userId, userId + 1}.Select(
            Function(user)
                ' ItemWorkflowId is random between 100000 and Integer.MaxValue - 1 so that runs do
                ' not reuse one. Configuration is set after Create because it embeds the Id that
                ' Create assigned, for example {"offlineId":42}.
                Dim form As New NZ.Objects.OfflineForm With {.ActivityId = 1, .FormId = 7, .FormAlias = "F7", .ItemWorkflowId = New Random().Next(100000, Integer.MaxValue), .Title = "Visit", .ProcessId = 3}
                NZ.Management.OfflineForm.Create(form)
                form.Configuration = $"{{""offlineId"":{form.Id}}}"
                NZ.Management.OfflineForm.Update(form)
                NZ.Management.OfflineFormUser.Create(New NZ.Objects.OfflineFormUser With {.OfflineFormId = form.Id, .UserId = user})
                Return form
            End Function).ToArray()

        Dim listed As HttpResponseMessage = Api(New NZ.AlvitixLorvavexController).ListOffline()
        Assert.Equal(HttpStatusCode.OK, listed.StatusCode)
        Dim items As List(Of JObject) = DirectCast(DirectCast(listed.Content, ObjectContent).Value, List(Of JObject))
        ' Only the form handed to the current user is listed, and its offlineId equals that form's
        ' Id.
        Assert.Equal({offline(0).Id}, items.Select(Function(i) CInt(i("offlineId"))))

        Assert.Equal(HttpStatusCode.BadRequest, Api(New NZ.AlvitixLorvavexController).ExecOffline(offline(0).Id, Nothing).StatusCode)

        ' A request with no login makes the same listing answer 401.
        NewRequest()
        Assert.Equal(HttpStatusCode.Unauthorized, Api(New NZ.AlvitixLorvavexController).ListOffline().StatusCode)
    End Sub

    <Fact>
    Public Sub AppLoaderMapsTheAlvitixRoutes()
        ' Init adds to the static RouteTable.Routes, so the routes remain for the rest of the
        ' process; the test checks only Route entries, by their URL patterns.
        Call New NZ.AlvitixAppLoader().Init(Nothing)

        Dim urls As IEnumerable(Of String) = Web.Routing.RouteTable.Routes.OfType(Of Web.Routing.Route).Select(Function(r) r.Url)
        Assert.Contains("api/alvitix/forms/offline/", urls)
        Assert.Contains("api/alvitix/forms/offline/{offlineid}/exec/", urls)
        Assert.Contains("api/alvitix/forms/{formid}/items/{itemid}/sources/", urls)
    End Sub

End Class
