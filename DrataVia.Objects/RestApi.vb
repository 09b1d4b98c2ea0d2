' Holds the settings for one REST call: URL, authentication, method, body and accept types, keyed
' parameters and headers, certificate, attachment naming and error outputs. Clone makes copies by
' a JSON round trip, so only serialized properties survive; Id, Name, TestedHash and Description
' are JsonIgnore and come back with default values.
Imports System
Imports System.DateTime
Imports System.Object
Imports System.Collections.Generic
Imports Newtonsoft.Json

<Serializable, Obsolete("This class is deprecated, use Library.Services.RESTConfiguration.")>
Public Class RestApi
    Implements IServiceWithExceptionOutputsActivity
    Implements ICloneable

    <JsonIgnore>
    Public Property Id As Integer
    <JsonIgnore>
    Public Property Name As String
    Public Property Url As String
    Public Property Authentication As String
    Public Property Method As String
    Public Property ContentType As String
    Public Property Content As String
    Public Property Accept As String
    Public Property DesiredAttachmentAlias As String
    Public Property Certificate As String

    <Serializable>
    Public Class ParamInfo
        Public Property Key As String
        Public Property Value As String
        Public Property Context As String
        Public Property TestValue As String
        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other = TryCast(obj, ParamInfo)
            If Not other Is Nothing Then
                ' Keys match ignoring case, and a missing key counts as empty, so "Token" equals
                ' "TOKEN" and a Nothing key equals an empty one; Value, Context and TestValue play
                ' no part.
                Return String.Equals(If(other.Key, String.Empty), If(Me.Key, String.Empty), StringComparison.OrdinalIgnoreCase)
            End If
            Return (False)
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Hashes the same null-to-empty, case-insensitive key that Equals compares, so equal
            ' entries land in the same bucket.
            Return StringComparer.OrdinalIgnoreCase.GetHashCode(If(Me.Key, String.Empty))
        End Function
    End Class

    Private _parameters As List(Of ParamInfo)
    Public Property Parameters As List(Of ParamInfo)
        Get
            ' Created on first read, and a Nothing assignment is replaced by an empty list, so
            ' callers can add to Parameters without a null check; Headers follows the same rule.
            If _parameters Is Nothing Then _parameters = New List(Of ParamInfo)
            Return _parameters
        End Get
        Set(value As List(Of ParamInfo))
            _parameters = If(value, New List(Of ParamInfo))
        End Set
    End Property
    Private _headers As List(Of ParamInfo)
    Public Property Headers As List(Of ParamInfo)
        Get
            If _headers Is Nothing Then _headers = New List(Of ParamInfo)
            Return _headers
        End Get
        Set(value As List(Of ParamInfo))
            _headers = If(value, New List(Of ParamInfo))
        End Set
    End Property

    Public Property AttachmentFormat As String

    Public ReadOnly Property AttachmentAlias As String
        Get
            Dim preAlias = Me.DesiredAttachmentAlias
            ' Falls back to "RESTAPI_" plus Id when no alias is set; because Clone drops Id, a
            ' clone without an alias yields "RESTAPI_0".
            If (preAlias Is Nothing) OrElse String.IsNullOrWhiteSpace(preAlias) Then preAlias = String.Format("RESTAPI_{0}", Me.Id)
            Return (preAlias)
        End Get
    End Property

    <JsonIgnore>
    Public Property TestedHash As String
    <JsonIgnore>
    Public Property Description As String
    Public Function Clone() As RestApi
        Return (JsonConvert.DeserializeObject(Of RestApi)(JsonConvert.SerializeObject(Me)))
    End Function

    <JsonProperty>
    Public Property ErrorOutputs As List(Of ServiceExeptionOutputConfiguration) Implements IServiceWithExceptionOutputsActivity.ErrorOutputs
    <JsonProperty>
    Public Property AttachErrorResponse As Boolean Implements IServiceWithExceptionOutputsActivity.AttachErrorResponse
        Get
            ' The stored flag is reported only when ErrorOutputs has entries; a Nothing list makes
            ' the null-conditional Any produce Nothing and an empty list gives False, so in both
            ' cases the getter returns False.
            Return If(Me.ErrorOutputs?.Any, _attachErrorResponse, False)
        End Get
        Set(value As Boolean)
            _attachErrorResponse = value
        End Set
    End Property
    Private _attachErrorResponse As Boolean
    Private Function Copy() As Object Implements ICloneable.Clone
        Return Me.Clone
    End Function
End Class
