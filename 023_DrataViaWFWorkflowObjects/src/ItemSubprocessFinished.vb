Imports DrataVia.DataMapper.DMPAttributes

''' <summary>
''' Same columns as ItemSubprocess, mapped to WISP_ITEM_SUBPROCESS_FINALIZADO instead.
''' </summary>
<Serializable>
<DMPTableClass("WFWorkflow", "WISP_ITEM_SUBPROCESS_FINALIZADO")>
Public Class ItemSubprocessFinished
    Inherits ItemSubprocessBase
    Implements Interfaces.IWSubprocess

    Public Overrides Property Id As Integer

End Class
