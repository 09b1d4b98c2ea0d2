' Holds a user-written Python step: its code, parameters, result mode and result alias, plus
' attachment definitions. Parameters and Attachments never read back as Nothing. Clone copies the
' object by a JSON round trip, so Id, Name, Description and Attachments, all JsonIgnore, come back
' at their defaults. The nested parameter type compares by name alone.
Imports Newtonsoft.Json
Imports System.Collections.Generic

Public Class UserCodePythonConfig
    Implements ICloneable

    <JsonIgnore> Public Property Id() As Integer
    <JsonIgnore> Public Property Name() As String
    Public Property ResultMode As UserCodePythonResultMode
    <JsonIgnore> Public Property Description() As String
    Public Property ResultAlias() As String
    Public Property Code() As String
    Public Property IsTested() As Boolean
    Private _parameters As IList(Of UserCodeConfig.UserCodeParameter)
    ''' <summary>
    ''' Both the getter and the setter replace Nothing with an empty list, so the value is always a
    ''' list the caller can add to; Attachments works the same way.
    ''' </summary>
    Public Property Parameters() As IList(Of UserCodeConfig.UserCodeParameter)
        Get
            _parameters = If(_parameters, New List(Of UserCodeConfig.UserCodeParameter))
            Return _parameters
        End Get
        Set(value As IList(Of UserCodeConfig.UserCodeParameter))
            _parameters = If(value, New List(Of UserCodeConfig.UserCodeParameter))
        End Set
    End Property
    Private _Attachments As IEnumerable(Of AttachmentDefinition)
    <JsonIgnore> Public Property Attachments() As IEnumerable(Of AttachmentDefinition)
        Get
            _Attachments = If(_Attachments, New List(Of AttachmentDefinition))
            Return _Attachments
        End Get
        Set(value As IEnumerable(Of AttachmentDefinition))
            _Attachments = If(value, New List(Of AttachmentDefinition))
        End Set
    End Property

    Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
        Return Clone()
    End Function

    Friend Function Clone() As UserCodePythonConfig
        Return JsonConvert.DeserializeObject(Of UserCodePythonConfig)(JsonConvert.SerializeObject(Me))
    End Function

    <Serializable()>
    Public Class UserCodePythonParameter

        Public Property Name() As String
        Public Property Type() As String
        Public Property Value() As String
        Public Property TestValue() As String
        Public Overrides Function Equals(obj As Object) As Boolean
            ' Names match ignoring case, with the other side's Nothing read as empty; Type, Value
            ' and TestValue are not compared, and the hash uses the same case-blind name.
            Return If(DirectCast(obj, UserCodePythonParameter).Name, String.Empty).Equals(Me.Name, StringComparison.OrdinalIgnoreCase)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return StringComparer.OrdinalIgnoreCase.GetHashCode(If(Name, String.Empty))
        End Function

    End Class

    <Serializable()>
    Public Class AttachmentDefinition
        Public Property Name() As String
        Public Property Format() As String
        Public Property [Alias]() As String
    End Class

    Public Enum UserCodePythonResultMode
        ''' <summary>
        ''' Json.NET writes enums as numbers by default, so a stored 5 reads back as Json. Json is
        ''' the same value as SingleJSON, and each alias below equals its base mode, e.g. MultiXML =
        ''' XmlArray is True.
        ''' </summary>
        None = 0
        Text = 1
        TextArray = 2
        Xml = 3
        XmlArray = 4
        Json = 5
        JsonArray = 6

        ' Names the domain's result handling reads the modes by.
        SingleValue = Text
        MultiValues = TextArray
        SingleXML = Xml
        MultiXML = XmlArray
        SingleJSON = Json
        MultiJSON = JsonArray
    End Enum

End Class
