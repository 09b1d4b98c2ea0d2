Imports VODomain = DrataVia.WFWorkflow.Objects
Imports VOListagem = DrataVia.WFWorkflow.Objects.Listagem
Imports VOConstantes = DrataVia.WFWorkflow.Objects.Constantes
Imports VOInterfaces = DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.Api

Namespace Listagens
    Public Module Historico

        ''' <summary>
        ''' Lista os registros de histórico existentes na base de dados para um processo, que tenha seu identificador
        ''' passado como parâmetro. Também dá o nome da etapa pela qual o processo passou em formato texto.
        ''' </summary>
        ''' <param name="ItemWorkflowId">Identificador do item de trabalho associado ao histórico</param>
        ''' <param name="Finalizado">Variável que recebe o estado do item de trabalho (ativo ou finalizado)</param>
        ''' <param name="ProcessoId">Identificador do processo associado ao registro de histórico. Por padrão é setado para -1 que indica que todos os processos vinculados ao item de trabalho serão listados</param>
        ''' <param name="Nivel">Nível de exposição do log de histórico que será listado. Por padrão é setado para o nível 2</param>
        ''' <returns>Retorna uma listagem de instâncias de objetos do tipo VOListagem.Historico</returns>
        Public Function List(ItemWorkflowId As Integer,
                             Finalizado As Boolean,
                             Optional ProcessoId As Integer = -1,
                             Optional Nivel As VOConstantes.HistoryLogLevel = VOConstantes.HistoryLogLevel.UserSimple) As List(Of VOListagem.Historico)

            ' busca dos registros de histórico para o item com origem em tabelas distintas, de acordo com o estado do item
            Dim historico As IEnumerable(Of VOInterfaces.IWHistorico)
            ' The flag chosen by the caller picks the source table, running or finished history;
            ' it is not checked against the item's real state.
            If Not Finalizado Then
                historico = HistoricoItem.List(ItemWorkflowId, -1, -1, -1, ProcessoId, False, Nivel)
            Else
                historico = HistoricoFinalizado.List(ItemWorkflowId, -1, -1, -1, ProcessoId, Nivel)
            End If

            ' gera um dicionário para guardar o nome da etapa
            ' assim evita-se acessar o banco várias vezes
            Dim nomeEtapas As New Dictionary(Of Integer, String), nome As String
            Dim lista As New List(Of VOListagem.Historico)
            For Each linha In historico

                '-------------------------------------------------------------------------
                ' 1. ajuste do nome da etapa
                If nomeEtapas.ContainsKey(linha.EtapaId) Then
                    nome = nomeEtapas(linha.EtapaId)
                Else
                    Dim etapa = EtapaProcesso.GetInfo(linha.EtapaId, Nothing)

                    If Not ReferenceEquals(etapa, Nothing) Then
                        nome = etapa.Nome
                    Else
                        nome = "N/A"
                    End If

                    nomeEtapas.Add(linha.EtapaId, nome)
                End If

                '-------------------------------------------------------------------------
                ' 2. Atribuição e inclusão na lista de retorno
                Dim historicoListagem As New VOListagem.Historico
                With historicoListagem
                    .SubProcesso = GetSubProcessName(linha.SubProcessId)
                    .Descricao = linha.Descricao
                    .Etapa = nome
                    ' Date and time use the current culture's short formats joined by a space;
                    ' every history row is expected to have a recording time.
                    .Execucao = linha.Gravacao.Value.ToShortDateString & " " & linha.Gravacao.Value.ToShortTimeString
                    .Executor = Estatistica.GetUserName(linha.UsrExecutor)
                    .Status = linha.Status
                    .Tipo = linha.TipoAcao
                    ' "N/A" remains when the action type matches no case below or when the lookups
                    ' for an activity fail.
                    .Acao = "N/A"

                    'Preenchimento do Nome da Ação Executada
                    Select Case linha.TipoAcao
                        ' An activity is shown by the title of its module; both the activity and
                        ' the module must be found with a positive Id, otherwise "N/A" stays.
                        Case VOConstantes.ComponenteProcesso.Atividade
                            Dim _etapa = Atividade.GetInfo(linha.AcaoId)
                            If Not ReferenceEquals(_etapa, Nothing) AndAlso _etapa.Id > 0 Then
                                Dim _modulo = Modulo.GetInfo(_etapa.ModuloId)
                                If Not ReferenceEquals(_modulo, Nothing) AndAlso _modulo.Id > 0 Then
                                    .Acao = _modulo.Titulo
                                End If
                            End If

                        ' An exit activity reaches its module through its parent activity, with
                        ' the same Id checks as above.
                        Case VOConstantes.ComponenteProcesso.AtividadeSaida
                            Dim _etapa = AtividadeSaida.GetInfo(linha.AcaoId)
                            If Not ReferenceEquals(_etapa, Nothing) AndAlso _etapa.Id > 0 Then
                                Dim _modulo = Modulo.GetInfo(_etapa.Atividade.ModuloId)
                                If Not ReferenceEquals(_modulo, Nothing) AndAlso _modulo.Id > 0 Then
                                    .Acao = _modulo.Titulo
                                End If
                            End If

                        ' The remaining component types map to fixed glossary keys, so the shown
                        ' text comes from MngGlossary and follows its language.
                        Case VOConstantes.ComponenteProcesso.Decisao, VOConstantes.ComponenteProcesso.RoteamentoDecisao
                            .Acao = MngGlossary.GetText("decision")

                        Case VOConstantes.ComponenteProcesso.Cancelar
                            .Acao = MngGlossary.GetText("cancel")

                        Case VOConstantes.ComponenteProcesso.Condensador
                            .Acao = MngGlossary.GetText("condenser")

                        Case VOConstantes.ComponenteProcesso.Distribuidor
                            .Acao = MngGlossary.GetText("distrib")

                        Case VOConstantes.ComponenteProcesso.Etapa
                            .Acao = MngGlossary.GetText("wfstep")

                        Case VOConstantes.ComponenteProcesso.Filtro
                            .Acao = MngGlossary.GetText("filter")

                        Case VOConstantes.ComponenteProcesso.Observador
                            .Acao = MngGlossary.GetText("observ")

                        Case VOConstantes.ComponenteProcesso.FinalizeWorkflow
                            .Acao = MngGlossary.GetText("wfstop")

                        Case VOConstantes.ComponenteProcesso.StartPoint
                            .Acao = MngGlossary.GetText("entrypnt")

                        Case VOConstantes.ComponenteProcesso.SemRetorno
                            .Acao = MngGlossary.GetText("noreturn")

                    End Select
                End With

                lista.Add(historicoListagem)
            Next

            '-------------------------------------------------------------------------
            ' 3. Término - Retorno da lista conforme foi montada
            Return lista
        End Function

        Private Function GetSubProcessName(subprocessId As Integer) As String

            ' Zero means the row has no subprocess, so no lookup is made; an unknown subprocess
            ' also yields an empty name.
            If subprocessId = 0 Then Return String.Empty

            Dim _subprocess = ItemSubProcess.GetInfo(subprocessId)

            If ReferenceEquals(_subprocess, Nothing) Then Return String.Empty

            Return _subprocess.Title

        End Function

    End Module
End Namespace
