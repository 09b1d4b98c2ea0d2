Imports DrataVia.DataMapper.DMPAttributes

Namespace Objects
<Serializable(), DMPTableClass("AlvitixMobile", "NFIW_FORM_ITEM_WORKFLOW")>
Public Class FormItemWorkflow
    'Because native apps will come without a database and will need to send the info again when online

    <DMPIdProperty("FIW_N_ID")>
    Public Property Id As Integer

    ''' <summary>
    ''' Each row links one workflow item to a form, identified three ways: by primary key, alias and
    ''' guid.
    ''' </summary>
    <DMPProperty("FIW_IWF_N_ID")>
    Public Overridable Property ItemWorkflowId As Integer

    <DMPProperty("FIW_N_FORM_PK_ID")>
    Public Overridable Property FormPkId As Integer

    <DMPProperty("FIW_C_FORM_ALIAS")>
    Public Overridable Property FormAlias As String

    <DMPProperty("FIW_C_FORM_GUID")>
    Public Overridable Property FormGuid As String

End Class
End Namespace
