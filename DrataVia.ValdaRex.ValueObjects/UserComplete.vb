Imports DrataVia.DataMapper.DMPAttributes

''' <summary>
''' A portal member as the contact book shows it: the user row of WFUSR_USER with its
''' UserComplement (same id), which is Nothing when the user has none.
''' </summary>
<Serializable()>
<DMPTableClass("WFFramework", "WFUSR_USER")>
Public Class UserComplete

    <DMPIdProperty("USR_N_ID", 0, False)>
    Public Overridable Property Id As Integer

    <DMPProperty("USR_C_FULLNAME", 250)>
    Public Overridable Property FullName As String

    <DMPProperty("USR_C_EMAIL", 250)>
    Public Overridable Property Email As String

    <DMPProperty("USR_C_COMPANY", 250)>
    Public Overridable Property Company As String

    <DMPProperty("USR_B_SYSTEMUSER")>
    Public Overridable Property SystemUser As Boolean

    <DMPOneToOne(GetType(UserComplement))>
    Public Overridable Property Complement As UserComplement

    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing OrElse obj.GetType IsNot GetType(UserComplete) Then Return False
        Return Id = DirectCast(obj, UserComplete).Id
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Id
    End Function

End Class
