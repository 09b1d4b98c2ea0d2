Imports Lorvavex.Forms.Engine.Configuration
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Objects
Imports System.Text.RegularExpressions
Imports Xunit

Namespace Forms

    ''' <summary>
    ''' The new forms' admin screens (Lorvavex.Forms.UI) as the site serves them (tests/Site.vb): a form made on FormEdit, designed
    ''' on the designer's screen (fields, data sources, formulas) and its dialogs, published, listed, exported and
    ''' imported. The designer and the forms list ask the forms' licence first: the tries begin behind that refusal.
    ''' </summary>
    Public Class FormsScreensTests
        Inherits FormsSite

        ''' <summary>Behind the licence of the features its pages ask, by the test's own call.</summary>
        Public Sub New()
            Licensed(Features.Administration, Features.FormsDesigner, Features.SubPortals)
        End Sub

        <Fact>
        Public Sub FormEditCreatesAFormAndOpensItsDesigner()
            Dim areaId As Integer = NewArea("Forms").Id
            Dim formAlias As String = "zj" & Guid.NewGuid().ToString("N").Substring(0, 10)
            Dim b As New Browser(NewUser())
            b.Open("WFAdmin/LorvavexForms/FormEdit.aspx", "areaid=" & Enc(areaId))
            b.Set("txttitulo", "Pedido").Set("txtapelido", formAlias).Click("btnok")

            Dim created As Formulario = FormManagement.GetByAlias(formAlias)
            Assert.Equal({"Pedido", areaId.ToString()}, {created.Titulo, created.AreaId.ToString()})
            Assert.Contains("Editor/MainEditor.aspx?id=", b.Answer.Location)
            Assert.Equal(created.Id, DrataVia.Library.Encryption.DecNumber(b.Answer.Location.Split("="c)(1)))

            ' the same alias again is refused
            b.Open("WFAdmin/LorvavexForms/FormEdit.aspx", "areaid=" & Enc(areaId))
            b.Set("txttitulo", "Outro").Set("txtapelido", formAlias).Click("btnok")
            Assert.Contains(String.Format(MngGlossary.GetText("erraliasinuse"), formAlias), b.Text)
            Assert.Null(b.Answer.Location)
        End Sub

        ''' <summary>What the designer's script sends its Web API (UpdateConfig in forms-editor.js).</summary>
        Private Shared Function UpdateConfig(b As Browser, action As String, control As String, name As String, value As String) As String
            Return b.Service("api/formconfig/updateconfig/", Newtonsoft.Json.JsonConvert.SerializeObject(New With {action, .formId = b.Field("hidFormId"), .controlName = control, .paramName = name, .paramValue = value}))
        End Function

        <Fact>
        Public Sub FormIsDesignedOnTheEditorsScreen()
            Dim form As FormularioConfig = NewForm(NewArea("Forms").Id)
            Dim login As String = NewUser()
            Dim b As New Browser(login)
            b.Open("WFAdmin/LorvavexForms/Editor/MainEditor.aspx", "id=" & Enc(form.Id))

            ' the toolbar's text-box tool puts its block in at the caret (AddHTMLBlock), with the first id the layout
            ' lacks, and the script saves the layout; twice
            Dim tool As String = Regex.Match(b.Html, "CommandList\[""textbox""\] = function\(commandName, editor, args\) \{AddHTMLBlock\(editor,'(.*?)'\);\}").Groups(1).Value
            Dim layout As String = tool.Replace("' +  GetNewControlId('TextBox') + '", "TextBox1") & tool.Replace("' +  GetNewControlId('TextBox') + '", "TextBox2")
            Assert.Equal("""OK""", UpdateConfig(b, "layoutUpdate", "", "layout", layout))
            ' a field chosen in the editor (OnClientSelectionChange): its properties panel makes its settings, and
            ' an alias typed there is saved (UpdateFieldValue)
            For Each field In {"TextBox1|Preco", "TextBox2|Quantidade"}
                b.Set("txtHidden", $"OBJECTNAME={field.Split("|"c)(0)}&MODITEMID={TextBoxModule}").Click("btnRefreshFieldConfigs")
                Assert.Contains($"UpdateFieldValue(this,&#39;Apelido&#39;,&#39;txtApelido&#39;,&#39;{field.Split("|"c)(0)}&#39;);", b.Html)
                Assert.Equal("""OK""", UpdateConfig(b, "fieldUpdate", field.Split("|"c)(0), "Apelido", field.Split("|"c)(1)))
            Next

            ' a data source from the editor's link: a procedure of the program's database, its parameter read from
            ' the database, saved with the columns its test run returned
            Dim dialog As New Browser(login)
            dialog.Open("WFAdmin/LorvavexForms/Editor/Popups/DSConfiguration.aspx", DialogQuery(b, "lnkInsertData"))
            Assert.Contains("location.href=", dialog.Html.Substring(dialog.Html.IndexOf(MngGlossary.GetText("seldstype"))))
            dialog.Open(dialog.Path, dialog.Query & "&PROVIDER=PROCEDURE")
            dialog.Set("lstconnection", "WFFramework").Set("txtprocname", "frm_ExisteApelido").Click("btnconfig")
            Assert.Contains("IN_C_APELIDO", dialog.Text)
            dialog.Set("txtTestValue", "FFOR_FORMULARIO").Set("txtDSName", "Existe").Click("btnOK")
            Assert.Contains("RefreshDataSources(false);", dialog.Html)
            ' and a formula on the fields, its required parameters taking them, with the values of its test run
            dialog.Open("WFAdmin/LorvavexForms/Editor/Popups/DSConfiguration.aspx", DialogQuery(b, "lnkInsertFormula") & "&PROVIDER=FORMULAS")
            dialog.Change("ddlMethods", "MULTIPLY")
            Assert.Contains("VALUE2", dialog.Text)
            dialog.Set("ctl02$fpkExecValue", "$$Preco$$").Set("ctl02$txtTestValue", "2.5").Set("ctl03$fpkExecValue", "$$Quantidade$$").Set("ctl03$txtTestValue", "4")
            dialog.Set("txtDSName", "Total").Click("btnOK")
            Assert.Contains("RefreshDataSources(true);", dialog.Html)
            ' the editor lists them again (RefreshDataSources), each in its frame
            Assert.Contains("Existe", b.Click("btnRefreshDataSources").Text)
            Assert.Contains("Total", b.Click("btnRefreshFormulas").Text)

            Dim saved As FormularioConfig = FormConfigManager.GetInfo(form.Id)
            Assert.Equal({"Preco", "Quantidade"}, ConfigurationManager.GetFieldsConfiguration(saved, False).Where(Function(f) f.ModuleIdentifier = TextBoxModule).Select(Function(f) f.Apelido))
            Assert.Contains("id=""TextBox2""", saved.FormLayout)
            Dim sources = ConfigurationManager.GetDataSourcesConfig(saved)
            Dim source = CType(sources.Single(Function(d) d.Provider = "PROCEDURE"), Lorvavex.Forms.Engine.DataSources.Procedures.ProcedureConfig)
            Assert.Equal({"Existe", "IN_C_APELIDO"}, {source.Title, source.Parameters.Single().ParameterName})
            Assert.Single(source.ReturnValues)
            Dim formula = CType(sources.Single(Function(d) d.Provider = "FORMULAS"), Lorvavex.Forms.Engine.DataSources.Formulas.FormulaConfig)
            Assert.Equal({"Total", "MULTIPLY", "$$Preco$$", "$$Quantidade$$"}, {formula.Title, formula.FormulaIdentifier}.Concat(formula.Parameters.Take(2).Select(Function(p) CStr(p.ParameterValue))))
        End Sub

        ''' <summary>The query of the dialog that one of the designer's links opens.</summary>
        Private Shared Function DialogQuery(b As Browser, link As String) As String
            Return Web.HttpUtility.HtmlDecode(Regex.Match(b.Html, "id=""" & link & """[^>]* href=""[^""]*/DSConfiguration\.aspx\?([^""]+)""").Groups(1).Value)
        End Function

        <Fact>
        Public Sub FormsListShowsAFormWhoseExportIsImportedAsACopy()
            ' a new portal (SubPortalEdit), whose root area holds a form
            Dim b As New Browser(NewUser())
            Dim subPortal = Portal.AdminScreensTests.NewPortal(b)
            Dim form As FormularioConfig = NewForm(subPortal.RootAreaId, "Nome")
            b.Open("WFAdmin/LorvavexForms/Formularios.aspx")
            ' the portal chosen: its (only) area's forms
            b.Change("ddlPortal", subPortal.Id.ToString())
            Assert.Contains(form.Apelido, b.Text)

            ' the form's export (the list's download action): its package, offered for download
            b.Change("PostBackHidden", "EXPORT-" & DrataVia.Library.Encryption.EncNumber(form.Id))
            Assert.Contains("downloadForm('", b.Html)
            ' (where the site keeps its areas' data)
            Dim package As String = IO.Directory.GetFiles(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "web", "WFContent", "AppData"), $"{form.Apelido}_{form.Id:000}_EXP.fex", IO.SearchOption.AllDirectories).Single()

            ' the import dialog takes the package: the form is found, and imported as a copy under another alias
            Dim import As New Browser(NewUser())
            import.Open("WFAdmin/LorvavexForms/FormImport.aspx", "areaid=" & Enc(subPortal.RootAreaId))
            import.Upload("asyncUpload", IO.Path.GetFileName(package), IO.File.ReadAllBytes(package)).Click("lnkUploaded")
            Assert.Contains(form.Apelido, import.Text)
            import.Click("btnUpdateNo")
            import.Set("txtImpFormName", "Copia").Set("txtImpFormAlias", form.Apelido & "c").Click("btnImport")
            Assert.Contains("ParentOpenEditor('", import.Html)
            Dim copy As FormularioConfig = FormConfigManager.GetByAlias(form.Apelido & "c")
            Assert.Equal({"Copia", subPortal.RootAreaId.ToString()}, {copy.Titulo, copy.AreaId.ToString()})
            Assert.Contains("Nome", ConfigurationManager.GetFieldsConfiguration(copy, False).Select(Function(f) f.Apelido))
        End Sub

        <Fact>
        Public Sub FormsListDeletesNothingForAUserNoLongerAnAdministrator()
            Dim userId As Integer
            Dim b As New Browser(NewAdministrator("frm", userId))
            Dim subPortal = Portal.AdminScreensTests.NewPortal(b)
            Dim form As FormularioConfig = NewForm(subPortal.RootAreaId, "Nome")
            b.Open("WFAdmin/LorvavexForms/Formularios.aspx").Change("ddlPortal", subPortal.Id.ToString())
            Portal.AdminScreensTests.NoLongerAdministrator(userId)

            ' the list, open since the user was an administrator, posts back the form's delete
            b.Change("PostBackHidden", "DELETE-" & DrataVia.Library.Encryption.EncNumber(form.Id))
            Assert.Equal("/AccessDenied.htm", b.Answer.Location)
            DrataVia.Library.CacheManagement.ClearAllCache()
            Assert.NotNull(FormManagement.GetInfo(form.Id))
        End Sub

        <Fact>
        Public Sub ItemsDialogKeepsAListsItems()
            Dim form As FormularioConfig = NewForm(NewArea("Forms").Id, "Cidade")
            Dim b As New Browser(NewUser())
            b.Open("WFAdmin/LorvavexForms/Editor/Popups/CollectionItems.aspx", "FormId=" & Enc(form.Id) & "&Controle=" & Web.HttpUtility.UrlEncode(DrataVia.Library.Encryption.EncQueryStr("TextBox1")))
            b.Click("btnNewItem").Set("txtTituloItem", "Porto").Set("txtValorItem", "OPO").Click("btnOKItem")
            Assert.Contains("Porto", b.Text)
            b.Click("btnOK")

            Dim field = ConfigurationManager.GetFieldsConfiguration(FormConfigManager.GetInfo(form.Id), False).Single(Function(f) f.Identifier = "TextBox1")
            Assert.Equal({"Porto|OPO"}, field.Collection.Select(Function(i) i.ItemText & "|" & i.ItemValue))
        End Sub

        <Fact>
        Public Sub ExpressionTakesAFieldWhoseNameHoldsOr()
            Dim form As FormularioConfig = NewForm(NewArea("Forms").Id, "Valor")
            Dim b As New Browser(NewUser())
            b.Open("WFAdmin/LorvavexForms/Editor/Popups/DSConfiguration.aspx", "FormId=" & Enc(form.Id) & "&PROVIDER=EXPRESSIONS")
            ' the field as the dialog lists it, typed twice in another casing: saved, in the list's casing
            b.Set("txtDSName", "Dobro").Set("txtFormula", "valor|TXT*valor|TXT").Click("btnOK")
            Dim source = CType(ConfigurationManager.GetDataSourcesConfig(FormConfigManager.GetInfo(form.Id)).Single(), Lorvavex.Forms.Engine.DataSources.Expressions.ExpressionConfig)
            Assert.Equal("Valor|TXT*Valor|TXT", source.ExpressionFormula)
        End Sub

        <Fact>
        Public Sub FieldDataSourceDialogBindsAListToASourcesColumns()
            Dim form As FormularioConfig = NewForm(NewArea("Forms").Id, "Cidade")
            Dim cities As New Lorvavex.Forms.Engine.DataSources.Procedures.ProcedureConfig With {.Identifier = "CIDADES", .Title = "Cidades", .Provider = "PROCEDURE", .ProcedureName = "alv_GetCity", .ConnectionAlias = "WFFramework",
                .ReturnValues = {New Lorvavex.Forms.Structs.DataSourceReturn With {.Name = "CODE", .AccessPath = "CODE", .ValueType = "String"}, New Lorvavex.Forms.Structs.DataSourceReturn With {.Name = "NAME", .AccessPath = "NAME", .ValueType = "String"}}.ToList()}
            form.DataSources = ConfigurationManager.SerializeDataSourcesConfig({cities})
            FormConfigManager.Save(form)
            Dim b As New Browser(NewUser())
            b.Open("WFAdmin/LorvavexForms/Editor/Popups/ControlDataSources.aspx", "FormId=" & Enc(form.Id) & "&Controle=" & Web.HttpUtility.UrlEncode(DrataVia.Library.Encryption.EncQueryStr("TextBox1")))
            ' choosing the source lists its columns for the items' texts and values
            b.Change("ddlDataSources", "CIDADES")
            b.Set("ddlTextField", "NAME").Set("ddlValueField", "CODE").Click("btnOk")

            Assert.Contains("CancelEdit();", b.Html)
            Dim field = ConfigurationManager.GetFieldsConfiguration(FormConfigManager.GetInfo(form.Id), False).Single(Function(f) f.Identifier = "TextBox1")
            Assert.Equal({"%%|CIDADES|NAME%%", "%%|CIDADES|CODE%%"}, {field.GetPropertyValue(Of String)("ItemTextDataSource", ""), field.GetPropertyValue(Of String)("ItemValueDataSource", "")})
        End Sub

        ''' <summary>The data source dialog on a saved source of the form, as the designer's list opens it.</summary>
        Private Shared Function OpenSource(form As FormularioConfig, source As Lorvavex.Forms.Structs.DataSourceConfig) As Browser
            form.DataSources = ConfigurationManager.SerializeDataSourcesConfig({source})
            FormConfigManager.Save(form)
            Return New Browser(NewUser()).Open("WFAdmin/LorvavexForms/Editor/Popups/DSConfiguration.aspx", "FormId=" & Enc(form.Id) & "&DataSource=" & Web.HttpUtility.UrlEncode(DrataVia.Library.Encryption.EncQueryStr(source.Identifier)))
        End Function

        <Fact>
        Public Sub ProcedureSourceSavedAgainKeepsItsRequiredParameter()
            Dim form As FormularioConfig = NewForm(NewArea("Forms").Id, "Nome")
            Dim b = OpenSource(form, New Lorvavex.Forms.Engine.DataSources.Procedures.ProcedureConfig With {.Identifier = "EXISTE", .Title = "Existe", .Provider = "PROCEDURE", .ProcedureName = "frm_ExisteApelido", .ConnectionAlias = "WFFramework",
                .Parameters = {New Lorvavex.Forms.Structs.DataSourceParameter With {.ParameterName = "IN_C_APELIDO", .TestValue = "FFOR_FORMULARIO", .IsRequired = True}}})
            ' the parameters read again from the database show the saved flag, and OK keeps it
            b.Click("btnOK")
            Dim saved = CType(ConfigurationManager.GetDataSourcesConfig(FormConfigManager.GetInfo(form.Id)).Single(), Lorvavex.Forms.Engine.DataSources.Procedures.ProcedureConfig)
            Assert.True(saved.Parameters.Single().IsRequired)
        End Sub

        <Fact>
        Public Sub RestSourcesParameterRenamedInCaseKeepsItsValues()
            NewRequest()
            Dim b = OpenSource(NewForm(NewArea("Forms").Id, "Pais"), New Lorvavex.Forms.Engine.DataSources.RESTServices.RESTServiceConfig With {.Identifier = "CITIES", .Title = "Cities", .Provider = "REST",
                .RESTConfig = New DrataVia.Library.Services.RESTConfiguration With {.Endpoint = "http://127.0.0.1/cities", .Method = "GET", .ContentType = "application/json",
                    .Parameters = {New DrataVia.Library.Services.ServiceParameter With {.ParameterName = "country", .TestValue = "PT"}}}})
            ' only the name's case changed, then another parameter added: the first is renamed, not dropped
            b.Set("txtParamName", "Country").Click("btnAddParam")
            Assert.Equal({"Country", "PT"}, {b.Field("txtParamName"), b.Field("txtTestValue")})
        End Sub

        <Fact>
        Public Sub DesignerPublishesTheFormOnceItsTableStands()
            Dim form As FormularioConfig = NewForm(NewArea("Forms").Id, "Nome", "Cidade")
            ' its table made beforehand, as MariaDB writes it: publishing's own script is SQL Server's, which MariaDB refuses
            CreateTable(form, "Nome VARCHAR(255)", "Cidade VARCHAR(255)")
            Dim login As String = NewUser()
            ' the designer's publish link opens the publish dialog
            Dim designer As Browser = New Browser(login).Open("WFAdmin/LorvavexForms/Editor/MainEditor.aspx", "id=" & Enc(form.Id)).Click("lnkCompile")
            Dim b As New Browser(login)
            b.Open("WFAdmin/LorvavexForms/Editor/Popups/FormCompile.aspx", Regex.Match(designer.Html, "OpenPopUp\('\./Popups/FormCompile\.aspx\?([^']+)'").Groups(1).Value)
            Assert.Contains(MngGlossary.GetText("msgvalidationsuccess"), b.Text)
            ' the storage classes are compiled (VB, at run time) and version 1 published
            b.Click("btnPublish")
            Assert.Contains(String.Format(MngGlossary.GetText("msgreleaseok"), 1), b.Text)
            ' and publishing again makes version 2
            b.Open(b.Path, b.Query).Click("btnPublish")
            Assert.Contains(String.Format(MngGlossary.GetText("msgreleaseok"), 2), b.Text)
            Assert.Equal(2, Lorvavex.Forms.Management.PublishedForm.GetLastPublished(form.Apelido).Version)
        End Sub

        ''' <summary>
        ''' A form with issues shows them on the test page. (A complete form's test version is compiled and its
        ''' controls written; then its record is read through Entity Framework 6, which has no provider for MariaDB
        ''' here, as the README says: filling a form stops there.)
        ''' </summary>
        <Fact>
        Public Sub TestPageListsTheFormsIssues()
            Dim b As New Browser(NewUser())
            b.Open("WFAdmin/LorvavexForms/Tests/FormTest.aspx", "FORMID=" & Enc(NewForm(NewArea("Forms").Id, "Nome", "nome").Id))
            Assert.Contains(String.Format(MngGlossary.GetText("erraliasdup"), "nome"), b.Text)
        End Sub

    End Class

End Namespace
