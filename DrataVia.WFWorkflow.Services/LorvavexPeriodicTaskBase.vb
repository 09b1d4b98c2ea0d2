Imports System.ComponentModel.Composition
Imports System.Configuration
Imports System.Threading
Imports DrataVia.Monitoring

''' <summary>
''' Base of the background tasks (archiving, item execution, keep-alive, ...). Every subclass is a
''' MEF export; Start runs them all from one timer, each one on its own thread when NeedsExecution
''' says so. A run calls ProcessItem until it returns False, meaning nothing more is waiting.
''' </summary>
<InheritedExport()>
Public MustInherit Class LorvavexPeriodicTaskBase

    Private Shared ReadOnly _lock As New Object
    Private Shared _timer As Timer
    Private Shared _tasks As LorvavexPeriodicTaskBase()
    Private Shared _CurrentCulture As System.Globalization.CultureInfo

#Region "Task Properties"

    ''' <summary>
    ''' Name the task's messages are written under.
    ''' </summary>
    Protected MustOverride ReadOnly Property TaskName As String

    ''' <summary>
    ''' Tasks are looked at in ascending order on every tick.
    ''' </summary>
    Public Overridable ReadOnly Property TaskOrder As Integer
        Get
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Time of day the task may start from; with EndTime, the window it runs in. A window whose
    ''' end is before its start runs over midnight.
    ''' </summary>
    Protected Overridable Property StartTime As TimeSpan?

    Protected Overridable Property EndTime As TimeSpan?

    ''' <summary>
    ''' Least time between the starts of two runs.
    ''' </summary>
    Protected Overridable Property ExecDelay As TimeSpan?

    Protected Overridable Property IsDisabled As Boolean

    ''' <summary>
    ''' Start of the last run; Nothing before the first one.
    ''' </summary>
    Protected lastExec As Date?

    Protected Property IsProcessing As Boolean
        Get
            SyncLock Me
                Return _isProcessing
            End SyncLock
        End Get
        Set(value As Boolean)
            SyncLock Me
                _isProcessing = value
            End SyncLock
        End Set
    End Property
    Private _isProcessing As Boolean

    Protected Property IsStopping As Boolean
        Get
            SyncLock Me
                Return _isStopping
            End SyncLock
        End Get
        Set(value As Boolean)
            SyncLock Me
                _isStopping = value
            End SyncLock
        End Set
    End Property
    Private _isStopping As Boolean

#End Region

#Region "Task Execution"

    ''' <summary>
    ''' One unit of work. True means more is waiting and it is called again at once.
    ''' </summary>
    Protected MustOverride Function ProcessItem() As Boolean

    Protected Friend Overridable Function NeedsExecution() As Boolean
        If IsDisabled OrElse IsStopping Then Return False

        If StartTime.HasValue AndAlso EndTime.HasValue Then
            Dim timeOfDay As TimeSpan = Now.TimeOfDay
            Dim inWindow As Boolean
            If StartTime.Value <= EndTime.Value Then
                inWindow = timeOfDay >= StartTime.Value AndAlso timeOfDay < EndTime.Value
            Else
                inWindow = timeOfDay >= StartTime.Value OrElse timeOfDay < EndTime.Value
            End If
            If Not inWindow Then Return False
        End If

        If lastExec.HasValue AndAlso ExecDelay.HasValue Then
            Return Now >= lastExec.Value.Add(ExecDelay.Value)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Runs the task unless a run is still going on.
    ''' </summary>
    Public Sub Execute()
        SyncLock Me
            If _isProcessing Then Return
            _isProcessing = True
        End SyncLock
        lastExec = Now
        ProcessAll()
    End Sub

    Protected Overridable Sub ProcessAll()
        Try
            Thread.CurrentThread.CurrentUICulture = CurrentCulture()
            Thread.CurrentThread.CurrentCulture = CurrentCulture()

            While Not IsStopping AndAlso ProcessItem()
            End While
        Catch ex As Exception
            Log(TaskName, "Execute error @ " & TimeOfDay, ex)
        Finally
            IsProcessing = False
        End Try
    End Sub

    Public Overridable Sub StopProcess()
        IsStopping = True
    End Sub

    ''' <summary>
    ''' Writes a task message; with an exception it is raised as an error.
    ''' </summary>
    Protected Sub Log(source As String, message As String, ex As Exception)
        If ex Is Nothing Then
            Events.Raise(EventTypes.Information, $"{TaskName} - {source}", message, EventCodes.General, Nothing)
        Else
            Events.Raise(EventTypes.GeneralError, $"{TaskName} - {source}", $"{message}{vbCrLf}{ex}", EventCodes.General, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Timer threads do not carry the web culture, and dates and numbers are read with it: the
    ''' globalization Culture, then UICulture, then WFTools.Language with pt-BR as default.
    ''' </summary>
    Protected Shared Function CurrentCulture() As System.Globalization.CultureInfo
        If _CurrentCulture Is Nothing Then
            Dim section = TryCast(ConfigurationManager.GetSection("system.web/globalization"), System.Web.Configuration.GlobalizationSection)
            If section IsNot Nothing Then
                Dim culture As String = If(section.Culture, section.UICulture)
                If Not String.IsNullOrWhiteSpace(culture) Then
                    _CurrentCulture = New System.Globalization.CultureInfo(culture)
                End If
            End If
            If _CurrentCulture Is Nothing Then
                _CurrentCulture = New System.Globalization.CultureInfo(Library.Settings.GetSetting(Of String)("WFTools.Language", "pt-BR"))
            End If
        End If
        Return _CurrentCulture
    End Function

#End Region

#Region "Scheduler"

    ''' <summary>
    ''' Starts the scheduler once per application: every minute each task that needs it is run.
    ''' </summary>
    Public Shared Sub Start()
        SyncLock _lock
            If _timer IsNot Nothing Then Return
            ' A failure here is logged and leaves the tasks stopped; the application still starts.
            Try
                _tasks = Library.MEFHelper.List(Of LorvavexPeriodicTaskBase)().OrderBy(Function(t) t.TaskOrder).ToArray()
                AddHandler AppDomain.CurrentDomain.DomainUnload, Sub(sender, e) StopAll()
                _timer = New Timer(AddressOf RunTasks, Nothing, TimeSpan.FromMinutes(1), TimeSpan.FromMinutes(1))
            Catch ex As Exception
                Events.Raise(EventTypes.GeneralError, "Lorvavex background tasks", ex.ToString(), EventCodes.General, Nothing)
            End Try
        End SyncLock
    End Sub

    Public Shared Sub StopAll()
        SyncLock _lock
            If _timer Is Nothing Then Return
            _timer.Dispose()
            _timer = Nothing
            For Each task In _tasks
                Try
                    task.StopProcess()
                Catch ex As Exception
                    task.Log("StopProcess", "Stop error @ " & TimeOfDay, ex)
                End Try
            Next
        End SyncLock
    End Sub

    Private Shared Sub RunTasks(state As Object)
        For Each task In _tasks
            Try
                If Not task.IsProcessing AndAlso task.NeedsExecution() Then
                    Tasks.Task.Factory.StartNew(AddressOf task.Execute, Tasks.TaskCreationOptions.LongRunning)
                End If
            Catch ex As Exception
                task.Log("NeedsExecution", "Schedule error @ " & TimeOfDay, ex)
            End Try
        Next
    End Sub

#End Region

End Class
