' Carries the same process-level panel fields as PainelControleProcesso and implements the same
' IPainelControleProcesso interface, so code working through the interface accepts either class.
' Its class attribute differs: it binds to a procedure entry named PainelControleProcessoEtapa
' with an @IN_ETAPAIDS parameter, not a table entry. Every property is Overridable, so a derived
' class can change how a value is returned. ItemKey is the id and the only basis of equality and
' hashing.
Imports DrataVia.DataMapper.DMPAttributes

Namespace Listagem

<Serializable()>
<DMPProcedureClass("WFWorkflow", "PainelControleProcessoEtapa", "@IN_ETAPAIDS")>
Public Class PainelControleProcessoEtapa
    Implements DrataVia.WFWorkflow.Objects.Listagem.IPainelControleProcesso

    <DMPIdProperty("ITEMKEY", 0, False)> _
    Public Overridable Property ItemKey() As String Implements IPainelControleProcesso.ItemKey

    <DMPProperty("PRO_N_CODIGO", 0, Nothing, False, False)> _
    Public Overridable Property ProcessId() As Integer Implements IPainelControleProcesso.ProcessId

    <DMPProperty("PRO_C_NOME", 0, Nothing, False, False)> _
    Public Overridable Property ProcessName() As String Implements IPainelControleProcesso.ProcessName

    <DMPProperty("PRO_C_GESTORES", 0, Nothing, False, False)> _
    Public Overridable Property ProcessManagers() As String Implements IPainelControleProcesso.ProcessManagers

    <DMPProperty("PROCESSSLA", 0, Nothing, False, False)> _
    Public Overridable Property ProcessSLAId() As Integer Implements IPainelControleProcesso.ProcessSLAId

    <DMPProperty("PROCESSSLANAME", 0, Nothing, False, False)> _
    Public Overridable Property ProcessSLAName() As String Implements IPainelControleProcesso.ProcessSLAName

    <DMPProperty("PROCESSSLACOLOR", 0, Nothing, False, False)> _
    Public Overridable Property ProcessSLAColor() As String Implements IPainelControleProcesso.ProcessSLAColor

    <DMPProperty("PROCESSSLAORDER", 0, Nothing, False, False)> _
    Public Overridable Property ProcessSLAOrder() As Integer Implements IPainelControleProcesso.ProcessSLAOrder

    <DMPProperty("LASTCREATED", 0, Nothing, False, False)> _
    Public Overridable Property LastCreated() As Date Implements IPainelControleProcesso.LastCreated

    <DMPProperty("ITEMCOUNT", 0, Nothing, False, False)> _
    Public Overridable Property ItemsCount() As Integer Implements IPainelControleProcesso.ItemsCount

    <DMPProperty("PENDENCYCOUNT", 0, Nothing, False, False)> _
    Public Overridable Property PendenciesCount() As Integer Implements IPainelControleProcesso.PendenciesCount

    ''' <summary>
    ''' Compares by ItemKey only. obj is cast to PainelControleProcessoEtapa rather than to the
    ''' shared interface, so both sides must be this class or a subclass of it.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Return Me.ItemKey = DirectCast(obj, PainelControleProcessoEtapa).ItemKey
    End Function

    ''' <summary>
    ''' Keeps hashing in step with Equals by using ItemKey alone.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return Me.ItemKey.GetHashCode
    End Function
End Class
End Namespace
