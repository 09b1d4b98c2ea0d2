' Stores a plain form alias under the "formAlias" key of an activity and links the activity to
' that form. IsFormSelect and GetFormSelectConfig read the same key back.
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Objects
Imports Lorvavex.Forms.Objects
Imports Lorvavex.Forms.Management

Namespace Workflow.Configuration
    Public Module LorvavexFormSelect
        Public Function IsFormSelect(atvInfo As Atividade) As Boolean
            Return Not String.IsNullOrWhiteSpace(atvInfo.LeConfiguracao(Of String)("formAlias", ""))
        End Function
        Public Function GetFormSelectConfig(atvInfo As Atividade) As String
            Return atvInfo.LeConfiguracao(Of String)("formAlias", "")
        End Function
        Public Sub UpdateFormSelect(atvInfo As Atividade, formAlias As String)
            atvInfo.ClearConfig()
            atvInfo.GravaConfiguracao("formAlias", formAlias)
            ' Unlike the form-fill save, no attachment alias is passed and form-fill-only is
            ' False.
            Tools.UpdateWorkflowActivity(atvInfo, formAlias, Nothing, False)
            Dim targetForm = Management.FormManagement.GetByAlias(formAlias)

            ' The link is saved with a fixed identifier string that differs from the one used by
            ' the form-fill save.
            Management.FormWorkflow.Save(atvInfo.Id, targetForm.Id, targetForm.Apelido, "0FA6FCD3-77F2-4F92-BF7C-D4748D429C24")
        End Sub
    End Module
End Namespace
