Imports System.Web
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Objects
Imports Lorvavex.Forms.Structs
Imports Xunit
Imports Newtonsoft.Json

Namespace Forms

    ''' <summary>
    ''' What the forms' screen tests share: a signed-in user, and a form of the test's
    ''' own (its fields as the designer saves them), in an area of its own.
    ''' </summary>
    Public MustInherit Class FormsSite
        Inherits UsersTest

        ''' <summary>A new administrator of the site, signed in on the forms' screens.</summary>
        Protected Shared Function NewUser() As String
            Return NewAdministrator("frm")
        End Function

        Protected Const TextBoxModule As String = "67076D67-CE44-49F4-ADFA-8D36C5C0B779"

        ''' <summary>A form of text fields, as the designer leaves it (layout and field settings).</summary>
        Protected Shared Function NewForm(areaId As Integer, ParamArray aliases As String()) As FormularioConfig
            Dim fields = aliases.Select(Function(a, i) New ControlConfig With {.Identifier = "TextBox" & (i + 1), .Apelido = a, .Titulo = a, .DBType = "nVarChar", .ModuleIdentifier = TextBoxModule, .Order = i})
            Dim form As New FormularioConfig With {.Apelido = "zj" & Guid.NewGuid().ToString("N").Substring(0, 10), .Titulo = "Pedido", .AreaId = areaId, .PortalId = 1,
                .FormLayout = String.Concat(fields.Select(Function(f) $"<div id=""{f.Identifier}"" moditemid=""{TextBoxModule}""></div>")),
                .Configuration = JsonConvert.SerializeObject(fields), .Editor = 1, .DataEdicao = Now}
            FormConfigManager.Save(form)
            Return form
        End Function

        ''' <summary>The form's table as MariaDB writes it: publishing's own DDL is SQL Server's, which MariaDB refuses.</summary>
        Protected Shared Sub CreateTable(form As FormularioConfig, ParamArray columns As String())
            FormItems.ExecutaScript($"CREATE TABLE `{form.Apelido}` (Id INT AUTO_INCREMENT PRIMARY KEY, GUID VARCHAR(50), ParentGUID VARCHAR(50), ZUserId INT{String.Concat(columns.Select(Function(c) ", " & c))})")
        End Sub

        ''' <summary>
        ''' The form published (CompilerTools.Publish, as the publish dialog does): its table made beforehand as MariaDB
        ''' writes it, since publishing's own script is SQL Server's; then its storage classes compiled (VB, at run
        ''' time) and its controls written, in a request with the application's paths.
        ''' </summary>
        Protected Shared Function Publish(form As FormularioConfig) As Lorvavex.Forms.Objects.PublishedForm
            ' (the key fields that a saved configuration holds are CreateTable's own columns)
            Dim columns = JsonConvert.DeserializeObject(Of List(Of ControlConfig))(form.Configuration).Where(Function(f) Not (f.IsIdField OrElse f.IsGUIDField OrElse f.IsParentGUIDField OrElse f.IsUserIdField)).Select(Function(f) f.Apelido & " VARCHAR(255)").ToArray()
            CreateTable(form, columns)
            AlvitixPublishTests.UseVbnc()
            HttpContext.Current = New HttpContext(New Hosting.SimpleWorkerRequest("default.aspx", "", New IO.StringWriter()))
            Assert.True(Lorvavex.Forms.Engine.FormsCompiler.CompilerTools.Publish(form, Nothing).IsSuccess)
            Return Lorvavex.Forms.Management.PublishedForm.GetLastPublished(form.Apelido)
        End Function

        ''' <summary>
        ''' The forms' setup as the setup console runs it (FormsInstall): its script (the forms' workflow step modules
        ''' among others) from the setup folder, where the site maps it, on MariaDB.
        ''' </summary>
        Protected Shared Function InstallForms() As String
            Dim setupFolder As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WFResources", "Common", "Setup")
            IO.Directory.CreateDirectory(setupFolder)
            For Each script In IO.Directory.GetFiles(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "web", "WFResources", "Common", "Setup"), "LorvavexForms.*.sql")
                IO.File.Copy(script, IO.Path.Combine(setupFolder, IO.Path.GetFileName(script)), True)
            Next
            HttpContext.Current = New HttpContext(New Hosting.SimpleWorkerRequest("default.aspx", "", New IO.StringWriter()))
            Return String.Join(" | ", New Lorvavex.Forms.Engine.Compatibility.FormsInstall().ExecuteSetup("").Select(Function(r) r.ExecMessage))
        End Function

        ''' <summary>
        ''' A browser of a new user on the settings page of a new step (of the module) of a new process of the area, as
        ''' the process designer opens it; the process also holds a node of each of the other modules given.
        ''' </summary>
        Protected Shared Function OpenStepEditor(areaId As Integer, moduleGuid As String, page As String, ByRef activityId As Integer, ParamArray otherModules As String()) As Browser
            Dim login As String = NewUser()
            NewRequest(login)
            Dim proc As New DrataVia.WFWorkflow.Objects.Processo With {.Nome = "Passos " & Guid.NewGuid().ToString("N").Substring(0, 6), .AreaId = areaId, .Ativo = True}
            DrataVia.WFWorkflow.Services.Processo.Create(proc)
            Dim nodes = otherModules.Concat({moduleGuid}).Select(
                Function(m) New DrataVia.WFWorkflow.Objects.Node With {.ProcessId = proc.Id, .ModuleGuid = m, .Title = "Passo",
                    .Ports = {New DrataVia.WFWorkflow.Objects.NodePort With {.IsInputPort = True, .Title = "in"}, New DrataVia.WFWorkflow.Objects.NodePort With {.IsInputPort = False, .Title = "out"}}}).ToArray()
            For Each node In nodes
                DrataVia.WFWorkflow.Services.Processo.Configuration.Node.Create(node)
            Next
            activityId = nodes.Last().ActivityId
            Return New Browser(login).Open("WFAdmin/WFWorkflow/Modules/" & page, String.Format("ITEMID={0}&PARTID={1}&PROCID={2}", Enc(activityId), Enc(nodes.Last().Id), Enc(proc.Id)))
        End Function

        ''' <summary>A step's activity as saved (read past the caches).</summary>
        Protected Shared Function Activity(activityId As Integer) As DrataVia.WFWorkflow.Objects.Atividade
            DrataVia.Library.CacheManagement.ClearAllCache()
            Return DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(activityId)
        End Function

        Protected Shared Function Enc(id As Integer) As String
            Return HttpUtility.UrlEncode(DrataVia.Library.Encryption.EncNumber(id))
        End Function

    End Class

End Namespace
