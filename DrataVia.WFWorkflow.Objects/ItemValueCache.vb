' Maps cached field values to two tables, one for active items and one for finished ones. Both
' concrete classes share every column through the abstract base and differ only in table name.
' Each class declares its own Id override carrying the id attribute. The base links a value to an
' item workflow, subprocess and observer, and stores its subprocess ids as one semicolon-separated
' string column. Equality and hashing use only Id.
Imports DrataVia.DataMapper.DMPAttributes

<Serializable()>
<DMPTableClass("WFWorkflow", "[WIVC_ITEMVALUECACHE]")>
Public Class ItemValueCache
    Inherits ItemValueCacheBase

    <DMPIdProperty("[IVC_N_ID]")>
    Public Overrides Property Id As Integer

End Class

<Serializable()>
<DMPTableClass("WFWorkflow", "[WIVC_ITEMVALUECACHE_FINISHED]")>
Public Class ItemValueCacheFinished
    Inherits ItemValueCacheBase

    <DMPIdProperty("[IVC_N_ID]")>
    Public Overrides Property Id As Integer

End Class

<Serializable()>
Public MustInherit Class ItemValueCacheBase
    Implements IItemValueCache

    Public MustOverride Property Id As Integer Implements IItemValueCache.Id

    <DMPProperty("[IVC_IWF_N_ID]")>
    Public Property ItemWorkflowId As Integer Implements IItemValueCache.ItemWorkflowId

    <DMPProperty("[IVC_ISP_N_ID]")>
    Public Property SubprocessId As Integer Implements IItemValueCache.SubprocessId

    <DMPProperty("[IVC_IOB_N_ID]")>
    Public Property ObserverId As Integer Implements IItemValueCache.ObserverId

    <DMPProperty("[IVC_C_FIELDNAME]")>
    Public Property FieldName As String Implements IItemValueCache.FieldName

    <DMPProperty("[IVC_C_FIELDVALUE]")>
    Public Property FieldValue As String Implements IItemValueCache.FieldValue
    ''' <summary>
    ''' Stores the column behind SubProcessIds. Code outside the assembly works with the list, not
    ''' with this string.
    ''' </summary>
    <DMPProperty("[IVC_C_ISP_IDS]")>
    Friend Property SubProcessIdInfo As String
    Public Property SubProcessIds As IEnumerable(Of Integer) Implements IItemValueCache.SubProcessIds
        Get
            Dim result As New List(Of Integer)

            If String.IsNullOrWhiteSpace(SubProcessIdInfo) Then
                Return result
            End If

            ' Pieces that are blank or not numeric are skipped: "4; ;a;9" gives 4 and 9. A new
            ' list is built on each read.
            result.AddRange((From v In SubProcessIdInfo.Split(";"c) Where Not String.IsNullOrWhiteSpace(v) And IsNumeric(v)
                             Select CType(v, Integer)))

            Return result
        End Get
        Set(value As IEnumerable(Of Integer))
            ' A null or empty sequence is stored as an empty string, so it reads back as an empty
            ' list rather than null.
            If value Is Nothing OrElse Not value.Any Then
                Me.SubProcessIdInfo = String.Empty
            Else
                Me.SubProcessIdInfo = String.Join(";", value)
            End If
        End Set
    End Property

    Public Overrides Function Equals(obj As Object) As Boolean
        ' Comparing Id alone matches GetHashCode, which keeps sets and dictionaries consistent.
        If Me.Id = DirectCast(obj, ItemValueCacheBase).Id Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Me.Id
    End Function
End Class
