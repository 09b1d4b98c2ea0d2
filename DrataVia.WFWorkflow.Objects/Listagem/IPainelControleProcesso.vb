' Declares the read-write properties a type must expose for one process: its key, id, name,
' managers, SLA id, name, color and order, last creation time, and item and pendency counts.
Namespace Listagem

    Public Interface IPainelControleProcesso

        Property ItemKey As String
        Property ProcessId As Integer
        Property ProcessName As String
        Property ProcessManagers As String
        Property ProcessSLAId As Integer
        Property ProcessSLAName As String
        Property ProcessSLAColor As String
        Property ProcessSLAOrder As Integer
        Property LastCreated As DateTime
        Property ItemsCount As Integer
        Property PendenciesCount As Integer

    End Interface

End Namespace
