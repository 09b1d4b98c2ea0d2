' Holds one observer record for a process item, read from the WFWorkflow source
' ItemProcessoObservadores: an item key, the process item and process numbers, a finished flag and
' an access list string. It stands alone rather than deriving from WorkAreaListFactory. Its
' equality and hash both come from ItemKey only, so hashed collections treat records that share an
' ItemKey as one entry.
Imports DrataVia.DataMapper

Namespace Listagem

<Serializable()> _
<DMPAttributes.DMPTableClass("WFWorkflow", "ItemProcessoObservadores")> _
Public Class ItemProcessoObservadores

#Region "   DMPProperty     "

    Private _ItemKey As Integer
    Private _ItemProcessId As Integer
    Private _ProcessId As Integer
    Private _Finished As Boolean
    Private _AccessList As String

    ''' <summary>
    ''' ItemKey is the only id-tagged property here and the sole input to Equals and GetHashCode.
    ''' </summary>
    <DMPAttributes.DMPIdProperty("ITEMID")> _
    Public Property ItemKey() As Integer
        Get
            Return Me._ItemKey
        End Get
        Set(ByVal Value As Integer)
            Me._ItemKey = Value
        End Set
    End Property

    <DMPAttributes.DMPProperty("IPR_N_CODIGO")> _
    Public Property ItemProcessId() As Integer
        Get
            Return Me._ItemProcessId
        End Get
        Set(ByVal Value As Integer)
            Me._ItemProcessId = Value
        End Set
    End Property

    <DMPAttributes.DMPProperty("IPR_N_PRO_N_CODIGO")> _
    Public Property ProcessId() As Integer
        Get
            Return Me._ProcessId
        End Get
        Set(ByVal Value As Integer)
            Me._ProcessId = Value
        End Set
    End Property

    <DMPAttributes.DMPProperty("IPR_N_FINALIZADO")> _
    Public Property Finished() As Boolean
        Get
            Return Me._Finished
        End Get
        Set(ByVal Value As Boolean)
            Me._Finished = Value
        End Set
    End Property

    <DMPAttributes.DMPProperty("OBS_C_LISTAACESSO")> _
    Public Property AccessList() As String
        Get
            Return Me._AccessList
        End Get
        Set(ByVal Value As String)
            Me._AccessList = Value
        End Set
    End Property

#End Region

#Region "   Overrides       "

    Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
        Return Me.ItemKey = CType(obj, ItemProcessoObservadores).ItemKey
    End Function

    ''' <summary>
    ''' The integer key is its own hash, so ItemKey 42 hashes to 42, which keeps the hash consistent
    ''' with Equals.
    ''' </summary>
    Overloads Overrides Function GetHashCode() As Integer
        Return Me.ItemKey
    End Function

#End Region

End Class
End Namespace
