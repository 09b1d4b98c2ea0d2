' Supplies message text for the management site: a shared LocalGlossary instance answers key
' lookups, and each message function tries a configured setting first, then a glossary key, then a
' generic login error with "!" appended.
Imports System
Imports DrataVia.Globalization
Imports DrataVia.ValdaRex.ValueObjects
''' <summary>
''' Glossary of strings used in the content management site.
''' </summary>
Public Class LocalGlossary
    Inherits GlossaryFactory

End Class

Public Class MngGlossary

    ''' <summary>
    ''' One instance is shared by every call and created when the class is first used.
    ''' </summary>
    Private Shared MyGlossary As New LocalGlossary()
    Public Shared Function GetText(ByVal TextKey As String) As String
        Return MyGlossary.GetText(TextKey, Nothing)
    End Function

    Public Shared Function LoginFailedMsg() As String
        Dim CustomMsg As String = DrataVia.Library.Settings.[GetSetting](Of String)("ValdaRex.CustomLoginFailMsg", [String].Empty)

        If [String].IsNullOrWhiteSpace(CustomMsg) Then
            CustomMsg = MngGlossary.GetText("loginfailed")
        End If

        If [String].IsNullOrWhiteSpace(CustomMsg) Then
            ' A blank or whitespace-only glossary result also falls through to this generic text.
            CustomMsg = [String].Format("{0}!", Glossary.GetText("errlogin", Nothing))
        End If

        Return CustomMsg
    End Function

    Public Shared Function PWDSecError() As String
        Dim CustomMsg As String = DrataVia.Library.Settings.[GetSetting](Of String)("ValdaRex.PWDSecErrorMsg", [String].Empty)

        If [String].IsNullOrWhiteSpace(CustomMsg) Then
            CustomMsg = MngGlossary.GetText("errpwdsec")
        End If

        If [String].IsNullOrWhiteSpace(CustomMsg) Then
            ' This reuses the same generic login error fallback as LoginFailedMsg.
            CustomMsg = [String].Format("{0}!", Glossary.GetText("errlogin", Nothing))
        End If

        Return CustomMsg
    End Function

End Class
