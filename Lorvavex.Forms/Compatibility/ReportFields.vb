Imports DrataVia.DataMapper.DMPAttributes

Namespace Compatibility
''' <summary>
''' A column of a report of the earlier forms (SeldaNia report fields, CAM_ columns), read when a
''' report is migrated.
''' </summary>
<Serializable()>
<DMPTableClass(Constantes.FormsADMPath, "RCAM_CAMPOS")>
Public Class ReportFields
    <DMPIdProperty("CAM_N_CODIGO", , False)>
    Public Property Id As Integer
    <DMPProperty("CAM_N_REP_N_CODIGO", )>
    Public Property ReportId As Integer
    <DMPProperty("CAM_C_ALIAS", )>
    Public Property FieldAlias As String
    <DMPProperty("CAM_C_APELIDO", )>
    Public Property Titulo As String
    <DMPProperty("CAM_N_POSICAO", )>
    Public Property Posicao As Integer
    <DMPProperty("CAM_N_VISIBLE", )>
    Public Property Visible As Boolean
    <DMPProperty("CAM_N_SEARCH_BUSCA", )>
    Public Property Search As Boolean
    <DMPProperty("CAM_N_SEARCH_RANGE", )>
    Public Property SearchRange As Boolean
    <DMPProperty("CAM_N_SEARCH_FILTRO", )>
    Public Property SearchFilter As Boolean
End Class

''' <summary>
''' A fixed filter of a report of the earlier forms (SeldaNia report filters, FIL_ columns).
''' </summary>
<Serializable()>
<DMPTableClass(Constantes.FormsADMPath, "RFIL_FILTROS")>
Public Class ReportFilters
    <DMPIdProperty("FIL_N_CODIGO", , False)>
    Public Property Id As Integer
    <DMPProperty("FIL_N_REP_N_CODIGO", )>
    Public Property ReportId As Integer
    <DMPProperty("FIL_C_CAM_C_ALIAS", )>
    Public Property FieldAlias As String
    <DMPProperty("FIL_C_OPERACAO", )>
    Public Property Operacao As String
    <DMPProperty("FIL_C_VALOR_COMPARACAO", )>
    Public Property ValorComparacao As String
End Class

''' <summary>
''' Child-form settings of a workflow activity of the earlier forms (FFCW_FORMCHILDWORKFLOW, the
''' table of SelbeRa's FORMCHILD), keyed by the activity id.
''' </summary>
<Serializable()>
<DMPTableClass(Constantes.FormsADMPath, "FFCW_FORMCHILDWORKFLOW")>
Public Class FormChildControl
    <DMPIdProperty("FCW_ATV_N_CODIGO", 0, True)>
    Public Property Id As Integer
    <DMPProperty("FCW_C_CHILDALIAS", )>
    Public Property ChildFormAlias As String
    <DMPProperty("FCW_C_PARENTALIAS", )>
    Public Property ParentFormAlias As String
    <DMPProperty("FCW_N_PARENTACTIVITYID", )>
    Public Property ParentFormActivity As Integer
    <DMPProperty("FCW_B_ISPARENTMULTIPLE", )>
    Public Property IsParentMultiple As Boolean
End Class
End Namespace
