Imports System.IO
Imports System.Security.Principal
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI.WebControls
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.UI
Imports Services = DrataVia.WFWorkflow.Services
Imports Xunit
Imports WFO = DrataVia.WFWorkflow.Objects

Namespace Workflow

    ''' <summary>
    ''' More jobs of the workflow UI (064): a process exported and imported back through the import page, and
    ''' restored from a restore point through the restore page; GPS views of a process set up on their settings
    ''' page and the process map drawn as an image; a message posted on an item and listed in the social view;
    ''' the mobile web app's login.
    ''' </summary>
    Public Class WorkflowUIJobs2Tests
        Implements IDisposable

        Shared Sub New()
            If AppDomain.CurrentDomain.GetData(".appVPath") Is Nothing Then
                AppDomain.CurrentDomain.SetData(".appVPath", "/")
                AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            HttpContext.Current = Nothing
        End Sub

        ''' <summary>
        ''' A new user, signed in on a new request of the site at the application's path (a worker request, so
        ''' Request.ApplicationPath and MapPath answer as in the site); returns its id.
        ''' </summary>
        Private Shared Function SignIn(Optional query As String = "", Optional login As String = Nothing) As Integer
            login = If(login, "uj" & Guid.NewGuid().ToString("N").Substring(0, 10))
            HttpContext.Current = New HttpContext(New Hosting.SimpleWorkerRequest("default.aspx", query, New StringWriter()))
            If Membership.GetUser(login) Is Nothing Then
                Membership.CreateUser(login, "Secret#123", login & "@example.test", "NOQUESTIONSET", "answer1", True, Nothing, Nothing)
            End If
            HttpContext.Current.User = New GenericPrincipal(New GenericIdentity(login), New String() {})
            Return UserInfoManager.CurrentUser.Id
        End Function

        Private Shared Function AddNode(processId As Integer, classId As String, title As String) As Node
            Dim item As New Node With {.ProcessId = processId, .ModuleGuid = classId, .Title = title,
                                       .Ports = {New NodePort With {.IsInputPort = True, .Title = "in"},
                                                 New NodePort With {.IsInputPort = False, .Title = "out"}}}
            Services.Processo.Configuration.Node.Create(item)
            Return item
        End Function

        ''' <summary>Start point leading to the step "Pedido", whose decision "Aprovar" leads to "Aprovação".</summary>
        Private Shared Function DesignProcess(Optional areaId As Integer = 1) As WFO.Processo
            If Not Services.Processo.Configuration.SLA.List().Any() Then
                Services.Processo.Configuration.SLA.Create(New WFO.EtapaSla With {.Nome = "Normal", .Cor = "green", .Ordem = 1, .Ativo = True})
            End If
            If Not Services.Configuration.Prioridade.List().Any() Then
                Services.Configuration.Prioridade.Create(New WFO.Prioridade With {.ProcessoId = 1, .Titulo = "Normal", .Valor = 1})
            End If
            Dim proc As New WFO.Processo With {.Nome = "Jobs " & Guid.NewGuid().ToString("N").Substring(0, 6), .AreaId = areaId, .Ativo = True, .Alias = "jobs"}
            Services.Processo.Create(proc)
            Dim nodes = {AddNode(proc.Id, Constantes.ClassIds.Inicio, "Início"), AddNode(proc.Id, Constantes.ClassIds.Etapa, "Pedido"),
                         AddNode(proc.Id, Constantes.ClassIds.Decisao, "Aprovar"), AddNode(proc.Id, Constantes.ClassIds.Etapa, "Aprovação")}
            For i As Integer = 0 To 2
                Services.Processo.Configuration.NodeLink.Create(New NodeLink With {.OriginPortId = nodes(i).Ports.First(Function(p) Not p.IsInputPort).Id,
                                                                                   .DestinationPortId = nodes(i + 1).Ports.First(Function(p) p.IsInputPort).Id,
                                                                                   .Title = If(i = 2, "Aprovado", Nothing)})
            Next
            Return Services.Processo.GetInfo(proc.Id)
        End Function

        ''' <summary>A page built for the current request, as the page handler gives the request to the page.</summary>
        Private Shared Function ServedPage(Of T As {System.Web.UI.Page, New})() As T
            Dim page = PageDriver.Build(Of T)()
            For Each field In {"_context", "_request", "_response"}
                Dim value As Object = If(field = "_context", HttpContext.Current, If(field = "_request", CObj(HttpContext.Current.Request), HttpContext.Current.Response))
                GetType(System.Web.UI.Page).GetField(field, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(page, value)
            Next
            Return page
        End Function

        ''' <summary>Calls a click handler of the page as the given button raises it.</summary>
        Private Shared Sub Click(page As Object, handler As String, button As Object)
            page.GetType().GetMethod(handler, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic).Invoke(page, {button, EventArgs.Empty})
        End Sub

        ''' <summary>The file as the upload control receives it from the browser.</summary>
        Private Shared Function Uploaded(fileName As String) As Telerik.Web.UI.UploadedFile
            Dim bytes = File.ReadAllBytes(fileName)
            Dim posted = Activator.CreateInstance(GetType(HttpPostedFile), Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic, Nothing,
                                                  New Object() {Path.GetFileName(fileName), "application/octet-stream", New MemoryStream(bytes), 0L, CLng(bytes.Length)}, Nothing)
            Return CType(Activator.CreateInstance(GetType(Telerik.Web.UI.UploadedFile), Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic, Nothing, {posted}, Nothing), Telerik.Web.UI.UploadedFile)
        End Function

        ''' <summary>A row of the import's message lists, as the markup's item template holds it.</summary>
        Private Shared Function MessageRow() As System.Web.UI.ITemplate
            Return New System.Web.UI.CompiledTemplateBuilder(
                Sub(row)
                    row.Controls.Add(New Label With {.ID = "lbltype"})
                    row.Controls.Add(New Label With {.ID = "lblMessage"})
                End Sub)
        End Function

        <Fact>
        Public Sub ExportedProcessIsImportedAsANewProcessThroughTheImportPage()
            Dim area = NewArea("Processos")
            SignIn("AREAID=" & HttpUtility.UrlEncode(DrataVia.Library.Encryption.EncNumber(area.Id)))
            Dim proc As WFO.Processo = DesignProcess(area.Id)
            ' the export as the process's restore point writes it
            Dim package As String = Services.Processo.Import.CreateRestorePoint(proc.Id, "IMPORT")
            Assert.True(File.Exists(package), package)

            Dim page = ServedPage(Of ProcessoImport)()
            For Each list In {"rptActions", "rptMessages"}
                PageDriver.Ctl(Of Repeater)(page, list).ItemTemplate = MessageRow()
            Next
            PageDriver.Raise(page, "Page_Load")
            ' the upload control saves the file in its target folder, the import's temporary folder
            Dim target As String = PageDriver.Ctl(Of Telerik.Web.UI.RadAsyncUpload)(page, "fuarquivo").TargetFolder
            File.Copy(package, Path.Combine(target, Path.GetFileName(package)), True)
            PageDriver.Ctl(Of Telerik.Web.UI.RadAsyncUpload)(page, "fuarquivo").UploadedFiles.Add(Uploaded(package))
            PageDriver.Raise(page, "btnUploadOk_Click")
            ' the process of the same identifier is offered for update; the user picks "add new"
            Dim existing = PageDriver.Ctl(Of DropDownList)(page, "lstProcesses")
            Assert.Contains(existing.Items.Cast(Of ListItem)(), Function(i) i.Value = proc.Id.ToString())
            existing.SelectedIndex = 0
            PageDriver.Raise(page, "btnokUpdate_Click")
            Assert.True(PageDriver.Ctl(Of Button)(page, "btnConfirmOk").Enabled)
            PageDriver.Raise(page, "btnConfirmOk_Click")
            Dim name As String = proc.Nome & " B"
            PageDriver.Ctl(Of TextBox)(page, "txtName").Text = name
            PageDriver.Raise(page, "btnOKImport_Click")

            Dim imported = Services.Processo.List(area.Id, False).Cast(Of WFO.Processo)().Single(Function(p) p.Nome = name)
            Assert.NotEqual(proc.Id, imported.Id)
            Assert.Contains(name, PageDriver.Ctl(Of Label)(page, "lblresultTitle").Text)
            Assert.Contains(Services.Processo.Configuration.Etapa.List(imported.Id), Function(s) s.Nome = "Aprovação")
        End Sub

        <Fact>
        Public Sub RestorePageBringsBackTheProcessOfARestorePoint()
            SignIn()
            Dim proc As WFO.Processo = DesignProcess(NewArea("Processos").Id)
            ' an activity with an attachment, removed after the restore point
            Dim notice = AddNode(proc.Id, "368BE043-E052-4e8e-A6A8-1B242960EEC8", "Aviso")
            Dim activity = Services.Processo.Configuration.Atividade.List(proc.Id).Single()
            DrataVia.DataMapper.DBContext.AddItem(New AtividadeAnexo With {.Nome = "Contrato", .AliasAnexo = "contrato", .Atividade = activity})
            Dim point As String = Services.Processo.Import.CreateRestorePoint(proc.Id)
            Assert.True(File.Exists(point), point)
            Services.Processo.Configuration.Node.Delete(notice.Id)
            ' a step renamed after the restore point
            Dim request = Services.Processo.Configuration.Etapa.List(proc.Id).Single(Function(s) s.Nome = "Pedido")
            request.Nome = "Pedido alterado"
            Services.Processo.Configuration.Etapa.Update(request)

            SignIn("ID=" & HttpUtility.UrlEncode(DrataVia.Library.Encryption.EncNumber(proc.Id)))
            Dim page = ServedPage(Of ProcessoRestore)()
            For Each list In {"rptActions", "rptMessages"}
                PageDriver.Ctl(Of Repeater)(page, list).ItemTemplate = MessageRow()
            Next
            PageDriver.Raise(page, "Page_Load")
            Dim points = PageDriver.Ctl(Of DropDownList)(page, "ddlpoints")
            ' "Selecione", then the one restore point of the process
            points.SelectedIndex = 1
            Assert.Equal(Path.GetFileName(point), Path.GetFileName(points.SelectedValue.Replace("\", "/")))
            PageDriver.Raise(page, "ddlpoints_SelectedIndexChanged")
            Assert.True(PageDriver.Ctl(Of Button)(page, "btnConfirmOk").Enabled)
            PageDriver.Raise(page, "btnConfirmOk_Click")

            Assert.Contains(proc.Nome, PageDriver.Ctl(Of Label)(page, "lblresultTitle").Text)
            Assert.Equal("Pedido", Services.Processo.Configuration.Etapa.GetInfo(request.Id).Nome)
            ' the activity is back under its saved id (its attachment went through wrest_RestoreActivityAtt)
            Assert.Equal("Aviso", Services.Processo.Configuration.Atividade.GetInfo(activity.Id).Nome)
        End Sub

        <Fact>
        Public Sub GPSViewSavedOnItsSettingsPageShowsTheProcessMapAsAnImage()
            SignIn()
            Dim proc As WFO.Processo = DesignProcess()
            ' an activity of a step module: the map draws the nodes of the process's modules
            AddNode(proc.Id, "368BE043-E052-4e8e-A6A8-1B242960EEC8", "Aviso")
            SignIn("PROCID=" & HttpUtility.UrlEncode(DrataVia.Library.Encryption.EncNumber(proc.Id)))
            Dim page = ServedPage(Of GPSSettings)()
            Dim pages = PageDriver.Ctl(Of MultiView)(page, "mvPages")
            For Each index In {"0", "1", "2"}
                pages.Views.Add(New View With {.ID = "view" & index})
            Next
            ' the access list that the provider loads from /WFControls/BaseAccessList.ascx in the site
            Dim list = PageDriver.Build(Of DrataVia.AccessControls.BaseAccessList)()
            PageDriver.Ctl(Of Repeater)(list, "rptAccessList").ItemTemplate = New System.Web.UI.CompiledTemplateBuilder(
                Sub(row)
                    row.Controls.Add(New Label With {.ID = "itemName"})
                    row.Controls.Add(New HiddenField With {.ID = "aclId"})
                    row.Controls.Add(New LinkButton With {.ID = "lnkDelete"})
                End Sub)
            PageDriver.Ctl(Of DrataVia.ServerControls.AccessList)(page, "listaacesso").Controls.Add(list)
            PageDriver.Raise(page, "Page_Load")
            Dim add = PageDriver.Ctl(Of LinkButton)(page, "btAdd")
            Assert.False(String.IsNullOrEmpty(add.CommandArgument))
            Click(page, "Add_Click", add)
            PageDriver.Ctl(Of TextBox)(page, "txtName").Text = "Mapa"
            Click(page, "btSave_Click", page)

            Dim view = Services.ProcessGPSView.List(proc.Id).Single(Function(v) v.Name = "Mapa")
            Click(page, "DisplayView_Click", New LinkButton With {.CommandArgument = view.Id.ToString()})
            Click(page, "tab_Click", New LinkButton With {.CommandArgument = "2"})
            Assert.StartsWith("<img src=""data:image/", PageDriver.Ctl(Of Literal)(page, "gpsPreview").Text)

            ' the map as the GPS link gives it: a picture of the process's steps
            Dim map = Services.GPS.PreviewGPS(proc.Id, view.ProviderIdentifier, view.Configuration, Services.GPS.ViewRenderMode.Image)
            Assert.StartsWith("image/", map.info.ContentType)
            Assert.True(map.GPS.Length > 0)
        End Sub

        <Fact>
        Public Sub MessagePostedOnAnItemIsListedAndCommentedInTheSocialView()
            Dim userId As Integer = SignIn()
            Dim proc As WFO.Processo = DesignProcess()
            Dim mgr As New Services.Manager(userId, Constantes.InterfaceType.API)
            mgr.CreateItem(userId, proc.Id, 0, 1, "Pedido social", 1)
            Dim item As WFO.ItemProcesso = mgr.CurrentItem.ExecParams.ItemInfo.ItemProcesso
            Dim message As New WFO.Mensagens With {.ItemProcessId = item.Id, .ProcessId = proc.Id, .DateCreated = Now.AddMinutes(-1), .SenderId = userId,
                .Message = "Chegou o orçamento", .Subject = "Pedido", .ParentId = 0, .Recipient = "|", .CarbonCopy = "|", .SenderStep = "Pedido"}
            Dim messageId As Integer = Services.Listagens.Mensagens.Save(message)

            Dim posted = Services.Social.List(userId, Now, False, False, False, proc.Id, -1).Single()
            Assert.Equal(messageId, posted.Id)
            Assert.Equal("Chegou o orçamento", posted.Message)

            ' the message's control, as the social list shows it: a comment is added and listed
            Dim control = PageDriver.Build(Of SocialMessage)()
            GetType(SocialMessage).GetProperty("Message", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(control, posted)
            PageDriver.Raise(control, "Page_Load")
            PageDriver.Ctl(Of TextBox)(control, "txtComment").Text = "Aprovado"
            PageDriver.Raise(control, "Comment_Click")
            Dim comments = CType(PageDriver.Ctl(Of Repeater)(control, "rptComments").DataSource, IEnumerable(Of WFO.Social.Message))
            Assert.Equal("Aprovado", comments.Single().Message)
            Assert.Equal(1, Services.Social.List(userId, Now, False, False, False, proc.Id, -1).Single().CommentCount)
        End Sub

        <Fact>
        Public Sub PWALoginSignsInWithThePortalPasswordOnly()
            Dim login As String = "pwa" & Guid.NewGuid().ToString("N").Substring(0, 10)
            SignIn(login:=login)
            HttpContext.Current = New HttpContext(New Hosting.SimpleWorkerRequest("default.aspx", "", New StringWriter()))
            Dim control = PageDriver.Build(Of PWALogin)()
            PageDriver.Ctl(Of TextBox)(control, "txtLogin").Text = login
            PageDriver.Ctl(Of TextBox)(control, "txtpwd").Text = "errada"
            PageDriver.Raise(control, "btnOk_Click")
            Assert.NotEmpty(PageDriver.Ctl(Of Label)(control, "lblMessage").Text)
            Assert.DoesNotContain(FormsAuthentication.FormsCookieName, HttpContext.Current.Response.Cookies.AllKeys)

            PageDriver.Ctl(Of TextBox)(control, "txtpwd").Text = "Secret#123"
            PageDriver.Raise(control, "btnOk_Click")
            Assert.Empty(PageDriver.Ctl(Of Label)(control, "lblMessage").Text)
            Dim ticket = FormsAuthentication.Decrypt(HttpContext.Current.Response.Cookies(FormsAuthentication.FormsCookieName).Value)
            Assert.Equal(login, ticket.Name)
        End Sub

    End Class

End Namespace
