Imports System.Text.RegularExpressions
Imports System.Web
Imports Lorvavex.Forms.Engine.Configuration
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Objects
Imports Lorvavex.Forms.Structs
Imports Xunit

Namespace Forms

    ''' <summary>
    ''' The dialogs that the new forms' field properties panel (Lorvavex.Forms.UI's ConfigFrame) opens for a field's access lists and
    ''' validation (Popups/AccessControl.aspx, Popups/ControlValidation.aspx), and the formula service that the forms'
    ''' formula data sources call (DrataVia.SelbeRa.Toolbox.Web.UI's SelbeRaFormulas.asmx), as the site serves them (tests/Site.vb).
    ''' </summary>
    Public Class FormsDialogsTests
        Inherits FormsSite

        ''' <summary>The query with which the properties panel opens a dialog for the form's field (GetPopupOpen).</summary>
        Private Shared Function FieldQuery(form As FormularioConfig, field As String) As String
            Return "FormId=" & Enc(form.Id) & "&Controle=" & HttpUtility.UrlEncode(DrataVia.Library.Encryption.EncQueryStr(field))
        End Function

        ''' <summary>The field's configuration as the form keeps it.</summary>
        Private Shared Function SavedField(form As FormularioConfig, field As String) As ControlConfig
            Return ConfigurationManager.GetFieldsConfiguration(FormConfigManager.GetInfo(form.Id), False).Single(Function(f) f.Identifier = field)
        End Function

        <Fact>
        Public Sub AccessDialogKeepsWhoMayEditAField()
            Dim form As FormularioConfig = NewForm(NewArea("Forms").Id, "Nome")
            Dim login As String = NewUser()
            Dim role = NewRole(NewLogin("Revisores"))
            Dim b As New Browser(login)
            b.Open("WFAdmin/LorvavexForms/Editor/Popups/AccessControl.aspx", FieldQuery(form, "TextBox1") & "&TYPE=EDIT")
            ' the role chosen in the access list's role picker (whose items its client loads from the access control
            ' handler), then OK
            b.Set("selectRole", role.Id.ToString()).Set("selectRole$Input", role.Name).Click("btnOK")
            Assert.Contains("CancelEdit();", b.Html)
            Dim field As ControlConfig = SavedField(form, "TextBox1")
            Assert.Equal(role.Id & ";", field.GetPropertyValue(Of String)("AC_EDIT", ""))
            Assert.Equal("", field.GetPropertyValue(Of String)("AC_VIEW", ""))

            ' opened again, the list holds the role
            b.Open(b.Path, b.Query)
            Assert.Contains(role.Name, b.Text)
        End Sub

        <Fact>
        Public Sub ValidationDialogSetsTheExpressionTheTextBoxIsValidatedWith()
            Dim form As FormularioConfig = NewForm(NewArea("Forms").Id, "Ano")
            Dim b As New Browser(NewUser())
            b.Open("WFAdmin/LorvavexForms/Editor/Popups/ControlValidation.aspx", FieldQuery(form, "TextBox1"))
            ' a text field: its validation type, no ranges
            Assert.DoesNotContain("txtDateStart", b.Html)
            b.Set("ddlValidationType", "REGEXEXPRESSION").Set("txtRegexValidation", "^[0-9]{4}$").Set("txtValidacaoMsg", "Ano com quatro algarismos").Click("btnOK")
            Assert.Contains("CancelEdit();", b.Html)
            Dim field As ControlConfig = SavedField(form, "TextBox1")
            Assert.Equal({"REGEXEXPRESSION", "^[0-9]{4}$", "Ano com quatro algarismos"},
                         {"ValidationType", "RegexValidation", "ValidacaoMsg"}.Select(Function(p) field.GetPropertyValue(Of String)(p, "")))

            ' the published form's text box carries the validator
            Dim published = Publish(FormConfigManager.GetInfo(form.Id))
            Dim control As String = IO.File.ReadAllText(Lorvavex.Forms.Engine.FormsCompiler.CompilerTools.GetControlPath(form.Id, form.Apelido, published.Version, False, False))
            Dim validator As String = Regex.Match(control, "<asp:RegularExpressionValidator ID=""RGX_TextBox1""[^>]*>").Value
            Assert.Contains("ErrorMessage=""Ano com quatro algarismos""", validator)
            Assert.Contains("ValidationExpression=""^[0-9]{4}$""", validator)
        End Sub

        <Fact>
        Public Sub ValidationDialogOfADateFieldSetsItsRange()
            Dim form As FormularioConfig = NewForm(NewArea("Forms").Id, "Entrega")
            Dim field As ControlConfig = SavedField(form, "TextBox1")
            field.DBType = "DateTime"
            form.Configuration = ConfigurationManager.SerializeControlsConfig({field})
            FormConfigManager.Save(form)
            Dim b As New Browser(NewUser())
            b.Open("WFAdmin/LorvavexForms/Editor/Popups/ControlValidation.aspx", FieldQuery(form, "TextBox1"))
            ' a date field: its date range only
            Assert.DoesNotContain("ddlValidationType", b.Html)
            b.Set("txtDateStart", "%%Date.CurrentDate%%").Set("txtDateEnd", "2030-12-31").Click("btnOK")

            Dim validators = FormModule.GetModule(TextBoxModule).GetValidators(SavedField(form, "TextBox1"))
            Dim range As ValidationConfig = validators.Single(Function(v) v.ValidationType = ValidationTypes.Range)
            Assert.Equal({"Date", "%%Date.CurrentDate%%", "2030-12-31"}, {range.DataType, range.RangeMinimum, range.RangeMaximum})
        End Sub

        <Fact>
        Public Sub FormulaDataSourceGetsTheSumFromTheFormulaService()
            ' a form's formula data source (as the old forms' formula sources are imported: the service's method, the
            ' values its parameters), run on a request to the site's own address, which the service answers
            Dim port As Integer = SiteHost.Current.Listen()
            HttpContext.Current = New HttpContext(New HttpRequest("", $"http://127.0.0.1:{port}/", ""), New HttpResponse(New IO.StringWriter()))
            Dim values As String() = {"2", "5", "", "", "", ""}
            Dim sum As New Lorvavex.Forms.Engine.DataSources.SOAPServices.SOAPServiceConfig With {.Identifier = "SOMA", .Provider = "WEBSERVICE",
                .SOAPConfig = New DrataVia.Library.Services.SOAPConfiguration With {.Endpoint = $"http://127.0.0.1:{port}/WFContent/WebServices/SelbeRaFormulas.asmx", .MethodName = "Somar",
                    .Parameters = values.Select(Function(v, i) New DrataVia.Library.Services.ServiceParameter With {.ParameterName = "valor" & (i + 1), .ParameterValue = v}).ToList()}}
            Dim result As System.Data.DataSet = New Lorvavex.Forms.Engine.FormControl.DataSourceManager().ExecuteDataSource(sum, 1, 1, Nothing, Nothing, Nothing)
            Assert.Equal("7", CStr(result.Tables("SOMA").Rows(0)("SOMA")))
        End Sub

        <Fact>
        Public Sub OldFormsDataSourceDialogOffersTheServicesFormulas()
            ' the service's WSDL is read from the site's own address
            SiteHost.Current.Listen()
            NewRequest()
            Dim area = NewArea("SelbeRa")
            Dim form As New DrataVia.SelbeRa.Structs.confFormulario With {.PortalID = area.Portal.Id, .AreaID = area.Id, .Titulo = "Soma", .Apelido = "S" & Guid.NewGuid().ToString("N").Substring(0, 12)}
            form.Id = New DrataVia.SelbeRa.Management.DLFormulario().Add(form, 0)
            Dim b As New Browser(NewUser())
            ' the designer's formula link (MainEditor lnkInsertFormula): the methods the WSDL describes
            b.Open("WFAdmin/SelbeRa/Editor/ConfigDataSources.aspx", "Formula=true&FormId=" & form.Id)
            Assert.Contains("<option value=""Somar"">", b.Html)
            ' the method's parameters; a test run with two values answers a text
            b.Change("ddlFormulaMetodos", "Somar")
            Dim tests As String() = Regex.Matches(b.Html, "name=""([^""]*txtValueTest)""").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray()
            Assert.Equal(6, tests.Length)
            b.Set(tests(0), "2").Set(tests(1), "5").Click("btnFormulaTest")
            Assert.Contains("<td>String</td>", b.Html)
            b.Click("btnFormulaOK")
            Assert.Contains("CloseAndRebind(true);", b.Html)

            ' the saved formula opens again from the editor's list, with its test values
            b.Open("WFAdmin/SelbeRa/Editor/ConfigDataSources.aspx", "FormId=" & form.Id & "&SourceType=WEBSERVICE&NomeProc=" & HttpUtility.UrlEncode(DrataVia.Library.Encryption.EncQueryStr("Somar (0)")))
            Assert.Equal({"2", "5"}, {b.Field(tests(0)), b.Field(tests(1))})
        End Sub

    End Class

End Namespace
