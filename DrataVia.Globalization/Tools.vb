''' <summary>
''' Reports the current UI culture's date conventions. GetDateFormat widens the short date pattern
''' to two-digit day and month and a four-digit year; the second Replace pass collapses overgrown
''' parts, e.g. "M/d/yy" becomes "MM/dd/yyyy" and "dd.MM.yyyy" stays the same. GetSQLDateFormat
''' returns 103 when the pattern starts with d, otherwise 101. GetCurrentCultureName returns the
''' culture's English or display name.
''' </summary>
Public Class Tools
    Public Shared Function GetDateFormat(Optional upcase As Boolean = False) As String
        Dim current As String = System.Globalization.CultureInfo.CurrentUICulture.DateTimeFormat.ShortDatePattern
        current = Replace(Replace(Replace(current, "d", "dd"), "M", "MM"), "yy", "yyyy")
        current = Replace(Replace(Replace(current, "dddd", "dd"), "MMMM", "MM"), "yyyyyyyy", "yyyy")
        If upcase Then
            Return current.ToUpper
        Else
            Return current
        End If
    End Function
    Public Shared Function GetSQLDateFormat() As Integer
        If System.Globalization.CultureInfo.CurrentUICulture.DateTimeFormat.ShortDatePattern.StartsWith("d") Then
            Return 103
        Else
            Return 101
        End If
    End Function
    Public Shared Function GetCurrentCultureName(Optional inEnglish As Boolean = True) As String
        If inEnglish Then
            Return System.Globalization.CultureInfo.CurrentUICulture.EnglishName
        Else
            Return System.Globalization.CultureInfo.CurrentUICulture.DisplayName
        End If
    End Function

End Class
