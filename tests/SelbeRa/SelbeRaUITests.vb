Imports System.Text.RegularExpressions
Imports System.Web
Imports DrataVia.SelbeRa.Management
Imports DrataVia.SelbeRa.Structs
Imports Xunit
Imports Enc = DrataVia.Library.Encryption

Namespace SelbeRa

    ''' <summary>
    ''' The old-generation forms designer (DrataVia.SelbeRa.UI) through its markup as the site compiles it (tests/Site.vb): a form made
    ''' on its settings screen and designed on its editor (MainEditor), whose field tools paste a field as their client
    ''' command (AddHTMLBlock) does and whose properties panel (ConfigFrame) shows the field chosen, the field dialogs
    ''' and the data-source dialog of the editor. The editor and the form list ask the licence for their feature: the
    ''' test begins behind it by its own call, as an administrator of the site.
    ''' </summary>
    Public Class SelbeRaUITests
        Inherits UsersTest

        ''' <summary>Behind the licence of the features its pages ask, by the test's own call.</summary>
        Public Sub New()
            Licensed(Features.Administration, Features.FormsDesigner, Features.SubPortals)
        End Sub

        Private Shared Function NewBrowser(Optional ByRef login As String = Nothing) As Browser
            login = NewAdministrator("sbr")
            Return New Browser(login)
        End Function

        Private Shared Function NewForm(title As String, Optional ByRef area As DrataVia.ValdaRex.ValueObjects.Area = Nothing) As confFormulario
            area = NewArea("SelbeRa")
            Dim form As New confFormulario With {.PortalID = area.Portal.Id, .AreaID = area.Id, .Titulo = title,
                                                 .Apelido = "S" & Guid.NewGuid().ToString("N").Substring(0, 12)}
            form.Id = New DLFormulario().Add(form, 0)
            Return form
        End Function

        ''' <summary>
        ''' A form made on its settings screen (FormEdit) in an area made through its screens, whose save sends the
        ''' browser to the form's editor, which b then shows.
        ''' </summary>
        Private Shared Function DesignNewForm(b As Browser, Optional ByRef area As DrataVia.ValdaRex.ValueObjects.Area = Nothing) As confFormulario
            area = Portal.AdminScreensTests.NewArea(b, Portal.AdminScreensTests.NewPortal(b))
            Dim formAlias As String = "S" & Guid.NewGuid().ToString("N").Substring(0, 12)
            b.Open("WFAdmin/SelbeRa/FormEdit.aspx", "AREAID=" & HttpUtility.UrlEncode(Enc.EncNumber(area.Id)))
            b.Set("txttitulo", "Pedido de compra").Set("txtapelido", formAlias).Click("btnok")
            Dim editor As String = b.Answer.Location
            b.Open("WFAdmin/SelbeRa/Editor/MainEditor.aspx", editor.Substring(editor.IndexOf("?"c) + 1))
            Return New DLFormulario().GetInfo_Apelido(formAlias, 0)
        End Function

        ''' <summary>
        ''' A field from the editor's toolbar, as its tool's command pastes it (AddHTMLBlock: the tool's block with the
        ''' id GetNewControlId gives, attribute values quoted) and chooses it (SelectField: the properties panel's hidden
        ''' field, then its post-back).
        ''' </summary>
        Private Shared Sub AddField(b As Browser, type As String, id As String)
            Dim tool As Match = Regex.Match(b.Html, "CommandList\[""" & type.ToLower() & """\] = function\(commandName, editor, args\) \{AddHTMLBlock\(editor,'(.*?)'\);\}")
            Dim block As String = Regex.Replace(tool.Groups(1).Value.Replace("' +  GetNewControlId('" & type & "') + '", id), "(\s[\w-]+)=([^\s""'>/]+)", "$1=""$2""")
            Dim content As String = Uri.UnescapeDataString(b.Field("HTMLContent"))
            b.Set("HTMLContent", Uri.EscapeDataString(content.Insert(content.LastIndexOf("</div>"), block)))
            SelectField(b, type, id)
        End Sub

        Private Shared Sub SelectField(b As Browser, type As String, id As String)
            Dim content As String = Uri.UnescapeDataString(b.Field("HTMLContent"))
            Dim item As String = Regex.Match(content, "moditemid=""([^""]+)""[^>]*id=""" & id & """").Groups(1).Value
            b.Set("txtHidden", "ObjectName=" & id & "&ModItemId=" & item & "&Type=" & type).Click("lnkConfigFrame")
        End Sub

        ''' <summary>A field dialog of the properties panel, for the form's field.</summary>
        Private Shared Function OpenDialog(b As Browser, page As String, form As confFormulario, field As String, Optional more As String = "") As Browser
            Return b.Open("WFAdmin/SelbeRa/Editor/" & page, "FormId=" & HttpUtility.UrlEncode(Enc.EncNumber(form.Id)) & "&Controle=" & HttpUtility.UrlEncode(Enc.EncQueryStr(field)) & more)
        End Function

        ''' <summary>The data-source dialog (the editor's "insert data"): a procedure source, tested and saved.</summary>
        Private Shared Sub AddProcedureSource(login As String, form As confFormulario)
            Dim b As New Browser(login)
            b.Open("WFAdmin/SelbeRa/Editor/ConfigDataSources.aspx", "FormId=" & form.Id).Click("btnInserirSQL")
            b.Set("lstconnection", "ConnectionString").Set("txtprocname", "frm_GetFormulario_Apelido").Click("btnconfig")
            b.Set("txtpartstvalue", form.Apelido).Click("btntest").Click("btnok")
            Assert.Contains("CloseAndRebind(false);", b.Html)
        End Sub

        ''' <summary>The rows a repeater rendered, by the inputs named after one of its template controls.</summary>
        Private Shared Function RowFields(b As Browser, name As String) As String()
            Return Regex.Matches(b.Html, "name=""([^""]*\$" & name & ")""").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToArray()
        End Function

        <Fact>
        Public Sub FormIsDesignedOnItsEditorWithAFieldItsPropertiesAndADataSource()
            Dim login As String = Nothing
            Dim b = NewBrowser(login)
            Dim form = DesignNewForm(b)
            Assert.Contains("Pedido de compra", b.Text)

            AddField(b, "TextBox", "TextBox1p1")
            ' the properties panel shows the field; a property goes to the form's configuration as AtualizaXML posts it
            Assert.Contains("onblur=""AtualizaXML(&#39;TextBox1p1&#39;, &#39;Apelido&#39;, this, &#39;" & form.Id & "&#39;)""", b.Html)
            b.Service("WFAdmin/SelbeRa/FormsUpdate.aspx", "<update><controle>TextBox1p1</controle><prop>Apelido</prop><value>cliente</value><formid>" & form.Id & "</formid></update>", "text/xml; charset=utf-8")
            SelectField(b, "TextBox", "TextBox1p1")
            Assert.Equal("cliente", b.Field("txtApelido"))

            ' a data source of the form, listed once the dialog closes (refreshGrid clicks the hidden refresh)
            AddProcedureSource(login, form)
            b.Click("btnRefreshDataSources")
            Assert.Contains(">frm_GetFormulario_Apelido (0)</label>", b.Html)

            ' the layout the panel saved when the field was chosen: the editor opens with it
            b.Open(b.Path, b.Query)
            Assert.Contains("id=""TextBox1p1""", Uri.UnescapeDataString(b.Field("HTMLContent")))
        End Sub

        <Fact>
        Public Sub FormsListShowsTheAreasForms()
            Dim area As DrataVia.ValdaRex.ValueObjects.Area = Nothing
            Dim b = NewBrowser()
            Dim form = DesignNewForm(b, area)
            b.Open("WFAdmin/SelbeRa/Formularios.aspx")
            b.Change("ddlPortal", area.Portal.Id.ToString()).Set("ddlArea", area.Id.ToString()).Click("btnbuscar")
            Dim row As String = Assert.Single(Portal.AdminScreensTests.Rows(b))
            Assert.Contains("<td>" & form.Id & "</td><td>Pedido de compra</td><td>" & form.Apelido & "</td>", row)
        End Sub

        <Fact>
        Public Sub ListFieldKeepsTheItemsOfItsDialog()
            Dim login As String = Nothing
            Dim b = NewBrowser(login)
            Dim form = DesignNewForm(b)
            AddField(b, "Combo", "Combo1p1")
            Dim items = OpenDialog(New Browser(login), "FormsItems.aspx", form, "Combo1p1")
            items.Set("txtTituloItem", "Sim").Set("txtValorItem", "S").Click("btnAddItem")
            items.Set("txtTituloItem", "Nao").Set("txtValorItem", "N").Click("btnAddItem").Click("btnOK")
            Assert.Contains("CancelEdit();", items.Html)

            OpenDialog(items, "FormsItems.aspx", form, "Combo1p1")
            Assert.Matches("<option value=""S"">Sim \(S\)</option>\s*<option value=""N"">Nao \(N\)</option>", items.Html)
        End Sub

        <Fact>
        Public Sub ListFieldKeepsTheValueOfAnItemWhoseTitleHasParentheses()
            Dim login As String = Nothing
            Dim b = NewBrowser(login)
            Dim form = DesignNewForm(b)
            AddField(b, "Combo", "Combo1p1")
            Dim items = OpenDialog(New Browser(login), "FormsItems.aspx", form, "Combo1p1")
            items.Set("txtTituloItem", "Sim (com taxa)").Set("txtValorItem", "S").Click("btnAddItem").Click("btnOK")

            OpenDialog(items, "FormsItems.aspx", form, "Combo1p1")
            Assert.Contains("<option value=""S"">Sim (com taxa) (S)</option>", items.Html)
        End Sub

        ''' <summary>
        ''' A page of plain text, no tag in it, that the editor cannot publish (it holds no field) stays in the editor
        ''' with the message.
        ''' </summary>
        <Fact>
        Public Sub EditorKeepsAPageOfPlainTextThatItCannotPublish()
            Dim b = NewBrowser()
            DesignNewForm(b)
            b.Set("HTMLContent", Uri.EscapeDataString("Texto simples")).Click("lnkGenerate")
            Assert.Contains("alert('" & MngGlossary.GetText("E21") & "');", b.Html)
            Assert.Equal("Texto simples", Uri.UnescapeDataString(b.Field("HTMLContent")))
        End Sub

        <Fact>
        Public Sub EditorKeepsSizesThatItCannotMoveIntoTheStyle()
            Dim b = NewBrowser()
            DesignNewForm(b)
            b.Set("HTMLContent", Uri.EscapeDataString("<div id=""DIV1"" style=""max-width: 50%;"" width=""300"">a</div><div id=""DIV2"" width=""auto"">b</div>")).Click("lnkGenerate")
            Dim html = Uri.UnescapeDataString(b.Field("HTMLContent"))
            Assert.Contains("width:300px;max-width: 50%;", html)
            Assert.Contains("width=""auto""", html)
        End Sub

        <Fact>
        Public Sub TextFieldKeepsTheTypeItsValidationDialogGivesIt()
            Dim login As String = Nothing
            Dim b = NewBrowser(login)
            Dim form = DesignNewForm(b)
            AddField(b, "TextBox", "TextBox1p1")
            Dim validation = OpenDialog(New Browser(login), "FormsValidacao.aspx", form, "TextBox1p1", "&Apelido=")
            Assert.Equal("nVarChar", validation.Field("rblTipoCampo"))
            validation.Change("rblTipoCampo", "INT").Click("btnSalvar")

            OpenDialog(validation, "FormsValidacao.aspx", form, "TextBox1p1", "&Apelido=")
            Assert.Equal("INT", validation.Field("rblTipoCampo"))
        End Sub

        <Fact>
        Public Sub FieldEditingFollowsAFieldOfTheFormsDataSource()
            Dim login As String = Nothing
            Dim b = NewBrowser(login)
            Dim form = DesignNewForm(b)
            AddField(b, "TextBox", "TextBox1p1")
            AddProcedureSource(login, form)
            Dim access = OpenDialog(New Browser(login), "FormsListaAcessa.aspx", form, "TextBox1p1", "&Tipo=Edita")
            access.Change("chkDynamic", "on")
            Dim source As String = Regex.Match(access.Html, "<option value=""([^""]*frm_GetFormulario_Apelido[^""]*)""").Groups(1).Value
            access.Change("dplProcSel", source).Set("dplParamSel", "FOR_C_TITULO").Click("btnSalvar")

            OpenDialog(access, "FormsListaAcessa.aspx", form, "TextBox1p1", "&Tipo=Edita")
            Assert.Equal("on", access.Field("chkDynamic"))
            Assert.Equal("FOR_C_TITULO", access.Field("dplParamSel"))
        End Sub

        <Fact>
        Public Sub ProcedureDataSourceIsTestedSavedAndReopened()
            Dim form = NewForm("Consulta")
            Dim b = NewBrowser().Open("WFAdmin/SelbeRa/Editor/ConfigDataSources.aspx", "FormId=" & form.Id)
            b.Click("btnInserirSQL")
            b.Set("lstconnection", "ConnectionString").Set("txtprocname", "frm_GetFormulario_Apelido").Click("btnconfig")
            Assert.Single(RowFields(b, "txtpartstvalue"))

            b.Set("txtpartstvalue", form.Apelido).Click("btntest")
            ' the columns the procedure answered, offered as the source's fields
            Assert.Contains("FOR_C_TITULO", b.Text)
            b.Click("btnok")
            Assert.Contains("CloseAndRebind(false);", b.Html)

            ' the editor's list opens the saved source by its name
            b.Open("WFAdmin/SelbeRa/Editor/ConfigDataSources.aspx", "FormId=" & form.Id & "&SourceType=PROCEDURE&NomeProc=" & HttpUtility.UrlEncode(Enc.EncQueryStr("frm_GetFormulario_Apelido (0)")))
            Assert.Equal("frm_GetFormulario_Apelido", b.Field("txtprocname"))
            Assert.Equal(form.Apelido, b.Field("txtpartstvalue"))
        End Sub

        <Fact>
        Public Sub UnknownProcedureIsReportedAndCannotBeTested()
            Dim form = NewForm("Sem procedure")
            Dim b = NewBrowser().Open("WFAdmin/SelbeRa/Editor/ConfigDataSources.aspx", "FormId=" & form.Id)
            b.Click("btnInserirSQL").Set("lstconnection", "ConnectionString").Set("txtprocname", "frm_NoSuchProcedure").Click("btnconfig")
            Assert.Contains("alert('" & MngGlossary.GetText("T93") & "!');", b.Html)
            Assert.DoesNotContain("btntest", b.Html)
        End Sub

        <Fact>
        Public Sub RestDataSourceTakesParameterAndHeaderRows()
            Dim form = NewForm("Servico")
            Dim b = NewBrowser().Open("WFAdmin/SelbeRa/Editor/ConfigDataSources.aspx", "FormId=" & form.Id)
            b.Click("btnInserirRest")
            b.Click("btnAdd").Click("btnAdd")
            Dim parameters = RowFields(b, "txtKey").Where(Function(n) Not n.Contains("restHeaders")).ToArray()
            Assert.Equal(2, parameters.Length)
            b.Set(parameters(0), "cliente").Set(parameters(1), "pedido")
            b.Set("restHeaders$ddlKeys", "Accept").Click("restHeaders$btnAdd")
            Assert.Equal("Accept", b.Field(RowFields(b, "txtKey").Single(Function(n) n.Contains("restHeaders"))))

            ' a removed parameter row leaves the other with its value
            b.Click(parameters(0).Replace("txtKey", "btnRemove"))
            parameters = RowFields(b, "txtKey").Where(Function(n) Not n.Contains("restHeaders")).ToArray()
            Assert.Equal({"pedido"}, parameters.Select(Function(n) b.Field(n)))
        End Sub

        ''' <summary>
        ''' A REST source tested on a local service and saved: its parameter rows separated by ";" in PARAMETERS, as its
        ''' readers split them, and each attribute of the answer typed by its own value (a number, then a text).
        ''' </summary>
        <Fact>
        Public Sub RestDataSourceIsSavedWithItsParameterRowsAndTheTypesOfItsFields()
            Dim area As DrataVia.ValdaRex.ValueObjects.Area = Nothing
            Dim form = NewForm("Servico", area)
            Using service As New Forms.FormsJobsTests.LocalService(Function(request, body) "{""pedido"":{""@numero"":""5"",""@cliente"":""Ana""}}")
                Dim b = NewBrowser().Open("WFAdmin/SelbeRa/Editor/ConfigDataSources.aspx", "FormId=" & form.Id)
                b.Click("btnInserirRest").Click("btnAdd").Click("btnAdd")
                Dim parameters = RowFields(b, "txtKey").Where(Function(n) Not n.Contains("restHeaders")).ToArray()
                b.Set(parameters(0), "cliente").Set(parameters(0).Replace("txtKey", "txtValue"), "Ana")
                b.Set(parameters(1), "pedido").Set(parameters(1).Replace("txtKey", "txtValue"), "5")
                b.Set("txtName", "Pedido").Set("txtUrlRest", service.Url & "pedido").Set("ddlResultType", "application/json")
                b.Click("btnTestRest").Click("btnOKRest")
                Assert.Contains("CloseAndRebind(false);", b.Html)
            End Using

            Dim saved As New Xml.XmlDocument()
            saved.Load(IO.Path.Combine(SiteHost.WebFolder, "WFContent", "AppData", area.Portal.Folder, area.Folder) & "Formulario\" & form.Id & "\XMLDatasources.xml")
            Dim source As Xml.XmlNode = saved.SelectSingleNode("DATASOURCES/DATASOURCE[@TYPE='REST']")
            Assert.Equal({"Ana", "5"}, source.Attributes("PARAMETERS").Value.Split(";"c).Select(Function(row) row.Split("þ"c)(0)))
            Dim fields = XElement.Parse(XElement.Parse(source("CONFIG").InnerXml).Element("AttachmentFormat").Value).Elements()
            Assert.Equal({"pedido__numero N", "pedido__cliente A"}, fields.Select(Function(f) f.Name.LocalName & " " & f.Attribute("type").Value))
        End Sub

        <Fact>
        Public Sub FormContainerSettingsOfferThePortalsAndFillTheirListsFromThePickerService()
            Dim b = NewBrowser()
            Dim made = Portal.AdminScreensTests.NewPortal(b)
            b.Open("WFContent/Modules/SelbeRa/formcontainer.aspx")
            Assert.Contains(">" & made.Name & "<", b.Html)
            ' the lists' change calls, answered by the picker's web service
            Assert.Matches("onchange=""GetAreaListfpkSelForm\(\)""", b.Html)
            Assert.Contains("function GetAreaListfpkSelForm()", b.Html)
            Assert.Contains("function GetFormsListfpkSelForm()", b.Html)
            Assert.Contains("/WFControls/SelbeRa/FormPickerService.asmx", b.Html)
        End Sub

    End Class

End Namespace
