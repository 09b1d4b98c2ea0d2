' Defines the data-mapped record of one published version of a form, tying each property by
' attribute to a column of the FPFR_PUBLISHED_FORM table in the WFWorkflow group. Layout, data
' sources, configuration, execution, CRUD and UI settings are all held as plain strings, and
' nothing in this class parses them.
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.WFWorkflow.Objects.Exceptions
Imports Newtonsoft.Json
Imports DrataVia.Objects.User


Namespace Published

    <Serializable()> _
    <DMPTableClass("WFWorkflow", "FPFR_PUBLISHED_FORM")> _
    Public Class PublishedForm

#Region "Properties"

        ''' <summary>
        ''' Key column of the record, marked with the mapper's id attribute instead of the ordinary
        ''' property attribute used by every other mapped field.
        ''' </summary>
        <DMPIdProperty("PFR_N_ID", 0, False)> _
        Public Property Id As Integer

        <DMPProperty("PFR_FOR_N_ID")> _
        Public Property FormId As Integer

        <DMPProperty("PFR_C_APELIDO")> _
        Public Property Apelido As String

        <DMPProperty("PFR_N_VERSION")> _
        Public Property Version As Integer

        <DMPProperty("PFR_C_COMMENT")> _
        Public Property Comment As String

        <DMPProperty("PFR_C_LAYOUT")> _
        Public Property Layout As String

        <DMPProperty("PFR_C_DATASOURCES")> _
        Public Property DataSources As String

        <DMPProperty("PFR_C_CONFIGURATION")> _
        Public Property Configuration As String

        <DMPProperty("PFR_C_EXECCONFIG")> _
        Public Property ExecConfig As String

        <DMPProperty("PFR_C_CRUDSOURCE")> _
        Public Property CrudSource As String

        <DMPProperty("PFR_C_CONTROLUI")> _
        Public Property ControlUI As String

        <DMPProperty("PFR_C_GRIDCONTROLUI")> _
        Public Property GridControlUI As String

        <DMPProperty("PFR_D_PUBLICACAO")> _
        Public Property PublishedAt As Date

        <DMPProperty("PFR_N_USU_PUBLICADOR")> _
        Public Property UserId As Integer

        ''' <summary>
        ''' UserName has no mapping attribute, unlike UserId, so it is not bound to any column of
        ''' the table.
        ''' </summary>
        Public Property UserName As String
#End Region

    End Class


End Namespace
