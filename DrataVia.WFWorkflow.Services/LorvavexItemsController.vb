Imports DrataVia.Api

''' <summary>
''' The Lorvavex items controller (routes "api/lorvavex/items/..." of LorvavexAppLoader).
''' Here it holds the execution context that the item lists hand to the mobile clients: one per
''' pending execution of an item, stored as camel-case JSON (e.g. by the Alvitix offline forms).
''' </summary>
Partial Public Class LorvavexItemsController
    Inherits WFApiController

    ''' <summary>
    ''' State of a pending execution on the client.
    ''' </summary>
    Public Enum ExecutionStatus
        Unblocked = 0
    End Enum

    ''' <summary>
    ''' One pending execution of an item: what to run (ExecType, ExecUrl, ExecData), for which
    ''' activity, and the execution it waits on (Dependency).
    ''' </summary>
    Public Class ExecutionContext
        Public Property Id As Integer
        Public Property Name As String
        Public Property Status As String
        Public Property ExecUrl As String
        Public Property ActivityId As Integer
        Public Property ExecMessage As String
        Public Property ExecType As String
        Public Property ExecStatus As ExecutionStatus
        Public Property ExecData As Object
        Public Property DependencyId As Integer
        Public Property Dependency As Integer
    End Class

End Class
