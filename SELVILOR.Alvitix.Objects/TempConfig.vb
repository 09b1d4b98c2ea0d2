' Adds to PublishedForm two nested shapes for configuration JSON read with Newtonsoft.Json. Each
' holds a data structure string, a list of form fields and a list of data sources. PublishedConfig
' turns the JSON field objects into specific FormField subclasses during deserialization, through
' a private property that chooses the subclass from ControlClass. TempConfig keeps the raw objects
' and converts them through TypeConverter each time TypedFields is read.
Imports System.Collections.Generic
Imports Newtonsoft.Json.Linq

Partial Public Class PublishedForm

    <Serializable()>
    Public Structure PublishedConfig
        Public Property DataStructure As String
        ''' <summary>
        ''' Fields is hidden from Json.NET. The private SerializedFields below carries it under the
        ''' JSON name Fields, and its JsonProperty attribute makes Json.NET use it even though it is
        ''' private.
        ''' </summary>
        <Newtonsoft.Json.JsonIgnore()>
        Public Property Fields As IEnumerable(Of FormField)
            <Newtonsoft.Json.JsonProperty("Fields")>
            Private Property SerializedFields As IEnumerable(Of Object)
                Get
                    Return Fields
                End Get
                Set(value As IEnumerable(Of Object))
                    'Deserialize and cast objects into their specific type
                    If Not value Is Nothing Then
                        ' A null Fields value in the JSON skips this block and leaves Fields
                        ' unchanged.
                        Dim _fields = New List(Of FormField)
                        ' Each element must be a JObject; any other element type fails the cast in
                        ' For Each.
                        For Each JObj As JObject In value
                            'deserialize as base object and store any unique properties
                            Dim obj = JObj.ToObject(Of FormField)
                            ' DataFields is captured from the first, base deserialization before
                            ' obj may be replaced by a subclass instance.
                            Dim dataFields = obj.DataFields
                            ' ControlClass must be the full type name, under SELVILOR.Alvitix or
                            ' WF.Alvitix. An unmatched name keeps the base FormField.
                            Select Case If(obj.ControlClass, String.Empty).Replace("SELVILOR.Alvitix.", "WF.Alvitix.")
                                ' Example: ControlClass SELVILOR.Alvitix.Objects.MapField is
                                ' rewritten to WF.Alvitix.Objects.MapField and matches this
                                ' MapField case. A Nothing ControlClass becomes an empty string
                                ' and matches no case. A match deserializes the same JObject a
                                ' second time as the chosen subclass.
                                Case "WF.Alvitix.Objects.ActionField"
                                    obj = JObj.ToObject(Of ActionField)
                                Case "WF.Alvitix.Objects.AttachmentField"
                                    obj = JObj.ToObject(Of AttachmentField)
                                Case "WF.Alvitix.Objects.CheckBoxField"
                                    obj = JObj.ToObject(Of CheckBoxField)
                                Case "WF.Alvitix.Objects.DateTimeField"
                                    obj = JObj.ToObject(Of DateTimeField)
                                Case "WF.Alvitix.Objects.GroupDelimeter"
                                    obj = JObj.ToObject(Of GroupDelimeter)
                                Case "WF.Alvitix.Objects.LabelField"
                                    obj = JObj.ToObject(Of LabelField)
                                Case "WF.Alvitix.Objects.LocationField"
                                    obj = JObj.ToObject(Of LocationField)
                                Case "WF.Alvitix.Objects.MapField"
                                    obj = JObj.ToObject(Of MapField)
                                Case "WF.Alvitix.Objects.ScaleField"
                                    obj = JObj.ToObject(Of ScaleField)
                                Case "WF.Alvitix.Objects.SelectionField"
                                    obj = JObj.ToObject(Of SelectionField)
                                Case "WF.Alvitix.Objects.SystemField"
                                    obj = JObj.ToObject(Of SystemField)
                                Case "WF.Alvitix.Objects.TextBoxField"
                                    obj = JObj.ToObject(Of TextBoxField)
                                Case "WF.Alvitix.Objects.QRCodeField"
                                    obj = JObj.ToObject(Of QRCodeField)
                            End Select
                            ' Puts back the DataFields read in the first pass, whatever the
                            ' subclass deserialization set.
                            obj.DataFields = dataFields
                            If Not obj Is Nothing Then
                                _fields.Add(obj)
                            End If
                        Next
                        ' The list replaces Fields in one step, only after every element has been
                        ' converted.
                        Fields = _fields
                    End If
                End Set
            End Property
        Public Property DataSources As IEnumerable(Of DataSource)
    End Structure

    <Serializable()>
    Public Class TempConfig
        Public Property DataStructure As String
        ''' <summary>
        ''' Holds the raw deserialized objects. TypedFields requires Fields to be non-Nothing and
        ''' each element to be a JObject when it is read.
        ''' </summary>
        Public Property Fields As IEnumerable(Of Object)
        Public Property DataSources As IEnumerable(Of DataSource)
        ''' <summary>
        ''' Builds a new list on every read, so repeated reads return separate FormField instances.
        ''' Edits to one result do not appear in the next.
        ''' </summary>
        Public ReadOnly Property TypedFields As IEnumerable(Of FormField)
            Get
                Dim fields = New List(Of FormField)
                For Each JObj As JObject In Me.Fields
                    'deserialize as base object and store any unique properties
                    Dim obj = JObj.ToObject(Of FormField)
                    'return the object cast as its specific type
                    Dim typedObj As FormField = TypeConverter.GetTypedObj(obj, JObj)
                    ' As in PublishedConfig, DataFields come from the base FormField
                    ' deserialization rather than from the typed object.
                    typedObj.DataFields = obj.DataFields
                    fields.Add(typedObj)
                Next
                Return fields
            End Get
        End Property
    End Class
End Class
