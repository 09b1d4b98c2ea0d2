' Gallery implementation of the file list; its List always returns Nothing.
Imports DrataVia.ValdaRex.BaseModules.ValueObjects

Friend Class FilesGallery
    Inherits Files.FilesBase

    Public Overrides Function List(settings As Files.FilesSettings) As IEnumerable(Of Files.FileItem)
        Return Nothing
    End Function
End Class
