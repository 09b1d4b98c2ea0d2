' Maps a user row together with its membership columns. Each property declared here names "MBR",
' which ties it to the joined WFMBR_MEMBERSHIP table; the other user columns come from BaseUser.
' Password and PwdType pass through ReturnValue on both get and set, and the remaining membership
' values are plain auto-properties.
Imports DrataVia.DataMapper.DMPAttributes

''' <summary>
''' A user of WFUSR_USER together with the membership columns of WFMBR_MEMBERSHIP, joined on the
''' user id. The join is optional, so a user without a membership row is still found.
''' </summary>
<Serializable()>
<DMPTableClass("WFFramework", "WFUSR_USER")>
<DMPJoinTable("MBR", "WFMBR_MEMBERSHIP", "MBR_N_USR_N_ID", True)>
Public Class User
    Inherits BaseUser

    Private _Password As String
    Private _PwdType As String

    Public Sub New()
        ' Each construction assigns a fresh GUID string to Guid before any Id exists.
        Me.Guid = System.Guid.NewGuid.ToString()
    End Sub

    <DMPProperty("MBR_C_PASSWORD", 100, "MBR")>
    Public Overridable Property Password() As String
        Get
            Return _Password.ReturnValue
        End Get
        Set(ByVal value As String)
            ' This setter calls ReturnValue, not GetMaxLengthValue, so it does not enforce the
            ' width of 100 given in the attribute.
            _Password = value.ReturnValue
        End Set
    End Property

    <DMPProperty("MBR_C_PWDTYPE", 3, "MBR")>
    Public Overridable Property PwdType() As String
        Get
            Return _PwdType.ReturnValue
        End Get
        Set(ByVal value As String)
            ' The attribute gives a width of 3, but this setter applies no length limit.
            _PwdType = value.ReturnValue
        End Set
    End Property

    <DMPProperty("MBR_B_ISAPPROVED", 0, "MBR")>
    Public Overridable Property IsApproved() As Boolean

    <DMPProperty("MBR_B_ISLOCKEDOUT", 0, "MBR")>
    Public Overridable Property IsLockedout() As Boolean

    ''' <summary>
    ''' Nullable, so an unset date stays Nothing rather than Date.MinValue; FailedPwdDate and
    ''' FailedAnswerDate work the same way.
    ''' </summary>
    <DMPProperty("MBR_D_CREATEDATE", 0, "MBR")>
    Public Overridable Property CreateDate() As Nullable(Of DateTime)

    <DMPProperty("MBR_N_FAILEDPWDCOUNT", 0, "MBR")>
    Public Overridable Property FailedPwdCount() As Integer

    <DMPProperty("MBR_D_FAILEDPWD", 0, "MBR")>
    Public Overridable Property FailedPwdDate() As Nullable(Of DateTime)

    <DMPProperty("MBR_N_FAILEDANSWERCOUNT", 0, "MBR")>
    Public Overridable Property FailedAnswerCount() As Integer

    <DMPProperty("MBR_D_FAILEDANSWER", 0, "MBR")>
    Public Overridable Property FailedAnswerDate() As Nullable(Of DateTime)
End Class
