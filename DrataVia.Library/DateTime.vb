''' <summary>
''' Inside this namespace the name DateTime refers to this class, while the Date keyword still
''' means System.DateTime.
''' </summary>
Public Class DateTime
    Enum TimeCompareResult As Byte
        InvalidTime1
        InvalidTime2
        Time1Greater
        Time2Greater
        TimesMatch
    End Enum

    Public Shared Function ToShortDate(ByVal DateValue As Date) As String
        ' An empty or missing template falls back to the current culture's short date pattern.
        Dim dateFormat = DrataVia.Library.Settings.GetSetting(Of String)("WFFramework.ShortDateTemplate", String.Empty)
        If String.IsNullOrWhiteSpace(dateFormat) Then
            Return DateValue.ToShortDateString()
        Else
            Return DateValue.ToString(dateFormat)
        End If
    End Function


    ''' <summary>
    ''' Splits the string into day, month and year. The first letter of dateFormat decides the
    ''' order: "d" means day first, and anything else means month first. Empty or invalid input
    ''' returns today's date instead of failing.
    ''' </summary>
    Public Shared Function cDateReg(ByVal dateString As String, ByVal dateFormat As String) As Date
        Dim d As String, m As String, a As String
        Dim DateOut As Date

        If String.IsNullOrWhiteSpace(dateString) Then Return Date.Now.Date
        If Not isDateReg(dateString, dateFormat) Then Return Date.Now.Date

        dateString = dateString.Replace("-", "/").Replace(".", "/")

        If dateFormat.Substring(0, 1).ToLower = "d" Then
            d = Left(dateString, dateString.IndexOf("/"))
            ' The middle piece is the text between the first and last "/". With slashes at
            ' positions 1 and 4, Substring(2, 2) takes the two characters between them.
            m = dateString.Substring(dateString.IndexOf("/") + 1, dateString.LastIndexOf("/") - dateString.IndexOf("/") - 1)
            a = dateString.Substring(dateString.LastIndexOf("/") + 1)
        Else
            m = Left(dateString, dateString.IndexOf("/"))
            d = dateString.Substring(dateString.IndexOf("/") + 1, dateString.LastIndexOf("/") - dateString.IndexOf("/") - 1)
            a = dateString.Substring(dateString.LastIndexOf("/") + 1)
        End If
        Try
            ' This is a probe. Converting a string to Date uses the current culture, and
            ' "31/12" only converts when the culture puts the day first. If that or the next
            ' conversion throws, the catch rebuilds the string month first.
            DateOut = "31/12/2002"
            DateOut = d & "/" & m & "/" & a
        Catch
            DateOut = m & "/" & d & "/" & a
        End Try
        Return DateOut
    End Function
    'verifica la coerenza di una data acquisita in modo regionale
    Public Shared Function isDateReg(ByVal dateString As String, ByVal dateFormat As String) As Boolean
        Dim d As Short, m As Short, a As Short
        If String.IsNullOrWhiteSpace(dateString) Then Return False
        ' Dashes and dots count as separators, the same as "/", as in cDateReg.
        dateString = dateString.Replace("-", "/").Replace(".", "/")
        If dateString.LastIndexOf("/") = -1 Then Return False

        Try
            If dateFormat.Substring(0, 1).ToLower = "d" Then
                d = Left(dateString, dateString.IndexOf("/"))
                m = dateString.Substring(dateString.IndexOf("/") + 1, dateString.LastIndexOf("/") - dateString.IndexOf("/") - 1)
                a = dateString.Substring(dateString.LastIndexOf("/") + 1)
            Else
                m = Left(dateString, dateString.IndexOf("/"))
                d = dateString.Substring(dateString.IndexOf("/") + 1, dateString.LastIndexOf("/") - dateString.IndexOf("/") - 1)
                a = dateString.Substring(dateString.LastIndexOf("/") + 1)
            End If

            Return CheckMonth(m, d, a)

        Catch
            Return False
        End Try

    End Function


    Public Shared Function CData(Optional ByVal dateString As String = Nothing) As Date
        'converte stringa in data (dd/MM/yyyy)
        Return cDateReg(dateString, "dd/MM/yyyy")
    End Function

    Public Shared Function eData(Optional ByVal dateString As String = Nothing) As Boolean
        Return isDateReg(dateString, "dd/MM/yyyy")
    End Function


    ''' <summary>
    ''' The parameter order is month, day, year. Years before 1754 are rejected, and a month
    ''' outside 1 to 12 falls through and returns False. A day below 1 returns False, and leap
    ''' years follow the Gregorian calendar rules.
    ''' </summary>
    Private Shared Function CheckMonth(ByVal mes As Short, ByVal dia As Short, ByVal ano As Short) As Boolean
        Select Case ano
            Case Is < 1754
                Return False
        End Select
        If dia < 1 Then Return False

        Select Case mes
            Case 1, 3, 5, 7, 8, 10, 12
                If dia < 32 Then Return True Else Return False
            Case 4, 6, 9, 11
                If dia < 31 Then Return True Else Return False
            Case 2
                If Date.IsLeapYear(ano) Then 'SE TRATAR-SE DE CONTAR FEV E O ANO FOR BISEXTO PODE SER NORMAL
                    If dia < 30 Then Return True Else Return False
                Else                  'MES DE FEVEREIRO SEM DIA BISEXTO ANTES DO 29 DIAS
                    If dia < 29 Then Return True Else Return False
                End If
        End Select
    End Function


    ''' <summary>
    ''' Accepts H:MM or H:MM:SS with an optional am/pm suffix, and the total must be at most 8
    ''' characters once spaces and the suffix are removed. The suffix is only recognised after
    ''' position 0, and time24hr is True when one is present.
    ''' </summary>
    Public Shared Function isTime(ByVal strTime As String) As Boolean
        Dim time24hr As Boolean = False

        'Check if time is an AM/PM time
        If strTime.ToLower.IndexOf("am") > 0 OrElse _
            strTime.ToLower.IndexOf("pm") > 0 Then
            time24hr = True
        End If

        'strip spaces and pm/am from the string
        strTime = strTime.ToLower.Replace(" ", String.Empty) _
                .Replace("pm", String.Empty).Replace("am", String.Empty).Trim()

        'Check string length
        If strTime.Length > 8 Then Return False

        'Check for colon
        If strTime.IndexOf(":") = -1 Then Return False

        'Split at colon
        Dim pieces() As String = strTime.Split(":")

        'Check hour between 0 and 11 for AM/PM times
        'or between 0 and 23 for 24 hour times
        If time24hr Then
            ' With am/pm, hours 0 to 11 pass, so "12:30 pm" is rejected.
            If (Not IsNumeric(pieces(0))) OrElse _
                    CInt(pieces(0)) > 11 Then
                Return False
            End If
        ElseIf (Not IsNumeric(pieces(0))) OrElse _
                CInt(pieces(0)) > 23 Then
            Return False
        End If

        'Check minutes between 0 and 59
        If (Not IsNumeric(pieces(1))) OrElse _
            CInt(pieces(1)) > 59 Then
            Return False
        End If

        'If seconds are given, check between 0 and 59
        If UBound(pieces) > 1 Then
            If (Not IsNumeric(pieces(2))) OrElse _
                CInt(pieces(2)) > 59 Then
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Expects input already accepted by isTime, since it does no validation of its own. PM
    ''' adds 12 hours, so "3:15 pm" becomes 15:15:00. If both markers appear, PM wins.
    ''' </summary>
    Private Shared Function Get24Time(ByVal TimeString As String) As Date
        'This function is for AM/PM times
        Dim amOrpm As String = String.Empty

        'Check if time is AM or PM
        If TimeString.ToLower.IndexOf("am") > 0 Then
            amOrpm = "AM"
        End If
        If TimeString.ToLower.IndexOf("pm") > 0 Then
            amOrpm = "PM"
        End If

        'strip spaces and pm/am from the string
        TimeString = TimeString.ToLower().Replace(" ", String.Empty) _
                .Replace("am", String.Empty).Replace("pm", String.Empty).Trim

        Dim Hour As Short
        Dim Minute As Short
        Dim Second As Short
        'Split at colon
        Dim pieces() As String = TimeString.Split(":")

        'Get hour
        Hour = CShort(pieces(0))

        'Get minute
        Minute = CShort(pieces(1))

        'Get seconds if they exist
        If UBound(pieces) > 1 Then
            Second = CShort(pieces(2))
        Else
            Second = 0
        End If

        'Return date
        '1/1/2004 used for all time comparisons without date
        Select Case amOrpm
            Case String.Empty, "AM"
                ' Every result shares the same fixed date, so comparing two results compares
                ' only their times.
                Return New Date(2004, 1, 1, Hour, Minute, Second)
            Case "PM"
                Return New Date(2004, 1, 1, Hour + 12, Minute, Second)
        End Select

    End Function

    ''' <summary>
    ''' Time1 is validated first, so when both times are invalid the result is InvalidTime1. For
    ''' example, "9:30 pm" against "21:30" gives TimesMatch.
    ''' </summary>
    Public Shared Function CompareTime(ByVal Time1 As String, ByVal Time2 As String) As TimeCompareResult

        'Validate times
        If Not isTime(Time1) Then Return TimeCompareResult.InvalidTime1
        If Not isTime(Time2) Then Return TimeCompareResult.InvalidTime2

        'Convert times to dates for comparison
        Dim Date1, Date2 As Date
        Date1 = Get24Time(Time1)
        Date2 = Get24Time(Time2)

        'Compare
        If Date.Compare(Date1, Date2) > 0 Then
            Return TimeCompareResult.Time1Greater
        ElseIf Date.Compare(Date1, Date2) < 0 Then
            Return TimeCompareResult.Time2Greater
        Else
            Return TimeCompareResult.TimesMatch
        End If

    End Function

    ''' <summary>
    ''' The argument order is month then year, the reverse of Date.DaysInMonth. A month outside
    ''' 1 to 12 throws ArgumentOutOfRangeException.
    ''' </summary>
    Public Shared Function LastDay(ByVal month As Integer, ByVal year As Integer) As Integer
        Return Date.DaysInMonth(year, month)
    End Function

End Class
