' Two serializable role-user link records, mapped to the AnalyticsRoleUsers and
' AnalyticsRoleUsersClosed tables, take their four columns from AnalyticsRoleUsersBase. Equality
' and hashing both rest on Id alone, so instances with the same Id match even when StatId, RoleId
' or UserId differ.
Imports DrataVia.DataMapper.DMPAttributes

Namespace Analytics


    <System.Serializable()>
    <DMPTableClass("WFWorkflow", "AnalyticsRoleUsers")>
    Public Class AnalyticsRoleUsers
        Inherits AnalyticsRoleUsersBase

        Public Overrides Function Equals(obj As Object) As Boolean
            ' TryCast makes equality type-specific: an open and a closed record with the same Id
            ' are not equal, though their hash codes match.
            Dim u As AnalyticsRoleUsers = TryCast(obj, AnalyticsRoleUsers)
            If u Is Nothing Then Return False
            Return u.Id = Id
        End Function
    End Class

    <System.Serializable()>
    <DMPTableClass("WFWorkflow", "AnalyticsRoleUsersClosed")>
    Public Class AnalyticsRoleUsersClosed
        Inherits AnalyticsRoleUsersBase

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim u As AnalyticsRoleUsersClosed = TryCast(obj, AnalyticsRoleUsersClosed)
            If u Is Nothing Then Return False
            Return u.Id = Id
        End Function
    End Class


    <System.Serializable()>
    Public Class AnalyticsRoleUsersBase
        <DMPIdProperty("ID")>
        Public Property Id As Integer
        <DMPIdProperty("ANSID")>
        Public Property StatId As Integer
        <DMPIdProperty("ROLEID")>
        Public Property RoleId As Integer
        <DMPIdProperty("USERID")>
        Public Property UserId As Integer

        Public Overrides Function GetHashCode() As Integer
            Return Id
        End Function

    End Class
End Namespace
