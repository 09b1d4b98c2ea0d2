' Holds one REST call as a workflow activity: address, method, body, headers and parameters, plus
' an attachment alias that falls back to one built from Id. Clone makes a copy through a JSON
' round trip. The error outputs and the attach flag answer the exception-output interface, and the
' flag reads True only while error outputs exist.
Imports Newtonsoft.Json
Imports DrataVia.WFWorkflow.Modules.Objects.ServiceModules
Imports System.Collections.Generic

Namespace ServiceModules
<Serializable()>
Public Class RestApi
    Implements IServiceWithExceptionOutputsActivity
    Implements ICloneable

    <JsonIgnore> Public Property Id() As Integer
    <JsonIgnore> Public Property Name() As String
    Public Property Url() As String
    Public Property Method() As String
    Public Property ContentType() As String
    Public Property Content() As String
    Public Property Accept() As String
    Public Property DesiredAttachmentAlias As String
    Private _parameters As IList(Of ParamInfo)
    ''' <summary>
    ''' Reading creates an empty list on first use, and assigning Nothing stores a new empty list,
    ''' so callers can add items without a null check; Headers below works the same way.
    ''' </summary>
    Public Property Parameters() As IList(Of ParamInfo)
        Get
            If _parameters Is Nothing Then
                _parameters = New List(Of ParamInfo)
            End If

            Return _parameters
        End Get
        Set(value As IList(Of ParamInfo))
            _parameters = If(value, New List(Of ParamInfo))
        End Set
    End Property
    Private _headers As IList(Of ParamInfo)
    Public Property Headers() As IList(Of ParamInfo)
        Get
            If _headers Is Nothing Then
                _headers = New List(Of ParamInfo)
            End If

            Return _headers
        End Get
        Set(value As IList(Of ParamInfo))
            _headers = If(value, New List(Of ParamInfo))
        End Set
    End Property
    Public Property AttachmentFormat() As String
    ''' <summary>
    ''' A blank or whitespace-only DesiredAttachmentAlias falls back to RESTAPI_ plus Id: with Id 42
    ''' and an alias of two spaces, the result is RESTAPI_42.
    ''' </summary>
    Public ReadOnly Property AttachmentAlias() As String
        Get
            Dim aliasOrDefault As String = DesiredAttachmentAlias

            If String.IsNullOrWhiteSpace(aliasOrDefault) Then
                aliasOrDefault = String.Format("RESTAPI_{0}", Id)
            End If

            Return aliasOrDefault
        End Get
    End Property

    <JsonIgnore> Friend Property TestedHash As String
    <JsonIgnore> Friend Property Description() As String Implements IServiceWithExceptionOutputsActivity.Description

    Friend Property ErrorOutputs As IList(Of ServiceExeptionOutputConfiguration) Implements IServiceWithExceptionOutputsActivity.ErrorOutputs

    Private _attachErrorResponse As Boolean
    ''' <summary>
    ''' The stored flag is returned only while ErrorOutputs holds at least one entry. With the flag
    ''' set to True but ErrorOutputs Nothing or empty, the getter returns False, while the setter
    ''' still keeps True for later.
    ''' </summary>
    Friend Property AttachErrorResponse() As Boolean Implements IServiceWithExceptionOutputsActivity.AttachErrorResponse
        Get
            Dim errors As IList(Of ServiceExeptionOutputConfiguration) = Me.ErrorOutputs

            If (If(errors Is Nothing, False, errors.Any)) Then
                Return _attachErrorResponse
            End If

            Return False
        End Get
        Set(value As Boolean)
            _attachErrorResponse = value
        End Set
    End Property

    Private Function ICloneable_Clone() As Object Implements System.ICloneable.Clone
        Return Clone()
    End Function

    Friend Function Clone() As RestApi
        ' Id, Name, TestedHash and Description are JsonIgnore, and Json.NET writes only public
        ' members by default, so the copy has these and the Friend error settings at their
        ' defaults. Parameters and headers are rebuilt from JSON, so the copy shares no ParamInfo
        ' objects with the original.
        Return JsonConvert.DeserializeObject(Of RestApi)(JsonConvert.SerializeObject(Me))
    End Function

    Public Sub New()

    End Sub

    <Serializable()>
    Public Class ParamInfo

        Public Property Key() As String
        Public Property Value() As String
        Public Property TestValue() As String
        ''' <summary>
        ''' Two entries match when their keys match ignoring case, with Nothing read as empty; Value
        ''' and TestValue are ignored, so Token and token count as the same entry.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other As ParamInfo = TryCast(obj, ParamInfo)
            If other Is Nothing Then
                Return False
            End If

            Return String.Equals(If(other.Key, String.Empty), If(Me.Key, String.Empty), StringComparison.OrdinalIgnoreCase)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return StringComparer.OrdinalIgnoreCase.GetHashCode(If(Key, String.Empty))
        End Function

    End Class
End Class
End Namespace
