' Contract for one form control's settings: typed properties for the common ones, plus access to
' any setting by name.
Namespace Interfaces
    ''' <summary>
    ''' Settings of one control of a form, as the toolbox definitions (ControlProviderBase) read them.
    ''' </summary>
    Public Interface IControlConfig
        Property Identifier As String
        Property ModuleIdentifier As String
        Property ParentIdentifier As String
        Property Apelido As String
        Property Titulo As String
        Property DBType As String
        Property DBMaxLenght As Integer
        Property DefaultValue As String
        Property Obrigatorio As Boolean
        Property Sensivel As Boolean
        Property Enabled As Boolean
        Property Collection As IEnumerable(Of Structs.ControlConfig.CollectionItem)
        Property GridColumns As IEnumerable(Of Structs.ControlConfig.GridColumn)
        ''' <summary>
        ''' In ControlConfig, a name first matches a writable property, ignoring case, then a
        ''' ValuesCollection entry; the generic overload returns defaultValue when the value is
        ''' missing, blank or cannot be converted.
        ''' </summary>
        Function GetPropertyValue(propertyName As String) As Object
        Function GetPropertyValue(Of T)(propertyName As String, defaultValue As T) As T
        Sub SetPropertyValue(propertyName As String, value As Object)
    End Interface
End Namespace
