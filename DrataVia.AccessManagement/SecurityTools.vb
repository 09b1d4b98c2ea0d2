Imports DrataVia.Monitoring

''' <summary>
''' Various Tools to provide general support for monitoring and security.
''' </summary>
Public Module SecurityTools
    ''' <summary>
    ''' Provides a common API for raising security events for monitoring purposes.
    ''' </summary>
    ''' <param name="category">Category for security event</param>
    ''' <param name="message">Event Message</param>
    Public Sub RaiseSecurityEvent(category As String, message As String)

        Dim user = "[Unauthenticated]"

        If AdvancedManagement.UserInfoManager.CurrentUser IsNot Nothing Then
            ' Example: a current user with Id 12 appears as "[12-" followed by the full name
            ' and "]".
            user = String.Format("[{0}-{1}]", AdvancedManagement.UserInfoManager.CurrentUser.Id, AdvancedManagement.UserInfoManager.CurrentUser.FullName)
        End If

        ' Always raised for monitoring. The audit copy below is raised only when the setting
        ' is present and True, because the default is False.
        Events.RaiseSecurity(category, user, message)

        If Library.Settings.GetSetting(Of Boolean)("Lorvavex.Monitoring.AddSecurityToAudit", False) Then
            Dim securityLog As New Text.StringBuilder()
            securityLog.AppendLine(String.Format("SECURITY EVENT: {0}", category))
            securityLog.AppendLine(String.Format("EXECUTED BY: {0}", user))
            securityLog.AppendLine(String.Format("EVENT DESCRIPTION: {0}", message))
            Events.Raise(EventTypes.Security, category, securityLog.ToString(), EventCodes.Security, Nothing)
        End If

    End Sub
End Module
