' Runs code under another Windows account by logging on through the Win32 API and impersonating
' the resulting token. StartImpersonation stores the impersonation context under a new GUID string
' and returns it. The caller later passes that id to EndImpersonation, which undoes and disposes
' the context. An empty string from StartImpersonation means no impersonation took place, and
' EndImpersonation ignores ids it does not hold. The id-to-context map is shared by all callers
' and guarded by SyncLock.
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports DrataVia.Monitoring

Public Class Impersonation
#Region "impersonation Declarations and Methods"

    'http://support.microsoft.com/default.aspx?scid=kb;EN-US;321360&ID=kb;EN-US;321360
    Declare Function LogonUserA Lib "advapi32.dll" (
            ByVal lpszUsername As String,
            ByVal lpszDomain As String,
            ByVal lpszPassword As String,
            ByVal dwLogonType As Integer,
            ByVal dwLogonProvider As Integer,
            ByRef phToken As IntPtr) As Integer

    Declare Auto Function DuplicateToken Lib "advapi32.dll" (
            ByVal ExistingTokenHandle As IntPtr,
            ByVal ImpersonationLevel As Integer,
            ByRef DuplicateTokenHandle As IntPtr) As Integer

    Declare Auto Function RevertToSelf Lib "advapi32.dll" () As Long
    Declare Auto Function CloseHandle Lib "kernel32.dll" (
            ByVal handle As IntPtr) As Long
    ''' <summary>
    ''' Drops any current impersonation, logs the user on interactively, and duplicates the token at
    ''' impersonation level. It then impersonates that token on the calling thread. Nothing comes
    ''' back if any step fails or throws; failures are logged as warnings.
    ''' </summary>
    Private Shared Function GetImpersonationContext(ByVal userName As String, ByVal domain As String, ByVal password As String) As WindowsImpersonationContext

        'Initialize tokens
        Const LOGON32_PROVIDER_DEFAULT As Integer = 0
        Const LOGON32_LOGON_INTERACTIVE As Integer = 2
        Const SecurityImpersonation = 2

        Dim tokenHandle As New IntPtr(0)
        Dim dupeTokenHandle As New IntPtr(0)
        Dim impersonatedUser As WindowsImpersonationContext
        Dim newId As WindowsIdentity

        impersonatedUser = Nothing
        Try
            If RevertToSelf() Then
                ' The API's nonzero result counts as True; on success tokenHandle receives the
                ' logon token.
                If LogonUserA(userName, domain, password, LOGON32_LOGON_INTERACTIVE, LOGON32_PROVIDER_DEFAULT, tokenHandle) Then
                    If DuplicateToken(tokenHandle, SecurityImpersonation, dupeTokenHandle) Then
                        newId = New WindowsIdentity(dupeTokenHandle)
                        impersonatedUser = newId.Impersonate()
                        'Checkpoint.
                        If impersonatedUser Is Nothing Then
                            Return Nothing
                        End If

                    End If

                End If

            End If
            ' The raw handles are closed here on the normal path, whether or not impersonation
            ' succeeded.
            If Not dupeTokenHandle.Equals(IntPtr.Zero) Then CloseHandle(dupeTokenHandle)
            If Not tokenHandle.Equals(IntPtr.Zero) Then CloseHandle(tokenHandle)
            Return impersonatedUser

        Catch ex As Exception
            'handle exception.
            Events.Raise(Monitoring.EventTypes.Warning, "Impersonation", String.Format("Cannot create an impersonation context: {0}", ex.Message), EventCodes.General, Nothing)
            Return Nothing

        End Try

    End Function
    ''' <summary>
    ''' Maps each context id from StartImpersonation to its live impersonation context until
    ''' EndImpersonation removes it.
    ''' </summary>
    Private Shared ImpersonateSessions As New Dictionary(Of String, WindowsImpersonationContext)
    ''' <summary>
    ''' Accepts either a plain "USER=...;PWD=...;DOMAIN=..." string or an encrypted one. Three
    ''' Encryption routines are tried in turn until the result contains "user". A blank input
    ''' returns an empty id without logging.
    ''' </summary>
    Public Shared Function StartImpersonation(ByVal Credentials As String) As String

        Dim aCredentials() As String
        Dim _U As String
        Dim _P As String
        Dim _D As String

        If String.IsNullOrWhiteSpace(Credentials) Then Return String.Empty
        If Credentials.ToLower.IndexOf("user") = -1 Then
            'Maybe encrypted
            Dim x = Encryption.Decrypt(Credentials)
            If Not x.ToLower.IndexOf("user") > -1 Then
                'Maybe Query Str Encrypted
                x = Encryption.DecString(Credentials)
                If Not x.ToLower.IndexOf("user") > -1 Then
                    'Maybe Query Str Encrypted by IIS
                    x = Encryption.DecQueryStr(Credentials)

                End If
            End If
            If Not x.ToLower.IndexOf("user") > -1 Then
                Events.Raise(Monitoring.EventTypes.Warning, "Impersonation", "Invalid credentials. The format must be USER=[USERNAME];PWD=[PASSWORD];DOMAIN=[DOMAIN]", EventCodes.General, Nothing)
                Return String.Empty
            Else
                Credentials = x

            End If

        End If
        ' Exactly three parts are required: "USER=a;PWD=b;DOMAIN=c" splits with upper bound 2 and
        ' passes, while a trailing semicolon adds a fourth, empty part and is rejected.
        If Credentials.IndexOf(";") = -1 OrElse UBound(Credentials.Split(";")) <> 2 Then
            Events.Raise(Monitoring.EventTypes.Warning, "Impersonation", "Invalid credentials. The format must be USER=[USERNAME];PWD=[PASSWORD];DOMAIN=[DOMAIN]", EventCodes.General, Nothing)
            Return String.Empty
        End If


        aCredentials = Credentials.Split(";")
        _U = String.Empty
        _D = String.Empty
        _P = String.Empty
        ' Parts are recognised by case-insensitive prefix in any order; each value is everything
        ' after the first "=", so a password containing "=" keeps it.
        For x As Int16 = 0 To 2
            If aCredentials(x).ToLower.StartsWith("user=") Then
                _U = aCredentials(x).Substring(aCredentials(x).IndexOf("=") + 1)
            ElseIf aCredentials(x).ToLower.StartsWith("pwd=") Then
                _P = aCredentials(x).Substring(aCredentials(x).IndexOf("=") + 1)
            ElseIf aCredentials(x).ToLower.StartsWith("domain=") Then
                _D = aCredentials(x).Substring(aCredentials(x).IndexOf("=") + 1)
            End If

        Next
        ' All three values must be non-blank.
        If String.IsNullOrWhiteSpace(_U) OrElse String.IsNullOrWhiteSpace(_P) OrElse String.IsNullOrWhiteSpace(_D) Then
            Events.Raise(Monitoring.EventTypes.Warning, "Impersonation", "Invalid credentials. The format must be USER=[USERNAME];PWD=[PASSWORD];DOMAIN=[DOMAIN]", EventCodes.General, Nothing)
            Return String.Empty

        End If

        Return StartImpersonation(_U, _D, _P)

    End Function
    Public Shared Function StartImpersonation(ByVal userName As String, ByVal domain As String, ByVal password As String) As String
        Dim DuplicateContext As WindowsImpersonationContext
        DuplicateContext = GetImpersonationContext(userName, domain, password)
        If DuplicateContext Is Nothing Then
            Events.Raise(Monitoring.EventTypes.Warning, "Impersonation", String.Format("Cannot create a valid session for User {0}, Domain {1}", userName, domain), EventCodes.General, Nothing)
            Return String.Empty

        End If

        'Retrieve or Create ContextId
        Dim ContextId As String
        ' A fresh GUID per session gives every call its own key, even for the same user.
        ContextId = System.Guid.NewGuid.ToString

        SyncLock ImpersonateSessions
            ImpersonateSessions.Add(ContextId, DuplicateContext)
        End SyncLock
        Return ContextId

    End Function

    Public Shared Sub EndImpersonation(ByVal ContextId As String)

        Dim Ctx As WindowsImpersonationContext = Nothing
        SyncLock ImpersonateSessions
            If ImpersonateSessions.ContainsKey(ContextId) Then
                Ctx = ImpersonateSessions(ContextId)
                ImpersonateSessions.Remove(ContextId)
            Else
                ' Leaving the Sub inside SyncLock still releases the lock.
                Exit Sub

            End If
        End SyncLock
        If Ctx IsNot Nothing Then
            ' Undo returns the thread to the identity it had before the impersonation started.
            Ctx.Undo()
            Ctx.Dispose()

        End If

    End Sub
#End Region


End Class
