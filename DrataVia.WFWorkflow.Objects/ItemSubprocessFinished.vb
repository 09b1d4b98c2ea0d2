' Binds the shared subprocess fields to the WISP_ITEM_SUBPROCESS_FINALIZADO table and adds only
' the Id mapping.
Imports DrataVia.DataMapper.DMPAttributes

<Serializable>
<DMPTableClass("WFWorkflow", "WISP_ITEM_SUBPROCESS_FINALIZADO")>
Public Class ItemSubprocessFinished
    Inherits ItemSubprocessBase
    Implements Interfaces.IWSubprocess

    <DMPIdProperty("ISP_N_ID")>
    Public Overrides Property Id As Integer

End Class
