' Replaces %%name%% tokens in text with values from ContextManagement.ContextManager, either as
' plain text or passed through Encryption.EncQueryStr for query strings. It also keeps a key/value
' store: inside a web request it uses HttpContext.Current.Items, and otherwise it uses one
' process-wide dictionary guarded by SyncLock. A token that fails or resolves to nothing becomes
' an empty string.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports System.Web
Imports System.Web.Caching

Public Class Context

#Region "Instance Variables"

  ''' <summary>
  ''' Shared by every caller outside a web request, so values set there are visible to all of them;
  ''' the dictionary also serves as its own lock object.
  ''' </summary>
  Private Shared Property ContextsDictionary As New Dictionary(Of String, Object)

#End Region

#Region "Instance Methods"

  Public Shared Function ReplaceContextStrs(ReplaceText As String) As String

    'Only if it includes php context strings
    If ReplaceText.IndexOf("%%") = -1 Then Return ReplaceText

    ' Matches %%, optional spaces, a run without % or whitespace, then %%; for example, in "Hi
    ' %%UserName%%!" the match is "%%UserName%%".
    Dim objRegX As String = "%% *[A-Za-z0-9]*[^%\s]*[A-Za-z0-9]*%%"

    ' The whole matched token, markers included, is replaced by whatever ReplacePattern returns.
    Return System.Text.RegularExpressions.Regex.Replace(ReplaceText, objRegX, AddressOf ReplacePattern)

  End Function

  Private Shared Function ReplacePattern(objMatch As System.Text.RegularExpressions.Match) As String

    Return GetContextPropertyValue(objMatch.ToString)

  End Function

  Public Shared Function ReplaceContextQueryStrs(ReplaceText As String) As String

    'Only if it includes php context strings
    If ReplaceText.IndexOf("%%") = -1 Then Return ReplaceText

    Dim objRegX As String = "%% *[A-Za-z0-9]*[^%\s]*[A-Za-z0-9]*%%"

    Return System.Text.RegularExpressions.Regex.Replace(ReplaceText, objRegX, AddressOf EncriptPattern)

  End Function

  Private Shared Function EncriptPattern(objMatch As System.Text.RegularExpressions.Match) As String

    ' An unresolved token still goes through EncQueryStr, with an empty string as its input.
    Return Encryption.EncQueryStr(GetContextPropertyValue(objMatch.ToString))

  End Function

  Private Shared Function GetContextPropertyValue(pstrContextString As String) As String

    Try
      ' Only the markers are stripped, so spaces the pattern allows stay in the name: "%% Id%%"
      ' looks up " Id".
      pstrContextString = Replace(pstrContextString, "%%", String.Empty)

      Dim objTest As Object = ContextManagement.ContextManager.GetContextValue(pstrContextString)

      ' CStr throws for values it cannot convert; the catch turns that into a critical event and
      ' an empty result.
      If objTest IsNot Nothing Then Return CStr(objTest)

    Catch exc As Exception

      Monitoring.Events.Raise(Monitoring.EventTypes.CriticalError, "Context Replacement", exc.ToString, Monitoring.EventCodes.ContextReplacementCode, exc)

    End Try

    Return String.Empty

  End Function

  Public Shared Sub SetContextValue(ContextProperty As String, ContextValue As Object)

    ' Inside a request, values live only as long as that request's Items collection.
    If Web.HttpContext.Current IsNot Nothing Then

      If Web.HttpContext.Current.Items.Contains(ContextProperty) Then
        Web.HttpContext.Current.Items.Item(ContextProperty) = ContextValue
      Else
        Web.HttpContext.Current.Items.Add(ContextProperty, ContextValue)
      End If

    Else

      SyncLock ContextsDictionary
        If ContextsDictionary.ContainsKey(ContextProperty) Then
          ContextsDictionary(ContextProperty) = ContextValue
        Else
          ContextsDictionary.Add(ContextProperty, ContextValue)
        End If
      End SyncLock

    End If

  End Sub

  Public Shared Function GetContextValue(ContextProperty As String) As Object

    If Web.HttpContext.Current IsNot Nothing Then
      ' Items returns Nothing for an absent key, matching the Nothing from the dictionary branch.
      Return Web.HttpContext.Current.Items(ContextProperty)
    Else
      SyncLock ContextsDictionary
        If ContextsDictionary.ContainsKey(ContextProperty) Then Return ContextsDictionary(ContextProperty)
      End SyncLock
      Return Nothing
    End If

  End Function
#End Region

End Class
