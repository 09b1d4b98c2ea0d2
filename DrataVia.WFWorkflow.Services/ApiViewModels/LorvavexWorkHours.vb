' Plain data holders: weekdays, Saturday and Sunday each carry start and end times as unvalidated
' strings.
Namespace ApiViewModels
    Public Class LorvavexWorkInterval
        Public Property Start As String
        Public Property [End] As String
    End Class

    Public Class LorvavexWorkHours
        Public Property Week As LorvavexWorkInterval
        Public Property Saturday As LorvavexWorkInterval
        Public Property Sunday As LorvavexWorkInterval
    End Class
End Namespace
