' Holds one activity's download-file settings, mapped by the data-mapper attributes to a row of a
' WFWorkflow table.
Namespace Global.DrataVia.WFWorkflow.Modules.Objects
<DrataVia.DataMapper.DMPAttributes.DMPTableClass("WFWorkflow", "MWDFL_DOWNLOADFILE")>
Public Class DownloadFile
    Inherits DrataVia.Library.Objects.BasicObject

    <DrataVia.DataMapper.DMPAttributes.DMPIdProperty("DFL_N_ATV_N_CODIGO", Nothing, True)>
    Public Property AtividadeId As Integer
    ''' <summary>
    ''' Holds either a numeric activity id or an activity alias; the UI module tells them apart with
    ''' IsNumeric.
    ''' </summary>
    <DrataVia.DataMapper.DMPAttributes.DMPProperty("DFL_C_ANEXOIDENTIFIER", Nothing, Nothing, False, False)>
    Public Property AnexoIdentifier As String

End Class
End Namespace
