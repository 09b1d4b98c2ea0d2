' Checks credentials against two sources: the inherited membership provider and Active Directory
' through ADLogin. A setting picks which source is tried first, and the second is consulted only
' when the first rejects the login.
Imports System.Web.Security
Imports DrataVia.Monitoring.Events
Imports DrataVia.Objects.Interfaces
Imports DrataVia.Library
Imports DrataVia.DataMapper
Imports DrataVia.Objects
Imports DrataVia.Library.Util
Public Class WFMembershipHybridProvider
    Inherits WFMembershipProvider

    Public Overrides Function ValidateUser(username As String, password As String) As Boolean

        If Settings.GetSetting(Of Boolean)("Lorvavex.HybridLogin.TryLocalFirst", True) Then
            ' First try to do a WFMembershipProvider login
            If MyBase.ValidateUser(username, password) Then Return True
            ' If that fails, call Active Directory
            Return ADLogin.ValidateLogin(username, password)
        Else
            ' With Active Directory first, a rejection there still falls through to the local
            ' check.
            If ADLogin.ValidateLogin(username, password) Then
                Return True
            End If
            Return MyBase.ValidateUser(username, password)
        End If

    End Function

End Class
