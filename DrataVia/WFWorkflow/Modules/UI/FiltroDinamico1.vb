' Implements a non-interactive workflow module that keeps one dynamic-filter configuration per
' activity and applies it to a process item. The configuration is read, saved and deleted through
' Domain.FiltroDinamico. GravaConfig rebuilds it from a string and remaps its stage id and filter
' text through the import mapping. RelatedItems reads collection references out of the
' semicolon-separated filter. At run time ExecMethod resolves the dynamic fields in the filter for
' the current item. It then records either an access entry or a restriction entry for the
' configured stage.
Imports DrataVia.DataAccess
Imports DrataVia.WFWorkflow.Modules.Objects
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Services.UI
Imports System.Text
Imports DrataVia.Monitoring
Imports DrataVia.Library
Imports Newtonsoft.Json

Namespace WFWorkflow.Modules.UI

    ''' <summary>
    ''' Classe descritora do Módulo de Filtro Dinâmico
    ''' </summary>
    Public Class FiltroDinamico1
        Inherits LorvavexComponentFactory
        Implements IWFLModule
        Implements IWFLBlindExec
        ''' <summary>
        ''' Always False, so the module takes no user input and does its work through the
        ''' blind-execution methods.
        ''' </summary>
        ReadOnly Property IsInteractive As Boolean Implements IWFLModule.IsInteractive
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Returns True for any activity id without reading configuration. The filter is only
        ''' applied in ExecMethod.
        ''' </summary>
        Public Function BlindExecute(AtividadeId As Integer) As Boolean Implements IWFLBlindExec.BlindExecute
            Return True
        End Function

        ReadOnly Property ModuleGuid() As String Implements IWFLModule.ModuleGuid
            Get
                ' The same fixed identifier is returned by every instance of the module.
                Return "A8A069BF-2730-481a-A85A-FD2F37DF4A1D"
            End Get
        End Property

        ''' <summary>
        ''' Apagar dados de configurações realizadas para aquela atividade
        ''' </summary>
        Public Function DeleteItem(AtividadeId As Integer) As Boolean Implements IWFLModule.DeleteItem
            ' Any exception raised by the delete is swallowed, so callers only see True or False.
            Try
                Domain.FiltroDinamico.Delete(AtividadeId)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Function RecuperaConfig(AtividadeId As Integer) As String Implements IWFLModule.RecuperaConfig
            ' GravaConfig reverses this conversion with GetObjectFromString.
            Return Library.Objects.ConvertObjectToString(Domain.FiltroDinamico.GetInfo(AtividadeId))
        End Function

        Public Function RelatedItems(atividadeId As Integer) As IEnumerable(Of RelatedItemsInfo) Implements IWFLModule.RelatedItems
            ' Returns Nothing rather than an empty list when there is no configuration or the
            ' filter is blank.
            Dim info = Domain.FiltroDinamico.GetInfo(atividadeId)
            If info Is Nothing Then Return Nothing
            If String.IsNullOrWhiteSpace(info.Filtro) Then Return Nothing
            Dim arrFields As New List(Of String)
            ' For example, "12;u7;abc;;" splits into "12", "u7", "abc", "" and "". Only "12" and
            ' "u7" become collection entries; "abc" and the empty tokens are skipped.
            arrFields.AddRange(info.Filtro.Split(";"c))
            Dim Result As New List(Of RelatedItemsInfo)
            For i As Integer = 0 To arrFields.Count - 1
                If Not String.IsNullOrWhiteSpace(arrFields(i)) Then
                    If IsNumeric(arrFields(i)) Then
                        Result.Add(New RelatedItemsInfo(Constantes.Importacao.TipoMapeamento.COLECAO, arrFields(i)))
                    ElseIf arrFields(i).ToLower.StartsWith("u") AndAlso IsNumeric(arrFields(i).Substring(1)) Then
                        Result.Add(New RelatedItemsInfo(Constantes.Importacao.TipoMapeamento.COLECAO, arrFields(i)))
                    End If
                End If
            Next
            ' The list may be empty when no token qualifies.
            Return Result
        End Function

        Public Sub GravaConfig(importIdentifier As String, processoId As Integer, atividadeId As Integer, configuracao As String, updateValue As Boolean) Implements IWFLModule.GravaConfig
            ' The string is expected in the shape that RecuperaConfig produces.
            Dim info As Objects.FiltroDinamico = Library.Objects.GetObjectFromString(GetType(Objects.FiltroDinamico), configuracao)
            info.AtividadeId = atividadeId
            ' The stage id and the ids inside the filter text are translated through the import
            ' mapping named by importIdentifier before saving.
            info.EtapaId = Services.Processo.Import.GetMappedValue(importIdentifier, Constantes.Importacao.TipoMapeamento.ETAPA, info.EtapaId)
            info.Filtro = Services.Processo.Import.ReplaceMappedValue(importIdentifier, info.Filtro)
            ' An existing record is updated only when updateValue is set and that record has a
            ' positive AtividadeId. In every other case a new record is created, including when
            ' updateValue is True but nothing is stored yet.
            If updateValue Then
                Dim infoAnterior = Domain.FiltroDinamico.GetInfo(atividadeId)
                If infoAnterior IsNot Nothing AndAlso infoAnterior.AtividadeId > 0 Then
                    Domain.FiltroDinamico.Update(info)
                    Exit Sub
                End If
            End If
            Domain.FiltroDinamico.Create(info)
        End Sub

        Public Event ReturnItem As IWFLModule.ReturnItemEventHandler Implements IWFLModule.ReturnItem

        ''' <summary>
        ''' Nothing is prepared per item, because ExecMethod reads everything it needs from
        ''' ExecParams.
        ''' </summary>
        Public Sub Initialize(Item As Execucao.ItemParametro, ParamId As Integer) Implements IWFLModule.Initialize

        End Sub

        Public Function ExecMethod(ByRef ExecParams As Execucao.ExecParametros) As Constantes.RetornoAtividade Implements IWFLBlindExec.ExecMethod
            Try
                ' A missing configuration, or one with AtividadeId below 1, throws here. The catch
                ' below then logs it and returns Erro.
                Dim info = Domain.FiltroDinamico.GetInfo(ExecParams.ItemInfo.AtividadeId)
                If info Is Nothing OrElse info.AtividadeId < 1 Then
                    Throw New Exception("Dynamic filter information not found!")
                End If
                ' When SubstituiFiltro is set, an access entry is created for the stage; otherwise
                ' a restriction entry is created.
                If info.SubstituiFiltro Then
                    Dim acesso As New ItemAcesso
                    acesso.EtapaId = info.EtapaId
                    acesso.Item = ExecParams.ItemInfo.ItemProcesso
                    acesso.Acesso = WFWorkflow.Services.Tools.TrataCamposDinamicos(info.Filtro, ExecParams.ItemInfo)
                    acesso.SubProcessId = ExecParams.ItemInfo.EtapaItem.SubProcessId
                    ' An empty resolved list is logged as a warning, but the activity still
                    ' finishes instead of failing.
                    If String.IsNullOrWhiteSpace(acesso.Acesso) Then
                        Monitoring.Events.Raise(EventTypes.Warning, "Workflow.Filter", $"Cannot find valid access list for {info.Filtro}: ItemId={ExecParams.ItemInfo.ItemProcesso.Item.Id} / SubprocessId={ExecParams.ItemInfo.EtapaItem.SubProcessId}", EventCodes.WFRedirect_RedirecionarItensEmpty)
                        Return Constantes.RetornoAtividade.Finalizar
                    End If
                    ' For example, a resolved "5;9" with Tipo "X" is stored as "MNG!5;9", while
                    ' Tipo "EXEC" keeps "5;9" unchanged.
                    If info.Tipo <> "EXEC" Then acesso.Acesso = $"MNG!{acesso.Acesso}"
                    ' A creation result below 1 counts as failure.
                    If Services.ItemProcesso.CriaAcesso(acesso) < 1 Then Return RetornoAtividade.Erro
                    Return RetornoAtividade.Finalizar
                Else
                    Dim restricao As New ItemRestricao
                    ' The restriction targets the configured stage, typed as an Etapa component.
                    restricao.AcaoId = info.EtapaId
                    restricao.AcaoTipo = Constantes.ComponenteProcesso.Etapa
                    restricao.Item = ExecParams.ItemInfo.ItemProcesso
                    restricao.Restricao = WFWorkflow.Services.Tools.TrataCamposDinamicos(info.Filtro, ExecParams.ItemInfo)
                    restricao.SubProcessId = GetSubProcessId(ExecParams)
                    If String.IsNullOrWhiteSpace(restricao.Restricao) Then
                        Monitoring.Events.Raise(EventTypes.Warning, "Workflow.Filter", $"Cannot find valid restriction list for {info.Filtro}: ItemId={ExecParams.ItemInfo.ItemProcesso.Item.Id} / SubprocessId={ExecParams.ItemInfo.EtapaItem.SubProcessId}", EventCodes.WFRedirect_RedirecionarItensEmpty)
                        Return Constantes.RetornoAtividade.Finalizar
                    End If

                    ' As with access entries, a creation result below 1 returns Erro.
                    If Services.ItemProcesso.CriaRestricao(restricao) < 1 Then Return RetornoAtividade.Erro
                    Return RetornoAtividade.Finalizar
                End If
            Catch ex As Exception
                ' Builds the error text from the item name, the item and process ids, the counter
                ' and the full exception text.
                Dim _sb As New StringBuilder
                _sb.AppendLine("WFWorkflow File Module Error")
                _sb.AppendFormat("ItemName : {0} ", ExecParams.ItemInfo.ItemProcesso.Item.Nome)
                _sb.AppendFormat("ItemWorkflowID : {0} ", ExecParams.ItemInfo.ItemProcesso.Item.Id)
                _sb.AppendFormat("ItemProcessoID : {0} ", ExecParams.ItemInfo.ItemProcesso.Id)
                _sb.AppendFormat("CounterID : {0} ", ExecParams.ItemInfo.ItemProcesso.CounterId)
                _sb.AppendLine("")
                _sb.AppendLine(ex.ToString)
                Monitoring.Events.Raise(EventTypes.Error, "WFWorkflow Dynamic Filter Module", _sb.ToString, EventCodes.WFWorkflow_ModuleFileError)
                ' Any exception in the method ends the activity with Erro rather than propagating
                ' to the caller.
                Return Constantes.RetornoAtividade.Erro
            End Try
        End Function
    End Class
End Namespace
