' Binds the shared subprocess fields to the WISP_ITEM_SUBPROCESS table and adds only the Id
' mapping.
Imports DrataVia.DataMapper.DMPAttributes

<Serializable>
<DMPTableClass("WFWorkflow", "WISP_ITEM_SUBPROCESS")>
Public Class ItemSubprocess
    Inherits ItemSubprocessBase
    Implements Interfaces.IWSubprocess

    <DMPIdProperty("ISP_N_ID")>
    Public Overrides Property Id As Integer

End Class
