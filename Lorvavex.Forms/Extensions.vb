Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Structs

''' <summary>
''' Helpers on a form's control list and records. The module stands at the root namespace, so every
''' forms part reaches it without an import.
''' </summary>
Public Module Extensions

    ' The key fields that the engine adds to every form, found by the setting that marks them.
    <Runtime.CompilerServices.Extension()>
    Public Function GetIdConfig(configs As IEnumerable(Of ControlConfig)) As ControlConfig
        Return configs?.FirstOrDefault(Function(c) c.IsIdField)
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function GetGUIDConfig(configs As IEnumerable(Of ControlConfig)) As ControlConfig
        Return configs?.FirstOrDefault(Function(c) c.IsGUIDField)
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function GetParentGUIDConfig(configs As IEnumerable(Of ControlConfig)) As ControlConfig
        Return configs?.FirstOrDefault(Function(c) c.IsParentGUIDField)
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function GetUserIdConfig(configs As IEnumerable(Of ControlConfig)) As ControlConfig
        Return configs?.FirstOrDefault(Function(c) c.IsUserIdField)
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function GetWorkflowIdConfig(configs As IEnumerable(Of ControlConfig)) As ControlConfig
        Return configs?.FirstOrDefault(Function(c) c.IsWorkflowId)
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function GetWorkflowSPIdConfig(configs As IEnumerable(Of ControlConfig)) As ControlConfig
        Return configs?.FirstOrDefault(Function(c) c.IsWorkflowSPId)
    End Function

    ''' <summary>
    ''' The field (property) of that name of a form record; Nothing when the record has no such field.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function ObjGetValue(dataObject As IFormsDataObject, fieldName As String) As Object
        Dim prop As Reflection.PropertyInfo = GetField(dataObject, fieldName)
        If prop Is Nothing Then Return Nothing
        Return prop.GetValue(dataObject, Nothing)
    End Function

    ''' <summary>
    ''' Sets the field (property) of that name of a form record, converted to the field's type;
    ''' Nothing, or an empty text for a field that is no text, clears it. A name that is no field of
    ''' the record is ignored.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Sub ObjSetValue(dataObject As IFormsDataObject, fieldName As String, value As Object)
        Dim prop As Reflection.PropertyInfo = GetField(dataObject, fieldName)
        If prop Is Nothing OrElse Not prop.CanWrite Then Exit Sub
        Dim propType As Type = If(Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)
        If value Is Nothing OrElse IsDBNull(value) OrElse (propType IsNot GetType(String) AndAlso TypeOf value Is String AndAlso String.IsNullOrWhiteSpace(CStr(value))) Then
            prop.SetValue(dataObject, Nothing, Nothing)
        ElseIf propType.IsInstanceOfType(value) Then
            prop.SetValue(dataObject, value, Nothing)
        Else
            prop.SetValue(dataObject, CompilerServices.Conversions.ChangeType(value, propType), Nothing)
        End If
    End Sub

    Private Function GetField(dataObject As IFormsDataObject, fieldName As String) As Reflection.PropertyInfo
        If dataObject Is Nothing OrElse String.IsNullOrWhiteSpace(fieldName) Then Return Nothing
        Return dataObject.GetType.GetProperty(fieldName, Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase)
    End Function

End Module
