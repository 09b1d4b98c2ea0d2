' Describes a user code action: its source code and language, how the result is returned and
' aliased, and lists of named parameters and attachment definitions. Clone copies the object by
' round-tripping it through Newtonsoft JSON, so the JsonIgnore markings decide what survives. Id,
' Name, Description, Attachments and IsTested come back at their defaults, with Attachments as an
' empty list. Parameters and Attachments never return Nothing, because their accessors substitute
' empty lists.
Imports DrataVia.Framework
Imports DrataVia.Framework.Core
Imports DrataVia.DataMapper.DMP
Imports DrataVia.DataMapper.DMP.DMPConstants
Imports DrataVia.DataMapper.DMPAttributes

Imports Newtonsoft.Json


<Serializable>
Public Class UserCodeConfig
    Implements ICloneable

    <JsonIgnore()>
    Public Property Id As Int32


    ''' <summary>
    ''' Name of the User code action
    ''' </summary>
    <JsonIgnore()>
    Public Property Name As String

    Public Property ResultMode As UserCodeResultMode


    ''' <summary>
    ''' Description to be displayed in the UI
    ''' </summary>
    <JsonIgnore()>
    Public Property Description As String

    Public Property ResultAlias As String

    Public Property Code As String

    ''' <summary>
    ''' With default Newtonsoft settings, enums serialize as numbers, so reordering UserCodeLanguage
    ''' or UserCodeResultMode members changes what existing JSON means.
    ''' </summary>
    Public Property Language As UserCodeLanguage

    Public Enum UserCodeLanguage
        CSharp
        VBNET
    End Enum


    Public Enum UserCodeResultMode
        None
        Text
        Xml
        TextArray
    End Enum


    <Serializable>
    Public Class UserCodeParameter
        Public Property Name As String
        Public Property Type As String
        Public Property Value As String
        Public Property TestValue As String

        ''' <summary>
        ''' Parameters match by Name ignoring case, so "Id" equals "ID"; Type, Value and TestValue
        ''' are not compared. GetHashCode uses the same case-insensitive comparer, so hashed lookups
        ''' agree with Equals.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            Return If(CType(obj, UserCodeParameter).Name, String.Empty).Equals(Name, StringComparison.OrdinalIgnoreCase)
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return StringComparer.OrdinalIgnoreCase.GetHashCode(If(Name, String.Empty))
        End Function
    End Class

    Private _parameters As IList(Of UserCodeParameter)
    Public Property Parameters As IList(Of UserCodeParameter)
        Get
            ' The new empty list is written back to the field, so later reads and additions all
            ' work on the same instance.
            _parameters = If(_parameters, New List(Of UserCodeParameter))
            Return _parameters
        End Get
        Set(value As IList(Of UserCodeParameter))
            _parameters = If(value, New List(Of UserCodeParameter))
        End Set
    End Property


    <Serializable>
    Public Class AttachmentDefinition
        Public Property Name As String
        Public Property Format As String
        Public Property [Alias] As String
    End Class

    Private _Attachments As IEnumerable(Of AttachmentDefinition)
    <JsonIgnore()>
    Public Property Attachments As IEnumerable(Of AttachmentDefinition)
        Get
            _Attachments = If(_Attachments, New List(Of AttachmentDefinition))
            Return _Attachments
        End Get
        Set(value As IEnumerable(Of AttachmentDefinition))
            _Attachments = If(value, New List(Of AttachmentDefinition))
        End Set
    End Property

    <JsonIgnore()>
    Property IsTested As Boolean


    Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
        Return Clone()
    End Function

    ''' <summary>
    ''' The copy shares no objects with the original, because Parameters and its entries are rebuilt
    ''' from the JSON text.
    ''' </summary>
    Friend Function Clone() As UserCodeConfig
        Return JsonConvert.DeserializeObject(Of UserCodeConfig)(JsonConvert.SerializeObject(Me))
    End Function


End Class
