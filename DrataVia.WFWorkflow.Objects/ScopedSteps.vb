' Maps a row of WSST_SCOPED_STEPS to a step's id, process id, name and scope. Each property reads
' or writes a private field, and its attribute names the column. Equality and hashing depend on Id
' alone.
Imports DrataVia.DataMapper.DMPAttributes

<Serializable>
<DMPTableClass("WFWorkflow", "WSST_SCOPED_STEPS")>
Public Class ScopedSteps

    Private _Id As Integer
    Private _ProcessId As Integer
    Private _Name As String
    Private _Scope As String

    <DMPIdProperty("ETA_N_CODIGO")>
    Public Overridable Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property

    <DMPProperty("ETA_N_PRO_N_CODIGO")>
    Public Overridable Property ProcessId() As Integer
        Get
            Return _ProcessId
        End Get
        Set(ByVal value As Integer)
            _ProcessId = value
        End Set
    End Property

    <DMPProperty("ETA_C_NOME")>
    Public Overridable Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    ''' <summary>
    ''' Its column name lacks the ETA_ prefix that the other three columns share.
    ''' </summary>
    <DMPProperty("NOD_C_SCOPE")>
    Public Overridable Property Scope() As String
        Get
            Return _Scope
        End Get
        Set(ByVal value As String)
            _Scope = value
        End Set
    End Property

    Public Overrides Function Equals(obj As Object) As Boolean
        ' CType runs without a type check. Another type throws InvalidCastException, and Nothing
        ' throws on .Id. Steps with the same Id are equal even if their scopes differ.
        If Me.Id = CType(obj, ScopedSteps).Id Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Returns Id, consistent with Id-only equality.
        Return Id
    End Function
End Class
