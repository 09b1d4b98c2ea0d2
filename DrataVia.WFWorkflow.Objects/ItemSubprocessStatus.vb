' Maps a row of SubprocessStatus to a flat object holding a subprocess's id, owning process item,
' title, scope and finished flag. Unlike ItemSubprocessBase, it keeps Title and Scope as plain
' stored values, with no fallback and no metadata entries. Equality is by Id.
Imports DrataVia.DataMapper.DMPAttributes

<Serializable>
<DMPTableClass("WFWorkflow", "SubprocessStatus")>
Public Class ItemSubprocessStatus
    Private _Id As Integer
    Private _ItemProcessId As Integer
    Private _Title As String
    Private _Scope As String
    Private _IsFinished As Boolean

    <DMPIdProperty("ISP_N_ID")>
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property

    <DMPProperty("ISP_N_IPR_N_CODIGO")>
    Public Property ItemProcessId() As Integer
        Get
            Return _ItemProcessId
        End Get
        Set(ByVal value As Integer)
            _ItemProcessId = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the stored title as is. A blank title does not fall back to any identifier here.
    ''' </summary>
    <DMPProperty("ISP_C_TITLE")>
    Public Property Title() As String
        Get
            Return _Title
        End Get
        Set(ByVal value As String)
            _Title = value
        End Set
    End Property


    <DMPProperty("ISP_NOD_C_SCOPE")>
    Public Property Scope() As String
        Get
            Return _Scope
        End Get
        Set(ByVal value As String)
            _Scope = value
        End Set
    End Property

    <DMPProperty("ISP_B_IS_FINISHED")>
    Public Property IsFinished() As Boolean
        Get
            Return _IsFinished
        End Get
        Set(ByVal value As Boolean)
            _IsFinished = value
        End Set
    End Property

    Public Overrides Function Equals(obj As Object) As Boolean
        ' Checks for Nothing and for the type before casting. Either case returns False instead of
        ' throwing. A match needs both the same type and the same Id.
        If obj IsNot Nothing AndAlso TypeOf (obj) Is ItemSubprocessStatus AndAlso DirectCast(obj, ItemSubprocessStatus).Id = Id Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Returns Id, matching the Id-only equality above.
        Return Id
    End Function

End Class
