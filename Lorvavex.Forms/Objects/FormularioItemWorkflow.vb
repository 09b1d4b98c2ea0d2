' Maps a row of FFXI_FORM_ITEMWORKFLOW, linking a form item and form version to an item workflow
' and subprocess, with the saving user and date.
Imports DrataVia.DataMapper.DMPAttributes

Namespace Objects
    <DMPTableClass("SelbeRa", "FFXI_FORM_ITEMWORKFLOW")> _
    <Serializable()> _
    Public Class FormularioItemWorkflow

        <DMPIdProperty("FXI_N_ID")> _
        Public Property Id As Integer

        <DMPProperty("FXI_IWF_N_ID")> _
        Public Property ItemWorkflowId As Integer

        <DMPProperty("FXI_ISP_N_ID")> _
        Public Property SubProcessId As Integer

        <DMPProperty("FXI_FRM_N_ITEMID")> _
        Public Property FormItemId As Integer

        <DMPProperty("FXI_PFR_C_APELIDO")> _
        Public Property FormAlias As String

        <DMPProperty("FXI_PFR_N_VERSION")> _
        Public Property FormVersion As Integer

        <DMPProperty("FXI_D_GRAVACAO")> _
        Public Property SaveDate As Date

        <DMPProperty("FXI_N_USERID")> _
        Public Property UserId As Integer

        ''' <summary>
        ''' Equality rests on Id alone, so two rows with the same Id are equal even when other
        ''' fields differ.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean

            If obj Is Nothing Then Return False
            ' Compares the exact type, so a subclass instance is never equal to one of these.
            If obj.GetType IsNot GetType(FormularioItemWorkflow) Then Return False
            If Id = DirectCast(obj, FormularioItemWorkflow).Id Then Return True
            Return False

        End Function

        ''' <summary>
        ''' Returns Id to match Equals; any instances left at the default Id of 0 are equal and
        ''' share this hash.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer

            Return Id

        End Function

    End Class
End Namespace
