Imports System.Xml

''' <summary>
''' Extra settings are kept as one XML string: a root element with one child element per setting
''' name.
''' </summary>
<Serializable()> Public MustInherit Class MetadataObject
    Public Overridable ReadOnly Property XMLRootName() As String
        Get
            Return "METAINFO"
        End Get
    End Property

    Private _Metadados As String
    Public Overridable Property Metadados() As String
        Get
            Return _Metadados
        End Get
        Set(Value As String)
            _Metadados = Value
        End Set
    End Property

    Public Overridable Function GetMetaValue(MetaName As String, DefaultValue As Object) As Object
        If String.IsNullOrEmpty(Metadados) Then
            Return DefaultValue
        End If
        ' Any parse or conversion failure yields DefaultValue rather than an exception.
        Try
            Dim metaXml As New XmlDocument
            metaXml.LoadXml(Metadados)
            ' Only the children of the first top-level node are searched, so the metadata must not
            ' begin with an XML declaration or comment. The first element with a matching name
            ' wins.
            For Each metaNode As XmlNode In metaXml.ChildNodes(0).ChildNodes
                If metaNode.Name = MetaName Then
                    ' The text is converted to the runtime type of DefaultValue. With a Nothing
                    ' default it is read as a String.
                    Return DrataVia.Library.Objects.GetObjectFromString(If(DefaultValue Is Nothing, GetType(String), DefaultValue.GetType), Configuration.SettingsSerializeAs.String, metaNode.InnerText)
                End If
            Next
            Return DefaultValue
        Catch ex As Exception
            Return DefaultValue
        End Try
    End Function

    Protected Friend Overridable Function GetMetaValueTyped(Of T)(name As String, Optional defaultValue As T = Nothing) As T
        'Tries to retrieve a given metadata from the linked XML fieldset and returns it as the specified type.
        'If unsuccessful, the defaultValue is returned instead (or Default(Of T) if the parameter is not specified).
        Dim returnValue As T = defaultValue
        Try
            Dim resultObject As Object = GetMetaValue(name, defaultValue)
            If resultObject IsNot Nothing Then
                'Simple type conversions. The IConvertible interface expects methods that match T, those should work for basic types.
                'This will fail for complex types, so the interface will stay purely internal -important-.
                Dim targetType As Type = GetType(T)
                'if Nullable(Of T) then
                If targetType.IsGenericType AndAlso targetType.GetGenericTypeDefinition() Is GetType(Nullable(Of )) Then
                    ' Convert.ChangeType cannot target Nullable(Of T), so the value is converted
                    ' to the underlying type and then boxed back.
                    targetType = Nullable.GetUnderlyingType(targetType)
                End If
                ' Invariant culture makes stored text such as "1.5" parse the same under any
                ' thread culture.
                returnValue = CType(Convert.ChangeType(resultObject, targetType, Globalization.CultureInfo.InvariantCulture), T)
            End If
        Catch ex As Exception
            returnValue = defaultValue
        End Try
        Return returnValue
    End Function

    Protected Friend Overridable Sub SetMetaValue(MetaName As String, Value As Object)
        Dim metaXml As New XmlDocument
        Dim metaNode As XmlNode
        Dim metaElement As XmlElement
        Dim found As Boolean = False
        If String.IsNullOrEmpty(Metadados) Then
            metaElement = metaXml.CreateElement(XMLRootName)
            metaXml.AppendChild(metaElement)
        Else
            ' Unlike GetMetaValue, malformed metadata is not caught here, and the exception
            ' reaches the caller.
            metaXml.LoadXml(Metadados)
        End If
        For Each metaNode In metaXml.ChildNodes(0).ChildNodes
            If metaNode.Name = MetaName Then
                'Update current value.
                metaNode.InnerText = DrataVia.Library.Objects.ConvertObjectToString(Value, Configuration.SettingsSerializeAs.String)
                found = True
                Exit For
            End If
        Next
        'Add new meta to metadata, if it does not exist yet.
        If Not found Then
            ' CreateElement throws if MetaName is not a valid XML element name.
            metaElement = metaXml.CreateElement(MetaName)
            metaNode = metaXml.CreateTextNode(CStr(Value))
            metaElement.AppendChild(metaNode)
            metaXml.ChildNodes(0).AppendChild(metaElement)
        End If
        Dim stw As New IO.StringWriter()
        Dim xtw As New XmlTextWriter(stw)
        ' The whole document is written back, so the root created above stays the first child for
        ' later reads.
        metaXml.WriteTo(xtw)
        Metadados = stw.ToString
    End Sub
End Class
