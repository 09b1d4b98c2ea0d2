' Declares the contracts for service activities that send errors to configured outputs and can
' attach the error response, plus a title and value pair for output activities.
Option Explicit On
Option Strict On

Imports DrataVia.DataMapper
Imports DrataVia.Library.Validation

Namespace ServiceModules

    ''' <summary>
    ''' Carries the same attach flag and error output list as the activity interface below, but
    ''' typed with ServiceExceptionConfig rather than ServiceExeptionOutputConfiguration.
    ''' </summary>
    Public Interface IServiceExceptionsConfig
        Property AttachErrorResponse As Boolean
        Property ErrorOutputs As IList(Of ServiceModules.ServiceExceptionConfig)
    End Interface

    Interface IOutputActivityConfiguration
        Property Title As String
        Property Value As String
    End Interface

    ''' <summary>
    ''' Atividade de serviço com saídas de erro configuradas por faixa de status.
    ''' </summary>
    Interface IServiceWithExceptionOutputsActivity
        Property Description As String
        Property ErrorOutputs As IList(Of ServiceExeptionOutputConfiguration)
        Property AttachErrorResponse As Boolean
    End Interface

End Namespace
