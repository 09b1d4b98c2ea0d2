Imports Lorvavex.Forms.Engine.Configuration
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Objects
Imports Xunit

Namespace Forms

    ''' <summary>
    ''' The new forms' admin screens (068) as the site serves them (tests/Site.vb): a form made on FormEdit, its
    ''' data sources and formulas set in the designer's dialogs, published, and filled on the test page. The
    ''' designer's own page (MainEditor), like the forms list, asks the licence first and refuses without it.
    ''' </summary>
    Public Class FormsScreensTests
        Inherits FormsSite

        <Fact>
        Public Sub FormEditCreatesAFormAndOpensItsDesigner()
            Dim areaId As Integer = NewArea("Forms").Id
            Dim formAlias As String = "zj" & Guid.NewGuid().ToString("N").Substring(0, 10)
            Dim b As New Browser(AdminLogin(FormsAdmin))
            b.Open("WFAdmin/LorvavexForms/FormEdit.aspx", "areaid=" & Enc(areaId))
            b.Set("txttitulo", "Pedido").Set("txtapelido", formAlias).Click("btnok")

            Dim created As Formulario = FormManagement.GetByAlias(formAlias)
            Assert.Equal({"Pedido", areaId.ToString()}, {created.Titulo, created.AreaId.ToString()})
            Assert.Contains("Editor/MainEditor.aspx?id=", b.Answer.Location)
            Assert.Equal(created.Id, DrataVia.Library.Encryption.DecNumber(b.Answer.Location.Split("="c)(1)))
            ' the designer itself needs the forms' licence, which this installation has not
            Assert.Equal("/AccessDenied.htm", b.Open("WFAdmin/LorvavexForms/Editor/MainEditor.aspx", "id=" & Enc(created.Id)).Answer.Location)

            ' the same alias again is refused
            b.Open("WFAdmin/LorvavexForms/FormEdit.aspx", "areaid=" & Enc(areaId))
            b.Set("txttitulo", "Outro").Set("txtapelido", formAlias).Click("btnok")
            Assert.Contains(String.Format(MngGlossary.GetText("erraliasinuse"), formAlias), b.Text)
            Assert.Null(b.Answer.Location)
        End Sub

        <Fact>
        Public Sub DataSourceDialogAddsAProcedureWithItsParameters()
            Dim form As FormularioConfig = NewForm(NewArea("Forms").Id, "Nome")
            Dim b As New Browser(AdminLogin(FormsAdmin))
            b.Open("WFAdmin/LorvavexForms/Editor/Popups/DSConfiguration.aspx", "FormId=" & Enc(form.Id))
            Assert.Contains("location.href=", b.Html.Substring(b.Html.IndexOf(MngGlossary.GetText("seldstype"))))

            ' the procedure type, a procedure of the program's database, and its parameter read from the database
            b.Open("WFAdmin/LorvavexForms/Editor/Popups/DSConfiguration.aspx", "FormId=" & Enc(form.Id) & "&PROVIDER=PROCEDURE")
            b.Set("lstconnection", "WFFramework").Set("txtprocname", "frm_ExisteApelido").Click("btnconfig")
            Assert.Contains("IN_C_APELIDO", b.Text)
            b.Set("txtTestValue", "FFOR_FORMULARIO").Set("txtDSName", "Existe").Click("btnOK")

            ' saved with the columns its test run returned, and the designer is told to list its data sources again
            Assert.Contains("RefreshDataSources(false);", b.Html)
            Dim source = ConfigurationManager.GetDataSourcesConfig(FormConfigManager.GetInfo(form.Id)).Single()
            Assert.Equal({"Existe", "PROCEDURE"}, {source.Title, source.Provider})
            Assert.Equal("IN_C_APELIDO", CType(source, Lorvavex.Forms.Engine.DataSources.Procedures.ProcedureConfig).Parameters.Single().ParameterName)
            Assert.Single(source.ReturnValues)
        End Sub

        <Fact>
        Public Sub FormulaDialogAddsAFormulaOnTheFormsFields()
            Dim form As FormularioConfig = NewForm(NewArea("Forms").Id, "Preco", "Quantidade")
            Dim b As New Browser(AdminLogin(FormsAdmin))
            b.Open("WFAdmin/LorvavexForms/Editor/Popups/DSConfiguration.aspx", "FormId=" & Enc(form.Id) & "&ConfigFormulas=true&PROVIDER=FORMULAS")
            ' choosing the formula lists its parameters
            b.Change("ddlMethods", "MULTIPLY")
            Assert.Contains("VALUE2", b.Text)
            ' its required parameters take the form's fields, with the values of its test run
            b.Set("ctl02$fpkExecValue", "$$Preco$$").Set("ctl02$txtTestValue", "2.5").Set("ctl03$fpkExecValue", "$$Quantidade$$").Set("ctl03$txtTestValue", "4")
            b.Set("txtDSName", "Total").Click("btnOK")

            Assert.Contains("RefreshDataSources(true);", b.Html)
            Dim formula = CType(ConfigurationManager.GetDataSourcesConfig(FormConfigManager.GetInfo(form.Id)).Single(), Lorvavex.Forms.Engine.DataSources.Formulas.FormulaConfig)
            Assert.Equal({"Total", "MULTIPLY"}, {formula.Title, formula.FormulaIdentifier})
            Assert.Equal({"$$Preco$$", "$$Quantidade$$"}, formula.Parameters.Take(2).Select(Function(p) CStr(p.ParameterValue)))
        End Sub

        <Fact>
        Public Sub ItemsDialogKeepsAListsItems()
            Dim form As FormularioConfig = NewForm(NewArea("Forms").Id, "Cidade")
            Dim b As New Browser(AdminLogin(FormsAdmin))
            b.Open("WFAdmin/LorvavexForms/Editor/Popups/CollectionItems.aspx", "FormId=" & Enc(form.Id) & "&Controle=" & Web.HttpUtility.UrlEncode(DrataVia.Library.Encryption.EncQueryStr("TextBox1")))
            b.Click("btnNewItem").Set("txtTituloItem", "Porto").Set("txtValorItem", "OPO").Click("btnOKItem")
            Assert.Contains("Porto", b.Text)
            b.Click("btnOK")

            Dim field = ConfigurationManager.GetFieldsConfiguration(FormConfigManager.GetInfo(form.Id), False).Single(Function(f) f.Identifier = "TextBox1")
            Assert.Equal({"Porto|OPO"}, field.Collection.Select(Function(i) i.ItemText & "|" & i.ItemValue))
        End Sub

        <Fact>
        Public Sub FieldDataSourceDialogBindsAListToASourcesColumns()
            Dim form As FormularioConfig = NewForm(NewArea("Forms").Id, "Cidade")
            Dim cities As New Lorvavex.Forms.Engine.DataSources.Procedures.ProcedureConfig With {.Identifier = "CIDADES", .Title = "Cidades", .Provider = "PROCEDURE", .ProcedureName = "alv_GetCity", .ConnectionAlias = "WFFramework",
                .ReturnValues = {New Lorvavex.Forms.Structs.DataSourceReturn With {.Name = "CODE", .AccessPath = "CODE", .ValueType = "String"}, New Lorvavex.Forms.Structs.DataSourceReturn With {.Name = "NAME", .AccessPath = "NAME", .ValueType = "String"}}.ToList()}
            form.DataSources = ConfigurationManager.SerializeDataSourcesConfig({cities})
            FormConfigManager.Save(form)
            Dim b As New Browser(AdminLogin(FormsAdmin))
            b.Open("WFAdmin/LorvavexForms/Editor/Popups/ControlDataSources.aspx", "FormId=" & Enc(form.Id) & "&Controle=" & Web.HttpUtility.UrlEncode(DrataVia.Library.Encryption.EncQueryStr("TextBox1")))
            ' choosing the source lists its columns for the items' texts and values
            b.Change("ddlDataSources", "CIDADES")
            b.Set("ddlTextField", "NAME").Set("ddlValueField", "CODE").Click("btnOk")

            Assert.Contains("CancelEdit();", b.Html)
            Dim field = ConfigurationManager.GetFieldsConfiguration(FormConfigManager.GetInfo(form.Id), False).Single(Function(f) f.Identifier = "TextBox1")
            Assert.Equal({"%%|CIDADES|NAME%%", "%%|CIDADES|CODE%%"}, {field.GetPropertyValue(Of String)("ItemTextDataSource", ""), field.GetPropertyValue(Of String)("ItemValueDataSource", "")})
        End Sub

        <Fact>
        Public Sub PublishDialogPublishesOnceTheFormsTableStands()
            Dim form As FormularioConfig = NewForm(NewArea("Forms").Id, "Nome", "Cidade")
            Dim b As New Browser(AdminLogin(FormsAdmin))
            b.Open("WFAdmin/LorvavexForms/Editor/Popups/FormCompile.aspx", "FormId=" & Enc(form.Id))
            Assert.Contains(MngGlossary.GetText("msgvalidationsuccess"), b.Text)
            ' the table's script is SQL Server's (CREATE TABLE [alias] (... IDENTITY ...)), which MariaDB refuses
            b.Click("btnPublish")
            Assert.Contains(MngGlossary.GetText("errcreatetb"), b.Text)
            Assert.DoesNotContain(String.Format(MngGlossary.GetText("msgreleaseok"), 1), b.Text)

            ' with the table there (as MariaDB writes it), the storage classes are compiled and version 1 published
            CreateTable(form, "Nome VARCHAR(255)", "Cidade VARCHAR(255)")
            b.Open("WFAdmin/LorvavexForms/Editor/Popups/FormCompile.aspx", "FormId=" & Enc(form.Id))
            b.Click("btnPublish")
            Assert.Contains(String.Format(MngGlossary.GetText("msgreleaseok"), 1), b.Text)
            ' and publishing again makes version 2
            b.Open("WFAdmin/LorvavexForms/Editor/Popups/FormCompile.aspx", "FormId=" & Enc(form.Id)).Click("btnPublish")
            Assert.Contains(String.Format(MngGlossary.GetText("msgreleaseok"), 2), b.Text)
            Assert.Equal(2, Lorvavex.Forms.Management.PublishedForm.GetLastPublished(form.Apelido).Version)
        End Sub

        <Fact>
        Public Sub TestPageListsTheFormsIssuesOrShowsItsTestVersion()
            Dim areaId As Integer = NewArea("Forms").Id
            Dim b As New Browser(AdminLogin(FormsAdmin))
            b.Open("WFAdmin/LorvavexForms/Tests/FormTest.aspx", "FORMID=" & Enc(NewForm(areaId, "Nome", "nome").Id))
            Assert.Contains(String.Format(MngGlossary.GetText("erraliasdup"), "nome"), b.Text)

            ' a complete form: its test version is compiled (VB, at run time) and its controls written, then its
            ' record is read through Entity Framework 6, which has no provider for MariaDB here (tests/Alvitix/
            ' AlvitixPublishTests), so EF6 takes SQL Server's connection factory, which refuses the connection string
            Dim form As FormularioConfig = NewForm(areaId, "Nome")
            Dim refusal = Assert.Throws(Of InvalidOperationException)(Function() b.Open("WFAdmin/LorvavexForms/Tests/FormTest.aspx", "FORMID=" & Enc(form.Id)))
            Assert.Contains("Keyword not supported: 'port'", refusal.Message)
            Assert.Contains($"CRUD_F{form.Apelido}_V000.GetItem", refusal.Message)
        End Sub

    End Class

End Namespace
