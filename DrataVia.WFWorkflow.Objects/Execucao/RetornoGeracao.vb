' Result of an item generation call: the constructor stores the outcome and sets both ids to 0,
' and they stay 0 until the caller assigns them.
Imports DrataVia.WFWorkflow.Objects.Constantes
Namespace Execucao
''' <summary>
''' Return type for item generation operations
''' </summary>
Public Class RetornoGeracao
    Public ItemWorkflowId As Integer
    Public ItemProcessoId As Integer
    Public Resultado As DrataVia.WFWorkflow.Objects.Constantes.RetornoGeracao
    Sub New(Retorno As DrataVia.WFWorkflow.Objects.Constantes.RetornoGeracao)
        Me.Resultado = Retorno
        Me.ItemProcessoId = 0
        Me.ItemWorkflowId = 0
    End Sub
End Class
End Namespace
