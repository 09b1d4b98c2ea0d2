Imports SELVILOR.Alvitix
Imports SELVILOR.Alvitix.Objects
Imports Xunit

''' <summary>
''' The mobile forms' screens (SELVILOR.Alvitix.UI) and their workflow steps' settings pages (SELVILOR.Alvitix.Lorvavex) as the site serves them. The mobile
''' forms' pages ask their licence first: the test begins behind it by its own call.
''' </summary>
Public Class AlvitixScreensTests
    Inherits Forms.FormsSite

    ''' <summary>Behind the licence of the features its pages ask, by the test's own call.</summary>
    Public Sub New()
        Licensed(Features.Administration, Features.MobileForms, Features.SubPortals)
    End Sub

    Private Shared Function NewForm(areaId As Integer, title As String) As Objects.Form
        Dim form As New Objects.Form With {.Title = title, .AreaId = areaId, .TableName = "T" & Guid.NewGuid().ToString("N").Substring(0, 12).ToUpper()}
        Management.Form.Create(form)
        Management.FormField.Create(New TextBoxField With {.FormId = form.Id, .Title = "Nome", .FieldSize = 50}, False)
        Return form
    End Function

    ''' <summary>A published mobile form, which the steps' settings pages offer.</summary>
    Private Shared ReadOnly Published As New Lazy(Of Objects.Form)(
        Function()
            Dim form As Objects.Form = NewForm(1, "Visita " & Guid.NewGuid().ToString("N").Substring(0, 6))
            AlvitixPublishTests.UseVbnc()
            Engine.Publish.PublishForm(form.Id, 1)
            Return form
        End Function)

    <Fact>
    Public Sub MobileFormsListShowsTheAreasForms()
        ' a new portal (SubPortalEdit), whose root area holds a form
        Dim b As New Browser(NewUser())
        Dim subPortal = Portal.AdminScreensTests.NewPortal(b)
        Dim form As Objects.Form = NewForm(subPortal.RootAreaId, "Inspecao")
        Dim other As Objects.Form = NewForm(NewArea("Alvitix").Id, "Outra")
        b.Open("WFAdmin/Alvitix/AlvitixMobile.aspx")
        ' the portal chosen: its (only) area's forms
        b.Change("ddlPortal", subPortal.Id.ToString())
        Assert.Contains(form.TableName, b.Text)
        Assert.DoesNotContain(other.TableName, b.Text)
    End Sub

    <Fact>
    Public Sub MobileFormDesignerSavesANewFormsSettings()
        Dim area = NewArea("Alvitix")
        Dim tableName As String = "T" & Guid.NewGuid().ToString("N").Substring(0, 12).ToUpper()
        ' the list's "add" opens the designer for the area chosen
        Dim b = Portal.AdminScreensTests.NewAdmin().Open("WFAdmin/Alvitix/AlvitixMobileEdit.aspx", "AREAID=" & Enc(area.Id))
        b.Set("txttitulo", "Vistoria").Set("txtapelido", tableName).Click("btnok")
        Dim form As Objects.Form = Assert.Single(Management.Form.List(area.Id))
        Assert.Equal({"Vistoria", tableName, "True"}, {form.Title, form.TableName, form.IsEditing.ToString()})
        ' the designer goes on to the form's fields
        Assert.Contains("name=""" & Text.RegularExpressions.Regex.Match(b.Html, "name=""([^""]*btnAddControl)""").Groups(1).Value & """", b.Html)

        ' its settings again, from the saved form: a new title
        b.Click("lnkSettings")
        Assert.Contains("value=""Vistoria""", b.Html)
        b.Set("txttitulo", "Vistoria técnica").Click("btnok")
        Assert.Equal("Vistoria técnica", Management.Form.GetInfo(form.Id).Title)
    End Sub

    <Fact>
    Public Sub MobileFormsListExportsAndDeletesAForm()
        Dim b = Portal.AdminScreensTests.NewAdmin()
        Dim subPortal = Portal.AdminScreensTests.NewPortal(b)
        Dim form As Objects.Form = NewForm(subPortal.RootAreaId, "Inspecao")
        b.Open("WFAdmin/Alvitix/AlvitixMobile.aspx").Change("ddlPortal", subPortal.Id.ToString())
        ' its row: the list's six columns
        Dim row As String = Assert.Single(Portal.AdminScreensTests.Rows(b), Function(r) r.Contains(form.TableName))
        Assert.Equal(6, Text.RegularExpressions.Regex.Matches(row, "<td").Count)

        ' the row chosen (MySelectedItem), then "export": the package is made and the page opens it
        b.Change("PostBackHidden", "EXPORT" & DrataVia.Library.Encryption.EncNumber(form.Id))
        Dim package As String = Text.RegularExpressions.Regex.Match(b.Html, "openDownloadForm\('([^']+\.fex)'\)").Groups(1).Value
        Assert.EndsWith($"/MobileForm{form.Id}.fex", package)
        Dim packageFile As String = IO.Path.Combine(SiteHost.WebFolder, package.TrimStart("/"c))
        Assert.True(IO.File.Exists(packageFile), package)

        ' then "delete": the form is gone from the area's list
        b.Change("PostBackHidden", "DELETE" & DrataVia.Library.Encryption.EncNumber(form.Id))
        Assert.DoesNotContain(form.TableName, b.Text)
        DrataVia.Library.CacheManagement.ClearAllCache()
        Assert.Null(Management.Form.GetInfo(form.Id))
        ' with its folder
        Assert.False(IO.File.Exists(packageFile))
    End Sub

    <Fact>
    Public Sub MobileFormsListExportsAFormOnceNotOnTheNextPostBack()
        Dim b = Portal.AdminScreensTests.NewAdmin()
        Dim subPortal = Portal.AdminScreensTests.NewPortal(b)
        Dim form As Objects.Form = NewForm(subPortal.RootAreaId, "Inspecao")
        b.Open("WFAdmin/Alvitix/AlvitixMobile.aspx").Change("ddlPortal", subPortal.Id.ToString())
        ' "export": the page opens the package
        b.Change("PostBackHidden", "EXPORT" & DrataVia.Library.Encryption.EncNumber(form.Id))
        Assert.Contains("openDownloadForm('", b.Html)
        ' then "search": the list posts back, and no package is made or opened again
        b.Click("btnbuscar")
        Assert.DoesNotContain("openDownloadForm('", b.Html)
    End Sub

    <Fact>
    Public Sub MobileFormStepKeepsTheFormChosen()
        Dim activityId As Integer
        Dim b = OpenStepEditor(Published.Value.AreaId, "1b34d0fa-d951-425a-97f7-7f1c6652794d", "AlvitixFormMobile.aspx", activityId)
        b.Change("ddlForms", Published.Value.GUID).Set("chkMultiple", "on").Click("btnok")
        Assert.Contains("CloseAndRefresh(", b.Html)
        Dim config = SELVILOR.Alvitix.Lorvavex.Management.FormProcessConfig.GetInfo(activityId)
        Assert.Equal({Published.Value.GUID, "True"}, {config.FormGuid, config.IsMultiple.ToString()})
        Assert.Equal(Published.Value.Title, Activity(activityId).Nome)
    End Sub

    <Fact>
    Public Sub OfflineFormStepKeepsTheFormItsUsersAndItsReturnPoint()
        Dim activityId As Integer
        Dim b = OpenStepEditor(Published.Value.AreaId, "B73CA527-D874-422C-B021-AD332D1C5D1E", "AlvitixOfflineForm.aspx", activityId, DrataVia.WFWorkflow.Objects.Constantes.ClassIds.PontoEntrada)
        b.Change("ddlForms", Published.Value.GUID).Set("txtTitle", "Visita").Set("txtUsers", "%%WFLParams.Processo.Gestores%%").Click("btnok")
        Assert.Contains("CloseAndRefresh(", b.Html)
        Dim config = SELVILOR.Alvitix.Lorvavex.Management.OfflineFormConfig.GetInfo(activityId)
        Assert.Equal({Published.Value.GUID, "Visita", "%%WFLParams.Processo.Gestores%%", "False"}, {config.FormGuid, config.FormTitle, config.UsersList, config.DeleteOfflineForm.ToString()})
        Assert.NotEqual(0, config.EntryPointId)
    End Sub

    <Fact>
    Public Sub CancelOfflineFormStepKeepsTheFormItWithdraws()
        Dim activityId As Integer
        Dim b = OpenStepEditor(Published.Value.AreaId, "A7933258-C5B6-4172-B3D8-4F841A892A26", "AlvitixOfflineCancel.aspx", activityId)
        b.Set("ddlForms", Published.Value.GUID).Click("btnok")
        Assert.Contains("CloseAndRefresh(", b.Html)
        Dim config = SELVILOR.Alvitix.Lorvavex.Management.OfflineFormConfig.GetInfo(activityId)
        Assert.Equal({Published.Value.GUID, "True"}, {config.FormGuid, config.DeleteOfflineForm.ToString()})
    End Sub

End Class
