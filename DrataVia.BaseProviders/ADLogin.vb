Imports DrataVia.Library
Imports DrataVia.Globalization
Imports DrataVia.Monitoring
Imports System.DirectoryServices

Public Module ADLogin
    ''' <summary>
    '''     Get the setting container for the LDAPPaths related properties
    ''' </summary>
    ''' <remarks>This property is cached once accessed to quick retrieval on future calls</remarks>
    Private _LDAPPaths As Dictionary(Of String, String)

    ''' <summary>
    ''' Shared by all requests through the module. An empty value is read from settings again on
    ''' every access.
    ''' </summary>
    Private _LDAPDefs As String

    Public ReadOnly Property LDAPDefs As String
        Get
            'Load the string of possible paths for the LDAP usage
            If String.IsNullOrWhiteSpace(_LDAPDefs) Then _LDAPDefs = Settings.GetSetting(Of String)("Lorvavex.LDAPLogin.LDAPPaths", String.Empty)

            ' or the old looking label - former name
            If String.IsNullOrWhiteSpace(_LDAPDefs) Then _LDAPDefs = Settings.GetSetting(Of String)("ValdaRex.ADLogin.ADPaths", String.Empty)

            Return _LDAPDefs
        End Get
    End Property

    ''' <summary>
    ''' Get the list of mapped paths (DOMAIN|PATH) to be used for the Active Directory login
    ''' </summary>
    ''' <remarks>This property is based on the current settings configuration and cached for quicker retrieval on future use. 
    ''' If members are added to the group after the first use, the portal needs to be reset</remarks>
    Public ReadOnly Property LDAPPaths As Dictionary(Of String, String)
        Get
            'Load the application paths
            If _LDAPPaths IsNot Nothing Then Return _LDAPPaths

            ' While nothing is configured, _LDAPPaths stays unset, so every access logs this
            ' warning again and returns Nothing.
            If String.IsNullOrWhiteSpace(LDAPDefs) Then
                Monitoring.Events.Raise(EventTypes.Warning, "ADLogin", "LDAP configuration settings not found. The tag Lorvavex.LDAPLogin.LDAPPaths must be on the application config settings.", EventCodes.Tenant_Setup_Exception, Nothing)
                Return Nothing
            End If

            Dim paths = New Dictionary(Of String, String)

            'Loop through all paths and create the items on the location settings
            Dim sPaths As String() = LDAPDefs.Split(";"c)

            For Each strPath In sPaths
                If String.IsNullOrWhiteSpace(strPath) OrElse Not strPath.Contains("|") OrElse paths.ContainsKey(strPath.Split("|"c)(0).ToLower) = True Then Continue For

                paths.Add(strPath.Split("|"c)(0).ToLower, strPath.Split("|"c)(1))
            Next

            _LDAPPaths = paths
            Return paths
        End Get
    End Property


    ''' <summary>
    ''' List all the available ActiveDirectory Domains
    ''' </summary>
    ''' <returns>The IEnumerable reference with the string values with the valid domains</returns>
    Public Function ListDomains() As IEnumerable(Of String)
        ' Missing or empty configuration gives Nothing, not an empty sequence.
        If LDAPPaths Is Nothing OrElse LDAPPaths.Keys.Count = 0 Then Return Nothing

        Return LDAPPaths.Keys.ToArray
    End Function

    ''' <summary>
    ''' Test if an LDAP user name and password belongs to the local Active Directory
    ''' </summary>
    ''' <param name="userName">The user name with the domain (DOMAIN\NAME or NAME\DOMAIN or NAME@DOMAIN), or simply the username (NAME)</param>
    ''' <param name="userPassword">The user password</param>
    ''' <returns>True if the username and password are acknowledged as a local AD user. False otherwise</returns>
    Public Function ValidateLogin(ByVal userName As String, ByVal userPassword As String) As Boolean
        'Resolve the domain name depending on the user name style - if not passed, check if you need to test just the one existing domain

        If userName.Contains("\"c) Then
            'With the name + domain style - validate the login
            Return ValidateLogin(userName.Split("\"c)(0), userName.Split("\"c)(1), userPassword)
        ElseIf userName.Contains("@"c) Then
            ' In the NAME@DOMAIN form the part after "@" is the domain. In the backslash form
            ' above, the first part is the domain. Segments beyond the second are ignored.
            Return ValidateLogin(userName.Split("@"c)(1), userName.Split("@"c)(0), userPassword)
        Else
            ' A bare name is tried only when exactly one domain is configured. The setting
            ' defaults to True.
            If Settings.GetSetting(Of Boolean)("Lorvavex.HybridLogin.AlwaysTryLDAPLogin", True) AndAlso LDAPPaths IsNot Nothing AndAlso LDAPPaths.Keys.Count = 1 Then Return ValidateLogin(LDAPPaths.Keys(0), userName, userPassword)
        End If

        Return False
    End Function

    ''' <summary>
    ''' Test if an LDAP user name and password belongs to the local Active Directory
    ''' </summary>
    ''' <param name="userDomain">The user domain</param>
    ''' <param name="userName">The user name</param>
    ''' <param name="userPassword">The user's password</param>
    ''' <returns>True if it is a valid login, false otherwise</returns>
    Public Function ValidateLogin(ByVal userDomain As String, ByVal userName As String, ByVal userPassword As String) As Boolean

        ' Every failure, including missing input and unmapped domains, is logged and reported
        ' as False rather than thrown.
        Try
            'First, if there is no domain, we can do nothing.
            If String.IsNullOrWhiteSpace(userDomain) Then
                Throw New Exception($"The domain for the user {userName} authentication was not defined!")
            End If

            If String.IsNullOrWhiteSpace(userName) OrElse String.IsNullOrWhiteSpace(userPassword) Then
                Throw New Exception("The username/password for the user authentication was not provided!")
            End If

            'lets also test if there is a domain definition - either the custom or the one on the LDAPPath setting 
            If LDAPPaths.ContainsKey(userDomain.ToLower) = False Then
                ' Lowercased keys make the domain lookup case-insensitive.
                Throw New Exception($"The domain {userDomain} is not mapped on the configuration!")
            End If

            'Try a LDAP login with the given username and password
            Using dirRoot = New DirectoryEntry(LDAPPaths(userDomain.ToLower()), userName, userPassword, AuthenticationTypes.Secure)

                'Return activator
                Return (dirRoot IsNot Nothing AndAlso
                        Not String.IsNullOrWhiteSpace(dirRoot.Name))
            End Using
        Catch ex As Exception
            ' DirectoryEntry binds only when a property is read. Reading Name above forces the
            ' bind with the given credentials, so rejected credentials throw and end here as
            ' False.
            Events.Raise(EventTypes.Error, "Hybrid Login", ex.ToString, EventCodes.Tenant_Setup_Exception, Nothing)
            Return False
        End Try
    End Function

End Module
