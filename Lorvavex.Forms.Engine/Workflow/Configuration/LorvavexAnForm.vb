' Stores an activity's anonymous-form settings as JSON under the activity setting "formAnConfig"
' and uses them when the activity runs. A non-blank value under that key marks an activity as
' anonymous, and reading a blank value gives a default config rather than Nothing. Saving writes
' the JSON first, then updates the workflow activity and records the form/activity link. When
' attachments are saved, the main attachment is always written, and the sub-form, form-file and
' file attachments follow only for a non-partial submission.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.AccessManagement
Imports Lorvavex.Forms.Objects
Imports Lorvavex.Forms.Interfaces
Imports Newtonsoft.Json
Imports Lorvavex.Forms.Structs
Imports System.Reflection
Imports Lorvavex.Forms.Engine.Configuration
Imports Lorvavex.Forms.Management

Namespace Workflow.Configuration

    Public Module LorvavexAnForm

        Public Function IsAnonymousForm(atvInfo As Atividade) As Boolean
            Return Not String.IsNullOrWhiteSpace(atvInfo.LeConfiguracao(Of String)("formAnConfig", ""))
        End Function

        Public Function GetPKAttachmentPath(config As FormWorkflowAnConfig) As String
            ' The id field comes from the last published version of the form, so republishing with
            ' a different id field changes the path.
            Dim configs = ConfigurationManager.GetFieldsConfiguration(Management.PublishedForm.GetLastPublished(config.FormAlias), False)
            Return $"{config.FormAlias}/Item/@{configs.GetIdConfig.Apelido}"
        End Function

        Public Function GetAnFormConfig(atvInfo As Atividade) As FormWorkflowAnConfig
            Dim jsonCfg = atvInfo.LeConfiguracao(Of String)("formAnConfig", "")
            ' Blank and missing settings both give a fresh default config, matching the test in
            ' IsAnonymousForm.
            If String.IsNullOrWhiteSpace(jsonCfg) Then
                Return New FormWorkflowAnConfig
            End If

            Return JsonConvert.DeserializeObject(Of FormWorkflowAnConfig)(jsonCfg)
        End Function

        Public Sub SaveActivityConfig(atvInfo As Atividade, config As FormWorkflowAnConfig)
            Dim sAtvEntry As New List(Of AtividadeSaida)

            atvInfo.GravaConfiguracao("formAnConfig", JsonConvert.SerializeObject(config))
            Tools.UpdateWorkflowActivity(atvInfo, config.FormAlias, config.AttachmentAlias, False)
            Dim frmInfo = FormManagement.GetByAlias(config.FormAlias)
            ' The form is looked up only after the JSON and activity update are stored, so a
            ' failing lookup leaves those changes in place.
            Management.FormWorkflow.Save(atvInfo.Id, frmInfo.Id, frmInfo.Apelido, "51E4341E-A2CC-4FFC-A0EA-8282C1E195B5")
        End Sub

        Public Sub SaveAnAttachments(config As FormWorkflowAnConfig, formVersion As Integer,
                                     formData As IFormsDataObject, isPartial As Boolean,
                                     itemWorkflow As DrataVia.WFWorkflow.Objects.ItemWorkflow, subProcessId As Integer, processId As Integer, stepId As Integer)
            ' Save main attachment
            Dim mainAttId = Attachments.SaveMainAttachment(config.FormAlias, formData,
                                                   Attachments.GetBaseAttInfo(config.ActivityId, config.FormAlias, String.Empty, itemWorkflow, subProcessId, processId, stepId))

            ' Save files
            If Not isPartial Then
                ' Each attachment call builds its own base attachment info from the same arguments
                ' instead of sharing one instance.
                Attachments.SaveSubFormAttachments(config.FormAlias, formData,
                                                   Attachments.GetBaseAttInfo(config.ActivityId, config.FormAlias, String.Empty, itemWorkflow, subProcessId, processId, stepId))
                ' This call receives the id returned by the main attachment save, so that save has
                ' to run first.
                Attachments.SaveFormFileAttachment(config.FormAlias, config.FormAlias, False, config.ShowDivs, formVersion, formData, itemWorkflow, mainAttId,
                                                  Attachments.GetBaseAttInfo(config.ActivityId, config.FormAlias, String.Empty, itemWorkflow, subProcessId, processId, stepId))
                Attachments.SaveFileAttachments(config.FormAlias, config.ActivityId, config.FormAlias, String.Empty, formData, itemWorkflow, subProcessId, processId, stepId)
            End If

        End Sub

    End Module

End Namespace
