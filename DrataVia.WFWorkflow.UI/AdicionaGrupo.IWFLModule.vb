' Adds the configured users or groups as editors of a process step, both when an activity runs
' immediately and when it runs as a scheduled task. Both entry points read the activity's
' "selroles" setting, a semicolon-separated list, and resolve it through TrataCamposDinamicos
' against the current item. They then hand it to ExecutaItem. ExecutaItem turns the list into user
' ids, skips users already on the step, adds the rest as editors, appends the list to ListaEdicao,
' saves the step and writes a history entry. Failures are logged and turned into False, which the
' blind path reports as Erro and the scheduled path rethrows as an exception.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Constantes.Importacao
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Services.Processo
Imports DrataVia.WFWorkflow.Objects.Events
Imports DrataVia.WFWorkflow.Services.Tools
Imports DrataVia.WFWorkflow.Services.ItemProcesso
Imports DrataVia.WFWorkflow.Services.ItemWorkflow
Imports DrataVia.WFWorkflow.Services.UI
Partial Public Class AdicionaGrupo1
    Inherits LorvavexComponentFactory
    Implements IWFLModule
    ''' <summary>
    ''' Builds the key from the activity id alone; for id 42 the result is "ADICIONAGRUPO_42".
    ''' </summary>
    Public Function RecuperaConfig(AtividadeId As Integer) As String Implements IWFLModule.RecuperaConfig
        Return String.Format("ADICIONAGRUPO_{0}", AtividadeId)
    End Function

    ''' <summary>
    ''' Returns Nothing, not an empty list, when "selroles" is blank, so callers must handle a null
    ''' result.
    ''' </summary>
    Public Function RelatedItems(atividadeId As Integer) As System.Collections.Generic.IEnumerable(Of RelatedItemsInfo) Implements IWFLModule.RelatedItems
        'Recuperação
        Dim configuracaoArray As String = Services.Processo.Configuration.Atividade.GetInfo(atividadeId).LeConfiguracao("selroles", String.Empty)
        'Validação se existe configuração
        If String.IsNullOrWhiteSpace(configuracaoArray) Then Return Nothing
        'separar a string em itens
        Dim configuracao As New System.Collections.Generic.List(Of String)
        ' Empty pieces come from doubled or trailing separators; "5;;7;" splits into "5", "", "7",
        ' "" and yields two related items.
        configuracao.AddRange(configuracaoArray.Split(";"))
        Dim relatedItemsList As New List(Of RelatedItemsInfo)
        For i As Integer = 0 To configuracao.Count - 1
            If Not String.IsNullOrWhiteSpace(configuracao(i)) Then
                ' Each non-blank entry is reported unchanged as a read-only record id; entries are
                ' not trimmed or resolved here.
                relatedItemsList.Add(New RelatedItemsInfo(TipoMapeamento.RecordIdReadOnly, configuracao(i)))
            End If
        Next
        Return relatedItemsList
    End Function
    Public Sub GravaConfig(importIdentifier As String, processoId As Integer, atividadeId As Integer, configuracao As String, updateValue As Boolean) Implements IWFLModule.GravaConfig

    End Sub

    Public Event ReturnItem As IWFLModule.ReturnItemEventHandler Implements IWFLModule.ReturnItem

    Public Sub Initialize(Item As ItemParametro, ParamId As Integer) Implements IWFLModule.Initialize
        'não faz nada
    End Sub


    ''' <summary>
    ''' Resolves the dynamic fields in "selroles" using the running item before executing. Success
    ''' maps to Programada and any failure inside ExecutaItem maps to Erro.
    ''' </summary>
    Public Function ExecMethod(ByRef ExecParams As ExecParametros) As RetornoAtividade Implements IWFLBlindExec.ExecMethod

        Dim configuracao As String = TrataCamposDinamicos(Services.Processo.Configuration.Atividade.GetInfo(ExecParams.ItemInfo.AtividadeId).LeConfiguracao("selroles", String.Empty), ExecParams.ItemInfo)

        If ExecutaItem(ExecParams.ItemInfo.AtividadeId, ExecParams.ItemInfo.EtapaItem.Id, ExecParams.ItemInfo.ItemProcesso.Id, ExecParams.UserId, configuracao) Then
            Return RetornoAtividade.Programada
        Else
            Return RetornoAtividade.Erro
        End If
    End Function

    ''' <summary>
    ''' Produces the same resolved role string that the immediate ExecMethod builds inline, resolved
    ''' against the item parameters available at preparation time.
    ''' </summary>
    Public Function PrepareExec(ByRef itemParams As ItemParametro) As String Implements IWFLDueExec.PrepareExec
        Dim atividade As Objects.Atividade = Services.Processo.Configuration.Atividade.GetInfo(itemParams.AtividadeId)
        Return String.Format("{0}", TrataCamposDinamicos(atividade.LeConfiguracao("selroles", String.Empty), itemParams))
    End Function

    ''' <summary>
    ''' Unlike the immediate path, failure here surfaces as a generic exception; the details were
    ''' already raised to Monitoring by ExecutaItem.
    ''' </summary>
    Public Sub ExecMethod(atividadeId As Integer, etapaItemId As Integer, itemProcessoId As Integer, userId As Integer, executeParams As String) Implements IWFLDueExec.ExecMethod
        If Not ExecutaItem(atividadeId, etapaItemId, itemProcessoId, userId, executeParams) Then
            Throw New Exception("WFWorkflow AddRole module error")
        End If
    End Sub

    ''' <summary>
    ''' executeParams must already be resolved, semicolon-separated text. The item and step are
    ''' loaded before the Try, so a failure while loading them propagates to the caller instead of
    ''' returning False.
    ''' </summary>
    Private Function ExecutaItem(atividadeId As Integer, etapaItemId As Integer, itemProcessoId As Integer, userId As Integer, executeParams As String) As Boolean
        Dim grupoString As String = executeParams
        Dim itemProcessoInfo As Interfaces.IWItemProcesso = Services.ItemProcesso.GetInfo(itemProcessoId)
        Dim etapaItemInfo As Objects.EtapaItem = Services.ItemProcesso.EtapaItem.GetInfo(etapaItemId, True)
        Try
            ' Converts the group text into user ids; everything from here on is covered by the
            ' error logging below.
            Dim GruposArray As List(Of Integer) = GetAllUserIds(grupoString)
            'evitar adição duplicada de uusário
            For i As Integer = 0 To etapaItemInfo.Users.Count - 1
                If GruposArray.Contains(etapaItemInfo.Users(i).UserId) Then
                    GruposArray.Remove(etapaItemInfo.Users(i).UserId)
                End If
            Next

            ' Only the filtered ids are added as editors, so rerunning the activity adds nothing
            ' new for users already present.
            Services.ItemProcesso.EtapaItem.AddEditors(etapaItemInfo, GruposArray)
            etapaItemInfo.UsuVinculado = 0
            ' Normalises the separator first; for ListaEdicao "10;20" and grupoString "30", the
            ' result after the next steps is "10;20;30;".
            If Not etapaItemInfo.ListaEdicao.EndsWith(";") Then
                etapaItemInfo.ListaEdicao += ";"
            End If
            If Not grupoString.EndsWith(";") Then grupoString += ";"
            ' The whole resolved string is appended, not the filtered id list, so entries already
            ' in ListaEdicao can be repeated.
            etapaItemInfo.ListaEdicao += grupoString
            Services.ItemProcesso.EtapaItem.Update(etapaItemInfo)
            ' The history text uses the glossary entry "roleadded" with the group string,
            ' including its trailing semicolon, and is logged as a detailed external-module event
            ' by userId.
            Services.ItemWorkflow.Historico.Create(etapaItemInfo, itemProcessoInfo, String.Format(MngGlossary.GetText("roleadded"), grupoString), HistoryLogLevel.Detailed, ComponenteProcesso.ModuloExterno, 0, 0, userId)
            Return True
        Catch ex As Exception
            ' Collects the item name, ids and counter with the full exception so the Monitoring
            ' event identifies which item failed.
            Dim Msg As New Text.StringBuilder
            Msg.AppendLine("WFWorkflow File Module Error")
            Msg.AppendFormat("ItemName : {0} ", itemProcessoInfo.Item.Nome)
            Msg.AppendFormat("ItemWorkflowID : {0} ", itemProcessoInfo.Item.Id)
            Msg.AppendFormat("ItemProcessoID : {0} ", itemProcessoInfo.Id)
            Msg.AppendFormat("CounterID : {0} ", itemProcessoInfo.CounterId)
            Msg.AppendLine("")
            Msg.AppendLine(ex.ToString)
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "WFWorkflow AddRole Module", Msg.ToString, Monitoring.EventCodes.Workflow, Nothing)
            Return False
        End Try
    End Function
End Class
