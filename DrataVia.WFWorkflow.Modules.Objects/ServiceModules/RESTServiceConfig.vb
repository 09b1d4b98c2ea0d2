' Groups the settings a REST activity is stored with: the activity id and attachment alias, a
' RESTConfiguration created with each new object, and the error outputs and attach-response flag
' its interface requires.
Imports DrataVia.Library.Services
Imports System.Collections.Generic

Namespace ServiceModules
<Serializable()>
Public Class RESTServiceConfig
    Implements IServiceExceptionsConfig

    Public Property ActivityId() As Integer
    Public Property AttachmentAlias() As String
    Public Property RESTCfg() As New RESTConfiguration

    Public Property ErrorOutputs As IList(Of ServiceExceptionConfig) Implements IServiceExceptionsConfig.ErrorOutputs
    Public Property AttachErrorResponse As Boolean Implements IServiceExceptionsConfig.AttachErrorResponse

End Class
End Namespace
