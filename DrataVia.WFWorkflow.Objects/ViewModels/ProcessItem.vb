' Defines serializable view models for workflow processes. ProcessItem links an item to sequences
' of ProcessItemHistory events and ProcessItemStage records, and WorkflowProcess holds a process's
' configuration, lists of Identity, Node and Prioridade values, and time and deadline settings.
' Every property is a plain get/set over a private field, with no validation, defaults or derived
' values. New instances therefore have Nothing in references, strings and sequences, 0 in numbers,
' False in flags and DateTime.MinValue in dates. The types relate only through those sequence
' properties, and nothing enforces consistency across them.
Imports DrataVia.WFWorkflow.ViewModels
Namespace ViewModels
''' <summary>
''' ProcessItem ties an item's Id, Title, Owner and start date to two sequences: History of
''' ProcessItemHistory events and StoppedAt of ProcessItemStage records. Both are kept by reference
''' as assigned and are Nothing until set, so readers should test for Nothing before enumerating.
''' </summary>
<Serializable()>   _
Public Class ProcessItem
    Private _Id As Integer
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(value As Integer)
            _Id = value
        End Set
    End Property


    Private _Title As String
    Public Property Title() As String
        Get
            Return _Title
        End Get
        Set(value As String)
            _Title = value
        End Set
    End Property

    ''' <summary>
    ''' Owner holds a reference to an Identity. Assigning the same instance to several items shares
    ''' it, so a change made through one is seen by all.
    ''' </summary>
    Private _Owner As Identity
    Public Property Owner() As Identity
        Get
            Return _Owner
        End Get
        Set(value As Identity)
            _Owner = value
        End Set
    End Property

    ''' <summary>
    ''' DateTime is a value type, so an unassigned DateStarted reads as DateTime.MinValue rather
    ''' than Nothing. There is no separate flag marking the date as unset.
    ''' </summary>
    Private _DateStarted As DateTime
    Public Property DateStarted() As DateTime
        Get
            Return _DateStarted
        End Get
        Set(value As DateTime)
            _DateStarted = value
        End Set
    End Property

    ''' <summary>
    ''' Events come in whatever order the assigned sequence yields, because no sorting by
    ''' DateExecuted happens here.
    ''' </summary>
    Private _History As IEnumerable(Of ProcessItemHistory)
    Public Property History() As IEnumerable(Of ProcessItemHistory)
        Get
            Return _History
        End Get
        Set(value As IEnumerable(Of ProcessItemHistory))
            _History = value
        End Set
    End Property

    ''' <summary>
    ''' StoppedAt can hold several stages at once, since it is a sequence rather than a single
    ''' ProcessItemStage. An empty sequence and Nothing are both possible and distinct.
    ''' </summary>
    Private _StoppedAt As IEnumerable(Of ProcessItemStage)
    Public Property StoppedAt() As IEnumerable(Of ProcessItemStage)
        Get
            Return _StoppedAt
        End Get
        Set(value As IEnumerable(Of ProcessItemStage))
            _StoppedAt = value
        End Set
    End Property

End Class

''' <summary>
''' Represents one history event: an event number, the Identity recorded as executor and the
''' execution time. As with DateStarted, an unset DateExecuted is DateTime.MinValue.
''' </summary>
<Serializable()>   _
Public Class ProcessItemHistory
    Private _EventId As Integer
    Public Property EventId() As Integer
        Get
            Return _EventId
        End Get
        Set(value As Integer)
            _EventId = value
        End Set
    End Property


    Private _Executor As Identity
    Public Property Executor() As Identity
        Get
            Return _Executor
        End Get
        Set(value As Identity)
            _Executor = value
        End Set
    End Property

    Private _DateExecuted As DateTime
    Public Property DateExecuted() As DateTime
        Get
            Return _DateExecuted
        End Get
        Set(value As DateTime)
            _DateExecuted = value
        End Set
    End Property

End Class

''' <summary>
''' Pairs a stage Id with a User Identity, and ProcessItem.StoppedAt holds a sequence of these.
''' </summary>
<Serializable()>   _
Public Class ProcessItemStage
    Private _Id As Integer
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(value As Integer)
            _Id = value
        End Set
    End Property

    Private _User As Identity
    Public Property User() As Identity
        Get
            Return _User
        End Get
        Set(value As Identity)
            _User = value
        End Set
    End Property

End Class

''' <summary>
''' Holds a process definition's settings: identifiers, names and texts, Identity lists, on/off
''' flags, archive and counter options, week time windows, deadline values and message templates,
''' plus Node items and Prioridade entries. No member checks or relates to another, so consistency
''' between fields rests on whoever fills the object.
''' </summary>
<Serializable()>   _
Public Class WorkflowProcess

    ''' <summary>
    ''' Id and AreaId are strings here while FirstStageId is an Integer. Any conversion between them
    ''' and numeric ids is done by callers, not by this class.
    ''' </summary>
    Private _Id As String
    Public Property Id() As String
        Get
            Return _Id
        End Get
        Set(value As String)
            _Id = value
        End Set
    End Property

    Private _AreaId As String
    Public Property AreaId() As String
        Get
            Return _AreaId
        End Get
        Set(value As String)
            _AreaId = value
        End Set
    End Property
    Private _FirstStageId As Integer
    Public Property FirstStageId() As Integer
        Get
            Return _FirstStageId
        End Get
        Set(value As Integer)
            _FirstStageId = value
        End Set
    End Property

    Private _Name As String
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property

    Private _Description As String
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(value As String)
            _Description = value
        End Set
    End Property

    Private _ItemTitle As String
    Public Property ItemTitle() As String
        Get
            Return _ItemTitle
        End Get
        Set(value As String)
            _ItemTitle = value
        End Set
    End Property

    Private _Managers As IEnumerable(Of Identity)
    Public Property Managers() As IEnumerable(Of Identity)
        Get
            Return _Managers
        End Get
        Set(value As IEnumerable(Of Identity))
            _Managers = value
        End Set
    End Property

    Private _Creator As Identity
    Public Property Creator() As Identity
        Get
            Return _Creator
        End Get
        Set(value As Identity)
            _Creator = value
        End Set
    End Property

    Private _Editor As Identity
    Public Property Editor() As Identity
        Get
            Return _Editor
        End Get
        Set(value As Identity)
            _Editor = value
        End Set
    End Property

    ''' <summary>
    ''' Short limits the stored number to -32768 through 32767. A larger Integer fails with an
    ''' overflow when converted for the setter, not inside it.
    ''' </summary>
    Private _DaysBeforeArchive As Short
    Public Property DaysBeforeArchive() As Short
        Get
            Return _DaysBeforeArchive
        End Get
        Set(value As Short)
            _DaysBeforeArchive = value
        End Set
    End Property

    ''' <summary>
    ''' Every Boolean flag in this class starts as False, so a newly built instance has each of
    ''' these options off until set.
    ''' </summary>
    Private _SkipDuplicated As Boolean
    Public Property SkipDuplicated() As Boolean
        Get
            Return _SkipDuplicated
        End Get
        Set(value As Boolean)
            _SkipDuplicated = value
        End Set
    End Property

    Private _AllowComments As Boolean
    Public Property AllowComments() As Boolean
        Get
            Return _AllowComments
        End Get
        Set(value As Boolean)
            _AllowComments = value
        End Set
    End Property

    Private _AllowStageAttachments As Boolean
    Public Property AllowStageAttachments() As Boolean
        Get
            Return _AllowStageAttachments
        End Get
        Set(value As Boolean)
            _AllowStageAttachments = value
        End Set
    End Property

    Private _GroupAttachments As Boolean
    Public Property GroupAttachments() As Boolean
        Get
            Return _GroupAttachments
        End Get
        Set(value As Boolean)
            _GroupAttachments = value
        End Set
    End Property

    Private _HideId As Boolean
    Public Property HideId() As Boolean
        Get
            Return _HideId
        End Get
        Set(value As Boolean)
            _HideId = value
        End Set
    End Property

    Private _KeepItem As Boolean
    Public Property KeepItem() As Boolean
        Get
            Return _KeepItem
        End Get
        Set(value As Boolean)
            _KeepItem = value
        End Set
    End Property

    Private _UseCounter As Boolean
    Public Property UseCounter() As Boolean
        Get
            Return _UseCounter
        End Get
        Set(value As Boolean)
            _UseCounter = value
        End Set
    End Property

    ''' <summary>
    ''' IsActive and IsActiveButtonClick are separate fields, and changing one leaves the other
    ''' untouched.
    ''' </summary>
    Private _IsActive As Boolean
    Public Property IsActive() As Boolean
        Get
            Return _IsActive
        End Get
        Set(value As Boolean)
            _IsActive = value
        End Set
    End Property

    Private _IsActiveButtonClick As Boolean
    Public Property IsActiveButtonClick() As Boolean
        Get
            Return _IsActiveButtonClick
        End Get
        Set(value As Boolean)
            _IsActiveButtonClick = value
        End Set
    End Property

    ''' <summary>
    ''' DateCreated and DateChanged are plain DateTime values with no check that DateChanged is
    ''' later. Both read DateTime.MinValue when unset.
    ''' </summary>
    Private _DateCreated As DateTime
    Public Property DateCreated() As DateTime
        Get
            Return _DateCreated
        End Get
        Set(value As DateTime)
            _DateCreated = value
        End Set
    End Property

    Private _DateChanged As DateTime
    Public Property DateChanged() As DateTime
        Get
            Return _DateChanged
        End Get
        Set(value As DateTime)
            _DateChanged = value
        End Set
    End Property

    Private _IsEditing As Boolean
    Public Property IsEditing() As Boolean
        Get
            Return _IsEditing
        End Get
        Set(value As Boolean)
            _IsEditing = value
        End Set
    End Property

    ''' <summary>
    ''' Items, Priorities and the three Identity group lists keep the sequence references they are
    ''' given. Deferred queries re-run on each enumeration, and changes to an underlying list show
    ''' through.
    ''' </summary>
    Private _Items As IEnumerable(Of Node)
    Public Property Items() As IEnumerable(Of Node)
        Get
            Return _Items
        End Get
        Set(value As IEnumerable(Of Node))
            _Items = value
        End Set
    End Property

    Private _Priorities As IEnumerable(Of Prioridade)
    Public Property Priorities() As IEnumerable(Of Prioridade)
        Get
            Return _Priorities
        End Get
        Set(value As IEnumerable(Of Prioridade))
            _Priorities = value
        End Set
    End Property

    ''' <summary>
    ''' SimplifiedGPSGroups, NoGPSGroups and NoDetailsGroups are independent lists. Nothing here
    ''' stops one Identity from appearing in several of them, or twice in one.
    ''' </summary>
    Private _SimplifiedGPSGroups As IEnumerable(Of Identity)
    Public Property SimplifiedGPSGroups() As IEnumerable(Of Identity)
        Get
            Return _SimplifiedGPSGroups
        End Get
        Set(value As IEnumerable(Of Identity))
            _SimplifiedGPSGroups = value
        End Set
    End Property

    Private _NoGPSGroups As IEnumerable(Of Identity)
    Public Property NoGPSGroups() As IEnumerable(Of Identity)
        Get
            Return _NoGPSGroups
        End Get
        Set(value As IEnumerable(Of Identity))
            _NoGPSGroups = value
        End Set
    End Property

    Private _NoDetailsGroups As IEnumerable(Of Identity)
    Public Property NoDetailsGroups() As IEnumerable(Of Identity)
        Get
            Return _NoDetailsGroups
        End Get
        Set(value As IEnumerable(Of Identity))
            _NoDetailsGroups = value
        End Set
    End Property

    Private _AllowMobile As Boolean
    Public Property AllowMobile() As Boolean
        Get
            Return _AllowMobile
        End Get
        Set(value As Boolean)
            _AllowMobile = value
        End Set
    End Property

    ''' <summary>
    ''' Weekday, Saturday and Sunday start and end times are kept as raw strings. No format is
    ''' parsed or enforced here, and nothing ensures a start precedes its end.
    ''' </summary>
    Private _WeekdayStart As String
    Public Property WeekdayStart() As String
        Get
            Return _WeekdayStart
        End Get
        Set(value As String)
            _WeekdayStart = value
        End Set
    End Property

    Private _WeekdayEnd As String
    Public Property WeekdayEnd() As String
        Get
            Return _WeekdayEnd
        End Get
        Set(value As String)
            _WeekdayEnd = value
        End Set
    End Property

    Private _SaturdayStart As String
    Public Property SaturdayStart() As String
        Get
            Return _SaturdayStart
        End Get
        Set(value As String)
            _SaturdayStart = value
        End Set
    End Property

    Private _SaturdayEnd As String
    Public Property SaturdayEnd() As String
        Get
            Return _SaturdayEnd
        End Get
        Set(value As String)
            _SaturdayEnd = value
        End Set
    End Property

    Private _SundayStart As String
    Public Property SundayStart() As String
        Get
            Return _SundayStart
        End Get
        Set(value As String)
            _SundayStart = value
        End Set
    End Property

    Private _SundayEnd As String
    Public Property SundayEnd() As String
        Get
            Return _SundayEnd
        End Get
        Set(value As String)
            _SundayEnd = value
        End Set
    End Property

    ''' <summary>
    ''' DeadLine, DeadLineType and PrazoDinamico are stored independently with no checks, so any
    ''' combination is accepted, including 0 for both Integers.
    ''' </summary>
    Private _DeadLine As Integer
    Public Property DeadLine() As Integer
        Get
            Return _DeadLine
        End Get
        Set(value As Integer)
            _DeadLine = value
        End Set
    End Property

    Private _DeadLineType As Integer
    Public Property DeadLineType() As Integer
        Get
            Return _DeadLineType
        End Get
        Set(value As Integer)
            _DeadLineType = value
        End Set
    End Property

    Private _PrazoDinamico As String
    Public Property PrazoDinamico() As String
        Get
            Return _PrazoDinamico
        End Get
        Set(value As String)
            _PrazoDinamico = value
        End Set
    End Property

    ''' <summary>
    ''' Both message templates are stored as given text, and no processing of their content happens
    ''' in this class.
    ''' </summary>
    Private _MessageSentTemplate As String
    Public Property MessageSentTemplate() As String
        Get
            Return _MessageSentTemplate
        End Get
        Set(value As String)
            _MessageSentTemplate = value
        End Set
    End Property

    Private _MessageReplyTemplate As String
    Public Property MessageReplyTemplate() As String
        Get
            Return _MessageReplyTemplate
        End Get
        Set(value As String)
            _MessageReplyTemplate = value
        End Set
    End Property

End Class

End Namespace
