' Two workflow modules plug into the workflow through IWFLModule and share one configuration
' lifecycle per activity: GravaConfig turns a serialized string into a domain object, remaps
' imported ids and then updates or creates it, RecuperaConfig serializes it back, and DeleteItem
' removes it and reports any failure as False. FileManagement1 is interactive: Initialize renders
' the activity's configured text, keeps the item parameters in view state and binds a grid of the
' current user's own attachments, and it ends the activity through ReturnItem. FiltraUsuario runs
' without a page through IWFLBlindExec: ExecMethod splits a per-activity filter into user ids and
' creates an exclusion for each one. The grid handlers in FileManagement1 rely on Initialize
' having stored ItemParams first.
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Modules.Domain
Imports System.Text
Imports System.Web.UI.WebControls

Namespace WFWorkflow.Modules.UI

    Public Class FileManagement1
        Inherits WFWorkflow.Services.UI.LorvavexComponentFactory
        Implements IWFLModule

        Public ReadOnly Property IsInteractive As Boolean Implements IWFLModule.IsInteractive
            Get
                ' Returns True, unlike FiltraUsuario, which returns False and also implements
                ' IWFLBlindExec so it can run without user interaction.
                Return True
            End Get
        End Property

        Public ReadOnly Property ModuleGuid As String Implements IWFLModule.ModuleGuid
            Get
                ' The fixed identifier is also parsed with New Guid in LoadUserAttachments, so it
                ' has to stay in a valid GUID format.
                Return "5056A251-333C-4552-AB11-5908433D6993"
            End Get
        End Property

        ''' <summary>
        ''' Kept in ViewState so the item survives postbacks, which lets the grid's delete command
        ''' reach it. It is Nothing until Initialize sets it, and the stored object has to be
        ''' serializable by view state.
        ''' </summary>
        Private Property ItemParams() As DrataVia.WFWorkflow.Objects.Execucao.ItemParametro
            Get
                Return CType(ViewState("ItemParams"), DrataVia.WFWorkflow.Objects.Execucao.ItemParametro)
            End Get
            Set(ByVal Value As DrataVia.WFWorkflow.Objects.Execucao.ItemParametro)
                ViewState.Add("ItemParams", Value)
            End Set
        End Property

        ''' <summary>
        ''' Any exception from the delete is caught and returned as False, so callers see only
        ''' success or failure.
        ''' </summary>
        Public Function DeleteItem(ByVal AtividadeId As Integer) As Boolean Implements IWFLModule.DeleteItem
            Try
                DrataVia.WFWorkflow.Modules.Domain.Texto.Delete(AtividadeId)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Serializes the stored Texto for the activity, producing the string format that
        ''' GravaConfig reads back through GetObjectFromString.
        ''' </summary>
        Public Function RecuperaConfig(ByVal AtividadeId As Integer) As String Implements IWFLModule.RecuperaConfig
            Dim objTexto = DrataVia.WFWorkflow.Modules.Domain.Texto.GetInfo(AtividadeId)
            Return Library.Objects.ConvertObjectToString(objTexto)
        End Function

        Public Function RelatedItems(atividadeId As Integer) As IEnumerable(Of DrataVia.WFWorkflow.Objects.RelatedItemsInfo) _
    Implements IWFLModule.RelatedItems
            ' Returns Nothing rather than an empty list, so this module reports no related items.
            Return Nothing
        End Function

        ''' <summary>
        ''' Deserializes the configuration into a Texto and rebinds it to the target activity.
        ''' Activity ids embedded in the text are then rewritten through the import mapping for
        ''' importIdentifier.
        ''' </summary>
        Public Sub GravaConfig(ByVal importIdentifier As String, ByVal processoId As Integer, ByVal atividadeId As Integer, ByVal configuracao As String,
                               ByVal updateValue As Boolean) _
            Implements IWFLModule.GravaConfig
            Dim objTexto As Objects.Texto = CType(DrataVia.Library.Objects.GetObjectFromString(GetType(DrataVia.WFWorkflow.Modules.Objects.Texto), configuracao), DrataVia.WFWorkflow.Modules.Objects.Texto)
            objTexto.AtividadeId = atividadeId
            objTexto.Texto = DrataVia.WFWorkflow.Services.Processo.Import.ReplaceActivityIds(importIdentifier, objTexto.Texto)
            ' Acts as an upsert only when updateValue is True and a stored record with AtividadeId
            ' > 0 already exists. In every other case, including updateValue False with an
            ' existing record, Create is called.
            If updateValue Then
                Dim currentho = DrataVia.WFWorkflow.Modules.Domain.Texto.GetInfo(atividadeId)
                If Not currentho Is Nothing AndAlso currentho.AtividadeId > 0 Then
                    DrataVia.WFWorkflow.Modules.Domain.Texto.Update(objTexto)
                    Exit Sub
                End If
            End If
            DrataVia.WFWorkflow.Modules.Domain.Texto.Create(objTexto)


        End Sub


        ''' <summary>
        ''' Raised with Cancelar or Retornar and always an empty id list.
        ''' </summary>
        Public Event ReturnItem As IWFLModule.ReturnItemEventHandler Implements IWFLModule.ReturnItem

        ''' <summary>
        ''' Regionalization runs first, so the grid headers and button text are set before
        ''' LoadUserAttachments binds the grid.
        ''' </summary>
        Public Sub Initialize(ByVal Item As DrataVia.WFWorkflow.Objects.Execucao.ItemParametro, ByVal ParamId As Integer) Implements IWFLModule.Initialize
            TrataRegionalization()
            Dim objTexto = DrataVia.WFWorkflow.Modules.Domain.Texto.GetInfo(Item.AtividadeId)
            ' A missing record, or one with AtividadeId below 1, means no text is configured. A
            ' warning naming the activity and item is logged, the activity is cancelled, and
            ' ItemParams is left unset.
            If objTexto Is Nothing OrElse objTexto.AtividadeId < 1 Then
                Dim objAtividade = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(Item.AtividadeId)
                DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Warning, "WFWorkflow Execution", "Message information not found : " & objAtividade.Nome & " - Item : " & Item.ItemProcesso.Item.Nome, DrataVia.Monitoring.EventCodes.FileManagementModuleErrorOnInit, Nothing)
                RaiseEvent ReturnItem(DrataVia.WFWorkflow.Objects.Constantes.RetornoAtividade.Cancelar, New List(Of Integer))
                Exit Sub
            End If
            ' Placeholders in the stored text are resolved against this item, and the result is
            ' added as a LiteralControl, so it is rendered as markup exactly as returned.
            Me.phmessage.Controls.Add(New System.Web.UI.LiteralControl(DrataVia.WFWorkflow.Services.Tools.TrataCamposDinamicos(objTexto.Texto, Item)))
            ' Stored only after the text loaded successfully, because LoadUserAttachments and the
            ' delete command both read it.
            Me.ItemParams = Item
            LoadUserAttachments()

        End Sub

        ''' <summary>
        ''' Builds one ListFileItem for each attachment whose UserId equals the current user's id
        ''' and binds the list to grdAnexos. When no row results, Retornar is raised, so the
        ''' activity returns at once without user action. This also happens after the user deletes
        ''' their last attachment, because the delete command calls this method again.
        ''' </summary>
        Private Sub LoadUserAttachments()
            'Popula o grid conforme listagem de anexos presente no sistema.
            ' An item without attachments lists Nothing.
            Dim AnexoList = If(DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.List(Me.ItemParams.ItemProcesso.Item.Id, Me.ItemParams.Processo.Id, True, True), New List(Of IWAnexo))

            Dim objAnexoInfo As DrataVia.WFWorkflow.Objects.AnexoItem
            Dim arrList As New ArrayList
            For Each objAnexoInfo In AnexoList
                If objAnexoInfo.UserId = DrataVia.ValdaRex.Management.Settings.CurrentUser.Id Then
                    Dim objFileItem As New DrataVia.WFWorkflow.Modules.Objects.ListFileItem

                    With objFileItem
                        .Descricao = objAnexoInfo.Descricao
                        ' The link is built from the item's path plus the stored file name, this
                        ' module's GUID, a source context, the download expiry and the
                        ' attachment's access list. ActivityId falls back to the current activity
                        ' when the attachment has none; for example, an attachment with
                        ' AtividadeId 0 on activity 12 gets 12.
                        .Filename = DrataVia.ValdaRex.PortalCore.Handlers.DownloadHandler.GetLink(
                        DrataVia.WFWorkflow.Services.ItemWorkflow.GetItemPath(Me.ItemParams.ItemProcesso.Item.Id, False) &
                        objAnexoInfo.NomeArquivo,
                        New Guid(Me.ModuleGuid),
                        New Providers.FileDownloadSourceContext With {
                            .ProcessId = Me.ItemParams.ItemProcesso.ProcessoId,
                            .ActivityId = If(objAnexoInfo.AtividadeId > 0, objAnexoInfo.AtividadeId, Me.ItemParams.AtividadeId),
                            .ItemId = Me.ItemParams.ItemProcesso.Item.Id
                        },
                       DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.GetDownloadExpireDate,
                        objAnexoInfo.ListaAcesso)
                        .Id = objAnexoInfo.Id
                        ' ToString uses the current culture, so the grid shows the inclusion date
                        ' in the server's culture format.
                        .Inclusao = objAnexoInfo.Inclusao.ToString
                        .Name = objAnexoInfo.Nome
                        .Origem = objAnexoInfo.Modulo
                        ' Maps each of the four known attachment kinds to glossary text. Any other
                        ' value leaves TipoAnexo unset, and that column shows nothing for the row.
                        Select Case objAnexoInfo.TipoAnexo
                            Case WFWorkflow.Objects.Constantes.TipoAnexo.Arquivo : .TipoAnexo = WFWorkflow.Modules.Domain.MngGlossary.GetText("file")
                            Case WFWorkflow.Objects.Constantes.TipoAnexo.Comentario : .TipoAnexo = WFWorkflow.Modules.Domain.MngGlossary.GetText("comment")
                            Case WFWorkflow.Objects.Constantes.TipoAnexo.MensagemDados : .TipoAnexo = WFWorkflow.Modules.Domain.MngGlossary.GetText("msgdata")
                            Case WFWorkflow.Objects.Constantes.TipoAnexo.MensagemFormulario : .TipoAnexo = WFWorkflow.Modules.Domain.MngGlossary.GetText("msgform")
                        End Select
                    End With
                    arrList.Add(objFileItem)
                End If
            Next
            Me.grdAnexos.DataSource = arrList
            Me.grdAnexos.DataBind()
            ' DataGrid.Items holds only data rows, so the count is zero exactly when the user has
            ' no attachments of their own.
            If Me.grdAnexos.Items.Count = 0 Then
                RaiseEvent ReturnItem(DrataVia.WFWorkflow.Objects.Constantes.RetornoAtividade.Retornar, New List(Of Integer))
            End If
        End Sub

        ''' <summary>
        ''' Columns 1 to 4 must exist in the grid markup; column 0 keeps whatever header the markup
        ''' gives it.
        ''' </summary>
        Private Sub TrataRegionalization()
            'Traduz control ok do form
            Me.btnok.Text = DrataVia.Globalization.Glossary.GetText("ok", Nothing)
            'Traduz campos do grid
            Me.grdAnexos.Columns(1).HeaderText = DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("description")
            Me.grdAnexos.Columns(2).HeaderText = DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("atttype")
            Me.grdAnexos.Columns(3).HeaderText = DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("origin")
            Me.grdAnexos.Columns(4).HeaderText = DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("includedate")
        End Sub


        ''' <summary>
        ''' Finishing is always available through this button and returns Retornar with no ids.
        ''' </summary>
        Private Sub btnok_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnok.Click
            RaiseEvent ReturnItem(DrataVia.WFWorkflow.Objects.Constantes.RetornoAtividade.Retornar, New List(Of Integer))
        End Sub

        Private Sub grdAnexos_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles grdAnexos.ItemDataBound
            ' Header, footer and other non-data rows are skipped, because only Item and
            ' AlternatingItem rows carry a ListFileItem as DataItem.
            If e.Item.ItemType <> ListItemType.Item And e.Item.ItemType <> ListItemType.AlternatingItem Then Exit Sub
            Dim objFileItem As Objects.ListFileItem = CType(e.Item.DataItem, Objects.ListFileItem)
            Dim btnExcluir As ImageButton = CType(e.Item.FindControl("btnExcluir"), ImageButton)
            If Not btnExcluir Is Nothing Then
                btnExcluir.CommandArgument = CStr(objFileItem.Id)
                btnExcluir.CommandName = "excluir"
                ' The glossary message is formatted with the lower-cased word for attachment as
                ' its {0} argument. Returning the confirm result from onclick stops the postback
                ' when the user declines.
                btnExcluir.Attributes.Add("onclick", "return confirm('" & String.Format(DrataVia.Globalization.Glossary.GetText("msgsuref", Nothing), DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("attachment").ToLower()) & "');")
                btnExcluir.Visible = True
            End If
            Dim lnkAnexo As HyperLink = CType(e.Item.FindControl("lnkAnexo"), HyperLink)
            If Not lnkAnexo Is Nothing Then
                lnkAnexo.Text = objFileItem.Name
                ' Both <br> tags and CRLF pairs become spaces, so a multi-line description fits on
                ' a single tooltip line.
                lnkAnexo.ToolTip = Replace(Replace(objFileItem.Descricao, "<br>", " "), vbCrLf, " ")
                If Not String.IsNullOrEmpty(objFileItem.Filename) Then
                    ' The download link is passed inside single quotes to the client-side
                    ' ShowAttachment function. An empty Filename leaves the link without a target.
                    lnkAnexo.NavigateUrl = "javascript:ShowAttachment('" & objFileItem.Filename & "');"
                Else
                    lnkAnexo.NavigateUrl = ""
                End If
            End If
        End Sub

        ''' <summary>
        ''' Lists the attachments again and deletes one only if it has the posted id and belongs to
        ''' the current user, so an id belonging to another user's attachment deletes nothing. The
        ''' grid is rebound afterwards in either case.
        ''' </summary>
        Private Sub grdAnexos_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles grdAnexos.ItemCommand
            If e.CommandName = "excluir" Then
                Dim anexoId As Integer = CInt(e.CommandArgument)
                Dim AnexoList = DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.List(Me.ItemParams.ItemProcesso.Item.Id, Me.ItemParams.Processo.Id, True, True)
                For Each objAnexoInfo As DrataVia.WFWorkflow.Objects.AnexoItem In AnexoList
                    If objAnexoInfo.Id = anexoId AndAlso objAnexoInfo.UserId = DrataVia.ValdaRex.Management.Settings.CurrentUser.Id Then
                        DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.Delete(anexoId)
                        Exit For
                    End If
                Next
                LoadUserAttachments()
            End If
        End Sub

    End Class
    Public Class FiltraUsuario
        Inherits WFWorkflow.Services.UI.LorvavexComponentFactory
        Implements WFWorkflow.Objects.Interfaces.IWFLModule, WFWorkflow.Objects.Interfaces.IWFLBlindExec

        Public ReadOnly Property IsInteractive As Boolean Implements IWFLModule.IsInteractive
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Returns True for any activity id, without checking the activity's configuration.
        ''' </summary>
        Public Function BlindExecute(ByVal AtividadeId As Integer) As Boolean Implements IWFLBlindExec.BlindExecute
            Return True
        End Function

        Public ReadOnly Property ModuleGuid As String Implements IWFLModule.ModuleGuid
            Get
                ' Must differ from FileManagement1's GUID, since each module is identified by its
                ' own value.
                Return "80FB6BE8-B619-4118-BB67-54A57D2E4B47"
            End Get
        End Property

        Public Function DeleteItem(ByVal AtividadeId As Integer) As Boolean Implements IWFLModule.DeleteItem
            Try
                DrataVia.WFWorkflow.Modules.Domain.FiltroUsuario.Delete(AtividadeId)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Function RecuperaConfig(ByVal AtividadeId As Integer) As String Implements IWFLModule.RecuperaConfig
            Dim objTexto = DrataVia.WFWorkflow.Modules.Domain.FiltroUsuario.GetInfo(AtividadeId)
            Return DrataVia.Library.Objects.ConvertObjectToString(objTexto)
        End Function

        ''' <summary>
        ''' Reports the users named in the filter so that imports can map them. Entries are split on
        ''' ';', and both plain numbers and u-prefixed numbers become user mappings written as
        ''' "u&lt;number&gt;". For example, "12;u7;x;" yields u12 and u7, while "x" and the empty
        ''' tail are skipped.
        ''' </summary>
        Public Function RelatedItems(atividadeId As Integer) As IEnumerable(Of DrataVia.WFWorkflow.Objects.RelatedItemsInfo) _
            Implements IWFLModule.RelatedItems
            Dim moduleInfo = DrataVia.WFWorkflow.Modules.Domain.FiltroUsuario.GetInfo(atividadeId)
            ' Returns Nothing, not an empty list, when no configuration exists or the filter is
            ' blank. A filter with no usable entry returns an empty list instead.
            If moduleInfo Is Nothing Then Return Nothing
            If String.IsNullOrWhiteSpace(moduleInfo.Filtro) Then Return Nothing
            Dim lista As New List(Of String)
            lista.AddRange(moduleInfo.Filtro.Split(";"c))
            Dim relatedItemList As New List(Of DrataVia.WFWorkflow.Objects.RelatedItemsInfo)
            For cont = 0 To lista.Count - 1
                If Not String.IsNullOrWhiteSpace(lista(cont)) Then
                    If IsNumeric(lista(cont)) Then
                        relatedItemList.Add(New DrataVia.WFWorkflow.Objects.RelatedItemsInfo(WFWorkflow.Objects.Constantes.Importacao.TipoMapeamento.Usuario, $"u{lista(cont)}"))
                    Else
                        ' The prefix test is case-insensitive, but the entry is added as written,
                        ' so "U7" is kept as "U7".
                        If lista(cont).ToLower.StartsWith("u") AndAlso IsNumeric(lista(cont).Substring(1)) Then
                            relatedItemList.Add(New DrataVia.WFWorkflow.Objects.RelatedItemsInfo(WFWorkflow.Objects.Constantes.Importacao.TipoMapeamento.Usuario, lista(cont)))
                        End If
                    End If

                End If
            Next
            Return relatedItemList
        End Function

        Public Sub GravaConfig(ByVal importIdentifier As String, ByVal processoId As Integer, ByVal atividadeId As Integer, ByVal configuracao As String,
                       ByVal updateValue As Boolean) _
            Implements IWFLModule.GravaConfig
            ' Deserializes a FiltroUsuario, then maps its stage id through the Etapa mapping and
            ' replaces mapped values inside the filter text. The update-or-create step that
            ' follows works the same way as in FileManagement1.GravaConfig.
            Dim objFiltro As Objects.FiltroUsuario = CType(DrataVia.Library.Objects.GetObjectFromString(GetType(DrataVia.WFWorkflow.Modules.Objects.FiltroUsuario), configuracao), DrataVia.WFWorkflow.Modules.Objects.FiltroUsuario)
            objFiltro.AtividadeId = atividadeId
            objFiltro.EtapaId = DrataVia.WFWorkflow.Services.Processo.Import.GetMappedValue(importIdentifier, WFWorkflow.Objects.Constantes.Importacao.TipoMapeamento.Etapa, objFiltro.EtapaId)
            objFiltro.Filtro = DrataVia.WFWorkflow.Services.Processo.Import.ReplaceMappedValue(importIdentifier, objFiltro.Filtro)
            If updateValue Then
                Dim currentho = DrataVia.WFWorkflow.Modules.Domain.FiltroUsuario.GetInfo(atividadeId)
                If Not currentho Is Nothing AndAlso currentho.AtividadeId > 0 Then
                    DrataVia.WFWorkflow.Modules.Domain.FiltroUsuario.Update(objFiltro)
                    Exit Sub
                End If
            End If
            DrataVia.WFWorkflow.Modules.Domain.FiltroUsuario.Create(objFiltro)

        End Sub


        Public Event ReturnItem As WFWorkflow.Objects.Interfaces.IWFLModule.ReturnItemEventHandler Implements WFWorkflow.Objects.Interfaces.IWFLModule.ReturnItem

        ''' <summary>
        ''' Has no body; this module does all of its work in ExecMethod.
        ''' </summary>
        Public Sub Initialize(ByVal Item As WFWorkflow.Objects.Execucao.ItemParametro, ByVal ParamId As Integer) Implements WFWorkflow.Objects.Interfaces.IWFLModule.Initialize

        End Sub

        ''' <summary>
        ''' Resolves the configured filter for the current item and turns each numeric entry into an
        ''' exclusion record for the configured stage. The result is Retornar when at least one
        ''' exclusion was created, or when the filter resolves to blank text, and Cancelar
        ''' otherwise.
        ''' </summary>
        Public Function ExecMethod(ByRef ExecParams As DrataVia.WFWorkflow.Objects.Execucao.ExecParametros) As DrataVia.WFWorkflow.Objects.Constantes.RetornoAtividade Implements DrataVia.WFWorkflow.Objects.Interfaces.IWFLBlindExec.ExecMethod
            Try
                Dim objFiltroInfo = DrataVia.WFWorkflow.Modules.Domain.FiltroUsuario.GetInfo(ExecParams.ItemInfo.AtividadeId)
                ' A missing configuration is thrown on purpose, so the catch block below logs it
                ' with the item details and returns Cancelar.
                If objFiltroInfo Is Nothing OrElse objFiltroInfo.AtividadeId < 1 Then
                    Throw New Exception("Dynamic user filter information not found!")
                End If
                ' Dynamic fields are resolved against the running item, so the filter can yield
                ' user ids taken from item data. A blank result ends the activity with Retornar
                ' without creating exclusions.
                Dim filter = DrataVia.WFWorkflow.Services.Tools.TrataCamposDinamicos(objFiltroInfo.Filtro, ExecParams.ItemInfo)
                If String.IsNullOrWhiteSpace(filter) Then
                    Return DrataVia.WFWorkflow.Objects.Constantes.RetornoAtividade.Retornar
                End If
                Dim someSuccess As Boolean = False
                ' Non-numeric pieces, including the empty piece left by a trailing ';', are logged
                ' as warnings and skipped. For example, "5;abc;9;" creates exclusions for users 5
                ' and 9 and logs warnings for "abc" and "".
                For Each str As String In filter.Split(";"c)
                    If Not IsNumeric(str) Then
                        DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Warning, "Dynamic User Filter",
                                                               $"Could not get UserId from filter {objFiltroInfo.Filtro} for activity {ExecParams.ItemInfo.AtividadeId}.",
                                                               DrataVia.Monitoring.EventCodes.DynamicUserFilterModule_GeneralError, Nothing)

                    Else
                        ' Each exclusion ties the configured stage and this item-process to one
                        ' user, along with the sub-process id supplied by the base class.
                        Dim objItemExclusao = New WFWorkflow.Objects.ItemExclusao() With {
                            .EtapaId = objFiltroInfo.EtapaId,
                            .ItemProcessoId = ExecParams.ItemInfo.ItemProcesso.Id,
                            .UserId = CType(str, Integer),
                            .SubProcessId = MyBase.GetSubProcessId(ExecParams)
                        }
                        ' A return value above zero is counted as a successful creation; any other
                        ' value logs a warning and moves on to the next user.
                        If DrataVia.WFWorkflow.Services.ItemProcesso.CriaExclusao(objItemExclusao) > 0 Then
                            someSuccess = True
                        Else
                            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Warning, "Dynamic User Filter",
                                                                   $"Could not create exclusion for UserId {str} in filter {objFiltroInfo.Filtro} for activity {ExecParams.ItemInfo.AtividadeId}.",
                                                                   DrataVia.Monitoring.EventCodes.DynamicUserFilterModule_GeneralError, Nothing)

                        End If
                    End If
                Next
                ' A single success is enough for Retornar; a filter such as "abc" alone produces
                ' no exclusion and therefore Cancelar.
                If someSuccess Then
                    Return DrataVia.WFWorkflow.Objects.Constantes.RetornoAtividade.Retornar
                Else
                    Return DrataVia.WFWorkflow.Objects.Constantes.RetornoAtividade.Cancelar
                End If
            Catch ex As Exception
                ' Builds a multi-line message with the item name, item id, item-process id,
                ' counter id and the full exception. It is raised as an error event, and the
                ' activity is cancelled.
                Dim msg As New Text.StringBuilder
                msg.AppendLine("WFWorkflow User Filter Module Error")
                msg.AppendFormat("ItemName : {0} ", ExecParams.ItemInfo.ItemProcesso.Item.Nome)
                msg.AppendFormat("ItemWorkflowID : {0} ", ExecParams.ItemInfo.ItemProcesso.Item.Id)
                msg.AppendFormat("ItemProcessoID : {0} ", ExecParams.ItemInfo.ItemProcesso.Id)
                msg.AppendFormat("CounterID : {0} ", ExecParams.ItemInfo.ItemProcesso.CounterId)
                msg.AppendLine("")
                msg.AppendLine(ex.ToString)
                DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error,
                                                       "WFWorkflow Dynamic User Filter Module",
                                                       msg.ToString,
                                                       DrataVia.Monitoring.EventCodes.FileManagementModuleErrorOnInit, Nothing)
                Return DrataVia.WFWorkflow.Objects.Constantes.RetornoAtividade.Cancelar
            End Try
        End Function

    End Class
End Namespace
