' A non-interactive workflow module that copies an attachment from an item in another process into
' the current item when its activity runs. Each activity's settings (source process and attachment
' alias) are stored through Domain.DadosExternos. RecuperaConfig writes them out as a DADOSEXTERNO
' XML element carrying the source process GUID, and GravaConfig parses that XML back, turning the
' GUID into a process id before it creates or updates the record. At run time ExecMethod loads the
' record, finds the attachment through GetAnexo and GetInfoAnexo, creates a copy on the current
' item, copies the physical file when needed and logs history. The documentation members format
' glossary text from the same stored record.
Imports DrataVia.WFWorkflow.Services.UI
Imports System.Xml.Linq
Imports System.Text
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.Library
Imports DrataVia.WFWorkflow.Objects.ImportJob
Imports DrataVia.WFWorkflow.Modules.Domain
Imports DrataVia.WFWorkflow.Modules.Objects
Imports DrataVia.WFWorkflow.Modules
Imports DrataVia.WFWorkflow.Domain

Namespace WFWorkflow.Modules.UI
Public Class DadosExternos1
    Inherits LorvavexComponentFactory
    Implements IWFLModule, IWFLBlindExec, IWFLDocumentation

    ''' <summary>
    ''' False marks the module as running without user input; its work is done in ExecMethod.
    ''' </summary>
    Public ReadOnly Property IsInteractive As Boolean Implements IWFLModule.IsInteractive
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property ModuleGuid() As String Implements IWFLModule.ModuleGuid
        Get
            Return "C9D1B328-6F78-4322-8952-287866F17E5B"
        End Get
    End Property

    ''' <summary>
    ''' Ignores the activity id and returns True; nothing is done here.
    ''' </summary>
    Public Function BlindExecute(AtividadeId As Integer) As Boolean Implements IWFLBlindExec.BlindExecute
        Return True
    End Function

    Public Function DeleteItem(AtividadeId As Integer) As Boolean Implements IWFLModule.DeleteItem
        ' Any exception from the delete is swallowed and reported only as False, so the caller
        ' gets no message.
        Try
            Domain.DadosExternos.Delete(AtividadeId)
            Return True
        Catch ex As Exception

            Return False

        End Try
    End Function

    ''' <summary>
    ''' Returns an empty string when there is no record or its ProcessoId is 0, so an activity with
    ''' no source process exports no configuration.
    ''' </summary>
    Public Function RecuperaConfig(AtividadeId As Integer) As String Implements IWFLModule.RecuperaConfig
        Dim info As Objects.DadosExternos = Domain.DadosExternos.GetInfo(AtividadeId)

        If info Is Nothing Then
            Return (String.Empty)
        End If

        If (info.ProcessoId = 0) Then
            Return (String.Empty)
        End If


        'pegando informaçoes 
        Dim strxml As XElement = New XElement("DADOSEXTERNO",
                                            New XAttribute("AtividadeId", info.AtividadeId),
                                            New XAttribute("ProcessoId", info.ProcessoId),
                                            New XAttribute("AliasAnexo", info.AliasAnexo),
                                            ToXElement(info.ProcessoId))

        ' For ProcessoId 12 the result is a DADOSEXTERNO element with AtividadeId, ProcessoId="12"
        ' and AliasAnexo attributes plus a PROCESSO child; when ToXElement returns Nothing the
        ' child is left out, because XElement ignores null content.
        Return strxml.ToString
    End Function

    ''' <summary>
    ''' GravaConfig resolves this GUID (the process Identifier), not the numeric ProcessoId
    ''' attribute, when it loads the configuration back.
    ''' </summary>
    Private Function ToXElement(processoId As Integer) As XElement

        ' A non-positive id and an unknown process both yield Nothing, which drops the PROCESSO
        ' child from the XML.
        If processoId <= 0 Then
            Return Nothing
        End If

        Dim info As WFWorkflow.Objects.Processo = Services.Processo.GetInfo(processoId)

        If info Is Nothing Then
            Return Nothing
        End If

        Return New XElement("PROCESSO", New XAttribute("ProcessoGuid", info.Identifier))
    End Function
    ''' <summary>
    ''' Returns Nothing rather than an empty sequence.
    ''' </summary>
    Public Function RelatedItems(atividadeId As Integer) As IEnumerable(Of RelatedItemsInfo) Implements IWFLModule.RelatedItems
        Return Nothing
    End Function

    Public Sub GravaConfig(importIdentifier As String, processoId As Integer, atividadeId As Integer, configuracao As String, updateValue As Boolean) Implements IWFLModule.GravaConfig
        'identificando a configuracao

        Dim xConfig As XElement = XElement.Parse(configuracao)
        If xConfig Is Nothing Then Exit Sub
        Dim ResultMessage As String = String.Empty
        ' Without a PROCESSO child the whole block is skipped, so nothing is saved and the stored
        ' record stays as it was.
        Dim Externo As XElement = xConfig.Element("PROCESSO")

        Dim subProcesso As WFWorkflow.Objects.Processo = Nothing
        Dim nDadoExt As Modules.Objects.DadosExternos

        If Externo IsNot Nothing Then

            ' A failed GUID lookup is caught rather than thrown, so the record is still saved with
            ' ProcessoId 0; the message is rethrown only after the save.
            Try
                subProcesso = Services.Processo.GetInfobyGuid(CStr(Externo.Attribute("ProcessoGuid")))

            Catch ex As Exception
                ResultMessage = ex.Message
            End Try

            nDadoExt = New Modules.Objects.DadosExternos
            ' When updating, the existing record is loaded; if there is none (Nothing or
            ' AtividadeId 0) the call falls back to Create with a fresh object.
            If updateValue Then
                nDadoExt = Modules.Domain.DadosExternos.GetInfo(atividadeId)
                If nDadoExt Is Nothing OrElse nDadoExt.AtividadeId = 0 Then
                    updateValue = False
                    If nDadoExt Is Nothing Then nDadoExt = New Modules.Objects.DadosExternos
                End If
            End If

            nDadoExt.AtividadeId = atividadeId
            nDadoExt.ProcessoId = If(subProcesso IsNot Nothing, subProcesso.Id, 0)
            ' The root must carry AliasAnexo; if it is missing, .Value throws before anything is
            ' saved.
            nDadoExt.AliasAnexo = xConfig.Attribute("AliasAnexo").Value

            If updateValue Then
                Domain.DadosExternos.Update(nDadoExt)
            Else
                Domain.DadosExternos.Create(nDadoExt)
            End If

            ' Rethrows the lookup error from above, after the record has already been written.
            If Not String.IsNullOrWhiteSpace(ResultMessage) Then
                Throw New Exception(ResultMessage)
            End If

        End If

    End Sub

    ''' <summary>
    ''' First tries the import mapping of type FluxoSubprocessoEntrada keyed
    ''' "processGuid;entradaGuid"; for example a mapped value "42" loads entry point 42. A missing
    ''' or non-numeric mapping leaves pontoEntradaId at 0, so the GUID lookup is used instead, and
    ''' that lookup throws when it finds nothing.
    ''' </summary>
    Private Function GetPontoEntrada(importIdentifier As String, processGuid As String, entradaGuid As String, atividadeId As Integer) As WFWorkflow.Objects.PontoEntrada

        Dim pontoEntradaId As Integer = 0
        Int32.TryParse(Services.Processo.Import.GetMappedValue(importIdentifier, Constantes.Importacao.TipoMapeamento.FluxoSubprocessoEntrada, String.Format("{0};{1}", processGuid, entradaGuid)), pontoEntradaId)

        If pontoEntradaId > 0 Then
            Return Services.Processo.Configuration.PontoEntrada.GetInfo(pontoEntradaId)
        Else
            Dim pontoEntrada As WFWorkflow.Objects.PontoEntrada = Services.Processo.Configuration.PontoEntrada.GetInfobyGuid(entradaGuid, processGuid)
            If (pontoEntrada Is Nothing) Then
                Throw New Exception(String.Format("[{0}] Cannot retrieve entry point info {1}", atividadeId, entradaGuid))
            End If
            Return pontoEntrada
        End If

    End Function
#Region "ComponentFactoryFunctions"

    ''' <summary>
    ''' Empty; this module keeps no per-item state to set up.
    ''' </summary>
    Public Sub Initialize(Item As Execucao.ItemParametro, ParamId As Integer) Implements IWFLModule.Initialize

    End Sub
#End Region

#Region "IWFLDocumentation"
    ''' <summary>
    ''' Fills glossary text "execextdata" with the activity name as {0} and the source process name
    ''' as {1}; it assumes the record, the process and the activity all exist.
    ''' </summary>
    Public Function GetDescription(ByVal itemId As Int32) As String Implements IWFLDocumentation.GetDescription
        Dim ext As Objects.DadosExternos = Domain.DadosExternos.GetInfo(itemId)
        Dim module_link As WFWorkflow.Objects.Processo = Services.Processo.GetInfo(ext.ProcessoId)
        Dim atv_link As WFWorkflow.Objects.Atividade = Services.Processo.Configuration.Atividade.GetInfo(ext.AtividadeId)
        Return String.Format(Domain.MngGlossary.GetText("execextdata"), atv_link.Nome, module_link.Nome)
    End Function

    ''' <summary>
    ''' Returns one entry built from "depextdata" with the activity name, the title of that
    ''' activity's module and the source process name; like GetDescription it assumes every lookup
    ''' finds something.
    ''' </summary>
    Public Function GetExternalDependencies(itemId As Integer) As List(Of String) Implements IWFLDocumentation.GetExternalDependencies
        Dim ext As Objects.DadosExternos
        Dim module_link As WFWorkflow.Objects.Processo
        Dim atv_link As WFWorkflow.Objects.Atividade
        Dim atvMod As WFWorkflow.Objects.Modulo

        ext = Domain.DadosExternos.GetInfo(itemId)
        module_link = Services.Processo.GetInfo(ext.ProcessoId)
        atv_link = Services.Processo.Configuration.Atividade.GetInfo(ext.AtividadeId)
        atvMod = Services.Configuration.Modulo.GetInfo(atv_link.ModuloGUID)
        Dim dep_LIST As New List(Of String)
        dep_LIST.Add(String.Format(Domain.MngGlossary.GetText("depextdata"), atv_link.Nome, atvMod.Titulo, module_link.Nome))
        Return dep_LIST
    End Function

    Public Function GetComments(itemId As Integer) As String Implements IWFLDocumentation.GetComments
        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns Nothing, not an empty list.
    ''' </summary>
    Public Function GetInternalDependencies(itemId As Integer) As List(Of String) Implements IWFLDocumentation.GetInternalDependencies
        Return Nothing
    End Function
#End Region

    ''' <summary>
    ''' Every exception inside, including the missing-configuration and missing-attachment cases, is
    ''' raised as a monitoring event and turned into Falha.
    ''' </summary>
    Public Function ExecMethod(ByRef ExecParams As Execucao.ExecParametros) As Constantes.RetornoAtividade Implements IWFLBlindExec.ExecMethod

        Try

            Dim externo As Objects.DadosExternos = Domain.DadosExternos.GetInfo(ExecParams.ItemInfo.AtividadeId)
            ' A record with AtividadeId below 1 counts as missing configuration.
            If externo Is Nothing OrElse externo.AtividadeId < 1 Then
                Throw New Exception("Import data information not found!")
            End If

            Dim ativ As WFWorkflow.Objects.Atividade = Services.Processo.Configuration.Atividade.GetInfo(ExecParams.ItemInfo.AtividadeId)

            'pegano anexo vindo do externos
            Dim anexoExterno As IWAnexo = Me.GetAnexo(externo, ExecParams)

            If anexoExterno Is Nothing Then
                Throw New Exception("The external data for " & ativ.Nome & " could not be found!")
            End If

            'inserindo anexo no item
            Dim anexo As New WFWorkflow.Objects.AnexoItem With {
                .AliasAtiv = anexoExterno.AliasAtiv,
                .AtividadeId = ExecParams.ItemInfo.AtividadeId,
                .Ativo = True,
                .Content = anexoExterno.Content,
                .Descricao = String.Format(MngGlossary.GetText("importeddata"), ativ.Nome).Trim,
                .Inclusao = Now,
                .Item = ExecParams.ItemInfo.ItemProcesso.Item,
                .ListaAcesso = anexoExterno.ListaAcesso,
                .Modulo = MngGlossary.GetText("extdata"),
                .Nome = anexoExterno.Nome,
                .NomeArquivo = anexoExterno.NomeArquivo,
                .ProcessoId = ExecParams.ItemInfo.ItemProcesso.ProcessoId,
                .TipoAnexo = anexoExterno.TipoAnexo,
                .UserId = anexoExterno.UserId,
                .SubProcessId = GetSubProcessId(ExecParams),
                .EtapaId = ExecParams.ItemInfo.StepId
        }

            ' The new attachment copies content, names and access list from the source but is tied
            ' to the current item, process, step and subprocess. An id below 1 from Create returns
            ' Falha without raising a monitoring event.
            If Services.ItemWorkflow.Anexo.Create(anexo) < 1 Then
                Return Constantes.RetornoAtividade.Falha
            End If

            ' The file is copied only when there is a file name and the source belongs to a
            ' different item; when it is the same item the file is already in that item's folder.
            If anexo.NomeArquivo <> "" AndAlso anexoExterno.ItemWorkflowId <> anexo.Item.Id Then

                ' GetItemPath's result is joined directly with the file name, with no separator
                ' added.
                Dim extFilePath As String = Services.ItemWorkflow.GetItemPath(anexoExterno.ItemWorkflowId, True) & anexo.NomeArquivo
                Dim itemFilePath As String = Services.ItemWorkflow.GetItemPath(anexo.Item, True)
                ' The target folder is created before the copy so that File.Copy has a destination
                ' directory.
                Library.Folders.Create(itemFilePath, Nothing)
                itemFilePath &= anexo.NomeArquivo

                ' File.Copy without an overwrite flag throws when the target exists, so an earlier
                ' copy is deleted first.
                If System.IO.File.Exists(itemFilePath) Then System.IO.File.Delete(itemFilePath)

                System.IO.File.Copy(extFilePath, itemFilePath)

            End If

            ' The history text uses the same "importeddata" glossary entry as the attachment
            ' description, logged at Information_Label.
            Services.ItemWorkflow.Historico.Create(ExecParams.ItemInfo, String.Format(MngGlossary.GetText("importeddata"), ativ.Nome), Constantes.HistoryLogLevel.Information_Label, ExecParams.EventoId, ExecParams.UserId)

            Return Constantes.RetornoAtividade.Sucesso

        Catch ex As Exception

            ' The report names the item, its workflow and process ids and its counter, followed by
            ' the full exception text.
            Dim m As New StringBuilder
            m.AppendLine("WFWorkflow File Module Error")
            m.AppendFormat("ItemName : {0} ", ExecParams.ItemInfo.ItemProcesso.Item.Nome)
            m.AppendFormat("ItemWorkflowID : {0} ", ExecParams.ItemInfo.ItemProcesso.Item.Id)
            m.AppendFormat("ItemProcessoID : {0} ", ExecParams.ItemInfo.ItemProcesso.Id)
            m.AppendFormat("CounterID : {0} ", ExecParams.ItemInfo.ItemProcesso.CounterId)
            m.AppendLine("")
            m.AppendLine(ex.ToString())
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "WFWorkflow External Data Module", m.ToString, Monitoring.EventCodes.Module_Error, Nothing)

            Return Constantes.RetornoAtividade.Falha

        End Try

    End Function


    ''' <summary>
    ''' Searches the current item process first; if no attachment with a positive Id is found, it
    ''' looks up the same item's related item process in the configured source process and searches
    ''' there. Both searches use the current step's SubProcessId.
    ''' </summary>
    Private Function GetAnexo(Externo As Modules.Objects.DadosExternos, ExecParams As Execucao.ExecParametros) As IWAnexo

        Dim retorno As IWAnexo = Me.GetInfoAnexo(Externo.AliasAnexo, ExecParams.ItemInfo.ItemProcesso.Id, ExecParams.ItemInfo.EtapaItem.SubProcessId)

        If retorno IsNot Nothing AndAlso retorno.Id > 0 Then
            Return retorno
        End If

        Dim itemProcesso As IWItemProcesso = Services.ItemProcesso.GetItemRelacionado(ExecParams.ItemInfo.ItemProcesso.Item, Externo.ProcessoId, False)

        ' If the item has no related item process in the source process there is nowhere else to
        ' look, and ExecMethod reports the data as not found.
        If itemProcesso Is Nothing Then Return Nothing

        retorno = Me.GetInfoAnexo(Externo.AliasAnexo, itemProcesso.Id, ExecParams.ItemInfo.EtapaItem.SubProcessId)

        Return retorno

    End Function

    ''' <summary>
    ''' A blank alias returns Nothing at once. Otherwise it queries with the last flag True, then
    ''' False, and returns the first result with a positive Id; the second result is returned as is,
    ''' even Nothing or Id 0, which callers must check.
    ''' </summary>
    Private Function GetInfoAnexo(aliasAnexo As String, itemProcessoId As Integer, subProcessId As Integer) As IWAnexo

        If String.IsNullOrWhiteSpace(aliasAnexo) Then
            Return Nothing
        End If

        Dim retorno As IWAnexo = Services.ItemWorkflow.Anexo.GetInfo(itemProcessoId, aliasAnexo, subProcessId, True)

        If retorno IsNot Nothing AndAlso retorno.Id > 0 Then
            Return retorno
        End If

        retorno = Services.ItemWorkflow.Anexo.GetInfo(itemProcessoId, aliasAnexo, subProcessId, False)

        Return retorno

    End Function

    ''' <summary>
    ''' Declared to satisfy IWFLModule; no member here raises it.
    ''' </summary>
    Public Event ReturnItem As IWFLModule.ReturnItemEventHandler Implements IWFLModule.ReturnItem

End Class
End Namespace
