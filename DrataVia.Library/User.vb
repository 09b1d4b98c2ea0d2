''' <summary>
''' Adapts login names to configuration: an optional domain strip for Windows logons and a #-wrapped
''' form for numeric logins.
''' </summary>
Public Module User
    Public Function IsNumericLogin() As Boolean
        Return Settings.GetSetting(Of Boolean)("WFFramework.EnableNumericLogin", False)
    End Function

    Public Function GetWinLogonString(userName As String) As String
        Trace.Write("GetWinLogon : " & userName)

        ' The default is True, so the full DOMAIN\name is kept. Only when WFTools.UseUserDomain is
        ' false is the text after the last backslash returned.
        If Settings.GetSetting(Of Boolean)("WFTools.UseUserDomain", CBool("True")) Then
            Return userName
        Else
            If userName.Contains("\") Then
                Trace.Write("GetWinLogon - Return: " & userName.Substring(userName.LastIndexOf("\") + 1))
                Return userName.Substring(userName.LastIndexOf("\") + 1)
            Else
                Return userName
            End If
        End If

    End Function

    Public Function ParseNumericLogin(userLogin As String) As String
        If Not IsNumericLogin() Then Return userLogin
        If Not IsNumeric(userLogin) Then Return userLogin
        ' "123" becomes "#123#", which ReplaceNumericLogin turns back into "123"; non-numeric
        ' logins pass unchanged.
        Return String.Format("#{0}#", userLogin)
    End Function

    Public Function ReplaceNumericLogin(userLogin As String) As String
        If Not IsNumericLogin() Then Return userLogin

        If userLogin.StartsWith("#") AndAlso userLogin.EndsWith("#") Then
            Return userLogin.Substring(1, userLogin.Length - 2)
        Else
            Return userLogin
        End If

    End Function

End Module
