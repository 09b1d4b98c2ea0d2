' Runs a workflow activity that attaches one file to the current workflow item, either from a user
' upload or automatically from activity settings. Initialize either returns at once for automatic
' execution or shows the upload control after trying an automatic attach. ExecMethod, TryBlindExec
' and btnok_Click all end in AttachFile, which records the attachment, copies the file into the
' item's folder and writes history. The item parameters are kept in ViewState by TryBlindExec, and
' AttachFile and GetTempFilePath read them, so TryBlindExec must run before either.
' RecuperaConfig, GravaConfig, RelatedItems and DeleteItem handle the stored module configuration
' for export, import and removal.
Option Explicit On
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI
Imports DrataVia.Globalization
Imports DrataVia.ValdaRex.Management.HttpContextSettings
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.WFWorkflow.Domain.Utilities
Imports DrataVia.WFWorkflow.Modules.Domain
Imports DrataVia.WFWorkflow.Modules.Objects
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Constantes.Importacao
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Objects.Interfaces

Namespace WFWorkflow.Modules.UI
Partial Public Class Arquivo1
    Inherits WFWorkflow.Services.UI.LorvavexComponentFactory
    Implements IWFLModule
    Implements IWFLBlindExec

#Region "Component Implementation"
    ''' <summary>
    ''' Kept in ViewState so the parameters set during Initialize are still there when the upload
    ''' button posts back to btnok_Click.
    ''' </summary>
    Private Property ItemParams As ItemParametro
        Get
            Return ViewState("ItemParams")
        End Get
        Set(ByVal value As ItemParametro)
            ViewState.Add("ItemParams", value)
        End Set
    End Property
#End Region


#Region "IWFLModule Implementation"
    Public ReadOnly Property IsInteractive As Boolean Implements IWFLModule.IsInteractive
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property ModuleGuid As String Implements IWFLModule.ModuleGuid
        Get
            Return "8380B8F6-7B11-42a7-842E-1B40A261394E"
        End Get
    End Property

    ''' <summary>
    ''' Any exception from the delete is swallowed and reported only as False.
    ''' </summary>
    Function DeleteItem(ByVal AtividadeId As Integer) As Boolean Implements IWFLModule.DeleteItem
        Try
            Domain.Arquivo.Delete(AtividadeId)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Serializes the stored configuration to a string, the same form GravaConfig reads back with
    ''' GetObjectFromString.
    ''' </summary>
    Public Function RecuperaConfig(ByVal AtividadeId As Integer) As String Implements IWFLModule.RecuperaConfig
        Return Library.Objects.ConvertObjectToString(Domain.Arquivo.GetInfo(AtividadeId))
    End Function
    ''' <summary>
    ''' Retorna uma lista de relacionamentos dos itens com este módulo.
    ''' </summary>
    ''' <param name="atividadeId">Identificador da atividade ao qual o módulo deve ser consultado.</param>
    ''' <remarks>Usado para exportação dos itens</remarks>
    Public Function RelatedItems(atividadeId As Integer) As System.Collections.Generic.IEnumerable(Of DrataVia.WFWorkflow.Objects.RelatedItemsInfo) Implements IWFLModule.RelatedItems
        Dim arquivoConfig As Objects.Arquivo = Domain.Arquivo.GetInfo(atividadeId)

        ' A missing configuration or empty access list gives Nothing rather than an empty list.
        If arquivoConfig Is Nothing Then
            Return Nothing
        End If

        If String.IsNullOrWhiteSpace(arquivoConfig.ListaAcesso) Then
            Return Nothing
        End If

        Dim acessos As New List(Of String)
        Dim retornolista As New List(Of DrataVia.WFWorkflow.Objects.RelatedItemsInfo)

        acessos.AddRange(arquivoConfig.ListaAcesso.Split(";"))

        ' Blank segments are skipped, so "a;;b;" yields two permission mappings, "a" and "b".
        For i As Integer = 0 To (acessos.Count - 1)
            If String.IsNullOrWhiteSpace(acessos(i)) Then
                Continue For
            End If
            retornolista.Add(New DrataVia.WFWorkflow.Objects.RelatedItemsInfo(Constantes.Importacao.TipoMapeamento.Permissoes, acessos(i)))
        Next

        Return retornolista
    End Function

    Public Sub GravaConfig(ByVal importIdentifier As String, ByVal processoId As Integer, ByVal atividadeId As Integer, ByVal configuracao As String, ByVal updateValue As Boolean) Implements IWFLModule.GravaConfig
        Dim arquivoConfig As Objects.Arquivo = Library.Objects.GetObjectFromString(GetType(Objects.Arquivo), configuracao)
        arquivoConfig.AtividadeId = atividadeId

        'trata listas de acesso
        arquivoConfig.ListaAcesso = DrataVia.WFWorkflow.Services.Processo.Import.ReplaceAccessList(importIdentifier, arquivoConfig.ListaAcesso)

        ' Access lists and activity ids in the text are rewritten through the import identifier
        ' before the configuration is saved.
        arquivoConfig.Texto = DrataVia.WFWorkflow.Services.Processo.Import.ReplaceActivityIds(importIdentifier, arquivoConfig.Texto)

        ' Updates only when updateValue is set and a stored record with a positive AtividadeId
        ' exists; every other case creates a new record.
        If updateValue Then
            Dim configExistente As Objects.Arquivo = Domain.Arquivo.GetInfo(atividadeId)
            If Not (configExistente Is Nothing) Then
                If configExistente.AtividadeId > 0 Then
                    Domain.Arquivo.Update(arquivoConfig)
                    Exit Sub
                End If
            End If
        End If
        Domain.Arquivo.Create(arquivoConfig)
    End Sub
#End Region


#Region "IWFL Implementation"
    Public Event ReturnItem(ByVal retorno As RetornoAtividade, ByVal stepList As List(Of Integer)) Implements IWFLModule.ReturnItem


    Public Sub Initialize(ByVal Item As ItemParametro, ByVal ParamId As Integer) Implements IWFLModule.Initialize
        ' When BlindExecute finds automatic-attach settings, nothing is rendered and Initialize
        ' returns without raising ReturnItem.
        If BlindExecute(Item.AtividadeId) Then
            Exit Sub
        End If
        TrataRegionalization()

        Dim bvaItem As Objects.Arquivo = Domain.Arquivo.GetInfo(Item.AtividadeId)

        ' A missing or unsaved file configuration is logged as a warning and the activity ends
        ' with ErroExecucao.
        If bvaItem Is Nothing OrElse bvaItem.AtividadeId < 1 Then
            Dim da As Atividade = Services.Processo.Configuration.Atividade.GetInfo(Item.AtividadeId)
            Monitoring.Events.Raise(Monitoring.EventTypes.Warning, "WFWorkflow Execution", "File information not found : " & da.Nome & " - Item : " & Item.ItemProcesso.Item.Nome, Monitoring.EventCodes.GenericExecutionError, Nothing)
            RaiseEvent ReturnItem(Constantes.RetornoAtividade.ErroExecucao, New List(Of Integer))
            Exit Sub
        End If


        lbltexto.Text = Services.Tools.TrataCamposDinamicos(bvaItem.Texto, Item)
        If lbltexto.Text = "" Then
            lbltexto.Text = MngGlossary.GetText("uploadfile")
        End If

        ' With useuploadasfallback on, BlindExecute returned False, yet the automatic attach is
        ' still tried here; the upload control is prepared only if that fails. TryBlindExec also
        ' stores ItemParams, which PrepareAsyncUpload needs for GetTempFilePath.
        If TryBlindExec(Item) Then
            RaiseEvent ReturnItem(RetornoAtividade.Sucesso, New List(Of Integer))
        Else
            PrepareAsyncUpload(bvaItem.Extensao)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Trata dados de idioma
    ''' </summary>
    Private Sub TrataRegionalization()
        btnok.Text = Glossary.GetText("ok", Nothing)
    End Sub

    ''' <summary>
    ''' Prepara o RadAsyncUpload para receber arquivos
    ''' </summary>
    Private Sub PrepareAsyncUpload(extentions As String)
        fuarquivo.Localization.Cancel = "Cancelar"
        fuarquivo.Localization.Remove = "Remover"
        fuarquivo.Localization.Select = "Selecionar"
        If Not String.IsNullOrWhiteSpace(extentions) Then
            Try
                ' For "*.PDF;*.Doc" this gives ".pdf" and ".doc"; a failure is logged and the
                ' extension list is left unset.
                fuarquivo.AllowedFileExtensions = extentions.ToLower.Replace("*", String.Empty).Split(";")
            Catch ex As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.ErrorLog, "Arquivo.PrepareAsyncUpload()", ex.ToString)
            End Try
        Else
            'se não tem extensão cadastrada na atividade, tenta verificar config de leitores para pegar a ext gerenciada por eles
            Dim dicreaders = ValdaRex.Management.Settings.Readers.GetReaders
            Dim listext As New List(Of String)
            ' Only readers with a non-blank extension and AllowUpload contribute; reader
            ' extensions are not lowercased.
            If Not dicreaders Is Nothing AndAlso dicreaders.Any Then
                For i As Integer = 0 To (dicreaders.Count - 1)
                    If Not String.IsNullOrWhiteSpace(dicreaders.ElementAt(i).Value.Extention) Then
                        If dicreaders.ElementAt(i).Value.AllowUpload Then
                            listext.Add(dicreaders.ElementAt(i).Value.Extention.Replace("*", String.Empty))
                        End If
                    End If
                Next
                ' An empty list becomes Nothing so the control's allowed extensions stay unset.
                If Not listext.Any Then
                    listext = Nothing
                End If
            End If
            If Not listext Is Nothing Then
                fuarquivo.AllowedFileExtensions = listext.ToArray
            End If
        End If
        ' Uploads land in the item's Temp folder, which btnok_Click later checks for the file.
        fuarquivo.TargetFolder = GetTempFilePath()

        ' The upload size limit is applied unless the setting turns it off.
        If Not Library.Settings.GetSetting(Of Boolean)("Lorvavex.RemoveAttachmentSizeLimit", False) Then
            ' Ajusta o tamanho especificado em útil de usuários para setar o limite do RadAd
            fuarquivo.MaxFileSize = Tools.GetRadUploadFileMaxSize()
        End If
    End Sub

    Private Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        'verifica se o arquivo foi selecionado
        If fuarquivo.UploadedFiles.Count = 0 OrElse Not System.IO.File.Exists(System.IO.Path.Combine(fuarquivo.TargetFolder, fuarquivo.UploadedFiles(0).FileName)) Then
            SetModuleStartupScript("FileMissing", "alert('" & MngGlossary.GetText("filemissing") & "');")
            Exit Sub
        End If

        ' Passing True deletes the temporary upload after it has been copied into the item folder.
        If AttachFile(fuarquivo.UploadedFiles(0).FileName, fuarquivo.TargetFolder, True) Then
            RaiseEvent ReturnItem(RetornoAtividade.Sucesso, New List(Of Integer))
        Else
            RaiseEvent ReturnItem(RetornoAtividade.ErroExecucao, New List(Of Integer))
        End If
    End Sub

#Region "IWFLBlindExec Implementation"
    ''' <summary>
    ''' Verifica se existe configuração setada para exec automática deste módulo
    ''' </summary>
    ''' <param name="AtividadeId">ID da atividade</param>
    ''' <returns>True para módulo com configuração de exec automatica setada</returns>
    Public Function BlindExecute(ByVal AtividadeId As Integer) As Boolean Implements IWFLBlindExec.BlindExecute
        'Recupera os dados da atividade
        Dim da As Atividade = Services.Processo.Configuration.Atividade.GetInfo(AtividadeId)

        ' When this flag is on, False is returned so that Initialize shows the upload control,
        ' which then serves as a fallback.
        Dim removedefaultbehaviour As Boolean = da.LeConfiguracao(Of Boolean)("useuploadasfallback", False)
        If removedefaultbehaviour Then
            Return False
        Else
            'verifica se tem arquivo físico para anexar
            Dim filepath As String = da.LeConfiguracao(Of String)("filepath", String.Empty)
            Dim base64content As String = da.LeConfiguracao(Of String)("base64content", String.Empty)

            ' Only the presence of the raw settings is checked here; dynamic fields are resolved
            ' later in TryBlindExec.
            Return (Not String.IsNullOrWhiteSpace(filepath) OrElse Not String.IsNullOrWhiteSpace(base64content))
        End If
    End Function

    Public Function ExecMethod(ByRef ExecParams As ExecParametros) As RetornoAtividade Implements IWFLBlindExec.ExecMethod
        Try
            ' Turning a False result into an exception lets the single Catch log it through
            ' CreateErrorMessage and return ErroExecucao.
            If Not TryBlindExec(ExecParams.ItemInfo) Then
                Throw New Exception(String.Format("Cannot load the file dynamically for activity #{0}", ExecParams.ItemInfo.AtividadeId))
            End If
            Return Constantes.RetornoAtividade.Sucesso
        Catch ex As Exception
            CreateErrorMessage(ExecParams.ItemInfo.ItemProcesso, ex)
            Return Constantes.RetornoAtividade.ErroExecucao
        End Try
    End Function
    Private Function TryBlindExec(itemExecParams As Execucao.ItemParametro) As Boolean
        ' Must run first, because AttachFile and GetTempFilePath read ItemParams.
        ItemParams = itemExecParams     'Salva na viewstate para ter acesso em callbacks
        Dim da As Atividade = Services.Processo.Configuration.Atividade.GetInfo(itemExecParams.AtividadeId)

        Dim base64content As String = da.LeConfiguracao(Of String)("base64content", String.Empty)
        ' Base64 content has priority; if it is blank or its attach fails, the filepath setting is
        ' tried next.
        base64content = Services.Tools.TrataCamposDinamicos(base64content, itemExecParams)
        If Not String.IsNullOrWhiteSpace(base64content) Then

            'verifica nome do arquivo
            Dim filename As String = da.LeConfiguracao(Of String)("base64filename", String.Empty)
            filename = Services.Tools.TrataCamposDinamicos(filename, itemExecParams)
            ' Without a configured name the alias and stored extension are used, for example alias
            ' "Contrato" with no extension gives "Contrato.txt".
            If String.IsNullOrWhiteSpace(filename) Then
                Dim ext As String = Domain.Arquivo.GetInfo(itemExecParams.AtividadeId).Extensao
                If String.IsNullOrWhiteSpace(ext) Then
                    ext = "txt"
                End If
                filename = String.Format("{0}.{1}", da.AliasAnexo, ext)
            End If
            'grava em arquivo
            Dim sourcepath As String = GetTempFilePath()
            ' The decoded bytes go to the item's Temp folder and are deleted after a successful
            ' attach.
            IO.File.WriteAllBytes(IO.Path.Combine(sourcepath, filename), Convert.FromBase64String(base64content))

            'tenta anexar
            If AttachFile(filename, sourcepath, True) Then
                Return True
            End If
        End If


        'verifica se tem arquivo físico para anexar
        Dim filepath As String = da.LeConfiguracao(Of String)("filepath", String.Empty)
        filepath = Services.Tools.TrataCamposDinamicos(filepath, itemExecParams)
        If Not String.IsNullOrWhiteSpace(filepath) AndAlso IO.File.Exists(filepath) Then
            ' The path is split at its last backslash: "C:\in\a.pdf" gives name "a.pdf" in folder
            ' "C:\in"; False leaves the source file in place.
            Return AttachFile(filepath.Substring(filepath.LastIndexOf("\") + 1), filepath.Substring(0, filepath.LastIndexOf("\")), False)
        End If

        Return False
    End Function

#End Region

    Public Function AttachFile(ByVal filename As String, ByVal filepath As String, ByVal deletesource As Boolean) As Boolean
        Try
            ' Relies on ItemParams having been set by TryBlindExec.
            Dim arquivoConfig As Objects.Arquivo = Domain.Arquivo.GetInfo(ItemParams.AtividadeId)
            Dim da As Atividade = Services.Processo.Configuration.Atividade.GetInfo(ItemParams.AtividadeId)

            'Cria registro de anexo para o aquivo
            Dim Anexo As New AnexoItem
            'inativa anexos anteriores com o mesmo alias do módulo atual
            Services.ItemWorkflow.Anexo.EliminaAtivosAtividade(ItemParams.ItemProcesso.Item.Id, ItemParams.AtividadeId, ItemParams.EtapaItem.SubProcessId, Anexo.Id)

            With Anexo
                .AliasAtiv = arquivoConfig.AliasAnexo
                .AtividadeId = ItemParams.AtividadeId
                .Ativo = True
                .Content = ""
                .Descricao = String.Format(MngGlossary.GetText("fileuploaded"), da.Nome)
                .Inclusao = Now
                .Item = ItemParams.ItemProcesso.Item
                .ListaAcesso = arquivoConfig.ListaAcesso
                .Modulo = MngGlossary.GetText("file")
                .Nome = filename
                .NomeArquivo = filename
                .ProcessoId = ItemParams.ItemProcesso.ProcessoId
                .TipoAnexo = Constantes.TipoAnexo.Interno
                .UserId = ValdaRex.Management.Settings.CurrentUser.Id
                .SubProcessId = GetSubProcessId(ItemParams)
                .EtapaId = ItemParams.StepId
                ' The record is created first so its Id can be built into the stored file name
                ' below.
                If Services.ItemWorkflow.Anexo.Create(Anexo) < 1 Then
                    Throw New Exception("Item attachment could not be created!")
                End If
            End With
            ' With Id 7, "report.pdf" becomes "report_007.pdf" and "notes" without an extension
            ' becomes "notes_007"; Ids above 999 keep all their digits.
            Dim extIndex As Integer = Anexo.Nome.LastIndexOf(".")
            If extIndex < 0 Then extIndex = Anexo.Nome.Length
            Anexo.NomeArquivo = Anexo.Nome.Insert(extIndex, "_" & Anexo.Id.ToString("000"))

            ' The source is read under the original name, while the copy in the item folder uses
            ' the Id-suffixed name.
            System.IO.File.Copy(System.IO.Path.Combine(filepath, Anexo.Nome), System.IO.Path.Combine(Services.ItemWorkflow.GetItemPath(ItemParams.ItemProcesso.Item, True), Anexo.NomeArquivo))
            Try
                ' A failed source delete is only logged and does not fail the attach.
                If deletesource Then IO.File.Delete(System.IO.Path.Combine(filepath, Anexo.Nome))
            Catch ex As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.ErrorLog, "File Module Delete", ex.ToString, Monitoring.EventCodes.GenericExecutionError, Nothing)
            End Try

            ' Saves the new NomeArquivo, which was set after Create.
            Services.ItemWorkflow.Anexo.Update(Anexo)

            'Adiciona histórico do item
            Services.ItemWorkflow.Historico.Create(ItemParams, String.Format(MngGlossary.GetText("fileuploaded"), da.Nome), HistoryLogLevel.FileLevel, 0, ValdaRex.Management.Settings.CurrentUser.Id)

            Return True
        Catch ex As Exception
            CreateErrorMessage(ItemParams.ItemProcesso, ex)
            Return False
        End Try
    End Function

    Private Sub CreateErrorMessage(ByVal itemProcesso As IWItemProcesso, ByVal ex As Exception)
        Dim sb As New Text.StringBuilder
        sb.AppendLine("File Module Error")
        ' AppendFormat adds no line breaks, so the name and the three ids share one line before
        ' the exception text.
        sb.AppendFormat("ItemName : {0} ", itemProcesso.Item.Nome)
        sb.AppendFormat("ItemWorkflowID : {0} ", itemProcesso.Item.Id)
        sb.AppendFormat("ItemProcessoID : {0} ", itemProcesso.Id)
        sb.AppendLine("")
        sb.AppendLine(ex.ToString)
        Monitoring.Events.Raise(Monitoring.EventTypes.Exception, "WFWorkflow File Module", sb.ToString, Monitoring.EventCodes.GenericExecutionError, Nothing)
    End Sub

    ''' <summary>
    ''' Recupera caminho de arquivos temporários de acordo com o item carregado
    ''' </summary>
    Private Function GetTempFilePath() As String
        ' The Temp folder is shared by the upload target and the base64 writes;
        ' Library.Folders.Create is called on it before the path is returned.
        Dim tempfolder As String = IO.Path.Combine(Services.ItemWorkflow.GetItemPath(ItemParams.ItemProcesso.Item, True), "Temp\")

        Library.Folders.Create(tempfolder, Nothing)

        Return tempfolder
    End Function
End Class
End Namespace
