' A serializable record of one analytics row for a workflow step. It combines step-level timing,
' executor and SLA columns with process-level ones, and with item, process and step names. A
' DataMapper attribute binds each stored property to a column. Every member except ExecSeconds and
' ExecTime also implements IAnalyticDetails, so callers working through that interface see all the
' rest. Durations are stored as whole seconds and re-exposed as read-only TimeSpan properties
' computed on each read, so only the seconds fields ever need setting.
Imports DrataVia.DataMapper.DMPAttributes

Namespace Analytics
    <System.Serializable()>
    Public Class AnalyticsItemDetailsBase
        Implements IAnalyticDetails

        ''' <summary>
        ''' StatId is the only member tagged DMPIdProperty in this class; every other mapped value
        ''' uses DMPProperty.
        ''' </summary>
        <DMPIdProperty("ANS_N_ID")>
        Public Property StatId As Integer Implements IAnalyticDetails.StatId
        <DMPProperty("ANS_IWF_N_CODIGO")>
        Public Property ItemWorkflowId As Integer Implements IAnalyticDetails.ItemWorkflowId
        <DMPProperty("ANS_IPR_N_CODIGO")>
        Public Property ItemProcessId As Integer Implements IAnalyticDetails.ItemProcessId
        <DMPProperty("ANS_PRO_N_CODIGO")>
        Public Property ProcessId As Integer Implements IAnalyticDetails.ProcessId
        <DMPProperty("ANS_ETA_N_CODIGO")>
        Public Property StepId As Integer Implements IAnalyticDetails.StepId
        <DMPProperty("ANS_ETI_N_CODIGO")>
        Public Property StepItemId As Integer Implements IAnalyticDetails.StepItemId
        ''' <summary>
        ''' StartDate and ProcessStartDate are plain DateTimeOffset values. EndDate, DueDate and the
        ''' process end and due dates are nullable, so those may be Nothing while the start dates
        ''' must always hold a value.
        ''' </summary>
        <DMPProperty("ANS_D_STARTDATE")>
        Public Property StartDate As DateTimeOffset Implements IAnalyticDetails.StartDate
        <DMPProperty("ANS_D_ENDDATE")>
        Public Property EndDate As Nullable(Of DateTimeOffset) Implements IAnalyticDetails.EndDate
        <DMPProperty("ANS_N_TOTALSECONDS")>
        Public Property TotalSeconds As Integer Implements IAnalyticDetails.TotalSeconds
        Public ReadOnly Property TotalTime As TimeSpan Implements IAnalyticDetails.TotalTime
            Get
                ' The (hours, minutes, seconds) constructor normalises the seconds, so 3725 gives
                ' 1 hour 2 minutes 5 seconds, and a negative count yields a negative span.
                Return New TimeSpan(0, 0, TotalSeconds)
            End Get
        End Property
        <DMPProperty("ANS_N_WORKSECONDS")>
        Public Property WorkSeconds As Integer Implements IAnalyticDetails.WorkSeconds
        Public ReadOnly Property WorkTime As TimeSpan Implements IAnalyticDetails.WorkTime
            Get
                Return New TimeSpan(0, 0, WorkSeconds)
            End Get
        End Property
        ''' <summary>
        ''' ExecSeconds and ExecTime are mapped like the other durations but are not part of
        ''' IAnalyticDetails, so interface callers cannot reach them.
        ''' </summary>
        <DMPProperty("ANS_N_EXECSECONDS")>
        Public Property ExecSeconds As Integer
        Public ReadOnly Property ExecTime As TimeSpan
            Get
                Return New TimeSpan(0, 0, ExecSeconds)
            End Get
        End Property
        <DMPProperty("ANS_USR_N_EXECID")>
        Public Property ExecutorId As Integer Implements IAnalyticDetails.ExecutorId
        <DMPProperty("ANS_USR_C_EXECNAME")>
        Public Property ExecutorName As String Implements IAnalyticDetails.ExecutorName
        <DMPProperty("ANS_N_SLAVALUE")>
        Public Property SLAValue As Integer Implements IAnalyticDetails.SLAValue
        ''' <summary>
        ''' Columns prefixed ANP_ feed the Process* properties, mirroring the ANS_ columns that feed
        ''' the step-level start, end, seconds, SLA and due date values.
        ''' </summary>
        <DMPProperty("ANP_D_STARTDATE")>
        Public Property ProcessStartDate As DateTimeOffset Implements IAnalyticDetails.ProcessStartDate
        <DMPProperty("ANP_D_ENDDATE")>
        Public Property ProcessEndDate As Nullable(Of DateTimeOffset) Implements IAnalyticDetails.ProcessEndDate
        <DMPProperty("ANP_N_TOTALSECONDS")>
        Public Property ProcessTotalSeconds As Integer Implements IAnalyticDetails.ProcessTotalSeconds
        Public ReadOnly Property ProcessTotalTime As TimeSpan Implements IAnalyticDetails.ProcessTotalTime
            Get
                ' Same conversion as TotalTime, applied to the process-level seconds: 7200 gives a
                ' span of exactly 2 hours.
                Return New TimeSpan(0, 0, ProcessTotalSeconds)
            End Get
        End Property
        <DMPProperty("ANP_N_WORKSECONDS")>
        Public Property ProcessWorkSeconds As Integer Implements IAnalyticDetails.ProcessWorkSeconds
        Public ReadOnly Property ProcessWorkTime As TimeSpan Implements IAnalyticDetails.ProcessWorkTime
            Get
                Return New TimeSpan(0, 0, ProcessWorkSeconds)
            End Get
        End Property
        <DMPProperty("ANP_N_SLAVALUE")>
        Public Property ProcessSLAValue As Integer Implements IAnalyticDetails.ProcessSLAValue
        <DMPProperty("IWF_C_NOME")>
        Public Property ItemName As String Implements IAnalyticDetails.ItemName
        <DMPProperty("IWF_N_USU_OWNER")>
        Public Property ItemOwner As Integer Implements IAnalyticDetails.ItemOwner
        <DMPProperty("PRO_C_NOME")>
        Public Property ProcessName As String Implements IAnalyticDetails.ProcessName
        <DMPProperty("ETA_C_NOME")>
        Public Property StepName As String Implements IAnalyticDetails.StepName
        <DMPProperty("CLOSED")>
        Public Property Closed As Boolean Implements IAnalyticDetails.Closed
        <DMPProperty("ETI_N_USU_VINCULADO")>
        Public Property AttachedUserId As Integer Implements IAnalyticDetails.AttachedUserId
        <DMPProperty("IWF_N_READONLY")>
        Public Property IsReadOnly As Boolean Implements IAnalyticDetails.IsReadOnly
        <DMPProperty("ANS_N_LOCATIONID")>
        Public Property LocationId As Integer Implements IAnalyticDetails.LocationId
        <DMPProperty("ANS_D_DUEDATE")>
        Public Property DueDate As Nullable(Of DateTimeOffset) Implements IAnalyticDetails.DueDate
        <DMPProperty("ANP_D_DUEDATE")>
        Public Property ProcessDueDate As Nullable(Of DateTimeOffset) Implements IAnalyticDetails.ProcessDueDate
    End Class

End Namespace
