Option Strict Off
Imports System.Web
Imports SELVILOR.License
Imports DrataVia.BaseProviders
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.Management

Public Class AccessControlProvider
	Inherits WFFAccessControlProvider

	Public Overrides ReadOnly Property ControlPriority() As Integer
		Get
			Return 10
		End Get
	End Property

	''' <summary>
	''' Check if the User is in one Role (RoleList)
	''' </summary>
	''' <param name="RoleList">Name of Roles separated by Semi-Colon</param>
	''' <returns>Boolean</returns>
	''' <remarks>
	''' </remarks>
	Public Overrides Function IsInRoles(ByVal RoleList As String) As Boolean
		'If the Rolelist is empty, return true
		If String.IsNullOrWhiteSpace(RoleList) Then
			' Unlike Security.User.IsInRoles, a whitespace-only list also counts as empty here
			' and returns True.
			Return True
		End If

		'Comprobar si alguno de los ROLES Especiales se encuentra 
		If Security.User.CheckSpecialRoles(RoleList, Constants.SpecialRoles.Anonymous) Then
			If (HttpContext.Current.User Is Nothing) Then
				Return True
			End If
			If HttpContext.Current.User IsNot Nothing AndAlso HttpContext.Current.User.Identity.IsAuthenticated = False Then
				Return True
			End If

			' Security by Pass
			Select Case Management.Settings.Request.Action
				Case RequestSettings.RequestAction.Login, RequestSettings.RequestAction.Logout, RequestSettings.RequestAction.LoginSSL, RequestSettings.RequestAction.ForgotPassword, RequestSettings.RequestAction.ChangePassword, RequestSettings.RequestAction.VerificationCode, RequestSettings.RequestAction.Register
					Return True
			End Select
		End If

		' Debe estar seteado el usuario actual
		If Management.Settings.CurrentUser Is Nothing Then
			' After this, HttpContext.Current.User must not be Nothing. This method has no
			' catch, so the exception reaches the caller.
			Return False
		End If

		' Debe estar Identificado el cliente
		If HttpContext.Current.User.Identity.IsAuthenticated = False Then
			Return False
		End If

		' Debe Tener Licencia
		If Manager.GetLicenseInfo().Status <> Constantes.LicenseStatusValues.Valid Then
			Return False
		End If

		' There is no superuser shortcut here. Superusers pass only through the base list
		' check or a special role.
		If MyBase.IsInRoles(RoleList) Then
			Return True
		End If

		If Security.User.CheckSpecialRoles(RoleList, Constants.SpecialRoles.Authenticated) AndAlso HttpContext.Current.User IsNot Nothing AndAlso HttpContext.Current.User.Identity.IsAuthenticated Then
			Return True
		End If

		' And does not short-circuit, so the area and sub-portal scans run whenever this point
		' is reached.
		If Security.User.CheckSpecialRoles(RoleList, Constants.SpecialRoles.AreaAdministrator) And Security.User.IsAreaAdministrator Then
			Return True
		End If

		If Security.User.CheckSpecialRoles(RoleList, Constants.SpecialRoles.SubPortalAdministrator) And Security.User.IsSubPortalAdministrator Then
			Return True
		End If

		Return False
	End Function

End Class
