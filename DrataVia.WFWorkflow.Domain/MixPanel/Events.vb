' Builds MixPanel tracking script text through AccessManagement.MixPanel.Events and returns an
' empty string instead of letting any exception escape.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.Library

Namespace MixPanel
    Public Class Events
        Public Shared Function GetScript() As String
            Try
                Dim script = AccessManagement.MixPanel.Events.GetScript()
                ' A Nothing result becomes an empty string, so callers never receive Nothing.
                If script IsNot Nothing Then Return script.ToString()
                Return String.Empty
            Catch ex As Exception
                Return String.Empty
            End Try
        End Function

        Public Shared Function CreateItem(Optional ByVal proccess As Objects.Processo = Nothing) As String
            Try
                If proccess Is Nothing Then Return AccessManagement.MixPanel.Events.Track("Item Created")
                If proccess IsNot Nothing Then
                    Dim result As String = AccessManagement.MixPanel.Events.Track("Item Created", True)
                    Dim parameters As New System.Text.StringBuilder
                    ' The process Id goes out through Encryption.EncNumber rather than as the raw
                    ' number.
                    parameters.Append(", proccessId: '" & Encryption.EncNumber(proccess.Id) & "'")
                    ' JavaScript string encoding keeps a quote in the name from ending the
                    ' single-quoted literal.
                    parameters.Append(", processName: '" & Global.System.Web.HttpUtility.JavaScriptStringEncode(proccess.Nome) & "'")
                    ' Each %%more%% marker in the tracked script is replaced by these extra
                    ' properties.
                    Return result.Replace("%%more%%", parameters.ToString())
                End If
            Catch ex As Exception

            End Try
            ' Reached only after an exception, since both branches above return.
            Return String.Empty
        End Function
    End Class
End Namespace
