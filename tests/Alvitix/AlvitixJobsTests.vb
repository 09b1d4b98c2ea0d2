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
''' The jobs of the mobile forms (Alvitix, 008/063/065/004): design a form, feed its fields from data
''' sources, publish it, export it, and use it in the workflow and through its Web API.
''' </summary>
Public Class AlvitixJobsTests
    Inherits UsersTest

    Shared Sub New()
        If AppDomain.CurrentDomain.GetData(".appVPath") Is Nothing Then
            AppDomain.CurrentDomain.SetData(".appVPath", "/")
            AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
        End If
    End Sub

    Private Shared Function NewForm(title As String) As Objects.Form
        Dim form As New Objects.Form With {.Title = title, .AreaId = 1,
                                           .TableName = "T" & Guid.NewGuid().ToString("N").Substring(0, 12).ToUpper()}
        Management.Form.Create(form)
        Return form
    End Function

    Private Shared Function NewField(form As Objects.Form, title As String, Optional value As String = Nothing) As TextBoxField
        Dim field As New TextBoxField With {.FormId = form.Id, .Title = title, .DefaultValue = value}
        Management.FormField.Create(field, False)
        Return field
    End Function

    ''' <summary>The designer page of a form with its fields editor where the markup puts it: in the
    ''' fields view of mvEditor, inside the page's form, and the editor's grid with its columns.</summary>
    Private Shared Function DesignerOf(form As Objects.Form) As UI.AlvitixMobileEdit
        Dim page As UI.AlvitixMobileEdit = PageDriver.Build(Of UI.AlvitixMobileEdit)()
        page.AppRelativeVirtualPath = "~/WFAdmin/Alvitix/AlvitixMobileEdit.aspx"
        Dim state As StateBag = CType(GetType(Control).GetProperty("ViewState", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(page), StateBag)
        state("FormId") = form.Id
        Dim htmlForm As New HtmlControls.HtmlForm With {.ID = "form1"}
        page.Controls.Add(htmlForm)
        htmlForm.Controls.Add(PageDriver.Ctl(Of MultiView)(page, "mvEditor"))
        PageDriver.Ctl(Of MultiView)(page, "mvEditor").Controls.Add(PageDriver.Ctl(Of View)(page, "vwFields"))
        Dim editor As UI.fieldsEditor = PageDriver.Ctl(Of UI.fieldsEditor)(page, "fields")
        PageDriver.Ctl(Of View)(page, "vwFields").Controls.Add(editor)
        Dim grid As RadGrid = PageDriver.Ctl(Of RadGrid)(editor, "grdFields")
        grid.MasterTableView.Columns.Add(New GridTemplateColumn With {.UniqueName = "IMAGE", .ItemTemplate = New CompiledTemplateBuilder(
            Sub(cell)
                cell.Controls.Add(New Image With {.ID = "imgTipo"})
                cell.Controls.Add(New HiddenField With {.ID = "fieldId"})
            End Sub)})
        For Each column As String In {"FIELDTYPE", "TITLE", "GROUPNAME"}
            grid.MasterTableView.Columns.Add(New GridBoundColumn With {.UniqueName = column, .DataField = column})
        Next
        grid.MasterTableView.Columns.Add(New GridTemplateColumn With {.UniqueName = "COLUMNNAME", .ItemTemplate = New CompiledTemplateBuilder(Sub(cell) cell.Controls.Add(New Label With {.ID = "lblColumnName"}))})
        grid.MasterTableView.Columns.Add(New GridTemplateColumn With {.UniqueName = "DELETE", .ItemTemplate = New CompiledTemplateBuilder(Sub(cell) cell.Controls.Add(New Button With {.ID = "btnDel"}))})
        Return page
    End Function

    <Fact>
    Public Sub DesignerCreatesThreeFieldsAndReordersThem()
        Dim form As Objects.Form = NewForm("Design")
        Dim page As UI.AlvitixMobileEdit = DesignerOf(form)
        Dim editor As UI.fieldsEditor = PageDriver.Ctl(Of UI.fieldsEditor)(page, "fields")

        PageDriver.Raise(page, "ResetContextItems")
        For index As Integer = 1 To 3
            PageDriver.Ctl(Of DropDownList)(page, "ddlControls").SelectedValue = "textboxfield"
            PageDriver.Raise(page, "btnAddControl_Click")
        Next

        Dim grid As RadGrid = PageDriver.Ctl(Of RadGrid)(editor, "grdFields")
        Assert.Equal(3, grid.Items.Count)
        Dim designed As List(Of Objects.FormField) = Management.FormField.List(form.Id).Where(Function(f) Not TypeOf f Is SystemField).OrderBy(Function(f) f.Order).ToList
        Assert.Equal({1, 2, 3}, designed.Select(Function(f) f.Order))
        Assert.All(designed, Sub(f) Assert.IsType(Of TextBoxField)(f))
        Assert.Equal(designed.Select(Function(f) f.Id.ToString), grid.Items.Cast(Of GridItem).Select(Function(i) CType(i.FindControl("fieldId"), HiddenField).Value))

        ' the last field is dragged onto the first row
        editor.IndexAndLoad(designed(2).Id, 1)

        Dim reordered As List(Of Objects.FormField) = Management.FormField.List(form.Id).Where(Function(f) Not TypeOf f Is SystemField).OrderBy(Function(f) f.Order).ToList
        Assert.Equal({designed(2).Id, designed(0).Id, designed(1).Id}, reordered.Select(Function(f) f.Id))
        Assert.Equal({1, 2, 3}, reordered.Select(Function(f) f.Order))
        Assert.Equal(designed(2).Id.ToString, CType(grid.Items(0).FindControl("fieldId"), HiddenField).Value)
    End Sub

    <Fact>
    Public Sub FieldsAreFilledFromAProcedureAndAnXmlFile()
        Dim form As Objects.Form = NewForm("Sources")
        ' the procedure takes the city code from the field CODE
        Dim cities As New ProcedureDS With {.FormId = form.Id, .Title = "Cities", .ProcedureName = "alv_GetCity", .ConnectionStringAlias = "ConnectionString"}
        Dim params As List(Of DataSource.Parameter) = Management.DataSource.GetProcedureParams("ConnectionString", "alv_GetCity").ToList
        params.Single.ExecValue = "%@CODE@%"
        cities.Parameters = params
        Management.DataSource.Create(cities)
        Dim xmlFile As String = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString("N") & ".xml")
        File.WriteAllText(xmlFile, "<places><place><CODE>OPO</CODE><NAME>Porto</NAME></place></places>")
        Dim places As New XMLFileDS With {.FormId = form.Id, .Title = "Places", .FileName = xmlFile}
        Management.DataSource.Create(places)
        NewField(form, "Code", "LIS")
        NewField(form, "City", New DataSourceValue(cities.Id, "Cities", "NAME").Value)
        NewField(form, "Place", New DataSourceValue(places.Id, "Places", "NAME").Value)

        Dim fields As IEnumerable(Of Objects.FormField) = Management.FormField.List(form.Id)
        Services.Execution.LoadDataSources(fields)

        Assert.Equal("City LIS", fields.Single(Function(f) f.Name = "CITY").DefaultValue)
        Assert.Equal("Porto", fields.Single(Function(f) f.Name = "PLACE").DefaultValue)
        Assert.True(fields.Single(Function(f) f.Name = "CODE").UpdateSources)
        File.Delete(xmlFile)
    End Sub

    ''' <summary>
    ''' A web service source asks the service for its description, builds a proxy from it and calls the
    ''' method; a single value comes back as a one-column table (VALUE).
    ''' </summary>
    <Fact>
    Public Sub WebServiceSourceCallsTheServiceAndTabulatesItsAnswer()
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim listener As New HttpListener
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        Dim asked As New Concurrent.ConcurrentQueue(Of String)
        Threading.Tasks.Task.Run(
            Sub()
                Try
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
            Assert.Equal({"GET /cities.asmx?WSDL", "POST /cities.asmx"}, asked)
            Assert.Equal("Porto", table.Rows.Cast(Of DataRow).Single()("VALUE"))
        Finally
            listener.Stop()
        End Try
    End Sub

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
    ''' Publishing checks the form's table (none yet), creates it from the DDL templates, keeps a snapshot,
    ''' and builds the form's classes from the code templates (tests/Alvitix/AlvitixPublishTests): the
    ''' form is published and its classes are loaded, so a workflow step that shows it gets its fields.
    ''' </summary>
    <Fact>
    Public Sub PublishChecksTheTableThenCreatesItAndTheFormClasses()
        Dim form As Objects.Form = NewForm("Publish")
        NewField(form, "Name")

        Dim messages As IEnumerable(Of Constants.ConfigurationResultMessage) = Engine.DatabaseCreation.PrepareCreation(form.Id)
        Assert.Equal(Constants.MessageType.Info, messages.Single.Type)

        AlvitixPublishTests.UseVbnc()
        Engine.Publish.PublishForm(form.Id, 1)
        Assert.True(Engine.DatabaseCreation.TableExists(form.TableName))
        Assert.NotNull(Management.Form.GetInfo(form.Id, CacheType.NoCache).PublishDate)
        Assert.True(Services.Execution.GetExecEngine(form.Id).IsLoaded)
        NewRequest()
        Assert.Contains("NAME", NZ.Services.LorvavexForm.GetFormDefinition(0, form.GUID, Nothing).Fields.Select(Function(f) CStr(f.Name)))
    End Sub

    ' The import (Export.PrepareImport/ImportForm) unpacks into the data folder of area 1, which
    ' outside a web host is the file system root here: see the report.
    <Fact>
    Public Sub FormIsExportedToAPackage()
        Dim form As Objects.Form = NewForm("Export")
        NewField(form, "Name")
        NewField(form, "Age")
        Management.DataSource.Create(New ProcedureDS With {.FormId = form.Id, .Title = "Cities", .ProcedureName = "alv_GetCity", .ConnectionStringAlias = "ConnectionString"})

        Dim url As String = Engine.Export.GetExportedFormFiles(form.Id)

        Assert.EndsWith($"/MobileForm{form.Id}.fex", url)
        Dim package As String = Path.Combine(Management.Form.GetPhysicalPath(form.Id), $"MobileForm{form.Id}.fex")
        Dim config As New Global.System.Xml.XmlDocument
        Using zip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(package), content As New MemoryStream
            zip.Password = "ZIP_PASSWORD"
            zip("FormConfiguration.xml").Extract(content)
            content.Position = 0
            config.Load(content)
        End Using
        Assert.Equal({"Form", "Fields", "DataSources"}, config.DocumentElement.ChildNodes.Cast(Of Global.System.Xml.XmlNode).Select(Function(n) n.Name))
        Assert.Equal(Management.FormField.List(form.Id).Count, config.SelectNodes("/ALVITIX/Fields/FormField").Count)
        Assert.Contains("alv_GetCity", config.SelectSingleNode("/ALVITIX/DataSources/DataSource").InnerText)
        Assert.Contains(form.GUID, config.SelectSingleNode("/ALVITIX/Form").InnerText)
    End Sub

    Private Shared Function Api(controller As NZ.AlvitixLorvavexController) As NZ.AlvitixLorvavexController
        controller.Request = New HttpRequestMessage(HttpMethod.Post, "http://localhost/api/alvitix/forms/offline/")
        controller.Request.SetConfiguration(New HttpConfiguration())
        Return controller
    End Function

    <Fact>
    Public Sub OfflineRoutesListTheUsersFormsAndSkipAFormAlreadySynced()
        Dim login As String = NewLogin("alvitix")
        CreateUser(login, "Secret#123")
        NewRequest(login)
        Dim userId As Integer = DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser.Id
        Dim offline As New NZ.Objects.OfflineForm With {.ActivityId = 1, .FormId = 7, .FormAlias = "F7", .ItemWorkflowId = New Random().Next(100000, Integer.MaxValue),
                                                            .Title = "Visit", .ProcessId = 3, .Configuration = "{""formId"":7,""title"":""Visit""}"}
        NZ.Management.OfflineForm.Create(offline)
        NZ.Management.OfflineFormUser.Create(New NZ.Objects.OfflineFormUser With {.OfflineFormId = offline.Id, .UserId = userId})

        Dim listed As HttpResponseMessage = Api(New NZ.AlvitixLorvavexController).ListOffline()
        Assert.Equal(HttpStatusCode.OK, listed.StatusCode)
        Dim items As List(Of JObject) = DirectCast(DirectCast(listed.Content, ObjectContent).Value, List(Of JObject))
        Assert.Equal("Visit", items.Single()("title").ToString)

        Assert.Equal(HttpStatusCode.BadRequest, Api(New NZ.AlvitixLorvavexController).ExecOffline(offline.Id, Nothing).StatusCode)
        Assert.Equal(HttpStatusCode.OK, Api(New NZ.AlvitixLorvavexController).ExecOffline(-offline.Id, New JObject).StatusCode)

        NewRequest()
        Assert.Equal(HttpStatusCode.Unauthorized, Api(New NZ.AlvitixLorvavexController).ListOffline().StatusCode)
    End Sub

    <Fact>
    Public Sub AppLoaderMapsTheAlvitixRoutes()
        Call New NZ.AlvitixAppLoader().Init(Nothing)

        Dim urls As IEnumerable(Of String) = Web.Routing.RouteTable.Routes.OfType(Of Web.Routing.Route).Select(Function(r) r.Url)
        Assert.Contains("api/alvitix/forms/offline/", urls)
        Assert.Contains("api/alvitix/forms/offline/{offlineid}/exec/", urls)
        Assert.Contains("api/alvitix/forms/{formid}/items/{itemid}/sources/", urls)
    End Sub

End Class
