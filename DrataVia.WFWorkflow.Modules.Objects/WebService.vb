' Holds a web service call's configuration, mapped by DMP attributes to columns of
' MWWEB_WEBSERVICE, and exposes its error-output settings through
' IServiceWithExceptionOutputsActivity. Call parameters are kept as one XML string in Parameters.
' Params parses that string into WebServiceConfig items on each read and serializes a list back on
' each write, with the text NULL standing for a missing value or test value. Identity and hashing
' rest only on Id.
Option Explicit On
Option Strict On

Imports DrataVia.DataMapper
Imports System.Linq
Imports DrataVia.Library.Validation
Imports System.Collections.Generic
Imports System.Xml.Linq
Imports DrataVia.WFWorkflow.Modules.Objects.ServiceModules

<Serializable()>
<DrataVia.DataMapper.DMPAttributes.DMPTableClass("WFWorkflow", "MWWEB_WEBSERVICE")>
<Obsolete("Use SOAPServiceConfig")>
Public Class WebService
    Implements IServiceWithExceptionOutputsActivity

    Private _Id As Integer
    Private _Url As String
    Private _AliasAnexo As String
    Private _MethodName As String
    Private _Parameters As String
    Private _AcessList As String
    Private _ExportXml As Boolean
    Private _UserAgent As String
    Private _NivelXml As String
    ''' <summary>
    ''' Holds the raw flag as set. The AttachErrorResponse getter combines it with the presence of
    ''' error outputs.
    ''' </summary>
    Dim _attachErrorResponse As Boolean

    Friend Property Description As String Implements IServiceWithExceptionOutputsActivity.Description

    Friend Property ErrorOutputs As IList(Of ServiceModules.ServiceExeptionOutputConfiguration) Implements IServiceWithExceptionOutputsActivity.ErrorOutputs

    Friend Property AttachErrorResponse() As Boolean Implements IServiceWithExceptionOutputsActivity.AttachErrorResponse
        Get
            ' Reports True only when at least one error output exists and the stored flag is set.
            ' For example, a flag of True with ErrorOutputs Nothing or empty gives False.
            Return If(Me.ErrorOutputs Is Nothing, False, Me.ErrorOutputs.Any) AndAlso _attachErrorResponse
        End Get
        Set(ByVal value As Boolean)
            _attachErrorResponse = value
        End Set
    End Property


    ''' <summary>
    ''' Two instances are equal when their Id values match, so two unsaved objects that both still
    ''' have Id 0 compare equal.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim other As WebService = TryCast(obj, WebService)
        If other IsNot Nothing AndAlso Id = other.Id Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Returns Id, which keeps hashing consistent with Equals.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return Id
    End Function

    <DMPAttributes.DMPIdProperty("WEB_ATV_N_CODIGO", 0, True)>
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property

    <DMPAttributes.DMPProperty("WEB_C_URL", 300)>
    Public Property Url() As String
        Get
            Return _Url
        End Get
        Set(ByVal value As String)
            _Url = value
        End Set
    End Property

    <DMPAttributes.DMPProperty("WEB_C_ALIAS", 50)>
    Public Property AliasAnexo() As String
        Get
            Return _AliasAnexo
        End Get
        Set(ByVal value As String)
            _AliasAnexo = value
        End Set
    End Property

    <DMPAttributes.DMPProperty("WEB_C_METHODNAME", 100)>
    Public Property MethodName() As String
        Get
            Return _MethodName
        End Get
        Set(ByVal value As String)
            _MethodName = value
        End Set
    End Property

    <DMPAttributes.DMPProperty("WEB_C_PARAMETERS")>
    Public Property Parameters() As String
        Get
            Return _Parameters
        End Get
        Set(ByVal value As String)
            _Parameters = value
        End Set
    End Property

    <DMPAttributes.DMPProperty("WEB_C_ACCESSLIST", 100)>
    Public Property AcessList() As String
        Get
            Return _AcessList
        End Get
        Set(ByVal value As String)
            _AcessList = value
        End Set
    End Property

    <DMPAttributes.DMPProperty("WEB_N_EXPORTXML")>
    Public Property ExportXml() As Boolean
        Get
            Return _ExportXml
        End Get
        Set(ByVal value As Boolean)
            _ExportXml = value
        End Set
    End Property

    <DMPAttributes.DMPProperty("WEB_C_USERAGENT", 100)>
    Public Property UserAgent() As String
        Get
            Return _UserAgent
        End Get
        Set(ByVal value As String)
            _UserAgent = value
        End Set
    End Property

    <DMPAttributes.DMPProperty("WEB_C_NIVELXML", 50)>
    Public Property NivelXml() As String
        Get
            Return _NivelXml
        End Get
        Set(ByVal value As String)
            _NivelXml = value
        End Set
    End Property

    ''' <summary>
    ''' Each read parses Parameters into a new list, so edits to the returned list change nothing
    ''' until the list is assigned back. Assigning Nothing or an empty list stores Nothing.
    ''' </summary>
    Public Property Params As List(Of WebServiceConfig)
        Get
            Return XmlToParams(Me.Parameters)
        End Get
        Set(value As List(Of WebServiceConfig))
            Me.Parameters = ParamsToXml(value)
        End Set
    End Property

    Public Function ParamsToXml(ByVal parameters As IEnumerable(Of WebServiceConfig)) As String
        ' Null or empty input gives Nothing. Otherwise each item becomes one PARAMETER child under
        ' a PARAMETERS root.
        Return If(parameters Is Nothing OrElse Not parameters.Any(), Nothing, New XElement("PARAMETERS", From item In parameters Select ToXElement(item)).ToString)
    End Function

    Private Function ToXElement(ByVal parameter As WebServiceConfig) As XElement
        ' A null ParamValue or ParamTestValue is written as the text NULL. ParamName and ParamType
        ' must not be Nothing, because XAttribute rejects a null value.
        Return New XElement("PARAMETER",
                                New XAttribute("NAME", parameter.ParamName),
                                New XAttribute("TYPE", parameter.ParamType),
                                New XAttribute("VALUE", If(parameter.ParamValue, "NULL")),
                                New XAttribute("TESTVALUE", If(parameter.ParamTestValue, "NULL")))
    End Function

    Private Function XmlToParams(ByVal params As String) As List(Of WebServiceConfig)
        ' Blank text yields Nothing. Malformed XML throws from XElement.Parse here, outside the
        ' catch in the XElement overload.
        If String.IsNullOrWhiteSpace(params) Then Return Nothing
        Dim paramsX As XElement = XElement.Parse(params)
        Return Me.XmlToParams(paramsX)
    End Function

    Private Function XmlToParams(ByVal params As XElement) As List(Of WebServiceConfig)
        ' Any exception while building the list is swallowed and Nothing is returned, never a
        ' partial list.
        Try
            Dim result As List(Of WebServiceConfig) = Nothing
            If (params IsNot Nothing) Then
                ' Descendants matches PARAMETER elements at any depth below the root, in document
                ' order.
                result = (From i In params.Descendants("PARAMETER") Select Me.ToParam(i)).ToList
            End If
            Return result
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Private Function ToParam(ByVal parameter As XElement) As WebServiceConfig
        Dim item As New WebServiceConfig
        item.ParamName = Me.ReadAttribute(parameter, "NAME")
        item.ParamType = Me.ReadAttribute(parameter, "TYPE")
        item.ParamValue = Me.ReadAttribute(parameter, "VALUE")
        item.ParamTestValue = Me.ReadAttribute(parameter, "TESTVALUE")
        ' Maps the NULL marker back to Nothing, so a real value that is literally NULL also comes
        ' back as Nothing. An absent attribute stays an empty string instead.
        If (item.ParamValue = "NULL") Then item.ParamValue = Nothing
        If (item.ParamTestValue = "NULL") Then item.ParamTestValue = Nothing
        Return item
    End Function

    Private Function ReadAttribute(ByVal parameter As XElement, key As String) As String
        ' A missing attribute gives String.Empty. For example, <PARAMETER NAME="a"/> yields
        ' ParamName a with empty ParamType, ParamValue and ParamTestValue.
        Return If(parameter.Attribute(key) IsNot Nothing, If(parameter.Attribute(key).Value, "NULL"), String.Empty)
    End Function

End Class
''' <summary>
''' Represents one call parameter as plain public fields, which WebService writes as a PARAMETER
''' element with NAME, TYPE, VALUE and TESTVALUE attributes.
''' </summary>
<Serializable()>
<Obsolete("Use Library.Services.ServiceParameter")>
Public Class WebServiceConfig
    Public ParamName As String
    Public ParamValue As String
    Public ParamTestValue As String
    Public ParamType As String

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim other As WebServiceConfig = TryCast(obj, WebServiceConfig)
        ' Uses VB string equality, under which Nothing and an empty string compare equal, so a
        ' parameter read back with an empty value matches one holding Nothing.
        If other IsNot Nothing AndAlso Me.ParamName = other.ParamName AndAlso Me.ParamType = other.ParamType AndAlso Me.ParamValue = other.ParamValue AndAlso Me.ParamTestValue = other.ParamTestValue Then
            Return True
        Else
            Return False
        End If
    End Function
End Class
