' Same shape as the REST settings but for a SOAP call: the activity id, attachment alias, an
' ExportXml flag and a SOAPConfiguration created with each object, plus the interface's error
' outputs and attach-response flag.
Imports DrataVia.Library.Services
Imports System.Collections.Generic

Namespace ServiceModules
<Serializable()>
Public Class SOAPServiceConfig
    Implements IServiceExceptionsConfig

    Public Property ActivityId() As Integer
    Public Property AttAlias() As String
    Public Property ExportXml() As Boolean
    Public Property SOAPCfg() As New SOAPConfiguration

    Public Property ErrorOutputs As IList(Of ServiceExceptionConfig) Implements IServiceExceptionsConfig.ErrorOutputs
    Public Property AttachErrorResponse As Boolean Implements IServiceExceptionsConfig.AttachErrorResponse

End Class
End Namespace
