Imports DrataVia.Objects
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.WFWorkflow.Objects.Interfaces

Namespace Listagem
''' <summary>
''' Marker result of an active workflow item
''' </summary>
<Serializable()>
<DMPTableClass("WFWorkflow", "WMRS_MARKER_RESULT")>
Public Class MarkerResult
    Inherits MakerListBase
End Class

''' <summary>
''' Has the same columns as MarkerResult but is read from the finished-items marker table.
''' </summary>
<Serializable()>
<DMPTableClass("WFWorkflow", "WMRS_MARKER_RESULT_FINISHED")>
Public Class MarkerResultFinished
    Inherits MakerListBase
End Class

''' <summary>
''' Latest markers of active items, mapped to the LastMarkersActive view with the shared columns.
''' </summary>
<Serializable()>
<DMPTableClass("WFWorkflow", "LastMarkersActive")>
Public Class MarkerResultLast
    Inherits MakerListBase
End Class

''' <summary>
''' Latest markers of finished items, mapped to LastMarkersFinished with the shared columns.
''' </summary>
<Serializable()>
<DMPTableClass("WFWorkflow", "LastMarkersFinished")>
Public Class MarkerResultFinishedLast
    Inherits MakerListBase
End Class

''' <summary>
''' Shared column mapping for the four marker result classes, which are handled alike through
''' IWMarkerResult. Each subclass only supplies its table or view, so a column change here applies
''' to all four.
''' </summary>
<Serializable()>
Public MustInherit Class MakerListBase
    Implements IWMarkerResult

#Region "Variables"
#End Region

#Region "Properties"

    ''' <summary>
    ''' id
    ''' </summary>
    <DMPIdProperty("MRS_N_CODIGO")>
    Public Property Id As Integer Implements IWMarkerResult.Id

    ''' <summary>
    ''' Workflow item id
    ''' </summary>
    <DMPProperty("MRS_IWF_N_CODIGO")>
    Public Property ItemWorkflowId As Integer Implements IWMarkerResult.ItemWorkflowId


    ''' <summary>
    ''' Process item id
    ''' </summary>
    <DMPProperty("MRS_IPR_N_CODIGO")>
    Public Property ItemProcessId As Integer Implements IWMarkerResult.ItemProcessId


    ''' <summary>
    ''' Sub process id
    ''' </summary>
    <DMPProperty("MRS_ISP_N_ID")>
    Public Property SubProcessId As Integer Implements IWMarkerResult.SubProcessId

    ''' <summary>
    ''' Process id
    ''' </summary>
    <DMPProperty("MRS_PRO_N_CODIGO")>
    Public Property ProcessId As Integer Implements IWMarkerResult.ProcessId

    ''' <summary>
    ''' Marker name
    ''' </summary>
    <DMPProperty("MRS_MKR_C_NAME")>
    Public Property MarkerName As String Implements IWMarkerResult.MarkerName

    ''' <summary>
    ''' Marker value
    ''' </summary>
    <DMPProperty("MRS_MKR_C_VALUE")>
    Public Property MarkerValue As String Implements IWMarkerResult.MarkerValue

    ''' <summary>
    ''' Marker id
    ''' </summary>
    <DMPProperty("MRS_MKR_N_CODIGO")>
    Public Property MarkerId As Integer Implements IWMarkerResult.MarkerId

    ''' <summary>
    ''' Execution date
    ''' </summary>
    <DMPProperty("MRS_D_EXEC_DATE")>
    Public Property ExecDate As Date Implements IWMarkerResult.ExecDate

    ''' <summary>
    ''' Executing user id
    ''' </summary>
    <DMPProperty("MRS_N_USR_EXEC_ID")>
    Public Property ExecUserId As Integer Implements IWMarkerResult.ExecUserId


#End Region

End Class

End Namespace
