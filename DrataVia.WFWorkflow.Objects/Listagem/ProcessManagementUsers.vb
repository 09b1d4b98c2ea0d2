' Maps a row of the ProcessManagementUsers source. The row pairs a process with one of its steps
' and holds the managers of each as text. ItemKey is the row's identity.
Imports DrataVia.DataMapper.DMPAttributes

Namespace Listagem
<Serializable()>
<DMPTableClass("WFWorkflow", "ProcessManagementUsers")>
Public Class ProcessManagementUsers


    <DMPIdProperty("ITEMKEY")>
    Public Property ItemKey As String

    <DMPProperty("PRO_N_CODIGO")>
    Public Property ProcessId As Integer

    <DMPProperty("PRO_C_NOME")>
    Public Property ProcessName As String

    <DMPProperty("PRO_C_GESTORES")>
    Public Property ProcessManagers As String

    <DMPProperty("ETA_N_CODIGO")>
    Public Property StepId As Integer

    <DMPProperty("ETA_C_NOME")>
    Public Property StepName As String

    <DMPProperty("ETA_C_GESTORES")>
    Public Property StepManagers As String


    ''' <summary>
    ''' Only ItemKey is compared, so rows with equal keys are equal even if their other columns
    ''' differ.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Return Me.ItemKey = DirectCast(obj, ProcessManagementUsers).ItemKey
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Me.ItemKey.GetHashCode()
    End Function
End Class
End Namespace
