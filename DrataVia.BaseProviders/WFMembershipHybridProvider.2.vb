' Accepts a username and password if either the inherited membership check or
' ADLogin.ValidateLogin accepts them, and rejects them only when both refuse. A Boolean setting
' decides which check runs first, and the second check runs only after the first one fails.
Imports System.Web.Security
Imports DrataVia.Objects.Providers
Imports DrataVia.Objects.Interfaces
Imports DrataVia.BaseProviders.Interfaces
Imports System.Web.UI
Imports System.Web
Imports DrataVia.BaseProviders.Collections
Imports DrataVia.Objects.Collections
Imports System.Security.Principal
Imports System.DirectoryServices.AccountManagement
Imports DrataVia.Library

Public Class WFMembershipHybridProvider
    Inherits WFMembershipProvider

    Public Overrides Function ValidateUser(ByVal username As String, ByVal password As String) As Boolean
        ' A missing setting defaults to True, so the inherited check goes first.
        If Settings.GetSetting(Of Boolean)("Lorvavex.HybridLogin.TryLocalFirst", True) Then
            If MyBase.ValidateUser(username, password) Then
                Return True
            Else
                Return ADLogin.ValidateLogin(username, password)
            End If
        Else
            If ADLogin.ValidateLogin(username, password) Then
                Return True
            Else
                Return MyBase.ValidateUser(username, password)
            End If
        End If

    End Function
End Class
