' Starts and ends Windows impersonation for code that must work under a configured account.
' StartImpersonation parses a credentials string, plain or encrypted, into user, password and
' domain, logs on through the Win32 API, and keeps the resulting context in a shared dictionary
' under a new GUID string that it returns. EndImpersonation looks that id up, removes it and
' undoes the impersonation. An empty return means no impersonation began, and callers then skip
' EndImpersonation; every non-empty id has to reach EndImpersonation, or the context stays stored
' and the thread keeps the impersonated identity.
Imports System.Runtime.InteropServices
Imports System.Security.Principal

Namespace Library

    Public Class Impersonation


#Region " Windows Interop "
        Declare Function LogonUserA Lib "advapi32.dll" (ByVal lpszUsername As String, ByVal lpszDomain As String, ByVal lpszPassword As String, ByVal dwLogonType As Integer, ByVal dwLogonProvider As Integer, ByRef phToken As IntPtr) As Integer
        Declare Auto Function DuplicateToken Lib "advapi32.dll" (ByVal ExistingTokenHandle As IntPtr, ByVal ImpersonationLevel As Integer, ByRef DuplicateTokenHandle As IntPtr) As Integer
        Declare Auto Function RevertToSelf Lib "advapi32.dll" () As Long
        Declare Auto Function CloseHandle Lib "kernel32.dll" (ByVal handle As IntPtr) As Long
#End Region

#Region " Members "

        ''' <summary>
        ''' Keyed by the id StartImpersonation returns; an entry lives until EndImpersonation
        ''' removes it.
        ''' </summary>
        Private Shared ImpersonateSessions As New Dictionary(Of String, WindowsImpersonationContext)

#End Region

#Region " Private Methods "

        Private Shared Function GetImpersonationContext(ByVal userName As String, ByVal domain As String, ByVal password As String) As WindowsImpersonationContext
            Const LOGON32_PROVIDER_DEFAULT As Integer = 0
            Const LOGON32_LOGON_INTERACTIVE As Integer = 2
            Const SecurityImpersonation As Integer = 2

            Try

                Dim wic As WindowsImpersonationContext = Nothing
                Dim token As New IntPtr
                Dim tokenDuplicate As New IntPtr

                ' Reverting first drops any impersonation already on the thread so the logon
                ' starts from the process identity; if any of the three calls fails, wic stays
                ' Nothing and the caller treats that as failure.
                If RevertToSelf() Then
                    If LogonUserA(userName, domain, password, LOGON32_LOGON_INTERACTIVE, LOGON32_PROVIDER_DEFAULT, token) Then
                        If DuplicateToken(token, SecurityImpersonation, tokenDuplicate) Then
                            ' From here the thread runs as the logged-on user until Undo is called
                            ' on this context.
                            wic = (New WindowsIdentity(tokenDuplicate)).Impersonate()
                            If wic Is Nothing Then
                                Return Nothing
                            End If
                        End If
                    End If
                End If
                ' CLOSE LOGIN HANDLE (TOKEN)
                If Not tokenDuplicate.Equals(IntPtr.Zero) Then
                    ' Handles are closed whether or not the logon succeeded; a zero handle means
                    ' that step never produced one.
                    CloseHandle(tokenDuplicate)
                End If
                If Not token.Equals(IntPtr.Zero) Then
                    CloseHandle(token)
                End If
                Return wic

            Catch ex As Exception
                ' Any exception is reported as Nothing, the same as a failed logon.
                Return Nothing

            End Try

        End Function

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' Text without "user" anywhere, in any case, is taken as encrypted and tried against three
        ''' decryptions in turn, keeping the first whose output contains "user".
        ''' </summary>
        Public Shared Function StartImpersonation(ByVal Credentials As String) As String

            ' CHECK PARAMETERS
            If String.IsNullOrWhiteSpace(Credentials) Then Return String.Empty

            ' PARSE CREDENTIALS
            If Credentials.ToLower().IndexOf("user") = -1 Then

                ' NEED TO DECRYPT CREDENTIALS
                Dim CredentialsTransform As String = Encryption.Decrypt(Credentials)

                ' ANY PLAIN LETTER AFTER DECRYPTION?
                If CredentialsTransform.ToLower().IndexOf("user") = -1 Then

                    ' TRY OLD STRING ENCRYPTION
                    CredentialsTransform = Encryption.DecString(Credentials)

                    ' ANY PLAIN LETTER AFTER DECRYPTION?
                    If CredentialsTransform.ToLower().IndexOf("user") = -1 Then

                        ' TRY OLD QUERY STRING ENCRYPTION
                        CredentialsTransform = Encryption.DecQueryStr(Credentials)

                    End If

                End If

                ' ANY PLAIN LETTER AFTER DECRYPTION?
                If CredentialsTransform.ToLower().IndexOf("user") = -1 Then
                    ' RAISE CRITICAL ERROR
                    Monitoring.Events.Raise(Monitoring.EventTypes.CriticalError, "Impersonation", "Invalid credentials. The format must be USER=[USERNAME];PWD=[PASSWORD];DOMAIN=[DOMAIN]", Monitoring.EventCodes.Framework)
                    ' No decryption gave readable credentials; the event is logged and an empty id
                    ' returned, so the caller runs without impersonation.
                    Return String.Empty
                End If

                ' CREDENTIALS SUCCESSFULL DECRYPTED
                Credentials = CredentialsTransform

            End If

            ' GET CREDENTIALS SUBARRAYS
            If Credentials.IndexOf(";") = -1 OrElse UBound(Credentials.Split(";")) <> 2 Then
                ' RAISE CRITICAL ERROR
                Monitoring.Events.Raise(Monitoring.EventTypes.CriticalError, "Impersonation", "Invalid credentials. The format must be USER=[USERNAME];PWD=[PASSWORD];DOMAIN=[DOMAIN]", Monitoring.EventCodes.Framework)
                ' Exactly three parts are required: "USER=a;PWD=b;DOMAIN=c" splits into three
                ' (UBound 2), while a trailing semicolon makes four and is refused.
                Return String.Empty
            End If

            ' START TO SEARCH FOR VALUES
            Dim Params() As String = Credentials.Split(";")

            ' PARAMETERS
            Dim UserName As String = String.Empty
            Dim Domain As String = String.Empty
            Dim Password As String = String.Empty

            ' GET PARAMETERS VALUE
            For i As Int16 = 0 To 2

                ' USER
                If Params(i).ToLower.StartsWith("user=") Then
                    ' The value is everything after the first "=", so "PWD=a=b" gives the password
                    ' "a=b"; keys match in any case and in any order.
                    UserName = Params(i).Substring(Params(i).IndexOf("=") + 1)
                    Continue For
                End If

                ' PASSWORD
                If Params(i).ToLower.StartsWith("pwd=") Then
                    Password = Params(i).Substring(Params(i).IndexOf("=") + 1)
                    Continue For
                End If

                ' DOMAIN
                If Params(i).ToLower.StartsWith("domain=") Then
                    Domain = Params(i).Substring(Params(i).IndexOf("=") + 1)
                    Continue For
                End If

            Next

            ' CHECKPARAMETERS AGAIN
            If String.IsNullOrWhiteSpace(UserName) OrElse String.IsNullOrWhiteSpace(Password) OrElse String.IsNullOrWhiteSpace(Domain) Then
                ' RAISE CRITICAL ERROR
                Monitoring.Events.Raise(Monitoring.EventTypes.CriticalError, "Impersonation", "Invalid credentials. The format must be USER=[USERNAME];PWD=[PASSWORD];DOMAIN=[DOMAIN]", Monitoring.EventCodes.Framework)
                ' A missing or blank part stops here, e.g. "USER=x;USER=y;DOMAIN=z" leaves the
                ' password empty.
                Return String.Empty
            End If

            ' PARAMETERS CHECKED. CALL OTHER IMPERSONATE POST
            Return StartImpersonation(UserName, Domain, Password)

        End Function

        Public Shared Function StartImpersonation(ByVal userName As String, ByVal domain As String, ByVal password As String) As String

            ' GET IMPERSONATION CONTEXT
            Dim ImpCtx As WindowsImpersonationContext = GetImpersonationContext(userName, domain, password)

            ' CHECKS WHETHER IMPERSONATION CONTEXT WAS SUCCESSFULLY RETRIEVED
            If ImpCtx Is Nothing Then
                ' RAISE CRITICAL ERROR
                Monitoring.Events.Raise(Monitoring.EventTypes.CriticalError, "Impersonation", String.Format("Cannot create a valid session for User {0}, Password {1}, Domain {2}", userName, "********", domain), Monitoring.EventCodes.Framework)
                ' The password is masked in the logged message.
                Return String.Empty
            End If

            ' CREATE A NEW UNIQUE ID
            Dim ContextId As String = Guid.NewGuid.ToString()

            ' SESSION ACTIVE
            ImpersonateSessions.Add(ContextId, ImpCtx)

            ' RETURN CONTEXT ID
            Return ContextId

        End Function

        Public Shared Sub EndImpersonation(ByVal ContextId As String)

            ' CHECK PARAMETERS
            If Not ImpersonateSessions.ContainsKey(ContextId) Then Exit Sub

            ' FIND ACTIVE SESSION
            Dim ImpCtx As WindowsImpersonationContext = ImpersonateSessions(ContextId)
            ' Removed before Undo, so a second call with the same id, like an unknown or empty id,
            ' returns at the ContainsKey check.
            ImpersonateSessions.Remove(ContextId)
            If ImpCtx Is Nothing Then Exit Sub

            ' UNDO IMPERSONATE
            ImpCtx.Undo()
            ' Disposed after Undo, once the thread is back to its earlier identity.
            ImpCtx.Dispose()

        End Sub


#End Region

    End Class

End Namespace
