' Defines the data-mapped record of one published version of a process, bound column by column to
' the WPPR_PUBLISHED_PROCESS table. The process content (Wex) and its dependencies are kept as
' plain strings.
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.WFWorkflow.Objects.Exceptions
Imports Newtonsoft.Json
Imports DrataVia.Objects.User


Namespace Published

    <Serializable()> _
    <DMPTableClass("WFWorkflow", "WPPR_PUBLISHED_PROCESS")> _
    Public Class PublishedProcess

#Region "Properties"

        <DMPIdProperty("PPR_N_ID", 0, False)> _
        Public Property Id As Integer

        <DMPProperty("PPR_PRO_N_ID")> _
        Public Property ProccessId As Integer

        <DMPProperty("PPR_N_VERSION")> _
        Public Property Version As Integer

        <DMPProperty("PPR_C_COMMENT")> _
        Public Property Comment As String

        <DMPProperty("PPR_C_WEX")> _
        Public Property Wex As String


        <DMPProperty("PPR_C_DEPENDENCIES")> _
        Public Property Dependencies As String

        <DMPProperty("PPR_D_PUBLICACAO")> _
        Public Property PublishedAt As Date

        <DMPProperty("PPR_N_USU_PUBLICADOR")> _
        Public Property UserId As Integer

        ''' <summary>
        ''' UserName carries no column attribute, unlike UserId, so the mapper does not read it from
        ''' this table.
        ''' </summary>
        Public Property UserName As String
#End Region

    End Class


End Namespace
