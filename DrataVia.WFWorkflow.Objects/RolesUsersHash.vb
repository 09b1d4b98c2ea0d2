' Maps the id, name and users-hash columns of the WFFramework WFROL_ROLE table, next to a
' CurrentHash value that has no column attribute. The class overrides neither Equals nor
' GetHashCode, so instances compare by reference.
Imports DrataVia.DataMapper.DMPAttributes

<Serializable>
<DMPTableClass("WFFramework", "WFROL_ROLE")>
Public Class RolesUsersHash
    Private _Id As Integer
    Private _Name As String
    Private _UsersHash As String
    Private _CurrentHash As String

#Region "Public"
    <DMPIdProperty("ROL_N_ID")>
    Public Overridable Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property

    <DMPProperty("ROL_C_NAME")>
    Public Overridable Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the hash string read from the ROL_C_USERSHASH column. Nothing in this class compares
    ''' it with CurrentHash.
    ''' </summary>
    <DMPProperty("ROL_C_USERSHASH")>
    Public Property UsersHash() As String
        Get
            Return _UsersHash
        End Get
        Set(ByVal value As String)
            _UsersHash = value
        End Set
    End Property

    ''' <summary>
    ''' Has no column attribute, unlike the properties above. Its value is whatever was last
    ''' assigned to this instance.
    ''' </summary>
    Public Property CurrentHash() As String
        Get
            Return _CurrentHash
        End Get
        Set(ByVal value As String)
            _CurrentHash = value
        End Set
    End Property

#End Region
End Class
