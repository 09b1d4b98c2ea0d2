' Exercises the workflow's step modules one at a time. It covers deadline records stored and
' listed per activity id, and the custom-code step compiled, tested and executed with its
' parameters' test values. It also covers the e-mail step sending to a small in-process SMTP
' listener, a page served by a local HTTP listener and turned into a PDF, and the forms viewer
' page. Each test builds its own data from random activity ids or GUID-based names. The mail and
' PDF tests start their listener before calling the code under test, then read back what it
' received or wrote.
Imports DrataVia.WFWorkflow.Modules
Imports DrataVia.WFWorkflow.Objects
Imports Services = DrataVia.WFWorkflow.Services
Imports Xunit
Imports WFO = DrataVia.WFWorkflow.Objects

Namespace Workflow

    ''' <summary>
    ''' The workflow's step modules (DrataVia.WFWorkflow.Modules.Domain, DrataVia.WFWorkflow.Modules.Objects' settings): deadlines kept per activity, the custom-code step
    ''' compiled and run with its test values, the e-mail step sending its message, and a page turned into a PDF.
    ''' </summary>
    Public Class StepModulesTests
        Inherits UsersTest

        ''' <summary>
        ''' Gives an activity id in the range 100000 to 899999, because Random.Next's upper bound is
        ''' exclusive; the id is not looked up against existing records.
        ''' </summary>
        Private Shared Function NewActivityId() As Integer
            Return New Random().Next(100000, 900000)
        End Function

        <Fact>
        Public Sub DeadlinesAreListedByTheirActivity()
            Dim id = NewActivityId()
            ' Only the first deadline is marked mandatory, so after the sort by PrazoId the flag
            ' must be on index 0 and nowhere else.
            Dim first As New Objects.Deadline With {.AtividadeId = id, .PrazoId = 1, .Obrigatorio = True}
            Dim second As New Objects.Deadline With {.AtividadeId = id, .PrazoId = 2}
            ' Create returns a value for each stored record; the two calls for the same activity
            ' id must give different values, so the second record is kept beside the first.
            Assert.NotEqual(Domain.Deadline.Create(first), Domain.Deadline.Create(second))
            ' The order List returns is not relied on: sorting by PrazoId makes the comparison
            ' with {1, 2} independent of how the records are stored.
            Dim listed = Domain.Deadline.List(id).OrderBy(Function(d) d.PrazoId).ToList()
            Assert.Equal({1, 2}, listed.Select(Function(d) d.PrazoId))
            Assert.True(listed(0).Obrigatorio)
            ' Deletes each listed record by its own Id; the empty list checked afterwards shows
            ' that nothing else was kept for this activity.
            For Each d In listed
                Domain.Deadline.Delete(d.Id)
            Next
            Assert.Empty(Domain.Deadline.List(id))
        End Sub

        ''' <summary>
        ''' Builds a C# user-code step with one String parameter, nome, whose test value is Ana, and
        ''' a text result under the alias saudacao. Callers pass only the code body and may add more
        ''' parameters to the returned config before using it.
        ''' </summary>
        Private Shared Function CodeStep(code As String) As Objects.UserCodeConfig
            Dim config As New Objects.UserCodeConfig With {.Name = "Saudacao", .ResultAlias = "saudacao", .Code = code,
                .Language = Objects.UserCodeConfig.UserCodeLanguage.CSharp, .ResultMode = Objects.UserCodeConfig.UserCodeResultMode.Text}
            config.Parameters.Add(New Objects.UserCodeConfig.UserCodeParameter With {.Name = "nome", .Type = "System.String", .TestValue = "Ana"})
            Return config
        End Function

        <Fact>
        Public Sub CustomCodeRunsWithTheTestValuesAndDefinesItsAttachment()
            ' Test runs the code with the parameters' test values: "Ola " + nome becomes "Ola
            ' Ana".
            Dim results = Domain.UserCode.Test(CodeStep("return ""Ola "" + nome;"))
            ' When the assertion fails, its message joins every reported message text with "; ",
            ' so the compile or run errors appear in the test output.
            Assert.False(results.HasErrors, String.Join("; ", results.Messages.Select(Function(m) m.Text)))
            ' A text result is reported as an info message in XML: the alias as root element, one
            ' Item element, and the value in Value.
            Assert.Contains(results.Messages, Function(m) m.Kind = "info" AndAlso m.Text = "<saudacao><Item><Value>Ola Ana</Value></Item></saudacao>")
            Dim attachment = Assert.Single(results.Attachments)
            Assert.Equal("saudacao", attachment.Alias)
            ' The attachment's format describes the single Value field, of type A and key 0, read
            ' from the path saudacao/Item/@Value of that same XML.
            Assert.Equal("<saudacao><Value type=""A"" pkey=""0"" sourcepath=""saudacao/Item/@Value""/></saudacao>", attachment.Format)
        End Sub

        <Fact>
        Public Sub CompileErrorsPointIntoTheUsersCode()
            Dim results = Domain.UserCode.Compile(CodeStep("var x = 1;" & vbLf & "return nome +;"), True)
            Assert.True(results.HasErrors)
            Assert.Contains(results.Messages, Function(m) m.Kind = "error" AndAlso m.Line = 2)
        End Sub

        <Fact>
        Public Sub AFailingCustomCodeIsReportedAsAnError()
            ' The exception's message is built from the test value, and it must come back
            ' unchanged as a message text: "sem dados para Ana".
            Dim results = Domain.UserCode.Test(CodeStep("throw new System.InvalidOperationException(""sem dados para "" + nome);"))
            Assert.True(results.HasErrors)
            Assert.Contains(results.Messages, Function(m) m.Text = "sem dados para Ana")
            ' A run that throws defines no attachment.
            Assert.Empty(results.Attachments)
        End Sub

        <Fact>
        Public Sub ACustomCodeStepRunsLaterWithTheValuesPreparedForIt()
            ' A unique temporary path that the user code writes to, so the step's effect can be
            ' read back from disk.
            Dim target As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".txt")
            ' The code returns null and acts only through its side effect: it writes "Ola " + nome
            ' into the file named by destino.
            Dim config = CodeStep("System.IO.File.WriteAllText(destino, ""Ola "" + nome); return null;")
            config.Parameters.Add(New Objects.UserCodeConfig.UserCodeParameter With {.Name = "destino", .Type = "System.String", .TestValue = target})
            Dim stepModule As New UI.UserCode()
            ' The module gets the whole config serialized to JSON, and the file content "Ola Ana"
            ' shows that nome took its test value when the step ran.
            stepModule.ExecMethod(1, 0, 0, 0, Newtonsoft.Json.JsonConvert.SerializeObject(config))
            Assert.Equal("Ola Ana", System.IO.File.ReadAllText(target))
            System.IO.File.Delete(target)
        End Sub

        ''' <summary>Minimal SMTP on the port that tests/app.config gives the mail settings; the message it was given.</summary>
        Private Shared Function CatchOneMail() As Threading.Tasks.Task(Of String)
            ' The listener is started before the task runs, so a client that connects before
            ' AcceptTcpClient is reached waits in the listen backlog and is not refused.
            Dim server As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 2525)
            server.Start()
            ' The conversation runs on a pool thread; the returned task completes with the lines
            ' received after DATA once the client sends QUIT or closes the connection.
            Return Threading.Tasks.Task.Run(
                Function()
                    Using client = server.AcceptTcpClient(), stream = client.GetStream()
                        Dim reader As New IO.StreamReader(stream), writer As New IO.StreamWriter(stream) With {.AutoFlush = True, .NewLine = vbCrLf}
                        Dim data As New Text.StringBuilder
                        ' SMTP greeting. After it, every command except DATA and QUIT gets a plain
                        ' 250, so HELO/EHLO, MAIL FROM and RCPT TO are all accepted unchecked.
                        writer.WriteLine("220 localhost")
                        Dim line As String = reader.ReadLine()
                        While line IsNot Nothing AndAlso Not line.StartsWith("QUIT")
                            ' After 354, every line up to the lone "." terminator belongs to the
                            ' message, headers included, which is why the test can look for To:
                            ' and Subject: lines in it.
                            If line.StartsWith("DATA") Then
                                writer.WriteLine("354 go")
                                line = reader.ReadLine()
                                While line <> "."
                                    data.AppendLine(line)
                                    line = reader.ReadLine()
                                End While
                            End If
                            ' Acknowledges the command or, after DATA, the end of the message.
                            writer.WriteLine("250 ok")
                            line = reader.ReadLine()
                        End While
                        ' QUIT ends the loop; stopping the listener frees port 2525 for the next
                        ' test that uses it.
                        writer.WriteLine("221 bye")
                        server.Stop()
                        Return data.ToString()
                    End Using
                End Function)
        End Function

        <Fact>
        Public Sub EmailStepSendsItsPlainTextWithTheItemsNameToItsRecipient()
            Dim userId As Integer = SignInNewUser("sme")
            ' An active process in area 1, whose name gets a six-character random suffix.
            Dim proc As New WFO.Processo With {.Nome = "Email " & Guid.NewGuid().ToString("N").Substring(0, 6), .AreaId = 1, .Ativo = True}
            Services.Processo.Create(proc)
            ' Three nodes: a start, a step titled Pedido, and a node of the module with the given
            ' GUID titled Aviso. The loop below gives each node one input port and one output
            ' port.
            Dim nodes = {New Node With {.ModuleGuid = Constantes.ClassIds.Inicio, .Title = "Início"}, New Node With {.ModuleGuid = Constantes.ClassIds.Etapa, .Title = "Pedido"},
                         New Node With {.ModuleGuid = "5DA76359-A239-467b-8B94-EDBF05A542B5", .Title = "Aviso"}}
            For Each n In nodes
                n.ProcessId = proc.Id
                n.Ports = {New NodePort With {.IsInputPort = True, .Title = "in"}, New NodePort With {.IsInputPort = False, .Title = "out"}}
                ' Creating the node fills in the ids used further down: each port's Id and, for
                ' the third node, its ActivityId.
                Services.Processo.Configuration.Node.Create(n)
            Next
            ' Only start -> Pedido is linked; the Aviso node is left without links, and its module
            ' is run directly below instead of by the engine.
            Services.Processo.Configuration.NodeLink.Create(New NodeLink With {.OriginPortId = nodes(0).Ports.First(Function(p) Not p.IsInputPort).Id, .DestinationPortId = nodes(1).Ports.First(Function(p) p.IsInputPort).Id})
            Dim mgr As New Services.Manager(userId, Constantes.InterfaceType.API)
            ' The ItemProcesso is captured before ExecWorkflow, which runs the item on from the
            ' start so that it waits at Pedido, where the Single below finds its entry.
            mgr.CreateItem(userId, proc.Id, 0, proc.AreaId, "Pedido de compra", 1)
            Dim item As WFO.ItemProcesso = mgr.CurrentItem.ExecParams.ItemInfo.ItemProcesso
            mgr.ExecWorkflow()
            Dim request = Services.Processo.Configuration.Etapa.List(proc.Id).Single(Function(e) e.Nome = "Pedido")
            ' Builds the parameters the step module receives: the item, its single entry at
            ' Pedido, the process and the step. AtividadeId is set to the Aviso node's activity,
            ' which is the key the e-mail settings below are stored under.
            Dim info As New Execucao.ItemParametro(item, Services.ItemProcesso.EtapaItem.List(item.Id, request.Id, True).Single(), Services.Processo.GetInfo(proc.Id), request) With {.AtividadeId = nodes(2).ActivityId}
            ' Plain text with a CRLF and a %%WFLParams.ItemProcesso.Item.Nome%% placeholder that
            ' must be replaced by the item's name, "Pedido de compra".
            Domain.Email.Create(New Objects.Email With {.AtividadeId = info.AtividadeId, .Titulo = "Pedido recebido", .Destinatarios = "ana@example.test", .Sender = "compras@example.test",
                                                        .PlainText = True, .Texto = "Prezado" & vbCrLf & "o pedido %%WFLParams.ItemProcesso.Item.Nome%% chegou"})
            ' The listener must be running before ExecMethod tries to send.
            Dim mail = CatchOneMail()

            ' Runs the e-mail module as an activity component, with the signed-in user's id set on
            ' the parameters.
            Dim result = New UI.Email1().ExecMethod(New Execucao.ExecParametros(info, Constantes.ComponenteProcesso.Atividade, info.AtividadeId, False) With {.UserId = userId})

            Assert.Equal(Constantes.RetornoAtividade.Concluir, result)
            ' Waits up to 30 seconds for the listener to see QUIT; Result is read only after Wait
            ' has returned True, so it does not block.
            Assert.True(mail.Wait(TimeSpan.FromSeconds(30)))
            Dim message As String = mail.Result
            Assert.Contains("To: ana@example.test", message)
            Assert.Contains("Subject: Pedido recebido", message)
            ' the plain lines break as HTML lines, with the item's name in its place
            Assert.Contains("Prezado<br />", message)
            Assert.Contains("o pedido Pedido de compra chegou", message)
        End Sub

        <Fact>
        Public Sub PdfOfAPageHoldsTheTextThePageShows()
            NewRequest()
            ' Binding to port 0 lets the system pick a free port; the probe is stopped at once and
            ' that port number is used for the HttpListener prefix.
            Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
            probe.Start()
            Dim url As String = $"http://127.0.0.1:{CType(probe.LocalEndpoint, Net.IPEndPoint).Port}/"
            probe.Stop()
            Dim page As New Net.HttpListener()
            page.Prefixes.Add(url)
            page.Start()
            ' Answers exactly one request with a fixed HTML page, whatever path is asked for; the
            ' PDF call asks for FormsViewer.aspx under the prefix, which the prefix covers.
            Threading.Tasks.Task.Run(
                Sub()
                    Dim ctx = page.GetContext()
                    Dim body = System.Text.Encoding.UTF8.GetBytes("<html><body><h1>Pedido 42</h1><p>Cliente: Ana</p></body></html>")
                    ctx.Response.ContentType = "text/html"
                    ctx.Response.OutputStream.Write(body, 0, body.Length)
                    ctx.Response.Close()
                End Sub)
            Dim pdf As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".pdf")
            Try
                ' GerarPdf must report success and write the file at the given path.
                Assert.True(DrataVia.SelbeRa.WFWorkflow.FormsPdfHelper.GerarPdf(url & "FormsViewer.aspx", pdf))

                ' the text the first page draws (its content stream)
                Dim reader As New iTextSharp.text.pdf.PdfReader(pdf)
                ' Reads page 1's content stream as ASCII text. Strings that a PDF content stream
                ' draws are written in parentheses, so "(Pedido 42)" is present when the heading
                ' was drawn as one string.
                Dim text As String = System.Text.Encoding.ASCII.GetString(reader.GetPageContent(1))
                reader.Close()
                Assert.Contains("(Pedido 42)", text)
                Assert.Contains("(Cliente: Ana)", text)
            Finally
                ' Runs even when an assertion fails, so neither the listener nor the temporary PDF
                ' outlives the test; File.Delete does nothing when the file was never written.
                page.Stop()
                IO.File.Delete(pdf)
            End Try
        End Sub

        <Fact>
        Public Sub FormsViewerOfAnActivityWhoseFormIsGoneShowsNoForm()
            NewRequest()
            Dim activityId = NewActivityId()
            ' Links the activity to a form alias ("Apagado" plus the id) for which no form is
            ' created, so the viewer has nothing to load.
            Call New DrataVia.SelbeRa.Management.DLFormularioWorkFlow().Add(New DrataVia.SelbeRa.Structs.confFormularioWorkFlow With {.AtividadeId = activityId, .Apelido = "Apagado" & activityId}, 0)
            ' Activity, item and code ids go into the query string encrypted by EncNumber and then
            ' URL-encoded.
            Dim enc = Function(n As Integer) System.Web.HttpUtility.UrlEncode(DrataVia.Library.Encryption.EncNumber(n))
            ' The viewer page is created under a request for FormsViewer.aspx carrying those three
            ' parameters.
            Dim page = Forms.FormsJobsTests.InRequest(Of DrataVia.SelbeRa.WFWorkflow.FormsViewer)("http://localhost/FormsViewer.aspx", $"ATIVIDADEID={enc(activityId)}&ITEMID={enc(1)}&CODIGOID={enc(1)}")

            ' Raises the page's LoadAscx handler by name, the step where the form would be loaded.
            PageDriver.Raise(page, "LoadAscx")

            ' With no form found, FormId stays 0 and the PlhForms placeholder receives no
            ' controls.
            Assert.Equal(0, page.FormId)
            Assert.Empty(PageDriver.Ctl(Of System.Web.UI.WebControls.PlaceHolder)(page, "PlhForms").Controls)
        End Sub

        ''' <summary>
        ''' The viewer of a form's record hides the DIVs that the step's settings leave out, on the form it shows: a
        ''' form's control and its fields' settings (XMLConfig.xml) in the form's folder, as the generator leaves them.
        ''' </summary>
        <Fact>
        Public Sub FormsViewerHidesTheDivsTheStepLeavesOut()
            Dim login As String = NewAdministrator("fvw")
            NewRequest(login)
            Dim area = NewArea("Viewer")
            ' The alias is "S" plus 12 hex characters of a GUID; the .ascx file name and the
            ' step's link below both use it.
            Dim form As New DrataVia.SelbeRa.Structs.confFormulario With {.PortalID = area.Portal.Id, .AreaID = area.Id, .Titulo = "Pedido", .Apelido = "S" & Guid.NewGuid().ToString("N").Substring(0, 12)}
            form.Id = New DrataVia.SelbeRa.Management.DLFormulario().Add(form, 0)
            ' The form's folder under the site's web folder: WFContent/AppData/<portal
            ' folder>/<area folder>.
            Dim folder As String = IO.Path.Combine(SiteHost.WebFolder, "WFContent", "AppData", area.Portal.Folder, area.Folder)
            IO.Directory.CreateDirectory(IO.Path.Combine(folder, "Formulario", form.Id.ToString()))
            ' A minimal user control with a panel updateFormAuto and two DIV controls, DIV1p1 and
            ' DIV2p1, whose texts are Parte A and Parte B.
            IO.File.WriteAllText(IO.Path.Combine(folder, "Formulario", form.Id.ToString(), form.Apelido & ".ascx"),
                "<%@ Control Language=""C#"" Inherits=""DrataVia.SelbeRa.UI.FormsBase"" %>" &
                "<%@ Register TagPrefix=""sb"" Namespace=""DrataVia.SelbeRa.Toolbox.Web.UI"" Assembly=""DrataVia.SelbeRa.Toolbox.Web.UI"" %>" &
                "<asp:Panel ID=""updateFormAuto"" runat=""server"" /><sb:DIV ID=""DIV1p1"" runat=""server"">Parte A</sb:DIV><sb:DIV ID=""DIV2p1"" runat=""server"">Parte B</sb:DIV>")
            ' (the viewer reads the settings at the form's folder as the area's data path names it, "Formulario\id\")
            IO.File.WriteAllText(folder & "Formulario\" & form.Id & "\XMLConfig.xml",
                "<ControlConfig><Objetos><DIV1p1><Apelido>ParteA</Apelido></DIV1p1><DIV2p1><Apelido>ParteB</Apelido></DIV2p1></Objetos></ControlConfig>")
            Dim activityId = NewActivityId()
            ' The step's link names the form by its alias and keeps DIV "ParteA", the Apelido that
            ' XMLConfig.xml gives DIV1p1. DIV2p1 (ParteB) is not named, so its text must be
            ' missing from the page.
            Call New DrataVia.SelbeRa.Management.DLFormularioWorkFlow().Add(New DrataVia.SelbeRa.Structs.confFormularioWorkFlow With {.AtividadeId = activityId, .Apelido = form.Apelido, .Multiplo = 1, .DIV = "ParteA"}, 0)
            Dim enc = Function(n As Integer) System.Web.HttpUtility.UrlEncode(DrataVia.Library.Encryption.EncNumber(n))

            ' Opens the viewer through the site, signed in as the new administrator, with the ids
            ' encrypted as above.
            Dim b = New Browser(login).Open("WFContent/Modules/WFWorkflow/Modules/FormsViewer.aspx", $"ATIVIDADEID={enc(activityId)}&ITEMID={enc(1)}&CODIGOID={enc(1)}")

            Assert.Contains("Parte A", b.Text)
            Assert.DoesNotContain("Parte B", b.Text)
        End Sub

    End Class

End Namespace
