' Shows a configured text during interactive workflow execution, or posts it as a feed message
' when the activity runs without a user. The text is stored per activity through Domain.Texto:
' GravaConfig creates or updates it, and RecuperaConfig returns it as a string. Initialize
' resolves dynamic fields into MensagemPagina, which is kept in ViewState. It then shows the text
' either as a script dialog or as a literal in phmessage. For non-interactive runs, PrepareMsgExec
' builds a MensagemFeed; the blind ExecMethod sends it at once, while PrepareExec serializes it
' for the due ExecMethod to deserialize and save later.
Imports System.Web
Imports System.Web.UI
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Modules.Objects
Imports DrataVia.Library.Objects
Imports DrataVia.WFWorkflow.Modules.Domain
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Services.Listagens
Imports DrataVia.Monitoring
Imports DrataVia.Globalization
Imports DrataVia.AccessManagement.AdvancedManagement

Namespace WFWorkflow.Modules.UI

    ''' <summary>
    ''' One class serves three execution styles: interactive (IWFLModule), blind (IWFLBlindExec) and
    ''' deferred (IWFLDueExec).
    ''' </summary>
    Public Class Texto1 : Inherits Services.UI.LorvavexComponentFactory
        Implements IWFLModule, IWFLBlindExec, IWFLDueExec

#Region "Controles"

        Protected WithEvents phmessage As System.Web.UI.WebControls.PlaceHolder
        Protected WithEvents lnkExec As System.Web.UI.WebControls.LinkButton
        Protected WithEvents btnok As System.Web.UI.WebControls.Button

#End Region

#Region "Implementação da interface"

        ''' <summary>
        ''' Raised with AbortRoute when the activity has no stored text and with Finalizar when the
        ''' user confirms; every raise in this class passes an empty config code list.
        ''' </summary>
        Public Event ReturnItem(ByVal RetornoAtividadeId As RetornoAtividade, configCodes As List(Of Integer)) Implements IWFLModule.ReturnItem

        Public ReadOnly Property IsInteractive() As Boolean Implements Interfaces.IWFLModule.IsInteractive
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property ModuleGuid() As String Implements Interfaces.IWFLModule.ModuleGuid
            Get
                Return "368BE043-E052-4e8e-A6A8-1B242960EEC8"
            End Get
        End Property

#End Region

#Region "Propriedades"

        ''' <summary>
        ''' Kept in ViewState under "ItemParams", so the ItemParametro value must be serializable
        ''' for the page's view state.
        ''' </summary>
        Private Property CurrentItemParams As ItemParametro
            Get
                Return ViewState("ItemParams")
            End Get
            Set(ByVal value As ItemParametro)
                ViewState.Add("ItemParams", value)
            End Set
        End Property

#End Region

#Region "Metodos de implementação"

        ''' <summary>
        ''' Any exception from the delete is swallowed and reported only as False.
        ''' </summary>
        Public Function DeleteItem(ByVal AtividadeId As Integer) As Boolean Implements Interfaces.IWFLModule.DeleteItem

            Dim result As Boolean

            Try
                Domain.Texto.Delete(AtividadeId)
                result = True
            Catch ex As Exception
                result = False
            End Try

            Return result
        End Function

        Public Function RecuperaConfig(ByVal AtividadeId As Integer) As String Implements Interfaces.IWFLModule.RecuperaConfig
            Return ConvertObjectToString(Domain.Texto.GetInfo(AtividadeId))
        End Function

        ''' <summary>
        ''' Returns Nothing rather than an empty sequence, so callers must handle a null result.
        ''' </summary>
        Public Function RelatedItems(atividadeId As Integer) As IEnumerable(Of RelatedItemsInfo) Implements IWFLModule.RelatedItems

            Return Nothing

        End Function

        ''' <summary>
        ''' Cria o módulo ser passar configuração
        ''' </summary>
        ''' <param name="processoId">processo pai</param>
        ''' <remarks>não é bem um importar, mas serve</remarks>
        Public Sub GravaConfig(ByVal importIdentifier As String, ByVal processoId As Integer, ByVal atividadeId As Integer, ByVal configuracao As String, ByVal updateValue As Boolean) Implements Interfaces.IWFLModule.GravaConfig
            ' The activity id from the target is written over whatever id came in the serialized
            ' text, so the stored record always belongs to atividadeId; activity references inside
            ' the text are rewritten for the import identified by importIdentifier.
            Dim config As Objects.Texto = GetObjectFromString(GetType(Objects.Texto), configuracao)
            config.AtividadeId = atividadeId
            config.Texto = DrataVia.WFWorkflow.Services.Processo.Import.ReplaceActivityIds(importIdentifier, config.Texto)
            ' With updateValue, an existing record with a positive id is updated and otherwise a
            ' new one is created; without it a record is always created.
            If updateValue Then
                Dim currentConfig As Objects.Texto = Domain.Texto.GetInfo(atividadeId)

                If currentConfig IsNot Nothing AndAlso currentConfig.AtividadeId > 0 Then
                    Domain.Texto.Update(config)
                Else
                    Domain.Texto.Create(config)
                End If
            Else
                Domain.Texto.Create(config)
            End If

        End Sub

        Public Sub Initialize(ByVal Item As DrataVia.WFWorkflow.Objects.Execucao.ItemParametro, ByVal ParamId As Integer) _
            Implements DrataVia.WFWorkflow.Objects.Interfaces.IWFLModule.Initialize

            ' The button text is localized first, so it is set even when the method exits early
            ' below.
            TrataRegionalization()

            Dim info As Objects.Texto = Domain.Texto.GetInfo(Item.AtividadeId)
            Dim atividadeInfo As Atividade = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(Item.AtividadeId)
            ' A missing record, or one with an id below 1, logs an alert using the activity and
            ' item names and aborts the route instead of showing an empty page.
            If info Is Nothing OrElse info.AtividadeId < 1 Then
                Monitoring.Events.Raise(EventTypes.Alert, "WFWorkflow Execution", "Message information not found : " & atividadeInfo.Nome & " - Item : " & Item.ItemProcesso.Item.Nome, Monitoring.EventCodes.ExecutionComponentNotFound, Nothing)
                RaiseEvent ReturnItem(RetornoAtividade.AbortRoute, New List(Of Integer))
                Exit Sub
            End If

            ' Dynamic fields are resolved against the current item before the line break
            ' conversion, and the result goes into ViewState through MensagemPagina.
            MensagemPagina = Tools.ReplaceVBCRLF(DrataVia.WFWorkflow.Services.Tools.TrataCamposDinamicos(info.Texto, Item))

            Dim msgType As String = String.Empty
            'If the flag already exists, just uses this configuration value, don want to review every configured Texto1 activities
            If Not String.IsNullOrWhiteSpace(atividadeInfo.LeConfiguracao(Of String)("msgType", String.Empty)) Then
                msgType = atividadeInfo.LeConfiguracao(Of String)("msgType", String.Empty)
            Else
                'If it's a Texto1 activity with legacy configuration
                If atividadeInfo.LeConfiguracao(Of Boolean)("showalert", False) Then
                    msgType = "ALERT"
                End If
            End If

            CurrentItemParams = Item

            If msgType.Equals("ALERT", StringComparison.InvariantCultureIgnoreCase) Then
                ' Existing CR/LF pairs and LFs are removed first, and only then is "<br />" turned
                ' into LF, so the dialog breaks lines only where the HTML did. The text is then
                ' escaped for a single-quoted script literal. Example: "a" CRLF "b<br />c" becomes
                ' "ab", LF, "c", and is encoded as ab\nc.
                MensagemPagina = HttpUtility.JavaScriptStringEncode(MensagemPagina.Replace(vbCrLf, String.Empty).Replace(vbLf, String.Empty).Replace("<br />", vbLf))
                ' The dialog script receives lnkExec's UniqueID, and btnok is hidden, so in alert
                ' mode completion reaches lnkExec_Click.
                SetModuleStartupScript("showAlert", String.Format("ConfirmExecute('{0}','{1}');", MensagemPagina, lnkExec.UniqueID))
                btnok.Visible = False
            Else
                ' The placeholder is cleared first, so a literal that Page_Load already added from
                ' view state is not shown twice.
                phmessage.Controls.Clear()
                phmessage.Controls.Add(New LiteralControl(MensagemPagina))
            End If

        End Sub

#End Region

#Region "Declaracao de Variaveis Publicas"

        Public Property MensagemPagina() As String
            Get
                ' Null or whitespace-only values are returned as an empty string, so callers never
                ' receive Nothing.
                Dim mensagem As String = CType(ViewState("MensagemPagina"), String)
                If String.IsNullOrWhiteSpace(mensagem) Then
                    Return String.Empty
                Else
                    Return mensagem
                End If
            End Get
            Set(ByVal value As String)
                ViewState.Add("MensagemPagina", value)
            End Set
        End Property

#End Region

#Region "Page Functions"

        ''' <summary>
        ''' Dynamically added controls are not kept across postbacks, so the literal is rebuilt from
        ''' the ViewState copy on every load.
        ''' </summary>
        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

            If Not String.IsNullOrWhiteSpace(MensagemPagina) Then
                phmessage.Controls.Add(New LiteralControl(MensagemPagina))
            End If

        End Sub

        Private Sub TrataRegionalization()
            btnok.Text = Glossary.GetText("ok", Nothing)
        End Sub

        ''' <summary>
        ''' Both confirmation paths finish the activity the same way.
        ''' </summary>
        Private Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
            RaiseEvent ReturnItem(RetornoAtividade.Finalizar, New List(Of Integer))
        End Sub

        Private Sub lnkExec_Click(sender As Object, e As EventArgs) Handles lnkExec.Click
            RaiseEvent ReturnItem(RetornoAtividade.Finalizar, New List(Of Integer))
        End Sub

#End Region

#Region "Metodos de IWFLBlindExec"

        Public Function BlindExecute(ByVal AtividadeId As Integer) As Boolean Implements IWFLBlindExec.BlindExecute
            Dim info As Atividade = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(AtividadeId)

            ' Only an exact, case-sensitive "FEED" enables blind execution, unlike the
            ' case-insensitive "ALERT" check in Initialize.
            Return info.LeConfiguracao(Of String)("msgType", "") = "FEED"
        End Function

        ''' <summary>
        ''' Returns Finalizar whether or not a message could be built; failures are logged inside
        ''' PrepareMsgExec, so the route continues either way.
        ''' </summary>
        Public Function ExecMethod(ByRef ExecParams As ExecParametros) As RetornoAtividade Implements IWFLBlindExec.ExecMethod

            Dim mensagem As MensagemFeed = PrepareMsgExec(ExecParams.ItemInfo, ExecParams.UserId)
            If mensagem Is Nothing Then
                Return RetornoAtividade.Finalizar
            Else
                SendMessage(mensagem)
                Return RetornoAtividade.Finalizar
            End If

        End Function

#End Region

#Region "Implementation for IWFLDueExec"

        Public Function PrepareExec(ByRef itemParams As ItemParametro) As String Implements IWFLDueExec.PrepareExec

            ' Falls back to sender id 0 when there is no current user.
            Dim usuarioExecutor As Integer = 0
            If Not UserInfoManager.CurrentUser Is Nothing Then
                usuarioExecutor = UserInfoManager.CurrentUser.Id
            End If

            Dim mensagem As MensagemFeed = PrepareMsgExec(itemParams, usuarioExecutor)

            ' An empty string means there is nothing to send, and the deferred ExecMethod exits on
            ' blank parameters.
            If mensagem Is Nothing Then
                Return ""
            End If

            Return ConvertObjectToString(mensagem)
        End Function

        Public Sub ExecMethod(atividadeId As Integer, etapaItemId As Integer, itemProcessoId As Integer, userId As Integer, executeParams As String) Implements IWFLDueExec.ExecMethod

            Try
                If String.IsNullOrWhiteSpace(executeParams) Then
                    Exit Sub
                End If

                ' Deserialization and save errors are logged as MessageNotSend and not rethrown,
                ' so the deferred call never fails outward.
                Dim mensagem As MensagemFeed = DirectCast(GetObjectFromString(GetType(MensagemFeed), executeParams), MensagemFeed)
                SendMessage(mensagem)

            Catch ex As Exception
                Monitoring.Events.Raise(EventTypes.Exception, "Send feed message", ex.ToString(), EventCodes.MessageNotSend, Nothing)

            End Try

        End Sub

#End Region

#Region "Private copy paste"

        ''' <summary>
        ''' Returns Nothing when the text record is missing or any step throws, after logging;
        ''' callers treat Nothing as nothing to send.
        ''' </summary>
        Private Function PrepareMsgExec(ByRef itemParams As ItemParametro, ByVal senderId As Integer) As MensagemFeed

            Try

                Dim config As Objects.Texto = Domain.Texto.GetInfo(itemParams.AtividadeId)
                Dim atividadeInfo As Atividade = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(itemParams.AtividadeId)
                If config Is Nothing OrElse config.AtividadeId < 1 Then
                    Monitoring.Events.Raise(EventTypes.Alert, "WFWorkflow Execution", "Message information not found : " & atividadeInfo.Nome & " - ItemId : " & itemParams.ItemProcesso.Item.Id, Monitoring.EventCodes.ExecutionComponentNotFound, Nothing)
                    Return Nothing
                End If

                'Trata campos dinâmicos e monta a mensagem
                Return New MensagemFeed() With {.Mensagem = Tools.ReplaceVBCRLF(DrataVia.WFWorkflow.Services.Tools.TrataCamposDinamicos(config.Texto, itemParams)),
                                                .SenderId = senderId,
                                                .ProcessId = itemParams.ItemProcesso.ProcessoId,
                                                .Titulo = $"{Domain.MngGlossary.GetText("exec")}: {itemParams.ItemProcesso.Item.Nome}"}

            Catch ex As Exception
                Monitoring.Events.Raise(EventTypes.Exception, "Send feed message", ex.ToString(), EventCodes.MessageNotSend, Nothing)
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Copies the feed fields into a new message stamped with the current time, with empty
        ''' sender step, recipient and carbon copy, and saves it through the message listing
        ''' service.
        ''' </summary>
        Private Sub SendMessage(ByVal mensagem As MensagemFeed)

            Dim mngMensagem As New DrataVia.WFWorkflow.Objects.Mensagens()

            With mngMensagem
                .DateCreated = Date.Now
                .Message = mensagem.Mensagem
                .ProcessId = mensagem.ProcessId
                .SenderId = mensagem.SenderId
                .SenderStep = String.Empty
                .Recipient = String.Empty
                .CarbonCopy = String.Empty
                .Subject = mensagem.Titulo
            End With

            DrataVia.WFWorkflow.Services.Listagens.Mensagens.Save(mngMensagem)

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Plain public fields carry the message from PrepareExec to the deferred ExecMethod as a
    ''' serialized string.
    ''' </summary>
    <Serializable>
    Public Class MensagemFeed

        Public Titulo As String
        Public Mensagem As String
        Public SenderId As Integer
        Public ProcessId As Integer

    End Class

End Namespace
