Imports System.Globalization
Imports System.Text

Namespace Structs
    ''' <summary>
    ''' Helpers for the names of fields and data sources.
    ''' </summary>
    Public Module Fields

        ''' <summary>
        ''' A name safe to use as an identifier (data sources, fields): accents dropped, letters,
        ''' digits and "_" kept, any other character turned into "_". For example, "Cód. Cliente"
        ''' gives "Cod__Cliente".
        ''' </summary>
        <Runtime.CompilerServices.Extension()>
        Public Function SanitizeName(name As String) As String
            If String.IsNullOrWhiteSpace(name) Then Return String.Empty
            Dim result As New StringBuilder
            For Each c As Char In name.Trim.Normalize(NormalizationForm.FormD)
                If CharUnicodeInfo.GetUnicodeCategory(c) = UnicodeCategory.NonSpacingMark Then Continue For
                If (c >= "a"c AndAlso c <= "z"c) OrElse (c >= "A"c AndAlso c <= "Z"c) OrElse (c >= "0"c AndAlso c <= "9"c) OrElse c = "_"c Then
                    result.Append(c)
                Else
                    result.Append("_"c)
                End If
            Next
            Return result.ToString
        End Function

    End Module
End Namespace
