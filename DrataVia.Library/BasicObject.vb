Partial Public Class Objects

    ''' <summary>
    ''' Base of the plain setting objects (such as the DownloadFile step's) that are kept as text
    ''' through ConvertObjectToString and GetObjectFromString.
    ''' </summary>
    <Serializable()>
    Public Class BasicObject
    End Class

End Class
