' Serializable plain record of one history entry: text fields for executor, execution, stage,
' description, status, action and subprocess, plus a component type.
Namespace Listagem
<Serializable()> Public Class Historico

#Region "Propriedades "
    Public Property Executor As String
    Public Property Execucao As String
    Public Property Etapa As String
    Public Property Descricao As String
    Public Property Status As String
    Public Property Acao As String
    Public Property Tipo As Constantes.ComponenteProcesso
#End Region

    Public Property SubProcesso As String
End Class
End Namespace
