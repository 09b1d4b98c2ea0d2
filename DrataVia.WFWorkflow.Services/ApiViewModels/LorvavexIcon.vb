Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO

Namespace ApiViewModels

    ''' <summary>
    ''' Icon of a diagram node drawn by a module's icon service.
    ''' </summary>
    Public Class LorvavexIcon

        ''' <summary>
        ''' The icon as a data URI (EncodeImage), as the node lists send it (LorvavexNode.Icon).
        ''' </summary>
        Public Property Image As String

        ''' <summary>
        ''' The image as a PNG data URI, usable as an image source.
        ''' </summary>
        Public Shared Function EncodeImage(img As Image) As String
            Using output As New MemoryStream()
                img.Save(output, ImageFormat.Png)
                Return $"data:image/png;base64,{Convert.ToBase64String(output.ToArray())}"
            End Using
        End Function

    End Class

End Namespace
