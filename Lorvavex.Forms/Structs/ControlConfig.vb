Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Structs
    ''' <summary>
    ''' Settings of one control of a form. The list of a form's controls is stored as JSON in the
    ''' form's Configuration. Settings that have no property of their own (ToolTip, AC_VIEW,
    ''' IsPrimaryKey, ...) live in ValuesCollection and are read and written through
    ''' GetPropertyValue and SetPropertyValue, which also reach the writable properties by name.
    ''' </summary>
    <Serializable()>
    Public Class ControlConfig
        Implements Interfaces.IControlConfig

        ''' <summary>
        ''' How a collection item depends on another control. Several names stand for the same value.
        ''' </summary>
        Public Enum DepType
            None = 0
            NoDeps = 0
            ShowOnValue = 1
            Checked = 1
            ShowWhenDepSel = 1
            HideOnValue = 2
            Unchecked = 2
            HideWhenDepSel = 2
        End Enum

        ''' <summary>
        ''' One fixed item (text/value) of a list control.
        ''' </summary>
        <Serializable()>
        Public Class CollectionItem
            Public Property ItemText As String
            Public Property ItemValue As String
            Public Property Order As Integer
            Public Property DependentItem As String
            Public Property DependencyType As DepType

            ''' <summary>
            ''' The value identifies the item in its list.
            ''' </summary>
            <JsonIgnore()>
            Public ReadOnly Property Identifier As String
                Get
                    Return ItemValue
                End Get
            End Property

            ''' <summary>
            ''' Items with the same value (case aside) are the same item.
            ''' </summary>
            Public Overrides Function Equals(obj As Object) As Boolean
                Dim other As CollectionItem = TryCast(obj, CollectionItem)
                If other Is Nothing Then Return False
                Return String.Equals(ItemValue, other.ItemValue, StringComparison.InvariantCultureIgnoreCase)
            End Function

            Public Overrides Function GetHashCode() As Integer
                Return If(ItemValue, String.Empty).ToLowerInvariant.GetHashCode
            End Function
        End Class

        ''' <summary>
        ''' One column of a grid control (child forms, data lists).
        ''' </summary>
        <Serializable()>
        Public Class GridColumn
            Public Property FieldName As String
            Public Property FieldTitle As String
            Public Property Tooltip As String
            Public Property Order As Integer
            Public Property SortOrder As Integer
            Public Property AddCounter As Boolean
            Public Property AddSum As Boolean
            ''' <summary>
            ''' Database type and required flag of the field shown in the column.
            ''' </summary>
            Public Property DBType As String
            Public Property Required As Boolean
        End Class

        Public Property Identifier As String Implements Interfaces.IControlConfig.Identifier
        Public Property ModuleIdentifier As String Implements Interfaces.IControlConfig.ModuleIdentifier
        Public Property ModuleName As String
        Public Property ParentIdentifier As String Implements Interfaces.IControlConfig.ParentIdentifier
        Public Property Apelido As String Implements Interfaces.IControlConfig.Apelido
        Public Property Titulo As String Implements Interfaces.IControlConfig.Titulo
        Public Property DBType As String Implements Interfaces.IControlConfig.DBType
        Public Property DBMaxLenght As Integer Implements Interfaces.IControlConfig.DBMaxLenght
        Public Property DefaultValue As String Implements Interfaces.IControlConfig.DefaultValue
        Public Property Obrigatorio As Boolean Implements Interfaces.IControlConfig.Obrigatorio
        Public Property Sensivel As Boolean Implements Interfaces.IControlConfig.Sensivel
        Public Property Enabled As Boolean = True Implements Interfaces.IControlConfig.Enabled
        Public Property Order As Integer
        Public Property Collection As IEnumerable(Of CollectionItem) Implements Interfaces.IControlConfig.Collection
        Public Property GridColumns As IEnumerable(Of GridColumn) Implements Interfaces.IControlConfig.GridColumns
        Public Property ValuesCollection As Dictionary(Of String, Object)

        ''' <summary>
        ''' Title when there is one, else the alias.
        ''' </summary>
        <JsonIgnore()>
        Public ReadOnly Property TituloOuApelido As String
            Get
                If String.IsNullOrWhiteSpace(Titulo) Then Return Apelido
                Return Titulo
            End Get
        End Property

        ' The key fields that the engine adds to every form are marked by these settings.
        <JsonIgnore()>
        Public ReadOnly Property IsIdField As Boolean
            Get
                Return GetPropertyValue(Of Boolean)("IsPrimaryKey", False)
            End Get
        End Property
        <JsonIgnore()>
        Public ReadOnly Property IsGUIDField As Boolean
            Get
                Return GetPropertyValue(Of Boolean)("IsUniqueIdentifier", False)
            End Get
        End Property
        <JsonIgnore()>
        Public ReadOnly Property IsParentGUIDField As Boolean
            Get
                Return GetPropertyValue(Of Boolean)("IsParentGUID", False)
            End Get
        End Property
        <JsonIgnore()>
        Public ReadOnly Property IsUserIdField As Boolean
            Get
                Return GetPropertyValue(Of Boolean)("IsUserID", False)
            End Get
        End Property
        <JsonIgnore()>
        Public ReadOnly Property IsWorkflowId As Boolean
            Get
                Return GetPropertyValue(Of Boolean)("IsWorkflowId", False)
            End Get
        End Property
        <JsonIgnore()>
        Public ReadOnly Property IsWorkflowSPId As Boolean
            Get
                Return GetPropertyValue(Of Boolean)("IsWorkflowSPId", False)
            End Get
        End Property

        ''' <summary>
        ''' Names of all the settings: the writable properties holding a single value, then the
        ''' entries of ValuesCollection.
        ''' </summary>
        <JsonIgnore()>
        Public ReadOnly Property PropertyNames As IEnumerable(Of String)
            Get
                Dim names As New List(Of String)
                For Each prop As Reflection.PropertyInfo In Me.GetType.GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
                    If prop.CanWrite AndAlso Not prop.GetIndexParameters.Any AndAlso (prop.PropertyType Is GetType(String) OrElse prop.PropertyType.IsValueType) Then names.Add(prop.Name)
                Next
                If ValuesCollection IsNot Nothing Then names.AddRange(ValuesCollection.Keys.Where(Function(k) Not names.Contains(k, StringComparer.OrdinalIgnoreCase)))
                Return names
            End Get
        End Property

        ''' <summary>
        ''' The value of a writable property of this class, or else of the setting of that name
        ''' (names compared without regard to case); Nothing when there is neither.
        ''' </summary>
        Public Function GetPropertyValue(propertyName As String) As Object Implements Interfaces.IControlConfig.GetPropertyValue
            If String.IsNullOrWhiteSpace(propertyName) Then Return Nothing
            Dim prop As Reflection.PropertyInfo = GetWritableProperty(propertyName)
            If prop IsNot Nothing Then Return prop.GetValue(Me, Nothing)
            Dim key As String = FindKey(propertyName)
            If key Is Nothing Then Return Nothing
            Return ValuesCollection(key)
        End Function

        ''' <summary>
        ''' Same as GetPropertyValue, converted to T; defaultValue when there is no value, the value is
        ''' blank, or it cannot be converted.
        ''' </summary>
        Public Function GetPropertyValue(Of T)(propertyName As String, defaultValue As T) As T Implements Interfaces.IControlConfig.GetPropertyValue
            Dim value As Object = GetPropertyValue(propertyName)
            If value Is Nothing OrElse IsDBNull(value) Then Return defaultValue
            If TypeOf value Is String AndAlso String.IsNullOrWhiteSpace(CStr(value)) Then Return defaultValue
            Try
                Return CType(ConvertValue(value, GetType(T)), T)
            Catch ex As Exception
                Return defaultValue
            End Try
        End Function

        ''' <summary>
        ''' Sets the writable property of that name, converting the value to its type; any other name is
        ''' kept in ValuesCollection.
        ''' </summary>
        Public Sub SetPropertyValue(propertyName As String, value As Object) Implements Interfaces.IControlConfig.SetPropertyValue
            If String.IsNullOrWhiteSpace(propertyName) Then Exit Sub
            Dim prop As Reflection.PropertyInfo = GetWritableProperty(propertyName)
            If prop IsNot Nothing Then
                If value Is Nothing OrElse IsDBNull(value) Then
                    prop.SetValue(Me, Nothing, Nothing)
                Else
                    prop.SetValue(Me, ConvertValue(value, prop.PropertyType), Nothing)
                End If
            Else
                If ValuesCollection Is Nothing Then ValuesCollection = New Dictionary(Of String, Object)
                ValuesCollection(If(FindKey(propertyName), propertyName)) = value
            End If
        End Sub

        Private Function GetWritableProperty(propertyName As String) As Reflection.PropertyInfo
            ' The old forms' names of these settings, as the migration of old forms (Lorvavex.Forms.Engine's XMLFiles) sets them.
            Select Case propertyName.ToUpperInvariant()
                Case "MODITEMID" : propertyName = "ModuleIdentifier"
                Case "TIPO" : propertyName = "ModuleName"
                Case "TIPOCAMPO" : propertyName = "DBType"
                Case "MAXLENGHT" : propertyName = "DBMaxLenght"
            End Select
            Dim prop As Reflection.PropertyInfo = Me.GetType.GetProperty(propertyName, Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase)
            If prop Is Nothing OrElse Not prop.CanWrite OrElse prop.GetIndexParameters.Any Then Return Nothing
            Return prop
        End Function

        Private Function FindKey(propertyName As String) As String
            If ValuesCollection Is Nothing Then Return Nothing
            If ValuesCollection.ContainsKey(propertyName) Then Return propertyName
            Return ValuesCollection.Keys.FirstOrDefault(Function(k) k.Equals(propertyName, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' Values read back from JSON come as strings, Long, Double, Boolean or JSON tokens; they are
        ''' converted with VB's own conversion rules ("1" and "True" both give True).
        ''' </summary>
        Private Shared Function ConvertValue(value As Object, targetType As Type) As Object
            If targetType.IsInstanceOfType(value) Then Return value
            If TypeOf value Is JToken Then Return DirectCast(value, JToken).ToObject(targetType)
            Dim baseType As Type = If(Nullable.GetUnderlyingType(targetType), targetType)
            If baseType.IsEnum Then
                If TypeOf value Is String Then Return [Enum].Parse(baseType, CStr(value), True)
                Return [Enum].ToObject(baseType, value)
            End If
            Return CompilerServices.Conversions.ChangeType(value, baseType)
        End Function

        ''' <summary>
        ''' The same control: the same Identifier, ignoring case. The editor's dialogs replace a control's settings in
        ''' the form's list by this (Contains, Remove).
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other As ControlConfig = TryCast(obj, ControlConfig)
            Return other IsNot Nothing AndAlso String.Equals(Identifier, other.Identifier, StringComparison.InvariantCultureIgnoreCase)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return If(Identifier, String.Empty).ToLowerInvariant.GetHashCode
        End Function
    End Class
End Namespace
