Imports System.Xml

Namespace Global.DrataVia.SelbeRa.Toolbox

    ''' <summary>
    ''' Turns the designer's HTML into XHTML (elements in the XHTML namespace) and back.
    ''' </summary>
    Public NotInheritable Class Convert

        Private Const XHTML_NAMESPACE As String = "http://www.w3.org/1999/xhtml"

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The HTML as well-formed XML text; HTML that is not well-formed is mended (closed
        ''' tags, quoted attributes).
        ''' </summary>
        Public Shared Function ToXhtml(ByVal Html As String) As String
            Dim doc As New HtmlAgilityPack.HtmlDocument()
            doc.OptionOutputAsXml = True
            doc.OptionWriteEmptyNodes = True
            doc.OptionAutoCloseOnEnd = True
            doc.LoadHtml(If(Html, String.Empty))
            Using writer As New IO.StringWriter()
                doc.Save(writer)
                Dim result As New XmlDocument()
                result.LoadXml(writer.ToString())
                Return result.DocumentElement.OuterXml
            End Using
        End Function

        ''' <summary>
        ''' The HTML as an XHTML document: html/body around the content when it has none, every
        ''' element in the XHTML namespace.
        ''' </summary>
        Public Shared Function GetXMLContent(ByVal Html As String) As XmlDocument
            Dim xhtml As String = ToXhtml(Html)
            Dim content As New XmlDocument()
            content.LoadXml(xhtml)
            If content.DocumentElement.LocalName.ToLower = "span" AndAlso Not Html.TrimStart().StartsWith("<span", StringComparison.OrdinalIgnoreCase) Then
                ' several top elements come wrapped in a span
                xhtml = content.DocumentElement.InnerXml
            End If
            If content.GetElementsByTagName("body").Count = 0 Then xhtml = "<html><body>" & xhtml & "</body></html>"

            Dim result As New XmlDocument()
            result.LoadXml(SetNamespace(XElement.Parse(xhtml)).ToString(SaveOptions.DisableFormatting))
            Return result
        End Function

        ''' <summary>
        ''' The inner XML of the document's body (the whole document when it has none).
        ''' </summary>
        Public Shared Function GetBodyContent(ByVal Document As XmlDocument) As String
            Dim body As XmlNode = Document.GetElementsByTagName("body").Item(0)
            If body Is Nothing Then Return Document.DocumentElement.OuterXml
            Return body.InnerXml
        End Function

        ''' <summary>
        ''' An error message when the text is not well-formed XHTML, else an empty string.
        ''' </summary>
        Public Shared Function CheckValidXHTML(ByVal Html As String) As String
            Try
                Dim doc As New XmlDocument()
                doc.LoadXml("<root>" & Html & "</root>")
                Return String.Empty
            Catch ex As XmlException
                Return ex.Message
            End Try
        End Function

        Private Shared Function SetNamespace(ByVal element As XElement) As XElement
            Dim ns As XNamespace = XHTML_NAMESPACE
            For Each el As XElement In element.DescendantsAndSelf()
                If el.Name.Namespace = XNamespace.None Then el.Name = ns + el.Name.LocalName
            Next
            Return element
        End Function

    End Class

End Namespace
