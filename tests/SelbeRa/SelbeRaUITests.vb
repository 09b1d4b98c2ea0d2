Imports System.Data
Imports System.Web.UI.WebControls
Imports DrataVia.SelbeRa.Management
Imports DrataVia.SelbeRa.Structs
Imports Xunit

Namespace SelbeRa

    ''' <summary>
    ''' The old-generation forms designer (014): the form list and the picker service, the editor,
    ''' the data source dialog, generation, and a form's export and import.
    ''' </summary>
    Public Class SelbeRaUITests
        Inherits UsersTest

        Private Shared Function NewForm(area As DrataVia.ValdaRex.ValueObjects.Area, title As String) As confFormulario
            Dim form As New confFormulario With {.PortalID = area.Portal.Id, .AreaID = area.Id, .Titulo = title,
                                                 .Apelido = "S" & Guid.NewGuid().ToString("N").Substring(0, 12)}
            form.Id = New DLFormulario().Add(form, 0)
            Return form
        End Function

        <Fact>
        Public Sub FormsAreListedByAreaInThePickerAndTheFormList()
            Dim area = NewArea("SelbeRa")
            Dim form = NewForm(area, "Pedido de compra")

            Dim service As New DrataVia.SelbeRa.UI.FormPickerService()
            Assert.Contains(service.ListAreas(area.Portal.Id), Function(a) a.Id = area.Id.ToString() AndAlso a.Name = area.Name)
            ' a form that was never generated is not offered
            Assert.DoesNotContain(service.ListForms(area.Id), Function(f) f.Id = form.Id.ToString())
            Assert.Empty(service.ListForms(0))

            Dim page = PageDriver.Build(Of DrataVia.SelbeRa.UI.Formularios)()
            Dim picker = PageDriver.Ctl(Of DrataVia.ValdaRex.UI.WFPagePicker)(page, "portalpicker")
            picker.ShowArea = True
            Dim areas = PageDriver.Ctl(Of DropDownList)(picker, "ddlArea")
            areas.Items.Add(New ListItem(area.Name, area.Id.ToString()) With {.Selected = True})
            PageDriver.Ctl(Of TextBox)(page, "txtName").Text = "compra"
            PageDriver.Raise(page, "BindList")
            Dim listed = CType(PageDriver.Ctl(Of Telerik.Web.UI.RadGrid)(page, "grdFormulario").DataSource, IEnumerable(Of DrataVia.SelbeRa.Structs.ValueObjects.Formulario))
            Assert.Contains(listed, Function(f) f.Id = form.Id)
        End Sub

        ''' <summary>The item id of a toolbox module (as the editor's toolbox puts it in moditemid), registered once.</summary>
        Private Shared Function ModuleItemId(name As String, type As String) As String
            Dim dl As New DLModulo()
            Dim row = dl.List(0, "", True).Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) CStr(r("MOD_C_NOME_CONTROLE")) = name)
            If row IsNot Nothing Then Return row("MOD_C_ITEMID").ToString()
            dl.Add(New confModulo With {.Titulo = name, .NomeControle = name, .TipoControle = type, .Icone = name & ".gif", .ImagemControle = name & ".gif"}, 0)
            Return ModuleItemId(name, type)
        End Function

        Private Shared Function Designed(area As DrataVia.ValdaRex.ValueObjects.Area, form As confFormulario, html As String) As DrataVia.SelbeRa.UI.MainEditor
            Dim editor = PageDriver.Build(Of DrataVia.SelbeRa.UI.MainEditor)()
            editor.FormId = form.Id
            editor.PortalId = area.Portal.Id
            editor.AreaID = area.Id
            PageDriver.Ctl(Of Telerik.Web.UI.RadEditor)(editor, "HTMLContent").Content = html
            Return editor
        End Function

        Private Shared Function Save(editor As DrataVia.SelbeRa.UI.MainEditor) As String
            Return CStr(GetType(DrataVia.SelbeRa.UI.MainEditor).GetMethod("SalvarPagina", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(editor, New Object() {True}))
        End Function

        <Fact>
        Public Sub DesignedFormIsSavedUnderTheAreaDataFolder()
            Dim area = NewArea("SelbeRa")
            Dim form = NewForm(area, "Cadastro")
            Dim editor = Designed(area, form, "<p>Nome: <img id=""TextBox1"" moditemid=""" & ModuleItemId("TextBox", "DrataVia.SelbeRa.Toolbox.Web.UI.TextBox") & """ tipo=""TextBox"" src=""t.gif"" /></p>")
            Assert.Equal("", Save(editor))

            Dim html As String = DrataVia.SelbeRa.Management.Ferramentas.Diretorios.GetPathName(area.Portal.Id, area.Id, form.Id, 0, DrataVia.SelbeRa.Management.Ferramentas.Diretorios.TipoArquivo.HTML)
            Assert.StartsWith(DrataVia.ValdaRex.Management.Area.GetDataPhysicalPath(area.Id), html)
            Assert.Contains("TextBox1", IO.File.ReadAllText(html))
        End Sub

        <Fact>
        Public Sub GeneratingOnMariaDBStopsAtTheTableScript()
            Dim area = NewArea("SelbeRa")
            Dim form = NewForm(area, "Contato")
            Dim editor = Designed(area, form, "<p>Nome: <img id=""TextBox1"" moditemid=""" & ModuleItemId("TextBox", "DrataVia.SelbeRa.Toolbox.Web.UI.TextBox") & """ tipo=""TextBox"" src=""t.gif"" /></p>")
            PageDriver.Raise(editor, "GerarForm")

            ' the generator writes its table script for SQL Server or Oracle only: on MariaDB it answers its
            ' error and leaves no control
            Assert.True(editor.ClientScript.IsStartupScriptRegistered(GetType(String), "Error"))
            Dim folder As String = DrataVia.SelbeRa.Management.Ferramentas.Diretorios.GetPathName(area.Portal.Id, area.Id, form.Id, 0, True)
            Assert.False(IO.File.Exists(folder & form.Apelido & ".ascx"))
        End Sub

        <Fact>
        Public Sub ProcedureDataSourceIsTestedAndSavedWithTheForm()
            Dim area = NewArea("SelbeRa")
            Dim form = NewForm(area, "Consulta")
            Dim page = PageDriver.Build(Of DrataVia.SelbeRa.UI.ConfigDataSources)()
            page.FormID = form.Id
            page.PortalID = area.Portal.Id
            page.AreaID = area.Id
            ' the parameter rows as the markup's repeater templates hold them
            PageDriver.Ctl(Of Repeater)(page, "lstParam").HeaderTemplate = New System.Web.UI.CompiledTemplateBuilder(
                Sub(item)
                    For Each name In {"lblParametros", "lblParDefValue", "lblContexto", "lblTeste"}
                        item.Controls.Add(New Label With {.ID = name})
                    Next
                End Sub)
            PageDriver.Ctl(Of Repeater)(page, "lstParam").ItemTemplate = New System.Web.UI.CompiledTemplateBuilder(
                Sub(item)
                    item.Controls.Add(New Label With {.ID = "lblparname"})
                    item.Controls.Add(New Label With {.ID = "lblpardets"})
                    item.Controls.Add(New DropDownList With {.ID = "lstContext"})
                    item.Controls.Add(New TextBox With {.ID = "txtparvalue"})
                    item.Controls.Add(New TextBox With {.ID = "txtpartstvalue"})
                End Sub)

            PageDriver.Raise(page, "GetConnectionStrings")
            PageDriver.Ctl(Of DropDownList)(page, "lstconnection").Items.FindByText("ConnectionString").Selected = True
            PageDriver.Ctl(Of TextBox)(page, "txtprocname").Text = "frm_GetFormulario_Apelido"
            PageDriver.Raise(page, "btnconfig_Click")
            Dim params = PageDriver.Ctl(Of Repeater)(page, "lstParam")
            Assert.Equal(1, params.Items.Count)
            CType(params.Items(0).FindControl("txtpartstvalue"), TextBox).Text = form.Apelido
            PageDriver.Raise(page, "btntest_Click")
            Assert.Contains("<RETURNVALUE NAME=""FOR_C_TITULO"" OWNER=""frm_GetFormulario_Apelido"" />", PageDriver.Ctl(Of Label)(page, "lblformat").Text)

            PageDriver.Raise(page, "btnok_Click")
            Dim saved As New System.Xml.XmlDocument()
            saved.Load(DrataVia.SelbeRa.Management.Ferramentas.Diretorios.GetPathName(area.Portal.Id, area.Id, form.Id, 0, DrataVia.SelbeRa.Management.Ferramentas.Diretorios.TipoArquivo.tpDatasources))
            Dim source = saved.SelectSingleNode("DATASOURCES/DATASOURCE[@TYPE='PROCEDURE']")
            Assert.Equal("frm_GetFormulario_Apelido (0)", source.Attributes("NAME").Value)
            Assert.Equal("ConnectionString", source.Attributes("CONNECTION").Value)
            Assert.NotNull(source.SelectSingleNode("RETURNVALUES/RETURNVALUE[@NAME='FOR_C_APELIDO']"))
        End Sub

        Private Shared Sub SetState(page As Object, name As String, value As Object)
            page.GetType().GetProperty(name, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(page, value)
        End Sub

        <Fact>
        Public Sub ExportedFormIsImportedIntoAnotherAreaUnderANewAlias()
            Dim area = NewArea("SelbeRa")
            Dim form = NewForm(area, "Orcamento")
            Assert.Equal("", Save(Designed(area, form, "<p>Valor: <img id=""TextBox1"" moditemid=""" & ModuleItemId("TextBox", "DrataVia.SelbeRa.Toolbox.Web.UI.TextBox") & """ tipo=""TextBox"" src=""t.gif"" /></p>")))
            ' the package FormExport.aspx hands out for download
            Dim package As String = DrataVia.SelbeRa.Engine.Exportation.Export(form.Id)
            Assert.True(IO.File.Exists(package), package)

            Dim target = NewArea("SelbeRa")
            Dim page = PageDriver.Build(Of DrataVia.SelbeRa.UI.FormImport)()
            SetState(page, "AreaId", target.Id)
            SetState(page, "PortalId", target.Portal.Id)
            ' unpacked into the user's temporary folder of the area, as the page's import step does
            Dim temp As String = DrataVia.ValdaRex.Management.Area.GetDataPhysicalPath(target.Id) & "Formulario\Temp0\"
            Assert.Equal(form.Apelido, DrataVia.SelbeRa.Engine.Exportation.Import(package, temp).Apelido)
            SetState(page, "TempPath", temp)
            Dim newAlias As String = "I" & Guid.NewGuid().ToString("N").Substring(0, 12)
            PageDriver.Ctl(Of TextBox)(page, "txtApelido").Text = newAlias
            PageDriver.Ctl(Of TextBox)(page, "txtNome").Text = "Orcamento importado"
            PageDriver.Raise(page, "btnOK_Click")

            Dim imported As confFormulario = New DLFormulario().GetInfo_Apelido(newAlias, 0)
            Assert.True(imported.Id > 0 AndAlso imported.Id <> form.Id)
            Assert.Equal(target.Id, imported.AreaID)
            ' the designed layout and the configuration now sit in the new form's folder
            Dim files As String = DrataVia.SelbeRa.Management.Ferramentas.Diretorios.GetPathName(target.Portal.Id, target.Id, imported.Id, 0, True)
            Assert.Contains("TextBox1", IO.File.ReadAllText(files & "XMLLayout.xml"))
            Assert.True(IO.File.Exists(files & "XMLConfig.xml"))
        End Sub

        <Fact>
        Public Sub DeletedFormLeavesTheList()
            Dim area = NewArea("SelbeRa")
            Dim form = NewForm(area, "Descartar")
            Dim page = PageDriver.Build(Of DrataVia.SelbeRa.UI.Formularios)()
            Dim picker = PageDriver.Ctl(Of DrataVia.ValdaRex.UI.WFPagePicker)(page, "portalpicker")
            picker.ShowArea = True
            PageDriver.Ctl(Of DropDownList)(picker, "ddlArea").Items.Add(New ListItem(area.Name, area.Id.ToString()) With {.Selected = True})
            GetType(DrataVia.SelbeRa.UI.Formularios).GetMethod("DeleteItem", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(page, New Object() {form.Id})
            Dim listed = CType(PageDriver.Ctl(Of Telerik.Web.UI.RadGrid)(page, "grdFormulario").DataSource, IEnumerable(Of DrataVia.SelbeRa.Structs.ValueObjects.Formulario))
            Assert.True(listed Is Nothing OrElse Not listed.Any(Function(f) f.Id = form.Id))
            Assert.Null(DrataVia.SelbeRa.Management.ORMForm.GetInfo(form.Id))
        End Sub

        <Fact>
        Public Sub PageThatIsNotWellFormedIsNotSaved()
            Dim area = NewArea("SelbeRa")
            Dim form = NewForm(area, "Quebrado")
            Dim editor = Designed(area, form, "<p>Nome: <b><img id=""TextBox1"" moditemid=""" & ModuleItemId("TextBox", "DrataVia.SelbeRa.Toolbox.Web.UI.TextBox") & """ tipo=""TextBox"" src=""t.gif"" /></p>")
            Assert.NotEqual("", Save(editor))
            Dim html As String = DrataVia.SelbeRa.Management.Ferramentas.Diretorios.GetPathName(area.Portal.Id, area.Id, form.Id, 0, DrataVia.SelbeRa.Management.Ferramentas.Diretorios.TipoArquivo.HTML)
            Assert.False(IO.File.Exists(html))
        End Sub

        <Fact>
        Public Sub UnknownProcedureIsReportedAndCannotBeTested()
            Dim area = NewArea("SelbeRa")
            Dim form = NewForm(area, "Sem procedure")
            Dim page = PageDriver.Build(Of DrataVia.SelbeRa.UI.ConfigDataSources)()
            page.FormID = form.Id
            PageDriver.Raise(page, "GetConnectionStrings")
            PageDriver.Ctl(Of DropDownList)(page, "lstconnection").Items.FindByText("ConnectionString").Selected = True
            PageDriver.Ctl(Of TextBox)(page, "txtprocname").Text = "frm_NoSuchProcedure"
            PageDriver.Ctl(Of Button)(page, "btntest").Visible = False
            PageDriver.Raise(page, "btnconfig_Click")
            Assert.True(page.ClientScript.IsStartupScriptRegistered(page.GetType(), "ErrorMsg"))
            Assert.False(PageDriver.Ctl(Of Button)(page, "btntest").Visible)
        End Sub

    End Class

End Namespace
