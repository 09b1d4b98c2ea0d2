Imports System.IO
Imports System.Xml
Imports Newtonsoft.Json

''' <summary>
''' Stores settings as XML under a root element, with one child per property named after it and
''' holding the JSON text of the value. Example: Height 300 gives
''' &lt;ALVITIX&gt;&lt;Height&gt;300&lt;/Height&gt;&lt;/ALVITIX&gt;, while a string keeps its JSON
''' quotes: &lt;LocationName&gt;"abc"&lt;/LocationName&gt;.
''' </summary>
<Serializable()>
Public MustInherit Class MetaDataFactory

#Region "Properties"

    ''' <summary>
    ''' Get the XML Root element name for the tree
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Friend Overridable ReadOnly Property XMLRootName() As String
        Get
            Return "ALVITIX"
        End Get
    End Property

    ''' <summary>
    ''' Get the metadata
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Friend MustOverride Property MetaData() As String

#End Region

#Region " Methods "

    ''' <summary>
    ''' Read configuration, with the type's default value when it is not set
    ''' </summary>
    Public Overridable Function ReadConfiguration(Of T)(ByVal propriedade As String) As T
        Return ReadConfiguration(Of T)(propriedade, Nothing)
    End Function

    ''' <summary>
    ''' Read configuration
    ''' </summary>
    ''' <returns>Object with configuration</returns>
    ''' <remarks></remarks>
    Public Overridable Function ReadConfiguration(Of T)(ByVal propriedade As String, ByVal valorPadrao As T) As T
        ' The supplied default is returned for empty metadata, a missing element, malformed
        ' XML, or JSON that cannot become T; no error surfaces.
        If String.IsNullOrEmpty(MetaData) Then Return valorPadrao

        Dim tipo As Type = GetType(T)

        Try
            Dim obj As Xml.XmlDocument = New XmlDocument
            obj.LoadXml(MetaData)

            ' Only the children of the document's first node are searched, and the first
            ' matching element wins.
            For Each child As XmlNode In obj.ChildNodes(0).ChildNodes
                If child.Name = propriedade Then
                    Return JsonConvert.DeserializeObject(Of T)(child.InnerText)
                End If
            Next

            Return valorPadrao

        Catch ex As Exception
            Return valorPadrao
        End Try

    End Function

    ''' <summary>
    ''' Write the API Configuration into the content
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub WriteConfiguration(ByVal propriedade As String, ByVal valor As Object)

        Dim doc As New XmlDocument()
        Dim no As Xml.XmlNode, el As Xml.XmlElement
        Dim existeProperty As Boolean = False

        ' The root is created only for empty metadata; existing metadata keeps whatever root
        ' it has.
        If String.IsNullOrEmpty(MetaData) Then
            el = doc.CreateElement(XMLRootName)
            doc.AppendChild(el)
        Else
            doc.LoadXml(MetaData)
        End If

        'Verifica se já existe a propriedade
        For Each no In doc.ChildNodes(0).ChildNodes
            If no.Name = propriedade Then
                no.InnerText = JsonConvert.SerializeObject(valor)
                existeProperty = True
                Exit For
            End If
        Next

        'Se não existir cria
        If Not existeProperty Then
            ' The property name becomes an element name, so it must be a valid XML name.
            el = doc.CreateElement(propriedade)
            no = doc.CreateTextNode(JsonConvert.SerializeObject(valor))
            el.AppendChild(no)
            doc.ChildNodes(0).AppendChild(el)
        End If

        Dim sw As StringWriter = New StringWriter()
        Dim xw As XmlTextWriter = New XmlTextWriter(sw)
        doc.WriteTo(xw)
        ' Every write reparses and reserializes the whole document and replaces MetaData.
        MetaData = sw.ToString()
    End Sub

#End Region

End Class
