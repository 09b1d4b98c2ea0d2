''' <summary>
''' Data of one file download: module, file name, path, in-memory content and source context.
''' </summary>
Public Class FileDownloadArgs
    Public Property ModuleGuid As Guid
    Public Property FileName As String
    Public Property FileStream As IO.MemoryStream
    Public Property FilePath As String
    Public Property SourceContext As FileDownloadSourceContext
End Class
