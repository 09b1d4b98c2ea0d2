' Describes one user row for the DataMapper, with each property carrying the column it maps to.
' The string properties keep their values in private fields, and both their getters and setters
' pass the value through ReturnValue. The integer, Boolean and date columns are auto-properties
' with no such step. Equals, GetHashCode and ToString let instances be compared, kept in hashed
' collections and displayed. Equals and GetHashCode depend on Id alone, so a user loaded twice
' counts as one.
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.Objects.Interfaces

''' <summary>
''' The profile columns of WFUSR_USER, shared by UserInfo and User, which name the table. Equality
''' and hashing go by Id.
''' </summary>
<Serializable()>
Public Class BaseUser
    Implements IUserInfo

    ''' <summary>
    ''' Backing fields of the string columns, read and written only through the properties below.
    ''' </summary>
    Private _Guid As String
    Private _Email As String
    Private _FullName As String
    Private _Login As String
    Private _WinLogon As String
    Private _Image1 As String
    Private _Image2 As String
    Private _Company As String

    ''' <summary>
    ''' No size and no AssignedId are given, so Size becomes 0 and the key is left for the database
    ''' to generate rather than set by callers.
    ''' </summary>
    <DMPIdProperty("USR_N_ID")>
    Public Overridable Property Id() As Integer Implements IUserInfo.Id

    <DMPProperty("USR_C_GUID", 36)>
    Public Overridable Property Guid() As String Implements IUserInfo.Guid
        Get
            Return _Guid.ReturnValue
        End Get
        Set(ByVal value As String)
            _Guid = value.ReturnValue
        End Set
    End Property

    <DMPProperty("USR_C_EMAIL", 250)>
    Public Overridable Property Email() As String Implements IUserInfo.Email
        Get
            Return _Email.ReturnValue
        End Get
        Set(ByVal value As String)
            _Email = value.ReturnValue
        End Set
    End Property

    <DMPProperty("USR_C_FULLNAME", 250)>
    Public Overridable Property FullName() As String Implements IUserInfo.FullName
        Get
            Return _FullName.ReturnValue
        End Get
        Set(ByVal value As String)
            _FullName = value.ReturnValue
        End Set
    End Property

    ''' <summary>
    ''' Size 120, no join alias, Unique True and Required False: the login must not repeat across
    ''' users but need not be given.
    ''' </summary>
    <DMPProperty("USR_C_LOGIN", 120, Nothing, True, False)>
    Public Overridable Property Login() As String Implements IUserInfo.Login
        Get
            Return _Login.ReturnValue
        End Get
        Set(ByVal value As String)
            _Login = value.ReturnValue
        End Set
    End Property

    ''' <summary>
    ''' Same flags as Login: 120 characters, unique, not required.
    ''' </summary>
    <DMPProperty("USR_C_WINLOGON", 120, Nothing, True, False)>
    Public Overridable Property WinLogon() As String Implements IUserInfo.WinLogon
        Get
            Return _WinLogon.ReturnValue
        End Get
        Set(ByVal value As String)
            _WinLogon = value.ReturnValue
        End Set
    End Property

    <DMPProperty("USR_C_IMAGE1", 250)>
    Public Overridable Property Image1() As String Implements IUserInfo.Image1
        Get
            Return _Image1.ReturnValue
        End Get
        Set(ByVal value As String)
            _Image1 = value.ReturnValue
        End Set
    End Property

    <DMPProperty("USR_C_IMAGE2", 250)>
    Public Overridable Property Image2() As String Implements IUserInfo.Image2
        Get
            Return _Image2.ReturnValue
        End Get
        Set(ByVal value As String)
            _Image2 = value.ReturnValue
        End Set
    End Property

    <DMPProperty("USR_C_COMPANY", 250)>
    Public Overridable Property Company() As String Implements IUserInfo.Company
        Get
            Return _Company.ReturnValue
        End Get
        Set(ByVal value As String)
            _Company = value.ReturnValue
        End Set
    End Property

    ''' <summary>
    ''' Id of the owner (WFOWN_OWNER) the user belongs to.
    ''' </summary>
    <DMPProperty("USR_N_OWNER")>
    Public Overridable Property Owner() As Integer Implements IUserInfo.Owner

    ''' <summary>
    ''' Id of the user's location (WFLOC_LOCATION).
    ''' </summary>
    <DMPProperty("USR_N_LOCATION")>
    Public Overridable Property Location() As Integer Implements IUserInfo.Location

    <DMPProperty("USR_B_SYSTEMUSER")>
    Public Overridable Property SystemUser() As Boolean Implements IUserInfo.SystemUser

    <DMPProperty("USR_B_WINUSER")>
    Public Overridable Property WinUser() As Boolean Implements IUserInfo.WinUser

    ''' <summary>
    ''' Nullable, so a user without a recorded birth date maps to a null column rather than to a
    ''' default date.
    ''' </summary>
    <DMPProperty("USR_D_BIRTHDATE")>
    Public Overridable Property BirthDate() As Nullable(Of Date) Implements IUserInfo.BirthDate

    Public Overrides Function Equals(ByVal obj As Object) As Boolean Implements IUserInfo.Equals
        ' TryCast yields Nothing for Nothing or for an object outside the BaseUser hierarchy,
        ' which gives False. A UserInfo and a User with the same Id compare equal, and so do two
        ' unsaved users that both still have Id 0.
        Dim other As BaseUser = TryCast(obj, BaseUser)
        Return other IsNot Nothing AndAlso other.Id = Me.Id
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Matches Equals, since equal users share an Id and so share a hash; Id 42 hashes to 42.
        Return Me.Id
    End Function

    ''' <summary>
    ''' The name shown for the user.
    ''' </summary>
    Public Overrides Function ToString() As String Implements IUserInfo.ToString
        Return Me.FullName
    End Function
End Class
