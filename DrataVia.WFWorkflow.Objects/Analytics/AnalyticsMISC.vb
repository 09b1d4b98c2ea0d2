' Holds the data carriers for workflow analytics. StepsExec is a per-step row whose DMP attributes
' name a listing that takes start date, end date and process ids, and tie each stored property to
' a result field. It converts its second counts into TimeSpan values and hours:minutes:seconds
' text. ListParameters gathers filter and paging values in public fields. The Analytics.List
' classes describe processes, request details, roles, SLA buckets, steps and users, and most of
' them carry SLAResult sequences. Apart from ReqDetailItem, each class compares equal on one
' integer key and returns that key as its hash code, so hashed collections keep one entry per key.
Imports System
Imports System.Collections.Generic
Imports DrataVia.Objects
Imports DrataVia.DataMapper.DMPAttributes


Namespace Analytics

    ''' <summary>
    ''' One aggregated row per step and process. The procedure attribute carries a group name, a
    ''' listing name and its three parameter names as a single semicolon-separated string.
    ''' </summary>
    <Serializable> _
    <DMPProcedureClass("WFWorkflow", "wpa_ListStepsExecTime", "@STARTDATE;@ENDDATE;@PROCESSIDS")> _
    Public Class StepsExec

        ''' <summary>
        ''' StepId is the row's identity for Equals and GetHashCode below, and it is the only
        ''' property in the class marked with DMPIdProperty.
        ''' </summary>
        Private _StepId As Integer
        <DMPIdProperty("ETA_N_CODIGO", 0, False)> _
        Public Overridable Property StepId() As Integer
            Get
                Return _StepId
            End Get
            Set(ByVal value As Integer)
                _StepId = value
            End Set
        End Property
        Private _StepName As String
        <DMPProperty("ETA_C_NOME", 0, Nothing, False, False)> _
        Public Overridable Property StepName() As String
            Get
                Return _StepName
            End Get
            Set(ByVal value As String)
                _StepName = value
            End Set
        End Property
        Private _ProcessId As Integer
        <DMPProperty("PRO_N_CODIGO", 0, Nothing, False, False)> _
        Public Overridable Property ProcessId() As Integer
            Get
                Return _ProcessId
            End Get
            Set(ByVal value As Integer)
                _ProcessId = value
            End Set
        End Property
        Private _ProcessName As String
        <DMPProperty("PRO_C_NOME", 0, Nothing, False, False)> _
        Public Overridable Property ProcessName() As String
            Get
                Return _ProcessName
            End Get
            Set(ByVal value As String)
                _ProcessName = value
            End Set
        End Property
        ''' <summary>
        ''' Number of executions counted for the step, stored exactly as read, with no relation
        ''' enforced to TotalTime or WorkTime.
        ''' </summary>
        Private _ExecCount As Integer
        <DMPProperty("EXECCOUNT", 0, Nothing, False, False)> _
        Public Overridable Property ExecCount() As Integer
            Get
                Return _ExecCount
            End Get
            Set(ByVal value As Integer)
                _ExecCount = value
            End Set
        End Property
        ''' <summary>
        ''' A count of seconds, because the TimeSpan properties below read it through New
        ''' TimeSpan(0, 0, seconds). An Int32 holds up to about 68 years of seconds, which is well
        ''' inside TimeSpan's range, so the conversion cannot overflow.
        ''' </summary>
        Private _TotalTime As Integer
        <DMPProperty("TOTALTIME", 0, Nothing, False, False)> _
        Public Overridable Property TotalTime() As Integer
            Get
                Return _TotalTime
            End Get
            Set(ByVal value As Integer)
                _TotalTime = value
            End Set
        End Property

        ''' <summary>
        ''' Recomputed on every read, so it always follows the current TotalTime. For example, 5400
        ''' seconds gives 1 hour 30 minutes.
        ''' </summary>
        Public Overridable ReadOnly Property TotalTimespan() As TimeSpan
            Get
                Return New TimeSpan(0, 0, Me.TotalTime)
            End Get
        End Property

        Public Overridable ReadOnly Property TotalTimeFormatted() As String
            Get
                Dim ts As TimeSpan = New TimeSpan(0, 0, Me.TotalTime)
                ' TotalHours is used rather than Hours, so whole days fold into the hour part, and
                ' "mm\:ss" supplies only the minute and second components, with the colon escaped
                ' as custom TimeSpan formats require. For example, 90061 s is 1 day 1 h 1 min 1 s;
                ' TotalHours is about 25.017, truncated to 25, giving "25:01:01". 3661 s gives
                ' "01:01:01". The "00" pattern pads but does not cap, so 360000 s gives
                ' "100:00:00".
                Return String.Format("{0}:{1}", Math.Truncate(ts.TotalHours).ToString("00"), ts.ToString("mm\:ss"))
            End Get
        End Property

        ''' <summary>
        ''' Also a count of seconds, read the same way as TotalTime. No code here keeps WorkTime
        ''' within TotalTime.
        ''' </summary>
        Private _WorkTime As Integer
        <DMPProperty("WORKTIME", 0, Nothing, False, False)> _
        Public Overridable Property WorkTime() As Integer
            Get
                Return _WorkTime
            End Get
            Set(ByVal value As Integer)
                _WorkTime = value
            End Set
        End Property

        ''' <summary>
        ''' Same conversion as TotalTimespan, applied to WorkTime and rebuilt on each read.
        ''' </summary>
        Public Overridable ReadOnly Property WorkTimespan() As TimeSpan
            Get
                Return New TimeSpan(0, 0, Me.WorkTime)
            End Get
        End Property


        Public Overridable ReadOnly Property WorkTimeFormatted() As String
            Get
                ' Same formatting as TotalTimeFormatted. For example, WorkTime 7325 s gives
                ' "02:02:05".
                Dim ts As TimeSpan = New TimeSpan(0, 0, Me.WorkTime)
                Return String.Format("{0}:{1}", Math.Truncate(ts.TotalHours).ToString("00"), ts.ToString("mm\:ss"))
            End Get
        End Property


        ''' <summary>
        ''' Identity is StepId alone. Two rows for the same step with a different ProcessId, count
        ''' or times compare equal, so Distinct, a HashSet or Contains treats them as one. Nothing,
        ''' or an object of another type, yields False through TryCast.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim typedObj As StepsExec = TryCast(obj, StepsExec)
            Return typedObj IsNot Nothing AndAlso typedObj.StepId = Me.StepId
        End Function

        ''' <summary>
        ''' Override method for correct equals comparison.
        ''' </summary>
        ''' <returns>Int containing hash code for this object.</returns>
        Public Overrides Function GetHashCode() As Integer
            ' The id itself is the hash, matching Equals. Changing StepId after the object is
            ' stored in a hashed collection leaves it under its old hash.
            Return Me.StepId
        End Function

    End Class

    ''' <summary>
    ''' Filter and paging values passed around as one object. They are plain public fields, so no
    ''' check runs on assignment. Unset integers stay 0 and unset dates stay DateTime.MinValue, so a
    ''' reader cannot tell an unset filter from an explicit 0 or MinValue.
    ''' </summary>
    Public Class ListParameters
        Public ProcessId As Integer = 0
        Public StepId As Integer = 0
        ''' <summary>
        ''' ItemName and SearchText start as Nothing, not as an empty string.
        ''' </summary>
        Public ItemName As String
        Public ItemId As Integer = 0

        ''' <summary>
        ''' All five date bounds start at DateTime.MinValue. Nothing here checks that a start date
        ''' precedes its matching end date.
        ''' </summary>
        Public StartDate As DateTime = DateTime.MinValue
        Public EndDate As DateTime = DateTime.MinValue
        Public StepEndDate As DateTime = DateTime.MinValue
        Public DueStartDate As DateTime = DateTime.MinValue
        Public DueEndDate As DateTime = DateTime.MinValue
        Public SearchText As String
        ''' <summary>
        ''' ItemOwner and CurrentUser have no initializer, so they start at 0 like the integer
        ''' fields above.
        ''' </summary>
        Public ItemOwner As Integer
        Public CurrentUser As Integer

        ''' <summary>
        ''' By default started entries are requested and finished ones are not. The two flags are
        ''' independent, so both True or both False are also possible.
        ''' </summary>
        Public AddStarted As Boolean = True
        Public AddFinished As Boolean = False

        ''' <summary>
        ''' With no initializer, ListType starts at the enum's zero value.
        ''' </summary>
        Public ListType As Constantes.AnalyticsType

        ''' <summary>
        ''' Paging pair, both 0 by default. What a MaximumRows of 0 means is decided by the code
        ''' that reads these fields.
        ''' </summary>
        Public MaximumRows As Integer = 0
        Public StartRowIndex As Integer = 0
    End Class

End Namespace

Namespace Analytics.List

    ''' <summary>
    ''' Per-process aggregate: owners, active and closed item counts and SLA buckets, holding only
    ''' what a caller assigns. Serializable includes the private fields in runtime serialization, so
    ''' the sequences assigned here must themselves be serializable. A List(Of SLAResult) can be
    ''' serialized; a deferred LINQ query cannot.
    ''' </summary>
    <Serializable> _
    Public Class ProcessItem

        Private _ProcessId As Integer
        Public Property ProcessId() As Integer
            Get
                Return _ProcessId
            End Get
            Set(ByVal value As Integer)
                _ProcessId = value
            End Set
        End Property

        Private _ProcessName As String
        Public Property ProcessName() As String
            Get
                Return _ProcessName
            End Get
            Set(ByVal value As String)
                _ProcessName = value
            End Set
        End Property

        ''' <summary>
        ''' Stored by reference as passed. If the caller passes a deferred query, it is re-run on
        ''' each enumeration.
        ''' </summary>
        Private _ProcessOwners As IEnumerable(Of User)
        Public Property ProcessOwners() As IEnumerable(Of User)
            Get
                Return _ProcessOwners
            End Get
            Set(ByVal value As IEnumerable(Of User))
                _ProcessOwners = value
            End Set
        End Property

        ''' <summary>
        ''' Active and closed counts are set separately; no total or ratio is derived here.
        ''' </summary>
        Private _ActiveItemsCount As Integer
        Public Property ActiveItemsCount() As Integer
            Get
                Return _ActiveItemsCount
            End Get
            Set(ByVal value As Integer)
                _ActiveItemsCount = value
            End Set
        End Property

        Private _ClosedItemsCount As Integer
        Public Property ClosedItemsCount() As Integer
            Get
                Return _ClosedItemsCount
            End Get
            Set(ByVal value As Integer)
                _ClosedItemsCount = value
            End Set
        End Property

        ''' <summary>
        ''' These buckets compare by SLAResult.Value, so building a HashSet from them keeps one
        ''' entry per Value.
        ''' </summary>
        Private _SLAValues As IEnumerable(Of SLAResult)
        Public Property SLAValues() As IEnumerable(Of SLAResult)
            Get
                Return _SLAValues
            End Get
            Set(ByVal value As IEnumerable(Of SLAResult))
                _SLAValues = value
            End Set
        End Property

        ''' <summary>
        ''' Equal when ProcessId matches, whatever the name, counts or buckets. GetHashCode below
        ''' returns the same id, keeping the two consistent.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim typedObj As ProcessItem = TryCast(obj, ProcessItem)
            Return typedObj IsNot Nothing AndAlso typedObj.ProcessId = Me.ProcessId
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return Me.ProcessId
        End Function

    End Class

    ''' <summary>
    ''' Flat detail row for one item at one step. It combines item, step and process data, the
    ''' process-level and step-level SLA status, and elapsed, remaining and delayed time as both
    ''' TimeSpan and whole days. It does not override Equals or GetHashCode, so two instances are
    ''' equal only when they are the same reference.
    ''' </summary>
    <Serializable> _
    Public Class ReqDetailItem

        Private _ItemWorkflowId As Integer
        Public Property ItemWorkflowId() As Integer
            Get
                Return _ItemWorkflowId
            End Get
            Set(ByVal value As Integer)
                _ItemWorkflowId = value
            End Set
        End Property

        Private _ItemName As String
        Public Property ItemName() As String
            Get
                Return _ItemName
            End Get
            Set(ByVal value As String)
                _ItemName = value
            End Set
        End Property

        Private _ItemOwner As User
        Public Property ItemOwner() As User
            Get
                Return _ItemOwner
            End Get
            Set(ByVal value As User)
                _ItemOwner = value
            End Set
        End Property

        Private _StepId As Integer
        Public Property StepId() As Integer
            Get
                Return _StepId
            End Get
            Set(ByVal value As Integer)
                _StepId = value
            End Set
        End Property

        Private _StepItemId As Integer
        Public Property StepItemId() As Integer
            Get
                Return _StepItemId
            End Get
            Set(ByVal value As Integer)
                _StepItemId = value
            End Set
        End Property


        Private _StepName As String
        Public Property StepName() As String
            Get
                Return _StepName
            End Get
            Set(ByVal value As String)
                _StepName = value
            End Set
        End Property

        Private _ProcessId As Integer
        Public Property ProcessId() As Integer
            Get
                Return _ProcessId
            End Get
            Set(ByVal value As Integer)
                _ProcessId = value
            End Set
        End Property

        Private _ProcessName As String
        Public Property ProcessName() As String
            Get
                Return _ProcessName
            End Get
            Set(ByVal value As String)
                _ProcessName = value
            End Set
        End Property

        ''' <summary>
        ''' Stored by reference. An unset value stays Nothing rather than an empty sequence, so
        ''' readers meet Nothing before anything is assigned.
        ''' </summary>
        Private _StepAssignedUsers As IEnumerable(Of User)
        Public Property StepAssignedUsers() As IEnumerable(Of User)
            Get
                Return _StepAssignedUsers
            End Get
            Set(ByVal value As IEnumerable(Of User))
                _StepAssignedUsers = value
            End Set
        End Property

        ''' <summary>
        ''' IsActive, IsReadOnly and IsStepActive are separate flags defaulting to False, and none
        ''' is derived from another here.
        ''' </summary>
        Private _IsActive As Boolean
        Public Property IsActive() As Boolean
            Get
                Return _IsActive
            End Get
            Set(ByVal value As Boolean)
                _IsActive = value
            End Set
        End Property

        ''' <summary>
        ''' Process SLA name, color and value are kept as three loose fields rather than an
        ''' SLAResult, as are the step SLA fields below. No code here ties them together.
        ''' </summary>
        Private _ProcessSLAName As String
        Public Property ProcessSLAName() As String
            Get
                Return _ProcessSLAName
            End Get
            Set(ByVal value As String)
                _ProcessSLAName = value
            End Set
        End Property

        Private _ProcessSLAColor As String
        Public Property ProcessSLAColor() As String
            Get
                Return _ProcessSLAColor
            End Get
            Set(ByVal value As String)
                _ProcessSLAColor = value
            End Set
        End Property

        Private _ProcessSLAValue As Integer
        Public Property ProcessSLAValue() As Integer
            Get
                Return _ProcessSLAValue
            End Get
            Set(ByVal value As Integer)
                _ProcessSLAValue = value
            End Set
        End Property

        Private _StepSLAName As String
        Public Property StepSLAName() As String
            Get
                Return _StepSLAName
            End Get
            Set(ByVal value As String)
                _StepSLAName = value
            End Set
        End Property

        Private _StepSLAColor As String
        Public Property StepSLAColor() As String
            Get
                Return _StepSLAColor
            End Get
            Set(ByVal value As String)
                _StepSLAColor = value
            End Set
        End Property

        Private _StepSLAValue As Integer
        Public Property StepSLAValue() As Integer
            Get
                Return _StepSLAValue
            End Get
            Set(ByVal value As Integer)
                _StepSLAValue = value
            End Set
        End Property

        ''' <summary>
        ''' A due date that is never assigned stays DateTime.MinValue.
        ''' </summary>
        Private _StepSLADueDate As DateTime
        Public Property StepSLADueDate() As DateTime
            Get
                Return _StepSLADueDate
            End Get
            Set(ByVal value As DateTime)
                _StepSLADueDate = value
            End Set
        End Property

        Private _IsReadOnly As Boolean
        Public Property IsReadOnly() As Boolean
            Get
                Return _IsReadOnly
            End Get
            Set(ByVal value As Boolean)
                _IsReadOnly = value
            End Set
        End Property


        Private _IsStepActive As Boolean
        Public Property IsStepActive() As Boolean
            Get
                Return _IsStepActive
            End Get
            Set(ByVal value As Boolean)
                _IsStepActive = value
            End Set
        End Property


        ''' <summary>
        ''' TimeSpan fields default to TimeSpan.Zero and day counts to 0, so an unset value reads as
        ''' no time rather than as missing.
        ''' </summary>
        Private _ElapsedTime As TimeSpan
        Public Property ElapsedTime() As TimeSpan
            Get
                Return _ElapsedTime
            End Get
            Set(ByVal value As TimeSpan)
                _ElapsedTime = value
            End Set
        End Property

        Private _StepTimeToDueDate As TimeSpan
        Public Property StepTimeToDueDate() As TimeSpan
            Get
                Return _StepTimeToDueDate
            End Get
            Set(ByVal value As TimeSpan)
                _StepTimeToDueDate = value
            End Set
        End Property

        Private _StepDelayedTime As TimeSpan
        Public Property StepDelayedTime() As TimeSpan
            Get
                Return _StepDelayedTime
            End Get
            Set(ByVal value As TimeSpan)
                _StepDelayedTime = value
            End Set
        End Property

        Private _ItemTimeToDueDate As TimeSpan
        Public Property ItemTimeToDueDate() As TimeSpan
            Get
                Return _ItemTimeToDueDate
            End Get
            Set(ByVal value As TimeSpan)
                _ItemTimeToDueDate = value
            End Set
        End Property

        Private _ItemDelayedTime As TimeSpan
        Public Property ItemDelayedTime() As TimeSpan
            Get
                Return _ItemDelayedTime
            End Get
            Set(ByVal value As TimeSpan)
                _ItemDelayedTime = value
            End Set
        End Property

        ''' <summary>
        ''' Day counts are set independently of the TimeSpan fields above. Nothing here derives
        ''' ElapsedDays from ElapsedTime or keeps the two in step.
        ''' </summary>
        Private _ElapsedDays As Integer
        Public Property ElapsedDays() As Integer
            Get
                Return _ElapsedDays
            End Get
            Set(ByVal value As Integer)
                _ElapsedDays = value
            End Set
        End Property

        Private _StepDaysToDueDate As Integer
        Public Property StepDaysToDueDate() As Integer
            Get
                Return _StepDaysToDueDate
            End Get
            Set(ByVal value As Integer)
                _StepDaysToDueDate = value
            End Set
        End Property

        Private _StepDelayedDays As Integer
        Public Property StepDelayedDays() As Integer
            Get
                Return _StepDelayedDays
            End Get
            Set(ByVal value As Integer)
                _StepDelayedDays = value
            End Set
        End Property

        Private _ItemDaysToDueDate As Integer
        Public Property ItemDaysToDueDate() As Integer
            Get
                Return _ItemDaysToDueDate
            End Get
            Set(ByVal value As Integer)
                _ItemDaysToDueDate = value
            End Set
        End Property

        Private _ItemDelayedDays As Integer
        Public Property ItemDelayedDays() As Integer
            Get
                Return _ItemDelayedDays
            End Get
            Set(ByVal value As Integer)
                _ItemDelayedDays = value
            End Set
        End Property


    End Class

    ''' <summary>
    ''' Per-role aggregate: member users, attached and unattached item counts and SLA buckets,
    ''' identified by RoleId.
    ''' </summary>
    <Serializable> _
    Public Class RoleItem


        Private _RoleId As Integer
        Public Property RoleId() As Integer
            Get
                Return _RoleId
            End Get
            Set(ByVal value As Integer)
                _RoleId = value
            End Set
        End Property

        Private _RoleName As String
        Public Property RoleName() As String
            Get
                Return _RoleName
            End Get
            Set(ByVal value As String)
                _RoleName = value
            End Set
        End Property

        Private _Users As IEnumerable(Of User)
        Public Property Users() As IEnumerable(Of User)
            Get
                Return _Users
            End Get
            Set(ByVal value As IEnumerable(Of User))
                _Users = value
            End Set
        End Property

        ''' <summary>
        ''' Attached and unattached counts are independent; no total is kept or checked.
        ''' </summary>
        Private _AttachedItemCount As Integer
        Public Property AttachedItemCount() As Integer
            Get
                Return _AttachedItemCount
            End Get
            Set(ByVal value As Integer)
                _AttachedItemCount = value
            End Set
        End Property

        Private _UnattachedItemCount As Integer
        Public Property UnattachedItemCount() As Integer
            Get
                Return _UnattachedItemCount
            End Get
            Set(ByVal value As Integer)
                _UnattachedItemCount = value
            End Set
        End Property

        Private _SLAValues As IEnumerable(Of SLAResult)
        Public Property SLAValues() As IEnumerable(Of SLAResult)
            Get
                Return _SLAValues
            End Get
            Set(ByVal value As IEnumerable(Of SLAResult))
                _SLAValues = value
            End Set
        End Property


        ''' <summary>
        ''' Equal when RoleId matches, whatever the name, users or counts. GetHashCode returns the
        ''' same id.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim typedObj As RoleItem = TryCast(obj, RoleItem)
            Return typedObj IsNot Nothing AndAlso typedObj.RoleId = Me.RoleId
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return Me.RoleId
        End Function

    End Class

    ''' <summary>
    ''' One SLA bucket: a name, a display color, an integer Value, how many entries fall in it and a
    ''' percentage. Count and Percentage are not computed from each other here, so each changes only
    ''' when assigned.
    ''' </summary>
    <Serializable> _
    Public Class SLAResult

        Private _Name As String
        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal value As String)
                _Name = value
            End Set
        End Property

        Private _Color As String
        Public Property Color() As String
            Get
                Return _Color
            End Get
            Set(ByVal value As String)
                _Color = value
            End Set
        End Property

        Private _Value As Integer
        Public Property Value() As Integer
            Get
                Return _Value
            End Get
            Set(ByVal value As Integer)
                _Value = value
            End Set
        End Property

        Private _Count As Integer
        Public Property Count() As Integer
            Get
                Return _Count
            End Get
            Set(ByVal value As Integer)
                _Count = value
            End Set
        End Property

        ''' <summary>
        ''' No range is enforced on Percentage.
        ''' </summary>
        Private _Percentage As Double
        Public Property Percentage() As Double
            Get
                Return _Percentage
            End Get
            Set(ByVal value As Double)
                _Percentage = value
            End Set
        End Property

        ''' <summary>
        ''' Identity is Value alone. Buckets with the same Value but a different Name, Color or
        ''' Count compare equal, so Distinct or a HashSet over results from several sources keeps
        ''' the first per Value and drops the later ones' counts.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim typedObj As SLAResult = TryCast(obj, SLAResult)
            Return typedObj IsNot Nothing AndAlso typedObj.Value = Me.Value
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return Me.Value
        End Function

    End Class

    ''' <summary>
    ''' Per-step aggregate: owners, assigned users, item and execution counts and SLA buckets,
    ''' identified by StepId.
    ''' </summary>
    <Serializable> _
    Public Class StepItem

        Private _StepId As Integer
        Public Property StepId() As Integer
            Get
                Return _StepId
            End Get
            Set(ByVal value As Integer)
                _StepId = value
            End Set
        End Property

        Private _StepName As String
        Public Property StepName() As String
            Get
                Return _StepName
            End Get
            Set(ByVal value As String)
                _StepName = value
            End Set
        End Property

        Private _ProcessId As Integer
        Public Property ProcessId() As Integer
            Get
                Return _ProcessId
            End Get
            Set(ByVal value As Integer)
                _ProcessId = value
            End Set
        End Property

        ''' <summary>
        ''' Owners and assigned users are separate sequences; nothing here merges or deduplicates
        ''' them.
        ''' </summary>
        Private _StepOwners As IEnumerable(Of User)
        Public Property StepOwners() As IEnumerable(Of User)
            Get
                Return _StepOwners
            End Get
            Set(ByVal value As IEnumerable(Of User))
                _StepOwners = value
            End Set
        End Property

        Private _StepAssignedUsers As IEnumerable(Of User)
        Public Property StepAssignedUsers() As IEnumerable(Of User)
            Get
                Return _StepAssignedUsers
            End Get
            Set(ByVal value As IEnumerable(Of User))
                _StepAssignedUsers = value
            End Set
        End Property

        Private _ItemsCount As Integer
        Public Property ItemsCount() As Integer
            Get
                Return _ItemsCount
            End Get
            Set(ByVal value As Integer)
                _ItemsCount = value
            End Set
        End Property

        ''' <summary>
        ''' ExecutionCount is independent of ItemsCount. Neither is derived from the other here.
        ''' </summary>
        Private _ExecutionCount As Integer
        Public Property ExecutionCount() As Integer
            Get
                Return _ExecutionCount
            End Get
            Set(ByVal value As Integer)
                _ExecutionCount = value
            End Set
        End Property

        Private _SLAValues As IEnumerable(Of SLAResult)
        Public Property SLAValues() As IEnumerable(Of SLAResult)
            Get
                Return _SLAValues
            End Get
            Set(ByVal value As IEnumerable(Of SLAResult))
                _SLAValues = value
            End Set
        End Property

        ''' <summary>
        ''' Equal on StepId only, ignoring ProcessId and counts. GetHashCode returns the same id.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim typedObj As StepItem = TryCast(obj, StepItem)
            Return typedObj IsNot Nothing AndAlso typedObj.StepId = Me.StepId
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return Me.StepId
        End Function


    End Class

    ''' <summary>
    ''' Per-user aggregate: attached and unattached item counts and SLA buckets, identified by
    ''' UserId.
    ''' </summary>
    <Serializable> _
    Public Class UserItem


        Private _UserId As Integer
        Public Property UserId() As Integer
            Get
                Return _UserId
            End Get
            Set(ByVal value As Integer)
                _UserId = value
            End Set
        End Property

        Private _UserName As String
        Public Property UserName() As String
            Get
                Return _UserName
            End Get
            Set(ByVal value As String)
                _UserName = value
            End Set
        End Property

        Private _AttachedItemCount As Integer
        Public Property AttachedItemCount() As Integer
            Get
                Return _AttachedItemCount
            End Get
            Set(ByVal value As Integer)
                _AttachedItemCount = value
            End Set
        End Property

        Private _UnattachedItemCount As Integer
        Public Property UnattachedItemCount() As Integer
            Get
                Return _UnattachedItemCount
            End Get
            Set(ByVal value As Integer)
                _UnattachedItemCount = value
            End Set
        End Property

        Private _SLAValues As IEnumerable(Of SLAResult)
        Public Property SLAValues() As IEnumerable(Of SLAResult)
            Get
                Return _SLAValues
            End Get
            Set(ByVal value As IEnumerable(Of SLAResult))
                _SLAValues = value
            End Set
        End Property


        ''' <summary>
        ''' Equal when UserId matches, whatever the name or counts. GetHashCode returns the same id.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim typedObj As UserItem = TryCast(obj, UserItem)
            Return typedObj IsNot Nothing AndAlso typedObj.UserId = Me.UserId
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return Me.UserId
        End Function

    End Class


End Namespace
