Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization

Namespace Library

    Public Class Serialization

        ''' <summary>
        ''' Object to XML text. Lines end with CR LF, as Licensing joins them back when it reads
        ''' a license file, so the signed text and the text read again are the same.
        ''' </summary>
        Public Shared Function Serialize(ByVal SourceObject As Object) As String
            If SourceObject Is Nothing Then Return String.Empty
            Dim writerSettings As New XmlWriterSettings With {.Indent = True, .NewLineChars = vbCrLf, .OmitXmlDeclaration = True}
            Using stringWriter As New StringWriter()
                Using xmlWriter As XmlWriter = XmlWriter.Create(stringWriter, writerSettings)
                    Dim serializer As New XmlSerializer(SourceObject.GetType())
                    serializer.Serialize(xmlWriter, SourceObject)
                End Using
                Return stringWriter.ToString()
            End Using
        End Function

        ''' <summary>
        ''' XML text back to an object of type T.
        ''' </summary>
        Public Shared Function Deserialize(Of T)(ByVal XmlContent As String) As T
            If String.IsNullOrWhiteSpace(XmlContent) Then Return Nothing
            Dim serializer As New XmlSerializer(GetType(T))
            Using reader As New StringReader(XmlContent)
                Return DirectCast(serializer.Deserialize(reader), T)
            End Using
        End Function

    End Class

End Namespace
