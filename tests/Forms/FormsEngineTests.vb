' Exercises the forms engine's data sources, its HTML layout fix-up, the editor's Web API and a
' form's export and import, all without a running site. The lazily built order form supplies a
' compiled record class. Order creates an instance of it and fills it by reflection. Run passes a
' data source config and a record to DataSourceManager and returns the table named by the config's
' identifier. RunFormula builds a FORMULAS config from a "NAME=VALUE;..." string and runs it
' through Run. Update calls the editor controller directly, and Field reads the stored JSON back
' to show what the controller kept.
Imports System.Globalization
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports Lorvavex.Forms.Engine.DataSources
Imports Lorvavex.Forms.Engine.DEVOPS
Imports Lorvavex.Forms.Engine.FormControl
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Objects
Imports Lorvavex.Forms.Structs
Imports Newtonsoft.Json
Imports Xunit

Namespace Forms

    ''' <summary>
    ''' The forms engine (Lorvavex.Forms.Engine) and the editor's Web API (Lorvavex.Forms.UI): formulas, data sources run by the engine's
    ''' DataSourceManager, the editor's config updates and the .fex export/import of a form.
    ''' </summary>
    Public Class FormsEngineTests

        ''' <summary>
        ''' The record class of a form of the test's own (fields Price, Qty, Status): the form's storage classes
        ''' generated and compiled at run time (VB, through stubs/vbnc), as a form's test version has them.
        ''' </summary>
        Private Shared ReadOnly OrderForm As New Lazy(Of DataManager)(
            Function()
                ' The run-time compiler is switched on before the form is saved and its classes
                ' are built. The Lazy runs this whole body once, on first use, so every test
                ' shares one order form.
                AlvitixPublishTests.UseVbnc()
                ' Each "Alias|Type" entry becomes one text field. For example, "Qty|Int" at index
                ' 1 gives identifier TextBox2, alias and title Qty, DBType Int and Order 1.
                Dim fields = {"Price|Decimal", "Qty|Int", "Status|nVarChar"}.Select(Function(f, i) New ControlConfig With {.Identifier = "TextBox" & (i + 1), .Apelido = f.Split("|"c)(0), .Titulo = f.Split("|"c)(0),
                    .DBType = f.Split("|"c)(1), .ModuleIdentifier = "67076D67-CE44-49F4-ADFA-8D36C5C0B779", .Order = i})
                ' A random alias ("zo" plus 10 hex digits) makes each test run save a new form
                ' rather than reuse an old one.
                Dim form As New FormularioConfig With {.Apelido = "zo" & Guid.NewGuid().ToString("N").Substring(0, 10), .Titulo = "Order", .AreaId = 1, .PortalId = 1,
                    .FormLayout = "", .Configuration = JsonConvert.SerializeObject(fields)}
                FormConfigManager.Save(form)
                ' The manager is opened on version 0 of the form that was just saved.
                Return New DataManager(form.Id, 0)
            End Function)

        ''' <summary>A new record of the order form, with the values given by field.</summary>
        Friend Shared Function Order(ParamArray values As Object()) As IFormsDataObject
            ' The record class lives in the same compiled assembly as the CRUD class and is named
            ' "OBJ_" plus the manager's class name.
            Dim recordType As Type = OrderForm.Value.DataCRUDClass.GetType().Assembly.GetType("OBJ_" & OrderForm.Value.ClassName)
            Dim record As IFormsDataObject = CType(Activator.CreateInstance(recordType), IFormsDataObject)
            ' The arguments alternate property name and value. For example, Order("Price", 2.5D,
            ' "Qty", 4) sets Price to 2.5 and Qty to 4, and Order() leaves every property at its
            ' default. Reflection's SetValue does not convert types, so a Decimal property needs a
            ' Decimal argument (2.5D).
            For i As Integer = 0 To values.Length - 1 Step 2
                recordType.GetProperty(CStr(values(i))).SetValue(record, values(i + 1))
            Next
            Return record
        End Function

        Private Shared Function Run(config As DataSourceConfig, record As IFormsDataObject) As DataTable
            ' DataSourceManager may return Nothing, and the ?. passes that on. The tests that
            ' expect no table rely on this.
            Dim result As DataSet = New DataSourceManager().ExecuteDataSource(config, 1, 1, record, Nothing, Nothing)
            Return result?.Tables(config.Identifier)
        End Function

        Private Shared Function RunFormula(formula As String, parameters As String) As Object
            ' Each entry is split on "=". A value that contains "=" would be cut at that point,
            ' and "VALUE2= " keeps a single space as its value.
            Dim params = parameters.Split(";"c).Select(Function(p) New DataSourceParameter With {.ParameterName = p.Split("="c)(0), .ParameterValue = p.Split("="c)(1)})
            Dim config As New Formulas.FormulaConfig With {.Identifier = "F", .Provider = "FORMULAS", .FormulaIdentifier = formula, .Parameters = params.ToList()}
            ' Formula parameters here are literals, so an empty record is enough. The result is
            ' read from RETURNVALUE in the first row.
            Return Run(config, Order()).Rows(0)("RETURNVALUE")
        End Function

        ''' <summary>
        ''' The cases pin down edge behaviour. A non-numeric value is ignored (1+2.5=3.5). A zero is
        ''' left out of MULTIPLY (2×4=8) and of AVERAGE ((4+2)/2=3), but still counts for MINVALUE.
        ''' Dividing by zero gives 0. CONCAT drops the blank value before replacing "-" with "+".
        ''' TOTALDAYS counts whole days, so 1 day 23 hours gives 1. ADDDAYS rolls over the month
        ''' end.
        ''' </summary>
        <Theory>
        <InlineData("SUM", "VALUE1=1;VALUE2=2.5;VALUE3=x", "3.5")>
        <InlineData("SUBTRACT", "VALUE1=10;VALUE2=3;VALUE3=2", "5")>
        <InlineData("MULTIPLY", "VALUE1=2;VALUE2=0;VALUE3=4", "8")>
        <InlineData("DIVIDE", "DIVIDEND=9;DIVIDER=4", "2.25")>
        <InlineData("DIVIDE", "DIVIDEND=9;DIVIDER=0", "0")>
        <InlineData("AVERAGE", "VALUE1=4;VALUE2=0;VALUE3=2", "3")>
        <InlineData("MAXVALUE", "VALUE1=-3;VALUE2=7;VALUE3=2", "7")>
        <InlineData("MINVALUE", "VALUE1=0;VALUE2=3", "0")>
        <InlineData("PERCENTAGE", "TOTALVALUE=200;PARTIALVALUE=50", "25")>
        <InlineData("GETPERCENTAGE", "TOTALVALUE=200;PERCENTAGE=15", "30")>
        <InlineData("CONCAT", "VALUE1=a-;VALUE2= ;VALUE3=b-c;SEARCH=-;REPLACE=+", "a+b+c")>
        <InlineData("REPLACETEXT", "BASETEXT=a.b.c;SEARCH=.;REPLACE=/", "a/b/c")>
        <InlineData("COPYVALUE", "FORMFIELD=abc", "abc")>
        <InlineData("ADDDAYS", "STARTDATE=2026-01-30;NUMDAYS=3", "2026-02-02 00:00")>
        <InlineData("ADDHOURS", "STARTDATE=2026-01-30 22:00;NUMHOURS=5", "2026-01-31 03:00")>
        <InlineData("TOTALDAYS", "STARTDATE=2026-01-01 10:00;ENDDATE=2026-01-03 09:00", "1")>
        Public Sub FormulaProviderComputesItsValue(formula As String, parameters As String, expected As String)
            Dim value As Object = RunFormula(formula, parameters)
            ' Dates are written as yyyy-MM-dd HH:mm and other values in the invariant culture, so
            ' 3.5 never compares as "3,5".
            Assert.Equal(expected, If(TypeOf value Is Date, CDate(value).ToString("yyyy-MM-dd HH:mm"), Convert.ToString(value, CultureInfo.InvariantCulture)))
        End Sub

        <Fact>
        Public Sub FormulaReadsTheRecordsFields()
            ' A "$$" prefix makes the parameter take its value from the record's field of that
            ' name.
            Dim config As New Formulas.FormulaConfig With {.Identifier = "TOTAL", .Provider = "FORMULAS", .FormulaIdentifier = "MULTIPLY",
                .Parameters = {New DataSourceParameter With {.ParameterName = "VALUE1", .ParameterValue = "$$Price"},
                               New DataSourceParameter With {.ParameterName = "VALUE2", .ParameterValue = "$$Qty"}}}
            ' Price 2.5 times Qty 4 gives 10.
            Assert.Equal(10.0, CDbl(Run(config, Order("Price", 2.5D, "Qty", 4)).Rows(0)("RETURNVALUE")))
        End Sub

        <Fact>
        Public Sub ExpressionComputesFromFieldValues()
            ' FieldParams lists the record fields that the expression reads by name.
            Dim config As New Expressions.ExpressionConfig With {.Identifier = "CALC", .Provider = "EXPRESSIONS", .ExpressionFormula = "Price * Qty", .FieldParams = {"Price", "Qty"}}
            Assert.Equal(10.0, CDbl(Run(config, Order("Price", 2.5D, "Qty", 4)).Rows(0)("RETURNVALUE")))
        End Sub

        <Fact>
        Public Sub ExpressionWithoutARequiredFieldDoesNotRun()
            Dim config As New Expressions.ExpressionConfig With {.Identifier = "CHK", .Provider = "EXPRESSIONS", .ExpressionFormula = "Status == [approved]", .FieldParams = {"Status"}}
            ' A record whose required Status is empty gives no result table at all.
            Assert.Null(Run(config, Order()))
            ' bracketed text matches the field ignoring case and spaces
            Assert.True(CBool(Run(config, Order("Status", "Approved ")).Rows(0)("RETURNVALUE")))
        End Sub

        <Fact>
        Public Sub XmlFileIsReadAsTables()
            Dim xml As String = "<cities><city><name>Porto</name><code>P</code></city><city><name>Lisboa</name><code>L</code></city></cities>"
            ' Content holds the file's text as Base64. The identifier "city" matches the repeated
            ' element, which becomes the table's rows.
            Dim config As New XMLFiles.XMLConfig With {.Identifier = "city", .Provider = "XML", .Filename = "cities.xml", .Content = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(xml))}
            Dim table As DataTable = Run(config, Order())
            Assert.Equal({"Porto", "Lisboa"}, table.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("name"))).ToArray())
        End Sub

        <Fact>
        Public Sub XmlFileBlankAtLoadGivesNoTable()
            ' With no Content, the XML source produces no table.
            Assert.Null(Run(New XMLFiles.XMLConfig With {.Identifier = "blank", .Provider = "XML", .Filename = "blank.xml"}, Order()))
        End Sub

        <Fact>
        Public Sub SourceWithoutRowsGivesNoValue()
            Dim result As New DataSet()
            result.Tables.Add("CITY").Columns.Add("name")
            ' A table that has the column but no rows yields Nothing rather than a value.
            Assert.Null(New DataSourceManager().GetDataSourceValue("name", result))
        End Sub

        <Fact>
        Public Sub LayoutDivWithContentGetsItsWidthAsStyle()
            ' A plain numeric width attribute is removed and rewritten as a pixel width in the
            ' style.
            Dim html As String = Lorvavex.Forms.Engine.FormsCompiler.HTMLTools.FixHTMLContent("<div id=""DIV1"" width=""100""><span>Nome</span></div>")
            Assert.Contains("<div id=""DIV1"" style=""width:100px;""><span>Nome</span></div>", html)
        End Sub

        <Theory>
        <InlineData("<div id=""DIV1"" width=""auto"" height=""10px""><span>Nome</span></div>", "<div id=""DIV1"" width=""auto"" height=""10px""><span>Nome</span></div>")>
        <InlineData("<div id=""DIV1"" width=""100"" style=""max-width: 50%;""><span>Nome</span></div>", "<div id=""DIV1"" style=""width:100px;max-width: 50%;""><span>Nome</span></div>")>
        <InlineData("<div id=""DIV1"" height=""20"" style=""line-height: 2;""><span>Nome</span></div>", "<div id=""DIV1"" style=""height:20px;line-height: 2;""><span>Nome</span></div>")>
        Public Sub LayoutSizeThatIsNoPlainNumberOrBesideAMaxWidthIsKept(layout As String, expected As String)
            ' a size in other units stays as written; a numeric one joins a style of max-width or line-height
            Assert.Contains(expected, Lorvavex.Forms.Engine.FormsCompiler.HTMLTools.FixHTMLContent(layout))
        End Sub

        ' --- the editor's API (its saves through the designer: FormsScreensTests) and the .fex package of a form ---

        Private Shared Function NewForm(areaId As Integer) As FormularioConfig
            ' TextBox1 takes the alias "Nome", which the alias tests then try to reuse. The layout
            ' places only TextBox1.
            Dim field As New ControlConfig With {.Identifier = "TextBox1", .Apelido = "Nome", .Titulo = "Nome", .DBType = "nVarChar",
                                                 .ModuleIdentifier = "67076D67-CE44-49F4-ADFA-8D36C5C0B779"}
            Dim other As New ControlConfig With {.Identifier = "TextBox2", .Apelido = "Email", .Titulo = "Email", .DBType = "nVarChar",
                                                 .ModuleIdentifier = "67076D67-CE44-49F4-ADFA-8D36C5C0B779"}
            Dim form As New FormularioConfig With {.Apelido = "F" & Guid.NewGuid().ToString("N").Substring(0, 12), .Titulo = "Contato",
                                                   .AreaId = areaId, .PortalId = 1, .FormLayout = "<div id=""TextBox1""></div>",
                                                   .Configuration = JsonConvert.SerializeObject({field, other})}
            FormConfigManager.Save(form)
            Return form
        End Function

        Private Shared Function Update(formId As Integer, action As String, control As String, name As String, value As String) As String
            ' The controller is built by hand with a bare request and a fresh configuration, so it
            ' can create responses outside a web host.
            Dim controller As New Lorvavex.Forms.UI.FormsEditorController With {.Request = New HttpRequestMessage(), .Configuration = New HttpConfiguration()}
            Dim response As HttpResponseMessage = controller.UpdateConfig(New Lorvavex.Forms.UI.FormsEditorController.Params With {
                .action = action, .formId = DrataVia.Library.Encryption.EncNumber(formId), .controlName = control, .paramName = name, .paramValue = value})
            ' Refusals also come back with status 200, so the outcome is read from the body text.
            Assert.Equal(HttpStatusCode.OK, response.StatusCode)
            Return response.Content.ReadAsAsync(Of String)().Result
        End Function

        Private Shared Function Field(formId As Integer, identifier As String) As ControlConfig
            ' The saved configuration JSON is read directly, so the test checks what was stored
            ' rather than what the engine computes.
            Return JsonConvert.DeserializeObject(Of List(Of ControlConfig))(FormConfigManager.GetInfo(formId).Configuration).Single(Function(c) c.Identifier = identifier)
        End Function

        <Fact>
        Public Sub EditorRefusesAnAliasInUseOrReserved()
            Dim form As FormularioConfig = NewForm(1)
            ' "nome" differs from TextBox1's "Nome" only in letter case, yet it is refused. The
            ' reserved name "Id" is refused by checkAlias.
            Assert.NotEqual("OK", Update(form.Id, "fieldUpdate", "TextBox2", "Apelido", "nome"))
            Assert.NotEqual("OK", Update(form.Id, "checkAlias", "TextBox2", "Apelido", "Id"))
            Assert.Equal("Email", Field(form.Id, "TextBox2").Apelido)
            Assert.Equal("OK", Update(form.Id, "checkAlias", "TextBox2", "Apelido", "Correio"))
            ' An accepted checkAlias also saves the new alias.
            Assert.Equal("Correio", Field(form.Id, "TextBox2").Apelido)
        End Sub

        <Fact>
        Public Sub FormWithoutConfigurationIsNotExported()
            Dim form As FormularioConfig = NewForm(1)
            form.Configuration = Nothing
            FormConfigManager.Save(form)
            ' A form whose configuration is Nothing makes the export throw, and the message names
            ' the form's id.
            Dim refused = Assert.ThrowsAny(Of Exception)(Function() Export.ExportConfiguration(form.Id, 0))
            Assert.Contains($"Form {form.Id} needs to be migrated before export", refused.Message)
        End Sub

        <Fact>
        Public Sub ImportedFormGivesTheFieldsAccessToTheRoleItCreates()
            ' the package's field is seen by role 987654 of the site it came from; the import creates that role here
            Dim nome As New ControlConfig With {.Identifier = "TextBox1", .Apelido = "Nome", .Titulo = "Nome", .DBType = "nVarChar", .ModuleIdentifier = "67076D67-CE44-49F4-ADFA-8D36C5C0B779"}
            ' AC_VIEW holds the role id from the source site.
            nome.SetPropertyValue("AC_VIEW", "987654")
            Dim json As String = IO.Path.Combine(IO.Path.GetTempPath, "EXPORTFORM_" & Guid.NewGuid().ToString("N") & ".txt")
            ' The package is a temp file that the import locates by folder and file name.
            IO.File.WriteAllText(json, JsonConvert.SerializeObject(New FormularioConfig With {.FormLayout = "", .Configuration = JsonConvert.SerializeObject({nome})}))
            ' CreateNew makes the import create the role. The GUID given here is how the test
            ' finds that role afterwards.
            Dim role As New RoleMappingInfo(987654, "Role " & Guid.NewGuid().ToString("N"), Guid.NewGuid().ToString()) With {.CreateNew = True}
            Dim result = Import.ImportConfiguration(New ImportConfigs(1, IO.Path.GetTempPath, json, 0, False, New List(Of RoleMappingInfo) From {role}, Nothing) With {
                .FormAlias = "F" & Guid.NewGuid.ToString("N").Substring(0, 12), .FormTitle = "Imported"})
            Dim created = DrataVia.AccessManagement.RoleManager.RoleManagement.GetRolebyGuid(role.RoleGUID)
            ' The import rewrites AC_VIEW from the source role id to the id of the role it
            ' created.
            Assert.Equal(created.Id.ToString, Field(result.FormId, "TextBox1").GetPropertyValue(Of String)("AC_VIEW", ""))
        End Sub

    End Class

End Namespace
