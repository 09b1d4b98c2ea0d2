' Extends NodeLink with a ProcessId mapped to EVE_N_PRO_N_CODIGO and keeps NodeLink's
' identifier-based equality.
Imports DrataVia.DataMapper.DMPAttributes

<Serializable()> _
<DMPTableClass("WFWorkflow", "NodeLinkProcess")> _
Public Class NodeLinkProcess
    Inherits NodeLink

    <DMPProperty("EVE_N_PRO_N_CODIGO")> _
    Public Property ProcessId() As Integer

End Class
