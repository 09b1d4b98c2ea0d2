''' <summary>
''' Carries a Content string, a Readers list, a ContentIndex and optional start and end dates as a
''' serializable object with no mapping attributes. The three string getters return an empty string
''' while their field is Nothing. Readers comes back untrimmed, unlike ContentConfig.Readers.
''' StartDate and EndDate stay Nothing until set.
''' </summary>
<Serializable()>
Public Class ExportedContent
    Dim strContent, strReaders, strIndex As String
    Dim _StartDate, _EndDate As Date?
    Public Property Content As String
        Get
            If strContent Is Nothing Then Return ""
            Return strContent
        End Get
        Set(value As String)
            strContent = value
        End Set
    End Property
    Public Property Readers As String
        Get
            If strReaders Is Nothing Then Return ""
            Return strReaders
        End Get
        Set(value As String)
            strReaders = value
        End Set
    End Property
    Public Property ContentIndex As String
        Get
            If strIndex Is Nothing Then Return ""
            Return strIndex
        End Get
        Set(value As String)
            strIndex = value
        End Set
    End Property
    Public Property StartDate() As Date?
        Get
            Return _StartDate
        End Get
        Set(value As Date?)
            _StartDate = value
        End Set
    End Property
    Public Property EndDate() As Date?
        Get
            Return _EndDate
        End Get
        Set(value As Date?)
            _EndDate = value
        End Set
    End Property
End Class
