' Maps a row of the FFWF_FORMWORKFLOW table through DrataVia.DataMapper attributes, tying an
' activity to a form and a module identifier.
Imports DrataVia.DataMapper.DMPAttributes

Namespace Objects
    <DMPTableClass("SelbeRa", "FFWF_FORMWORKFLOW")> _
    <Serializable()> _
    Public Class FormWorkflow

        ''' <summary>
        ''' ActivityId is marked as the row's id column.
        ''' </summary>
        <DMPIdProperty("FWF_ATV_N_CODIGO", 0, True)> _
        Public Property ActivityId As Integer

        <DMPProperty("FWF_FOR_N_ID")> _
        Public Property FormId As Integer

        <DMPProperty("FWF_C_FORMALIAS")> _
        Public Property FormAlias As String

        <DMPProperty("FWF_C_MODULEIDENTIFIER")> _
        Public Property ModuleIdentifier As String

    End Class
End Namespace
