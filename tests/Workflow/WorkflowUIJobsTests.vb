' Exercises the workflow UI end to end through the program's own services, controllers and pages.
' Most tests sign in a fresh user on a new HttpContext, design a four-node process through the
' designer controller, then start items through the controls web service and check what the
' services read back. The helpers build on each other in that order: SignIn, then DesignProcess,
' then StartItem and ItemOf; ActivityOnItem combines them to give a step module the parameters the
' engine would. Page tests drive a Browser and clear the cache before reading, and mail and HTTP
' partners are small loopback servers running on background tasks.
Imports System.IO
Imports System.Security.Principal
Imports System.Web
Imports System.Web.Mvc
Imports System.Web.Security
Imports System.Web.UI.WebControls
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects.ViewModels
Imports DrataVia.WFWorkflow.UI
Imports Services = DrataVia.WFWorkflow.Services
Imports Xunit
Imports WFO = DrataVia.WFWorkflow.Objects

Namespace Workflow

    ''' <summary>
    ''' The jobs of the workflow UI (DrataVia.WFWorkflow.UI and the step modules of DrataVia): a process designed through the designer's
    ''' services, items started and worked through LorvavexControls.asmx or decided by e-mail, the work area, markers
    ''' and analytics on them, holidays and working days, SLA levels and priorities, export and import, and step modules
    ''' run.
    ''' </summary>
    Public Class WorkflowUIJobsTests
        Implements IDisposable

        ''' <summary>
        ''' Runs once per test class, before any test. It gives the AppDomain the application
        ''' virtual path and physical path that ASP.NET hosting reads, so SimpleWorkerRequest and
        ''' MapPath work outside a hosted site. The root "/" is mapped to the test's base directory.
        ''' </summary>
        Shared Sub New()
            ' Only fills the values when they are absent, so an AppDomain that already carries a
            ' virtual path keeps it.
            If AppDomain.CurrentDomain.GetData(".appVPath") Is Nothing Then
                AppDomain.CurrentDomain.SetData(".appVPath", "/")
                AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
            End If
        End Sub

        ''' <summary>
        ''' xUnit builds a new instance for each test and disposes it afterwards. Clearing the
        ''' static HttpContext.Current here keeps one test's request and signed-in user from leaking
        ''' into the next test on the same thread.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            HttpContext.Current = Nothing
        End Sub

        ''' <summary>A new user, signed in on a new request; returns its id.</summary>
        Private Shared Function SignIn(Optional url As String = "http://localhost/default.ashx") As Integer
            ' The random suffix gives every call a login that has not been used before. The login
            ' is "uj" plus 10 hex characters, 12 in all, so repeated runs against the same
            ' membership store never collide.
            Dim login As String = "uj" & Guid.NewGuid().ToString("N").Substring(0, 10)
            Dim query As String = If(url.Contains("?"), url.Substring(url.IndexOf("?"c) + 1), "")
            ' A fresh request and response replace any earlier context, so each call starts from a
            ' clean request. Its output is written to an in-memory StringWriter.
            HttpContext.Current = New HttpContext(New HttpRequest("", url.Split("?"c)(0), query), New HttpResponse(New StringWriter()))
            ' The user is created approved, so it can act at once. Its e-mail is built from the
            ' login and reused by the e-mail decision test, which matches the sender against it.
            Membership.CreateUser(login, "Secret#123", login & "@example.test", "NOQUESTIONSET", "answer1", True, Nothing, Nothing)
            ' Signs the new login in with no roles. This principal is the only identity that the
            ' code reading HttpContext.Current.User sees afterwards.
            HttpContext.Current.User = New GenericPrincipal(New GenericIdentity(login), New String() {})
            ' Returns the id that UserInfoManager resolves for the principal just set, so this
            ' call must come after the User assignment.
            Return UserInfoManager.CurrentUser.Id
        End Function

        ''' <summary>
        ''' Picks a node's first input port (input = True) or first output port (False). First
        ''' throws when the node has no port of that kind, and nodes from NewNode always have one of
        ''' each.
        ''' </summary>
        Private Shared Function Port(item As Node, input As Boolean) As NodePort
            Return item.Ports.First(Function(p) p.IsInputPort = input)
        End Function

        ''' <summary>
        ''' Each node gets exactly two ports, "in" and "out". This is what Port relies on to find a
        ''' link's ends.
        ''' </summary>
        Private Shared Function NewNode(classId As String, title As String) As Node
            Return New Node With {.ModuleGuid = classId, .Title = title,
                                  .Ports = {New NodePort With {.IsInputPort = True, .Title = "in"},
                                            New NodePort With {.IsInputPort = False, .Title = "out"}}}
        End Function

        ''' <summary>
        ''' As the designer does: locks a new process, saves start, request step, decision "Aprovar" on it and the
        ''' approval step, and links them.
        ''' </summary>
        Private Shared Function DesignProcess() As WFO.Processo
            ' The 6-character random suffix keeps process names distinct between tests, since the
            ' tests read their process back by id and name.
            Dim proc As New WFO.Processo With {.Nome = "Jobs " & Guid.NewGuid().ToString("N").Substring(0, 6), .AreaId = 1, .Ativo = True}
            ' Create is expected to fill proc.Id, which the encrypted code below and the returned
            ' GetInfo depend on.
            Services.Processo.Create(proc)
            ' The designer's endpoints take the process id in its encrypted form, not the plain
            ' number.
            Dim code As String = DrataVia.Library.Encryption.EncNumber(proc.Id)
            Dim designer As New LorvavexServicesController()
            ' The designer saves nodes and links only inside a lock. Every SaveNode and SaveLink
            ' happens between LockProcess and UnlockProcess.
            designer.LockProcess(code)
            Dim nodes As Node() = {NewNode(Constantes.ClassIds.Inicio, "Início"), NewNode(Constantes.ClassIds.Etapa, "Pedido"),
                                   NewNode(Constantes.ClassIds.Decisao, "Aprovar"), NewNode(Constantes.ClassIds.Etapa, "Aprovação")}
            ' All nodes are saved before any link is built, because the links read port Ids off
            ' these same node objects after they have been saved.
            For Each item In nodes
                designer.SaveNode(code, item)
            Next
            ' Chains the nodes in order: start to "Pedido", "Pedido" to the decision "Aprovar",
            ' and "Aprovar" to "Aprovação". Each link runs from node i's output port to node i+1's
            ' input port. Only the third link (i = 2) carries the title "Aprovado"; the other two
            ' are untitled.
            For i As Integer = 0 To 2
                designer.SaveLink(code, New NodeLink With {.OriginPortId = Port(nodes(i), False).Id, .DestinationPortId = Port(nodes(i + 1), True).Id,
                                                           .Title = If(i = 2, "Aprovado", Nothing)})
            Next
            ' Releases the lock before the process is read back.
            designer.UnlockProcess(code)
            ' Returns a fresh read of the stored process rather than the object built above.
            Return Services.Processo.GetInfo(proc.Id)
        End Function

        ''' <summary>
        ''' Single throws unless exactly one step of the process has this name. Within a process
        ''' built by DesignProcess the names "Pedido" and "Aprovação" are each used once.
        ''' </summary>
        Private Shared Function StepOf(proc As WFO.Processo, name As String) As EtapaProcesso
            Return Services.Processo.Configuration.Etapa.List(proc.Id).Single(Function(s) s.Nome = name)
        End Function

        ''' <summary>Starts an item through LorvavexControls.asmx; returns its id (item workflow).</summary>
        Private Shared Function StartItem(userId As Integer, proc As WFO.Processo) As Integer
            ' The service answers with XML. Its RESULT element carries ExecResult, ExecMessage
            ' and, on success, ItemId as attributes.
            Dim answer = XElement.Parse(New LorvavexControls().IniciaProcesso(userId, proc.Id)).Element("RESULT")
            ' On failure the service's own ExecMessage becomes the assertion message, so a broken
            ' start reports its reason.
            Assert.True(answer.@ExecResult = "OK", answer.@ExecMessage)
            Return CInt(answer.@ItemId)
        End Function

        ''' <summary>
        ''' Maps the id returned by a start to its item-process record. Single also asserts that
        ''' exactly one such record exists.
        ''' </summary>
        Private Shared Function ItemOf(itemWorkflowId As Integer) As WFO.ItemProcesso
            Return CType(Services.ItemProcesso.List(itemWorkflowId).Single(), WFO.ItemProcesso)
        End Function

        ''' <summary>
        ''' Checks that a process saved through the designer comes back complete. It reads back the
        ''' process JSON with every node title, the decision recorded on the step it leaves, and an
        ''' activity saved on that step.
        ''' </summary>
        <Fact>
        Public Sub DesignerSavesStepsLinksAndAnActivityAndReadsThemBack()
            SignIn()
            Dim proc As WFO.Processo = DesignProcess()
            Dim code As String = DrataVia.Library.Encryption.EncNumber(proc.Id)
            Dim designer As New LorvavexServicesController()
            Dim request As EtapaProcesso = StepOf(proc, "Pedido")
            ' Any stored module serves for the activity. The test only reads the activity back and
            ' never runs it.
            Dim moduleId As Integer = Services.Configuration.Modulo.List().First().Id

            ' SaveActivity answers with JSON text in a ContentResult, and the new activity's Id is
            ' taken from it below.
            Dim activity = CType(designer.SaveActivity(request.Id, New WFO.Prazo With {.ModuloId = moduleId, .Nome = "Lembrete"}), ContentResult).Content

            Dim read As String = CType(designer.GetProcess(code), ContentResult).Content
            Assert.Contains(proc.Nome, read)
            For Each title In {"Início", "Pedido", "Aprovar", "Aprovação"}
                ' Quoting each title checks that it appears as a complete JSON string value, not
                ' just as a substring of something else.
                Assert.Contains("""" & title & """", read)
            Next
            ' The decision node "Aprovar" that follows "Pedido" must be stored as the one decision
            ' of the "Pedido" step.
            Assert.Equal("Aprovar", Services.Processo.Configuration.Decisao.List(request.Id).Single().Nome)
            Dim prazoId As Integer = Newtonsoft.Json.Linq.JObject.Parse(activity).Value(Of Integer)("Id")
            Assert.Contains("""Lembrete""", CType(designer.Activity(prazoId), ContentResult).Content)
        End Sub

        ''' <summary>
        ''' Starting an item puts it at the "Pedido" step. Starting one on process id 0 gives an XML
        ''' answer with ExecResult "ERROR" instead of throwing.
        ''' </summary>
        <Fact>
        Public Sub IniciaProcessoStartsAnItemAtTheFirstStep()
            Dim userId As Integer = SignIn()
            Dim proc As WFO.Processo = DesignProcess()

            Dim itemId As Integer = StartItem(userId, proc)

            Dim item As WFO.ItemProcesso = ItemOf(itemId)
            ' Assert.Single requires exactly one step entry of the item on "Pedido", so a
            ' duplicated first step would also fail.
            Assert.Single(Services.ItemProcesso.EtapaItem.List(item.Id, StepOf(proc, "Pedido").Id, True))
            Assert.Equal("ERROR", XElement.Parse(New LorvavexControls().IniciaProcesso(userId, 0)).Element("RESULT").@ExecResult)
        End Sub

        ''' <summary>
        ''' Starts an item over HTTP through the StartItem handler instead of calling the service
        ''' directly. The result must match a direct start.
        ''' </summary>
        <Fact>
        Public Sub AnItemStartedByItsUrlStandsAtTheFirstStep()
            Dim userId As Integer = SignIn()
            Dim proc As WFO.Processo = DesignProcess()

            ' StartItem.ashx, as a link or another system calls it (under the admin path, which the portal doesn't rewrite)
            Dim page As New Browser(UserInfoManager.CurrentUser.Login)
            ' Both ids go encrypted, then URL-encoded, so the encrypted text survives the query
            ' string unchanged.
            page.Open("WFAdmin/WFWorkflow/StartItem.ashx", "USERID=" & HttpUtility.UrlEncode(DrataVia.Library.Encryption.EncNumber(userId)) &
                      "&PROCESSID=" & HttpUtility.UrlEncode(DrataVia.Library.Encryption.EncNumber(proc.Id)))

            Dim answer = XElement.Parse(page.Html).Element("RESULT")
            Assert.True(answer.@ExecResult = "OK", answer.@ExecMessage)
            ' Cleared so the reads below come from storage and not from this domain's cache, which
            ' the page's work did not update.
            DrataVia.Library.CacheManagement.ClearAllCache()
            Dim item As WFO.ItemProcesso = ItemOf(CInt(answer.@ItemId))
            Assert.Single(Services.ItemProcesso.EtapaItem.List(item.Id, StepOf(proc, "Pedido").Id, True))
        End Sub

        ''' <summary>
        ''' Walks an item through its life: an attachment and a message added on the first step, the
        ''' step's decision taken, a repeat of that decision refused, and finally the item closed.
        ''' </summary>
        <Fact>
        Public Sub AnItemIsWorkedDecidedAndFinished()
            Dim userId As Integer = SignIn()
            Dim proc As WFO.Processo = DesignProcess()
            Dim item As WFO.ItemProcesso = ItemOf(StartItem(userId, proc))
            Dim request As EtapaProcesso = StepOf(proc, "Pedido")
            Dim stepItem As WFO.EtapaItem = Services.ItemProcesso.EtapaItem.List(item.Id, request.Id, True).Single()

            ' an attachment and a message on the item, as the item page's tabs add them
            Dim attachment As New WFO.AnexoItem With {.AliasAtiv = "nota", .Ativo = True, .Content = "", .Descricao = "Orçamento",
                .Inclusao = Now, .Item = item.Item, .SubProcessId = 0, .Modulo = "", .Nome = "orcamento", .NomeArquivo = "orcamento.txt",
                .ProcessoId = proc.Id, .TipoAnexo = Constantes.TipoAnexo.Arquivo, .UserId = userId, .EtapaId = request.Id}
            ' Create returns the new attachment's id, and anything above zero counts as stored.
            Assert.True(Services.ItemWorkflow.Anexo.Create(attachment) > 0)
            Dim message As New WFO.Mensagens With {.ItemProcessId = item.Id, .ProcessId = proc.Id, .DateCreated = Now, .SenderId = userId,
                .Message = "Pode aprovar?", .Subject = "Pedido", .ParentId = 0, .Recipient = "|", .CarbonCopy = "|", .SenderStep = request.Nome}
            Dim messageId As Integer = Services.Listagens.Mensagens.Save(message)
            Assert.Equal("Pode aprovar?", Services.Listagens.Mensagens.GetInfo(messageId).Message)

            Dim decision As WFO.Decisao = Services.Processo.Configuration.Decisao.List(request.Id).Single()
            ' ExecutaDecisao takes the step-item id (stepItem.Id), not the step id. Taking the
            ' decision moves the item to the step linked after "Aprovar".
            Dim answer = XElement.Parse(New LorvavexControls().ExecutaDecisao(userId, stepItem.Id, decision.Id)).Element("RESULT")
            Assert.Equal("OK", answer.@ExecResult)
            Assert.Single(Services.ItemProcesso.EtapaItem.List(item.Id, StepOf(proc, "Aprovação").Id, True))
            ' the same decision twice in a row is refused
            Assert.Equal("DUPLICATED CALL", New LorvavexControls().ExecutaDecisao(userId, stepItem.Id, decision.Id))

            ' FinalizaItem takes the workflow item's id (item.Item.Id), while the finished flag is
            ' read back below on the item-process record (item.Id).
            Call New LorvavexControls().FinalizaItem(item.Item.Id, userId)
            Assert.True(Services.ItemProcesso.GetInfo(item.Id).Finalizado)
        End Sub

        ''' <summary>
        ''' An item whose name begins with "ERROR" must still report success. The test checks the
        ''' result attribute and the echoed item name instead of searching the answer text.
        ''' </summary>
        <Fact>
        Public Sub ADecisionOnAnItemNamedWithTheWordErrorSucceeds()
            Dim userId As Integer = SignIn()
            Dim proc As WFO.Processo = DesignProcess()
            ' IniciaProcessoDetalhado starts the item with a given name. Its answer carries the
            ' new item's id in the ItemId attribute, as IniciaProcesso does.
            Dim started = XElement.Parse(New LorvavexControls().IniciaProcessoDetalhado(userId, proc.Id, "ERROR log review", "", "", "")).Element("RESULT")
            Dim request As EtapaProcesso = StepOf(proc, "Pedido")
            Dim decision As WFO.Decisao = Services.Processo.Configuration.Decisao.List(request.Id).Single()

            ' ExecutarDecisao differs from ExecutaDecisao: it takes the step id and the item id
            ' rather than a step-item id.
            Dim answer = XElement.Parse(New LorvavexControls().ExecutarDecisao(userId, request.Id, CInt(started.@ItemId), decision.Id)).Element("RESULT")

            ' Assert.Equal on two arrays compares them element by element, so the result and the
            ' name are checked together.
            Assert.Equal({"OK", "ERROR log review"}, {answer.@ExecResult, answer.@ItemName})
            Assert.Single(Services.ItemProcesso.EtapaItem.List(ItemOf(CInt(started.@ItemId)).Id, StepOf(proc, "Aprovação").Id, True))
        End Sub

        <Fact>
        Public Sub TheMobileItemOfACodeWithNoStoredItemIsNull()
            SignIn()
            ' Asks for the item of an encrypted id that the test expects to belong to no stored
            ' item.
            Dim read = CType(New LorvavexServicesController().GetProcessItem(DrataVia.Library.Encryption.EncNumber(999999999)), ContentResult)
            ' The controller writes the JSON literal "null" for such an id, not an empty body.
            Assert.Equal("null", read.Content)
        End Sub

        ''' <summary>
        ''' The toolbox calls below pass an empty management key and must leave users and roles
        ''' unchanged.
        ''' </summary>
        <Fact>
        Public Sub ToolboxGrantsNoRoleToACallWithoutTheManagementKey()
            Dim userId As Integer = SignIn()

            ' Role id -1 combined with the empty key: the call must not grant it.
            Call New LorvavexToolbox().AddUserToRole(String.Empty, userId, -1)

            Assert.DoesNotContain(DrataVia.AccessManagement.RoleManager.RoleManagement.ListUserRoles(UserInfoManager.CurrentUser.Login), Function(r) r.Id = -1)
        End Sub

        <Fact>
        Public Sub ToolboxAddsNoUserForACallWithoutTheManagementKey()
            SignIn()
            Dim login As String = "tb" & Guid.NewGuid().ToString("N").Substring(0, 10)

            ' A refused call returns 0 instead of a new user's id.
            Assert.Equal(0, New LorvavexToolbox().AddUser(String.Empty, "Usuario Toolbox", login & "@example.test", login, "", "Secret#123"))

            ' Membership.GetUser returns Nothing for a login that was never created, which shows
            ' the refused call stored nothing.
            Assert.Null(Membership.GetUser(login))
        End Sub

        <Fact>
        Public Sub ToolboxAddsNoRoleForACallWithoutTheManagementKey()
            SignIn()
            Dim name As String = "Toolbox " & Guid.NewGuid().ToString("N").Substring(0, 8)

            ' Role creation with an empty key is refused the same way, returning 0.
            Assert.Equal(0, New LorvavexToolbox().AddRole(String.Empty, name, 0))
        End Sub

        <Fact>
        Public Sub ToolboxCreatesNoUserWhosePasswordTheSiteRefuses()
            SignIn()
            Dim login As String = "tb" & Guid.NewGuid().ToString("N").Substring(0, 10)
            Dim toolbox As New LorvavexToolbox()

            ' a password shorter than the site's seven characters, then one it takes, with the key of tests/app.config
            Assert.Equal(0, toolbox.CreateUser("tests-key", login, "Usuario Toolbox", "abc", login & "@example.test", "", True))
            ' The same login is used for both calls, and the second call, with a password the site
            ' accepts, returns a nonzero id.
            Assert.NotEqual(0, toolbox.CreateUser("tests-key", login, "Usuario Toolbox", "Secret#123", login & "@example.test", "", True))
        End Sub

        <Fact>
        Public Sub ToolboxGivesNoDownloadLinkForAFileOutsideTheItemsFolder()
            Dim userId As Integer = SignIn()
            Dim itemId As Integer = StartItem(userId, DesignProcess())
            Dim toolbox As New LorvavexToolbox()

            ' A plain file name under the item yields a link, so a non-empty answer is the
            ' baseline.
            Assert.NotEqual(String.Empty, toolbox.GetDownloadLink(itemId, "orcamento.txt"))
            ' A name containing "../" would point outside the item's folder, so it must yield the
            ' empty string.
            Assert.Equal(String.Empty, toolbox.GetDownloadLink(itemId, "../orcamento.txt"))
        End Sub

        <Fact>
        Public Sub EditorFileDialogListsNoSiblingFolderOfItsOwn()
            ' the editor's file dialogs over the folder /editorfiles, on a request of the site (MapPath answers as in the site)
            HttpContext.Current = New HttpContext(New Hosting.SimpleWorkerRequest("default.aspx", "", New StringWriter()))
            ' The provider is limited to "/editorfiles" for both its view and upload paths. The
            ' SimpleWorkerRequest above relies on the application paths set by the static
            ' constructor.
            Dim files As New DrataVia.WFWorkflow.Services.UI.LorvavexHTMLEditor.RestrictedFileProvider(HttpContext.Current, Nothing, {"/editorfiles"}, {"/editorfiles"}, Nothing, "", "")

            ' A subfolder of the allowed folder resolves without throwing.
            files.ResolveDirectory("/editorfiles/fotos")
            ' "/editorfiles2" begins with the same text as "/editorfiles" but is a sibling folder,
            ' so it must be refused. xUnit's Assert.Throws(Of Exception) passes only for the exact
            ' type Exception, not for a subclass.
            Assert.Throws(Of Exception)(Function() files.ResolveDirectory("/editorfiles2"))
        End Sub

        <Fact>
        Public Sub EditorFileDialogStoresNoUploadInASiblingFolderOfItsOwn()
            ' Uses the same hosted request and folder limits as the listing test above.
            HttpContext.Current = New HttpContext(New Hosting.SimpleWorkerRequest("default.aspx", "", New StringWriter()))
            Dim files As New DrataVia.WFWorkflow.Services.UI.LorvavexHTMLEditor.RestrictedFileProvider(HttpContext.Current, Nothing, {"/editorfiles"}, {"/editorfiles"}, Nothing, "", "")

            ' refused before the upload is read, so no upload need be given
            Assert.Null(files.StoreFile(Nothing, "/editorfiles2/", "nota.txt"))
        End Sub

        ''' <summary>
        ''' A mail server of one session on 127.0.0.1 (the port tests/app.config gives the program): greets, then hands each
        ''' line the client sends to answer, with a reader of the next lines and the writer, until QUIT; returns the lines read.
        ''' </summary>
        Private Shared Function MailServer(port As Integer, greeting As String, answer As Action(Of String, Func(Of String), TextWriter)) As Threading.Tasks.Task(Of String)
            ' The listener is started before the task is returned, so a client connecting right
            ' after this call finds the port open.
            Dim server As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, port)
            server.Start()
            ' Serves exactly one client on a background task and returns the transcript of what
            ' that client sent.
            Return Threading.Tasks.Task.Run(
                Function()
                    Try
                        ' Only one connection is accepted. A second client in the same test would
                        ' find no server.
                        Using client = server.AcceptTcpClient(), stream = client.GetStream()
                            ' AutoFlush sends each reply at once, and CRLF line ends are what POP3
                            ' and SMTP clients expect.
                            Dim reader As New StreamReader(stream), writer As New StreamWriter(stream) With {.AutoFlush = True, .NewLine = vbCrLf}
                            Dim session As New Text.StringBuilder()
                            ' Every line read is appended to the transcript. A closed stream
                            ' (ReadLine returns Nothing) is turned into "QUIT", which ends the
                            ' loop below even if the client never sends QUIT.
                            Dim read As Func(Of String) = Function()
                                                              Dim line As String = reader.ReadLine()
                                                              session.AppendLine(line)
                                                              Return If(line, "QUIT")
                                                          End Function
                            writer.WriteLine(greeting)
                            Dim command As String = read()
                            ' Each command, and the reader for any extra lines it needs, goes to
                            ' the answer callback until the client says QUIT.
                            While Not command.StartsWith("QUIT")
                                answer(command, read, writer)
                                command = read()
                            End While
                            ' The closing reply follows the protocol of the greeting: a greeting
                            ' starting with "+" is POP3 and gets "+OK"; any other greeting is SMTP
                            ' and gets "221 bye".
                            writer.WriteLine(If(greeting.StartsWith("+"), "+OK", "221 bye"))
                            Return session.ToString()
                        End Using
                    Finally
                        ' Stopping in Finally frees the port even when the session throws, so the
                        ' next test can listen on it again.
                        server.Stop()
                    End Try
                End Function)
        End Function

        ''' <summary>
        ''' Runs the e-mail approval job once against a fake POP3 mailbox holding one reply and a
        ''' fake SMTP server. The decision named in the subject must move the item on, be recorded
        ''' in history and messages, remove the mail from the mailbox, and send a reply back to the
        ''' sender.
        ''' </summary>
        <Fact>
        Public Sub ADecisionEmailMovesTheItemOnAndIsAnswered()
            Dim userId As Integer = SignIn()
            Dim address As String = UserInfoManager.CurrentUser.Login & "@example.test"
            Dim proc As WFO.Processo = DesignProcess()
            Dim item As WFO.ItemProcesso = ItemOf(StartItem(userId, proc))
            Dim request As EtapaProcesso = StepOf(proc, "Pedido")
            Dim decision As WFO.Decisao = Services.Processo.Configuration.Decisao.List(request.Id).Single()
            ' the user's answer to an approval e-mail, as its decision link (LorvavexHTMLEditor) writes the subject, in the
            ' approval mailbox (POP3)
            Dim mail As String = String.Join(vbCrLf, "From: " & address, "To: aprovacao@example.test", "Date: " & Now.ToUniversalTime().ToString("r"),
                $"Subject: Aprovar [lorvavex:{item.IdCrypt}|{DrataVia.Library.Encryption.EncNumber(request.Id)}|{DrataVia.Library.Encryption.EncNumber(decision.Id)}]",
                "Content-Type: text/plain; charset=utf-8", "", "De acordo.")
            ' The POP3 side answers just the commands listed. Any other command gets "-ERR", and
            ' mail.Length is given as the single message's size.
            Dim mailbox = MailServer(2110, "+OK POP3",
                Sub(line, read, w)
                    Select Case line.Split(" "c)(0)
                        ' CAPA gets a multi-line answer ending with a line holding only ".", as
                        ' POP3 requires.
                        Case "CAPA" : w.Write("+OK" & vbCrLf & "USER" & vbCrLf & "." & vbCrLf)
                        Case "USER", "PASS", "DELE" : w.WriteLine("+OK")
                        Case "STAT" : w.WriteLine("+OK 1 " & mail.Length)
                        ' RETR returns the whole message followed by the terminating "." line.
                        Case "RETR" : w.Write("+OK" & vbCrLf & mail & vbCrLf & "." & vbCrLf)
                        Case Else : w.WriteLine("-ERR")
                    End Select
                End Sub)
            ' the answer to the user goes through the program's SMTP settings
            Dim reply = MailServer(2525, "220 localhost",
                Sub(line, read, w)
                    ' After DATA, the SMTP side reads and discards the message body until its "."
                    ' line. A closed stream reads as "QUIT", so the loop also stops if the client
                    ' hangs up. It then answers 250, as it does for every other command.
                    If line.StartsWith("DATA") Then
                        w.WriteLine("354 go")
                        While Not {".", "QUIT"}.Contains(read())
                        End While
                    End If
                    w.WriteLine("250 ok")
                End Sub)

            ' the task as the host's timer runs it, outside any request
            HttpContext.Current = Nothing
            ' Execute runs synchronously. The mailbox and reply tasks are then awaited with a
            ' 30-second limit each, so a job that never connects fails the test instead of hanging
            ' it.
            Call New Services.EmailApproval().Execute()

            Assert.True(mailbox.Wait(TimeSpan.FromSeconds(30)))
            ' "DELE 1" in the POP3 transcript shows the job removed the message after handling it.
            Assert.Contains("DELE 1", mailbox.Result)
            Assert.Single(Services.ItemProcesso.EtapaItem.List(item.Id, StepOf(proc, "Aprovação").Id, True))
            ' The history entry names the step and the decision as "Pedido.Aprovar" and marks it
            ' as taken by e-mail.
            Assert.Contains(Services.ItemWorkflow.Historico.List(item.Item.Id), Function(h) h.Descricao.StartsWith("Decisão 'Pedido.Aprovar' tomada por e-mail"))
            Assert.Contains(Services.Listagens.Mensagens.List(userId, item.Id), Function(m) m.Message = "De acordo.")
            Assert.True(reply.Wait(TimeSpan.FromSeconds(30)))
            ' The reply keeps the original subject, with its encrypted ids, behind "Re: ", and
            ' goes to the sender's address.
            Assert.Contains("Subject: Re: Aprovar [lorvavex:", reply.Result)
            Assert.Contains("To: " & address, reply.Result)
        End Sub

        ''' <summary>
        ''' Checks the work area's step tooltip for the started item and the JSON feed of a
        ''' control-panel marker on its process.
        ''' </summary>
        <Fact>
        Public Sub WorkAreaTooltipAndMarkerFeedShowTheStartedItem()
            Dim userId As Integer = SignIn()
            Dim proc As WFO.Processo = DesignProcess()
            Dim item As WFO.ItemProcesso = ItemOf(StartItem(userId, proc))
            Dim request As EtapaProcesso = StepOf(proc, "Pedido")
            Dim stepItem As WFO.EtapaItem = Services.ItemProcesso.EtapaItem.List(item.Id, request.Id, True).Single()

            ' The tooltip takes its target as "stepId|stepItemId" under the key "Value". A valid
            ' pair yields the users markup asserted next.
            Dim tooltip As String = New WorkArea().GetToolTipData(New Dictionary(Of String, Object) From {{"Value", request.Id & "|" & stepItem.Id}})
            Assert.StartsWith("<aside class=""users-enumeration"">", tooltip)
            ' A value that is not such a pair yields an answer containing "error" instead of an
            ' exception.
            Assert.Contains("error", New WorkArea().GetToolTipData(New Dictionary(Of String, Object) From {{"Value", "x"}}))

            ' a marker of the control panel on the process, read through its JSON feed with its key
            Dim contentId As Integer = New Random().Next(100000, 900000)
            Services.Listagens.Markers.SaveInfo(New WFO.MarkerList.Configuracao With {.ContentId = contentId, .Key = "chave", .Processos = New List(Of Integer) From {proc.Id},
                                                                                 .Filtros = New List(Of WFO.MarkerList.FiltroListagem), .Campos = New List(Of WFO.MarkerList.CampoListagem), .SortField = ""})
            ' A wrong key gets a JSON object with an Error member, not the data.
            Assert.Contains("""Error"":""Invalid access key""", MarkerFeed(contentId, "outra"))
            Dim feed As String = MarkerFeed(contentId, "chave")
            ' The right key gets a JSON array of rows, and that array must hold no Error member.
            Assert.StartsWith("[", feed)
            Assert.DoesNotContain("""Error""", feed)
        End Sub

        ''' <summary>The marker feed as the site serves it (WFMarkerHandler.aspx) to the signed-in user.</summary>
        Private Shared Function MarkerFeed(contentId As Integer, key As String) As String
            ' The feed is fetched as a page of the site under the signed-in login. It is not
            ' called directly.
            Dim feed As New Browser(UserInfoManager.CurrentUser.Login)
            ' The content id goes encrypted and URL-encoded. The key goes as it is.
            Return feed.Open("WFContent/Modules/WFWorkflow/WFMarkerHandler.aspx", "ContentId=" & HttpUtility.UrlEncode(DrataVia.Library.Encryption.EncNumber(contentId)) & "&Key=" & key).Html
        End Function

        ''' <summary>Day number of a date as the calendar's day links post it back (days since 2000-01-01).</summary>
        Private Shared Function CalendarDay(day As Date) As String
            ' For example, 2000-01-31 gives "30". The cast to Integer rounds the fractional days
            ' that a time of day would add.
            Return CInt((day - New Date(2000, 1, 1)).TotalDays).ToString()
        End Function

        ''' <summary>
        ''' Saves a holiday through the holidays page for a new location, then checks that CalcDate
        ''' skips that day for the location and counts it normally for a different location id.
        ''' </summary>
        <Fact>
        Public Sub AHolidaySavedOnTheCalendarIsSkippedByCalcDate()
            Dim userId As Integer = SignIn()
            Dim item As WFO.ItemProcesso = ItemOf(StartItem(userId, DesignProcess()))
            ' The grant is disposed at the end of the Using block, so the administration feature
            ' is on only for this test's pages.
            Using Licence.Grant(Features.Administration)
                ' a location added on the site's own page by its administrator (the site lists the locations it keeps in its cache)
                Dim page As Browser = Portal.AdminScreensTests.NewAdmin()
                Dim name As String = Portal.AdminScreensTests.NewLocation(page)
                DrataVia.Library.CacheManagement.ClearAllCache()
                Dim location As Integer = DrataVia.AccessManagement.LocationManager.ListLocations().Single(Function(l) l.Name = name).Id
                ' the first Monday of next month
                Dim holiday As Date = New Date(Today.Year, Today.Month, 1).AddMonths(1)
                While holiday.DayOfWeek <> DayOfWeek.Monday
                    holiday = holiday.AddDays(1)
                End While

                ' the holidays page: the location chosen, the calendar turned to next month, the day picked, a holiday of
                ' that year added and saved
                page.Open("WFAdmin/WFWorkflow/Feriados.aspx")
                ' Each postback follows the page's own order: the location must be chosen before
                ' the calendar and the form refer to it.
                page.Set("lstlocal", location.ToString()).PostBack("lstlocal")
                ' A "V" followed by a day number is the calendar's month-navigation postback, here
                ' turning to the holiday's month.
                page.PostBack("calFeriados$cal", "V" & CalendarDay(New Date(holiday.Year, holiday.Month, 1)))
                ' The plain day number selects the holiday itself.
                page.PostBack("calFeriados$cal", CalendarDay(holiday))
                page.Click("btnCadastrarFeriado")
                page.Set("txtDescricao", "Carnaval").Set("rdbTipoFeriado", "F").Click("btnSalvar")

                DrataVia.Library.CacheManagement.ClearAllCache()
                ' ListHolidays is asked for that exact day, month and year and must return the
                ' saved "Carnaval" for that year.
                Assert.Contains(Services.Configuration.WorkDays.ListHolidays(location, CShort(holiday.Day), CShort(holiday.Month), CShort(holiday.Year)), Function(f) f.Nome = "Carnaval" AndAlso f.Ano = holiday.Year)
                Assert.Contains("Carnaval", page.Text)
                ' three working days (one asked for, two of maintenance) from the Friday before: Monday is the holiday
                Dim friday As Date = holiday.AddDays(-3).AddHours(10)
                ' Three working days are counted from that Friday. With Monday a holiday they are
                ' Tuesday, Wednesday and Thursday, so the answer is Friday plus 6 days, at the
                ' same time of day.
                Assert.Equal(friday.AddDays(6), New CalcDate().SumDateLoc(item.Id, friday, "Analise#1", location))
                ' For a different location id the holiday does not count, so Monday to Wednesday
                ' give Friday plus 5 days.
                Assert.Equal(friday.AddDays(5), New CalcDate().SumDateLoc(item.Id, friday, "Analise#1", location + 100000))
            End Using
        End Sub

        ''' <summary>
        ''' Saves an SLA level and a priority through their admin edit pages, then reads them back
        ''' from the services with the cache cleared before each read.
        ''' </summary>
        <Fact>
        Public Sub SlaLevelsAndPrioritiesAreSavedByTheirEditPages()
            Using Licence.Grant(Features.Administration)
                Dim level As String = "Urgente " & Guid.NewGuid().ToString("N").Substring(0, 6)
                Dim page As Browser = Portal.AdminScreensTests.NewAdmin()
                page.Open("WFAdmin/WFWorkflow/EtapaSlaEdit.aspx")
                ' The colour goes in lower case, and the stored value is expected in upper case
                ' ("#CC0000").
                page.Set("txtNome", level).Set("txtOrdem", "9").Set("cpkCor", "#cc0000").Click("btnok")
                ' what the site saved, read afresh (this domain keeps its own cache, as another server of the site would)
                DrataVia.Library.CacheManagement.ClearAllCache()
                Dim saved = Services.Processo.Configuration.SLA.List().Single(Function(s) s.Nome = level)
                Assert.Equal(9, saved.Ordem)
                Assert.Equal("#CC0000", saved.Cor)
                ' "CloseAndRebind();" in the answer is the script that closes the edit dialog
                ' after a successful save.
                Assert.Contains("CloseAndRebind();", page.Html)
                ' the list of levels shows it
                page.Open("WFAdmin/WFWorkflow/EtapaSla.aspx")
                Assert.Contains(level, page.Text)

                Dim priority As String = "Alta " & Guid.NewGuid().ToString("N").Substring(0, 6)
                page.Open("WFAdmin/WFWorkflow/PrioridadeEdit.aspx")
                ' A value that is not a number must leave no priority stored under this name.
                page.Set("txtNome", priority).Set("txtValor", "muito").Click("btnok")
                DrataVia.Library.CacheManagement.ClearAllCache()
                Assert.DoesNotContain(Services.Configuration.Prioridade.List(), Function(p) p.Titulo = priority)
                ' The same form is resubmitted with only the value corrected. The name typed
                ' before is still in place.
                page.Set("txtValor", "3").Click("btnok")
                DrataVia.Library.CacheManagement.ClearAllCache()
                ' Single also proves the failed first submission left no duplicate behind.
                Assert.Equal(3, Services.Configuration.Prioridade.List().Single(Function(p) p.Titulo = priority).Valor)
            End Using
        End Sub


        ''' <summary>
        ''' An item started on a new process that holds an activity of the given step module; returns the item's
        ''' parameters for that activity, as the engine hands them to the module.
        ''' </summary>
        Private Shared Function ActivityOnItem(moduleGuid As String, title As String) As Execucao.ExecParametros
            ' Each call signs in its own user and designs its own process, so activity titles only
            ' need to be unique within that process.
            Dim userId As Integer = SignIn()
            Dim proc As WFO.Processo = DesignProcess()
            Dim activity As Node = NewNode(moduleGuid, title)
            activity.ProcessId = proc.Id
            ' The activity node is stored directly on the process without links. That is enough
            ' for the engine parameters built below.
            Services.Processo.Configuration.Node.Create(activity)
            Dim item As WFO.ItemProcesso = ItemOf(StartItem(userId, proc))
            Dim request As EtapaProcesso = StepOf(proc, "Pedido")
            ' The parameters are assembled the way the engine would: the item, its one step entry
            ' on "Pedido", the process, the step, and the id of the activity found by its title.
            Dim info As New Execucao.ItemParametro(item, Services.ItemProcesso.EtapaItem.List(item.Id, request.Id, True).Single(), Services.Processo.GetInfo(proc.Id), request) With {
                .AtividadeId = Services.Processo.Configuration.Atividade.List(proc.Id).Single(Function(a) a.Nome = title).Id}
            ' The component is an activity identified by info.AtividadeId. UserId is the user who
            ' started the item, and several module tests expect exactly that user.
            Return New Execucao.ExecParametros(info, Constantes.ComponenteProcesso.Atividade, info.AtividadeId, False) With {.UserId = userId}
        End Function

        Private Shared Function Attachment(run As Execucao.ExecParametros, aliasName As String) As IWAnexo
            ' Looks the attachment up by workflow item id and alias. Module tests read a step's
            ' output through the alias set in its configuration.
            Return Services.ItemWorkflow.Anexo.GetItemAttachment(run.ItemInfo.ItemProcesso.Item.Id, aliasName, True)
        End Function

        ''' <summary>
        ''' When an activity has both an attachment without alias and an older one under an alias,
        ''' looking the activity up by its id returns the one without alias.
        ''' </summary>
        <Fact>
        Public Sub AnActivitysAttachmentWithoutAliasIsTheOneFoundByTheActivity()
            Dim run = ActivityOnItem("9B13B80D-2A64-4266-B023-9A9C48E88C54", "Parecer")
            Dim item As WFO.ItemProcesso = run.ItemInfo.ItemProcesso
            ' Adds an attachment tied to the run's step and activity, with the given alias and
            ' date, and returns its new id.
            Dim attach = Function(aliasName As String, added As Date)
                             Dim a As New WFO.AnexoItem With {.AliasAtiv = aliasName, .Ativo = True, .Content = "", .Descricao = "Parecer", .Inclusao = added,
                                 .Item = item.Item, .SubProcessId = 0, .Modulo = "", .Nome = "parecer", .NomeArquivo = "parecer.txt", .ProcessoId = item.ProcessoId,
                                 .TipoAnexo = Constantes.TipoAnexo.Arquivo, .UserId = run.UserId, .EtapaId = run.ItemInfo.Etapa.Id, .AtividadeId = run.ItemInfo.AtividadeId}
                             Assert.True(Services.ItemWorkflow.Anexo.Create(a) > 0)
                             Return a.Id
                         End Function
            ' the activity's own attachment, and an earlier one of the same activity kept under an alias
            Dim own As Integer = attach("", Now)
            Call attach("nota", Now.AddMinutes(-5))

            ' The activity id is passed as text in place of an alias.
            Dim found = Services.ItemWorkflow.Anexo.GetInfo(item.Id, run.ItemInfo.AtividadeId.ToString(), False)
            Assert.Equal(own, found.Id)
        End Sub

        <Fact>
        Public Sub ProcedureStepAttachesWhatTheDatabaseProcedureReturns()
            Dim run = ActivityOnItem("9B13B80D-2A64-4266-B023-9A9C48E88C54", "Resumo")
            ' The parameter value is a %%...%% field token, so at run time it takes the item's id.
            ' ParamTestValue is used only when the parameter set is tried out.
            Dim parameters = DrataVia.WFWorkflow.Modules.Domain.Procedure.GetParameters({New DrataVia.WFWorkflow.Modules.Objects.ProcedureConfig With {
                .ParamName = "@ITEMIDþintþ", .ParamValue = "%%WFLParams.ItemProcesso.Item.Id%%", .ParamTestValue = "1"}})
            ' ExportXML makes the procedure's result be kept as an XML attachment under the alias
            ' "resumo".
            DrataVia.WFWorkflow.Modules.Domain.Procedure.Create(New DrataVia.WFWorkflow.Modules.Objects.Procedure With {.AtividadeId = run.ItemInfo.AtividadeId,
                .ConnectionAlias = "WFWorkflow", .NomeProcedure = "wfj_ItemResumo", .ExportXML = True, .Parametros = parameters, .AliasAnexo = "resumo", .ListaAcesso = ""})

            Assert.Equal(Constantes.RetornoAtividade.ConcluidoSucesso, New DrataVia.WFWorkflow.Modules.UI.Procedure1().ExecMethod(run))

            ' The attachment's root holds one ITEM element for the returned row, with a child
            ' element per column.
            Dim row = XDocument.Parse(Attachment(run, "resumo").Content).Root.Element("ITEM")
            Assert.Equal(run.ItemInfo.ItemProcesso.Item.Id.ToString(), row.Element("ItemId").Value)
            Assert.Equal(run.ItemInfo.ItemProcesso.Item.Nome, row.Element("Nome").Value)
        End Sub

        ''' <summary>A small HTTP service on 127.0.0.1 that answers every request with the given body.</summary>
        Private Shared Function Serve(contentType As String, body As String) As Net.HttpListener
            ' Binding to port 0 lets the system pick a free port. The probe is stopped at once,
            ' and the HTTP listener takes that port next.
            Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
            probe.Start()
            Dim port As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
            probe.Stop()
            Dim listener As New Net.HttpListener()
            listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
            listener.Start()
            ' Every request gets the same body with the given content type, whatever its path or
            ' method.
            Threading.Tasks.Task.Run(
                Sub()
                    ' GetContext throws once the caller stops the listener, and the catch then
                    ' ends the loop, so stopping the listener also ends this task.
                    While listener.IsListening
                        Try
                            Dim ctx = listener.GetContext()
                            Dim bytes = Text.Encoding.UTF8.GetBytes(body)
                            ctx.Response.ContentType = contentType
                            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
                            ctx.Response.Close()
                        Catch ex As Exception
                            Exit While
                        End Try
                    End While
                End Sub)
            ' The caller owns the listener and must stop it. The tests do this in Finally so a
            ' failing step does not leave it open.
            Return listener
        End Function

        <Fact>
        Public Sub RestApiStepCallsTheServiceAndAttachesItsAnswer()
            ' The endpoint is the server's prefix plus "situacao". The step must return Ok and
            ' keep the JSON answer as the "consulta" attachment.
            Dim run = ActivityOnItem("A89369F6-55F7-4854-B216-79F394BAB6EE", "Consulta")
            Dim service = Serve("application/json", "{""situacao"":""aprovado""}")
            Try
                Dim config As New DrataVia.WFWorkflow.Modules.Objects.ServiceModules.RESTServiceConfig With {.ActivityId = run.ItemInfo.AtividadeId, .AttachmentAlias = "consulta"}
                config.RESTCfg.Title = "Consulta"
                config.RESTCfg.Method = "GET"
                config.RESTCfg.Content = ""
                config.RESTCfg.AcceptedReturnFormat = "application/json"
                config.RESTCfg.Endpoint = service.Prefixes.First() & "situacao"
                DrataVia.WFWorkflow.Modules.Domain.ServiceModules.Tools.UpdateRESTConfig(config)

                Assert.Equal(Constantes.RetornoAtividade.Ok, New DrataVia.WFWorkflow.Modules.UI.RestApi().ExecMethod(run))
            Finally
                service.Stop()
            End Try
            ' The attachment is read after the listener has stopped, so it holds what the step
            ' stored during its run.
            Assert.Contains("aprovado", Attachment(run, "consulta").Content)
        End Sub

        <Fact>
        Public Sub WebServiceStepCallsTheSoapServiceAndAttachesItsAnswer()
            ' A SOAP 1.2 service is described by the WSDL below and answered by the fixed
            ' envelope. The step must return FluxoPadrao and keep the answer under the alias
            ' "situacao".
            Dim run = ActivityOnItem("E8588324-A835-408D-A85B-41803920A1E2", "Situacao")
            Dim service = Serve("application/soap+xml; charset=utf-8",
                "<?xml version=""1.0"" encoding=""utf-8""?><soap12:Envelope xmlns:soap12=""http://www.w3.org/2003/05/soap-envelope""><soap12:Body>" &
                "<SituacaoResponse xmlns=""http://tempuri.org/""><SituacaoResult>aprovado</SituacaoResult></SituacaoResponse></soap12:Body></soap12:Envelope>")
            Try
                ' The WSDL's service address and the configured endpoint both use this URL, so the
                ' call reaches the local server.
                Dim url As String = service.Prefixes.First() & "Consulta.asmx"
                ' the service's description, as the step's settings page keeps it
                Dim wsdl = <definitions xmlns="http://schemas.xmlsoap.org/wsdl/" xmlns:soap12="http://schemas.xmlsoap.org/wsdl/soap12/"
                               xmlns:s="http://www.w3.org/2001/XMLSchema" xmlns:tns="http://tempuri.org/" targetNamespace="http://tempuri.org/">
                               <types><s:schema elementFormDefault="qualified" targetNamespace="http://tempuri.org/">
                                   <s:element name="Situacao"><s:complexType><s:sequence><s:element minOccurs="0" maxOccurs="1" name="codigo" type="s:string"/></s:sequence></s:complexType></s:element>
                                   <s:element name="SituacaoResponse"><s:complexType><s:sequence><s:element minOccurs="0" maxOccurs="1" name="SituacaoResult" type="s:string"/></s:sequence></s:complexType></s:element>
                               </s:schema></types>
                               <message name="SituacaoIn"><part name="parameters" element="tns:Situacao"/></message>
                               <message name="SituacaoOut"><part name="parameters" element="tns:SituacaoResponse"/></message>
                               <portType name="ConsultaSoap"><operation name="Situacao"><input message="tns:SituacaoIn"/><output message="tns:SituacaoOut"/></operation></portType>
                               <binding name="ConsultaSoap12" type="tns:ConsultaSoap"><soap12:binding transport="http://schemas.xmlsoap.org/soap/http"/>
                                   <operation name="Situacao"><soap12:operation soapAction="http://tempuri.org/Situacao" style="document"/>
                                       <input><soap12:body use="literal"/></input><output><soap12:body use="literal"/></output></operation></binding>
                               <service name="Consulta"><port name="ConsultaSoap12" binding="tns:ConsultaSoap12"><soap12:address location=<%= url %>/></port></service>
                           </definitions>
                Dim config As New DrataVia.WFWorkflow.Modules.Objects.ServiceModules.SOAPServiceConfig With {.ActivityId = run.ItemInfo.AtividadeId, .AttAlias = "situacao", .ExportXml = True}
                config.SOAPCfg.Endpoint = url
                config.SOAPCfg.MethodName = "Situacao"
                config.SOAPCfg.ReturnAsXML = True
                config.SOAPCfg.WSDLContent = wsdl.ToString()
                ' The "codigo" parameter takes the item's id from the field token when the step
                ' runs.
                config.SOAPCfg.Parameters = {New DrataVia.Library.Services.ServiceParameter With {.ParameterName = "codigo", .ParameterValue = "%%WFLParams.ItemProcesso.Item.Id%%", .TestValue = "1"}}
                DrataVia.WFWorkflow.Modules.Domain.ServiceModules.Tools.SaveSOAPConfig(Services.Processo.Configuration.Atividade.GetInfo(run.ItemInfo.AtividadeId), config)

                Assert.Equal(Constantes.RetornoAtividade.FluxoPadrao, New DrataVia.WFWorkflow.Modules.UI.WebService().ExecMethod(run))
            Finally
                service.Stop()
            End Try
            Assert.Contains("aprovado", Attachment(run, "situacao").Content)
        End Sub

        <Fact>
        Public Sub WebServiceStepAttachesAnAnswerThatIsAListOfNumbers()
            ' Same server setup as above, but the method's answer is an array of ints, and
            ' ReturnAsXML is False.
            Dim run = ActivityOnItem("E8588324-A835-408D-A85B-41803920A1E2", "Codigos")
            Dim service = Serve("application/soap+xml; charset=utf-8",
                "<?xml version=""1.0"" encoding=""utf-8""?><soap12:Envelope xmlns:soap12=""http://www.w3.org/2003/05/soap-envelope""><soap12:Body>" &
                "<CodigosResponse xmlns=""http://tempuri.org/""><CodigosResult><int>7</int><int>9</int></CodigosResult></CodigosResponse></soap12:Body></soap12:Envelope>")
            Try
                Dim url As String = service.Prefixes.First() & "Consulta.asmx"
                ' a method whose answer is an array of numbers (Integer() in the service's proxy)
                Dim wsdl = <definitions xmlns="http://schemas.xmlsoap.org/wsdl/" xmlns:soap12="http://schemas.xmlsoap.org/wsdl/soap12/"
                               xmlns:s="http://www.w3.org/2001/XMLSchema" xmlns:tns="http://tempuri.org/" targetNamespace="http://tempuri.org/">
                               <types><s:schema elementFormDefault="qualified" targetNamespace="http://tempuri.org/">
                                   <s:element name="Codigos"><s:complexType><s:sequence><s:element minOccurs="0" maxOccurs="1" name="codigo" type="s:string"/></s:sequence></s:complexType></s:element>
                                   <s:element name="CodigosResponse"><s:complexType><s:sequence><s:element minOccurs="0" maxOccurs="1" name="CodigosResult" type="tns:ArrayOfInt"/></s:sequence></s:complexType></s:element>
                                   <s:complexType name="ArrayOfInt"><s:sequence><s:element minOccurs="0" maxOccurs="unbounded" name="int" type="s:int"/></s:sequence></s:complexType>
                               </s:schema></types>
                               <message name="CodigosIn"><part name="parameters" element="tns:Codigos"/></message>
                               <message name="CodigosOut"><part name="parameters" element="tns:CodigosResponse"/></message>
                               <portType name="ConsultaSoap"><operation name="Codigos"><input message="tns:CodigosIn"/><output message="tns:CodigosOut"/></operation></portType>
                               <binding name="ConsultaSoap12" type="tns:ConsultaSoap"><soap12:binding transport="http://schemas.xmlsoap.org/soap/http"/>
                                   <operation name="Codigos"><soap12:operation soapAction="http://tempuri.org/Codigos" style="document"/>
                                       <input><soap12:body use="literal"/></input><output><soap12:body use="literal"/></output></operation></binding>
                               <service name="Consulta"><port name="ConsultaSoap12" binding="tns:ConsultaSoap12"><soap12:address location=<%= url %>/></port></service>
                           </definitions>
                ' as the step's settings page saves it: the answer kept as it comes, not as XML
                Dim config As New DrataVia.WFWorkflow.Modules.Objects.ServiceModules.SOAPServiceConfig With {.ActivityId = run.ItemInfo.AtividadeId, .AttAlias = "codigos", .ExportXml = True}
                config.SOAPCfg.Endpoint = url
                config.SOAPCfg.MethodName = "Codigos"
                config.SOAPCfg.ReturnAsXML = False
                config.SOAPCfg.WSDLContent = wsdl.ToString()
                config.SOAPCfg.Parameters = {New DrataVia.Library.Services.ServiceParameter With {.ParameterName = "codigo", .ParameterValue = "%%WFLParams.ItemProcesso.Item.Id%%", .TestValue = "1"}}
                DrataVia.WFWorkflow.Modules.Domain.ServiceModules.Tools.SaveSOAPConfig(Services.Processo.Configuration.Atividade.GetInfo(run.ItemInfo.AtividadeId), config)

                Assert.Equal(Constantes.RetornoAtividade.FluxoPadrao, New DrataVia.WFWorkflow.Modules.UI.WebService().ExecMethod(run))
            Finally
                service.Stop()
            End Try
            Dim content As String = Attachment(run, "codigos").Content
            ' Each number of the array becomes its own ITEM element in the stored content, even
            ' though the answer was not kept as XML.
            Assert.Contains("<ITEM>7</ITEM>", content)
            Assert.Contains("<ITEM>9</ITEM>", content)
        End Sub

        <Fact>
        Public Sub WebServiceStepPreparedForADeadlineKeepsAValueWithAPipe()
            ' Checks that a parameter value containing " | " survives the PrepareExec to
            ' LoadExecParams round trip, and that an older prepared string is still read.
            Dim run = ActivityOnItem("E8588324-A835-408D-A85B-41803920A1E2", "Situacao")
            Dim config As New DrataVia.WFWorkflow.Modules.Objects.ServiceModules.SOAPServiceConfig With {.ActivityId = run.ItemInfo.AtividadeId, .AttAlias = "situacao"}
            config.SOAPCfg.MethodName = "Situacao"
            ' The value itself contains a pipe, the same character the prepared strings use as a
            ' separator.
            config.SOAPCfg.Parameters = {New DrataVia.Library.Services.ServiceParameter With {.ParameterName = "codigo", .ParameterValue = "Entrega | urgente"}}
            DrataVia.WFWorkflow.Modules.Domain.ServiceModules.Tools.SaveSOAPConfig(Services.Processo.Configuration.Atividade.GetInfo(run.ItemInfo.AtividadeId), config)
            Dim step1 As New DrataVia.WFWorkflow.Modules.UI.WebService()

            ' the values a deadline keeps (PrepareExec) are read back when it runs (LoadExecParams)
            Dim prepared As String = step1.PrepareExec(run.ItemInfo)
            ' LoadExecParams is a non-public instance method, so it is reached through reflection.
            ' GetMethod returns Nothing if it is renamed, and the Invoke below then throws.
            Dim load = GetType(DrataVia.WFWorkflow.Modules.UI.WebService).GetMethod("LoadExecParams", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            ' It is given the saved configuration and the prepared string, and returns the
            ' configuration the run would use.
            Dim execConfig = CType(load.Invoke(step1, {DrataVia.WFWorkflow.Modules.Domain.ServiceModules.Tools.GetSOAPConfig(Services.Processo.Configuration.Atividade.GetInfo(run.ItemInfo.AtividadeId)), prepared}),
                                   DrataVia.WFWorkflow.Modules.Objects.ServiceModules.SOAPServiceConfig)

            Assert.Equal("Entrega | urgente", execConfig.SOAPCfg.Parameters.Single().ParameterValue)
            ' a deadline kept before values were written in Base64 is read as it was written
            execConfig = CType(load.Invoke(step1, {DrataVia.WFWorkflow.Modules.Domain.ServiceModules.Tools.GetSOAPConfig(Services.Processo.Configuration.Atividade.GetInfo(run.ItemInfo.AtividadeId)), "SOAP|codigoþEntrega|"}),
                               DrataVia.WFWorkflow.Modules.Objects.ServiceModules.SOAPServiceConfig)
            ' The older prepared string gives exactly "Entrega".
            Assert.Equal("Entrega", execConfig.SOAPCfg.Parameters.Single().ParameterValue)
        End Sub

        <Fact>
        Public Sub TextoStepPostsItsTextWithTheItemsFields()
            ' The text's field token must be replaced by the item's name in the prepared text, and
            ' running the step must return Finalizar.
            Dim run = ActivityOnItem("368BE043-E052-4e8e-A6A8-1B242960EEC8", "Aviso")
            DrataVia.WFWorkflow.Modules.Domain.Texto.Create(New DrataVia.WFWorkflow.Modules.Objects.Texto With {
                .AtividadeId = run.ItemInfo.AtividadeId, .Texto = "Pedido %%WFLParams.ItemProcesso.Item.Nome%% recebido"})
            Dim step1 As New DrataVia.WFWorkflow.Modules.UI.Texto1()

            Assert.Contains("Pedido " & run.ItemInfo.ItemProcesso.Item.Nome & " recebido", step1.PrepareExec(run.ItemInfo))
            Assert.Equal(Constantes.RetornoAtividade.Finalizar, step1.ExecMethod(run))
        End Sub

        <Fact>
        Public Sub TextoStepSavesItsFeedMessageWithItsTitle()
            ' Running the text step saves a message on the process whose subject is the glossary's
            ' "exec" text, ": ", then the item name.
            Dim run = ActivityOnItem("368BE043-E052-4e8e-A6A8-1B242960EEC8", "Aviso")
            DrataVia.WFWorkflow.Modules.Domain.Texto.Create(New DrataVia.WFWorkflow.Modules.Objects.Texto With {
                .AtividadeId = run.ItemInfo.AtividadeId, .Texto = "Pedido recebido"})

            Assert.Equal(Constantes.RetornoAtividade.Finalizar, New DrataVia.WFWorkflow.Modules.UI.Texto1().ExecMethod(run))

            ' Message rows of this process are listed straight through the data mapper, filtered
            ' on ProcessId. The second argument, 0, is passed as the mapper expects it.
            Dim filter = DrataVia.DataMapper.Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("ProcessId", 0, run.ItemInfo.ItemProcesso.ProcessoId))
            ' Assert.Single with a predicate requires exactly one matching message and returns it.
            Dim saved = Assert.Single(DrataVia.DataMapper.DBContext.ListItems(Of WFO.Mensagens)(Nothing, filter), Function(m) m.Message.Contains("Pedido recebido"))
            Assert.Equal($"{DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("exec")}: {run.ItemInfo.ItemProcesso.Item.Nome}", saved.Subject)
        End Sub

        <Fact>
        Public Sub RuleStepFollowsTheExitWhoseConditionHolds()
            ' Two exits are created with conditions comparing numbers. "{2} > {5}" is false and
            ' "{7} > {5}" is true, so the rule step must choose only the second exit.
            Dim run = ActivityOnItem("C4698902-BFFE-45d2-8E0C-F18DC716F2DB", "Valor")
            Dim activity = Services.Processo.Configuration.Atividade.GetInfo(run.ItemInfo.AtividadeId)
            Dim exits As New List(Of Integer)
            For Each condition In {"{2} > {5}", "{7} > {5}"}
                ' Valor is the digit inside the first braces: "2" for the first exit and "7" for
                ' the second.
                Dim saida As New WFO.AtividadeSaida With {.Atividade = activity, .Titulo = condition, .Valor = condition.Substring(1, 1)}
                exits.Add(Services.Processo.Configuration.Atividade.CreateSaida(saida))
                ' Each rule is tied to the exit just created through exits.Last(), so a rule and
                ' its exit stay paired in order.
                DrataVia.WFWorkflow.Modules.Domain.Regra.Create(New DrataVia.WFWorkflow.Modules.Objects.Regra With {.AtividadeSaidaId = exits.Last(), .AtividadeId = activity.Id, .Condicao = condition})
            Next

            Assert.Equal(Constantes.RetornoAtividade.SUCESSO, New DrataVia.WFWorkflow.Modules.UI.Regra1().ExecMethod(run))
            ' run.Saidas must hold exactly the id of the second exit.
            Assert.Equal({exits(1)}, run.Saidas)
        End Sub

        <Fact>
        Public Sub FinalizaItemStepClosesTheItem()
            Dim run = ActivityOnItem("D7841B5B-FDFE-40B8-9A4B-2B01935236C6", "Encerrar")

            Assert.Equal(Constantes.RetornoAtividade.OK, New FinalizaItem1().ExecMethod(run))

            Assert.True(Services.ItemProcesso.GetInfo(run.ItemInfo.ItemProcesso.Id).Finalizado)
        End Sub

        ''' <summary>
        ''' Settings come as name/value pairs: (name0, value0, name1, value1, ...). An odd count
        ''' makes settings(i + 1) run past the end of the array on the last name. The activity is
        ''' updated once, after all pairs are written.
        ''' </summary>
        Private Shared Sub Configure(run As Execucao.ExecParametros, ParamArray settings As String())
            Dim activity = Services.Processo.Configuration.Atividade.GetInfo(run.ItemInfo.AtividadeId)
            For i As Integer = 0 To settings.Length - 1 Step 2
                activity.GravaConfiguracao(settings(i), settings(i + 1))
            Next
            Services.Processo.Configuration.Atividade.Update(activity)
        End Sub

        <Fact>
        Public Sub AtribuiUsuarioStepAssignsTheStepToTheConfiguredUser()
            Dim run = ActivityOnItem("ACFDE8CE-9386-4C0D-A6B5-E6E8FA7EC3C7", "Atribuir")
            ' "seluser" holds the plain id of the user to assign.
            Configure(run, "seluser", run.UserId.ToString())

            Assert.Equal(Constantes.RetornoAtividade.Continua, New AtribuiUsuario1().ExecMethod(run))

            ' UsuVinculado on the step entry is where the assignment shows.
            Assert.Equal(run.UserId, Services.ItemProcesso.EtapaItem.GetInfo(run.ItemInfo.EtapaItem.Id).UsuVinculado)
        End Sub

        <Fact>
        Public Sub AtribuiUsuarioStepAssignsTheStepToTheUserOfTheConfiguredField()
            Dim run = ActivityOnItem("ACFDE8CE-9386-4C0D-A6B5-E6E8FA7EC3C7", "Atribuir")
            ' a field of the item, as the module's editor saves one chosen in its field list: the item's owner
            Configure(run, "seluser", "%%WFLParams.ItemProcesso.Item.UsuOwner%%")

            Assert.Equal(Constantes.RetornoAtividade.Continua, New AtribuiUsuario1().ExecMethod(run))

            ' The item's owner is the user who started it in ActivityOnItem, so the assigned user
            ' must equal run.UserId.
            Assert.Equal(run.UserId, Services.ItemProcesso.EtapaItem.GetInfo(run.ItemInfo.EtapaItem.Id).UsuVinculado)
        End Sub

        <Fact>
        Public Sub DesviaStepMovesTheItemToTheConfiguredStep()
            Dim run = ActivityOnItem("B190949D-2519-4A59-BE72-3DD0F1033810", "Desviar")
            Dim approval As EtapaProcesso = StepOf(run.ItemInfo.Processo, "Aprovação")
            Configure(run, "etapaid", approval.Id.ToString())
            ' This module takes the step through PrepareExec and then ExecMethod with the prepared
            ' string, not the ExecParametros overload.
            Dim module1 As New Desvia()

            Dim prepared As String = module1.PrepareExec(run.ItemInfo)
            module1.ExecMethod(run.ItemInfo.AtividadeId, run.ItemInfo.EtapaItem.Id, run.ItemInfo.ItemProcesso.Id, run.UserId, prepared)

            ' The prepared string is the configured target step's id, as text.
            Assert.Equal(approval.Id.ToString(), prepared)
            ' Exactly one entry of the item on "Aprovação" shows the move happened.
            Assert.Single(Services.ItemProcesso.EtapaItem.List(run.ItemInfo.ItemProcesso.Id, approval.Id, True))
        End Sub

        <Fact>
        Public Sub ItemSLAStepSetsADeadlineOnTheStep()
            Dim run = ActivityOnItem("C4BBBE8E-E24A-473E-8B7B-692FDF939F6C", "Prazo")
            Dim sla As Integer = Services.Processo.Configuration.SLA.List().First().Id
            ' The keys are built from the SLA level's id. For example, with id 4 they are "SLA_4"
            ' = "2" and "SLA_4_TYPE" = the numeric value of DiasCorridos. "etapaid" names the
            ' item's current step.
            Configure(run, "etapaid", run.ItemInfo.EtapaItem.EtapaId.ToString(), "tipoSLA", "ETAPA",
                      "SLA_" & sla, "2", "SLA_" & sla & "_TYPE", CShort(Constantes.TipoPrazo.DiasCorridos).ToString())

            Assert.Equal(Constantes.RetornoAtividade.Sucesso, New ItemSLA1().ExecMethod(run))

            ' ListSLAs for the item and step must include an action whose Parametro is that SLA
            ' level's id.
            Assert.Contains(DrataVia.WFWorkflow.Domain.AcaoItem.ListSLAs(run.ItemInfo.ItemProcesso.Id, run.ItemInfo.EtapaItem.EtapaId), Function(a) a.Parametro = sla.ToString())
        End Sub

        <Fact>
        Public Sub ItemInfoStepSetsTheFourthParameterOfItsOlderPositionalSetting()
            Dim run = ActivityOnItem("C54FD91E-6D86-488E-B448-F2BEED66537D", "Dados")
            ' a setting in the older positional form, "name|status|colour|?|param1|...|param4", as a due stored it
            Call New ItemInfo1().ExecMethod(run.ItemInfo.AtividadeId, run.ItemInfo.EtapaItem.Id, run.ItemInfo.ItemProcesso.Id, run.UserId, "Pedido|Aberto|#ffffff||um|dois|tres|quatro")

            ' The workflow item is read back by its own id. Nothing is passed as the second
            ' argument.
            Dim item = Services.ItemWorkflow.GetInfo(run.ItemInfo.ItemProcesso.Item.Id, Nothing)
            Assert.Equal("tres", item.Param3)
            Assert.Equal("quatro", item.Param4)
        End Sub

    End Class

End Namespace
