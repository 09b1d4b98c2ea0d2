Namespace Structs
    ''' <summary>
    ''' Settings of one data source of a form. Each DataSourceProvider derives its own settings class
    ''' from this one; the list is stored as JSON with type names in the form's DataSources.
    ''' </summary>
    <Serializable()>
    Public Class DataSourceConfig
        Public Property Identifier As String
        ''' <summary>
        ''' Identifier of the DataSourceProvider that runs it.
        ''' </summary>
        Public Property Provider As String
        Public Property Title As String
        Public Property ReturnValues As IEnumerable(Of DataSourceReturn)
        ''' <summary>
        ''' Run again after the record is saved.
        ''' </summary>
        Public Property RunAfterSave As Boolean

        ''' <summary>
        ''' Form fields the data source reads (field alias, required); Nothing when it reads none.
        ''' </summary>
        <Newtonsoft.Json.JsonIgnore()>
        Public Overridable ReadOnly Property FieldDependencies As Dictionary(Of String, Boolean)
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' The same data source: the same Identifier, ignoring case. The data source dialogs replace a source's
        ''' settings in the form's list by this (Contains, Remove).
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other As DataSourceConfig = TryCast(obj, DataSourceConfig)
            Return other IsNot Nothing AndAlso String.Equals(Identifier, other.Identifier, StringComparison.InvariantCultureIgnoreCase)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return If(Identifier, String.Empty).ToLowerInvariant.GetHashCode
        End Function
    End Class

    ''' <summary>
    ''' One value returned by a data source: its name and where it is read in the result.
    ''' </summary>
    <Serializable()>
    Public Class DataSourceReturn
        Public Property Name As String
        Public Property AccessPath As String
        ''' <summary>
        ''' Type of the value (String, INT, nVarChar...), when the data source declares it.
        ''' </summary>
        Public Property ValueType As String
    End Class

    ''' <summary>
    ''' One parameter passed to a data source; ParameterValue may name a form field ("$$Field").
    ''' </summary>
    <Serializable()>
    Public Class DataSourceParameter
        Public Property ParameterName As String
        Public Property ParameterType As String
        Public Property ParameterValue As String
        Public Property TestValue As String
        Public Property IsRequired As Boolean
    End Class

    ''' <summary>
    ''' One parameter of a formula (FormulaProvider).
    ''' </summary>
    <Serializable()>
    Public Class FormulaParameter
        Public Property ParameterName As String
        Public Property ParameterTooltip As String
        Public Property ParameterType As Constantes.ParamType
        Public Property IsRequired As Boolean
    End Class
End Namespace
