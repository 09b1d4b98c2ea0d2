' Enforces a licensed cap on approved users, read from a license feature whose FeatureValue is the
' maximum count. When the feature is missing or its value is below 1 there is no cap: the checks
' pass and the reporting functions return "unlimited". The checks compare the cap with
' GetExistingCount, which counts approved users through UserManager. On overflow they raise a
' SecurityAudit event and throw MaxUsersReached.
Imports DrataVia.Monitoring
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.Library.CacheManagement
Imports DrataVia.Library
Imports DrataVia.Objects

Imports SELVILOR.License
Imports SELVILOR.License.Objects

Public Module UserLicense

    ''' <summary>
    ''' True only when the feature exists and its value is at least 1; callers skip enforcement
    ''' otherwise.
    ''' </summary>
    Private Function IsUserLicensed() As Boolean
        Dim licenseFeature As Feature = Manager.GetLicensedFeatureInfo("8023FC9D-7B41-4061-884D-1219A9A73F30")
        If licenseFeature Is Nothing Then Return False

        If licenseFeature.FeatureValue < 1 Then Return False

        Return True
    End Function

	Sub CheckAddUser()
        If IsUserLicensed() Then
            Dim licenseFeature = Manager.GetLicensedFeatureInfo("8023FC9D-7B41-4061-884D-1219A9A73F30")

            'Check licensed user limit
            'validate user count here
            If licenseFeature.FeatureValue <= GetExistingCount() Then
				Events.Raise(Monitoring.EventTypes.SecurityAudit, "MaxUsersReached", String.Format("The maximum number os users [{0}] has been reached!", licenseFeature.FeatureValue), EventCodes.MaxUsersReached)
				Throw New MaxUsersReached
            End If
        End If
	End Sub

	Public Sub CheckActivateUser(userId As Integer)
        If IsUserLicensed() Then
            Dim userInfo As Objects.User = UserManager.GetUser(userId.ToString)
            ' An already approved user is part of GetExistingCount, so it takes no new seat; an
            ' unapproved one is checked as if it were being added.
            If userInfo.IsApproved Then Return

            CheckAddUser()
        End If
	End Sub

	Friend Sub CheckUserBulk(userCount As Integer)
		If userCount = 0 Then Return ' nothing to do

        If IsUserLicensed() Then
            Dim licenseFeature = Manager.GetLicensedFeatureInfo("8023FC9D-7B41-4061-884D-1219A9A73F30")

            'Check licensed user limit
            'validate user count here
            If licenseFeature.FeatureValue < (userCount + GetExistingCount()) Then
				Events.Raise(Monitoring.EventTypes.SecurityAudit, "MaxUsersReached", String.Format("The maximum number os users [{0}] has been reached!", licenseFeature.FeatureValue), EventCodes.MaxUsersReached)
				Throw New MaxUsersReached
            End If
        End If
    End Sub

    Public Function GetExistingCount() As Integer
        'existing users shoud count as approved users
        Dim userFilter = Filter.CreateFilter(Expressions.CreateFilter("IsApproved", IListFilter.CompareType.EqualTo, True))
        ' When SAML is configured, accounts whose email matches the domain pattern are left out of
        ' the count. A configured pattern without "lorvavex" is replaced by the default.
        If Not String.IsNullOrWhiteSpace(Settings.GetSetting(Of String)("Lorvavex.SAML.AuthenticationServiceURL", String.Empty)) Then
            Dim lorvavexDomain As String = Settings.GetSetting(Of String)("Lorvavex.LorvavexDomain", "%@lorvavex.wf")
            If Not lorvavexDomain.ToLower.Contains("lorvavex") Then lorvavexDomain = "%@lorvavex.wf"
            userFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Email", IListFilter.CompareType.NotLike, lorvavexDomain)))
        End If
        ' The count goes through UserManager.CountUsers, which passes the filter to
        ' DBContext.CountItems.
        Dim usersCount As Integer = UserManager.CountUsers(userFilter)

        Return usersCount
    End Function

    ''' <summary>
    ''' Returns the cap as text, or "unlimited" when no positive cap is licensed.
    ''' </summary>
    Function GetLicendedUsers() As String
        'Check licensed user limit
        'validate user count here
        Dim licenseFeature As Feature = Manager.GetLicensedFeatureInfo("8023FC9D-7B41-4061-884D-1219A9A73F30")
        If licenseFeature Is Nothing Then Return "unlimited"

        If licenseFeature.FeatureValue < 1 Then Return "unlimited"

        Return licenseFeature.FeatureValue.ToString
    End Function

    ''' <summary>
    ''' Same rule as GetLicendedUsers, applied to a different license feature.
    ''' </summary>
    Function GetProcessActivationLimit() As String
        'Check licensed user limit
        'validate user count here
        Dim licenseFeature As Feature = Manager.GetLicensedFeatureInfo("98741D24-500F-4B5E-9287-7199E33A68C5")
        If licenseFeature Is Nothing Then Return "unlimited"

        If licenseFeature.FeatureValue < 1 Then Return "unlimited"

        Return licenseFeature.FeatureValue.ToString
    End Function

End Module

''' <summary>
''' Carries no message of its own, so callers recognise the limit by the exception type.
''' </summary>
Public Class MaxUsersReached
    Inherits Exception
    Sub New()
    End Sub
End Class
