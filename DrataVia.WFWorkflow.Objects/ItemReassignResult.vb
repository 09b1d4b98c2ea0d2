#Region "Imports"
Imports DrataVia.WFDomain.Objects
Imports DrataVia.WFDomain.Interfaces
Imports DrataVia.DataMapper

#End Region

''' <summary>
''' Classe representa Informações de retorno do estado de Reassign
''' </summary>
<Serializable> _
Public Class ItemReassignResult
    ''' <summary>
    ''' Identificador único de execução.
    ''' </summary>
    Public Property ExecIdentifier() As String
    ''' <summary>
    ''' Status da execução
    ''' </summary>
    Public Property ExecutionStatus() As ExecStatus
    ''' <summary>
    ''' Lista de Itens Afetados.
    ''' </summary>
    Public Property Items As IEnumerable(Of ItemReadersModified)
    ''' <summary>
    ''' Enumerador de Status
    ''' </summary>
    Public Enum ExecStatus
        ''' <summary>
        ''' Status Pendente. 
        ''' </summary>
        Pending
        ''' <summary>
        ''' Status Completed. 
        ''' </summary>
        Completed
        ''' <summary>
        ''' Status Error. 
        ''' </summary>
        [Error]

        ' Nomes lidos pela reatribuição de observadores (ControlItem de DrataVia.WFWorkflow.UI).
        CompleteSuccess = Completed
        ReassignError = [Error]
    End Enum
End Class

''' <summary>
''' Informações de reassign de um item de processo
''' </summary>
<Serializable> _
Public Class ItemReadersModified
    ''' <summary>
    ''' Id do Item de Processo.
    ''' </summary>
    Public Property ItemProcessoId() As Integer
    ''' <summary>
    ''' Quantidade de Usuários Diferentes
    ''' </summary>
    Public Property ItemUsersCount() As Integer
    ''' <summary>
    ''' Indica se o processo foi Finalizado.
    ''' </summary>
    Public Property IsItemFinished() As Boolean

End Class
