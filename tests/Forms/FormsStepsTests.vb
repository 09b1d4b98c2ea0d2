Imports Lorvavex.Forms.Engine.Workflow.Configuration
Imports Lorvavex.Forms.Objects
Imports Xunit

Namespace Forms

    ''' <summary>
    ''' The new forms' workflow steps (Lorvavex.Forms.UI): each step's settings page, opened for a step of a process as the process
    ''' designer opens it, keeps its settings with the step. The forms they offer are the published forms of the
    ''' process's area.
    ''' </summary>
    Public Class FormsStepsTests
        Inherits FormsSite

        ''' <summary>The step modules' pages admit the site's administrators, whose roles the access provider reads behind the licence (the test's own call).</summary>
        Public Sub New()
            Licensed(Features.Administration)
        End Sub

        ''' <summary>A published form (fields Nome and Cidade) of an area of its own, after the forms' setup.</summary>
        Private Shared ReadOnly Published As New Lazy(Of FormularioConfig)(
            Function()
                InstallForms()
                Dim form As FormularioConfig = NewForm(NewArea("Steps").Id, "Nome", "Cidade")
                Publish(form)
                Return form
            End Function)

        <Fact>
        Public Sub SelectFormStepKeepsTheFormChosen()
            Dim activityId As Integer
            Dim b = OpenStepEditor(Published.Value.AreaId, "0FA6FCD3-77F2-4F92-BF7C-D4748D429C24", "LorvavexForms/LorvavexFormSelect.aspx", activityId)
            b.Set("ddlForms", Published.Value.Apelido).Click("btnok")
            Assert.Contains("CloseAndRefresh(", b.Html)
            Assert.Equal(Published.Value.Apelido, LorvavexFormSelect.GetFormSelectConfig(Activity(activityId)))
        End Sub

        <Fact>
        Public Sub FormDataStepKeepsTheFormItsAttachmentAndItsFilter()
            Dim activityId As Integer
            Dim b = OpenStepEditor(Published.Value.AreaId, "415973B1-A7FC-4CB1-B648-22933131141B", "LorvavexForms/LorvavexFormData.aspx", activityId)
            ' the form chosen: its fields to filter on
            b.Change("ddlForms", Published.Value.Apelido)
            Assert.Contains("value=""Cidade""", b.Html)
            b.Change("chkChangeAlias", "on").Set("txtAlias", "Pedidos").Set("chkSaveJSON", "on")
            b.Set("ddlFilterFields", "Cidade").Set("ddlOperation", "==").Set("ctxOpValue$Input", "Porto").Click("btnAddFilter")
            b.Click("btnok")
            Assert.Contains("CloseAndRefresh(", b.Html)
            Dim config = LorvavexFormData.GetFormDataConfig(Activity(activityId))
            Assert.Equal({Published.Value.Apelido, "Pedidos", "True"}, {config.FormAlias, config.AttachmentAlias, config.SaveAsJSON.ToString()})
            Assert.Equal({"Cidade == Porto"}, config.Filters.Select(Function(f) $"{f.Alias} {f.Operation} {f.Value}"))
        End Sub

        <Fact>
        Public Sub FormDataStepDropsTheFiltersOfTheFormItLeaves()
            ' two published forms of an area of their own (the site caches an area's list of forms)
            Dim area As Integer = NewArea("Steps").Id
            Dim first As FormularioConfig = NewForm(area, "Cidade"), other As FormularioConfig = NewForm(area, "Codigo")
            Publish(first)
            Publish(other)
            Dim activityId As Integer
            Dim b = OpenStepEditor(area, "415973B1-A7FC-4CB1-B648-22933131141B", "LorvavexForms/LorvavexFormData.aspx", activityId)
            b.Change("ddlForms", first.Apelido)
            b.Set("ddlFilterFields", "Cidade").Set("ddlOperation", "==").Set("ctxOpValue$Input", "Porto").Click("btnAddFilter")
            ' another form chosen: the first one's filter is not saved with it
            b.Change("ddlForms", other.Apelido).Click("btnok")
            Assert.Contains("CloseAndRefresh(", b.Html)
            Assert.Empty(LorvavexFormData.GetFormDataConfig(Activity(activityId)).Filters)
        End Sub

        <Fact>
        Public Sub SendFormByMailStepKeepsTheFormAndItsMessage()
            Dim activityId As Integer
            Dim b = OpenStepEditor(Published.Value.AreaId, "51E4341E-A2CC-4FFC-A0EA-8282C1E195B5", "LorvavexForms/LorvavexAnForm.aspx", activityId)
            ' the message's text (its editor posts it encoded) offers the form's link among its snippets
            Assert.Contains("##ANONYMOUSFORMLINK##", b.Html)
            b.Change("ddlForms", Published.Value.Apelido)
            b.Set("txtMailTitle", "Pedido").Set("ddlMailDest$Input", "ana@example.test")
            b.Set("mailText", Uri.EscapeDataString("<p>Preencha: <a href=""##ANONYMOUSFORMLINK##"">aqui</a></p>")).Click("btnok")
            Assert.Contains("CloseAndRefresh(", b.Html)
            Dim config = LorvavexAnForm.GetAnFormConfig(Activity(activityId))
            Assert.Equal({Published.Value.Apelido, "Pedido", "ana@example.test"}, {config.FormAlias, config.EmailTitle, config.EmailDest})
            Assert.Contains("##ANONYMOUSFORMLINK##", config.EmailContent)
        End Sub

        <Fact>
        Public Sub FillFormStepKeepsTheFormAndTheValuesItFillsIn()
            Dim activityId As Integer
            Dim b = OpenStepEditor(Published.Value.AreaId, "08C0F195-D685-49D3-94BA-0FFAB06E2C1A", "LorvavexForms/LorvavexFormFill.aspx", activityId)
            ' the form chosen: its fields, to be filled in by the step without the user
            b.Change("ddlForms", Published.Value.Apelido)
            b.Set("ddlFormFields", "Nome").Set("ddlFillValue$Input", "Ana").Click("btnAdd")
            Assert.DoesNotContain("value=""Nome""", b.Html)
            b.Set("chkFillOnly", "on").Click("btnok")
            Assert.Contains("CloseAndRefresh(", b.Html)
            Dim config = LorvavexFormFill.GetFormFillConfig(Activity(activityId))
            Assert.Equal({Published.Value.Apelido, "True"}, {config.FormAlias, config.FormFillOnly.ToString()})
            Assert.Equal({"Nome=Ana"}, config.FillFields.Select(Function(f) f.Key & "=" & f.Value))
        End Sub

        <Fact>
        Public Sub ExportFormDataStepKeepsTheFormAndItsAttachmentsName()
            Dim activityId As Integer
            Dim b = OpenStepEditor(Published.Value.AreaId, "7F8C6299-322C-45DF-ACA2-6A7DFDCB1117", "LorvavexForms/LorvavexFormJSON.aspx", activityId)
            b.Change("ddlForms", Published.Value.Apelido)
            ' the attachment may not bear the form's own alias
            b.Set("txtAlias", Published.Value.Apelido).Click("btnok")
            Assert.Contains($"alert('{Lorvavex.Forms.Management.MngGlossary.GetText("errinvattalias")}');", b.Html)
            b.Set("txtAlias", "Pedidos").Set("chkAddFiles", "on").Click("btnok")
            Assert.Contains("CloseAndRefresh(", b.Html)
            Dim config = LorvavexFormExport.GetFormExportConfig(Activity(activityId))
            Assert.Equal({Published.Value.Apelido, "PEDIDOS", "True"}, {config.FormAlias, config.AttachmentAlias, config.AddFileContent.ToString()})
        End Sub

    End Class

End Namespace
