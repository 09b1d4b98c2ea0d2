' Maps one NOFU_OFFLINE_FORM_USER row linking a user id to an offline form through OfflineFormId,
' the key that OfflineForm.Users joins on.
Imports DrataVia.DataMapper.DMPAttributes

Namespace Objects
<Serializable(), DMPTableClass("AlvitixMobile", "NOFU_OFFLINE_FORM_USER")>
Public Class OfflineFormUser

    <DMPIdProperty("OFU_N_ID", False)>
    Public Overridable Property Id As Integer


    <DMPProperty("OFU_OFF_N_ID")>
    Public Overridable Property OfflineFormId As Integer

    <DMPProperty("OFU_USR_N_ID")>
    Public Overridable Property UserId As Integer

#Region " Equals and GetHashCode (uses ID)"
    Public Overrides Function Equals(obj As Object) As Boolean
        ' TryCast also accepts derived types, unlike the exact type checks in the other classes,
        ' and two users both left at Id 0 compare equal.
        Dim other As OfflineFormUser = TryCast(obj, OfflineFormUser)
        If other IsNot Nothing AndAlso Me.Id = other.Id Then
            Return True
        Else
            Return False
        End If
    End Function

    'must be overridden because equals() is overridden
    Public Overrides Function GetHashCode() As Integer
        Return Me.Id
    End Function
#End Region

End Class
End Namespace
