' Implements a workflow module that makes a configured attachment available for download when an
' activity runs, then lets the workflow continue. Configuration flows through Domain.DownloadFile:
' GravaConfig deserializes a configuration string, remaps its attachment identifier through the
' import mapping, and then creates or updates the row. RecuperaConfig serializes the row back to a
' string, and DeleteItem removes it. At run time Initialize reads that row, picks the matching
' attachment of the current item, builds a download link, and registers a script that opens the
' link and later posts back through btncontinue. That click raises ReturnItem with Ok; a missing
' configuration raises it with Erro, while a missing attachment throws.
Imports System.Web.UI.WebControls
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Objects

Namespace WFWorkflow.Modules.UI
Public Class DownloadFile1
    Inherits Services.UI.LorvavexComponentFactory
    Implements Interfaces.IWFLModule

    Public ReadOnly Property IsInteractive As Boolean Implements Interfaces.IWFLModule.IsInteractive
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property ModuleGuid As String Implements Interfaces.IWFLModule.ModuleGuid
        Get
            Return "0E91097C-C199-4C77-8727-65B1A6EA8833"

        End Get
    End Property

    ''' <summary>
    ''' Kept in ViewState, so the value survives postbacks of this control and must be serializable.
    ''' </summary>
    Private Property ItemParams As Execucao.ItemParametro
        Get
            Return ViewState("ItemParams")
        End Get
        Set(value As Execucao.ItemParametro)
            ViewState.Add("ItemParams", value)
        End Set
    End Property

    ''' <summary>
    ''' Any exception from the delete is swallowed and reported only as False.
    ''' </summary>
    Public Function DeleteItem(AtividadeId As Integer) As Boolean Implements Interfaces.IWFLModule.DeleteItem
        Try
            Domain.DownloadFile.Delete(AtividadeId)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function RecuperaConfig(AtividadeId As Integer) As String Implements Interfaces.IWFLModule.RecuperaConfig
        ' Produces the string form that GravaConfig expects back as its configuracao argument.
        Return Library.Objects.ConvertObjectToString(Domain.DownloadFile.GetInfo(AtividadeId))
    End Function

    Public Function RelatedItems(atividadeId As Integer) As IEnumerable(Of WFWorkflow.Objects.RelatedItemsInfo) Implements Interfaces.IWFLModule.RelatedItems
        ' No related items are reported; callers receive Nothing rather than an empty sequence.
        Return Nothing
    End Function

    Public Sub GravaConfig(importIdentifier As String, processoId As Integer, atividadeId As Integer, configuracao As String, updateValue As Boolean) Implements Interfaces.IWFLModule.GravaConfig
        Dim objeto = CType(DrataVia.Library.Objects.GetObjectFromString(GetType(Modules.Objects.DownloadFile), configuracao), Modules.Objects.DownloadFile)
        ' The activity id from the configuration string is overwritten, so the row always belongs
        ' to the target activity.
        objeto.AtividadeId = atividadeId
        ' During import, the identifier is replaced by its mapped attachment value, and the
        ' current identifier is passed along to the lookup.
        objeto.AnexoIdentifier = Services.Processo.Import.GetMappedValue(importIdentifier, Constantes.Importacao.TipoMapeamento.Anexo, objeto.AnexoIdentifier)
        ' Updates only when updateValue is set and a row with a positive AtividadeId already
        ' exists; every other case creates a new row.
        If updateValue Then
            Dim df = Domain.DownloadFile.GetInfo(atividadeId)
            If df IsNot Nothing AndAlso df.AtividadeId > 0 Then
                Domain.DownloadFile.Update(objeto)
                Exit Sub
            End If
        End If
        Domain.DownloadFile.Create(objeto)
    End Sub

    Public Event ReturnItem(Retorno As DrataVia.WFWorkflow.Objects.Constantes.RetornoAtividade, listaAtividadesExecutadas As List(Of Integer)) Implements Interfaces.IWFLModule.ReturnItem

    Public Sub Initialize(Item As Execucao.ItemParametro, ParamId As Integer) Implements Interfaces.IWFLModule.Initialize
        Dim im = Domain.DownloadFile.GetInfo(Item.AtividadeId)

        ' A missing row or an AtividadeId below 1 counts as unconfigured: a warning is logged and
        ' Erro is returned without opening anything.
        If im Is Nothing OrElse im.AtividadeId < 1 Then
            Dim activity = Services.Processo.Configuration.Atividade.GetInfo(Item.AtividadeId)
            Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.WARNING, "WFWorkflow Execution", "DownloadFile information not found : " & activity.Nome & " - Item : " & Item.ItemProcesso.Item.Nome, Monitoring.EventCodes.MODULE_ERROR, Nothing)
            RaiseEvent ReturnItem(Constantes.RetornoAtividade.Erro, New List(Of Integer))
            Exit Sub
        End If

        Dim attachments = Services.ItemWorkflow.Anexo.List(Item.ItemProcesso.Item.Id, Item.ItemProcesso.ProcessoId, True, False)
        Dim attachment As Interfaces.IWAnexo
        ' A numeric identifier such as "42" matches attachments from activity 42; other text
        ' matches by activity alias and also requires a file name. Only Modelo and Novo
        ' attachments qualify, and the first match wins.
        If IsNumeric(im.AnexoIdentifier) Then
            attachment = attachments.Where(Function(p) (p.TipoAnexo = Constantes.TipoAnexo.Modelo OrElse p.TipoAnexo = Constantes.TipoAnexo.Novo) AndAlso (p.AtividadeId = CInt(im.AnexoIdentifier))).Select(Function(a) a).FirstOrDefault()
        Else
            attachment = attachments.Where(Function(p) ((p.TipoAnexo = Constantes.TipoAnexo.Modelo OrElse p.TipoAnexo = Constantes.TipoAnexo.Novo) AndAlso (p.AliasAtiv = im.AnexoIdentifier)) And Not String.IsNullOrWhiteSpace(p.NomeArquivo)).Select(Function(a) a).FirstOrDefault()
        End If

        If attachment Is Nothing Then
            Throw New Exception(String.Format("Attachment not found {0}!", im.AnexoIdentifier))
        End If

        Dim scriptDownload As New Text.StringBuilder
        Dim downloadPath As String = String.Empty
        Dim fileContext As New Providers.FileDownloadSourceContext With {
            .ProcessId = Item.ItemProcesso.ProcessoId,
            .ActivityId = Item.AtividadeId,
            .ItemId = Item.ItemProcesso.Item.Id
        }

        Try
            If attachment IsNot Nothing Then
                ' The download context is attributed to the activity that produced the attachment
                ' when it has one, and to the current activity otherwise.
                If attachment.AtividadeId > 0 Then fileContext.ActivityId = attachment.AtividadeId
            End If
        Catch
        End Try

        ' Novo attachments get the shared download expiry date and their own access list, with
        ' NULLFILE standing in for a missing file name. Modelo attachments use a path built from
        ' the item object, Date.MinValue and an empty access string.
        If attachment.TipoAnexo = Constantes.TipoAnexo.Novo Then
            downloadPath = ValdaRex.PortalCore.Handlers.DownloadHandler.GetLink(Services.ItemWorkflow.GetItemPath(Item.ItemProcesso.Item.Id, False) & If(attachment.NomeArquivo, "NULLFILE"), New Guid(ModuleGuid), fileContext, Services.ItemWorkflow.Anexo.GetDownloadExpireDate(), attachment.ListaAcesso)
        Else
            downloadPath = Services.ItemWorkflow.GetItemPath(Item.ItemProcesso.Item, False)
            downloadPath &= attachment.NomeArquivo
            downloadPath = ValdaRex.PortalCore.Handlers.DownloadHandler.GetLink(downloadPath, New Guid(ModuleGuid), fileContext, Date.MinValue, "")
        End If
        ' Opens the link in a new window, then after 1000 ms posts back through btncontinue, so
        ' the workflow continues without a user click.
        scriptDownload.AppendFormat("window.open('{0}');", downloadPath)
        scriptDownload.Append("setTimeout(function(){")
        scriptDownload.AppendFormat("__doPostBack('{0}','');", btncontinue.UniqueID)
        scriptDownload.Append("}, 1000);")
        SetModuleStartupScript("Download", scriptDownload.ToString())
    End Sub

    Private Sub btncontinue_Click(sender As Object, e As EventArgs) Handles btncontinue.Click
        RaiseEvent ReturnItem(Constantes.RetornoAtividade.Ok, New List(Of Integer))
    End Sub
End Class
End Namespace
