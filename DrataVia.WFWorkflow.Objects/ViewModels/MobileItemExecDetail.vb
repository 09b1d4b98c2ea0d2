' Carries the state of one workflow step execution for mobile use: step and item identifiers,
' names, SLA numbers with optional deadlines, GPS readings, and the outcome as ExecStatus,
' ExecMessage and an untyped ExecData payload. All members are plain field wrappers with no
' validation, and the constructor does nothing. A new instance therefore has 0 in numeric fields,
' Nothing in strings, deadlines and sequences, and Pending as its status.
Imports DrataVia.DataMapper.DMPAttributes
Namespace ViewModels
<Serializable()>   _
Public Class MobileItemExecDetail
    ''' <summary>
    ''' The enum is backed by Short, and the second group of names are aliases. OK equals Finished
    ''' (1), Cancel equals Cancelled (3), Fail equals Error (2) and ScheduledWait equals Pending
    ''' (0), so comparing an alias with its partner is always True.
    ''' </summary>
    Public Enum ExecuteStatus As Short
        Pending = 0
        Finished = 1
        ''' <summary>
        ''' Error is bracketed because it is a Visual Basic keyword.
        ''' </summary>
        [Error] = 2
        Cancelled = 3

        ' Nomes usados pela execução móvel (Services.Mobile, MobileManager).
        OK = Finished
        Cancel = Cancelled
        Fail = [Error]
        ''' <summary>
        ''' Because values are shared, converting 0 back to text may give either Pending or
        ''' ScheduledWait. Code that needs a specific meaning must compare by value rather than by
        ''' the string name.
        ''' </summary>
        ScheduledWait = Pending
    End Enum

    Public Sub New()

    End Sub

    Private _StepId As Integer
    Public Property StepId() As Integer
        Get
            Return _StepId
        End Get
        Set(value As Integer)
            _StepId = value
        End Set
    End Property

    Private _StepName As String
    Public Property StepName() As String
        Get
            Return _StepName
        End Get
        Set(value As String)
            _StepName = value
        End Set
    End Property

    Private _StepItemId As Integer
    Public Property StepItemId() As Integer
        Get
            Return _StepItemId
        End Get
        Set(value As Integer)
            _StepItemId = value
        End Set
    End Property

    Private _Message As String
    Public Property Message() As String
        Get
            Return _Message
        End Get
        Set(value As String)
            _Message = value
        End Set
    End Property

    Private _ProcessId As Integer
    Public Property ProcessId() As Integer
        Get
            Return _ProcessId
        End Get
        Set(value As Integer)
            _ProcessId = value
        End Set
    End Property

    Private _ItemProcessId As Integer
    Public Property ItemProcessId() As Integer
        Get
            Return _ItemProcessId
        End Get
        Set(value As Integer)
            _ItemProcessId = value
        End Set
    End Property

    Private _ItemWorkflowId As Integer
    Public Property ItemWorkflowId() As Integer
        Get
            Return _ItemWorkflowId
        End Get
        Set(value As Integer)
            _ItemWorkflowId = value
        End Set
    End Property

    Private _ItemName As String
    Public Property ItemName() As String
        Get
            Return _ItemName
        End Get
        Set(value As String)
            _ItemName = value
        End Set
    End Property

    ''' <summary>
    ''' StepType and StepTypeId are stored independently, and setting one does not change the other.
    ''' Whoever fills the object must keep them in agreement.
    ''' </summary>
    Private _StepType As Constantes.TipoEtapa
    Public Property StepType() As Constantes.TipoEtapa
        Get
            Return _StepType
        End Get
        Set(value As Constantes.TipoEtapa)
            _StepType = value
        End Set
    End Property

    Private _StepTypeId As Integer
    Public Property StepTypeId() As Integer
        Get
            Return _StepTypeId
        End Get
        Set(value As Integer)
            _StepTypeId = value
        End Set
    End Property

    Private _ActivityId As Integer
    Public Property ActivityId() As Integer
        Get
            Return _ActivityId
        End Get
        Set(value As Integer)
            _ActivityId = value
        End Set
    End Property

    Private _ItemStatus As String
    Public Property ItemStatus() As String
        Get
            Return _ItemStatus
        End Get
        Set(value As String)
            _ItemStatus = value
        End Set
    End Property

    Private _AssignedTo As String
    Public Property AssignedTo() As String
        Get
            Return _AssignedTo
        End Get
        Set(value As String)
            _AssignedTo = value
        End Set
    End Property

    Private _StepSLA As Integer
    Public Property StepSLA() As Integer
        Get
            Return _StepSLA
        End Get
        Set(value As Integer)
            _StepSLA = value
        End Set
    End Property

    ''' <summary>
    ''' The deadline is Nullable so an absent deadline stays Nothing instead of DateTime.MinValue.
    ''' Check HasValue before reading Value, which throws when empty.
    ''' </summary>
    Private _StepDeadline As Nullable(Of DateTime)
    Public Property StepDeadline() As Nullable(Of DateTime)
        Get
            Return _StepDeadline
        End Get
        Set(value As Nullable(Of DateTime))
            _StepDeadline = value
        End Set
    End Property

    Private _ItemSLA As Integer
    Public Property ItemSLA() As Integer
        Get
            Return _ItemSLA
        End Get
        Set(value As Integer)
            _ItemSLA = value
        End Set
    End Property

    ''' <summary>
    ''' Same rule as StepDeadline: check HasValue before reading Value.
    ''' </summary>
    Private _ItemDeadline As Nullable(Of DateTime)
    Public Property ItemDeadline() As Nullable(Of DateTime)
        Get
            Return _ItemDeadline
        End Get
        Set(value As Nullable(Of DateTime))
            _ItemDeadline = value
        End Set
    End Property

    ''' <summary>
    ''' The setter keeps the caller's sequence reference, so a deferred query is re-run on each
    ''' enumeration. It is Nothing until assigned.
    ''' </summary>
    Private _Gps As IEnumerable(Of GPSView)
    Public Property Gps() As IEnumerable(Of GPSView)
        Get
            Return _Gps
        End Get
        Set(value As IEnumerable(Of GPSView))
            _Gps = value
        End Set
    End Property


    Private _ExecIdentifier As String
    Public Property ExecIdentifier() As String
        Get
            Return _ExecIdentifier
        End Get
        Set(value As String)
            _ExecIdentifier = value
        End Set
    End Property


    ''' <summary>
    ''' ExecData is typed as Object, so any value fits and readers must cast to the type the
    ''' producer stored. The Serializable attribute only carries it through runtime serialization if
    ''' that runtime type is serializable too.
    ''' </summary>
    Private _ExecData As Object
    Public Property ExecData() As Object
        Get
            Return _ExecData
        End Get
        Set(value As Object)
            _ExecData = value
        End Set
    End Property

    ''' <summary>
    ''' ExecStatus defaults to Pending (0) on a new instance, since 0 is the enum's zero value.
    ''' </summary>
    Private _ExecStatus As ExecuteStatus
    Public Property ExecStatus() As ExecuteStatus
        Get
            Return _ExecStatus
        End Get
        Set(value As ExecuteStatus)
            _ExecStatus = value
        End Set
    End Property

    Private _ExecMessage As String
    Public Property ExecMessage() As String
        Get
            Return _ExecMessage
        End Get
        Set(value As String)
            _ExecMessage = value
        End Set
    End Property

End Class
End Namespace
