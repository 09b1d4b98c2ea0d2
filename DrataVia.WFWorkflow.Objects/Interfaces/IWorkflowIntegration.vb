Imports System.ComponentModel.Composition
Imports DrataVia.Objects

Namespace Interfaces

    ''' <summary>
    ''' Interface para exposição de serviços do componente de integração com o ambiente de processamento
    ''' </summary>
    <InheritedExport()> _
    Public Interface IWorkflowIntegration

        ''' <summary>
        ''' Dispara um processo de workflow
        ''' </summary>
        ''' <param name="ProcessoId">Id do processo</param>
        ''' <param name="Usuario">Usuário fazendo a solicitação</param>
        ''' <param name="Params">Parametros de execução do processo (opcional)</param>
        ''' <returns>Id da instância</returns>
        Function Executar(ProcessoId As Integer, Usuario As UserInfo, Params As Dictionary(Of String, String)) As Integer

        ''' <summary>
        ''' Cancela o processamento de uma instância
        ''' </summary>
        ''' <param name="InstId">Id da Instância</param>
        ''' <param name="ExecParams">Parametros de processamento</param>
        Sub CancelarProcesso(InstId As Integer, ExecParams As WFWorkflow.Objects.Execucao.ExecParametros)

        ''' <summary>
        '''  Processa uma requisição de liberação de etapa paralela
        ''' </summary>
        ''' <param name="InstId">Id da Instância</param>
        ''' <param name="EtapaParalelaId"> Id da etapa paralela</param>
        ''' <param name="ParallelParams"> Parametros de processamento</param>
        Sub ProcessarEtapaPararela(InstId As Integer, EtapaParalelaId As Integer, ParallelParams As WFWorkflow.Objects.Execucao.ParallelLiberation)

    End Interface


End Namespace
