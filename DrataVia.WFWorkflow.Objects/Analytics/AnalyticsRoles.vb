' Serializable role records for analytics rows, with an open and a closed variant mapped to the
' AnalyticsRoles and AnalyticsRolesClosed tables. AnalyticsRolesBase holds the shared columns:
' step identifiers, timing, executor, SLA and item name, with durations re-exposed as TimeSpan
' values computed from stored seconds. Both variants define identity as the pair StatId and
' StatAccId, the two members tagged DMPIdProperty, and keep Equals and GetHashCode consistent with
' that pair.
Imports DrataVia.DataMapper.DMPAttributes


Namespace Analytics
    <System.Serializable()>
    <DMPTableClass("WFWorkflow", "AnalyticsRoles")>
    Public Class AnalyticsRoles
        Inherits AnalyticsRolesBase

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim arole As AnalyticsRoles = TryCast(obj, AnalyticsRoles)
            If arole Is Nothing Then Return False
            ' RoleId and the other columns take no part, so two records for the same pair but
            ' different roles compare equal.
            Return arole.StatId = StatId AndAlso arole.StatAccId = StatAccId
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Formatting the pair with a separator keeps distinct pairs apart before hashing:
            ' StatId 1 with StatAccId 23 gives "1_23", while 12 with 3 gives "12_3".
            Return String.Format("{0}_{1}", StatId, StatAccId).GetHashCode()
        End Function
    End Class


    <System.Serializable()>
    <DMPTableClass("WFWorkflow", "AnalyticsRolesClosed")>
    Public Class AnalyticsRolesClosed
        Inherits AnalyticsRolesBase

        Public Overrides Function Equals(obj As Object) As Boolean
            ' TryCast to the closed type means a closed record never equals an open AnalyticsRoles
            ' with the same pair.
            Dim arole As AnalyticsRolesClosed = TryCast(obj, AnalyticsRolesClosed)
            If arole Is Nothing Then Return False
            Return arole.StatId = StatId AndAlso arole.StatAccId = StatAccId
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Same string key as the open variant, so equal closed records always share a hash
            ' code.
            Return String.Format("{0}_{1}", StatId, StatAccId).GetHashCode()
        End Function
    End Class

    <System.Serializable()>
    Public Class AnalyticsRolesBase

        <DMPIdProperty("ANS_N_ID")>
        Public Property StatId As Integer
        <DMPIdProperty("ASA_N_ID")>
        Public Property StatAccId As Integer
        <DMPProperty("ROL_N_ID")>
        Public Property RoleId As Integer
        <DMPProperty("ROL_C_NAME")>
        Public Property RoleName As String
        <DMPProperty("ANS_IWF_N_CODIGO")>
        Public Property ItemWorkflowId As Integer
        <DMPProperty("ANS_IPR_N_CODIGO")>
        Public Property ItemProcessId As Integer
        <DMPProperty("ANS_PRO_N_CODIGO")>
        Public Property ProcessId As Integer
        <DMPProperty("ANS_ETA_N_CODIGO")>
        Public Property StepId As Integer
        <DMPProperty("ANS_ETI_N_CODIGO")>
        Public Property StepItemId As Integer
        <DMPProperty("ANS_D_STARTDATE")>
        Public Property StartDate As DateTimeOffset
        <DMPProperty("ANS_D_ENDDATE")>
        Public Property EndDate As Nullable(Of DateTimeOffset)
        <DMPProperty("ANS_N_TOTALSECONDS")>
        Public Property TotalSeconds As Integer
        Public ReadOnly Property TotalTime As TimeSpan
            Get
                ' New TimeSpan(0, 0, seconds) carries the excess into minutes and hours, so 90
                ' seconds becomes 1 minute 30 seconds.
                Return New TimeSpan(0, 0, TotalSeconds)
            End Get
        End Property
        <DMPProperty("ANS_N_WORKSECONDS")>
        Public Property WorkSeconds As Integer
        Public ReadOnly Property WorkTime As TimeSpan
            Get
                Return New TimeSpan(0, 0, WorkSeconds)
            End Get
        End Property
        <DMPProperty("ANS_N_EXECSECONDS")>
        Public Property ExecSeconds As Integer
        Public ReadOnly Property ExecTime As TimeSpan
            Get
                Return New TimeSpan(0, 0, ExecSeconds)
            End Get
        End Property
        <DMPProperty("ANS_USR_N_EXECID")>
        Public Property ExecutorId As Integer
        <DMPProperty("ANS_USR_C_EXECNAME")>
        Public Property ExecutorName As String
        <DMPProperty("ANS_N_SLAVALUE")>
        Public Property SLAValue As Integer
        <DMPProperty("IWF_C_NOME")>
        Public Property ItemName As String
        <DMPProperty("CLOSED")>
        Public Property Closed As Boolean
        <DMPProperty("ETI_N_USU_VINCULADO")>
        Public Property AttachedUserId As Integer

    End Class
End Namespace
