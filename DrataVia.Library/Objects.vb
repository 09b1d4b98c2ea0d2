' Reflects over arbitrary objects to describe their shape, copy them, and turn them into XML, CSV
' or serialized strings and back. It also walks ASP.NET control trees and fills %%token%%
' templates. IsArray and GetArrayType sort values into arrays, generic lists and DataTables,
' IsObjectType separates composite objects from scalars, and GetObjectFromType builds the fresh
' instances that cloning and parsing fill. The recursive walkers stop past depth 10, and the
' cloning, XML and CSV walkers also track types already visited so reference cycles end.
' PopulateObjectFromXML reads back the layout ConvertObjectToXML writes. Most failures raise a
' Monitoring event and return Nothing or an empty string instead of throwing.
#Region "Imports"
Imports System.ComponentModel
Imports System.Reflection
Imports System.Text
Imports System.Web
Imports System.Web.UI

Imports Newtonsoft.Json
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO
Imports System.Globalization
Imports System.Configuration
Imports Newtonsoft.Json.Linq

Imports DrataVia.Monitoring
#End Region

Public Class Objects
    ''' <summary>
    ''' Reference types listed here count as plain values in IsObjectType. String is the only
    ''' reference type in the list, so this is what keeps strings from being walked property by
    ''' property; the rest are structures, which IsObjectType already rejects as value types.
    ''' </summary>
    Private Shared SimpleTypes As Type() = {GetType(String), _
                                            GetType(Decimal), _
                                            GetType(DateTime), _
                                            GetType(DateTimeOffset), _
                                            GetType(TimeSpan), _
                                            GetType(Guid)}
    ''' <summary>
    ''' Collection kinds told apart by GetArrayType. Callers pick indexing and Length, late-bound
    ''' Count/Item, or Rows/Columns from this value; None marks a type that IsArray rejects.
    ''' </summary>
    Public Enum ArrayTypeDef
        Array
        GenericList
        DataTable
        None
    End Enum

    ''' <summary>
    ''' Describes the shape of a result, not its data, inside a RETURNINFO element whose TYPE is
    ''' NORETURN, LIST, OBJECT or VALUE. Example: 42 gives TYPE VALUE and VALUETYPE Int32; Nothing
    ''' gives only TYPE NORETURN.
    ''' </summary>
    Public Shared Function GetXMLDefinition(ByVal objectInfo As Object, Optional ByVal ListNodeName As String = "ITEMDEFS") As String
        Try

            Dim outputString As New StringBuilder()
            outputString.AppendLine("<RETURNINFO>")
            If objectInfo Is Nothing Then
                outputString.AppendLine("<TYPE>NORETURN</TYPE>")
            ElseIf TypeOf objectInfo Is List(Of Dictionary(Of String, Object)) Then
                outputString.AppendLine("<TYPE>LIST</TYPE>")
                outputString.AppendLine("<DEFINITION>")
                outputString.AppendLine(String.Format("<{0}>", ListNodeName))
                Dim castedObject = DirectCast(objectInfo, List(Of Dictionary(Of String, Object)))
                ' Column types come from the first row only, and an empty list yields an empty
                ' ListNodeName element. Each value is written as its TypeCode name, e.g. 5 gives
                ' Int32 and a Nothing value gives Empty; keys become element names as they are.
                For Each propertyItem In If(castedObject.FirstOrDefault(), New Dictionary(Of String, Object))
                    outputString.AppendLine(String.Format("<{0}><![CDATA[{1}]]></{2}>", propertyItem.Key, _
                                                          Convert.GetTypeCode(propertyItem.Value), _
                                                          propertyItem.Key))
                Next
                outputString.AppendLine(String.Format("</{0}>", ListNodeName))
                outputString.AppendLine("</DEFINITION>")
            ElseIf TypeOf objectInfo Is Dictionary(Of String, Object) Then
                outputString.AppendLine("<TYPE>OBJECT</TYPE>")
                outputString.AppendLine("<DEFINITION>")
                ' Enumerated late-bound as key/value pairs, written in the same per-key format as
                ' the list branch above.
                For Each propertyItem In objectInfo
                    outputString.AppendLine(String.Format("<{0}><![CDATA[{1}]]></{2}>", propertyItem.Key, _
                                                          Convert.GetTypeCode(propertyItem.Value), _
                                                          propertyItem.Key))
                Next
                outputString.AppendLine("</DEFINITION>")
            ElseIf IsArray(objectInfo.GetType()) Then
                outputString.AppendLine("<TYPE>LIST</TYPE>")
                outputString.AppendLine("<DEFINITION>")
                outputString.Append(GetObjectXMLDefinition(objectInfo))
                outputString.AppendLine("</DEFINITION>")
            ElseIf (IsObjectType(objectInfo.GetType)) Then
                outputString.AppendLine("<TYPE>OBJECT</TYPE>")
                outputString.AppendLine("<DEFINITION>")
                outputString.Append(Objects.GetObjectXMLDefinition(objectInfo))
                outputString.AppendLine("</DEFINITION>")
            Else
                ' Everything left, such as String, enums, and structures like Guid or DateTime, is
                ' reported by type name only.
                outputString.AppendLine("<TYPE>VALUE</TYPE>")
                outputString.AppendFormat("<VALUETYPE>{0}</VALUETYPE>", objectInfo.GetType().Name)
                outputString.AppendLine()
            End If
            outputString.AppendLine("</RETURNINFO>")
            Return outputString.ToString()
        Catch ex As Exception
            ' The event source names the object's full type name; callers get an empty string
            ' instead of an exception.
            Events.Raise(EventTypes.Error, _
                         String.Format("Library.WebServices.GetResultDefinition({0})", objectInfo.GetType().FullName), _
                         ex.ToString, _
                         EventCodes.ObjectName)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Returns a flat map from property path to type, not values. An array of objects gives paths
    ''' like "[items].Name", an array of scalars gives one "[items]" entry, an object gives its
    ''' property paths, a scalar gives "." mapped to its own type, and Nothing gives an empty map.
    ''' </summary>
    Public Shared Function GetPropertyList(objectInfo As Object) As Dictionary(Of String, Type)
        Dim propertyList As New Dictionary(Of String, Type)
        If Not objectInfo Is Nothing Then
            If (objectInfo.GetType().IsArray) Then
                Dim itemType As Type = objectInfo.GetType().GetElementType()
                If IsObjectType(itemType) Then
                    AddPropertyDefs(propertyList, "[items]", itemType, 1)
                Else
                    propertyList.Add("[items]", itemType)
                End If
            ElseIf IsObjectType(objectInfo.GetType()) Then
                AddPropertyDefs(propertyList, String.Empty, objectInfo.GetType(), 1)
            Else
                propertyList.Add(".", objectInfo.GetType)
            End If
        End If
        Return propertyList
    End Function

    ''' <summary>
    ''' Adds one entry per scalar property, recursing into object and array properties. Paths join
    ''' with "." and array property names are wrapped in brackets, so Customer with Orders() of
    ''' Order with Id gives "Customer.[Orders]"? No: gives "[Customer.Orders].Id".
    ''' </summary>
    Private Shared Sub AddPropertyDefs(ByRef baseList As Dictionary(Of String, Type),
                                       ByVal parentPath As String,
                                       ByVal objType As Type,
                                       ByVal depth As Int16)
        ' Each nested level adds one, so at most ten levels of properties are listed and
        ' self-referencing types stop here.
        If depth > 10 Then Return
        For Each prop As PropertyInfo In objType.GetProperties()
            Dim name As String
            If (String.IsNullOrWhiteSpace(parentPath)) Then
                name = prop.Name
            Else
                name = String.Format("{0}.{1}", parentPath, prop.Name)
            End If
            ' An array property wraps its path in brackets, e.g. Lines gives "[Lines]" for scalar
            ' elements or "[Lines].Qty" for object elements.
            If (prop.PropertyType.IsArray()) Then
                Dim elementType = prop.PropertyType.GetElementType()
                If IsObjectType(elementType) Then
                    AddPropertyDefs(baseList, String.Format("[{0}]", name), elementType, depth + 1)
                Else
                    baseList.Add(String.Format("[{0}]", name), elementType)
                End If
            ElseIf (IsObjectType(prop.PropertyType())) Then
                AddPropertyDefs(baseList, name, prop.PropertyType, depth + 1)
            Else
                'the same property may be defined for multiple tables in a db query. 
                If (Not baseList.ContainsKey(name)) Then
                    baseList.Add(name, prop.PropertyType)
                Else
                    ' Counts the name itself plus earlier suffixed copies to pick the next
                    ' ordinal. Trace: "Id" exists, count 1, adds "Id[2]"; a third Id finds "Id"
                    ' and "Id[2]", count 2, adds "Id[3]".
                    Dim searchValues = (From pname In baseList.Keys Where pname.Equals(name) OrElse pname.StartsWith(name & "[", StringComparison.Ordinal)).Select(Function(k) k)
                    Dim ord = searchValues.Count() + 1
                    baseList.Add(String.Format("{0}[{1}]", name, ord), prop.PropertyType)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Copies writable properties by name from Source into Destination, starting at depth 1 with no
    ''' visited types. Destination is ByRef because a collection destination is replaced by a new
    ''' collection rather than filled.
    ''' </summary>
    Public Shared Sub Clone(ByRef Destination As Object, ByVal Source As Object)
        CloneObjectMember(Destination, Source, 1, New List(Of String))
    End Sub

    ''' <summary>
    ''' Collections are recognized partly by name: any generic type whose full name contains "list"
    ''' or "collection" (case-insensitive), so every type in System.Collections.Generic, including
    ''' dictionaries, counts.
    ''' </summary>
    Public Shared Function IsArray(ByVal ItemType As Type) As Boolean
        If ItemType.IsArray Then
            Return True
        ElseIf ((ItemType.IsGenericType) AndAlso ((ItemType.FullName.ToLower.IndexOf("list") <> -1) OrElse (ItemType.FullName.ToLower.IndexOf("collection") <> -1))) Then
            Return True
        ElseIf (ItemType.FullName.ToLower.IndexOf("table") <> -1) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Checked in order, so a collection with a public Count property counts as GenericList even if
    ''' it also has Rows. Arrays expose Count only through an interface, so GetProperty finds none
    ''' and they fall through to Array.
    ''' </summary>
    Public Shared Function GetArrayType(ByVal ItemType As Type) As ArrayTypeDef
        If (Not Objects.IsArray(ItemType)) Then
            Return ArrayTypeDef.None
        ElseIf ItemType.GetProperty("Count") IsNot Nothing Then
            Return ArrayTypeDef.GenericList
        ElseIf ItemType.GetProperty("Rows") IsNot Nothing Then
            Return ArrayTypeDef.DataTable
        Else
            Return ArrayTypeDef.Array
        End If
    End Function

    ''' <summary>
    ''' Recursive worker behind Clone. LoadedTypes holds the full names of source types already
    ''' entered on this path, so a value whose type was seen before is not cloned again and
    ''' reference cycles end.
    ''' </summary>
    Private Shared Sub CloneObjectMember(ByRef Destination As Object, ByVal SourceObject As Object, ByVal RecursiveCount As Integer, ByVal LoadedTypes As List(Of String))
        If (RecursiveCount > 10) Then
            Exit Sub
        End If

        ' A Nothing destination copies nothing.
        If (Not Destination Is Nothing) Then
            If (Not LoadedTypes.Contains(SourceObject.GetType.FullName)) Then
                LoadedTypes.Add(SourceObject.GetType.FullName)
            End If
            ' Destination properties of any visibility are listed, but the source is looked up
            ' with a public-only GetProperty, so a property is copied only when the source has a
            ' public one of the same name.
            Dim properties As PropertyInfo() = Destination.GetType.GetProperties(System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.NonPublic)

            For Each [property] As PropertyInfo In properties
                If [property].CanWrite Then
                    If (SourceObject.GetType.GetProperty([property].Name) IsNot Nothing) Then
                        ' Also catches indexers such as Item on a collection type whose element
                        ' type derives directly from Object; these are routed to collection
                        ' copying rather than copied one value at a time.
                        If (Objects.IsArray([property].PropertyType)) OrElse (Objects.IsArray([property].DeclaringType) AndAlso ([property].PropertyType.BaseType.FullName = "System.Object")) Then
                            'this property will be treated as an array
                            If ((RecursiveCount = 1) AndAlso (Objects.IsArray(Destination.GetType))) Then
                                Destination = LoadArrayItems(SourceObject, RecursiveCount, LoadedTypes, SourceObject.GetType)
                            Else
                                Dim originalValue As Object
                                Try
                                    ' A getter that throws skips this property instead of ending
                                    ' the copy.
                                    originalValue = SourceObject.GetType.GetProperty([property].Name).GetValue(SourceObject, Nothing)
                                Catch ex As Exception
                                    Continue For
                                End Try
                                [property].SetValue(Destination, LoadArrayItems(originalValue, RecursiveCount, LoadedTypes, [property].PropertyType), Nothing)
                            End If
                        Else
                            Dim originalValue As Object
                            Try
                                originalValue = SourceObject.GetType.GetProperty([property].Name).GetValue(SourceObject, Nothing)
                            Catch ex As Exception
                                Continue For
                            End Try
                            ' A Nothing source value leaves the destination's current value in
                            ' place.
                            If originalValue IsNot Nothing Then
                                ' Strings, numbers, dates and enums have a non-Object TypeCode and
                                ' are assigned directly; anything else, structures included, gets
                                ' a new instance of the declared property type filled by
                                ' recursion, unless its type was already visited.
                                If Convert.GetTypeCode(originalValue) = TypeCode.Object Then
                                    If (Not LoadedTypes.Contains(originalValue.GetType.FullName)) Then
                                        Dim iObject As Object = GetObjectFromType([property].PropertyType)
                                        Objects.CloneObjectMember(iObject, originalValue, RecursiveCount + 1, LoadedTypes)
                                        [property].SetValue(Destination, iObject, Nothing)
                                    End If
                                Else
                                    [property].SetValue(Destination, originalValue, Nothing)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds a copy of a collection for ListType. Returns Nothing when the element type was
    ''' already visited, and returns Nothing on any exception, so the caller then writes Nothing
    ''' into the property.
    ''' </summary>
    Private Shared Function LoadArrayItems(ByVal SourceObject As Object, ByVal RecursiveCount As Integer, ByVal LoadedTypes As List(Of String), ByVal ListType As Type) As Object
        Try
            Dim ReturnArray As Object = GetObjectFromType(ListType)
            ' Guard against cycles through lists: a list whose generic element type is already in
            ' LoadedTypes is not copied at all.
            If (Objects.GetArrayType(SourceObject.GetType) = Objects.ArrayTypeDef.GenericList AndAlso SourceObject.Count > 0) Then
                If LoadedTypes.Contains(SourceObject.GetType.GetGenericArguments()(0).FullName) Then
                    Return Nothing
                End If
            End If

            Select Case Objects.GetArrayType(SourceObject.GetType)
                Case Objects.ArrayTypeDef.GenericList
                    ' Each item is cloned with its own copy of LoadedTypes, so types seen inside
                    ' one item don't block its siblings. Items use their runtime type, so derived
                    ' items stay derived.
                    For i As Integer = 0 To SourceObject.Count - 1
                        Dim RValue As Object = GetObjectFromType(SourceObject.Item(i).GetType)
                        Dim RListValues As New List(Of String)
                        For Each item In LoadedTypes
                            RListValues.Add(item)
                        Next
                        CloneObjectMember(RValue, SourceObject.Item(i), RecursiveCount + 1, RListValues)
                        ReturnArray.Add(RValue)
                    Next
                ' Tables are copied whole with DataTable.Copy, schema and rows included.
                Case Objects.ArrayTypeDef.DataTable, Objects.ArrayTypeDef.None
                    ReturnArray = DirectCast(SourceObject, DataTable).Copy()

                Case Objects.ArrayTypeDef.Array
                    ' The result array uses ListType's element type and the source length; Nothing
                    ' elements and scalars are copied as they are, objects are cloned.
                    ReturnArray = Array.CreateInstance(ListType.GetElementType, SourceObject.Length)
                    For i As Integer = 0 To UBound(SourceObject)
                        If SourceObject(i) Is Nothing OrElse Convert.GetTypeCode(SourceObject(i)) <> TypeCode.Object Then
                            ReturnArray(i) = SourceObject(i)
                            Continue For
                        End If
                        Dim RValue As Object = GetObjectFromType(SourceObject(i).GetType)
                        Dim RListValues As New List(Of String)
                        For Each item In LoadedTypes
                            RListValues.Add(item)
                        Next
                        CloneObjectMember(RValue, SourceObject(i), RecursiveCount + 1, RListValues)
                        ReturnArray(i) = RValue
                    Next
            End Select
            Return ReturnArray
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Produces element markup for an object's shape: scalar properties carry their type name, not
    ''' their value. Nothing gives an empty string.
    ''' </summary>
    Public Shared Function GetObjectXMLDefinition(ByVal SourceObject As Object) As String
        If SourceObject Is Nothing Then Return String.Empty
        Return GetXMLCode(SourceObject, 1, String.Empty, New Dictionary(Of String, Integer), True)
    End Function

    ''' <summary>
    ''' Shared XML writer for definitions (DefinitionOnly) and data. LoadedTypes maps each type's
    ''' full name to the first depth it appeared at, and the walk stops past depth 10.
    ''' </summary>
    Private Shared Function GetXMLCode(ByVal SourceObject As Object, ByVal RecursiveCount As Integer, ByVal BaseListName As String, ByRef LoadedTypes As System.Collections.Generic.Dictionary(Of String, Integer), ByVal DefinitionOnly As Boolean) As String
        Dim returnValue As New System.Text.StringBuilder()
        If RecursiveCount > 10 Then Return String.Empty
        If SourceObject Is Nothing Then Return String.Empty
        ' A value with a non-Object TypeCode becomes a single VALUE element at the end of this
        ' method.
        If Convert.GetTypeCode(SourceObject) = TypeCode.Object Then
            If Objects.IsArray(SourceObject.GetType) Then
                returnValue.AppendLine(GetArrayXML(SourceObject, RecursiveCount, BaseListName, Text.ClearString(SourceObject.GetType.Name), LoadedTypes, DefinitionOnly))
            Else
                ' A type may repeat at its first depth, so sibling list items all render, but is
                ' skipped deeper. Trace: Order at depth 1, its Customer at 2, Customer.LastOrder
                ' of type Order at 3 is greater than 1, so that branch returns empty and is
                ' omitted.
                If (Not LoadedTypes.ContainsKey(SourceObject.GetType.FullName)) Then
                    LoadedTypes.Add(SourceObject.GetType.FullName, RecursiveCount)   'the type is loaded once per recursive level
                ElseIf (RecursiveCount > LoadedTypes.Item(SourceObject.GetType.FullName)) Then
                    Return String.Empty
                End If
                Dim properties As PropertyInfo() = SourceObject.GetType.GetProperties(System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.NonPublic)
                For Each [property] As PropertyInfo In properties
                    ' Only writable properties are written, which keeps computed read-only
                    ' properties out of the output; getter exceptions and Nothing values are
                    ' skipped silently.
                    If ([property].CanWrite) Then
                        Dim originalValue As Object
                        Try
                            originalValue = [property].GetValue(SourceObject, Nothing)
                        Catch ex As Exception
                            Continue For
                        End Try
                        If originalValue IsNot Nothing Then
                            ' A collection property recurses with the property name as
                            ' BaseListName, so GetArrayXML wraps its items in an element named
                            ' after the property.
                            If Objects.IsArray(originalValue.GetType) Then
                                Dim tmp = GetXMLCode(originalValue, RecursiveCount + 1, [property].Name, LoadedTypes, DefinitionOnly)
                                If (Not String.IsNullOrWhiteSpace(tmp)) Then returnValue.Append(tmp)
                            ElseIf Convert.GetTypeCode(originalValue) = TypeCode.Object Then
                                Dim tmp = GetXMLCode(originalValue, RecursiveCount + 1, String.Empty, LoadedTypes, DefinitionOnly)
                                If (Not String.IsNullOrWhiteSpace(tmp)) Then
                                    returnValue.AppendFormat("<{0}>", [property].Name)
                                    returnValue.AppendLine()
                                    returnValue.Append(tmp)
                                    returnValue.AppendFormat("</{0}>", [property].Name)
                                    returnValue.AppendLine()
                                End If
                            Else
                                ' Scalars go inside CDATA with < and > replaced by entities;
                                ' definition mode writes the declared type name, e.g. Age gives
                                ' Int32.
                                If DefinitionOnly Then
                                    returnValue.AppendFormat("<{0}><![CDATA[{1}]]></{2}>", [property].Name, ReplaceTags([property].PropertyType.Name), [property].Name)
                                Else
                                    returnValue.AppendFormat("<{0}><![CDATA[{1}]]></{2}>", [property].Name, ReplaceTags(originalValue), [property].Name)
                                End If
                                returnValue.AppendLine()
                            End If
                        End If
                    End If
                Next
            End If
        Else
            ' Data mode converts with the invariant culture, so numbers and dates don't depend on
            ' the server's locale.
            If DefinitionOnly Then
                returnValue.AppendFormat("<VALUE><![CDATA[{0}]]></VALUE>", ReplaceTags(SourceObject.GetType.Name))
            Else
                returnValue.AppendFormat("<VALUE><![CDATA[{0}]]></VALUE>", ReplaceTags(Convert.ChangeType(SourceObject, GetType(String), CultureInfo.InvariantCulture)))
            End If
        End If
        Return returnValue.ToString
    End Function

    ''' <summary>
    ''' Writes a collection's items as elements named after itemName, inside an optional
    ''' BaseListName wrapper. Definition mode writes only the first item or row; data mode numbers
    ''' them itemName_1, itemName_2 and so on.
    ''' </summary>
    Private Shared Function GetArrayXML(ByVal SourceObject As Object, ByVal RecursiveCount As Integer, ByVal BaseListName As String, ByVal itemName As String, ByRef LoadedTypes As System.Collections.Generic.Dictionary(Of String, Integer), ByVal DefinitionOnly As Boolean) As String
        Dim returnValue As New StringBuilder
        If (Not String.IsNullOrEmpty(BaseListName)) Then
            returnValue.AppendFormat("<{0}>", BaseListName)
            returnValue.AppendLine("")
        End If
        Try
            Select Case Objects.GetArrayType(SourceObject.GetType)
                Case Objects.ArrayTypeDef.GenericList
                    ' If the first item's type was already seen at a shallower depth, the whole
                    ' list is dropped, wrapper included, so a back reference such as
                    ' Customer.Orders under an Order root produces nothing.
                    If SourceObject.Count > 0 AndAlso SourceObject.item(0) IsNot Nothing AndAlso LoadedTypes.ContainsKey(SourceObject.item(0).GetType.FullName) AndAlso RecursiveCount > LoadedTypes(SourceObject.item(0).GetType.FullName) Then Return String.Empty
                    If SourceObject.Count > 0 Then
                        For i As Integer = 0 To SourceObject.Count - 1
                            Dim tmp = GetXMLCode(SourceObject.item(i), RecursiveCount + 1, String.Empty, LoadedTypes, DefinitionOnly)
                            ' GetXMLCode returns a string even when empty, so each list item is
                            ' wrapped; the array branch below skips items with empty output.
                            If (tmp IsNot Nothing) Then
                                If DefinitionOnly Then
                                    returnValue.AppendFormat("<{0}>", itemName)
                                    returnValue.AppendLine()
                                    returnValue.Append(tmp)
                                    returnValue.AppendFormat("</{0}>", itemName)
                                    returnValue.AppendLine()
                                    'because it's a definition, only need one entry...
                                    Exit For
                                Else
                                    returnValue.AppendFormat("<{0}_{1}>", itemName, i + 1)
                                    returnValue.AppendLine()
                                    returnValue.Append(tmp)
                                    returnValue.AppendFormat("</{0}_{1}>", itemName, i + 1)
                                    returnValue.AppendLine()
                                End If
                            End If
                        Next
                    End If
                ' DataTable rows write one element per column, named after the column, with values
                ' taken by column name.
                Case Objects.ArrayTypeDef.DataTable
                    If SourceObject.Rows.Count > 0 Then
                        Dim rowCounter As Integer = 1
                        For Each DS As DataRow In SourceObject.Rows
                            If (DefinitionOnly) Then
                                returnValue.AppendFormat("<{0}>", itemName)
                                returnValue.AppendLine()
                                For Each column As DataColumn In SourceObject.Columns
                                    If (DefinitionOnly) Then
                                        ' Column types come from the first row's values, so a
                                        ' DBNull in that row is described as DBNull.
                                        returnValue.AppendFormat("<{0}><![CDATA[{1}]]></{2}>", column.ColumnName, DS(column.ColumnName).GetType.Name, column.ColumnName)
                                    Else
                                        returnValue.AppendFormat("<{0}><![CDATA[{1}]]></{2}>", column.ColumnName, DS(column.ColumnName), column.ColumnName)
                                    End If
                                    returnValue.AppendLine("")
                                Next
                                returnValue.AppendFormat("</{0}>", itemName)

                                'because it's a definition, only one node will be necessary
                                Exit For
                            Else
                                returnValue.AppendFormat("<{0}_{1}>", itemName, rowCounter)
                                returnValue.AppendLine()
                                For Each column As DataColumn In SourceObject.Columns
                                    If (DefinitionOnly) Then
                                        returnValue.AppendFormat("<{0}><![CDATA[{1}]]></{2}>", column.ColumnName, DS(column.ColumnName).GetType.Name, column.ColumnName)
                                    Else
                                        returnValue.AppendFormat("<{0}><![CDATA[{1}]]></{2}>", column.ColumnName, DS(column.ColumnName), column.ColumnName)
                                    End If
                                    returnValue.AppendLine("")
                                Next
                                returnValue.AppendFormat("</{0}_{1}>", itemName, rowCounter)
                            End If
                            rowCounter += 1
                        Next
                    End If
                Case Objects.ArrayTypeDef.Array
                    If SourceObject.Length > 0 Then
                        For i As Integer = 0 To SourceObject.Length - 1
                            Dim tmp = GetXMLCode(SourceObject(i), RecursiveCount + 1, String.Empty, LoadedTypes, DefinitionOnly)
                            ' Skipped items still use up their number. Trace: an array with
                            ' Nothing at index 0 and an object at 1 gives only itemName_2.
                            If (Not String.IsNullOrWhiteSpace(tmp)) Then
                                If DefinitionOnly Then
                                    returnValue.AppendFormat("<{0}>", itemName)
                                    returnValue.AppendLine()
                                    returnValue.Append(tmp)
                                    returnValue.AppendFormat("</{0}>", itemName)
                                    returnValue.AppendLine()
                                    'because it's a definition, only need one entry...
                                    Exit For
                                Else
                                    returnValue.AppendFormat("<{0}_{1}>", itemName, i + 1)
                                    returnValue.AppendLine()
                                    returnValue.Append(tmp)
                                    returnValue.AppendFormat("</{0}_{1}>", itemName, i + 1)
                                    returnValue.AppendLine()
                                End If
                            End If
                        Next
                    End If
                ' A type that is not a collection produces no output.
                Case Else
                    Return String.Empty
            End Select
        Catch ex As Exception
            Return String.Empty
        End Try
        If (Not String.IsNullOrEmpty(BaseListName)) Then
            returnValue.AppendFormat("</{0}>", BaseListName)
            returnValue.AppendLine("")
        End If
        Return returnValue.ToString
    End Function

    ''' <summary>
    ''' Turns a value into a string for a SettingsSerializeAs mode; Nothing gives an empty string
    ''' and an unhandled mode gives Nothing.
    ''' </summary>
    Public Shared Function ConvertObjectToString(ByVal SourceObject As Object, ByVal serializeAs As SettingsSerializeAs) As String
        If SourceObject Is Nothing Then Return String.Empty

        Dim type As Type = SourceObject.GetType()

        ' ProviderSpecific uses String for strings and primitives and Xml otherwise, the same rule
        ' GetObjectFromString applies, so a value written here reads back there.
        If ((serializeAs = SettingsSerializeAs.ProviderSpecific) AndAlso
            ((type Is GetType(String)) OrElse type.IsPrimitive)) Then
            serializeAs = SettingsSerializeAs.String
        ElseIf (serializeAs = SettingsSerializeAs.ProviderSpecific) Then
            serializeAs = SettingsSerializeAs.Xml
        End If

        Select Case serializeAs
            Case SettingsSerializeAs.String
                Dim converter As TypeConverter = TypeDescriptor.GetConverter(type)
                ' The converter must work both ways so the string can be read back, otherwise
                ' ArgumentException is thrown. Example: an Integer 42 gives "42" through
                ' Int32Converter.
                If (Not (converter) Is Nothing) AndAlso (converter.CanConvertTo(GetType(String))) AndAlso (converter.CanConvertFrom(GetType(String))) Then
                    Return converter.ConvertToString(SourceObject)
                Else
                    Throw New ArgumentException("Unable to convert type " + type.ToString + " to string", "type")
                End If
            Case SettingsSerializeAs.Binary
                ' The binary form is the BinaryFormatter stream encoded as Base64 so it fits in a
                ' string.
                Dim stream As New MemoryStream()
                Try
                    Dim binSerializer As New BinaryFormatter()
                    binSerializer.Serialize(stream, SourceObject)
                    Return Convert.ToBase64String(stream.ToArray)
                Finally
                    stream.Close()
                End Try
            Case SettingsSerializeAs.Xml
                ' XmlSerializer writes to an invariant-culture StringWriter, so numbers and dates
                ' don't vary with the current culture.
                Dim stringWriter As New StringWriter(CultureInfo.InvariantCulture)
                Dim xser As New XmlSerializer(type)
                xser.Serialize(stringWriter, SourceObject)
                Return stringWriter.ToString()
            Case Else
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Reverse of ConvertObjectToString(Object, SettingsSerializeAs). Returns Nothing for Nothing
    ''' or empty input unless the target is String, which gets the input back as is.
    ''' </summary>
    Public Shared Function GetObjectFromString(ByVal ObjectType As System.Type, ByVal SerializeAs As SettingsSerializeAs, ByVal SerializedValue As String) As Object
        Dim bytez As Byte()
        ' For a String target, empty input or String mode skips conversion, so "" stays "" and
        ' does not become Nothing.
        If ((ObjectType Is GetType(String)) AndAlso
            ((SerializedValue Is Nothing) OrElse (SerializedValue.Length < 1) OrElse (SerializeAs = SettingsSerializeAs.[String]))) Then
            Return SerializedValue
        End If
        If ((SerializedValue Is Nothing) OrElse (SerializedValue.Length < 1)) Then
            Return Nothing
        End If
        ' Same ProviderSpecific rule as the writer. Example: Integer with "42" resolves to String
        ' mode and Int32Converter returns 42.
        If (SerializeAs = SettingsSerializeAs.ProviderSpecific) Then
            If ((ObjectType Is GetType(String)) OrElse ObjectType.IsPrimitive) Then
                SerializeAs = SettingsSerializeAs.String
            Else
                SerializeAs = SettingsSerializeAs.Xml
            End If
        End If
        Select Case SerializeAs
            ' Input must be Base64 of a BinaryFormatter stream; bad Base64 throws FormatException
            ' to the caller.
            Case SettingsSerializeAs.Binary
                bytez = Convert.FromBase64String(SerializedValue)
                Dim stream As MemoryStream = Nothing
                stream = New MemoryStream(bytez)
                stream.Position = 0
                Dim objDeSerial As New BinaryFormatter
                Dim result = objDeSerial.Deserialize(stream)
                If (Not (stream) Is Nothing) Then
                    stream.Close()
                End If
                Return result
            Case SettingsSerializeAs.Xml
                Dim stringReader As New StringReader(SerializedValue)
                Dim xser As New XmlSerializer(ObjectType)
                Return xser.Deserialize(stringReader)
            Case SettingsSerializeAs.[String]
                ' Requires a two-way converter, matching the writer's rule, else
                ' ArgumentException.
                Dim converter As TypeConverter = TypeDescriptor.GetConverter(ObjectType)
                If ((Not (converter) Is Nothing) AndAlso
                    (converter.CanConvertTo(GetType(String))) AndAlso
                    (converter.CanConvertFrom(GetType(String)))) Then
                    Return converter.ConvertFromString(SerializedValue)
                End If
                Throw New ArgumentException("Unable to convert type: " + ObjectType.ToString + " from string", "type")
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' DataContractSerializer output as text. The arguments keep the item limit at Integer.MaxValue
    ''' and turn on preserveObjectReferences, so shared references and cycles are written once with
    ''' Id/Ref attributes.
    ''' </summary>
    Public Shared Function ConvertObjectToString(ByVal SourceObject As Object) As String
        If SourceObject Is Nothing Then Return String.Empty
        Dim MS As New MemoryStream()
        Dim ds As New System.Runtime.Serialization.DataContractSerializer(SourceObject.GetType, Nothing, Integer.MaxValue, False, True, Nothing)
        ds.WriteObject(MS, SourceObject)
        MS.Position = 0
        Dim sr As New StreamReader(MS)
        Return sr.ReadToEnd()
    End Function

    ''' <summary>
    ''' Reads text written by ConvertObjectToString(Object) with the same serializer settings, so
    ''' Id/Ref references resolve back to shared instances.
    ''' </summary>
    Public Shared Function GetObjectFromString(ByVal ObjectType As System.Type, ByVal SerializedValue As String) As Object
        Dim xmlMs As New MemoryStream
        Dim SerializedBytes = New UTF8Encoding().GetBytes(SerializedValue)
        xmlMs.Write(SerializedBytes, 0, SerializedBytes.Length)
        xmlMs.Position = 0
        Dim quotas As New XmlDictionaryReaderQuotas()
        ' No string in the document can be longer than the whole document, so setting the limit to
        ' its byte length lets any single value through.
        quotas.MaxStringContentLength = SerializedBytes.Length

        Dim reader As XmlDictionaryReader = XmlDictionaryReader.CreateTextReader(xmlMs, quotas)
        Dim ds As New System.Runtime.Serialization.DataContractSerializer(ObjectType, Nothing, Integer.MaxValue, False, True, Nothing)
        ' verifyObjectName True means the root element must match ObjectType's data contract name
        ' and namespace, or ReadObject throws.
        Dim retObject = ds.ReadObject(reader, True)
        reader.Close()
        xmlMs.Close()
        Return retObject
    End Function

    ''' <summary>
    ''' Writes data XML whose root element name is BaseListName or one derived from the type;
    ''' Nothing gives an empty string.
    ''' </summary>
    Public Shared Function ConvertObjectToXML(ByVal SourceObject As Object, Optional ByVal BaseListName As String = Nothing) As String
        BaseListName = If(BaseListName, String.Empty)

        If SourceObject Is Nothing Then Return String.Empty

        ' Dictionaries are detected by name and flattened to one element per key, with keys turned
        ' to strings via ToString.
        If SourceObject.GetType.FullName.ToLower.IndexOf("dictionary") <> -1 Then
            Dim nameValues As New Dictionary(Of String, Object)
            For Each entry As DictionaryEntry In DirectCast(SourceObject, IDictionary)
                nameValues.Add(entry.Key.ToString, entry.Value)
            Next
            Return ConvertNameValueToString(nameValues, BaseListName)
        End If

        ' Scalars become a single VALUE element; BaseListName has no effect for them.
        If (Convert.GetTypeCode(SourceObject) <> TypeCode.Object) Then
            Return GetXMLCode(SourceObject, 1, BaseListName, New Dictionary(Of String, Integer), False)
        Else
            Dim returnValue As New StringBuilder
            ' The default root name is the base type's full name, or the type's own full name when
            ' it derives directly from Object; any name containing "List" becomes ObjectList.
            ' Example: Customer inheriting Person gives the full name of Person.
            If String.IsNullOrWhiteSpace(BaseListName) Then
                Dim tmpListName As String = String.Empty
                If SourceObject.GetType.BaseType IsNot Nothing AndAlso
                    (Not String.IsNullOrEmpty(SourceObject.GetType.BaseType.FullName)) AndAlso
                    (Not SourceObject.GetType.BaseType.FullName.ToString = "System.Object") Then
                    tmpListName = SourceObject.GetType.BaseType.FullName
                Else
                    tmpListName = SourceObject.GetType.FullName
                End If
                If tmpListName.Contains("List") Then
                    tmpListName = "ObjectList"
                End If
                BaseListName = tmpListName
            End If
            ' Collections are not wrapped here because GetArrayXML already wraps them in
            ' BaseListName; objects need the root because GetXMLCode writes only their property
            ' elements.
            Dim wrapRoot As Boolean = Not Objects.IsArray(SourceObject.GetType)
            If wrapRoot Then returnValue.AppendFormat("<{0}>", BaseListName).AppendLine()
            returnValue.AppendLine(GetXMLCode(SourceObject, 1, BaseListName, New Dictionary(Of String, Integer), False))
            If wrapRoot Then returnValue.AppendFormat("</{0}>", BaseListName).AppendLine()
            Return returnValue.ToString
        End If
    End Function

    ''' <summary>
    ''' Writes each entry as an element named after its key, with text content and no CDATA; Nothing
    ''' values become empty text. Example: root R with a="x&lt;y" gives
    ''' &lt;R&gt;&lt;a&gt;x&amp;lt;y&lt;/a&gt;&lt;/R&gt;.
    ''' </summary>
    Private Shared Function ConvertNameValueToString(ByVal Values As Dictionary(Of String, Object), ByVal RootName As String) As String
        Dim returnValue As String = Nothing
        If Values Is Nothing Then Return returnValue
        Dim nodes As New StringBuilder
        nodes.AppendFormat("<{0}>", RootName)
        For Each key As String In Values.Keys
            ' Ampersands are escaped before ReplaceTags; in the other order the & of "&lt;" would
            ' be escaped again into "&amp;lt;".
            nodes.AppendFormat("<{0}>{1}</{2}>", key, ReplaceTags(Convert.ToString(Values.Item(key)).Replace("&", "&amp;")), key)
        Next
        nodes.AppendFormat("</{0}>", RootName)
        returnValue = nodes.ToString
        Return returnValue
    End Function

    ''' <summary>
    ''' Fills DestinationObject from XML in ConvertObjectToXML's layout: properties matched by
    ''' element name, collection items read by position. ByRef because scalars, arrays and tables
    ''' are replaced, not filled.
    ''' </summary>
    Public Shared Sub PopulateObjectFromXML(ByRef DestinationObject As Object, ByVal XMLValues As String)
        If (DestinationObject.GetType().FullName.ToLower().IndexOf("dictionary") <> -1) Then
            LoadDictionaryfromXML(DestinationObject, XMLValues)
            Return
        End If

        ' Scalars first try converting the raw text directly, e.g. "42" into an Integer; a String
        ' destination given a VALUE element skips this so it gets the element's text, not the
        ' markup. A failed conversion is logged and the text is then parsed as XML.
        If (Not IsObjectType(DestinationObject.GetType())) AndAlso Not (TypeOf DestinationObject Is String AndAlso XMLValues IsNot Nothing AndAlso XMLValues.StartsWith("<VALUE>", StringComparison.Ordinal)) Then
            Try
                DestinationObject = Convert.ChangeType(XMLValues, DestinationObject.GetType(), CultureInfo.InvariantCulture)
                Exit Sub
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "PopulateObjectFromXML", ex.ToString, EventCodes.CantChangeObjectName)
            End Try
        End If
        Dim xmlDocument As New XmlDocument()
        ' With no resolver, loading doesn't fetch external DTDs or entities.
        xmlDocument.XmlResolver = Nothing

        xmlDocument.LoadXml(XMLValues)
        ' The first top-level node is taken as the root, so the text must begin with the root
        ' element rather than a declaration or comment.
        Dim values = xmlDocument.ChildNodes.Item(0)
        ' Scalar destinations take the root's text; a Nothing destination is treated as a String.
        ' Example: <VALUE><![CDATA[abc]]></VALUE> gives "abc".
        If (Convert.GetTypeCode(DestinationObject) <> TypeCode.Object) Then
            If (DestinationObject Is Nothing) Then
                DestinationObject = String.Empty
            End If
            DestinationObject = Convert.ChangeType(values.InnerText, DestinationObject.GetType(), CultureInfo.InvariantCulture)
            Exit Sub
        End If

        If Objects.IsArray(DestinationObject.GetType) Then
            Select Case Objects.GetArrayType(DestinationObject.GetType)
                Case Objects.ArrayTypeDef.Array
                    Dim arrayType As Type = DestinationObject.GetType().GetElementType()

                    ' A new array sized to the number of child elements replaces the old one, with
                    ' each element created from the array's element type.
                    DestinationObject = Array.CreateInstance(arrayType, values.ChildNodes.Count)
                    For i As Integer = 0 To values.ChildNodes.Count - 1
                        DestinationObject(i) = GetObjectFromType(arrayType)
                        ' An item element with exactly one child, such as the text of a scalar
                        ' item, passes its inner XML; otherwise the outer XML keeps the item
                        ' element as the root so its property children are matched.
                        If (values.ChildNodes.Item(i).ChildNodes.Count = 1) Then
                            PopulateObjectFromXML(DestinationObject(i), values.ChildNodes.Item(i).InnerXml)
                        Else
                            PopulateObjectFromXML(DestinationObject(i), values.ChildNodes.Item(i).OuterXml)
                        End If
                    Next
                Case Objects.ArrayTypeDef.DataTable
                    'this don't seem to be working w/out a datatypes
                    Dim table As DataTable = New DataTable
                    If (values.ChildNodes.Count > 0) Then
                        For i As Integer = 0 To values.ChildNodes.Item(0).ChildNodes.Count - 1
                            table.Columns.Add(New DataColumn(values.ChildNodes.Item(0).ChildNodes.Item(i).Name))
                        Next
                        For i As Integer = 0 To values.ChildNodes.Count - 1
                            Dim dr As DataRow
                            dr = table.NewRow()
                            For j As Integer = 0 To values.ChildNodes.Item(i).ChildNodes.Count - 1
                                dr(j) = values.ChildNodes.Item(i).ChildNodes.Item(j).InnerText
                            Next
                            table.Rows.Add(dr)
                        Next
                    End If
                    DestinationObject = table

                Case Objects.ArrayTypeDef.GenericList
                    ' Items are appended to the existing list, which is not cleared first, and are
                    ' built from its first generic argument.
                    For i As Integer = 0 To values.ChildNodes.Count - 1
                        Dim itemObj As Object = GetObjectFromType(DestinationObject.GetType.GetGenericArguments()(0))
                        If (values.ChildNodes.Item(i).ChildNodes.Count = 1) Then
                            PopulateObjectFromXML(itemObj, values.ChildNodes.Item(i).InnerXml)
                        Else
                            PopulateObjectFromXML(itemObj, values.ChildNodes.Item(i).OuterXml)
                        End If
                        DirectCast(DestinationObject, IList).Add(itemObj)
                    Next
            End Select
        Else
            ' Each child element is matched to a public property by exact, case-sensitive name;
            ' unknown names and read-only properties are ignored.
            For i As Integer = 0 To values.ChildNodes.Count - 1
                Dim property1 As PropertyInfo = DestinationObject.GetType.GetProperty(values.ChildNodes.Item(i).Name)
                If ((property1 IsNot Nothing) AndAlso (property1.CanWrite)) Then
                    Dim PropertyType = GetObjectFromType(property1.PropertyType)
                    Dim tmp As Object = PropertyType
                    If (Convert.GetTypeCode(PropertyType) <> TypeCode.Object) Then
                        ' A blank element still sets the property, to the fresh default built
                        ' above, e.g. 0 for an Integer or "" for a String.
                        If (Not String.IsNullOrWhiteSpace(values.ChildNodes.Item(i).InnerText)) Then
                            ' Enums are parsed by name, case-sensitively; numeric text is accepted
                            ' as well.
                            If tmp.GetType.IsEnum Then
                                tmp = [Enum].Parse(tmp.GetType, values.ChildNodes.Item(i).InnerText)
                            Else
                                tmp = Convert.ChangeType(values.ChildNodes.Item(i).InnerText, tmp.GetType, CultureInfo.InvariantCulture)
                            End If
                        End If
                    Else
                        ' Properties from System.Collections namespaces always pass outer XML so
                        ' the list element stays the root and its children are read as items.
                        If ((values.ChildNodes.Item(i).ChildNodes.Count = 1) AndAlso (Not property1.PropertyType.FullName.ToUpper.Contains("SYSTEM.COLLECTIONS"))) Then
                            PopulateObjectFromXML(tmp, values.ChildNodes.Item(i).InnerXml)
                        Else
                            PopulateObjectFromXML(tmp, values.ChildNodes.Item(i).OuterXml)
                        End If
                    End If
                    property1.SetValue(DestinationObject, tmp, Nothing)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Adds one entry per child of the root, keyed by element name with the element's text as a
    ''' string value. Blank XML adds nothing; a key already in the dictionary makes the late-bound
    ''' Add throw.
    ''' </summary>
    Private Shared Sub LoadDictionaryfromXML(DestinationObject As Object, ByVal XMLData As String)
        If (Not String.IsNullOrWhiteSpace(XMLData)) Then
            Dim xDoc As New XmlDocument
            xDoc.XmlResolver = Nothing

            xDoc.LoadXml(XMLData)
            For Each item As XmlNode In xDoc.ChildNodes.Item(0).ChildNodes
                DestinationObject.Add(item.Name, item.InnerText)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Writes one line per item with fields each followed by ";", the last one included, and values
    ''' unquoted. With AddHeader the first line holds the column names, taken from the first item
    ''' only. Throws when the value isn't a collection.
    ''' </summary>
    Public Shared Function ConvertListToCSV(ByVal SourceObject As Object, ByVal AddHeader As Boolean) As String
        If SourceObject Is Nothing Then Return String.Empty
        Dim returnValue As New StringBuilder
        If Not (Objects.IsArray(SourceObject.GetType)) Then
            Throw New Exception("The provided object must be a list or an array.")
        End If
        Select Case Objects.GetArrayType(SourceObject.GetType)
            Case Objects.ArrayTypeDef.GenericList
                For i As Integer = 0 To CType(SourceObject, IList).Count - 1
                    ' Header and data rows each start with a new visited-type list, so nested
                    ' objects flatten the same way for the header and for each row.
                    If AddHeader And i = 0 Then
                        returnValue.AppendLine(Objects.GetCSVData(CType(SourceObject, IList)(i), 1, True, New List(Of String)))
                    End If
                    returnValue.AppendLine(Objects.GetCSVData(CType(SourceObject, IList)(i), 1, False, New List(Of String)))
                Next

            Case Objects.ArrayTypeDef.DataTable
                Dim rowCounter As Integer = 1
                ' DataTable columns come straight from the table, header names first, then one
                ' line per row.
                For Each DS As DataRow In SourceObject.Rows
                    If (rowCounter = 1) Then
                        If (AddHeader) Then
                            For Each column As DataColumn In SourceObject.Columns
                                returnValue.AppendFormat("{0};", column.ColumnName)
                            Next
                            returnValue.AppendLine("")
                        End If
                    End If

                    For Each column As DataColumn In SourceObject.Columns
                        returnValue.AppendFormat("{0};", DS(column.ColumnName))
                    Next
                    returnValue.AppendLine("")

                    rowCounter += 1
                Next
            Case Objects.ArrayTypeDef.Array
                For i As Integer = 0 To UBound(SourceObject)
                    If AddHeader And i = 0 Then
                        returnValue.AppendLine(Objects.GetCSVData(SourceObject(i), 1, True, New List(Of String)))
                    End If
                    returnValue.AppendLine(Objects.GetCSVData(CType(SourceObject, Array)(i), 1, False, New List(Of String)))
                Next
            Case Else
                Throw New Exception("The provided object must be a list or an array.")
        End Select
        Return returnValue.ToString
    End Function

    ''' <summary>
    ''' Builds one CSV line for a value. Scalars give their type name (header) or ToString (data)
    ''' with no separator, so a List(Of String) with "a" and "b" gives lines "a" and "b" under
    ''' header String.
    ''' </summary>
    Private Shared Function GetCSVData(ByVal SourceObject As Object, ByVal RecursiveCount As Integer, ByVal HeadersOnly As Boolean, ByRef LoadedTypes As List(Of String), Optional PropertyPrefix As String = Nothing) As String
        Dim returnValue As New System.Text.StringBuilder
        If (Not LoadedTypes.Contains(SourceObject.GetType.FullName)) Then
            LoadedTypes.Add(SourceObject.GetType.FullName)
        End If
        PropertyPrefix = If(PropertyPrefix, String.Empty)
        If (Convert.GetTypeCode(SourceObject) <> TypeCode.Object) Then
            'Using this call, CData is not used.
            'In a .csv file it really doesn't make any sense.
            If (HeadersOnly) Then
                Return SourceObject.GetType.Name
            Else
                Return SourceObject.ToString
            End If
        Else
            ' Example with properties returned in this order: Person{Name="Ann", Age=30,
            ' Address{City="Oslo"}} gives header "Name;Age;Address.City;" and row "Ann;30;Oslo;".
            Dim properties As PropertyInfo() = SourceObject.GetType.GetProperties(BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)
            For Each Prop As PropertyInfo In properties
                If (Prop.CanWrite) Then
                    Dim originalValue As Object
                    Try
                        originalValue = Prop.GetValue(SourceObject, Nothing)
                    Catch ex As Exception
                        Continue For
                    End Try
                    If (originalValue IsNot Nothing) Then
                        ' A collection property takes one placeholder column, headed Name.LIST
                        ' with an empty value.
                        If Objects.IsArray(originalValue.GetType) Then
                            If (HeadersOnly) Then
                                returnValue.AppendFormat("{0}.LIST;", Prop.Name)
                            Else
                                returnValue.Append(";")
                            End If
                        ElseIf Convert.GetTypeCode(originalValue) = TypeCode.Object Then
                            ' Nested objects flatten under a dotted prefix; a type already visited
                            ' adds no columns, so a Person.Manager of type Person is left out.
                            If (Not LoadedTypes.Contains(originalValue.GetType.FullName)) Then
                                returnValue.Append(Objects.GetCSVData(originalValue, RecursiveCount + 1, HeadersOnly, LoadedTypes, PropertyPrefix & Prop.Name & "."))
                            End If
                        Else
                            If (HeadersOnly) Then
                                returnValue.AppendFormat("{0};", PropertyPrefix & Prop.Name)
                            Else
                                returnValue.AppendFormat("{0};", originalValue)
                            End If
                        End If
                    Else
                        ' A Nothing value still takes its column: the header has the name, the
                        ' data row an empty field.
                        returnValue.AppendFormat("{0};", If(HeadersOnly, PropertyPrefix & Prop.Name, String.Empty))
                    End If
                End If
            Next
            Return returnValue.ToString
        End If
    End Function

    ''' <summary>
    ''' Builds an empty List(Of itemType) at runtime, e.g. GetType(Integer) gives a new List(Of
    ''' Integer).
    ''' </summary>
    Public Shared Function CreateGenericList(ByVal itemType As Type) As Object
        Dim genericListType As Type = GetType(List(Of)).MakeGenericType(New Type() {itemType})
        Return [Activator].CreateInstance(genericListType)
    End Function

    ''' <summary>
    ''' Returns a fresh default instance of TargetType, or Nothing after logging when every attempt
    ''' fails, so callers must expect Nothing.
    ''' </summary>
    Public Shared Function GetObjectFromType(ByVal TargetType As System.Type) As Object
        Dim returnValue As Object = Nothing
        Try
            If TargetType Is Nothing Then
                Events.Raise(EventTypes.Warning, "Library", "Can't load type (basetype not set)", EventCodes.CantLoadBaseFromType)
                Return Nothing
            End If
            ' Strings start as "" rather than Nothing, so callers can read the TypeCode of the
            ' result.
            If TargetType.FullName.ToUpper = "SYSTEM.STRING" Then
                returnValue = String.Empty
            ElseIf TargetType.IsArray Then
                ' Arrays start with zero length; callers replace them with a sized array.
                returnValue = Array.CreateInstance(TargetType.GetElementType, 0)
            ElseIf TargetType.FullName.ToUpper.Contains("COLLECTIONS.GENERIC") Then
                Dim listItemType As Type = TargetType.GetElementType
                Dim GL As Type = GetType(List(Of)).MakeGenericType(New Type() {listItemType})
                returnValue = GL.GetConstructor(New Type() {}).Invoke(New Object() {})
            ElseIf TargetType.FullName.ToUpper.Contains("NULLABLE") Then
                Dim targetNullableType As Type = TargetType
                If (TargetType.FullName.ToUpper.Contains("NULLABLE")) Then
                    targetNullableType = [Nullable].GetUnderlyingType(TargetType)
                End If
                returnValue = [Activator].CreateInstance([targetNullableType])
            Else
                ' Activator needs a public parameterless constructor; value types always have a
                ' default.
                returnValue = [Activator].CreateInstance(TargetType)
            End If
            If returnValue IsNot Nothing Then Return returnValue
        Catch ex As Exception
            ' When the first attempt throws, the type is logged at Info level and the reflection
            ' path below is tried.
            Events.Raise(EventTypes.Info, "Library.GetObjectFromType", "Type cannot be activated, reflection used: " & TargetType.FullName, EventCodes.CantInternallyInstantiateTypeName)
        End Try
        Try

            ' Value types are built by InvokeMember with CreateInstance, which gives the default
            ' value.
            If (TargetType.IsValueType) Then
                returnValue = TargetType.InvokeMember(String.Empty, BindingFlags.CreateInstance, Type.DefaultBinder, TargetType, Nothing)
            End If
            If returnValue IsNot Nothing Then Return returnValue
            Dim ctorParms As Type() = New Type() {}
            Dim ctorInfo As System.Reflection.ConstructorInfo = TargetType.GetConstructor(ctorParms)
            If ctorInfo IsNot Nothing Then
                returnValue = ctorInfo.Invoke(Nothing)
            Else
                ' Interfaces have no constructor, so a name containing "ilist" gets a List of its
                ' first generic argument, e.g. IList(Of Foo) gives List(Of Foo).
                If TargetType.FullName.ToLower.IndexOf("ilist") <> -1 Then
                    returnValue = CreateGenericList(TargetType.GetGenericArguments()(0))
                ElseIf TargetType.FullName.ToLower.IndexOf("[]") <> -1 Then
                    ' New Object(0) {} has upper bound 0, so this is a one-element Object array.
                    returnValue = New Object(0) {}
                End If
            End If
            If (returnValue IsNot Nothing) Then Return returnValue
            Throw New Exception("Type constructor not found!")
        Catch ex As Exception
            Events.Raise(DrataVia.Monitoring.EventTypes.Warning, "Library.GetObjectFromType", "Can't instantiate type : " & TargetType.FullName, Monitoring.EventCodes.CantInternallyInstantiateTypeName)
        End Try
        Return Nothing
    End Function

    Public Shared Function GetObjectFromType(ByVal TargetType As String) As Object
        Return Objects.GetObjectFromType(Objects.ResolveType(TargetType))
    End Function

    ''' <summary>
    ''' Expects "TypeName, AssemblyName"; parts after the second comma are ignored. Example:
    ''' "Ns.Foo, MyAsm" loads MyAsm by name, then looks up Ns.Foo case-sensitively, giving Nothing
    ''' if it is absent.
    ''' </summary>
    Private Shared Function ResolveType(ByVal TypeFullName As String) As Type
        If TypeFullName.IndexOf(",") = -1 Then
            Events.Raise(EventTypes.Warning, "Library", "Can't load type " & TypeFullName, EventCodes.CantLoadTypeName)
            Return Nothing
        End If
        Dim tName As String = TypeFullName.Split(",")(0).Trim
        Dim assemblyName As String = TypeFullName.Split(",")(1).Trim
        Dim asm As [Assembly] = Nothing
        Try
            asm = [Assembly].Load(assemblyName)
        Catch
            Events.Raise(EventTypes.Warning, "User Provider", "Can't load type " & TypeFullName, EventCodes.CantLoadTypeName)
        End Try
        If asm Is Nothing Then Return Nothing
        Return asm.GetType(tName, False, False)
    End Function

    ''' <summary>
    ''' A new Replacement per call keeps the value object in an instance field that the regex
    ''' callback reads, so concurrent calls don't share it.
    ''' </summary>
    Public Shared Function ReplaceObjectStrs(ByVal ReplaceText As String, ByVal ValueObject As Object) As String
        Dim replacement As New Replacement
        Return replacement.ReplaceObjectStrs(ReplaceText, ValueObject)
    End Function

    Private Class Replacement
        Private _ValueObject As Object
        ''' <summary>
        ''' Replaces each %%...%% token with a member value read from ValueObject; text without "%%"
        ''' is returned unchanged.
        ''' </summary>
        Public Function ReplaceObjectStrs(ByVal ReplaceText As String, ByVal ValueObject As Object) As String
            If ReplaceText.IndexOf("%%") = -1 Then Return ReplaceText
            _ValueObject = ValueObject
            ' Matches "%%", any run of characters other than % and whitespace, then "%%", so
            ' "%%Order.Customer.Name%%" is one token.
            Dim CurlyPattern As String = "%%*[A-Za-z0-9]*[^%\s]*[A-Za-z0-9]*%%"
            Return System.Text.RegularExpressions.Regex.Replace(ReplaceText, CurlyPattern, AddressOf ReplacePattern)
        End Function

        Private Function ReplacePattern(ByVal objMatch As System.Text.RegularExpressions.Match) As String
            Dim propertyName As String = objMatch.ToString
            Return GetObjectPropertyValue(propertyName)
        End Function

        ''' <summary>
        ''' Resolves one token to text; any failure, including a Nothing along the path, logs an
        ''' error and gives "".
        ''' </summary>
        Private Function GetObjectPropertyValue(ByVal pstrPropertyName As String) As String
            Try
                pstrPropertyName = Replace(pstrPropertyName, "%%", "")
                Dim propertyArray As String() = pstrPropertyName.Split(".")
                If _ValueObject Is Nothing Then Return String.Empty
                Dim tmpObj As Object = _ValueObject
                ' The first segment names the root object itself and is skipped. Example:
                ' "%%Order.Customer.Name%%" reads ValueObject.Customer.Name, and "%%Order%%" gives
                ' ValueObject.ToString.
                For i As Integer = 1 To UBound(propertyArray)
                    If tmpObj.GetType.GetField(propertyArray(i)) IsNot Nothing Then
                        tmpObj = tmpObj.GetType.GetField(propertyArray(i)).GetValue(tmpObj)
                    Else
                        ' A segment like "Items(2)" reads the Items property and indexes it
                        ' late-bound with the text inside the parentheses.
                        If propertyArray(i).IndexOf("(") > 0 Then
                            Dim fieldNameAndIndex() As String = propertyArray(i).Split("(")
                            fieldNameAndIndex(1) = fieldNameAndIndex(1).Replace(")", "")
                            'Use the first (or only) index of the field being in this scenario
                            tmpObj = tmpObj.GetType.InvokeMember(fieldNameAndIndex(0), System.Reflection.BindingFlags.GetProperty, Nothing, tmpObj, Nothing)(fieldNameAndIndex(1))
                        Else
                            ' Public fields are tried before this; for properties, a failed lookup
                            ' is retried through the String type's members.
                            Try
                                tmpObj = tmpObj.GetType.InvokeMember(propertyArray(i), System.Reflection.BindingFlags.GetProperty, Nothing, tmpObj, Nothing)
                            Catch ex As Exception
                                tmpObj = GetType(String).InvokeMember(propertyArray(i), System.Reflection.BindingFlags.GetProperty, Nothing, tmpObj, Nothing)
                            End Try
                        End If
                    End If
                Next
                Return tmpObj.ToString
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Context Replacement", ex.ToString, EventCodes.CantLoadTypeName, ex)
            End Try
            Return String.Empty
        End Function
    End Class

    ''' <summary>
    ''' Replaces only &gt; and &lt;; callers needing &amp; escaped must do it first, as
    ''' ConvertNameValueToString does.
    ''' </summary>
    Private Shared Function ReplaceTags(ByVal xmlText As String) As Object
        Return xmlText.Replace(">", "&gt;").Replace("<", "&lt;")
    End Function

    ''' <summary>
    ''' Follows the late-bound parent chain until an object whose base type, not its own type, has
    ''' TargetType's name, e.g. a page class derived from TargetType; Nothing when the chain runs
    ''' out.
    ''' </summary>
    Public Shared Function GetParentObjectByType(ByVal BaseObject As Object, ByVal TargetType As Type) As Object
        Dim currentObject As Object = BaseObject
        While currentObject IsNot Nothing AndAlso Not currentObject.GetType.BaseType.ToString = TargetType.ToString
            currentObject = currentObject.parent
        End While
        Return currentObject
    End Function

    ''' <summary>
    ''' Returns the page header or the enclosing form directly for those two type names; otherwise
    ''' finds controls of the exact named type inside the enclosing form only, not elsewhere on the
    ''' page.
    ''' </summary>
    Public Shared Function ListFormObjectsByType(ByVal BaseObject As Object, ByVal SearchedType As String) As System.Collections.ArrayList
        Dim returnList As New ArrayList
        If (SearchedType = "System.Web.UI.HtmlControls.HtmlHead") Then
            returnList.Add(GetHTMLHead(BaseObject))
            Return returnList
        End If
        If (SearchedType = "System.Web.UI.HtmlControls.HtmlForm") Then
            returnList.Add(GetHTMLForm(BaseObject))
            Return returnList
        End If
        Dim ResultSet As New Dictionary(Of String, Object)
        ' Results are keyed by ClientID so a control is listed once.
        GetChildObjects(GetHTMLForm(BaseObject), ResultSet, SearchedType)
        For Each ResultKey As String In ResultSet.Keys
            returnList.Add(ResultSet.Item(ResultKey))
        Next
        Return returnList
    End Function

    Private Shared Function GetHTMLHead(ByVal BaseObject As Object) As Object
        Dim iForms As HtmlControls.HtmlForm = GetHTMLForm(BaseObject)
        Return iForms.Page.Header
    End Function

    ''' <summary>
    ''' Walks up via parent, which VB late binding resolves case-insensitively to Control.Parent,
    ''' until a control whose exact type is HtmlForm; Nothing if none.
    ''' </summary>
    Private Shared Function GetHTMLForm(ByVal BaseObject As Object) As HtmlControls.HtmlForm
        Dim currentObject As Object = BaseObject
        While (currentObject IsNot Nothing) AndAlso (Not currentObject.GetType.ToString = "System.Web.UI.HtmlControls.HtmlForm")
            currentObject = currentObject.parent
        End While
        Return currentObject
    End Function

    ''' <summary>
    ''' Depth-first search; a matching control is recorded and its own children are not searched.
    ''' </summary>
    Private Shared Sub GetChildObjects(ByVal BaseObject As Object, ByRef ResultDictionary As Dictionary(Of String, Object), ByVal SearchedType As String)
        If BaseObject Is Nothing Then Exit Sub
        If BaseObject.GetType.ToString = SearchedType Then
            If Not ResultDictionary.ContainsKey(BaseObject.ClientID) Then ResultDictionary.Add(BaseObject.ClientID, BaseObject)
        Else
            If Not BaseObject.Controls Is Nothing Then
                If BaseObject.Controls.Count > 0 Then
                    For x As Int16 = 0 To BaseObject.Controls.Count - 1
                        GetChildObjects(BaseObject.Controls(x), ResultDictionary, SearchedType)
                    Next
                End If
            End If
        End If
    End Sub

    Public Shared Function FindParentObject(Of T)(ByVal baseObject As Object, ByVal searchedId As String) As T
        Return Objects.findParent(Of T)(baseObject, searchedId)
    End Function

    ''' <summary>
    ''' Checks baseObject itself first, then each parent. Types must match exactly, so subclasses of
    ''' T don't count; a blank id takes the first of type T, otherwise ids are compared
    ''' case-insensitively.
    ''' </summary>
    Private Shared Function findParent(Of T)(ByVal baseObject As Object, ByVal searchedId As String) As T

        If (baseObject Is Nothing) Then Return Nothing

        If (String.IsNullOrWhiteSpace(searchedId)) And (baseObject.GetType.ToString = GetType(T).ToString) Then
            Return baseObject
        ElseIf (baseObject.GetType.ToString = GetType(T).ToString) AndAlso (baseObject.id.ToString.ToLower = searchedId.ToLower) Then
            Return baseObject
        Else
            If baseObject.parent IsNot Nothing Then
                Return Objects.findParent(Of T)(baseObject.parent, searchedId)
            Else
                Return Nothing
            End If
        End If

    End Function

    Public Shared Function FindChildObject(Of T)(ByVal baseObject As Object, ByVal searchedId As String) As T
        Return Objects.findChild(Of T)(baseObject, searchedId)
    End Function

    ''' <summary>
    ''' Same matching as findParent, then tries FindControl in the current naming container, then
    ''' searches child controls depth-first and returns the first match.
    ''' </summary>
    Private Shared Function findChild(Of T)(ByVal baseObject As Object, ByVal searchedId As String) As T

        If (baseObject Is Nothing) Then Return Nothing

        If (String.IsNullOrWhiteSpace(searchedId)) And (baseObject.GetType.ToString = GetType(T).ToString) Then
            Return baseObject
        ElseIf (baseObject.GetType.ToString = GetType(T).ToString) AndAlso (baseObject.id.ToString.ToLower = searchedId.ToLower) Then
            Return baseObject
        Else
            If (Not String.IsNullOrWhiteSpace(searchedId)) Then
                If (baseObject.FindControl(searchedId) IsNot Nothing) Then
                    If (baseObject.FindControl(searchedId).GetType.ToString = GetType(T).ToString) Then
                        Return baseObject.FindControl(searchedId)
                    End If
                End If
            End If

            If baseObject.Controls IsNot Nothing Then
                If baseObject.Controls.Count > 0 Then
                    For x As Int16 = 0 To baseObject.Controls.Count - 1
                        Dim tmp = Objects.findChild(Of T)(baseObject.Controls(x), searchedId)
                        If (tmp IsNot Nothing) Then
                            Return tmp
                        End If
                    Next
                End If
            End If

        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' True for reference types other than String, such as classes, arrays, lists and DataTable.
    ''' Example: String is false through SimpleTypes; Integer, Guid, DateTime and enums are false as
    ''' value types.
    ''' </summary>
    Public Shared Function IsObjectType(ByVal valueType As System.Type) As Boolean
        Return (Not valueType.IsPrimitive) AndAlso (Convert.GetTypeCode(valueType) = TypeCode.Object) AndAlso (Not valueType.IsValueType) AndAlso (Not Objects.SimpleTypes.Contains(valueType))

    End Function

End Class
