''' <summary>
''' Base for analytics rows that carries maximum, minimum and average durations in Full and Real
''' forms, along with SLA info and a user. Each Formatted property passes its TimeSpan through
''' FormatValue to get display text.
''' </summary>
Public MustInherit Class FormattedValues

#Region "Properties"

    Public Property MaxFull As TimeSpan
    Public Property MinFull As TimeSpan
    Public Property MaxReal As TimeSpan
    Public Property MinReal As TimeSpan

    Public Property AverageFull As TimeSpan
    Public Property AverageReal As TimeSpan
    Public Property SLAs As SLAInfo
    Public Property UserName As String
    Public Property UserId As Integer

    Public ReadOnly Property MaxFullFormatted As String
        Get
            Return FormatValue(MaxFull)
        End Get
    End Property

    Public ReadOnly Property MinFullFormatted As String
        Get
            Return FormatValue(MinFull)
        End Get
    End Property

    Public ReadOnly Property MaxRealFormatted As String
        Get
            Return FormatValue(MaxReal)
        End Get
    End Property

    Public ReadOnly Property MinRealFormatted As String
        Get
            Return FormatValue(MinReal)
        End Get
    End Property

    Public ReadOnly Property AverageFullFormatted As String
        Get
            Return FormatValue(AverageFull)
        End Get
    End Property

    Public ReadOnly Property AverageRealFormatted As String
        Get
            Return FormatValue(AverageReal)
        End Get
    End Property

#End Region

#Region "Methods"

    Public Structure SLAInfo
        Public IDs As Integer()
        Public PercentOK As String
    End Structure

    ''' <summary>
    ''' A span of a day or more shows days plus hours and minutes, so 1 day 2 h 5 min gives "1d
    ''' 02:05". A span under a day whose hours and minutes are both zero gives "00:01", so it never
    ''' shows as zero. Any other span gives hours and minutes, so 3 h 7 min gives "03:07". Seconds
    ''' are always dropped.
    ''' </summary>
    Private Function FormatValue(timeValue As TimeSpan) As String
        If timeValue.Days > 0 Then
            Return String.Format("{0}d {1}:{2}", timeValue.Days, timeValue.Hours.ToString("00"), timeValue.Minutes.ToString("00"))
        ElseIf timeValue.Hours = 0 AndAlso timeValue.Minutes = 0 Then
            Return "00:01"
        End If
        Return String.Format("{0}:{1}", timeValue.Hours.ToString("00"), timeValue.Minutes.ToString("00"))

    End Function

#End Region

End Class
