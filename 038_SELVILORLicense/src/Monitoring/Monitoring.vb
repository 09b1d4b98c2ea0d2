Imports Microsoft.VisualBasic
Imports System.Diagnostics
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Web.HttpContext

Namespace Monitoring

    ''' <summary>
    ''' Each area gets its own base code, spaced 1000 or 2000 apart. The finer DetailCode is passed
    ''' separately, so keep these base values distinct.
    ''' </summary>
    Public Enum EventCodes
        Framework = 101000
        ContentManagement = 103000
        Forms = 105000
        Workflow = 107000
        MailTools = 109000
        General = 111000
        Tracking = 112000
        Messaging = 113000
    End Enum

    ''' <summary>
    ''' This enum is backed by Short, so any added value must fit between -32768 and 32767.
    ''' </summary>
    Public Enum EventTypes As Short
        Audit = 1
        Warning = 2
        CriticalError = 3
        NonCriticalError = 4
        PerformanceMonitor = 5
        DataAccessError = 6
        GeneralError = 7
        Tracking = 8
        Messaging = 9
        Trace = 10
        Information = 11
    End Enum

    ''' <summary>
    ''' Each event class here only fixes EventType and passes its constructor arguments unchanged to
    ''' BaseEvents. EventSource defaults to Nothing.
    ''' </summary>
    Public Class NonCriticalError
        Inherits BaseEvents

        Public Overrides ReadOnly Property EventType As EventTypes
            Get
                Return EventTypes.NonCriticalError
            End Get
        End Property

        Sub New(ByVal Category As String, ByVal Message As String, _
                ByVal EventCode As EventCodes, ByVal DetailCode As Integer, _
                Optional ByVal EventSource As Object = Nothing)
            MyBase.New(Category, Message, EventCode, DetailCode, EventSource)
        End Sub

    End Class

    Public Class PerformanceMonitor
        Inherits BaseEvents

        Public Overrides ReadOnly Property EventType As EventTypes
            Get
                Return EventTypes.PerformanceMonitor
            End Get
        End Property

        Sub New(ByVal Category As String, ByVal Message As String, _
                ByVal EventCode As EventCodes, ByVal DetailCode As Integer, _
                Optional ByVal EventSource As Object = Nothing)
            MyBase.New(Category, Message, EventCode, DetailCode, EventSource)
        End Sub

        ''' <summary>
        ''' This also writes to the ASP.NET request trace before the normal raise, so timings appear
        ''' beside other trace output for the request.
        ''' </summary>
        Public Overrides Sub Raise()
            ' Current is Nothing outside a request, such as on a background thread. In that case
            ' only the base raise runs.
            If Not Current Is Nothing Then
                ' The message gets the local time with seven fractional-second digits, which is
                ' 100-nanosecond resolution. For example, "Load" becomes "Load -> " followed by
                ' that timestamp.
                Current.Trace.Write(Me.Category, _
                                    String.Concat(Me.Message, " -> ", Now.ToString("yyyy-MM-dd HH:mm:ss.fffffff")))
            End If
            ' This runs whether or not a request context exists, so the event is always raised.
            MyBase.Raise()
        End Sub
    End Class

    Public Class DataAccessError
        Inherits BaseEvents

        Public Overrides ReadOnly Property EventType As EventTypes
            Get
                Return EventTypes.DataAccessError
            End Get
        End Property

        Sub New(ByVal Category As String, ByVal Message As String, _
                ByVal EventCode As EventCodes, ByVal DetailCode As Integer, _
                Optional ByVal EventSource As Object = Nothing)
            MyBase.New(Category, Message, EventCode, DetailCode, EventSource)
        End Sub

    End Class

    Public Class GeneralError
        Inherits BaseEvents

        Public Overrides ReadOnly Property EventType As EventTypes
            Get
                Return EventTypes.GeneralError
            End Get
        End Property

        Sub New(ByVal Category As String, ByVal Message As String, _
                ByVal EventCode As EventCodes, ByVal DetailCode As Integer, _
                Optional ByVal EventSource As Object = Nothing)
            MyBase.New(Category, Message, EventCode, DetailCode, EventSource)
        End Sub

    End Class

    Public Class Tracking
        Inherits BaseEvents

        Public Overrides ReadOnly Property EventType As EventTypes
            Get
                Return EventTypes.Tracking
            End Get
        End Property

        Sub New(ByVal Category As String, ByVal Message As String, _
                ByVal EventCode As EventCodes, ByVal DetailCode As Integer, _
                Optional ByVal EventSource As Object = Nothing)
            MyBase.New(Category, Message, EventCode, DetailCode, EventSource)
        End Sub

    End Class

    Public Class Messaging
        Inherits BaseEvents

        Public Overrides ReadOnly Property EventType As EventTypes
            Get
                Return EventTypes.Messaging
            End Get
        End Property

        Sub New(ByVal Category As String, ByVal Message As String, _
                ByVal EventCode As EventCodes, ByVal DetailCode As Integer, _
                Optional ByVal EventSource As Object = Nothing)
            MyBase.New(Category, Message, EventCode, DetailCode, EventSource)
        End Sub

    End Class

    Public Class TraceEvent
        Inherits BaseEvents

        Public Overrides ReadOnly Property EventType As EventTypes
            Get
                Return EventTypes.Trace
            End Get
        End Property

        ''' <summary>
        ''' Category is always "TraceEvent", the code is General and the detail is 0. Only the
        ''' message varies.
        ''' </summary>
        Public Sub New(ByVal Message As String)
            MyBase.New("TraceEvent", Message, EventCodes.General, 0)
        End Sub

    End Class

End Namespace
