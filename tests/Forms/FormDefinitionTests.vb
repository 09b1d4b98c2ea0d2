' Saves new-generation form definitions with FormConfigManager and checks the publication steps of
' the PublishedForm management class. The Publication alias keeps that class apart from the object
' type Lorvavex.Forms.Objects.PublishedForm. NewForm builds a form with one text field, serializes
' the field list as JSON into Configuration and saves it. The tests then read the form back or
' prepare a publication.
Imports Lorvavex.Forms.Management
Imports Publication = Lorvavex.Forms.Management.PublishedForm
Imports Lorvavex.Forms.Objects
Imports Lorvavex.Forms.Structs
Imports Newtonsoft.Json
Imports Xunit

Namespace Forms

    ''' <summary>
    ''' Definitions of the new-generation forms kept by Lorvavex.Forms.Management's management (FormConfigManager,
    ''' PublishedForm) in the forms database.
    ''' </summary>
    Public Class FormDefinitionTests

        Private Shared Function NewForm() As FormularioConfig
            Dim field As New ControlConfig With {.Identifier = "TextBox1", .Apelido = "Nome", .Titulo = "Nome", .DBType = "nVarChar",
                                                 .ModuleIdentifier = "67076D67-CE44-49F4-ADFA-8D36C5C0B779"}
            ' Properties are set as strings. After the JSON round trip, "True" reads back as the
            ' Boolean Obrigatorio.
            field.SetPropertyValue("ToolTip", "Nome completo")
            field.SetPropertyValue("Obrigatorio", "True")
            ' The alias is "F" plus 12 hex digits of a new GUID, so each call saves a separate
            ' form.
            Dim form As New FormularioConfig With {.Apelido = "F" & Guid.NewGuid().ToString("N").Substring(0, 12), .Titulo = "Contato",
                                                   .AreaId = 1, .PortalId = 1, .FormLayout = "<div id=""TextBox1""></div>",
                                                   .Configuration = JsonConvert.SerializeObject({field})}
            FormConfigManager.Save(form)
            Return form
        End Function

        <Fact>
        Public Sub DefinitionIsSavedAndReadBack()
            Dim form As FormularioConfig = NewForm()
            Assert.True(form.Id > 0)
            ' Save fills in Id and DataEdicao on the object it was given.
            Assert.NotNull(form.DataEdicao)

            Dim read As FormularioConfig = FormConfigManager.GetByAlias(form.Apelido)
            Assert.Equal(form.Id, read.Id)
            Assert.Equal("Contato", read.Titulo)
            Dim field As ControlConfig = JsonConvert.DeserializeObject(Of List(Of ControlConfig))(read.Configuration).Single()
            Assert.True(field.Obrigatorio)
            Assert.Equal("Nome completo", field.GetPropertyValue(Of String)("ToolTip", String.Empty))
            ' the header view reads the same row
            Assert.Equal(form.Apelido, FormManagement.GetInfo(form.Id).Apelido)
        End Sub

        <Fact>
        Public Sub AnUnfinishedPublicationIsReusedAndNeedsItsSources()
            Dim form As FormularioConfig = NewForm()

            Dim first As Lorvavex.Forms.Objects.PublishedForm = Publication.PreparePublish(form)
            Assert.Equal(1, first.Version)
            ' (publishing writes the sources, FormsScreensTests.PublishDialogPublishesOnceTheFormsTableStands)
            Assert.Equal(first.InstanceId, Publication.PreparePublish(form).InstanceId)
            Dim refused = Assert.ThrowsAny(Of Exception)(Sub() Publication.CompletePublish(first))
            Assert.Contains("must have content", refused.Message)
            ' The refused completion leaves no published version to find.
            Assert.Null(Publication.GetLastPublished(form.Apelido))
        End Sub

    End Class

End Namespace
