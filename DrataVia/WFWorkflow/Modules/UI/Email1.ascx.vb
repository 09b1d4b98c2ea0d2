' Implements an email workflow activity as a web user control: it stores each activity's email
' configuration, can show an editor for recipients and body, and builds and sends a MailMessage.
' Initialize loads the configuration and either sends at once or fills the labels and editor, and
' btnok_Click later collects the edited values and sends; both raise ReturnItem with Concluir or
' EmAndamento. Non-interactive runs go through ExecItem, which can replace the stored
' configuration with a prepared email passed as JSON or binary text before calling MontaeEnvia.
' When sending throws a non-format exception and item parameters are present, MontaeEnvia
' schedules an asynchronous retry action whose parameter comes from PrepareExec. The item
' parameters are kept in ViewState between postbacks, so Initialize must run before the OK button
' is handled.
Imports System.Linq
Imports System.Text
Imports System.Net.Mail

Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Constantes

Imports DrataVia.WFWorkflow.Services.ItemWorkflow
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Services.Processo
Imports DrataVia.WFWorkflow.Modules.Domain
Imports DrataVia.WFWorkflow.Modules.Objects
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Objects.Interfaces.Modulos


Namespace WFWorkflow.Modules.UI
<Serializable()> _
Partial Public Class Email1
    Inherits Services.UI.LorvavexComponentFactory
    Implements DrataVia.WFWorkflow.Objects.Interfaces.IWFLModule, IWFLBlindExec, IWFLDueExec


    ''' <summary>
    ''' Fixed identifier of this module; MontaeEnvia also passes it to the attachment provider when
    ''' each attachment is processed.
    ''' </summary>
    Public ReadOnly Property ModuleGuid() As String Implements Interfaces.IWFLModule.ModuleGuid
        Get
            Return "5DA76359-A239-467b-8B94-EDBF05A542B5"
        End Get
    End Property

    Public ReadOnly Property IsInteractive() As Boolean Implements Interfaces.IWFLModule.IsInteractive
        Get
            Return True
        End Get
    End Property

    Private Property ItemParametros() As ItemParametro
        Get
            ' Returns Nothing until Initialize has stored a value; btnok_Click and
            ' TrataRegionalization read it, so they depend on an earlier Initialize call on this
            ' control.
            Return CType(ViewState("ItemParametros"), ItemParametro)
        End Get
        Set(ByVal value As ItemParametro)
            ViewState.Add("ItemParametros", value)
        End Set
    End Property

    ''' <summary>
    ''' Any exception from the delete is swallowed and reported only as False.
    ''' </summary>
    Public Function DeleteItem(ByVal AtividadeId As Integer) As Boolean Implements Interfaces.IWFLModule.DeleteItem
        Try
            Domain.Email.Delete(AtividadeId)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function RecuperaConfig(ByVal AtividadeId As Integer) As String Implements Interfaces.IWFLModule.RecuperaConfig
        ' Serializes the stored Email configuration to text; CreateEmailItem reads this format
        ' back first when configuration is imported.
        Return DrataVia.Library.Objects.ConvertObjectToString(Domain.Email.GetInfo(AtividadeId))
    End Function

    ''' <summary>
    ''' Recupera a lista de items utilizados por este IWFLModule
    ''' </summary>
    ''' <param name="atividadeId">Identificador da Atividade</param>
    ''' <returns></returns>
    Public Function RelatedItems(ByVal atividadeId As Integer) As IEnumerable(Of RelatedItemsInfo) Implements IWFLModule.RelatedItems
        ' Returns Nothing rather than an empty sequence, so callers must check for Nothing before
        ' enumerating.
        Return Nothing
    End Function


    ''' <summary>
    ''' Updates only when updateValue is True and a record with AtividadeId &gt; 0 already exists;
    ''' in every other case, including updateValue False with an existing record, a new record is
    ''' created.
    ''' </summary>
    Public Sub GravaConfig(ByVal importIdentifier As String, ByVal processoId As Integer, ByVal atividadeId As Integer, ByVal configuracao As String, ByVal updateValue As Boolean) Implements Interfaces.IWFLModule.GravaConfig
        Dim sElm As Objects.Email = CreateEmailItem(importIdentifier, atividadeId, configuracao)
        If updateValue Then
            Dim sI As Objects.Email = Domain.Email.GetInfo(atividadeId)
            If sI IsNot Nothing AndAlso sI.AtividadeId > 0 Then
                Domain.Email.Update(sElm)
                Exit Sub
            End If
        End If
        Domain.Email.Create(sElm)
    End Sub

    ''' <summary>
    ''' Tries the library deserializer first; if that throws, parses Configuration as XML and maps
    ''' each child of the root element onto the property whose name is the element name without its
    ''' first character, e.g. element "_Titulo" sets Titulo. Unknown names are skipped, values go
    ''' through Convert.ChangeType, and invalid XML makes this method throw.
    ''' </summary>
    Private Function CreateEmailItem(ByVal importIdentifier As String, ByVal AtividadeId As Integer, ByVal Configuracao As String) As Objects.Email
        Dim rItem As Objects.Email = Nothing

        Try
            rItem = CType(DrataVia.Library.Objects.GetObjectFromString(GetType(Objects.Email), Configuracao), Objects.Email)

        Catch ex As Exception
            Dim xmlDoc As New System.Xml.XmlDocument
            xmlDoc.LoadXml(Configuracao)
            rItem = New Objects.Email
            For Each oNode As System.Xml.XmlNode In xmlDoc.ChildNodes(0).ChildNodes
                Dim pInf As System.Reflection.PropertyInfo = rItem.GetType.GetProperty(oNode.Name.Substring(1))
                If pInf IsNot Nothing Then
                    pInf.SetValue(rItem, Convert.ChangeType(oNode.InnerText, pInf.PropertyType), Nothing)
                End If
            Next
        End Try
        ' The target activity id overrides whatever id the imported configuration carried.
        rItem.AtividadeId = AtividadeId

        ' Activity references inside body and subject are rewritten through the import mapping for
        ' importIdentifier.
        rItem.Texto = Import.ReplaceActivityIds(importIdentifier, rItem.Texto)
        rItem.Titulo = Import.ReplaceActivityIds(importIdentifier, rItem.Titulo)

        ' The main recipient list is always remapped; copy and blind-copy lists only when they are
        ' not blank.
        rItem.Destinatarios = Import.ReplaceAccessList(importIdentifier, rItem.Destinatarios)

        If Not String.IsNullOrWhiteSpace(rItem.DestinatariosCopia) Then
            rItem.DestinatariosCopia = Import.ReplaceAccessList(importIdentifier, rItem.DestinatariosCopia)
        End If

        If Not String.IsNullOrWhiteSpace(rItem.DestinatariosCopiaOculta) Then
            rItem.DestinatariosCopiaOculta = Import.ReplaceAccessList(importIdentifier, rItem.DestinatariosCopiaOculta)
        End If

        ' Attachments are a binary-serialized List(Of String) of activity ids or aliases. Numeric
        ' entries are remapped to their new ids, other entries are kept, empty ones are dropped.
        ' Example: {"12", "", "Contrato"} becomes {mapped "12", "Contrato"}.
        If Not String.IsNullOrWhiteSpace(rItem.Anexos) Then
            Dim a As New List(Of String)
            ' The empty list created above only supplies the type for deserialization and is
            ' replaced by the result.
            a = CType(DrataVia.Library.Objects.GetObjectFromString(a.GetType, System.Configuration.SettingsSerializeAs.Binary, rItem.Anexos), List(Of String))
            Dim b As New List(Of String)
            For i As Integer = 0 To a.Count - 1
                If Not a(i) = String.Empty Then
                    If IsNumeric(a(i)) Then
                        b.Add(Import.GetMappedValue(importIdentifier, Constantes.Importacao.TipoMapeamento.NewId, a(i)))
                    Else
                        b.Add(a(i))
                    End If
                End If
            Next
            rItem.Anexos = DrataVia.Library.Objects.ConvertObjectToString(b, System.Configuration.SettingsSerializeAs.Binary)
        End If

        Return rItem
    End Function

    ''' <summary>
    ''' Reports the activity outcome to the host; this class always passes an empty list of
    ''' dependent processes.
    ''' </summary>
    Public Event ReturnItem(ByVal result As RetornoAtividade, ByVal dependentProcesses As List(Of Integer)) Implements Interfaces.IWFLModule.ReturnItem

    ''' <summary>
    ''' Returns False when no configuration exists, or when running on the desktop with at least one
    ''' editing flag set; returns True when the run is not on the desktop or nothing is editable.
    ''' </summary>
    Public Function BlindExecute(ByVal AtividadeId As Integer) As Boolean Implements IWFLBlindExec.BlindExecute
        Dim itProp As Objects.Email = Domain.Email.GetInfo(AtividadeId)
        If (itProp Is Nothing) OrElse (itProp.AtividadeId < 1) Then
            Return False
        End If

        ' A non-desktop device cannot show the editor, so the interaction is skipped, logged at
        ' Information level, and True is returned.
        If Not IsDesktopExec() Then
            Monitoring.Events.Raise(Monitoring.EventTypes.Information, "Lorvavex Email", String.Format("Interface needed on non browser execute. Interaction skipped for {0}!", AtividadeId), Monitoring.EventCodes.wfmModuleError, Nothing)
            Return True
        End If

        ' Verifica se existem dados a serem editados.
        If Not itProp.EditarDestinatarios And Not itProp.EditarConteudo Then
            'Não há parâmetros editáveis 
            Return True
        End If

        If Not IsDesktopExec() Then
            Monitoring.Events.Raise(Monitoring.EventTypes.Information, "Lorvavex Email", String.Format("Interface needed on non browser execute. Interaction skipped for {0}!", AtividadeId), Monitoring.EventCodes.wfmModuleError, Nothing)
            Return True
        End If

        ' Reached only on desktop execution with recipients or content editable.
        Return False
    End Function

    ''' <summary>
    ''' Reads execution parameters from the context key "WFLExecParams"; when none are present the
    ''' run is treated as desktop.
    ''' </summary>
    Private Function IsDesktopExec() As Boolean
        Dim execParams As ExecParametros = CType(DrataVia.Library.Context.GetContextValue("WFLExecParams"), ExecParametros)
        If execParams IsNot Nothing Then
            Return (execParams.DeviceInterface = InterfaceType.Desktop)
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Runs with an empty executeParams so the stored configuration is used, passing ItemInfo as
    ''' item parameters. Because MontaeEnvia returns True even when it logs or schedules a retry,
    ''' EmAndamento comes mainly from ExecItem finding no configuration or catching an exception.
    ''' </summary>
    Public Function ExecMethod(ByRef ExecParams As ExecParametros) As RetornoAtividade Implements IWFLBlindExec.ExecMethod

        Dim result As Boolean = ExecItem(ExecParams.ItemInfo.AtividadeId,
                                    ExecParams.ItemInfo.EtapaItem.Id,
                                    ExecParams.ItemInfo.ItemProcesso.Id,
                                    ExecParams.UserId,
                                    String.Empty,
                                    ExecParams.ItemInfo)

        If result Then
            Return RetornoAtividade.Concluir
        Else
            Return RetornoAtividade.EmAndamento
        End If

    End Function
    ''' <summary>
    ''' The item is stored first because TrataRegionalization and btnok_Click read it from
    ''' ViewState.
    ''' </summary>
    Public Sub Initialize(ByVal Item As ItemParametro, ByVal ParamId As Integer) Implements IWFLModule.Initialize
        ItemParametros = Item
        'Loads activity information
        Dim itProp As Objects.Email = Domain.Email.GetInfo(Item.AtividadeId)
        ' Without a configuration the failure is logged with activity and item names, and the
        ' activity stays in progress (EmAndamento).
        If (itProp Is Nothing) OrElse (itProp.AtividadeId < 1) Then
            Dim atv As Atividade = Configuration.Atividade.GetInfo(Item.AtividadeId)
            Monitoring.Events.Raise(Monitoring.EventTypes.Information, "WFWorkflow Execution",
                                    "Email information not found : " & atv.Nome & " - Item : " & Item.ItemProcesso.Item.Nome, Monitoring.EventCodes.wfmModuleError, Nothing)
            RaiseEvent ReturnItem(RetornoAtividade.EmAndamento, New List(Of Integer))
            Return
        End If
        ' MontaeEnvia rewrites fields of the Email it receives, so sending works on this copy
        ' instead of on itProp.
        Dim noneditPropEmail As New Objects.Email With {
            .Anexos = itProp.Anexos,
            .AtividadeId = itProp.AtividadeId,
            .Destinatarios = itProp.Destinatarios,
            .DestinatariosCopia = itProp.DestinatariosCopia,
            .DestinatariosCopiaOculta = itProp.DestinatariosCopiaOculta,
            .EditarConteudo = itProp.EditarConteudo,
            .EditarDestinatarios = itProp.EditarDestinatarios,
            .Sender = itProp.Sender,
            .PlainText = itProp.PlainText,
            .Texto = itProp.Texto,
            .Titulo = itProp.Titulo
        }

        'if neither destinations nor content should be edited execute
        If noneditPropEmail.EditarDestinatarios = False AndAlso noneditPropEmail.EditarConteudo = False Then
            ' Nothing to edit, so the email is sent immediately as the current user and the
            ' control is never filled.
            If MontaeEnvia(noneditPropEmail, ValdaRex.Management.Settings.CurrentUser.Id, ItemParametros.ItemProcesso.Id, ItemParametros.EtapaItem.Id, ItemParametros.Etapa.Id, Item.AtividadeId, ItemParametros) Then
                RaiseEvent ReturnItem(RetornoAtividade.Concluir, New List(Of Integer))
            Else
                RaiseEvent ReturnItem(RetornoAtividade.EmAndamento, New List(Of Integer))
            End If
            Return
        End If

        ' From here the control is prepared for editing: captions, resolved recipients, and the
        ' body in the editor.
        TrataRegionalization()
        'recover destination names from informed access list and fills related labels
        Dim sList As String = Services.Tools.GetDestinatariosEmail(Item, itProp.Destinatarios)
        ' Resolved lists are semicolon separated; a space is added for display, e.g. "a@x;b@y"
        ' shows as "a@x; b@y", and btnok_Click strips the spaces again.
        If Not String.IsNullOrWhiteSpace(sList) Then
            sList = sList.Replace(";", "; ")
        End If
        lbldest.Text = sList

        ' Copy and blind-copy labels are filled only when those lists are configured; otherwise
        ' they keep their markup text.
        If Not String.IsNullOrWhiteSpace(itProp.DestinatariosCopia) Then
            sList = Services.Tools.GetDestinatariosEmail(Item, itProp.DestinatariosCopia)
            If Not String.IsNullOrWhiteSpace(sList) Then
                sList = sList.Replace(";", "; ")
            End If
            lblDestCopy.Text = sList
        End If

        If Not String.IsNullOrWhiteSpace(itProp.DestinatariosCopiaOculta) Then
            sList = Services.Tools.GetDestinatariosEmail(Item, itProp.DestinatariosCopiaOculta)
            If Not String.IsNullOrWhiteSpace(sList) Then
                sList = sList.Replace(";", "; ")
            End If
            lblDestHiddenCopy.Text = sList
        End If

        'recovers content with dynamic fields replaced and shows it on editor
        HTMLContent.Content = Services.Tools.TrataCamposDinamicos(itProp.Texto, Item)
        ' The body is shown with dynamic fields already replaced; snippets are cleared and XHTML
        ' conversion is turned off so the editor does not rewrite the HTML it was given.
        HTMLContent.ClearInterfaceSnippets()
        HTMLContent.DisableFilter(Telerik.Web.UI.EditorFilters.ConvertToXhtml)

        'Display infos as defined on configuration 
        pnldestination.Visible = itProp.EditarDestinatarios
        ' Each panel follows its configuration flag, so recipients and message can be editable
        ' independently.
        pnlMensagem.Visible = itProp.EditarConteudo

    End Sub

    ''' <summary>
    ''' Sets captions from the glossary; the "sendmail" text receives the activity name as its {0}
    ''' argument.
    ''' </summary>
    Private Sub TrataRegionalization()
        Dim atv As Atividade = Configuration.Atividade.GetInfo(ItemParametros.AtividadeId)
        lbltitulo.Text = String.Format(MngGlossary.GetText("sendmail"), atv.Nome)
        lbltitdest.Text = MngGlossary.GetText("sendto")
        lblTitDestCopy.Text = MngGlossary.GetText("sendtocc")
        lblTitDestHiddenCopy.Text = MngGlossary.GetText("sendtobcc")
        lblmensagem.Text = MngGlossary.GetText("message")
        btnok.Text = DrataVia.Globalization.Glossary.GetText("ok", Nothing)
    End Sub


    ''' <summary>
    ''' Reloads the configuration from storage rather than from ViewState, then takes the body from
    ''' the editor and builds each recipient list from its resolved label plus any addresses typed
    ''' by the user.
    ''' </summary>
    Private Sub btnok_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnok.Click
        Try
            Dim itProp As Objects.Email = Domain.Email.GetInfo(ItemParametros.AtividadeId)
            Dim noneditPropEmail As New Objects.Email With {
                .Anexos = itProp.Anexos,
                .AtividadeId = itProp.AtividadeId,
                .Destinatarios = itProp.Destinatarios,
                .DestinatariosCopia = itProp.DestinatariosCopia,
                .DestinatariosCopiaOculta = itProp.DestinatariosCopiaOculta,
                .EditarConteudo = itProp.EditarConteudo,
                .EditarDestinatarios = itProp.EditarDestinatarios,
                .Sender = itProp.Sender,
                .PlainText = itProp.PlainText,
                .Texto = itProp.Texto,
                .Titulo = itProp.Titulo
            }

            'fill notedit text body
            noneditPropEmail.Texto = GetEmailHtml()

            ' A leading semicolon is added only when extra addresses were typed, so joining with
            ' the label text still gives a semicolon-separated list.
            Dim SemiColon As String = String.Empty
            Dim SemiColonCopy As String = String.Empty
            Dim SemiColonHCopy As String = String.Empty

            If Not String.IsNullOrWhiteSpace(txtdestinatarios.Text) Then
                SemiColon = ";" & txtdestinatarios.Text
            End If

            If Not String.IsNullOrWhiteSpace(txtDestinatariosCopy.Text) Then
                SemiColonCopy = ";" & txtDestinatariosCopy.Text
            End If

            If Not String.IsNullOrWhiteSpace(txtDestinatariosHiddenCopy.Text) Then
                SemiColonHCopy = ";" & txtDestinatariosHiddenCopy.Text
            End If

            'fill recipients 
            noneditPropEmail.Destinatarios = lbldest.Text.Replace(" ", String.Empty) & SemiColon
            ' Example: label "a@x; b@y" becomes "a@x;b@y", plus typed "c@z" gives "a@x;b@y;c@z". A
            ' label ending in ";" would give ";;", which the Replace collapses. An empty label
            ' leaves a leading ";", which MontaeEnvia skips as a blank entry.
            noneditPropEmail.Destinatarios = noneditPropEmail.Destinatarios.Replace(";;", ";")
            noneditPropEmail.DestinatariosCopia = lblDestCopy.Text.Replace(" ", String.Empty) & SemiColonCopy
            noneditPropEmail.DestinatariosCopia = noneditPropEmail.DestinatariosCopia.Replace(";;", ";")

            noneditPropEmail.DestinatariosCopiaOculta = lblDestHiddenCopy.Text.Replace(" ", String.Empty) & SemiColonHCopy
            noneditPropEmail.DestinatariosCopiaOculta = noneditPropEmail.DestinatariosCopiaOculta.Replace(";;", ";")

            ' MontaeEnvia resolves these lists again through GetDestinatariosEmail with the same
            ' item parameters before building the message.
            If MontaeEnvia(noneditPropEmail, ValdaRex.Management.Settings.CurrentUser.Id, ItemParametros.ItemProcesso.Id, ItemParametros.EtapaItem.Id, ItemParametros.Etapa.Id, ItemParametros.AtividadeId, ItemParametros) Then
                RaiseEvent ReturnItem(RetornoAtividade.Concluir, New List(Of Integer))
            Else
                RaiseEvent ReturnItem(RetornoAtividade.EmAndamento, New List(Of Integer))
            End If
        Catch ex As Exception
            ' Any failure is logged with item name, ids and counter, and the activity is left in
            ' progress instead of the exception reaching the page.
            Dim sMsg As New StringBuilder
            sMsg.AppendLine("WFWorkflow Module Error")
            sMsg.AppendFormat("ItemName : {0} ", ItemParametros.ItemProcesso.Item.Nome)
            sMsg.AppendFormat("ItemWorkflowID : {0} ", ItemParametros.ItemProcesso.Item.Id)
            sMsg.AppendFormat("ItemProcessoID : {0} ", ItemParametros.ItemProcesso.Id)
            sMsg.AppendFormat("CounterID : {0} ", ItemParametros.ItemProcesso.CounterId)
            sMsg.AppendLine()
            sMsg.AppendLine(ex.ToString)
            Monitoring.Events.Raise(Monitoring.EventTypes.Warning, "WFWorkflow Email Module", sMsg.ToString, Monitoring.EventCodes.wfmModuleError, Nothing)
            RaiseEvent ReturnItem(RetornoAtividade.EmAndamento, New List(Of Integer))
        End Try
    End Sub

    ''' <summary>
    ''' Moves every &lt;style ...&lt;/style&gt; block to the front of the body. The 8 added to iEnd
    ''' is the length of "&lt;/style&gt;". Example:
    ''' "&lt;p&gt;a&lt;/p&gt;&lt;style&gt;x&lt;/style&gt;" gives iStart 8 and iEnd 16, so 16
    ''' characters are cut out, and the result is "&lt;style&gt;x&lt;/style&gt;", a CRLF, then
    ''' "&lt;p&gt;a&lt;/p&gt;".
    ''' </summary>
    Private Function GetEmailHtml() As String
        'Removes internal CSS style from email text
        Dim iStart As Integer = HTMLContent.Content.IndexOf("<style", System.StringComparison.InvariantCultureIgnoreCase)
        Dim iEnd As Integer = 0
        Dim sStyle As String = String.Empty
        While iStart > -1
            iEnd = HTMLContent.Content.IndexOf("</style", System.StringComparison.InvariantCultureIgnoreCase)
            sStyle = sStyle & HTMLContent.Content.Substring(iStart, iEnd + 8 - iStart)
            HTMLContent.Content = HTMLContent.Content.Remove(iStart, iEnd + 8 - iStart)
            iStart = (HTMLContent.Content.IndexOf("<style", System.StringComparison.InvariantCultureIgnoreCase))
        End While
        'Appends editor content after the extracted styles
        If Not HTMLContent.Text.StartsWith(vbCrLf) Then
            ' A CRLF separates the styles from the content unless the editor text already starts
            ' with one.
            sStyle = sStyle & vbCrLf
        End If
        sStyle = sStyle & HTMLContent.Content
        Return sStyle
    End Function

    ''' <summary>
    ''' Resolves dynamic fields and recipients, applies an optional template, builds the MailMessage
    ''' with deduplicated recipients and attachments, sends it, and writes item history. It changes
    ''' the email passed in. Every path returns True: format errors are only logged, and other
    ''' errors are logged and, when itemParams exists, rescheduled.
    ''' </summary>
    Private Shadows Function MontaeEnvia(ByVal email As Objects.Email, ByVal UserId As Integer, ByVal itemProcessoId As Integer, ByVal etapaItemId As Integer, ByVal etapaId As Integer, ByVal atividadeId As Integer, ByVal itemParams As ItemParametro) As Boolean


        ' Loaded before the Try because attachments, history and the retry action all use it.
        Dim iPr As IWItemProcesso = Services.ItemProcesso.GetInfo(itemProcessoId)
        Try
            'Prepare parameters before create and send MailMessage
            'Replaces dynamic tokens with real recipient information
            If itemParams IsNot Nothing Then
                ' Runs only when item parameters are given; ExecItem passes its own ItemParametro
                ' when it loaded a prepared email, so those fields are resolved here a second
                ' time.
                email.Texto = Services.Tools.TrataCamposDinamicos(email.Texto, itemParams)
                email.Titulo = Services.Tools.TrataCamposDinamicos(email.Titulo, itemParams)
                email.Sender = Services.Tools.TrataCamposDinamicos(email.Sender, itemParams)

                email.Destinatarios = Services.Tools.GetDestinatariosEmail(itemParams, email.Destinatarios)

                If Not String.IsNullOrWhiteSpace(email.DestinatariosCopia) Then
                    email.DestinatariosCopia = Services.Tools.GetDestinatariosEmail(itemParams, email.DestinatariosCopia)
                End If

                If Not String.IsNullOrWhiteSpace(email.DestinatariosCopiaOculta) Then
                    email.DestinatariosCopiaOculta = Services.Tools.GetDestinatariosEmail(itemParams, email.DestinatariosCopiaOculta)
                End If
            End If

            ' Recupera eventual template a ser utilizado
            Dim oAt = Configuration.Atividade.GetInfo(atividadeId)
            If oAt IsNot Nothing Then
                ' The activity setting "EmailTemplate" names a file under
                ' WFResources\Templates\Process\Emails in the physical root. The template is used
                ' only if the file exists, is not blank and contains ##EMAILTEXT##, which is
                ' replaced by the body; otherwise the body is sent unchanged.
                If Not String.IsNullOrWhiteSpace(oAt.LeConfiguracao("EmailTemplate", "")) Then
                    Dim sTemp As String = System.IO.Path.Combine(ValdaRex.Management.Settings.AppSettings.Paths.RootPhysical, "WFResources\Templates\Process\Emails\", oAt.LeConfiguracao("EmailTemplate", ""))
                    If System.IO.File.Exists(sTemp) Then
                        Dim sHtml As String = Library.Files.ReadFile(sTemp)
                        If Not String.IsNullOrWhiteSpace(sHtml) AndAlso sHtml.Contains("##EMAILTEXT##") Then
                            email.Texto = sHtml.Replace("##EMAILTEXT##", email.Texto)
                        End If
                    End If
                End If
            End If

            'Create new instance of MailMessage 
            Dim Message As New MailMessage

            'checks if list contains duplicated items
            Dim sDestinatarios() As String = email.Destinatarios.Split(CChar(";"))
            ' Entries are trimmed and compared exactly, so "a@x; a@x ;A@x" yields "a@x" and "A@x".
            ' MailAddressCollection.Add raises FormatException for a malformed address, which the
            ' first Catch handles.
            Dim CheckedList As New List(Of String)
            For i As Integer = 0 To UBound(sDestinatarios)
                If (Not String.IsNullOrWhiteSpace(sDestinatarios(i))) AndAlso (Not CheckedList.Contains(sDestinatarios(i).Trim)) Then
                    CheckedList.Add(sDestinatarios(i).Trim)
                End If
            Next

            'fills destinations with non duplicated items
            For i As Integer = 0 To CheckedList.Count - 1
                Message.To.Add(CheckedList(i))
            Next

            Dim sCopyList() As String

            ' Copy and blind-copy lists are deduplicated only within themselves, so one address
            ' may still appear in To and CC.
            If Not String.IsNullOrWhiteSpace(email.DestinatariosCopia) Then
                sCopyList = email.DestinatariosCopia.Split(CChar(";"))
                Dim CopyCheckedList As New List(Of String)
                For i As Integer = 0 To UBound(sCopyList)
                    If (Not String.IsNullOrWhiteSpace(sCopyList(i))) AndAlso (Not CopyCheckedList.Contains(sCopyList(i).Trim)) Then
                        CopyCheckedList.Add(sCopyList(i).Trim)
                    End If
                Next
                For i As Integer = 0 To CopyCheckedList.Count - 1
                    Message.CC.Add(CopyCheckedList(i))
                Next
            End If

            If Not String.IsNullOrWhiteSpace(email.DestinatariosCopiaOculta) Then
                sCopyList = email.DestinatariosCopiaOculta.Split(CChar(";"))
                Dim CopyCheckedList As New List(Of String)
                For i As Integer = 0 To UBound(sCopyList)
                    If (Not String.IsNullOrWhiteSpace(sCopyList(i))) AndAlso (Not CopyCheckedList.Contains(sCopyList(i).Trim)) Then
                        CopyCheckedList.Add(sCopyList(i).Trim)
                    End If
                Next
                For i As Integer = 0 To CopyCheckedList.Count - 1
                    Message.Bcc.Add(CopyCheckedList(i))
                Next
            End If

            ' The stored list names attachments by activity id or alias and is matched against the
            ' attachments of this item, process and subprocess; itemParams.SubProcessId is read
            ' here, so this branch needs itemParams.
            If Not email.Anexos = "" Then
                Dim anexos As New List(Of String)
                anexos = CType(DrataVia.Library.Objects.GetObjectFromString(anexos.GetType, System.Configuration.SettingsSerializeAs.Binary, email.Anexos), List(Of String))
                Dim lstAnexos As IEnumerable(Of IWAnexo) = Services.ItemWorkflow.Anexo.List(iPr.Item.Id, iPr.ProcessoId, itemParams.SubProcessId, True, True)
                If lstAnexos IsNot Nothing Then
                    Dim oAnx As AnexoItem
                    Dim LstAttachments As New ArrayList

                    For Each oAnx In lstAnexos
                        ' First pass matches by activity id, or by alias for any type except form
                        ' fields. Each match removes its name from anexos so a name is attached
                        ' once. Example: {"15", "Contrato"} attaches the attachment of activity 15
                        ' and the one whose alias is "Contrato".
                        If anexos.Contains(oAnx.AtividadeId.ToString) Then
                            LstAttachments.Add(oAnx)
                            anexos.Remove(oAnx.AtividadeId.ToString)
                        ElseIf anexos.Contains(oAnx.AliasAtiv) And Not oAnx.TipoAnexo = TipoAnexo.CampoDeFormulario Then
                            LstAttachments.Add(oAnx)
                            anexos.Remove(oAnx.AliasAtiv)
                        End If
                    Next

                    ' Names left over are matched by alias with no type restriction. An attachment
                    ' without a file name gets its content written as DataAttachment<Id>.xml in
                    ' the item folder, and that name is set so the loop below can build its path.
                    If anexos.Count > 0 Then


                        For Each oAnx In lstAnexos
                            If anexos.Contains(oAnx.AliasAtiv) Then
                                Dim aName As String
                                If String.IsNullOrWhiteSpace(oAnx.NomeArquivo) Then
                                    aName = Services.ItemWorkflow.GetItemPath(iPr.Item, True) & "DataAttachment" & oAnx.Id & ".xml"
                                    Library.Files.WriteFile(aName, oAnx.Content)
                                    oAnx.NomeArquivo = "DataAttachment" & oAnx.Id & ".xml"
                                End If
                                LstAttachments.Add(oAnx)
                                anexos.Remove(oAnx.AliasAtiv)
                            End If
                        Next
                    End If

                    ' Attachments are added to email
                    Dim ap As EmailAttachmentProviderBase = EmailAttachmentProviderBase.GetProvider
                    ' The path is the item folder plus the file name; a configured provider may
                    ' supply the attachment, otherwise the file is attached directly.
                    For Each oAnx In LstAttachments
                        Dim sAttachment As String = Services.ItemWorkflow.GetItemPath(iPr.Item, True) & oAnx.NomeArquivo
                        If ap IsNot Nothing AndAlso ap.ProcessAttachment(sAttachment, ModuleGuid, atividadeId) IsNot Nothing Then
                            Message.Attachments.Add(ap.ProcessAttachment(sAttachment, ModuleGuid, atividadeId))
                        Else
                            Message.Attachments.Add(New Net.Mail.Attachment(sAttachment))
                        End If
                    Next
                End If
            End If

            ' The From address is set only when a sender is configured; otherwise it is left to
            ' the sending library.
            If Not String.IsNullOrWhiteSpace(email.Sender) Then
                Message.From = New MailAddress(email.Sender)
            End If

            'Sets Item subject
            Message.Subject = email.Titulo.Replace(vbCrLf, " ")
            ' The subject has CRLFs replaced by spaces, and the body is always sent as HTML.
            Message.IsBodyHtml = True

            'eventual editable content with line breaks replaced
            Message.Body = Tools.ReplaceVBCRLF(email.Texto)
            ' Every message from this module is sent with high priority.
            Message.Priority = MailPriority.High

            'use WFL Email methods to send message
            If Not Library.Email.SendEmail(Message) Then
                'throws an exception in case of unsent email
                Throw New Exception("E-mail not send. SMTP error, check application log.")
            End If

            'Item Log (IWItemProcesso)
            Dim sMsg As String = String.Format(MngGlossary.GetText("emailsent"), String.Format("{0} [{1}]", email.Titulo, email.Destinatarios))
            ' History is written through the item parameters when available, otherwise from the
            ' stage item looked up by etapaItemId with the given stage, process item and user.
            If itemParams IsNot Nothing Then
                DrataVia.WFWorkflow.Services.ItemWorkflow.Historico.Create(itemParams, sMsg, HistoryLogLevel.Detail)
            Else
                DrataVia.WFWorkflow.Services.ItemWorkflow.Historico.Create(DrataVia.WFWorkflow.Services.ItemProcesso.EtapaItem.GetInfo(etapaItemId), iPr, sMsg, HistoryLogLevel.Detail, ComponenteProcesso.Nenhum, etapaId, itemProcessoId, UserId)
            End If
            Return True
        Catch exF As FormatException
            ' Format errors such as a malformed address are logged as warnings and still return
            ' True, without scheduling a retry.
            Monitoring.Events.Raise(Monitoring.EventTypes.Warning, "Email format error", exF.ToString, Monitoring.EventCodes.wfmModuleAsyncError)
            Return True
        Catch ex As Exception
            ' Other errors are logged; with item parameters a ModuloAsync action is created for
            ' immediate execution, with the stage item id negated and a parameter made of the
            ' activity id, a separator character and the JSON from PrepareExec.
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "WFWorkflow.Email.Send", ex.ToString & vbCrLf & "<br />Message scheduled for asynchronous process", Monitoring.EventCodes.wfmModuleError)
            ' context is not provided if scheduled item processed on event queue
            If itemParams IsNot Nothing Then
                PrepareExec(itemParams)
                Services.ItemProcesso.AcaoItem.Create(New AcaoItem With
                {
                             .EtapaItemId = -1 * etapaItemId,
                             .Execucao = Now,
                             .ItemProcessoId = iPr.Id,
                             .Loop = False,
                             .Nome = String.Format("Email Retry [{0}]", itemParams.AtividadeId),
                             .Parametro = String.Format("{0}þ{1}", itemParams.AtividadeId, PrepareExec(itemParams)),
                             .PrazoId = 0,
                             .Tipo = TipoAcao.ModuloAsync
                         })
            End If
            ' True is returned even after a failure, so the caller treats the activity as
            ' finished.
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Executa a acao do item
    ''' </summary>
    ''' <param name="atividadeId"></param>
    ''' <param name="etapaItemId"></param>
    ''' <param name="itemProcessoId"></param>
    ''' <param name="userId"></param>
    ''' <param name="executeParams">Parametros de execucao</param>
    Public Sub ExecMethod(atividadeId As Integer, ByVal etapaItemId As Integer, itemProcessoId As Integer, userId As Integer, ByVal executeParams As String) Implements IWFLDueExec.ExecMethod
        ' Scheduled entry point: no item parameters are available, so executeParams carries any
        ' prepared email.
        ExecItem(atividadeId, etapaItemId, itemProcessoId, userId, executeParams, Nothing)
    End Sub

    ''' <summary>
    ''' Loads the stored configuration, resolves dynamic fields and all recipient lists for
    ''' itemParams, and serializes the result to JSON; ExecItem recognizes this by its leading "{".
    ''' ExecItem resolves the recipient lists again with True as the third argument.
    ''' </summary>
    Public Function PrepareExec(ByRef itemParams As ItemParametro) As String Implements IWFLDueExec.PrepareExec
        'Loads activity information
        Dim itProp As Objects.Email = Domain.Email.GetInfo(itemParams.AtividadeId)

        Dim noneditPropEmail As New Objects.Email With {
            .Anexos = itProp.Anexos,
            .AtividadeId = itProp.AtividadeId,
            .Destinatarios = itProp.Destinatarios,
            .DestinatariosCopia = itProp.DestinatariosCopia,
            .DestinatariosCopiaOculta = itProp.DestinatariosCopiaOculta,
            .EditarConteudo = itProp.EditarConteudo,
            .EditarDestinatarios = itProp.EditarDestinatarios,
            .Sender = itProp.Sender,
            .PlainText = itProp.PlainText,
            .Texto = itProp.Texto,
            .Titulo = itProp.Titulo
        }

        noneditPropEmail.Texto = Services.Tools.TrataCamposDinamicos(noneditPropEmail.Texto, itemParams)
        noneditPropEmail.Titulo = Services.Tools.TrataCamposDinamicos(noneditPropEmail.Titulo, itemParams)
        noneditPropEmail.Sender = Services.Tools.TrataCamposDinamicos(noneditPropEmail.Sender, itemParams)
        noneditPropEmail.Destinatarios = Services.Tools.GetDestinatariosEmail(itemParams, noneditPropEmail.Destinatarios, False)

        If Not String.IsNullOrWhiteSpace(noneditPropEmail.DestinatariosCopia) Then
            noneditPropEmail.DestinatariosCopia = Services.Tools.GetDestinatariosEmail(itemParams, noneditPropEmail.DestinatariosCopia, False)
        End If

        If Not String.IsNullOrWhiteSpace(noneditPropEmail.DestinatariosCopiaOculta) Then
            noneditPropEmail.DestinatariosCopiaOculta = Services.Tools.GetDestinatariosEmail(itemParams, noneditPropEmail.DestinatariosCopiaOculta, False)
        End If

        ' prepare params

        Return Newtonsoft.Json.JsonConvert.SerializeObject(noneditPropEmail)
    End Function

    ''' <summary>
    ''' Returns False when no configuration exists or an exception is caught; otherwise returns what
    ''' MontaeEnvia returns.
    ''' </summary>
    Private Function ExecItem(atividadeId As Integer, ByVal etapaItemId As Integer, itemProcessoId As Integer, userId As Integer, ByVal executeParams As String, ByVal itemParams As ItemParametro) As Boolean
        Dim iPr As IWItemProcesso = Services.ItemProcesso.GetInfo(itemProcessoId)

        Try
            ' Retry actions store the stage item id negated, so it is made positive again before
            ' the lookup.
            If etapaItemId < 0 Then etapaItemId = etapaItemId * -1

            Dim etIt As EtapaItem = Services.ItemProcesso.EtapaItem.GetInfo(etapaItemId, Nothing)

            Dim itProp As Objects.Email = Domain.Email.GetInfo(atividadeId)
            If (itProp Is Nothing) OrElse (itProp.AtividadeId < 1) Then
                Dim atv As Atividade = Configuration.Atividade.GetInfo(atividadeId)
                Monitoring.Events.Raise(Monitoring.EventTypes.Information, "WFWorkflow Execution",
                                        "Email information not found : " & atv.Nome & " - Item : " & iPr.Item.Nome, Monitoring.EventCodes.wfmModuleError, Nothing)
                Return False
            End If

            ' An empty EtapaItem keeps etIt.EtapaId usable when the lookup returns nothing.
            If etIt Is Nothing Then
                etIt = New EtapaItem
            End If

            ' With executeParams the prepared email replaces the stored configuration and the
            ' itemParams argument is ignored; a new ItemParametro is built from the process item
            ' and stage item instead.
            If Not String.IsNullOrWhiteSpace(executeParams) Then
                'params exists, loads it into the object
                If executeParams.StartsWith("{") Then
                    ' A leading "{" marks JSON from PrepareExec; any other text is read as a
                    ' binary-serialized Email.
                    itProp = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Objects.Email)(executeParams)
                Else
                    itProp = CType(DrataVia.Library.Objects.GetObjectFromString(itProp.GetType, System.Configuration.SettingsSerializeAs.Binary, executeParams), Objects.Email)
                End If

                Dim ip As New ItemParametro(Services.ItemProcesso.GetInfo(itemProcessoId), etIt, Nothing, Nothing)

                itProp.Destinatarios = Services.Tools.GetDestinatariosEmail(ip, itProp.Destinatarios, True)

                If Not String.IsNullOrWhiteSpace(itProp.DestinatariosCopia) Then
                    itProp.DestinatariosCopia = Services.Tools.GetDestinatariosEmail(ip, itProp.DestinatariosCopia, True)
                End If

                If Not String.IsNullOrWhiteSpace(itProp.DestinatariosCopiaOculta) Then
                    itProp.DestinatariosCopiaOculta = Services.Tools.GetDestinatariosEmail(ip, itProp.DestinatariosCopiaOculta, True)
                End If

                Return MontaeEnvia(itProp,
                                   userId, itemProcessoId, etapaItemId, etIt.EtapaId, atividadeId, ip)
            End If

            ' Without executeParams the stored configuration is sent with the caller's itemParams,
            ' which may be Nothing.
            Return MontaeEnvia(itProp, userId, itemProcessoId, etapaItemId, etIt.EtapaId, atividadeId, itemParams)
        Catch ex As Exception
            ' Logs every argument, the available ids from itemParams and the process item details,
            ' then reports failure as False.
            Dim sMsg As New StringBuilder
            Dim sParamMsg As New StringBuilder
            sMsg.AppendLine("WFWorkflow File Module Error")
            sMsg.AppendFormat("ExecItem(atividadeId : {0}", atividadeId)
            sMsg.AppendFormat(", etapaItemId : {0}", etapaItemId)
            sMsg.AppendFormat(", itemProcessoId : {0}", itemProcessoId)
            sMsg.AppendFormat(", userId : {0}", userId)
            sMsg.AppendFormat(", executeParams : ""{0}""", If(executeParams, "{null}"))
            sMsg.AppendFormat(", etapaItemId : {0}", etapaItemId)
            If itemParams IsNot Nothing Then
                sParamMsg.Append("{ ")
                sParamMsg.AppendFormat("AtividadeId: {0}", itemParams.AtividadeId)
                If itemParams.Etapa IsNot Nothing Then
                    sParamMsg.AppendFormat(", Etapa.Id: {0}", itemParams.Etapa.Id)
                End If
                If itemParams.EtapaItem IsNot Nothing Then
                    sParamMsg.AppendFormat(", EtapaItem.Id: {0}", itemParams.EtapaItem.Id)
                End If
                If itemParams.ItemProcesso IsNot Nothing Then
                    sParamMsg.AppendFormat(", ItemProcesso.Id: {0}", itemParams.ItemProcesso.Id)
                End If
                If itemParams.Processo IsNot Nothing Then
                    sParamMsg.AppendFormat(", Processo.Id: {0}", itemParams.Processo.Id)
                End If
                sParamMsg.Append(" }")
            Else
                sParamMsg.Append("{null}")
            End If
            sMsg.AppendFormat(", itemParams : {0} ) ", sParamMsg.ToString)

            If iPr IsNot Nothing Then
                If iPr.Item IsNot Nothing Then
                    sMsg.AppendFormat("ItemName : {0} ", iPr.Item.Nome)
                    sMsg.AppendFormat("ItemWorkflowID : {0} ", iPr.Item.Id)
                End If
                sMsg.AppendFormat("ItemProcessoID : {0} ", iPr.Id)
                sMsg.AppendFormat("CounterID : {0} ", iPr.CounterId)
            End If
            sMsg.AppendLine(String.Empty)
            sMsg.AppendLine(ex.ToString)

            Monitoring.Events.Raise(Monitoring.EventTypes.Warning, "WFWorkflow Email Module", sMsg.ToString, Monitoring.EventCodes.wfmModuleError, Nothing)
            Return False
        End Try
    End Function
End Class
End Namespace
