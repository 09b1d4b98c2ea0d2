' Abstract, serializable record for one workflow marker row, holding the marker's identifiers,
' execution data, item fields, process and SLA data, and step data. Properties tagged with DMP
' attributes are tied to named columns, with ID and FINISHED carrying the id attribute. The
' untagged step, text and cache properties further down are set by other code. GetObjectProperty
' gives read access by property name to most properties, and IsObjectProperty builds on it.
' Equality and hashing rest on Id alone, and derived classes supply GetNewItem.
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.WFWorkflow.Objects.Interfaces

Namespace Listagem
<Serializable()> Public MustInherit Class BaseMarkers
  Implements IWMarker

    ''' <summary>
    ''' Each derived class decides which concrete IWMarker instance this returns.
    ''' </summary>
    Protected MustOverride Function GetNewItem() As IWMarker

    ''' <summary>
    ''' Id is the only value Equals and GetHashCode look at, so changing it while the object sits in
    ''' a hash set or dictionary key makes it unreachable there.
    ''' </summary>
    <DMPIdProperty("ID", 0, False)> Public Property Id As Integer Implements IWMarker.Id
    ''' <summary>
    ''' Finished carries the same id attribute as Id, not the plain property attribute used by the
    ''' columns below.
    ''' </summary>
    <DMPIdProperty("FINISHED", 0, False)> Public Property Finished As Boolean Implements IWMarker.Finished


    <DMPProperty("ITEMWORKFLOWID", 0, Nothing, False, False)> Public Property ItemWorkflowId As Integer Implements IWMarker.ItemWorkflowId
    <DMPProperty("ITEMPROCESSID", 0, Nothing, False, False)> Public Property ItemProcessId As Integer Implements IWMarker.ItemProcessId
    <DMPProperty("SUBPROCESSID", 0, Nothing, False, False)> Public Property SubProcessId As Integer Implements IWMarker.SubProcessId
    <DMPProperty("PROCESSID", 0, Nothing, False, False)> Public Property ProcessId As Integer Implements IWMarker.ProcessId
    <DMPProperty("EXECUTORID", 0, Nothing, False, False)> Public Property ExecUserId As Integer Implements IWMarker.ExecUserId
    ''' <summary>
    ''' ExecDate is nullable, and an unset value comes back from GetObjectProperty as Nothing, so
    ''' IsObjectProperty("ExecDate") is False until a date is assigned.
    ''' </summary>
    <DMPProperty("EXECDATE", 0, Nothing, False, False)> Public Property ExecDate As Nullable(Of DateTime) Implements IWMarker.ExecDate
    <DMPProperty("MARKERNAME", 0, Nothing, False, False)> Public Property MarkerName As String Implements IWMarker.MarkerName
<DMPProperty("MARKERVALUE", 0, Nothing, False, False)> Public Property MarkerValue As String Implements IWMarker.MarkerValue

    <DMPProperty("ITEMSTART", 0, Nothing, False, False)> Public Property ItemStart As Date? Implements IWMarker.ItemStart
    <DMPProperty("ITEMEND", 0, Nothing, False, False)> Public Property ItemFinish As Date? Implements IWMarker.ItemFinish
    <DMPProperty("ITEMNAME", 0, Nothing, False, False)> Public Property ItemName As String Implements IWMarker.ItemName
    <DMPProperty("ITEMSTATUS", 0, Nothing, False, False)> Public Property ItemStatus As String Implements IWMarker.ItemStatus
    <DMPProperty("ITEMOWNER", 0, Nothing, False, False)> Public Property ItemOwner As Integer Implements IWMarker.ItemOwner
    <DMPProperty("ITEMPARAM1", 0, Nothing, False, False)> Public Property ItemParam1 As String Implements IWMarker.ItemParam1
    <DMPProperty("ITEMPARAM2", 0, Nothing, False, False)> Public Property ItemParam2 As String Implements IWMarker.ItemParam2
    <DMPProperty("ITEMPARAM3", 0, Nothing, False, False)> Public Property ItemParam3 As String Implements IWMarker.ItemParam3
    <DMPProperty("ITEMPARAM4", 0, Nothing, False, False)> Public Property ItemParam4 As String Implements IWMarker.ItemParam4
    <DMPProperty("ITEMPARAM5", 0, Nothing, False, False)> Public Property ItemParam5 As String Implements IWMarker.ItemParam5
    <DMPProperty("ITEMPARAM6", 0, Nothing, False, False)> Public Property ItemParam6 As String Implements IWMarker.ItemParam6
    <DMPProperty("ITEMPARAM7", 0, Nothing, False, False)> Public Property ItemParam7 As String Implements IWMarker.ItemParam7
    <DMPProperty("ITEMPARAM8", 0, Nothing, False, False)> Public Property ItemParam8 As String Implements IWMarker.ItemParam8
    <DMPProperty("ITEMPARAM9", 0, Nothing, False, False)> Public Property ItemParam9 As String Implements IWMarker.ItemParam9
    <DMPProperty("ITEMPARAM10", 0, Nothing, False, False)> Public Property ItemParam10 As String Implements IWMarker.ItemParam10
    <DMPProperty("PROCESSNAME", 0, Nothing, False, False)> Public Property ProcessName As String Implements IWMarker.ProcessName
    <DMPProperty("SUBPROCESSTITLE", 0, Nothing, False, False)> Public Property SubProcessName As String Implements IWMarker.SubProcessName
    ''' <summary>
    ''' The LOOPITEM column feeds this flag, and it is exposed under the name IsLoopSubProcess
    ''' rather than the column name.
    ''' </summary>
    <DMPProperty("LOOPITEM", 0, Nothing, False, False)> Public Property IsLoopSubProcess As Boolean Implements IWMarker.IsLoopSubProcess
    <DMPProperty("PROCESSDEADLINE", 0, Nothing, False, False)> Public Property ProcessDeadline As Date? Implements IWMarker.ProcessDeadline
    <DMPProperty("PROCESSSLA", 0, Nothing, False, False)> Public Property ProcessSLA As Integer Implements IWMarker.ProcessSLA
    <DMPProperty("PROCESSSLANAME", 0, Nothing, False, False)> Public Property ProcessSLAName As String Implements IWMarker.ProcessSLAName
    <DMPProperty("PROCESSSLACOLOR", 0, Nothing, False, False)> Public Property ProcessSLAColor As String Implements IWMarker.ProcessSLAColor
    <DMPProperty("PROCESSSLAORDER", 0, Nothing, False, False)> Public Property ProcessSLAOrder As Integer Implements IWMarker.ProcessSLAOrder
    <DMPProperty("LOCATIONID", 0, Nothing, False, False)> Public Property LocationId As Integer Implements IWMarker.LocationId
    ''' <summary>
    ''' MarkerCount is not tied to a column, starts at 1 from the constructor, and derived classes
    ''' may override it.
    ''' </summary>
    Public Overridable Property MarkerCount As Integer Implements IWMarker.MarkerCount
    ''' <summary>
    ''' Returns the current value of the property whose exact name is given, boxed as Object. Names
    ''' that match no case, such as ItemSteps, ProcessSLAOrder and StepSLAOrder, fall to Case Else
    ''' and give Nothing, the same result as a property whose value is Nothing.
    ''' </summary>
    Public Function GetObjectProperty(propertyName As String) As Object
        Dim result As Object

        ' Nothing, empty and whitespace-only names stop here without reaching the Select.
        If String.IsNullOrWhiteSpace(propertyName) Then Return Nothing
        Select Case propertyName
            Case "ExecDate"
                result = ExecDate
            Case "ExecUserId"
                result = ExecUserId
            Case "Finished"
                result = Finished
            Case "Id"
                result = Id
            Case "ItemFinish"
                result = ItemFinish
            Case "ItemName"
                result = ItemName
            Case "ItemOwner"
                result = ItemOwner
            Case "ItemParam1"
                result = ItemParam1
            Case "ItemParam2"
                result = ItemParam2
            Case "ItemParam3"
                result = ItemParam3
            Case "ItemParam4"
                result = ItemParam4
            Case "ItemParam5"
                result = ItemParam5
            Case "ItemParam6"
                result = ItemParam6
            Case "ItemParam7"
                result = ItemParam7
            Case "ItemParam8"
                result = ItemParam8
            Case "ItemParam9"
                result = ItemParam9
            Case "ItemParam10"
                result = ItemParam10
            Case "ItemProcessId"
                result = ItemProcessId
            Case "ItemStart"
                result = ItemStart
            Case "ItemStatus"
                result = ItemStatus
            Case "ItemWorkflowId"
                result = ItemWorkflowId
            Case "MarkerName"
                result = MarkerName
            Case "MarkerValue"
                result = Me.MarkerValue
            Case "ProcessId"
                result = ProcessId
            Case "ProcessName"
                result = ProcessName
            Case "SubProcessName"
                result = SubProcessName
            Case "SubProcessId"
                result = SubProcessId
            Case "IsLoopSubProcess"
                result = IsLoopSubProcess
            Case "MarkerCount"
                result = MarkerCount
            Case "LocationId"
                result = LocationId
            Case "ProcessDeadline"
                result = ProcessDeadline
            Case "ProcessSLA"
                result = ProcessSLA
            ' ProcessTime and the Step* properties below are the untagged ones declared after this
            ' method.
            Case "ProcessTime"
                result = ProcessTime
            Case "ProcessTimeText"
                result = ProcessTimeText
            Case "ProcessSLAName"
                result = ProcessSLAName
            Case "ProcessSLAColor"
                result = ProcessSLAColor
            Case "StepName"
                result = StepName
            Case "StepId"
                result = StepId
            Case "StepDeadline"
                result = StepDeadline
            Case "StepSLA"
                result = StepSLA
            Case "StepTime"
                result = StepTime
            Case "StepTimeText"
                result = StepTimeText
            Case "StepEnd"
                result = StepEnd
            Case "StepFinished"
                result = StepFinished
            Case "StepStart"
                result = StepStart
            Case "StepSLAText"
                result = StepSLAText
            Case "StepFinishedText"
                result = StepFinishedText
            Case "StepAttachedUserId"
                result = StepAttachedUserId
            Case "StepAttachedUserName"
                result = StepAttachedUserName
            Case "CacheCreationDate"
                result = CacheCreationDate
            Case "ItemOwnerName"
                result = ItemOwnerName
            Case "FinishedText"
                result = FinishedText

            ' Unknown names give Nothing rather than raising an error, so callers cannot tell a
            ' wrong name from an empty value.
            Case Else
                result = Nothing
        End Select
        Return result
    End Function
    ''' <summary>
    ''' True means the name is handled and its value is not Nothing. Value types box to non-null, so
    ''' Id = 0 or Finished = False still give True. A Nothing string, such as ItemName never set, or
    ''' an unset nullable date gives False.
    ''' </summary>
    Public Function IsObjectProperty(propertyName As String) As Boolean
        Return (GetObjectProperty(propertyName) IsNot Nothing)
    End Function
    ''' <summary>
    ''' From here on the properties carry no DMP attribute, unlike the block above. ItemSteps is
    ''' overridable and is not reachable through GetObjectProperty.
    ''' </summary>
    Public Overridable Property ItemSteps As String Implements IWMarker.ItemSteps
    ''' <summary>
    ''' ProcessTime and StepTime are nullable doubles, so the same Nothing-when-unset behaviour
    ''' applies in GetObjectProperty and IsObjectProperty.
    ''' </summary>
    Public Property ProcessTime As Double? Implements IWMarker.ProcessTime
    Public Property StepId As Integer Implements IWMarker.StepId
    Public Property StepName As String Implements IWMarker.StepName
    Public Property StepDeadline As Date? Implements IWMarker.StepDeadline
    Public Property StepSLA As Integer Implements IWMarker.StepSLA
    Public Property StepTime As Double? Implements IWMarker.StepTime
    Public Property StepEnd As Date? Implements IWMarker.StepEnd
    Public Property StepFinished As Boolean Implements IWMarker.StepFinished
    Public Property ProcessTimeText As String Implements IWMarker.ProcessTimeText
    Public Property StepTimeText As String Implements IWMarker.StepTimeText
    Public Property StepStart As Date? Implements IWMarker.StepStart
    Public Property StepSLAText As String Implements IWMarker.StepSLAText
    Public Property StepSLAOrder As Integer Implements IWMarker.StepSLAOrder
    Public Property StepFinishedText As String Implements IWMarker.StepFinishedText
    Public Property StepAttachedUserId As Integer Implements IWMarker.StepAttachedUserId
    Public Property StepAttachedUserName As String Implements IWMarker.StepAttachedUserName
    ''' <summary>
    ''' The constructor stamps this value with the local time and offset at which the instance was
    ''' created.
    ''' </summary>
    Public Property CacheCreationDate As DateTimeOffset Implements IWMarker.CacheCreationDate
    Public Property ItemOwnerName As String Implements IWMarker.ItemOwnerName
    Public Property FinishedText As String Implements IWMarker.FinishedText

    ''' <summary>
    ''' The constructor sets the two defaults that are not left at type defaults: MarkerCount = 1
    ''' and CacheCreationDate = now.
    ''' </summary>
    Public Sub New()
        Me.MarkerCount = 1
        Me.CacheCreationDate = DateTimeOffset.Now
    End Sub
    ''' <summary>
    ''' Any two BaseMarkers with the same Id are equal, even when they are different derived types
    ''' or differ in every other field. For example, two markers with Id 5 and different MarkerName
    ''' values compare equal. Nothing and non-BaseMarkers objects give False.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other As BaseMarkers = TryCast(obj, BaseMarkers)
        If other Is Nothing Then Return False
        Return Me.Id = other.Id
    End Function



    ''' <summary>
    ''' The Id itself serves as the hash, which keeps hashing consistent with Equals: equal Ids give
    ''' equal hashes. As a result, markers with duplicate Ids collapse to one entry in hash-based
    ''' collections.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return Me.Id
    End Function
End Class
End Namespace
