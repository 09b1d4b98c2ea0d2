' Runs as a periodic task that reads decision emails from a POP3 mailbox and applies them to
' workflow items. ProcessAll parses the POP3 connection setting and opens and authenticates one
' DecisionPopClient in the shared client field. It then calls the base ProcessAll, and disposes
' the client in Finally, so each run uses a fresh session. ProcessItem reads the oldest message
' and decodes process, step and decision ids from a tag at the end of its subject. It checks the
' sender against the step's linked user, executes the decision through Manager, records history
' and replies by SMTP, and deletes each message it could read, whatever the outcome.
Imports System.Net.Mail
Imports System.Threading
Imports OpenPop
Imports OpenPop.Pop3
Imports OpenPop.Mime
Imports DrataVia.Library
Imports DrataVia.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Services.Listagens
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.IO
Imports DrataVia.AccessManagement.AdvancedManagement
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web

Public Class EmailApproval
    Inherits LorvavexPeriodicTaskBase

    ''' <summary>
    ''' Set only inside ProcessAll and cleared in its Finally; ProcessItem uses it without a null
    ''' check, so it must run inside that window.
    ''' </summary>
    Private client As DecisionPopClient

#Region "Properties"

    Protected Overrides ReadOnly Property TaskName As String
        Get
            Return "Email Approval"
        End Get
    End Property

    Public Overrides ReadOnly Property TaskOrder As Integer
        Get
            Return 70
        End Get
    End Property

    Private _ExecDelay As TimeSpan?

    Protected Overrides Property ExecDelay As TimeSpan?
        Get
            ' Read from configuration once and cached; when configuration yields no value the
            ' delay falls back to 15 minutes.
            If Not _ExecDelay.HasValue OrElse Not _ExecDelay.HasValue Then
                _ExecDelay = Tools.GetTimespanFromConfig("Lorvavex.EmailApproval.TimeSpan")
                If Not _ExecDelay.HasValue Then _ExecDelay = New TimeSpan(0, 15, 0)
            End If
            Return _ExecDelay
        End Get
        Set(value As TimeSpan?)
            _ExecDelay = value
        End Set
    End Property

    Private _IsDisabled As Boolean?

    Protected Overrides Property IsDisabled As Boolean
        Get
            ' Cached inverse of the enabling setting: the task stays disabled unless the setting
            ' is True, since the default passed is False.
            If Not _IsDisabled.HasValue Then _IsDisabled = Not Settings.GetSetting(Of Boolean)("Lorvavex.EmailApproval", False)
            Return _IsDisabled.Value
        End Get
        Set(value As Boolean)
            _IsDisabled = value
        End Set
    End Property

    Private ReadOnly Property PopConfiguration As String
        Get
            Dim connectionString = Settings.GetSetting(Of String)("Lorvavex.EmailApproval.Connection", Nothing)
            ' A blank or missing setting throws here; ProcessAll catches it and logs an execution
            ' error, so no mailbox is read that run.
            If String.IsNullOrWhiteSpace(connectionString) Then
                Throw New Exception("Lorvavex.EmailApproval.Connection no set.")
            End If

            Return connectionString
        End Get
    End Property

#End Region

#Region "Servicing Methods"

    Protected Overrides Sub ProcessAll()
        Try
            ' Both cultures are set on the worker thread so dates and texts formatted in logs and
            ' replies follow the culture returned by CurrentCulture.
            Thread.CurrentThread.CurrentUICulture = CurrentCulture()
            Thread.CurrentThread.CurrentCulture = CurrentCulture()

            Log(TaskName, "Execution started @ " & TimeOfDay, Nothing)

            Dim connStr As String = PopConfiguration

            If Not String.IsNullOrWhiteSpace(connStr) Then
                ' Parse returns Nothing when server, user, password or a positive port is missing,
                ' and the run then ends with only the start and end logs.
                Dim connSettings As Pop3ConnectionSettings = Pop3ConnectionSettings.Parse(connStr)
                If connSettings IsNot Nothing Then
                    client = New DecisionPopClient()

                    ' Connect must come before Authenticate, which throws when no connection
                    ' exists.
                    client.Connect(connSettings.Server, connSettings.ServerPort, connSettings.UseSSL, connSettings.ByPassCertificateValidation)
                    client.Authenticate(connSettings.UserName, connSettings.Password)

                    MyBase.ProcessAll()
                End If
            End If

        Catch ex As Exception
            Log(TaskName, "Execute error @ " & TimeOfDay, ex)
        Finally
            Log(TaskName, "Execution ended @ " & TimeOfDay, Nothing)

            ' Reset in Finally so a failed run, including a failed connect or login, still clears
            ' the flag.
            IsProcessing = False

            ' Disposing disconnects the session; under POP3, messages marked by
            ' DeleteOldestMessage are only removed once the session ends with QUIT.
            If client IsNot Nothing Then
                client.Dispose()
                client = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Handles one message per call. The result is True only when the count read at the start was
    ''' above one; since POP3 STAT leaves out messages already marked for deletion, three waiting
    ''' messages give counts 3, 2, 1 over successive calls and results True, True, False. A Nothing
    ''' message resets the count to 0, so the result is False.
    ''' </summary>
    Protected Overrides Function ProcessItem() As Boolean
        Dim msgCount As Integer = 0
        Dim decision As DecisionEmail = Nothing
        Dim messageDeleted = False
        Try
            messageDeleted = False

            msgCount = client.GetMessageCount()
            Log("DecisionsToProcess", $"Há {msgCount} emails de decisão para processar.", Nothing)
            If msgCount > 0 Then
                ' Reads at the client's CurrentIndex, which advances only on DeleteOldestMessage,
                ' so an exception while fetching leaves the index unchanged and the same message
                ' is read again on the next call.
                decision = client.GetOldestMessage()
                If decision IsNot Nothing Then

                    ' The sender is matched to a user by email address; a result with Id 0 is
                    ' treated the same as no user.
                    Dim userInfo As IUserInfo = UserInfoManager.FindUser("Email", decision.Sender)

                    'se não tem uma etapa e decisão válidas, provavelmente não é uma mensagem de decisão
                    If decision.EtapaId <= 0 OrElse decision.DecisaoId <= 0 Then
                        ' Ids stay 0 when the subject has no tag or decoding failed, so ordinary
                        ' mail ends here without any reply.
                        Log("NotDecision", $"Email ignorado pois não é uma decisão válida. {vbCrLf}{decision.ToString()}", Nothing)

                        'usuário não encontrado, portanto não podemos verificar permissões
                    ElseIf userInfo Is Nothing OrElse userInfo.Id = 0 Then
                        Log("InvalidUser", $"Email ignorado pois o remetente não foi encontrado no Lorvavex. {vbCrLf}{decision.ToString()}", Nothing)

                    Else

                        ' An empty result means the item has already left this step, which the
                        ' Else branch answers with a reply.
                        Dim etapaItems = ItemProcesso.EtapaItem.List(decision.ProcessoId, decision.EtapaId, False, 0, Nothing)

                        If etapaItems IsNot Nothing AndAlso etapaItems.Any() Then

                            ' Only the first step item is used.
                            Dim item = etapaItems.FirstOrDefault()

                            'se o item está vinculado a um usuário, verificar se o email não aprova indevidamente (isso pode acontecer se a etapa for do tipo aprovação de regras)
                            If item.UsuVinculado > 0 AndAlso userInfo.Id <> item.UsuVinculado Then
                                ' A linked user other than the sender blocks the decision; a
                                ' UsuVinculado of 0 or less lets any known sender decide.
                                SendDecisionReply(decision, $"O usuário associado ao email {decision.Sender} não tem permissão para tomar esta decisão pois esta etapa está vinculada a outro usuário.")
                                Log("UnauthorizedUser", $"Email ignorado pois o remetente não tem permissão para tomar decisões nesta etapa. Esta etapa está vinculada a outro usuário. {vbCrLf}{decision.ToString()}", Nothing)
                            Else
                                'Aqui, carregar a mensagem para o item no banco de dados
                                If Not String.IsNullOrWhiteSpace(decision.Message) Then
                                    ' Saved before the decision runs; AddMessageToItem logs its
                                    ' own failures, so a failed save does not stop the decision.
                                    AddMessageToItem(userInfo, item, decision)
                                End If

                                ' The decision is executed under the sender's user id with the
                                ' EmailApproval interface type.
                                Dim workflowManager As Manager = New Manager(userInfo.Id, InterfaceType.EmailApproval)
                                workflowManager.AddItem(item.Id, decision.DecisaoId)
                                workflowManager.ExecWorkflow()

                                'adiciona pendências sobre essa decisão no histórico
                                Dim pendencia = ItemProcesso.GetInfo(item.ItemProcessoId)
                                ' These lookups run after ExecWorkflow; if the step or decision
                                ' lookup returns Nothing, the next line throws, skipping the
                                ' history entry and the success reply, and the Catch then deletes
                                ' the message.
                                Dim decisaoInfo As Decisao = Processo.Configuration.Decisao.GetInfo(decision.DecisaoId)
                                Dim etapaProcesso = Processo.Configuration.Etapa.GetInfo(item.EtapaId)
                                Dim descDecisao = $"Decisão '{etapaProcesso.Nome}.{decisaoInfo.Nome}' tomada por e-mail por {userInfo.FullName}({decision.Sender}), enviado em {decision.DateSent}"
                                ItemWorkflow.Historico.Create(item, pendencia, descDecisao, HistoryLogLevel.AlwaysLogged, ComponenteProcesso.EtapaProc, 0, 0, userInfo.Id)
                                SendDecisionReply(decision, "Decisão por email realizada com sucesso.")
                                Log("EmailApprovalSuccess", $"Decisão por email realizada com sucesso. {vbCrLf}{decision.ToString()}", Nothing)
                            End If

                        Else
                            SendDecisionReply(decision, "Este item não se encontra mais parado nesta etapa, portanto esta decisão por email não pode mais ser tomada.")
                            Log("ItemHasMoved", $"Email ignorado pois o item de workflow não se encontra mais parado na etapa solicitada e esta decisão não pode mais ser tomada. {vbCrLf}{decision.ToString()}", Nothing)
                        End If

                    End If

                    'se deu tudo certo, ou se houve erro mas o usuário burlou o processo de alguma forma, apagar o email
                    messageDeleted = True
                    ' Reached for every outcome above, so handled messages, rejected or not, are
                    ' removed rather than retried; the flag is set first so the Catch does not
                    ' attempt a second delete if this call throws.
                    client.DeleteOldestMessage()
                Else
                    'o próprio client já loga as condições de erro, caso tenha ocorrido algum.
                    msgCount = 0
                End If
            End If
        Catch ex As Exception
            Dim strItem As String = String.Empty
            If decision IsNot Nothing Then strItem = decision.ToString()
            Log(TaskName, strItem, ex)
            Try
                'email pode ter sido deletado porque deu tudo certo e falhou ao apagar, ou porque não deu pra deixar de jeito nenhum.
                If Not messageDeleted AndAlso decision IsNot Nothing AndAlso client IsNot Nothing AndAlso client.IsConnected Then
                    ' Deletes only when a message was read, processing failed before the normal
                    ' delete, and the session is still open; errors here are swallowed so the
                    ' original error is the one logged.
                    client.DeleteOldestMessage()
                End If
            Catch inEx As Exception

            End Try
        End Try

        Return msgCount > 1
    End Function

#End Region

#Region "Helper Methods"

    ''' <summary>
    ''' Replies to the sender with the text inserted into the template at {0}. SmtpClient is built
    ''' without arguments, so host and default sender come from the application's mail settings; any
    ''' failure, including a FormatException from unescaped braces in the template, is only logged.
    ''' </summary>
    Private Sub SendDecisionReply(msg As DecisionEmail, message As String)
        Try
            Using resp As New MailMessage()
                ' A Nothing subject gives "Re: Lorvavex"; otherwise the original subject is kept
                ' whole, tag included.
                Dim subj = "Re: " & If(msg.OriginalSubject Is Nothing, "Lorvavex", msg.OriginalSubject)
                Dim body As String = GetEmailTemplate()
                If Not String.IsNullOrWhiteSpace(body) Then
                    body = String.Format(body, message)
                Else
                    body = message
                End If
                resp.[To].Add(msg.Sender)
                resp.Subject = subj
                resp.Body = body
                resp.IsBodyHtml = True
                Using smtpClient As New SmtpClient()
                    smtpClient.Send(resp)
                End Using

            End Using

        Catch ex As Exception
            Log("EmailApprovalReplyError", Nothing, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Takes the template from the file named by the ResponseTemplate setting when that file
    ''' exists, else from the resource embedded under EmailApproval's namespace; a blank result
    ''' becomes "{0}", so the reply body is then just the message text.
    ''' </summary>
    Private Shared Function GetEmailTemplate() As String
        Dim template As String = Nothing
        Dim templatePath As String = Settings.GetSetting(Of String)("Lorvavex.EmailApproval.ResponseTemplate", String.Empty)
        If Not String.IsNullOrWhiteSpace(templatePath) AndAlso File.Exists(templatePath) Then
            template = File.ReadAllText(templatePath)
        Else
            Dim t As Type = GetType(EmailApproval)
            Dim doc = t.Assembly.GetManifestResourceStream(t, "EmailApprovalResponse-DefaultTemplate.html")
            If doc IsNot Nothing Then
                Using reader As StreamReader = New StreamReader(doc)
                    template = reader.ReadToEnd()
                End Using
            End If
        End If

        If String.IsNullOrWhiteSpace(template) Then template = "{0}"

        Return template
    End Function

    ''' <summary>
    ''' Stores the email body as a workflow message on the item, stamped with the step name (empty
    ''' when the step lookup returns Nothing) and the subject without its tag.
    ''' </summary>
    Private Sub AddMessageToItem(sender As IUserInfo, etapaItemInfo As Objects.EtapaItem, mail As DecisionEmail)
        Try
            Dim stepName As String = String.Empty
            Dim stepInfo = Processo.Configuration.Etapa.GetInfo(etapaItemInfo.EtapaId)
            If stepInfo IsNot Nothing Then stepName = stepInfo.Nome
            Listagens.Mensagens.Save(New Objects.Mensagens() With {
                .ItemProcessId = etapaItemInfo.ItemProcessoId,
                .DateCreated = Date.Now,
                .SenderId = sender.Id,
                .CarbonCopy = String.Empty,
                .Message = mail.Message,
                .Subject = If(mail.ReadableSubject, String.Empty),
                .Recipient = AgentesProcesso.TodosItem,
                .SenderStep = stepName,
                .ParentId = 0
             })
        Catch ex As Exception
            ' The error is wrapped with the email dump and logged instead of rethrown, so the
            ' caller goes on to execute the decision.
            Log("EmailApprovalAddMessageError", Nothing, New Exception("Ocorreu um erro ao tentar adicionar a mensagem do email no item do workflow. " & mail.ToString(), ex))
        End Try
    End Sub

    ''' <summary>
    ''' Turns an HTML or plain body into readable text in a fixed order: head, style and script
    ''' blocks go with their content, br becomes a line break, other tags are removed, entities are
    ''' decoded, leading spaces on each line are dropped, three or more line breaks collapse to one
    ''' blank line, and the ends are trimmed. For example "&lt;p&gt;Ok &amp;amp; go&lt;br/&gt;
    ''' now&lt;/p&gt;" becomes "Ok &amp; go", a line break, then "now".
    ''' </summary>
    Private Shared Function SanitizeString(txt As String) As String
        Dim result As String = Nothing
        If txt IsNot Nothing Then
            result = Regex.Replace(txt, "(?si)\<(head|style|script).*?\>.*?</\1>", String.Empty)
            result = Regex.Replace(result, "(?si)<br/{0,1}\s*>", vbCrLf)
            result = Regex.Replace(result, "(?si)\</{0,1}[a-z0-9]+.*?\>", String.Empty)
            result = HttpUtility.HtmlDecode(result)
            result = Regex.Replace(result, "(?m)^ +", String.Empty)
            result = Regex.Replace(result, "(\r\n){3,}", vbCrLf & vbCrLf)
            result = Regex.Replace(result, "^\s+|\s+$", String.Empty)
        End If
        Return result
    End Function

#End Region
#Region "Internal classes"

    ''' <summary>
    ''' Holds POP3 settings read from a semicolon-separated key=value string; built only through
    ''' Parse, so missing keys keep port 110, no SSL and no bypass.
    ''' </summary>
    Private NotInheritable Class Pop3ConnectionSettings

        Private _server As String
        Private _serverPort As Integer = 110
        Private _useSsl As Boolean = False
        Private _userName As String
        Private _password As String
        Private _byPass As Boolean = False

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Finds the first of the fieldNames, case-insensitively, bounded by the start or a
        ''' semicolon, and converts its value with the invariant culture. For "Server=mailhost; Port
        ''' = 995" and the port names, the value " 995" becomes 995. With no match or a failed
        ''' conversion it returns False and leaves out unchanged.
        ''' </summary>
        Private Shared Function TryReadFromConnectionString(Of T)(input As String, ByRef [out] As T, ParamArray fieldNames() As String) As Boolean
            Dim options As String = String.Join("|", fieldNames)
            Dim m As Match = Regex.Match(input, String.Format("(?is)(?:;|^)\s*(?:{0})\s*=(?<v>[^;]*?)(?:;|$)", options))
            If m.Success Then
                Try
                    Dim v As T = CType(Convert.ChangeType(m.Groups("v").Value, GetType(T), System.Globalization.CultureInfo.InvariantCulture), T)
                    [out] = v
                    Return True
                Catch ex As Exception
                    Return False
                End Try
            End If

            Return False
        End Function

        Public Shared Function Parse(connectionString As String) As Pop3ConnectionSettings
            Dim result As Pop3ConnectionSettings = Nothing

            If Not String.IsNullOrWhiteSpace(connectionString) Then
                Dim s As New Pop3ConnectionSettings()
                ' Results are ignored; absent or unconvertible keys keep the field defaults, and
                ' the check below decides validity.
                TryReadFromConnectionString(connectionString, s._server, "server")
                TryReadFromConnectionString(connectionString, s._serverPort, "port", "server port", "serverport")
                TryReadFromConnectionString(connectionString, s._useSsl, "ssl", "use ssl", "usessl")
                TryReadFromConnectionString(connectionString, s._userName, "user", "user name", "username", "user id", "userid", "uid")
                TryReadFromConnectionString(connectionString, s._password, "password", "pwd")
                TryReadFromConnectionString(connectionString, s._byPass, "bypass", "bypasscert")

                If Not String.IsNullOrWhiteSpace(s.Server) AndAlso Not String.IsNullOrWhiteSpace(s.UserName) AndAlso Not String.IsNullOrWhiteSpace(s.Password) AndAlso s.ServerPort > 0 Then
                    result = s
                End If

            End If

            Return result
        End Function

        Public ReadOnly Property Server As String
            Get
                Return _server
            End Get
        End Property

        Public ReadOnly Property ServerPort As Integer
            Get
                Return _serverPort
            End Get
        End Property

        Public ReadOnly Property UseSSL As Boolean
            Get
                Return _useSsl
            End Get
        End Property

        Public ReadOnly Property UserName As String
            Get
                Return _userName
            End Get
        End Property

        Public ReadOnly Property Password As String
            Get
                Return _password
            End Get
        End Property

        Public ReadOnly Property ByPassCertificateValidation As Boolean
            Get
                Return _byPass
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Wraps a Pop3Client and walks the mailbox from message 1 upward: GetOldestMessage reads at
    ''' CurrentIndex and DeleteOldestMessage marks that message and moves on. POP3 keeps message
    ''' numbers fixed within a session, so after deleting 1 the next read is message 2.
    ''' </summary>
    Private Class DecisionPopClient
        Implements IDisposable

        Private disposedValue As Boolean

        Private client As Pop3Client

        ''' <summary>
        ''' 1-based POP3 message number of the next message to read; reset to 1 on each new
        ''' connection.
        ''' </summary>
        Private CurrentIndex As Integer

        ''' <summary>
        ''' The disposedValue flag makes later calls do nothing, so the session is disconnected at
        ''' most once.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    If client IsNot Nothing Then
                        Disconnect()
                    End If
                End If
            End If
            disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Public Sub Connect(server As String, Optional port As Integer = 110, Optional useSsl As Boolean = False, Optional byPass As Boolean = False)
            ' Reuses a connected client; otherwise a new Pop3Client is created with 60000 ms
            ' timeouts.
            If client Is Nothing OrElse Not client.Connected Then
                client = New Pop3Client()
                Dim certCallback As RemoteCertificateValidationCallback = Nothing
                If byPass Then
                    ' With byPass set, the callback returns True for every certificate, so SSL
                    ' validation errors don't stop the connection; Nothing keeps the default
                    ' validation.
                    certCallback = Function(sender As Object, certificate As X509Certificate, chain As X509Chain, sslPolicyErrors As SslPolicyErrors) True
                End If
                client.Connect(server, port, useSsl, 1000 * 60, 1000 * 60, certCallback)
                CurrentIndex = 1
            End If
        End Sub

        Public Sub Disconnect()
            ' Ends the session only when connected, then disposes and clears the client so
            ' IsConnected reports False and Connect opens a new one.
            If client IsNot Nothing Then
                If client.Connected Then
                    client.Disconnect()
                End If
                client.Dispose()
                client = Nothing
            End If
        End Sub

        Public Sub Authenticate(username As String, password As String)
            If client IsNot Nothing Then
                client.Authenticate(username, password)
            Else
                Throw New Exception("Not Connected. You need to connect before authenticate.")
            End If
        End Sub

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return client IsNot Nothing AndAlso client.Connected
            End Get
        End Property

        ''' <summary>
        ''' Returns 0 when not connected, which ProcessItem treats as an empty mailbox.
        ''' </summary>
        Public Function GetMessageCount() As Integer
            Dim result As Integer = 0
            If client IsNot Nothing AndAlso client.Connected Then
                result = client.GetMessageCount()
            End If

            Return result
        End Function

        Public Function GetOldestMessage() As DecisionEmail
            Return GetMessage(CurrentIndex)
        End Function

        Private Function GetMessage(index As Integer) As DecisionEmail
            Dim result As DecisionEmail = Nothing
            Dim msg As Message = client.GetMessage(index)
            If msg IsNot Nothing Then
                result = New DecisionEmail()
                ' Plain text is preferred over HTML; both pass through SanitizeString, and a
                ' message with neither leaves Message as Nothing.
                Dim body As MessagePart = msg.FindFirstPlainTextVersion()
                If body Is Nothing Then body = msg.FindFirstHtmlVersion()
                If body IsNot Nothing AndAlso body.IsText Then
                    result.Message = SanitizeString(body.BodyEncoding.GetString(body.Body))
                End If
                result.Sender = msg.Headers.From.Address
                result.OriginalSubject = msg.Headers.Subject
                ' Converted to local time for the history text and the logs.
                result.DateSent = msg.Headers.DateSent.ToLocalTime()
                TryReadEncodedData(result)
            End If

            Return result
        End Function

        ''' <summary>
        ''' Decodes the ids from a subject ending in "[lorvavex:" plus three alphanumeric tokens
        ''' separated by "|" and a closing bracket; the text before the tag, trimmed, becomes
        ''' ReadableSubject, e.g. "Approve order" for "Approve order [lorvavex:a1|b2|c3]". Any
        ''' decode error is swallowed, leaving later ids at 0, which ProcessItem rejects.
        ''' </summary>
        Private Sub TryReadEncodedData(decision As DecisionEmail)
            If decision IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(decision.OriginalSubject) Then
                Dim m As Match = Regex.Match(decision.OriginalSubject, "(?is)^(?<read>.*)(\s*)\[lorvavex:(?<processoid>[a-z0-9]+)\|(?<etapaid>[a-z0-9]+)\|(?<decisao>[a-z0-9]+)\]$")
                If m.Success Then
                    Try
                        Dim etapaHash As String = m.Groups("etapaid").Value
                        Dim decisaoHash As String = m.Groups("decisao").Value
                        Dim processoHash As String = m.Groups("processoid").Value
                        If m.Groups.Count > 2 Then decision.ReadableSubject = Trim(If(m.Groups("read").Value, String.Empty))
                        decision.ProcessoId = Encryption.DecNumber(processoHash)
                        decision.EtapaId = Encryption.DecNumber(etapaHash)
                        decision.DecisaoId = Encryption.DecNumber(decisaoHash)
                    Catch ex As Exception

                    End Try
                End If
            End If
        End Sub

        ''' <summary>
        ''' Advances even when the client is not connected and nothing was marked, so the next read
        ''' moves past the current message either way.
        ''' </summary>
        Public Sub DeleteOldestMessage()
            DeleteMessage(CurrentIndex)
            CurrentIndex += 1
        End Sub

        Private Sub DeleteMessage(index As Integer)
            If client IsNot Nothing AndAlso client.Connected Then
                client.DeleteMessage(index)
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Data read from one email; the ids stay 0 when no tag was decoded.
    ''' </summary>
    Private Class DecisionEmail

        Public Property Sender As String
        Public Property OriginalSubject As String
        Public Property ReadableSubject As String
        Public Property Message As String
        Public Property EtapaId As Integer
        Public Property ProcessoId As Integer
        Public Property DecisaoId As Integer
        Public Property DateSent As Date

        Public Overrides Function ToString() As String
            Dim logText As New StringBuilder()
            ' Format indices are out of order: {1} sender, {5} date, {2} subject, {6} ProcessoId,
            ' {3} EtapaId, {4} DecisaoId, {0} the line break.
            logText.AppendFormat("Remetente: {1}{0}Data de Envio:{5:yyyy/MM/dd HH:mm:ss}{0}Assunto: {2}{0}ItemProcessoId: {6}{0}EtapaId: {3}{0}DecisaoId: {4}{0}", vbCrLf, If(Sender, String.Empty), If(OriginalSubject, String.Empty), EtapaId, DecisaoId, DateSent, ProcessoId)
            If Not String.IsNullOrWhiteSpace(Message) Then
                logText.AppendFormat("Mensagem: {0}{1}", vbCrLf, Message)
            End If
            Return logText.ToString()
        End Function

    End Class

#End Region

End Class
