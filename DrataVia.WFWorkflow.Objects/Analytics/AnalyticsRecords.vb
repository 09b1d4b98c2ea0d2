' Holds the serializable analytics records for workflow processes and steps, each column tied to a
' database column through the DataMapper attributes. Each family has a MustInherit base with the
' shared mapped columns and concrete subclasses bound to an open table and to a matching "_CLOSED"
' table. The List classes take either variant and copy it into one shape, with a Closed flag
' recording which table the data came from. Identity rests on Id: the bases hash by Id, and the
' subclasses compare Id only against objects of their own type.
Imports System.ComponentModel.Composition
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPHelperFunctions

Namespace Analytics
''' <summary>
''' Unifies open and closed process analytics into one type. It has no table attribute, so it is
''' built in memory from a mapped record rather than loaded directly.
''' </summary>
<Serializable>
Public Class ProcessAnalyticsList
    Inherits ProcessAnalyticsBase
    ''' <summary>
    ''' Copies the shared fields from an open record and marks the result open. The copy is taken
    ''' once, so later changes to the source do not reach this object.
    ''' </summary>
    Sub New(data As ProcessAnalytics)
        With data
            Me.EndDate = .EndDate
            Me.Id = .Id
            Me.ItemProcessId = .ItemProcessId
            Me.ItemWorkflowId = .ItemWorkflowId
            Me.ProcessId = .ProcessId
            Me.SLAValue = .SLAValue
            Me.StartDate = .StartDate
            Me.TotalSeconds = .TotalSeconds
            Me.WorkSeconds = .WorkSeconds
        End With
        Me.Closed = False
    End Sub

    ''' <summary>
    ''' Same copy as the open overload, but from a closed record, and sets Closed to True; the two
    ''' constructors differ only in source type and flag.
    ''' </summary>
    Sub New(data As ProcessAnalyticsClosed)
        With data
            Me.EndDate = .EndDate
            Me.Id = .Id
            Me.ItemProcessId = .ItemProcessId
            Me.ItemWorkflowId = .ItemWorkflowId
            Me.ProcessId = .ProcessId
            Me.SLAValue = .SLAValue
            Me.StartDate = .StartDate
            Me.TotalSeconds = .TotalSeconds
            Me.WorkSeconds = .WorkSeconds
        End With
        Me.Closed = True
    End Sub
    ''' <summary>
    ''' Plain auto-property with no DMP attribute, because this class is never mapped to a table
    ''' itself.
    ''' </summary>
    Overrides Property Id As Integer
    Property Closed As Boolean

    ''' <summary>
    ''' Equality ignores Closed, so an open and a closed entry with the same Id compare equal. That
    ''' keeps Equals consistent with the base GetHashCode, which also uses Id alone.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim asa As ProcessAnalyticsList = TryCast(obj, ProcessAnalyticsList)

        If (asa IsNot Nothing) Then
            If (asa.Id = Id) Then
                Return True
            Else
                Return False
            End If
        End If

        Return False
    End Function
End Class

''' <summary>
''' Columns shared by open and closed process analytics. Subclasses supply Id so each can carry its
''' own id-column attribute.
''' </summary>
<Serializable>
Public MustInherit Class ProcessAnalyticsBase
    <DMPProperty("ANP_IWF_N_CODIGO")> Property ItemWorkflowId As Integer
    <DMPProperty("ANP_IPR_N_CODIGO")> Property ItemProcessId As Integer
    <DMPProperty("ANP_PRO_N_CODIGO")> Property ProcessId As Integer
    <DMPProperty("ANP_D_STARTDATE")> Property StartDate As DateTimeOffset
    <DMPProperty("ANP_D_ENDDATE")> Property EndDate As DateTimeOffset?
    <DMPProperty("ANP_N_TOTALSECONDS")> Property TotalSeconds As Integer
    ''' <summary>
    ''' Converts the stored seconds to a TimeSpan. For example, 3725 seconds gives 1 hour, 2 minutes
    ''' and 5 seconds.
    ''' </summary>
    ReadOnly Property TotalTime As TimeSpan
        Get
            Return New TimeSpan(0, 0, TotalSeconds)
        End Get
    End Property
    <DMPProperty("ANP_N_WORKSECONDS")> Property WorkSeconds As Integer
    ReadOnly Property WorkTime As TimeSpan
        Get
            Return New TimeSpan(0, 0, WorkSeconds)
        End Get
    End Property
    <DMPProperty("ANP_N_SLAVALUE")> Property SLAValue As Integer
    <DMPProperty("ANP_D_DUEDATE")> Property DueDate As DateTimeOffset?
    <DMPProperty("ANP_N_LOCATIONID")> Property LocationId As Integer
    MustOverride Property Id As Integer

    ''' <summary>
    ''' Hashes by Id alone, so two records with equal Id land in the same hash bucket; this matches
    ''' every subclass Equals, which also compares only Id.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return Id
    End Function
End Class

''' <summary>
''' Open-table link row tying a steps analytics record to a related entity.
''' </summary>
<Serializable>
<DMPTableClass("WFWorkflow", "ZAASA_ANALYTICS_STEPS_ACCESS")>
Public Class StepsAnalyticsAccess
    Inherits StepsAnalyticsAccessBase
    ''' <summary>
    ''' The id column carries the DMPIdProperty attribute here, not in the base, so open and closed
    ''' tables can each declare it differently.
    ''' </summary>
    <DMPIdProperty("ASA_N_ID")> Overrides Property Id As Integer
    ''' <summary>
    ''' TryCast returns Nothing for a null argument or a different type, and both cases fall through
    ''' to False. A closed access row therefore never equals an open one, even with the same Id.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim asa As StepsAnalyticsAccess = TryCast(obj, StepsAnalyticsAccess)

        If (asa IsNot Nothing) Then
            If (asa.Id = Id) Then
                Return True
            Else
                Return False
            End If
        End If

        Return False
    End Function
End Class

<Serializable>
<DMPTableClass("WFWorkflow", "ZAASA_ANALYTICS_STEPS_ACCESS_CLOSED")>
Public Class StepsAnalyticsAccessClosed
    Inherits StepsAnalyticsAccessBase
    ''' <summary>
    ''' Same column name as the open class, flagged Closed:=True for the closed table.
    ''' </summary>
    <DMPIdProperty("ASA_N_ID", Closed:=True)> Overrides Property Id As Integer
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim asa As StepsAnalyticsAccessClosed = TryCast(obj, StepsAnalyticsAccessClosed)

        If (asa IsNot Nothing) Then
            If (asa.Id = Id) Then
                Return True
            Else
                Return False
            End If
        End If

        Return False
    End Function
End Class

<Serializable>
Public MustInherit Class StepsAnalyticsAccessBase
    ''' <summary>
    ''' StepsAnalyticsId holds the step analytics row this link belongs to. Type and RelatedId
    ''' together name the linked entity, so RelatedId alone can repeat across relationship types.
    ''' </summary>
    <DMPProperty("ASA_ANS_N_ID")> Property StepsAnalyticsId As Integer
    <DMPProperty("ASA_N_RELTYPE")> Property Type As RelationshipType
    <DMPProperty("ASA_N_RELATEDID")> Property RelatedId As Integer
    MustOverride Property Id As Integer
    Public Overrides Function GetHashCode() As Integer
        Return Id
    End Function
End Class

<Serializable>
<DMPTableClass("WFWorkflow", "ZAANS_ANALYTICS_STEPS")>
Public Class StepsAnalytics
    Inherits StepsAnalyticsBase
    ''' <summary>
    ''' Id column for the open steps analytics table.
    ''' </summary>
    <DMPIdProperty("ANS_N_ID")> Overrides Property Id As Integer
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim ans As StepsAnalytics = TryCast(obj, StepsAnalytics)

        If (ans IsNot Nothing) Then
            If (ans.Id = Id) Then
                Return True
            Else
                Return False
            End If
        End If

        Return False
    End Function
End Class

<Serializable()>
<DMPTableClass("WFWorkflow", "ZAANS_ANALYTICS_STEPS_CLOSED")>
Public Class StepsAnalyticsClosed
    Inherits StepsAnalyticsBase
    ''' <summary>
    ''' Closed-table counterpart of the open step id, marked with Closed:=True.
    ''' </summary>
    <DMPIdProperty("ANS_N_ID", Closed:=True)> Overrides Property Id As Integer
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim ans As StepsAnalyticsClosed = TryCast(obj, StepsAnalyticsClosed)

        If (ans IsNot Nothing) Then
            If (ans.Id = Id) Then
                Return True
            Else
                Return False
            End If
        End If

        Return False
    End Function
End Class



''' <summary>
''' Merges open and closed step analytics into one in-memory list type, as ProcessAnalyticsList does
''' for processes, adding the executor and step identifiers.
''' </summary>
<Serializable>
Public Class StepsAnalyticsList
    Inherits StepsAnalyticsBase
    Overrides Property Id As Integer
    ''' <summary>
    ''' Copies fields from an open step record and marks it open.
    ''' </summary>
    Sub New(data As StepsAnalytics)
        With data
            Me.EndDate = .EndDate
            Me.ExecutorId = .ExecutorId
            Me.ExecutorName = .ExecutorName
            Me.Id = .Id
            Me.ItemProcessId = .ItemProcessId
            Me.ItemWorkflowId = .ItemWorkflowId
            Me.ProcessId = .ProcessId
            Me.SLAValue = .SLAValue
            Me.StartDate = .StartDate
            Me.StepId = .StepId
            Me.StepItemId = .StepItemId
            Me.TotalSeconds = .TotalSeconds
            Me.WorkSeconds = .WorkSeconds
        End With
        Me.Closed = False
    End Sub

    ''' <summary>
    ''' Copies the same fields from a closed step record and sets Closed to True.
    ''' </summary>
    Sub New(data As StepsAnalyticsClosed)
        With data
            Me.EndDate = .EndDate
            Me.ExecutorId = .ExecutorId
            Me.ExecutorName = .ExecutorName
            Me.Id = .Id
            Me.ItemProcessId = .ItemProcessId
            Me.ItemWorkflowId = .ItemWorkflowId
            Me.ProcessId = .ProcessId
            Me.SLAValue = .SLAValue
            Me.StartDate = .StartDate
            Me.StepId = .StepId
            Me.StepItemId = .StepItemId
            Me.TotalSeconds = .TotalSeconds
            Me.WorkSeconds = .WorkSeconds
        End With
        Me.Closed = True
    End Sub
    Property Closed As Boolean

    ''' <summary>
    ''' Compares Id only, so open and closed entries with the same Id count as duplicates, for
    ''' example in a HashSet.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim ans As StepsAnalyticsList = TryCast(obj, StepsAnalyticsList)
        If (ans IsNot Nothing) Then
            If (ans.Id = Id) Then
                Return True
            Else
                Return False
            End If
        End If
        Return False
    End Function
End Class

''' <summary>
''' Step-level columns, which add the step, step item, execution time and executor to the
''' process-level set.
''' </summary>
<Serializable>
Public MustInherit Class StepsAnalyticsBase
    <DMPProperty("ANS_IWF_N_CODIGO")> Property ItemWorkflowId As Integer
    <DMPProperty("ANS_IPR_N_CODIGO")> Property ItemProcessId As Integer
    <DMPProperty("ANS_PRO_N_CODIGO")> Property ProcessId As Integer
    <DMPProperty("ANS_ETA_N_CODIGO")> Property StepId As Integer
    <DMPProperty("ANS_ETI_N_CODIGO")> Property StepItemId As Integer
    <DMPProperty("ANS_D_STARTDATE")> Property StartDate As DateTimeOffset
    <DMPProperty("ANS_D_ENDDATE")> Property EndDate As DateTimeOffset?
    <DMPProperty("ANS_N_TOTALSECONDS")> Property TotalSeconds As Integer
    ReadOnly Property TotalTime As TimeSpan
        Get
            Return New TimeSpan(0, 0, TotalSeconds)
        End Get
    End Property
    <DMPProperty("ANS_N_WORKSECONDS")> Property WorkSeconds As Integer
    ReadOnly Property WorkTime As TimeSpan
        Get
            Return New TimeSpan(0, 0, WorkSeconds)
        End Get
    End Property
    <DMPProperty("ANS_N_EXECSECONDS")> Property ExecSeconds As Integer
    ''' <summary>
    ''' Execution seconds as a TimeSpan; 90 seconds gives 1 minute 30 seconds.
    ''' </summary>
    ReadOnly Property ExecTime As TimeSpan
        Get
            Return New TimeSpan(0, 0, ExecSeconds)
        End Get
    End Property
    <DMPProperty("ANS_USR_N_EXECID")> Property ExecutorId As Integer
    <DMPProperty("ANS_USR_C_EXECNAME")> Property ExecutorName As String
    <DMPProperty("ANS_N_SLAVALUE")> Property SLAValue As Integer
    <DMPProperty("ANS_D_DUEDATE")> Property DueDate As DateTimeOffset?
    <DMPProperty("ANS_N_LOCATIONID")> Property LocationId As Integer
    MustOverride Property Id As Integer
    Public Overrides Function GetHashCode() As Integer
        Return Id
    End Function
End Class

<Serializable>
<DMPTableClass("WFWorkflow", "AnalyticsItemDetails")>
Public Class AnalyticsItemDetails
    Inherits AnalyticsItemDetailsBase

    ''' <summary>
    ''' Identity here is StatId rather than Id. A non-matching StatId and a null or wrongly typed
    ''' argument both end in False.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim stats As AnalyticsItemDetails = TryCast(obj, AnalyticsItemDetails)

        If (stats IsNot Nothing) Then
            If (stats.StatId = Me.StatId) Then
                Return True
            End If
        Else
            Return False
        End If
        Return False
    End Function
End Class

<Serializable>
<DMPTableClass("WFWorkflow", "AnalyticsItemDetailsClosed")>
Public Class AnalyticsItemDetailsClosed
    Inherits AnalyticsItemDetailsBase
    ''' <summary>
    ''' Same StatId comparison for the closed-details type; an open details object never equals a
    ''' closed one.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim stats As AnalyticsItemDetailsClosed = TryCast(obj, AnalyticsItemDetailsClosed)

        If (stats IsNot Nothing) Then
            If (stats.StatId = Me.StatId) Then
                Return True
            End If
        Else
            Return False
        End If
        Return False
    End Function
End Class
End Namespace
