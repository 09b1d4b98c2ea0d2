' Downloads a URL and returns the body as text, or Nothing when the URL is empty or the request
' fails. GetWebPage calls GetWebDocument, which checks the URL and swallows web and URI errors.
' GetDoc makes the request and copies the body into a MemoryStream before the response is
' disposed. AsString then rewinds that copy and reads it back as a string.
Imports System.Net
Imports System.IO
Imports System.Text

Public NotInheritable Class HTTPRequest

    Private Sub New()
    End Sub


    Private Shared Function GetDoc(url As String, webTimeout As Integer) As Stream
        Dim arq As Stream = Nothing

        Dim req As System.Net.WebRequest = WebRequest.Create(url)
        ' Zero keeps the WebRequest default timeout; any other value is taken as milliseconds.
        If webTimeout <> 0 Then
            req.Timeout = webTimeout
        End If

        Using resp As WebResponse = req.GetResponse()
            arq = AsMemoryStream(resp.GetResponseStream())
        End Using

        Return arq
    End Function

    Private Shared Function GetWebDocument(url As String, webTimeOut As Integer) As Stream
        Dim arq As Stream = Nothing
        If Not [String].IsNullOrEmpty(url) Then
            Try
                arq = GetDoc(url, webTimeOut)
            Catch ex As WebException
            Catch ex As ArgumentException
                ' More that one Host ( Server ) specified to get page. Ex: registro.br
            Catch ex As UriFormatException
            End Try
        End If

        Return arq
    End Function

    Public Shared Function GetWebPage(url As String, webTimeOut As Integer) As String
        Return AsString(GetWebDocument(url, webTimeOut))
    End Function


    Private Shared Function AsMemoryStream(arq As Stream) As MemoryStream
        If arq IsNot Nothing Then
            Dim doc As New MemoryStream()
            Dim c As Integer = arq.ReadByte()
            While c <> -1
                doc.WriteByte(CByte(c))
                c = arq.ReadByte()
            End While
            Return doc
        End If
        Return Nothing
    End Function

    Private Shared Function AsString(arq As Stream) As String
        If arq IsNot Nothing Then
            Dim msg As New StringBuilder()
            ' AsMemoryStream leaves the position at the end, so the copy must be rewound. Each
            ' byte becomes the character with the same code, from 0 to 255.
            arq.Seek(0, SeekOrigin.Begin)
            Dim c As Integer = arq.ReadByte()
            While c <> -1
                msg.Append(ChrW(c))
                c = arq.ReadByte()
            End While
            Return msg.ToString()
        End If
        Return Nothing
    End Function

End Class
