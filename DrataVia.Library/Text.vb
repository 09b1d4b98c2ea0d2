Imports System.Text
Imports System.Globalization

Public Class Text

    ''' <summary>
    ''' Obtém uma string inserida entre delimitadores.
    ''' </summary>
    ''' <param name="FullString">String contida e delimitada.</param>
    ''' <param name="StartDelimiter">Delimitador de abertura da string desejada.</param>
    ''' <param name="EndDelimiter">Delimitador de fechamento da string desejada.</param>
    ''' <param name="StartIndex">Indice de inicio para a procura dos delimitadores. Padrão: 0 (primeiro caractere).</param>
    ''' <param name="IncludeDelimiters">Indica se deve incluir os delimitadores no resultado. Padrão: false.</param>
    ''' <returns>String contida.</returns>
    Public Shared Function GetEnclosedContent(FullString As String, StartDelimiter As String, EndDelimiter As String,
                                              Optional ByVal StartIndex As Integer = 0,
                                              Optional ByVal IncludeDelimiters As Boolean = False) As String
        Dim StartPos As Integer
        Dim EndPos As Integer
        Dim result As String

        ' "a[b]c" with "[" and "]" gives "b". The end is searched from after the start delimiter,
        ' so equal delimiters work: "x|y|z" with "|" gives "y". Empty string when either delimiter
        ' is missing.
        StartPos = FullString.IndexOf(StartDelimiter, StartIndex)
        If StartPos < 0 Then Return String.Empty

        StartPos = StartPos + StartDelimiter.Length
        If FullString.IndexOf(EndDelimiter, StartPos) < 0 Then Return String.Empty

        EndPos = FullString.IndexOf(EndDelimiter, StartPos) - StartPos
        result = FullString.Substring(StartPos, EndPos)

        If IncludeDelimiters Then result = StartDelimiter & result & EndDelimiter

        Return result
    End Function

    ''' <summary>
    ''' Remove todos os acentos de um string de entrada.
    ''' </summary>
    ''' <param name="s">String com ou sem acentuação.</param>
    ''' <returns>String sem acentos.</returns>
    Public Shared Function RemoveAccents(s As String) As String
        ' Null and empty both return empty, which ClearString and ClearName rely on.
        If String.IsNullOrEmpty(s) Then Return String.Empty

        ' Form D splits "é" into "e" plus a combining accent, and dropping the non-spacing marks
        ' leaves the base letters. Characters with no decomposition, such as "ø", pass through
        ' unchanged.
        Dim normalized As String = s.Normalize(NormalizationForm.FormD)
        Dim result As New System.Text.StringBuilder
        Dim c As Char

        For x As Integer = 0 To normalized.Length - 1
            c = normalized(x)
            If CharUnicodeInfo.GetUnicodeCategory(c) <> UnicodeCategory.NonSpacingMark Then
                result.Append(c)
            End If
        Next

        Return result.ToString()
    End Function

    ''' <summary>
    ''' Remove espaços, deixa o texto em Lower Case e remove caracteres especiais.
    ''' </summary>
    ''' <param name="s">String a ser filtrada.</param>
    ''' <returns>String filtrada.</returns>
    Public Shared Function ClearString(s As String) As String
        Dim str As String = RemoveAccents(s).ToLower
        Dim ret As String = String.Empty
        Dim ascval As Integer

        ' Only a-z and 0-9 survive, so "São Paulo-2" becomes "saopaulo2".
        For i As Integer = 0 To str.Length - 1
            ascval = Asc(str.Substring(i, 1))
            If (ascval >= 97 AndAlso ascval <= 122) OrElse _
                (ascval >= 48 And ascval <= 57) Then

                ret += Chr(ascval)
            End If
        Next

        Return ret
    End Function

    ''' <summary>
    ''' Remove quaisquer caracteres dptados por nomes de compomnentes, páginas, etc., como
    ''' acentos, espaços e pontos, e hífens.
    ''' </summary>
    ''' <param name="baseText">Texto a ser filtrado.</param>
    ''' <returns>Texto filtrado.</returns>
    Public Shared Function ClearName(baseText As String) As String
        baseText = RemoveAccents(baseText)
        ' Letters, digits, underscore and dot are kept; spaces, hyphens and other symbols are
        ' removed. "Ação Nova-1.aspx" becomes "AcaoNova1.aspx".
        Return System.Text.RegularExpressions.Regex.Replace(baseText, "[^a-zA-Z0-9_.]+", String.Empty, System.Text.RegularExpressions.RegexOptions.Compiled)
    End Function

    ''' <summary>
    ''' Encores an input string to HTML compatible chars.
    ''' </summary>
    ''' <param name="s">String not encoded.</param>
    ''' <returns>String encoded in HTML compatible chars. Prevents XSS.</returns>
    Public Shared Function HTMLEncodeChars(s As String) As String
        Return System.Web.HttpUtility.HtmlEncode(s.Replace("&", "[amp;]") _
                    .Replace(">", "[amp;]gt;") _
                    .Replace("<", "[amp;]lt;") _
                    .Replace("""", "[amp;]quot;") _
                    .Replace("À", "[amp;]Agrave;") _
                    .Replace("à", "[amp;]agrave;") _
                    .Replace("á", "[amp;]aacute;") _
                    .Replace("Á", "[amp;]Aacute;") _
                    .Replace("Ã", "[amp;]Atilde;") _
                    .Replace("ã", "[amp;]atilde;") _
                    .Replace("É", "[amp;]Eacute;") _
                    .Replace("é", "[amp;]eacute;") _
                    .Replace("ê", "[amp;]ecirc;") _
                    .Replace("Ê", "[amp;]Ecirc;") _
                    .Replace("Í", "[amp;]Iacute;") _
                    .Replace("í", "[amp;]iacute;") _
                    .Replace("Ó", "[amp;]Oacute;") _
                    .Replace("ó", "[amp;]oacute;") _
                    .Replace("õ", "[amp;]otilde;") _
                    .Replace("Õ", "[amp;]Otilde;") _
                    .Replace("Ô", "[amp;]Ocirc;") _
                    .Replace("ô", "[amp;]ocirc;") _
                    .Replace("Ú", "[amp;]Uacute;") _
                    .Replace("ú", "[amp;]uacute;") _
                    .Replace("ç", "[amp;]ccedil;") _
                    .Replace("Ç", "[amp;]Ccedil;") _
                    ).Replace("[amp;]", "&").Replace("&gt;", ">").Replace("&lt;", "<").Replace("&quot;", """").Replace("&amp;nbsp;", "&nbsp;").Replace("&amp;#", "&#")
    End Function

    ''' <summary>
    ''' Encores an input string to HTML compatible chars with accents.
    ''' </summary>
    ''' <param name="s">String not encoded.</param>
    ''' <returns>String encoded in HTML compatible chars with accents. Prevents XSS.(&lt, &gt, ")</returns>
    Public Shared Function HTMLEncode(s As String) As String
        ' Each listed character is first swapped for "[amp;]name;", text that HtmlEncode leaves
        ' alone. "[amp;]" becomes "&" only after encoding, so the entity is not escaped a second
        ' time. This gives named entities where HtmlEncode would emit numeric ones: "é" becomes
        ' "[amp;]eacute;" and then "&eacute;".
        Return System.Web.HttpUtility.HtmlEncode(s.Replace("&", "[amp;]") _
                    .Replace(">", "[amp;]gt;") _
                    .Replace("<", "[amp;]lt;") _
                    .Replace("""", "[amp;]quot;") _
                    .Replace("À", "[amp;]Agrave;") _
                    .Replace("à", "[amp;]agrave;") _
                    .Replace("á", "[amp;]aacute;") _
                    .Replace("Á", "[amp;]Aacute;") _
                    .Replace("Ã", "[amp;]Atilde;") _
                    .Replace("ã", "[amp;]atilde;") _
                    .Replace("É", "[amp;]Eacute;") _
                    .Replace("é", "[amp;]eacute;") _
                    .Replace("ê", "[amp;]ecirc;") _
                    .Replace("Ê", "[amp;]Ecirc;") _
                    .Replace("Í", "[amp;]Iacute;") _
                    .Replace("í", "[amp;]iacute;") _
                    .Replace("Ó", "[amp;]Oacute;") _
                    .Replace("ó", "[amp;]oacute;") _
                    .Replace("õ", "[amp;]otilde;") _
                    .Replace("Õ", "[amp;]Otilde;") _
                    .Replace("Ô", "[amp;]Ocirc;") _
                    .Replace("ô", "[amp;]ocirc;") _
                    .Replace("Ú", "[amp;]Uacute;") _
                    .Replace("ú", "[amp;]uacute;") _
                    .Replace("ç", "[amp;]ccedil;") _
                    .Replace("Ç", "[amp;]Ccedil;") _
                    .Replace("""", "[amp;]quot;") _
                    .Replace("'", "[amp;]apos;")).Replace("[amp;]", "&")
    End Function

    ''' <summary>
    ''' Obtains a number of tabs (Upto 10).
    ''' </summary>
    ''' <param name="Quantity">Input value: A number between 1 and 10.</param>
    ''' <returns>String with the number of Tabs. Returns String.Empty in invalid input values.</returns>
    Public Shared Function Tabs(Quantity As Short) As String
        Dim ret As String = String.Empty

        For i As Short = 1 To Quantity
            ret += vbTab
        Next

        Return ret
    End Function

    ''' <summary>
    ''' Obtains a number of Spaces (Upto 10).
    ''' </summary>
    ''' <param name="Quantity">Input value: A number between 1 and 10.</param>
    ''' <returns>String with the number of spaces. Returns String.Empty in invalid input values.</returns>
    Public Shared Function Spaces(Quantity As Short) As String
        Dim ret As String = String.Empty

        For i As Short = 1 To Quantity
            ret += " "
        Next

        Return ret
    End Function

    ''' <summary>
    ''' Compress a string.
    ''' </summary>
    ''' <param name="Message">String to be compressed.</param>
    ''' <returns>String compressed.</returns>
    Public Shared Function Compress(ByVal [Message] As String) As String
        ' The input must be Base64 text, and the output is Base64 of the gzip bytes. Plain text
        ' makes FromBase64String throw a FormatException.
        Dim Buffer As Byte() = Convert.FromBase64String([Message])
        Dim Stream As New System.IO.MemoryStream

        ' leaveOpen is True so Stream is still readable after Close. Close must come before
        ' ToArray, because it writes the end of the gzip data.
        Dim CompressedStream As New System.IO.Compression.GZipStream(Stream, System.IO.Compression.CompressionMode.Compress, True)
        CompressedStream.Write(Buffer, 0, Buffer.Length)
        CompressedStream.Close()

        Return Convert.ToBase64String(Stream.ToArray)
    End Function

    ''' <summary>
    ''' Decompress a string.
    ''' </summary>
    ''' <param name="Message">String to be decompressed.</param>
    ''' <returns>String decompressed.</returns>
    Public Shared Function Decompress(ByVal [Message] As String) As String
        ' Inverse of Compress: Base64 gzip in, Base64 of the original bytes out.
        Dim Buffer As Byte() = Convert.FromBase64String([Message])
        Dim Stream As New System.IO.MemoryStream
        Stream.Write(Buffer, 0, Buffer.Length)
        Stream.Position = 0

        Dim DecompressedStream As New System.IO.Compression.GZipStream(Stream, System.IO.Compression.CompressionMode.Decompress, True)
        Dim DcBuffer As New System.IO.MemoryStream
        Dim CurByte(63) As Byte    'buffer, copy 64 bytes at a time
        Dim BytesRead As Integer = -1

        'decompress one block at a time via the GZip stream
        BytesRead = DecompressedStream.Read(CurByte, 0, CurByte.Length)

        ' Read returns 0 at the end of the gzip data. A short read still carries data, so only its
        ' BytesRead bytes are copied.
        Do Until BytesRead <= 0
            DcBuffer.Write(CurByte, 0, BytesRead)
            BytesRead = DecompressedStream.Read(CurByte, 0, CurByte.Length)
        Loop
        DecompressedStream.Close()

        Return Convert.ToBase64String(DcBuffer.ToArray)
    End Function

    ''' <summary>
    ''' Inside Text, this empty class hides the imported System.Text.StringBuilder, so code here
    ''' must name the framework type in full, as RemoveAccents does.
    ''' </summary>
    Friend Class StringBuilder
    End Class

End Class
