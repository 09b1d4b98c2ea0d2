''' <summary>
''' A file type the portal knows, read from WFResources/Common/Readers/Readers.xml (and
''' CustomReaders.xml) as an XML-serialized list. The extension is kept without the dot.
''' </summary>
<Serializable()>
Public Class Reader

    ''' <summary>
    ''' Extension without the dot, e.g. "pdf"; "*" stands for any file.
    ''' </summary>
    Public Property Extention As String
    ''' <summary>
    ''' Files of this type may be uploaded.
    ''' </summary>
    Public Property AllowUpload As Boolean
    ''' <summary>
    ''' Large picture shown for such a file, relative to WFResources/Common/Readers/.
    ''' </summary>
    Public Property Tile As String
    ''' <summary>
    ''' Small picture shown for such a file, relative to WFResources/Common/Readers/.
    ''' </summary>
    Public Property Icon As String

End Class
