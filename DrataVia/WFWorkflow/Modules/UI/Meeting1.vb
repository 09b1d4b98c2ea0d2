' Runs a workflow activity that sends a meeting invite by email: it stores a per-activity Email
' configuration, and at run time either sends the invite at once or shows a form where the user
' edits recipients, dates, location and message first. The Email's Texto holds an XML CONFIG
' element with DTSTART, DTEND, LOCATION and TEXT children; Initialize loads it into the form,
' btnok_Click rebuilds it from the form, and MontaeEnvia parses it, checks the dates and passes
' everything to EnviaInvite, which builds a message with an HTML view and a text/calendar view.
' Initialize must run first, because it saves the ItemParametro in ViewState for the postback that
' btnok_Click handles. hidValue carries per-field mode flags from Initialize through
' FieldsVisibility to btnok_Click. Deferred runs use PrepareExec to produce a binary snapshot,
' which ExecItem later deserializes and sends.
Imports DrataVia.ValdaRex.Management
Imports System.Web.UI.WebControls
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services.UI
Imports WFL = DrataVia.WFWorkflow


Namespace WFWorkflow.Modules.UI


    Partial Class Meeting1
        Inherits LorvavexComponentFactory
        Implements Interfaces.IWFLModule, Interfaces.IWFLBlindExec, Interfaces.IWFLDueExec


        ''' <summary>
        ''' Raised by Initialize and btnok_Click with Sucesso or ErroExecucao; every raise in this
        ''' class passes an empty list of generated items.
        ''' </summary>
        Public Event ReturnItem(returnCode As Constantes.RetornoAtividade, itensGerados As List(Of Integer)) Implements Interfaces.IWFLModule.ReturnItem

#Region " Properties "

        ''' <summary>
        ''' Fixed identifier returned through IWFLModule; it is the same for every instance.
        ''' </summary>
        Public ReadOnly Property ModuleGuid As String Implements Interfaces.IWFLModule.ModuleGuid
            Get
                Return "BAD3B0FA-515E-4217-8945-47D9D0E1A2E6"
            End Get
        End Property


        ''' <summary>
        ''' Always reports the module as interactive; whether a given activity really needs the form
        ''' is decided per activity by BlindExecute and by the edit flags checked in Initialize.
        ''' </summary>
        Public ReadOnly Property IsInteractive As Boolean Implements Interfaces.IWFLModule.IsInteractive
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Kept in ViewState instead of a field so it survives the postback: Initialize sets it,
        ''' and btnok_Click, TrataRegionalization and the click handler's error log read it on the
        ''' later request. If Initialize did not run for this page, the getter returns Nothing.
        ''' </summary>
        Private Property ItemParametros As Execucao.ItemParametro
            Get
                Return ViewState("ItemParametros")
            End Get
            Set(value As Execucao.ItemParametro)
                ViewState.Add("ItemParametros", value)
            End Set
        End Property

#End Region

#Region " Interfaces IWFLModule `Methods "

        ''' <summary>
        ''' Any exception from the delete is swallowed, so the caller only ever sees it as a False
        ''' result.
        ''' </summary>
        Public Function DeleteItem(AtividadeId As Integer) As Boolean Implements Interfaces.IWFLModule.DeleteItem
            Try
                Domain.Email.Delete(AtividadeId)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Serializes the stored Email with the library's default format, the same format
        ''' CreateEmailItem reads back in GravaConfig, so the two round-trip.
        ''' </summary>
        Public Function RecuperaConfig(AtividadeId As Integer) As String Implements Interfaces.IWFLModule.RecuperaConfig
            Return Library.Objects.ConvertObjectToString(Domain.Email.GetInfo(AtividadeId))
        End Function

        ''' <summary>
        ''' Returns Nothing, not an empty sequence, so callers get no related items and must handle
        ''' Nothing.
        ''' </summary>
        Public Function RelatedItems(atividadeId As Integer) As IEnumerable(Of RelatedItemsInfo) Implements Interfaces.IWFLModule.RelatedItems
            Return Nothing
        End Function

        ''' <param name="importIdentifier">Eventual identifier of import process</param>
        ''' <param name="atividadeId">Original Exported Activity Identifier (for importing) or current configuration activityId</param>
        Public Sub GravaConfig(importIdentifier As String, processoId As Integer, atividadeId As Integer, configuracao As String, updateValue As Boolean) Implements Interfaces.IWFLModule.GravaConfig
            ' Builds the Email from the serialized configuration, with ids remapped for an import.
            ' It updates only when updateValue is set and a record with a positive AtividadeId
            ' already exists; otherwise it creates. For example, updateValue True with GetInfo
            ' returning Nothing falls through to Create.
            Dim nItem As WFL.Modules.Objects.Email = CreateEmailItem(importIdentifier, atividadeId, configuracao)

            If updateValue Then
                Dim email = Domain.Email.GetInfo(atividadeId)
                If email IsNot Nothing AndAlso email.AtividadeId > 0 Then
                    Domain.Email.Update(nItem)
                    Exit Sub
                End If
            End If

            Domain.Email.Create(nItem)
        End Sub

        ''' <summary>
        ''' Deserializes with the default format, then forces AtividadeId to the given id, which
        ''' replaces whatever id the serialized copy carried. It then passes the text, title and
        ''' each of the three recipient lists through the import service under importIdentifier.
        ''' </summary>
        Private Function CreateEmailItem(importIdentifier As String, AtividadeId As Integer, Configuracao As String) As WFL.Modules.Objects.Email
            Dim nItem As WFL.Modules.Objects.Email = Library.Objects.GetObjectFromString(GetType(WFL.Modules.Objects.Email), Configuracao)
            nItem.AtividadeId = AtividadeId
            nItem.Texto = Services.Processo.Import.ReplaceActivityIds(importIdentifier, nItem.Texto)
            nItem.Titulo = Services.Processo.Import.ReplaceActivityIds(importIdentifier, nItem.Titulo)

            nItem.Destinatarios = Services.Processo.Import.ReplaceAccessList(importIdentifier, nItem.Destinatarios)
            nItem.DestinatariosCopia = Services.Processo.Import.ReplaceAccessList(importIdentifier, nItem.DestinatariosCopia)
            nItem.DestinatariosCopiaOculta = Services.Processo.Import.ReplaceAccessList(importIdentifier, nItem.DestinatariosCopiaOculta)

            ' Anexos is itself a binary-serialized List(Of String), unlike the outer
            ' configuration. Numeric entries are activity ids and are mapped through the import's
            ' Atividades mapping, other non-empty entries are copied unchanged, and empty entries
            ' are dropped. For example, ["12", "file.pdf", ""] becomes [mapped value of 12,
            ' "file.pdf"], which is serialized again as binary.
            If Not String.IsNullOrWhiteSpace(nItem.Anexos) Then
                Dim lstAttachs As New List(Of String)
                ' The list created just above only supplies the type; the deserialized list
                ' replaces it.
                lstAttachs = Library.Objects.GetObjectFromString(lstAttachs.GetType, Configuration.SettingsSerializeAs.Binary, nItem.Anexos)
                Dim lstNovosAttachs As New List(Of String)
                For x As Integer = 0 To lstAttachs.Count - 1
                    If lstAttachs(x) <> String.Empty Then
                        If (IsNumeric(lstAttachs(x))) Then
                            lstNovosAttachs.Add(Services.Processo.Import.GetMappedValue(importIdentifier, Constantes.Importacao.TipoMapeamento.Atividades, lstAttachs(x)))
                        Else
                            lstNovosAttachs.Add(lstAttachs(x))
                        End If
                    End If
                Next
                nItem.Anexos = Library.Objects.ConvertObjectToString(lstNovosAttachs, Configuration.SettingsSerializeAs.Binary)
            End If ' anexos

            Return nItem
        End Function

#End Region

        ''' <summary>
        ''' Returns True only when a stored Email exists (AtividadeId of at least 1) and neither
        ''' EditarDestinatarios nor EditarConteudo is set, so the invite can go out with no user
        ''' input. A missing record or either edit flag gives False.
        ''' </summary>
        Public Function BlindExecute(AtividadeId As Integer) As Boolean Implements Interfaces.IWFLBlindExec.BlindExecute
            Dim item As WFL.Modules.Objects.Email = Domain.Email.GetInfo(AtividadeId)
            If item Is Nothing OrElse item.AtividadeId < 1 Then
                Return False
            ElseIf Not item.EditarDestinatarios And Not item.EditarConteudo Then
                Return True
            End If
            Return False
        End Function

        Public Function ExecMethod(ByRef ExecParams As Execucao.ExecParametros) As Constantes.RetornoAtividade Implements Interfaces.IWFLBlindExec.ExecMethod
            ' Passes an empty executeParams, so ExecItem sends the stored Email and uses ItemInfo
            ' to resolve dynamic fields and recipients; the Boolean result is mapped to Sucesso or
            ' ErroExecucao.
            If ExecItem(ExecParams.ItemInfo.AtividadeId, ExecParams.ItemInfo.EtapaItem.Id, ExecParams.ItemInfo.ItemProcesso.Id, ExecParams.UserId, String.Empty, ExecParams.ItemInfo) Then
                Return Constantes.RetornoAtividade.Sucesso
            End If
            Return Constantes.RetornoAtividade.ErroExecucao
        End Function

        Public Sub Initialize(Item As Execucao.ItemParametro, ParamId As Integer) Implements Interfaces.IWFLModule.Initialize
            ' Must be the first step: TrataRegionalization, the immediate send below and the later
            ' btnok_Click postback all read ItemParametros.
            ItemParametros = Item

            Dim tmpItemProcessoId As Integer = Item.Processo.Id

            ' When no stored Email exists, a warning naming the activity and the item is logged
            ' and ErroExecucao is reported; none of the form is set up.
            Dim nItem As WFL.Modules.Objects.Email = Domain.Email.GetInfo(Item.AtividadeId)
            If nItem Is Nothing OrElse nItem.AtividadeId < 1 Then
                Dim atividade As WFL.Objects.Atividade = Services.Processo.Configuration.Atividade.GetInfo(Item.AtividadeId)
                Monitoring.Events.Raise(Monitoring.EventTypes.Warning, "WFWorkflow Execution", "Email information not found : " & atividade.Nome & " - Item : " & Item.ItemProcesso.Item.Nome, Monitoring.EventCodes.WFWorkflow_Errors, Nothing)
                RaiseEvent ReturnItem(Constantes.RetornoAtividade.ErroExecucao, New List(Of Integer))
                Exit Sub
            End If

            ' Works on a field-by-field copy of the stored Email. The same copy appears in
            ' btnok_Click and PrepareExec, so a new Email property has to be added in all three
            ' places.
            Dim myItem As New WFL.Modules.Objects.Email With
                {.Anexos = nItem.Anexos,
                .AtividadeId = nItem.AtividadeId,
                .Destinatarios = nItem.Destinatarios,
                .DestinatariosCopia = nItem.DestinatariosCopia,
                .DestinatariosCopiaOculta = nItem.DestinatariosCopiaOculta,
                .EditarConteudo = nItem.EditarConteudo,
                .EditarDestinatarios = nItem.EditarDestinatarios,
                .Sender = nItem.Sender,
                .PlainText = nItem.PlainText,
                .Texto = nItem.Texto,
                .Titulo = nItem.Titulo}
            ' When neither edit flag is set, the invite is sent at once as the current user and
            ' the result is reported; the form is never filled. Otherwise the form is prepared for
            ' editing.
            If Not myItem.EditarDestinatarios AndAlso Not myItem.EditarConteudo Then
                ' ItemParametros is passed on, so MontaeEnvia substitutes dynamic fields and
                ' resolves recipient lists itself.
                If MontaeEnvia(myItem, Settings.CurrentUser.Id, ItemParametros.ItemProcesso.Id, ItemParametros.EtapaItem.Id, ItemParametros.Etapa.Id, ItemParametros) Then
                    RaiseEvent ReturnItem(Constantes.RetornoAtividade.Sucesso, New List(Of Integer))
                    Exit Sub
                End If
                RaiseEvent ReturnItem(Constantes.RetornoAtividade.ErroExecucao, New List(Of Integer))
            Else
                ' Fills the captions from the glossary; this depends on ItemParametros having been
                ' set above.
                TrataRegionalization()

                ' The labels show the resolved recipient lists. btnok_Click later joins these
                ' label texts with the extra addresses the user typed, so the labels are also the
                ' source of the recipients that get sent.
                Me.lbldest.Text = Services.Tools.GetDestinatariosEmail(Item, myItem.Destinatarios)
                If Not String.IsNullOrWhiteSpace(myItem.DestinatariosCopia) Then
                    Me.lblDestCopy.Text = Services.Tools.GetDestinatariosEmail(Item, myItem.DestinatariosCopia)
                End If

                If Not String.IsNullOrWhiteSpace(myItem.DestinatariosCopiaOculta) Then
                    Me.lblDestHiddenCopy.Text = Services.Tools.GetDestinatariosEmail(Item, myItem.DestinatariosCopiaOculta)
                End If

                ' Empty Texto gets a skeleton CONFIG with empty children, so the
                ' Element(...).Value reads below find all four elements. A non-empty Texto must be
                ' well-formed XML with all four children, or Parse or the Value reads throw, and
                ' nothing in Initialize catches that.
                Dim myDoc As System.Xml.Linq.XElement = Nothing
                If String.IsNullOrWhiteSpace(nItem.Texto) Then
                    myDoc = <CONFIG>
                                <DTSTART></DTSTART>
                                <DTEND></DTEND>
                                <LOCATION></LOCATION>
                                <TEXT></TEXT>
                            </CONFIG>
                Else
                    myDoc = System.Xml.Linq.XElement.Parse(nItem.Texto)
                End If

                Dim dataini As String = myDoc.Element("DTSTART").Value
                Dim datafin As String = myDoc.Element("DTEND").Value
                Dim loc As String = myDoc.Element("LOCATION").Value
                ' The editor receives the TEXT content with dynamic fields already replaced.
                Me.HTMLContent.Content = Services.Tools.TrataCamposDinamicos(myDoc.Element("TEXT").Value, Item)

                ' Stored dates use the UTC form yyyyMMddTHHmmssZ. An exact parse is tried first
                ' and a general pt-BR parse as local time second. A failed TryParse sets dateVal
                ' to MinValue, and that is the signal tested next, while an empty string leaves
                ' dateVal at MaxValue because neither parse runs.
                Dim culture = New System.Globalization.CultureInfo("pt-BR")
                Dim dateVal As Date = Date.MaxValue

                If Not String.IsNullOrWhiteSpace(dataini) AndAlso Not Date.TryParseExact(dataini, "yyyyMMddTHHmmssZ", culture, System.Globalization.DateTimeStyles.AssumeUniversal, dateVal) Then
                    Date.TryParse(dataini, culture, System.Globalization.DateTimeStyles.AssumeLocal, dateVal)
                End If

                ' A non-empty start that neither parse accepts is treated as free text: the flag
                ' becomes "11;" and the raw text goes into txtConInicDate. Otherwise the flag is
                ' "00;" and a parsed start is shown as dd/MM/yyyy HH:mm. AssumeUniversal converts
                ' the stored UTC value to server local time, so a stored 17:30Z shows as 14:30 on
                ' a UTC-3 server.
                If Not String.IsNullOrWhiteSpace(dataini) AndAlso dateVal.Equals(Date.MinValue) Then
                    Me.hidValue.Value = "11;"
                    Me.txtConInicDate.Text = dataini
                Else
                    If Not String.IsNullOrWhiteSpace(dataini) Then
                        Me.txtInicialDate.Text = dateVal.ToString("dd/MM/yyyy HH:mm")
                    End If
                    Me.hidValue.Value = "00;"
                End If

                ' The same handling is applied to the end date. Reusing dateVal does no harm,
                ' because each branch tests the string for emptiness before it relies on dateVal.
                If Not String.IsNullOrWhiteSpace(datafin) AndAlso Not Date.TryParseExact(datafin, "yyyyMMddTHHmmssZ", culture, System.Globalization.DateTimeStyles.AssumeUniversal, dateVal) Then
                    Date.TryParse(datafin, culture, System.Globalization.DateTimeStyles.AssumeLocal, dateVal)
                End If
                If Not String.IsNullOrWhiteSpace(datafin) AndAlso dateVal.Equals(Date.MinValue) Then
                    Me.hidValue.Value = Me.hidValue.Value & "11;"
                    Me.txtCoFinDate.Text = datafin
                    Me.txtFinalDate.Text = String.Empty
                Else
                    If Not String.IsNullOrWhiteSpace(datafin) Then
                        Me.txtFinalDate.Text = dateVal.ToString("dd/MM/yyyy HH:mm")
                    End If
                    Me.hidValue.Value = Me.hidValue.Value & "00;"
                End If

                ' Location always contributes "00", which completes the 8-character flag string
                ' that FieldsVisibility expects, for example "00;11;00".
                If String.IsNullOrWhiteSpace(loc) Then
                    Me.hidValue.Value = Me.hidValue.Value & "00"
                Else
                    Me.hidValue.Value = Me.hidValue.Value & "00"
                    Me.txtLocations.Text = loc
                End If

                ' Must run after hidValue holds all three flags.
                FieldsVisibility()

                ' Clears the editor's snippets and turns off its XHTML conversion filter; the
                ' edited content is written into TEXT when OK is clicked.
                Me.HTMLContent.ClearInterfaceSnippets()
                Me.HTMLContent.DisableFilter(Telerik.Web.UI.EditorFilters.ConvertToXhtml)
                ' Panels follow the edit flags: recipients only with EditarDestinatarios, and
                ' message and dates only with EditarConteudo.
                Me.pnldestination.Visible = myItem.EditarDestinatarios
                Me.pnlMensagem.Visible = myItem.EditarConteudo
                Me.pnlData.Visible = myItem.EditarConteudo
            End If
        End Sub

        ''' <summary>
        ''' Reads hidValue as three two-character flags separated by ';' (start, end, location) and
        ''' shows or hides controls by adding or removing " displayNone". Each toggle strips the
        ''' class before adding it again, so repeated calls never stack it. Any length other than 8
        ''' changes nothing.
        ''' </summary>
        Private Sub FieldsVisibility()
            If Me.hidValue.Value.Length = 8 Then
                Dim values() As String = Me.hidValue.Value.Split(";")
                ' With a first character of '0' (typed date), the date box is shown, and both the
                ' free-text box and the start button are hidden.
                If values(0)(0).Equals("0"c) Then
                    Me.txtInicialDate.CssClass = Me.txtInicialDate.CssClass.Replace(" displayNone", String.Empty)
                    Me.txtConInicDate.CssClass = Me.txtConInicDate.CssClass.Replace(" displayNone", String.Empty)
                    Me.txtConInicDate.CssClass = Me.txtConInicDate.CssClass & " displayNone"
                    Me.btnInicialDate.CssClass = Me.btnInicialDate.CssClass.Replace(" displayNone", String.Empty)
                    Me.btnInicialDate.CssClass = Me.btnInicialDate.CssClass & " displayNone"
                Else
                    ' The second character is read only when the first is '1': '0' hides both
                    ' boxes, '1' shows only the free-text box.
                    If values(0)(1).Equals("0"c) Then
                        Me.txtInicialDate.CssClass = Me.txtInicialDate.CssClass.Replace(" displayNone", String.Empty)
                        Me.txtInicialDate.CssClass = Me.txtInicialDate.CssClass & " displayNone"
                        Me.txtConInicDate.CssClass = Me.txtConInicDate.CssClass.Replace(" displayNone", String.Empty)
                        Me.txtConInicDate.CssClass = Me.txtConInicDate.CssClass & " displayNone"
                    Else
                        Me.txtInicialDate.CssClass = Me.txtInicialDate.CssClass.Replace(" displayNone", String.Empty)
                        Me.txtInicialDate.CssClass = Me.txtInicialDate.CssClass & " displayNone"
                        Me.txtConInicDate.CssClass = Me.txtConInicDate.CssClass.Replace(" displayNone", String.Empty)
                    End If

                    Me.btnInicialDate.CssClass = Me.btnInicialDate.CssClass.Replace(" displayNone", String.Empty)
                    ' Assigning an empty string removes every CSS class the button had, not just
                    ' displayNone.
                    Me.btnInicialDate.CssClass = ""
                End If

                'FINAL
                If values(1)(0).Equals("0"c) Then
                    ' The end-date controls follow the same pattern as the start, except that in
                    ' the free-text case the button only has displayNone removed.
                    Me.txtFinalDate.CssClass = Me.txtFinalDate.CssClass.Replace(" displayNone", String.Empty)
                    Me.txtCoFinDate.CssClass = Me.txtCoFinDate.CssClass.Replace(" displayNone", String.Empty)
                    Me.txtCoFinDate.CssClass = Me.txtCoFinDate.CssClass & " displayNone"
                    Me.btnFinalDate.CssClass = Me.btnFinalDate.CssClass.Replace(" displayNone", String.Empty)
                    Me.btnFinalDate.CssClass = Me.btnFinalDate.CssClass & " displayNone"
                Else
                    If values(1)(1).Equals("0"c) Then
                        Me.txtFinalDate.CssClass = Me.txtFinalDate.CssClass.Replace(" displayNone", String.Empty)
                        Me.txtFinalDate.CssClass = Me.txtFinalDate.CssClass & " displayNone"
                        Me.txtCoFinDate.CssClass = Me.txtCoFinDate.CssClass.Replace(" displayNone", String.Empty)
                        Me.txtCoFinDate.CssClass = Me.txtCoFinDate.CssClass & " displayNone"
                    Else
                        Me.txtFinalDate.CssClass = Me.txtFinalDate.CssClass.Replace(" displayNone", String.Empty)
                        Me.txtFinalDate.CssClass = Me.txtFinalDate.CssClass & " displayNone"
                        Me.txtCoFinDate.CssClass = Me.txtCoFinDate.CssClass.Replace(" displayNone", String.Empty)
                    End If
                    Me.btnFinalDate.CssClass = Me.btnFinalDate.CssClass.Replace(" displayNone", String.Empty)

                End If

                ' Location is shown for '0' and hidden for anything else; Initialize always writes
                ' '0'.
                If values(2)(0).Equals("0"c) Then
                    Me.txtLocations.CssClass = Me.txtLocations.CssClass.Replace(" displayNone", String.Empty)
                Else
                    Me.txtLocations.CssClass = Me.txtLocations.CssClass.Replace(" displayNone", String.Empty)
                    Me.txtLocations.CssClass = Me.txtLocations.CssClass & " displayNone"
                End If

            End If
        End Sub


        Private Sub TrataRegionalization()
            Dim atividade As WFL.Objects.Atividade = Services.Processo.Configuration.Atividade.GetInfo(ItemParametros.AtividadeId)
            ' The activity name fills {0} of the module glossary's "sendmail" text.
            Me.lbltitulo.Text = String.Format(MngGlossary.GetText("sendmail"), atividade.Nome) '"Envio de e-mail <i>{0}<i>"
            Me.lbltitdest.Text = MngGlossary.GetText("sendto") '"Enviar para:"
            Me.lblTitDestCopy.Text = MngGlossary.GetText("sendtocc") '"Com cópia para:"
            Me.lblTitDestHiddenCopy.Text = MngGlossary.GetText("sendtobcc") '"Com cópia oculta para:"
            Me.lblmensagem.Text = MngGlossary.GetText("message") 'Mensagem:
            ' The OK caption comes from the general glossary, not the module glossary.
            Me.btnok.Text = DrataVia.Globalization.Glossary.GetText("ok", Nothing)
        End Sub

        Private Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
            Try
                ' Runs on the postback and reloads the stored Email using the ViewState
                ' ItemParametros. A validation failure shows a browser alert and exits without
                ' raising ReturnItem, so the form stays open. Any exception is logged with the
                ' item ids and reported as ErroExecucao.
                Dim nItem As WFL.Modules.Objects.Email = Domain.Email.GetInfo(ItemParametros.AtividadeId)
                Dim myItem As WFL.Modules.Objects.Email = New WFL.Modules.Objects.Email With
                {.Anexos = nItem.Anexos,
                .AtividadeId = nItem.AtividadeId,
                .Destinatarios = nItem.Destinatarios,
                .DestinatariosCopia = nItem.DestinatariosCopia,
                .DestinatariosCopiaOculta = nItem.DestinatariosCopiaOculta,
                .EditarConteudo = nItem.EditarConteudo,
                .EditarDestinatarios = nItem.EditarDestinatarios,
                .Sender = nItem.Sender,
                .PlainText = nItem.PlainText,
                .Texto = nItem.Texto,
                .Titulo = nItem.Titulo}

                ' sttData stays at MinValue when the start is free text, and the end-date check
                ' uses that to skip comparing the end with the start.
                Dim sttData As Date = Date.MinValue
                Dim sext As String = String.Empty
                Dim fndata As Date = Date.MinValue
                Dim fntxt As String = String.Empty


                Dim loci As String = String.Empty
                ' Uses the flags written in Initialize: a first character of '0' means a typed
                ' date that must be validated, and '1' means free text taken as is from the other
                ' box.
                Dim values() As String = Me.hidValue.Value.Split(";")
                If values(0)(0).Equals("0"c) Then
                    ' This parse uses the current thread culture, not the pt-BR culture used in
                    ' Initialize and MontaeEnvia.
                    If String.IsNullOrWhiteSpace(Me.txtInicialDate.Text) OrElse Not Date.TryParse(Me.txtInicialDate.Text, sttData) Then
                        Me.SetModuleStartupScript("Alert", "alert('Utilizar o formato de data ""dd/MM/yyyy hh:mm""');")
                        Exit Sub
                    ElseIf Date.Compare(sttData, Date.Now) < 0 Then
                        Me.SetModuleStartupScript("Alert", "alert('Data de início não pode ser menor que data atual. Utilizar o formato de data ""dd/MM/yyyy hh:mm""');")
                        Exit Sub
                    End If

                    ' Stored as UTC in the exact format MontaeEnvia tries first. For example,
                    ' 14:30 entered on a UTC-3 server is stored as 17:30 with a Z suffix.
                    sext = sttData.ToUniversalTime.ToString("yyyyMMddTHHmmssZ")
                End If

                If values(1)(0).Equals("0"c) Then
                    If String.IsNullOrWhiteSpace(Me.txtFinalDate.Text) OrElse Not Date.TryParse(Me.txtFinalDate.Text, fndata) Then
                        Me.SetModuleStartupScript("Alert", "alert('Utilizar o formato de data ""dd/MM/yyyy hh:mm""');")
                        Exit Sub
                    ElseIf Date.Compare(fndata, Date.Now) < 0 OrElse (Date.Compare(sttData, Date.MinValue) <> 0 AndAlso Date.Compare(fndata, sttData) < 0) Then
                        Me.SetModuleStartupScript("Alert", "alert('Data de final não pode ser menor que data de início (ou data atual). Utilizar o formato de data ""dd/MM/yyyy hh:mm""');")
                        Exit Sub
                    End If

                    fntxt = fndata.ToUniversalTime.ToString("yyyyMMddTHHmmssZ")
                End If

                ' In free-text mode the raw text is stored unvalidated; MontaeEnvia must still be
                ' able to parse it into a date after dynamic fields are replaced.
                If values(0)(0).Equals("1"c) Then sext = Me.txtConInicDate.Text
                If values(1)(0).Equals("1"c) Then fntxt = Me.txtCoFinDate.Text

                ' A location is required whatever the flags say.
                If String.IsNullOrWhiteSpace(Me.txtLocations.Text) Then
                    Me.SetModuleStartupScript("Alert", "alert('Indicar local');")
                    Exit Sub
                End If


                loci = Me.txtLocations.Text

                ' The children are written in a different order from the Initialize skeleton,
                ' which does no harm because every reader looks them up by name.
                Dim xmlTxt As System.Xml.Linq.XElement = New XElement("CONFIG")
                xmlTxt.Add(New XElement("DTSTART", sext))
                xmlTxt.Add(New XElement("DTEND", fntxt))
                xmlTxt.Add(New XElement("TEXT", Me.HTMLContent.Content))
                xmlTxt.Add(New XElement("LOCATION", loci))
                myItem.Texto = xmlTxt.ToString
                ' Each list is the resolved label text, then ';', then the typed extras, with one
                ' pass collapsing ";;". For example, a label of "a@x;b@y" with an empty box gives
                ' "a@x;b@y;", and the trailing separator is harmless because later splits skip
                ' blank entries.
                myItem.Destinatarios = Me.lbldest.Text & ";" & Me.txtdestinatarios.Text
                myItem.Destinatarios = myItem.Destinatarios.Replace(";;", ";")
                myItem.DestinatariosCopia = Me.lblDestCopy.Text & ";" & Me.txtDestinatariosCopy.Text
                myItem.DestinatariosCopia = myItem.DestinatariosCopia.Replace(";;", ";")
                ' A copy list made only of separators is cleared, so MontaeEnvia's blank check
                ' skips resolving it; the To list is not cleared this way.
                If String.IsNullOrWhiteSpace(myItem.DestinatariosCopia.Replace(";", String.Empty)) Then myItem.DestinatariosCopia = String.Empty
                myItem.DestinatariosCopiaOculta = Me.lblDestHiddenCopy.Text & ";" & Me.txtDestinatariosHiddenCopy.Text
                myItem.DestinatariosCopiaOculta = myItem.DestinatariosCopiaOculta.Replace(";;", ";")
                If String.IsNullOrWhiteSpace(myItem.DestinatariosCopiaOculta.Replace(";", String.Empty)) Then myItem.DestinatariosCopiaOculta = String.Empty

                ' ItemParametros is passed, so MontaeEnvia resolves dynamic fields and recipients
                ' again on the merged lists.
                If MontaeEnvia(myItem, Settings.CurrentUser.Id, ItemParametros.ItemProcesso.Id, ItemParametros.EtapaItem.Id, ItemParametros.Etapa.Id, ItemParametros) Then
                    RaiseEvent ReturnItem(Constantes.RetornoAtividade.Sucesso, New List(Of Integer))
                Else
                    RaiseEvent ReturnItem(Constantes.RetornoAtividade.ErroExecucao, New List(Of Integer))
                End If

            Catch exp As Exception
                ' The error log identifies the workflow item through the ViewState ItemParametros
                ' before reporting ErroExecucao.
                Dim sb As New System.Text.StringBuilder
                sb.AppendLine("WFWorkflow Module Error")
                sb.AppendFormat("ItemName : {0} ", ItemParametros.ItemProcesso.Item.Nome)
                sb.AppendFormat("ItemWorkflowID : {0} ", ItemParametros.ItemProcesso.Item.ID)
                sb.AppendFormat("ItemProcessoID : {0} ", ItemParametros.ItemProcesso.ID)
                sb.AppendFormat("CounterID : {0} ", ItemParametros.ItemProcesso.CounterID)
                sb.AppendLine("")
                sb.AppendLine(exp.ToString)
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "WFWorkflow Email Module", sb.ToString, Monitoring.EventCodes.WFWorkflow_Errors, Nothing)

                RaiseEvent ReturnItem(Constantes.RetornoAtividade.ErroExecucao, New List(Of Integer))
            End Try

        End Sub

        Private Function MontaeEnvia(email As WFL.Modules.Objects.Email, UserId As Integer, itemProcessoId As Integer, etapaItemId As Integer, etapaId As Integer, itemParams As Execucao.ItemParametro) As Boolean
            ' With itemParams, dynamic fields in text and title are replaced and recipient lists
            ' are resolved; without them, the lists are used as they arrive. It then parses Texto,
            ' checks the dates, normalizes them to UTC, sends, and writes history. Failures inside
            ' the Try are logged and give False, while the ItemProcesso lookup runs before the
            ' Try.
            Const strLog As String = "atv:{0} ipr:{1}"
            Dim itemProcesso As WFL.Objects.Interfaces.IWItemProcesso = Services.ItemProcesso.GetInfo(itemProcessoId)
            Try
                Dim inviteText As String = email.Texto
                Dim msgTitulo As String = email.Titulo
                Dim destin As String = email.Destinatarios
                Dim destCopy As String = email.DestinatariosCopia
                Dim dest_Oculta As String = email.DestinatariosCopiaOculta

                If itemParams IsNot Nothing Then
                    inviteText = Services.Tools.TrataCamposDinamicos(email.Texto, itemParams)
                    msgTitulo = Services.Tools.TrataCamposDinamicos(email.Titulo, itemParams)
                    destin = Services.Tools.GetDestinatariosEmail(itemParams, email.Destinatarios)
                    ' Copy and blind-copy lists are resolved only when they are non-blank.
                    If Not String.IsNullOrWhiteSpace(destCopy) Then destCopy = Services.Tools.GetDestinatariosEmail(itemParams, email.DestinatariosCopia)
                    If Not String.IsNullOrWhiteSpace(dest_Oculta) Then dest_Oculta = Services.Tools.GetDestinatariosEmail(itemParams, email.DestinatariosCopiaOculta)
                End If

                ' Texto is written by XElement, so markup inside TEXT is stored entity-escaped,
                ' while values inserted by TrataCamposDinamicos may not be. The CDATA wrapper lets
                ' Parse accept both, and keeps the escaped form as literal text (for example
                ' "&lt;p&gt;" stays as is). EnviaInvite relies on that form to detect an HTML
                ' body.
                inviteText = inviteText.Replace("<TEXT>", "<TEXT><![CDATA[").Replace("</TEXT>", "]]></TEXT>")

                Dim xmlTxt As System.Xml.Linq.XElement = System.Xml.Linq.XElement.Parse(inviteText)
                ' A CDATA node's Value leaves out its markers, and the Replace calls strip any
                ' markers left inside the content.
                Dim mItem As String = xmlTxt.Element("TEXT").Value.Replace("<![CDATA[", "").Replace("]]>", "")
                Dim dtstt As String = xmlTxt.Element("DTSTART").Value
                Dim dtnd As String = xmlTxt.Element("DTEND").Value
                Dim dtloc As String = xmlTxt.Element("LOCATION").Value
                Dim dataStart As Date = Date.MinValue, dataEnd As Date = Date.MinValue
                Dim culture = New System.Globalization.CultureInfo("pt-BR")

                ' Dynamic fields inside DTSTART or DTEND have already been replaced at this point,
                ' so a free-text date has to become parseable here. An empty or unparseable value
                ' stays at MinValue and fails the next check.
                If Not Date.TryParseExact(dtstt, "yyyyMMddTHHmmssZ", culture, System.Globalization.DateTimeStyles.AssumeUniversal, dataStart) Then
                    Date.TryParse(dtstt, culture, System.Globalization.DateTimeStyles.AssumeLocal, dataStart)
                End If
                If Not Date.TryParseExact(dtnd, "yyyyMMddTHHmmssZ", culture, System.Globalization.DateTimeStyles.AssumeUniversal, dataEnd) Then
                    Date.TryParse(dtnd, culture, System.Globalization.DateTimeStyles.AssumeLocal, dataEnd)
                End If
                If dataStart.Equals(Date.MinValue) OrElse dataEnd.Equals(Date.MinValue) Then Throw New Exception(String.Format(strLog & " Email deve ter data inicial/final válidas", email.AtividadeId, itemProcessoId))
                ' Both dates must be no earlier than now and the start no later than the end;
                ' equal start and end are accepted.
                If Date.Compare(dataStart, Date.Now) < 0 OrElse Date.Compare(dataEnd, Date.Now) < 0 Then Throw New Exception(String.Format(strLog & " Email deve ter data inicial/final superiores à data atual", email.AtividadeId, itemProcessoId))
                If Date.Compare(dataStart, dataEnd) > 0 Then Throw New Exception(String.Format(strLog & " Email deve ter data inicial inferior à data final", email.AtividadeId, itemProcessoId))
                ' AssumeUniversal parsing yields local time, so ToUniversalTime gives back the
                ' original UTC value: a stored 17:30Z is parsed as 14:30 on a UTC-3 server and
                ' written again as 17:30Z.
                dtstt = dataStart.ToUniversalTime.ToString("yyyyMMddTHHmmssZ")
                dtnd = dataEnd.ToUniversalTime.ToString("yyyyMMddTHHmmssZ")

                ' EnviaInvite throws on any failure, which the Catch below turns into a logged
                ' False.
                EnviaInvite(email.Sender, destin, destCopy, dest_Oculta, msgTitulo, mItem, dtstt, dtnd, dtloc)
                'ENVIAR O EMAIL
                Dim hstAll AS String = String.Format(DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("emailsent"), msgTitulo, GetAllRecipients(destin, destCopy))
                ' With itemParams the history entry is created from them; otherwise it is created
                ' from the EtapaItem lookup and the item process. Either way it is attributed to
                ' UserId.
                If itemParams IsNot Nothing Then
                    Services.ItemWorkflow.Historico.Create(itemParams, hstAll, Constantes.HistoryLogLevel.UserActivity, 0, UserId)
                Else
                    Services.ItemWorkflow.Historico.Create(Services.ItemProcesso.EtapaItem.GetInfo(etapaItemId, Nothing), itemProcesso, hstAll, Constantes.HistoryLogLevel.UserActivity, Constantes.ComponenteProcesso.Etapa, 0, 0, UserId)
                End If
                Return True
            Catch exp As Exception
                Dim sbLog As New System.Text.StringBuilder
                sbLog.AppendLine("Error sending meeting invite")
                sbLog.AppendFormat("ItemProcessID : {0}", itemProcessoId)
                sbLog.AppendFormat("  /  ActivityId : {0}", email.AtividadeId)
                sbLog.AppendLine()
                sbLog.AppendLine(exp.ToString)
                Monitoring.Events.Raise(Monitoring.EventTypes.MissingData, "WFWorkflow.Meeting.Email.Send", sbLog.ToString, Monitoring.EventCodes.WFWorkflow_Errors, Nothing)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Builds and sends one invite; Using disposes the message afterwards. From is set only for
        ''' a non-blank sender, and otherwise is left unset.
        ''' </summary>
        Private Sub EnviaInvite(emailSender As String, emailTo As String, emailCopy As String, emailHiddenCopy As String, emailTitle As String, emailText As String, startTime As String, endTime As String, location As String)
            Using inviteMsg As New System.Net.Mail.MailMessage
            If Not String.IsNullOrWhiteSpace(emailSender) Then
                inviteMsg.From = New System.Net.Mail.MailAddress(emailSender)
            End If

            ' Split runs on each list, so the To and CC lists must not be Nothing. Each address
            ' goes through the MailAddress constructor, which throws on a malformed address, so
            ' one bad entry stops the send.
            AddMsgDest(inviteMsg.To, emailTo)
            AddMsgDest(inviteMsg.CC, emailCopy)
            If Not String.IsNullOrWhiteSpace(emailHiddenCopy) Then AddMsgDest(inviteMsg.Bcc, emailHiddenCopy)

            ' At least one To address is required, which also means the attendee loop below always
            ' has a non-empty entry.
            If inviteMsg.To Is Nothing OrElse inviteMsg.To.Count = 0 Then Throw New Exception("Email cannot be sent. No [to] valid recipient found !")

            ' Calendar invite code, hacked from http://stackoverflow.com/questions/7112363/calendar-invites-in-html-email
            inviteMsg.Subject = emailTitle
            inviteMsg.Priority = System.Net.Mail.MailPriority.High

            ' A body containing "&lt;" is treated as escaped HTML from the editor. Only &lt; and
            ' &gt; are turned back into angle brackets; other entities are left as they are. A
            ' plain text body gets CRLF line ends instead.
            If emailText.Contains("&lt;") Then
                ' Turns only &lt; and &gt; back into angle brackets; other entities stay as they
                ' are.
                inviteMsg.IsBodyHtml = True
                inviteMsg.Body = emailText.Replace("&lt;", "<").Replace("&gt;", ">")
            Else
                inviteMsg.IsBodyHtml = False
                inviteMsg.Body = emailText.Replace(vbLf, vbCrLf)
            End If

            ' Builds an iCalendar REQUEST with one VEVENT. DTSTART and DTEND arrive already in UTC
            ' form, DTSTAMP is taken from the current UTC time, and the alarm fires 15 minutes
            ' before the start. A new UID is created on every send, so each send is a separate
            ' event.
            Dim str As New System.Text.StringBuilder()
            str.AppendLine("BEGIN:VCALENDAR")
            str.AppendLine("PRODID:-//WF//Lorvavex Invite//EN")
            str.AppendLine("VERSION:2.0")
            str.AppendLine("METHOD:REQUEST")
            str.AppendLine("BEGIN:VEVENT")
            str.AppendLine(String.Format("DTSTART:{0}", startTime)) ' yyyymmddTHHmmssZ" (2011-11-27)
            str.AppendLine(String.Format("DTSTAMP:{0:yyyyMMddTHHmmssZ}", DateTime.UtcNow))
            str.AppendLine(String.Format("DTEND:{0}", endTime)) ' yyyymmddTHHmmssZ" (2011-11-27)
            str.AppendLine(String.Format("LOCATION: {0}", location))
            str.AppendLine(String.Format("UID:{0}", Guid.NewGuid()))
            str.AppendLine(String.Format("DESCRIPTION:{0}", ""))
            str.AppendLine(String.Format("X-ALT-DESC;FMTTYPE=text/html:{0}", ""))
            str.AppendLine(String.Format("SUMMARY:{0}", inviteMsg.Subject))
            If inviteMsg.From IsNot Nothing Then str.AppendLine(String.Format("ORGANIZER:MAILTO:{0}", inviteMsg.From.Address))

            ' Writes one ATTENDEE line for each deduplicated, lowercased To and CC address, with
            ' the address also used as CN; blind copies are not listed. For example, "A@x;b@y"
            ' with a copy list of "a@x" gives two lines.
            For Each attendee As String In GetAllRecipients(emailTo, emailCopy).Split(";"c)
                str.AppendLine(String.Format("ATTENDEE;CN=""{0}"";RSVP=TRUE:mailto:{0}", attendee))
            Next

            str.AppendLine("STATUS:CONFIRMED")
            str.AppendLine("BEGIN:VALARM")
            str.AppendLine("TRIGGER:-PT15M")
            str.AppendLine("ACTION:DISPLAY")
            str.AppendLine("DESCRIPTION:Reminder")
            str.AppendLine("X-MICROSOFT-CDO-BUSYSTATUS:BUSY")
            str.AppendLine("END:VALARM")
            str.AppendLine("END:VEVENT")
            str.AppendLine("END:VCALENDAR")

            ' The message carries two alternate views: the body with content type text/html and
            ' method=REQUEST, and the calendar text as text/calendar named meeting.ics.
            Dim inviteBody As System.Net.Mime.ContentType = New System.Net.Mime.ContentType("text/html")
            inviteBody.Parameters.Add("method", "REQUEST")
            Dim inviteBodyView = System.Net.Mail.AlternateView.CreateAlternateViewFromString(inviteMsg.Body, inviteBody)

            inviteMsg.AlternateViews.Add(inviteBodyView)

            Dim inviteCalendar As System.Net.Mime.ContentType = New System.Net.Mime.ContentType("text/calendar")
            inviteCalendar.Parameters.Add("method", "REQUEST")
            inviteCalendar.Parameters.Add("name", "meeting.ics")
            Dim inviteView = System.Net.Mail.AlternateView.CreateAlternateViewFromString(str.ToString, inviteCalendar)

            inviteMsg.AlternateViews.Add(inviteView)

            ' SendEmail reports failure by returning False, which is turned into an exception so
            ' MontaeEnvia logs it and returns False.
            If Not DrataVia.Library.Email.SendEmail(inviteMsg) Then
                Throw New Exception("E-mail not sent. SMTP Error, check the application log.")
            End If
            End Using
        End Sub

        ''' <summary>
        ''' Merges both lists into one lowercased list, dropping blank entries and keeping the first
        ''' occurrence of each address. Entries are not trimmed, so " a@x" and "a@x" count as
        ''' different. For example, "A@x;;b@y" and "a@x;c@z" give "a@x;b@y;c@z". Neither argument
        ''' may be Nothing.
        ''' </summary>
        Private Function GetAllRecipients(toList As String, copyList As String) As String
            Dim lstDest As New List(Of String)

            Dim destItens() As String = toList.Split(";")
            For x = 0 To destItens.Length - 1
                If Not String.IsNullOrWhiteSpace(destItens(x)) AndAlso Not lstDest.Contains(destItens(x).ToLower) Then lstDest.Add(destItens(x).ToLower)
            Next

            destItens = copyList.Split(";")
            For x = 0 To destItens.Length - 1
                If Not String.IsNullOrWhiteSpace(destItens(x)) AndAlso Not lstDest.Contains(destItens(x).ToLower) Then lstDest.Add(destItens(x).ToLower)
            Next

            Return String.Join(";", lstDest)
        End Function

        ''' <summary>
        ''' Addresses are compared in lowercase but added with their original case. The duplicate
        ''' check covers only this one call, so the same address can end up in both To and CC.
        ''' </summary>
        Private Sub AddMsgDest(ByRef msgItem As System.Net.Mail.MailAddressCollection, destList As String)
            Dim destItens() As String = destList.Split(";")
            Dim lstDest As New List(Of String)
            For x = 0 To destItens.Length - 1
                If Not String.IsNullOrWhiteSpace(destItens(x)) AndAlso Not lstDest.Contains(destItens(x).ToLower) Then
                    msgItem.Add(New System.Net.Mail.MailAddress(destItens(x)))
                    lstDest.Add(destItens(x).ToLower)
                End If
            Next
        End Sub

        Public Sub ExecMethod(atividadeId As Integer, etapaItemId As Integer, itemProcessoId As Integer, userId As Integer, executeParams As String) Implements Interfaces.IWFLDueExec.ExecMethod
            ' Deferred entry point: executeParams is expected in the binary form that PrepareExec
            ' produces. The Boolean result is discarded, so failures only appear in the log.
            ExecItem(atividadeId, etapaItemId, itemProcessoId, userId, executeParams, Nothing)
        End Sub

        Public Function PrepareExec(ByRef itemParams As Execucao.ItemParametro) As String Implements Interfaces.IWFLDueExec.PrepareExec
            ' Takes a snapshot for deferred execution: dynamic fields in text and title are
            ' replaced now, and each recipient list is resolved with False as the third argument.
            ' The result is binary-serialized, the format ExecItem deserializes.
            Dim nItem As WFL.Modules.Objects.Email = Domain.Email.GetInfo(itemParams.AtividadeId)
            Dim myItem As New WFL.Modules.Objects.Email With
            {.Anexos = nItem.Anexos,
            .AtividadeId = nItem.AtividadeId,
            .Destinatarios = nItem.Destinatarios,
            .DestinatariosCopia = nItem.DestinatariosCopia,
            .DestinatariosCopiaOculta = nItem.DestinatariosCopiaOculta,
            .EditarConteudo = nItem.EditarConteudo,
            .EditarDestinatarios = nItem.EditarDestinatarios,
            .Sender = nItem.Sender,
            .PlainText = nItem.PlainText,
            .Texto = nItem.Texto,
            .Titulo = nItem.Titulo}

            myItem.Texto = Services.Tools.TrataCamposDinamicos(myItem.Texto, itemParams)
            myItem.Titulo = Services.Tools.TrataCamposDinamicos(myItem.Titulo, itemParams)

            myItem.Destinatarios = Services.Tools.GetDestinatariosEmail(itemParams, myItem.Destinatarios, False)
            If Not String.IsNullOrWhiteSpace(myItem.DestinatariosCopia) Then
                myItem.DestinatariosCopia = Services.Tools.GetDestinatariosEmail(itemParams, myItem.DestinatariosCopia, False)
            End If
            If Not String.IsNullOrWhiteSpace(myItem.DestinatariosCopiaOculta) Then
                myItem.DestinatariosCopiaOculta = Services.Tools.GetDestinatariosEmail(itemParams, myItem.DestinatariosCopiaOculta, False)
            End If

            Return Library.Objects.ConvertObjectToString(myItem, Configuration.SettingsSerializeAs.Binary)
        End Function

        Private Function ExecItem(atividadeId As Integer, etapaItemId As Integer, itemProcessoId As Integer, userId As Integer, executeParams As String, itemParams As Execucao.ItemParametro) As Boolean
            ' Loaded before the Try so the Catch can add item details to the log; inside the Catch
            ' it may be Nothing.
            Dim itemProcesso As WFL.Objects.Interfaces.IWItemProcesso = Services.ItemProcesso.GetInfo(itemProcessoId)
            Try
                ' traz os paramentros da etapa, email, cc, assunto
                Dim etapaItem As WFL.Objects.EtapaItem = Services.ItemProcesso.EtapaItem.GetInfo(etapaItemId, Nothing)
                Dim nItem As WFL.Modules.Objects.Email = Domain.Email.GetInfo(atividadeId)
                ' A missing stored Email is logged as a warning and gives False, even when
                ' executeParams holds a snapshot.
                If nItem Is Nothing OrElse nItem.AtividadeId < 1 Then
                    Dim atividade As WFL.Objects.Atividade = Services.Processo.Configuration.Atividade.GetInfo(atividadeId)
                    Monitoring.Events.Raise(Monitoring.EventTypes.Warning, "WFWorkflow Execution", "Email information not found : " & atividade.Nome & " - Item : " & itemProcesso.Item.Nome, Monitoring.EventCodes.WFWorkflow_Errors, Nothing)
                    Return False
                Else
                    If Not String.IsNullOrWhiteSpace(executeParams) Then
                        ' The snapshot replaces the stored Email entirely. An ItemParametro is
                        ' rebuilt from the ids alone, the To list is resolved with True and the
                        ' copy lists with False, and MontaeEnvia is called without itemParams so
                        ' the text and title keep what PrepareExec put in them.
                        nItem = Library.Objects.GetObjectFromString(nItem.GetType, Configuration.SettingsSerializeAs.Binary, executeParams)
                        Dim itParams As New Execucao.ItemParametro(Services.ItemProcesso.GetInfo(itemProcessoId), Services.ItemProcesso.EtapaItem.GetInfo(etapaItemId, Nothing), Nothing, Nothing)
                        nItem.Destinatarios = Services.Tools.GetDestinatariosEmail(itParams, nItem.Destinatarios, True)
                        If Not String.IsNullOrWhiteSpace(nItem.DestinatariosCopia) Then
                            nItem.DestinatariosCopia = Services.Tools.GetDestinatariosEmail(itParams, nItem.DestinatariosCopia, False)
                        End If
                        If Not String.IsNullOrWhiteSpace(nItem.DestinatariosCopiaOculta) Then
                            nItem.DestinatariosCopiaOculta = Services.Tools.GetDestinatariosEmail(itParams, nItem.DestinatariosCopiaOculta, False)
                        End If
                        ' efetua o envio
                        Return MontaeEnvia(nItem, userId, itemProcessoId, etapaItemId, etapaItem.EtapaId, Nothing)
                    Else
                        ' With no snapshot, the stored Email is sent using the caller's
                        ' itemParams; from the IWFLDueExec entry those are Nothing, so no dynamic
                        ' fields are replaced.
                        Return MontaeEnvia(nItem, userId, itemProcessoId, etapaItemId, etapaItem.EtapaId, itemParams)
                    End If
                End If

            Catch exp As Exception
                ' Collects every argument and whatever item details are available into one error
                ' event, then returns False instead of throwing.
                Dim strLOg As New System.Text.StringBuilder
                Dim strParams As New System.Text.StringBuilder
                strLOg.AppendLine("WFWorkflow File Module Error")
                strLOg.AppendFormat("ExecItem(atividadeId : {0}", atividadeId)
                strLOg.AppendFormat(", etapaItemId : {0}", etapaItemId)
                strLOg.AppendFormat(", itemProcessoId : {0}", itemProcessoId)
                strLOg.AppendFormat(", userId : {0}", userId)
                strLOg.AppendFormat(", executeParams : ""{0}""", If(executeParams, "{null}"))
                strLOg.AppendFormat(", etapaItemId : {0}", etapaItemId)
                If itemParams IsNot Nothing Then
                    strParams.Append("{ ")
                    strParams.AppendFormat("AtividadeId: {0}", itemParams.AtividadeId)
                    If itemParams.Etapa IsNot Nothing Then strParams.AppendFormat(", Etapa.Id: {0}", itemParams.Etapa.Id)
                    If itemParams.EtapaItem IsNot Nothing Then strParams.AppendFormat(", EtapaItem.Id: {0}", itemParams.EtapaItem.Id)
                    If itemParams.ItemProcesso IsNot Nothing Then strParams.AppendFormat(", ItemProcesso.Id: {0}", itemParams.ItemProcesso.Id)
                    If itemParams.Processo IsNot Nothing Then strParams.AppendFormat(", Processo.Id: {0}", itemParams.Processo.Id)
                    strParams.Append(" }")
                Else
                    strParams.Append("{null}")
                End If
                strLOg.AppendFormat(", itemParams : {0} ) ", strParams.ToString)
                If itemProcesso IsNot Nothing Then
                    If itemProcesso.Item IsNot Nothing Then
                        strLOg.AppendFormat("ItemName : {0} ", itemProcesso.Item.Nome)
                        strLOg.AppendFormat("ItemWorkflowID : {0} ", itemProcesso.Item.ID)
                    End If
                    strLOg.AppendFormat("ItemProcessoID : {0} ", itemProcesso.ID)
                    strLOg.AppendFormat("CounterID : {0} ", itemProcesso.CounterID)
                End If
                strLOg.AppendLine(String.Empty)
                strLOg.AppendLine(exp.ToString)
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "WFWorkflow Email Module", strLOg.ToString, Monitoring.EventCodes.WFWorkflow_Errors, Nothing)

                Return False
            End Try
        End Function

    End Class

End Namespace
