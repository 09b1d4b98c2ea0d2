' Holds one row of a process-level panel summary: a process with its managers, its SLA id, name,
' color and order, the latest creation date, and item and pendency counts. The class attribute
' binds it to the PainelControleProcesso entry of WFWorkflow. Each property's attribute names the
' field it is read from, and ItemKey is marked as the id. Implementing IPainelControleProcesso
' lets callers handle it through the interface alongside PainelControleProcessoEtapa.
Imports DrataVia.DataMapper.DMPAttributes

Namespace Listagem

<Serializable()>
<DMPTableClass("WFWorkflow", "PainelControleProcesso")>
Public Class PainelControleProcesso
    Implements DrataVia.WFWorkflow.Objects.Listagem.IPainelControleProcesso

    <DMPIdProperty("ITEMKEY", 0, False)> _
    Public Property ItemKey() As String Implements IPainelControleProcesso.ItemKey

    <DMPProperty("PRO_N_CODIGO", 0, Nothing, False, False)> _
    Public Property ProcessId() As Integer Implements IPainelControleProcesso.ProcessId

    <DMPProperty("PRO_C_NOME", 0, Nothing, False, False)> _
    Public Property ProcessName() As String Implements IPainelControleProcesso.ProcessName

    <DMPProperty("PRO_C_GESTORES", 0, Nothing, False, False)> _
    Public Property ProcessManagers() As String Implements IPainelControleProcesso.ProcessManagers

    <DMPProperty("PROCESSSLA", 0, Nothing, False, False)> _
    Public Property ProcessSLAId() As Integer Implements IPainelControleProcesso.ProcessSLAId

    <DMPProperty("PROCESSSLANAME", 0, Nothing, False, False)> _
    Public Property ProcessSLAName() As String Implements IPainelControleProcesso.ProcessSLAName

    <DMPProperty("PROCESSSLACOLOR", 0, Nothing, False, False)> _
    Public Property ProcessSLAColor() As String Implements IPainelControleProcesso.ProcessSLAColor

    <DMPProperty("PROCESSSLAORDER", 0, Nothing, False, False)> _
    Public Property ProcessSLAOrder() As Integer Implements IPainelControleProcesso.ProcessSLAOrder

    <DMPProperty("LASTCREATED", 0, Nothing, False, False)> _
    Public Property LastCreated() As Date Implements IPainelControleProcesso.LastCreated

    <DMPProperty("ITEMCOUNT", 0, Nothing, False, False)> _
    Public Property ItemsCount() As Integer Implements IPainelControleProcesso.ItemsCount

    <DMPProperty("PENDENCYCOUNT", 0, Nothing, False, False)> _
    Public Property PendenciesCount() As Integer Implements IPainelControleProcesso.PendenciesCount

    ''' <summary>
    ''' Two rows are equal when their ItemKey strings match, whatever their counts or SLA values
    ''' differ. DirectCast expects obj to be a PainelControleProcesso.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Return Me.ItemKey = DirectCast(obj, PainelControleProcesso).ItemKey
    End Function

    ''' <summary>
    ''' Hashes only ItemKey, so rows that Equals treats as equal land in the same bucket of a
    ''' Dictionary or HashSet.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return Me.ItemKey.GetHashCode
    End Function
End Class
End Namespace
