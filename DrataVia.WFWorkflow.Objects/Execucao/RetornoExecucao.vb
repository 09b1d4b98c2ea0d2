Imports System.Collections.Generic
Imports DrataVia.WFWorkflow.Objects.Constantes
Namespace Execucao
''' <summary>
''' Return type for workflow execution operations
''' </summary>
Public Class RetornoExecucao
    Private _Retorno As TpRetorno

    Public Enum RetornoEvento As Short
        Erro = 0
        Processar = 1
        AcoesPendentes = 2
        Finalizar = 3
        Pausar = 4
        ''' <summary>
        ''' Nada mais a retomar no ramo (Engine.Execucao.PreparaEventoSucessor).
        ''' </summary>
        Vinculado = 5

        ' Outros nomes usados pelo motor.
        Executar = Processar
        Interact = AcoesPendentes
        Fim = Finalizar
        ExecDiferida = Pausar
    End Enum

    ''' <summary>
    ''' Values 0 to 4 reuse RetornoEvento's numbers so the two enums map one to one.
    ''' EncadearAtividade (5) has no event counterpart.
    ''' </summary>
    Public Enum TpRetorno As Short
        Erro = RetornoEvento.Erro
        ExecucaoOK = RetornoEvento.Processar
        AcoesPendentes = RetornoEvento.AcoesPendentes
        CancelarProcessamento = RetornoEvento.Finalizar
        PausarProcessamento = RetornoEvento.Pausar
        EncadearAtividade = 5

        ' Outros nomes usados pelo motor (Engine.Execucao, ControleItem, Acao).
        OK = ExecucaoOK
        Interact = AcoesPendentes
        Chained = EncadearAtividade
        Ocupado = CancelarProcessamento
        Retomar = PausarProcessamento
        Falha = Erro
        NaoExecutado = Erro

        ' Nomes lidos pelo gerenciador de execução (Services.Manager): o motor devolve OK ao terminar o
        ' processamento do item, Interact com as ações a carregar, Ocupado quando o cancela e Erro numa falha.
        ObjetoFinalizado = ExecucaoOK
        ObjetoCancelado = CancelarProcessamento
        ObjetoComErro = Erro

        ' Nomes lidos pela decisão executada como serviço (Decision de DrataVia.WFWorkflow.UI).
        PendenciaExecAtividade = AcoesPendentes
        ChainedError = EncadearAtividade
    End Enum

    ''' <summary>
    ''' Returns the workflow execution outcome
    ''' </summary>
    Public ReadOnly Property Retorno As TpRetorno
        Get
            Return _Retorno
        End Get
    End Property
    Public Sub New(TipoRetorno As TpRetorno)
        _Retorno = TipoRetorno
        _Acoes = New List(Of ActionDescription)
    End Sub
    Public Class ActionDescription
        Public ActionIdentifier As Integer
        Public ControlIdentifier As String
    End Class
    Public Sub AddUserInteraction(activityId As Integer, controlIdentifier As String)
        ' Actions can only be recorded on an AcoesPendentes return. Any other type throws, so the
        ' return must be created with that type.
        If _Retorno = TpRetorno.AcoesPendentes Then
            _Acoes.Add(New ActionDescription With {.ActionIdentifier = activityId, .ControlIdentifier = controlIdentifier})
        Else
            Throw New System.Exception("Actions cannot be added to the current type of workflow return")
        End If
    End Sub
    Private _Acoes As List(Of ActionDescription)
    ''' <summary>
    ''' Exposed as a read-only sequence type, and additions go through AddUserInteraction.
    ''' </summary>
    Public ReadOnly Property Acoes As IEnumerable(Of ActionDescription)
        Get
            Return _Acoes
        End Get
    End Property

End Class
End Namespace
