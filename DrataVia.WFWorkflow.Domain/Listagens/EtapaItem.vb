Imports VOListagem = DrataVia.WFWorkflow.Objects.Listagem
Imports VOEtapaItem = DrataVia.WFWorkflow.Objects.EtapaItem

Namespace Listagens

    Public Module EtapaItem

        ''' <summary>
        ''' Retorna todas as etapas não encerradas de um item em execução.
        ''' </summary>
        Public Function List(ItemWorkflowId As Integer,
                             Optional ProcessoId As Integer = -1) As List(Of VOListagem.EtapaItem)

            ' obtemos os itens ativos para o item de trabalho
            Dim itensAtivos = ItemProcessoAtivo.List(ItemWorkflowId, ProcessoId, -1, "")

            ' com a identificação de todos os processos envolvidos com o número de caso
            ' verificamos quais etapas estão ativas
            Dim etapas As New List(Of VOEtapaItem)
            ' Steps of every active process item are gathered into one flat list, in the order of
            ' the active items and then of each item's own steps.
            For k = 0 To itensAtivos.Count - 1
                Dim itens = Domain.EtapaItem.List(itensAtivos(k).Id, -1, False, 0, False)
                For m = 0 To itens.Count - 1
                    etapas.Add(itens(m))
                Next
            Next

            ' obtenção do nome e das siglas das etapas, obtenção do responsável também
            Dim lista As New List(Of VOListagem.EtapaItem)
            Dim dicEsp As New Dictionary(Of Integer, Objects.Processo), curEsp As Objects.Processo
            Dim dicEta As New Dictionary(Of Integer, Objects.EtapaProcesso), curEta As Objects.EtapaProcesso
            Dim perfis As String
            Dim curItem As Objects.ItemProcesso = Nothing

            ' Each step came from one of itensAtivos, so its owner is found in that list; curItem
            ' is not reset between steps.
            For k = 0 To etapas.Count - 1
                ' obtemos a instância do item de processo ao qual a etapa pertence
                For m = 0 To itensAtivos.Count - 1
                    If itensAtivos(m).Id = etapas(k).ItemProcessoId Then
                        curItem = itensAtivos(m)
                        Exit For
                    End If
                Next

                ' Processes and step definitions are cached by id, so each distinct id costs one
                ' GetInfo call however many steps share it.
                If dicEsp.ContainsKey(curItem.ProcessoId) Then
                    curEsp = dicEsp(curItem.ProcessoId)
                Else
                    curEsp = Processo.GetInfo(curItem.ProcessoId)
                    dicEsp.Add(curItem.ProcessoId, curEsp)
                End If

                If dicEta.ContainsKey(etapas(k).EtapaId) Then
                    curEta = dicEta(etapas(k).EtapaId)
                Else
                    curEta = EtapaProcesso.GetInfo(etapas(k).EtapaId, Nothing)
                    dicEta.Add(etapas(k).EtapaId, curEta)
                End If

                ' Managers set on the step instance take precedence; an empty or whitespace-only
                ' value falls back to the managers of the step definition.
                perfis = etapas(k).Gestores
                If String.IsNullOrWhiteSpace(perfis) Then
                    perfis = curEta.Gestores
                End If

                ' adição do dado formatado à lista de retorno
                Dim itemLista As New VOListagem.EtapaItem
                With itemLista
                    .NomeProcesso = curEsp.Nome
                    .EtapaItemId = etapas(k).Id
                    .Gestores = String.Join(",", AccessManagement.Security.GetListNames(perfis))
                    .NomeEtapa = ItemSubProcess.GetSubProcessStepName(etapas(k).SubProcessId, curEta.Nome)
                    .EtapaId = curEta.Id
                    .Responsavel = Estatistica.GetUserName(etapas(k).UsuVinculado)
                    ' DataInicio is read with .Value, so every open step listed here needs a start
                    ' date.
                    .Inicio = etapas(k).DataInicio.Value
                    .DeadLine = etapas(k).Deadline
                    .SubProcessId = etapas(k).SubProcessId
                    ' Without an SLA on the step, SLAColor and SLAName keep their defaults.
                    If Not ReferenceEquals(etapas(k).EtapaSla, Nothing) Then
                        .SLAColor = etapas(k).EtapaSla.Cor
                        .SLAName = etapas(k).EtapaSla.Nome
                    End If
                End With
                lista.Add(itemLista)

            Next

            Return lista

        End Function
    End Module
End Namespace
