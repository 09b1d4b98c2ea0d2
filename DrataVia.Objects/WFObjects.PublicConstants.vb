' Defines the output-configuration types used by RestApi's error outputs. There is a shared title
' and value contract, a plain pair that stores both values as given, and an HTTP-status output
' whose value is computed from a status code range.
Imports System.Collections.Generic
Imports Newtonsoft.Json

<Serializable, Obsolete("This class is deprecated, use Library.Services.ServiceReturn.")>
Public Class ServiceExeptionOutputConfiguration
    Implements IOutputActivityConfiguration
    Public Sub New()

    End Sub
    Public Property Title() As String Implements IOutputActivityConfiguration.Title
    ''' <summary>
    ''' The value is computed from the two codes, so anything assigned is discarded. Both codes at
    ''' their default of 0 give "exception". The codes 500 and 400 check the ordered range 400 to
    ''' 500, pass, and print in the stored order as "http-status: 500~400".
    ''' </summary>
    Public Property Value() As String Implements IOutputActivityConfiguration.Value
        Get
            Dim statusLow = Math.Min(Me.InitialStatusCode, Me.FinalStatusCode)
            Dim statusHigh = Math.Max(Me.InitialStatusCode, Me.FinalStatusCode)
            If statusLow < 100 OrElse statusHigh > 599 Then Return ("exception")
            Return (String.Format("http-status: {0}~{1}", Me.InitialStatusCode, Me.FinalStatusCode))
        End Get
        Set(value As String)
        End Set
    End Property
    Public Property InitialStatusCode() As Integer
    Public Property FinalStatusCode() As Integer
    Public Overrides Function ToString() As String
        ' A title of "exception", or one starting with "http-status", shows the value alone; any
        ' other title wraps the value, so "Timeout" with codes 400 and 499 gives "Timeout
        ' [http-status: 400~499]".
        If ("exception".Equals(Me.Title, StringComparison.InvariantCultureIgnoreCase) OrElse (Me.Title IsNot Nothing AndAlso Me.Title.StartsWith("http-status", StringComparison.InvariantCultureIgnoreCase))) Then Return (Me.Value)
        Return (String.Format("{0} [{1}]", Me.Title, Me.Value))
    End Function

End Class

<Serializable, Obsolete("This class is deprecated, use Library.Services.ServiceReturn.")>
Public Class BasicOutputActivityConfiguration
    Implements IOutputActivityConfiguration
    Public Sub New(ByVal title As String, ByVal value As String)
        Me.Title = title
        Me.Value = value
    End Sub
    Public Property Title() As String Implements IOutputActivityConfiguration.Title
    Public Property Value() As String Implements IOutputActivityConfiguration.Value
End Class

<Obsolete("This interface is deprecated, use Library.Services.RESTConfiguration.")>
Public Interface IOutputActivityConfiguration
    Property Title() As String
    Property Value() As String
End Interface

<Obsolete("This interface is deprecated, use Library.Services.RESTConfiguration.")>
Public Interface IServiceWithExceptionOutputsActivity
    Property ErrorOutputs() As List(Of ServiceExeptionOutputConfiguration)
    Property AttachErrorResponse() As Boolean
End Interface
