Imports System.IO
Imports System.IO.Compression
Imports System.Web

Namespace Library

    Public Class Text

#Region " Public Methods "

        Public Shared Function GetEnclosedContent(ByVal FullString As String, ByVal StartDelimiter As String, ByVal EndDelimiter As String, Optional ByVal StartIndex As Integer = 0, Optional ByVal IncludeDelimiters As Boolean = False) As String

            ' FIND START DELIMITER
            Dim StartPosition As Integer = FullString.IndexOf(StartDelimiter, StartIndex)

            ' CHECK IF START DELIMITER WAS FOUND
            If StartPosition < 0 Then Return String.Empty

            ' MAKE SURE START POSITION IS AFTER THE START DELIMITER
            StartPosition += StartDelimiter.Length

            ' FIND END DELIMITER
            If FullString.IndexOf(EndDelimiter, StartPosition) < 0 Then Return String.Empty

            ' PROCESS CONTENT
            Dim ReturnString As String = FullString.Substring(StartPosition, FullString.IndexOf(EndDelimiter, StartPosition) - StartPosition)

            ' ADD DELIMITERS?
            If IncludeDelimiters Then ReturnString = StartDelimiter & ReturnString & EndDelimiter

            ' RETURN
            Return ReturnString

        End Function

        Public Shared Function RemoveAccents(ByVal s As String) As String

            ' CHECK PARAMETER
            If String.IsNullOrEmpty(s) Then Return String.Empty

            ' REMOVE ACCENTUATION
            Dim normalizedString As String = s.Normalize(System.Text.NormalizationForm.FormD)
            Dim stringBuilder As New System.Text.StringBuilder()

            ' RUN EVERY CHAR
            For i As Integer = 0 To normalizedString.Length - 1

                ' DO GET CAH
                Dim c As Char = normalizedString(i)

                ' CHECK IF IT IS SUITABLE FOR 
                If System.Globalization.CharUnicodeInfo.GetUnicodeCategory(c) <> System.Globalization.UnicodeCategory.NonSpacingMark Then
                    stringBuilder.Append(c)
                End If

            Next

            ' RETURN ACCEPTED RESULTS
            Return stringBuilder.ToString()

        End Function

        Public Shared Function ClearString(ByVal s As String) As String

            ' REMOVE ACCENTS
            Dim ReturnVal As String = RemoveAccents(s).ToLower()

            ' REMOVE OTHER CHARS
            Dim Clean As String = String.Empty
            For i As Integer = 0 To ReturnVal.Length - 1

                ' GET ASCII CODE OF CURRENT LETTER
                Dim ascCode As Integer = Asc(ReturnVal.Substring(i, 1))

                ' CHECK LETTERS AND NUMBERS (REMOVE OTHERS LIKE COMBINED LETTERS OR SPECIAL CHARACTERS ]ANTI SPAM])
                If (ascCode >= 97 AndAlso ascCode <= 122) OrElse (ascCode >= 48 And ascCode <= 57) Then
                    Clean &= Chr(ascCode)
                End If

            Next

            ' RETURN SUCCESS
            Return Clean

        End Function

        Public Shared Function HTMLEncodeChars(ByVal s As String) As String
            Return HttpUtility.HtmlEncode(s.Replace("&", "[amp;]").Replace(">", "[amp;]gt;").Replace("<", "[amp;]lt;").Replace("""", "[amp;]quot;").Replace("À", "[amp;]Agrave;").Replace("à", "[amp;]agrave;").Replace("á", "[amp;]aacute;").Replace("Á", "[amp;]Aacute;").Replace("Ã", "[amp;]Atilde;").Replace("ã", "[amp;]atilde;").Replace("É", "[amp;]Eacute;").Replace("é", "[amp;]eacute;").Replace("ê", "[amp;]ecirc;").Replace("Ê", "[amp;]Ecirc;").Replace("Í", "[amp;]Iacute;").Replace("í", "[amp;]iacute;").Replace("Ó", "[amp;]Oacute;").Replace("ó", "[amp;]oacute;").Replace("õ", "[amp;]otilde;").Replace("Õ", "[amp;]Otilde;").Replace("Ô", "[amp;]Ocirc;").Replace("ô", "[amp;]ocirc;").Replace("Ú", "[amp;]Uacute;").Replace("ú", "[amp;]uacute;").Replace("ç", "[amp;]ccedil;").Replace("Ç", "[amp;]Ccedil;")).Replace("[amp;]", "&").Replace("&gt;", ">").Replace("&lt;", "<").Replace("&quot;", """").Replace("&amp;nbsp;", "&nbsp;").Replace("&amp;#", "&#")
        End Function

        Public Shared Function HTMLEncode(ByVal s As String) As String
            Return HttpUtility.HtmlEncode(s.Replace("&", "[amp;]").Replace(">", "[amp;]gt;").Replace("<", "[amp;]lt;").Replace("""", "[amp;]quot;").Replace("À", "[amp;]Agrave;").Replace("à", "[amp;]agrave;").Replace("á", "[amp;]aacute;").Replace("Á", "[amp;]Aacute;").Replace("Ã", "[amp;]Atilde;").Replace("ã", "[amp;]atilde;").Replace("É", "[amp;]Eacute;").Replace("é", "[amp;]eacute;").Replace("ê", "[amp;]ecirc;").Replace("Ê", "[amp;]Ecirc;").Replace("Í", "[amp;]Iacute;").Replace("í", "[amp;]iacute;").Replace("Ó", "[amp;]Oacute;").Replace("ó", "[amp;]oacute;").Replace("õ", "[amp;]otilde;").Replace("Õ", "[amp;]Otilde;").Replace("Ô", "[amp;]Ocirc;").Replace("ô", "[amp;]ocirc;").Replace("Ú", "[amp;]Uacute;").Replace("ú", "[amp;]uacute;").Replace("ç", "[amp;]ccedil;").Replace("Ç", "[amp;]Ccedil;").Replace("""", "[amp;]quot;").Replace("'", "[amp;]apos;")).Replace("[amp;]", "&")
        End Function

        Public Shared Function Tabs(ByVal Quantity As Short) As String
            Dim ReturnVal As String = String.Empty
            For ct As Short = 1 To Quantity
                ReturnVal &= ChrW(9)
            Next
            Return ReturnVal
        End Function

        Public Shared Function Spaces(ByVal Quantity As Short) As String
            Dim ReturnVal As String = String.Empty
            For ct As Short = 1 To Quantity
                ReturnVal &= " "
            Next
            Return ReturnVal
        End Function

        Public Shared Function Compress(ByVal Message As String) As String

            ' GET ARRAY BYTE
            Dim ByteMessage As Byte() = Convert.FromBase64String(Message)

            ' CREATE NEW MEMORY STREAM 
            Dim MemoryStream As New MemoryStream()

            ' CREATE NEW COMPRESSED MEMORY STREAM
            Dim GZipStream As New GZipStream(MemoryStream, CompressionMode.Compress, True)

            ' WRITE CONTENT
            GZipStream.Write(ByteMessage, 0, ByteMessage.Length)

            ' CLOSE STREAM
            GZipStream.Close()

            ' RETURN COMPRESSED CONTENT IN BASE64
            Return Convert.ToBase64String(MemoryStream.ToArray())

        End Function

        Public Shared Function Decompress(ByVal Message As String) As String

            ' GET ARRAY BYTE
            Dim ByteMessage As Byte() = Convert.FromBase64String(Message)

            ' CREATE NEW STREAM
            Dim MemoryStream As New MemoryStream()

            ' WRITE COMPRESSED INFO IN NEW MEMORY STREAM
            MemoryStream.Write(ByteMessage, 0, ByteMessage.Length)
            MemoryStream.Position = 0

            ' DECLARE GZIP 'EXTRACTOR'
            Dim GZipStream As New GZipStream(MemoryStream, CompressionMode.Decompress, True)

            ' CREATE NEW MEMORY STREAM
            Dim MemStreamOutPut As New MemoryStream

            ' GET READ FILE BUFFER
            Dim Buffer(63) As Byte

            ' DEFINE ACTUAL BUFFER SIZE
            Dim BufferSize As Integer = -1

            ' fazer enquanto o tamanho da informaçao lida é maior que 0
            BufferSize = GZipStream.Read(Buffer, 0, Buffer.Length)

            ' EXTRACT CONTENT
            Do While (BufferSize > 0)

                ' WRITE BUFFER CONTENT ON NEW STREAM
                MemStreamOutPut.Write(Buffer, 0, BufferSize)

                ' READ MORE DATA
                BufferSize = GZipStream.Read(Buffer, 0, Buffer.Length)

            Loop

            ' fecha leitor 
            GZipStream.Close()

            ' return all information on stream text (but base64)
            Return Convert.ToBase64String(MemStreamOutPut.ToArray)

        End Function

#End Region

    End Class

End Namespace
