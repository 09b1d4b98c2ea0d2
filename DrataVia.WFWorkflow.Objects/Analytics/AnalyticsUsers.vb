' Row classes for per-user analytics. AnalyticsUsersBase holds the mapped step-statistic (ANS_),
' process-statistic (ANP_), role and user columns, and the two subclasses bind that shape to the
' AnalyticsUsers and AnalyticsUsersClosed tables through DMPTableClass. Identity is the triple
' StatId, RoleId and UserId, each marked with DMPIdProperty. Each subclass's Equals compares that
' triple, and the shared GetHashCode hashes the same three values, so hash-based collections agree
' with Equals. Several second counts are also exposed as TimeSpan values that are rebuilt on every
' read.
Imports System
Imports DrataVia.DataMapper.DMPAttributes

Namespace Analytics

  ''' <summary>
  ''' Rows of the AnalyticsUsers table; shares every column with AnalyticsUsersClosed and differs
  ''' only in the mapped table name.
  ''' </summary>
  <Serializable()>
  <DMPTableClass("WFWorkflow", "AnalyticsUsers")>
  Public Class AnalyticsUsers
    Inherits AnalyticsUsersBase


    ''' <summary>
    ''' Equal only to another AnalyticsUsers with the same StatId, RoleId and UserId. TryCast yields
    ''' Nothing for Nothing or for any other type, including the sibling AnalyticsUsersClosed, so an
    ''' open and a closed row with the same keys never compare equal, even though their hash codes
    ''' match.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
      Dim other As AnalyticsUsers = TryCast(obj, AnalyticsUsers)

      Return other IsNot Nothing _
            AndAlso other.StatId = StatId _
            AndAlso other.RoleId = RoleId _
            AndAlso other.UserId = UserId
    End Function

  End Class

  <Serializable()>
  <DMPTableClass("WFWorkflow", "AnalyticsUsersClosed")>
  Public Class AnalyticsUsersClosed
    Inherits AnalyticsUsersBase

    ''' <summary>
    ''' Same key comparison as AnalyticsUsers.Equals, limited to AnalyticsUsersClosed instances.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
      Dim other As AnalyticsUsersClosed = TryCast(obj, AnalyticsUsersClosed)

      Return other IsNot Nothing _
            AndAlso other.StatId = StatId _
            AndAlso other.RoleId = RoleId _
            AndAlso other.UserId = UserId
    End Function

  End Class
  ''' <summary>
  ''' Holds every mapped column and the IAnalyticDetails implementation; it has no DMPTableClass of
  ''' its own, so only the subclasses name a table.
  ''' </summary>
  <Serializable()>
  Public Class AnalyticsUsersBase
    Implements IAnalyticDetails

    ''' <summary>
    ''' These three DMPIdProperty columns form the composite key used by Equals and GetHashCode;
    ''' IAnalyticDetails exposes StatId alone.
    ''' </summary>
    <DMPIdProperty("ANS_N_ID", Nothing)>
    Public Property StatId As Integer Implements IAnalyticDetails.StatId

    <DMPIdProperty("ROL_N_ID", Nothing)>
    Public Property RoleId As Integer

    <DMPIdProperty("USR_N_ID", Nothing)>
    Public Property UserId As Integer

    <DMPProperty("ROL_C_NAME")>
    Public Property RoleName As String

    <DMPProperty("USR_C_FULLNAME")>
    Public Property UserName As String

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

    <DMPProperty("ANS_D_STARTDATE")>
    Public Property StartDate As DateTimeOffset Implements IAnalyticDetails.StartDate

    <DMPProperty("ANS_D_ENDDATE")>
    Public Property EndDate As Nullable(Of DateTimeOffset) Implements IAnalyticDetails.EndDate

    <DMPProperty("ANS_N_TOTALSECONDS")>
    Public Property TotalSeconds As Integer Implements IAnalyticDetails.TotalSeconds

    ''' <summary>
    ''' Built on each read from TotalSeconds. The TimeSpan(hours, minutes, seconds) constructor
    ''' carries overflow upward, so 3725 seconds gives 1 hour, 2 minutes and 5 seconds.
    ''' </summary>
    Public ReadOnly Property TotalTime As TimeSpan Implements IAnalyticDetails.TotalTime
      Get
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
    ''' ExecSeconds and ExecTime are not part of IAnalyticDetails, so they can only be reached
    ''' through this class or its subclasses.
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

    <DMPProperty("IWF_C_NOME")>
    Public Property ItemName As String Implements IAnalyticDetails.ItemName

    ''' <summary>
    ''' Taken from the CLOSED column; neither subclass sets it in a constructor, so its value comes
    ''' from the mapped data or from a caller.
    ''' </summary>
    <DMPProperty("CLOSED")>
    Public Property Closed As Boolean Implements IAnalyticDetails.Closed

    <DMPProperty("ETI_N_USU_VINCULADO")>
    Public Property AttachedUserId As Integer Implements IAnalyticDetails.AttachedUserId

    ''' <summary>
    ''' The ANP_ columns feed the Process* properties, and ProcessTotalTime and ProcessWorkTime
    ''' convert their seconds the same way TotalTime does.
    ''' </summary>
    <DMPProperty("ANP_D_STARTDATE")>
    Public Property ProcessStartDate As DateTimeOffset Implements IAnalyticDetails.ProcessStartDate

    <DMPProperty("ANP_D_ENDDATE")>
    Public Property ProcessEndDate As Nullable(Of DateTimeOffset) Implements IAnalyticDetails.ProcessEndDate

    <DMPProperty("ANP_N_TOTALSECONDS")>
    Public Property ProcessTotalSeconds As Integer Implements IAnalyticDetails.ProcessTotalSeconds

    Public ReadOnly Property ProcessTotalTime As TimeSpan Implements IAnalyticDetails.ProcessTotalTime
      Get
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

    <DMPProperty("IWF_N_USU_OWNER")>
    Public Property ItemOwner As Integer Implements IAnalyticDetails.ItemOwner

    <DMPProperty("PRO_C_NOME")>
    Public Property ProcessName As String Implements IAnalyticDetails.ProcessName

    <DMPProperty("ETA_C_NOME")>
    Public Property StepName As String Implements IAnalyticDetails.StepName

    <DMPProperty("IWF_N_READONLY")>
    Public Property IsReadOnly As Boolean Implements IAnalyticDetails.IsReadOnly

    <DMPProperty("ANS_N_LOCATIONID")>
    Public Property LocationId As Integer Implements IAnalyticDetails.LocationId

    <DMPProperty("ANS_D_DUEDATE")>
    Public Property DueDate As Nullable(Of DateTimeOffset) Implements IAnalyticDetails.DueDate

    <DMPProperty("ANP_D_DUEDATE")>
    Public Property ProcessDueDate As Nullable(Of DateTimeOffset) Implements IAnalyticDetails.ProcessDueDate

    ''' <summary>
    ''' UserActive, RoleName and UserName sit outside IAnalyticDetails, so code that sees only the
    ''' interface cannot read them.
    ''' </summary>
    <DMPProperty("MBR_B_ISAPPROVED")>
    Public Property UserActive As Boolean

    ''' <summary>
    ''' Hashes the text "StatId-RoleId-UserId", for example "12-3-40", so it agrees with Equals. The
    ''' dashes keep the triples (1,23,4) and (12,3,4) apart, which plain concatenation would merge
    ''' into the same text.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
      Return String.Format("{0}-{1}-{2}", StatId, RoleId, UserId).GetHashCode()
    End Function

  End Class


End Namespace
