' Holds one summary row: how many items a user has in one step of one process, with the step and
' process names and the list type it came from. All values arrive through the single constructor.
Imports System.ComponentModel.Composition

Namespace Listagem
Public Class ItemResumo
    Implements Interfaces.IWResumos

    Public Property UserId As Integer Implements Interfaces.IWResumos.UserId
    Public Property ItemCount As Integer Implements Interfaces.IWResumos.ItemCount
    Public Property EtapaId As Integer Implements Interfaces.IWResumos.EtapaId
    Public Property NomeEtapa As String Implements Interfaces.IWResumos.NomeEtapa
    Public Property ProcessoId As Integer Implements Interfaces.IWResumos.ProcessoId
    Public Property NomeProcesso As String Implements Interfaces.IWResumos.NomeProcesso
    Public ReadOnly Property Origem As String Implements Interfaces.IWResumos.Origem

    Public Sub New(usrId As Integer, itCount As Integer, stepId As Integer, stepName As String, processId As Integer, processName As String, lstType As String)
        UserId = usrId
        ' Origem has no setter, so the constructor writes its backing field directly. Once built,
        ' Origem cannot change, unlike the other properties.
        _Origem = lstType
        ItemCount = itCount
        EtapaId = stepId
        NomeEtapa = stepName
        ProcessoId = processId
        NomeProcesso = processName
    End Sub
End Class

End Namespace
