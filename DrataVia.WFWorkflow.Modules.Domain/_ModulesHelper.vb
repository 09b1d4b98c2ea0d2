Imports System.Security.Cryptography
Imports System.Xml.Linq
Imports System.Text.RegularExpressions

Friend Module _ModulesHelper

#Region "Universal Methods"

    ''' <summary>
    ''' Computes the SHA256 of the provided text,
    ''' apending at the end the number of caracters.
    ''' </summary>
    ''' <param name="text">Text to be hashed</param>
    ''' <returns>Hexadecimal rpresentation of hashed data, with
    ''' the number of providec caracters at the end of it.
    ''' </returns>
    Friend Function ComputeHash(ByVal text As String) As String
        ' Null or whitespace input is returned as is, not hashed.
        If String.IsNullOrWhiteSpace(text) Then
            Return text
        End If

        Using hasher As SHA256 = SHA256.Create()
            Dim textBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(text)

            Dim hashBytes As Byte() = hasher.ComputeHash(textBytes)


            Dim builder As New System.Text.StringBuilder()
            For Each b As Byte In hashBytes
                builder.AppendFormat("{0:x2}", b)
            Next

            ' The result is 64 lowercase hex characters followed by the UTF-16 character
            ' count, not the UTF-8 byte count. For example, "abc" gives the hash followed by
            ' "3".
            Return builder.ToString() & text.Length.ToString()
        End Using
    End Function

#End Region

#Region "HttpClient Helpers"
    ' Helper methods for error attachment: generate alias, prefix and format
    Friend Function GenerateErrorAttachmentAlias(ByVal mainAlias As String) As String
        ' Prefix only; the alias is not cleaned here, so pass the result through the root
        ' cleanup before using it as an element name.
        Return "error_" & mainAlias
    End Function

    ''' <summary>
    ''' Clean up error alias to be valid in xml data. Allowed caracters: [a-zA-Z0-9_]
    ''' </summary>
    ''' <param name="errorAlias"></param>
    ''' <returns>Error root xml node</returns>
    Private Function GenerateErrorAttachmentRoot(ByVal errorAlias As String) As String
        ' Case-insensitive, and each run of other characters, underscores included, becomes
        ' one "_". For example, "error_my--alias" becomes "error_my_alias".
        Return Regex.Replace(errorAlias, "(?is)[^a-z0-9]+", "_")
    End Function

    ''' <summary>
    ''' The code field is numeric ("N") and the response is text ("A"). Both paths are relative
    ''' to the cleaned root used by the content.
    ''' </summary>
    Friend Function GenerateErrorAttachmentFormat(ByVal errorAlias As String) As String
        Dim errorRoot = GenerateErrorAttachmentRoot(errorAlias)

        Return New XElement(errorRoot,
                            New XElement("code", New XAttribute("type", "N"), New XAttribute("pkey", "0"),
                                            New XAttribute("sourcepath", $"{errorRoot}/code")),
                            New XElement("response", New XAttribute("type", "A"), New XAttribute("pkey", "0"),
                                            New XAttribute("sourcepath", $"{errorRoot}/response"))).ToString()
    End Function

    ''' <summary>
    ''' Uses the same cleaned root and element names as the format, so the sourcepaths resolve
    ''' against this content.
    ''' </summary>
    Friend Function GenerateErrorAttachmentContent(errorAlias As String, errorCode As Integer,
                                                   response As String) As String
        Return New XElement(GenerateErrorAttachmentRoot(errorAlias), New XElement("code", errorCode),
                            New XElement("response", response)).ToString()
    End Function
#End Region

End Module
