Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web
Imports SELVILOR.Alvitix
Imports SELVILOR.Alvitix.Objects
Imports Xunit

''' <summary>
''' The mobile forms' import dialog (SELVILOR.Alvitix.UI's AlvitixMobileImport.aspx), which the forms' list opens for its area: a form
''' exported from the list imports as a new form of the area. The list and the dialog ask the mobile forms' licence,
''' and the administration's rights rest on the licence's administration feature.
''' </summary>
Public Class AlvitixMobileImportTests
    Inherits UsersTest

    <Fact>
    Public Sub AFormExportedFromTheListImportsIntoItsAreaAsANewForm()
        Licensed(Features.Administration, Features.MobileForms)
        Dim b = Portal.AdminScreensTests.NewAdmin()
        Dim subPortal = Portal.AdminScreensTests.NewPortal(b)
        Dim form As New Objects.Form With {.Title = "Inspecao", .AreaId = subPortal.RootAreaId, .TableName = "T" & Guid.NewGuid().ToString("N").Substring(0, 12).ToUpper()}
        Management.Form.Create(form)
        Management.FormField.Create(New TextBoxField With {.FormId = form.Id, .Title = "Nome", .FieldSize = 50}, False)

        ' the list's export of the form (checkDownload's postBackExport) hands the browser its package
        b.Open("WFAdmin/Alvitix/AlvitixMobile.aspx").Change("ddlPortal", subPortal.Id.ToString())
        b.Change("PostBackHidden", "EXPORT" & DrataVia.Library.Encryption.EncNumber(form.Id))
        Dim package As String = Regex.Match(b.Html, "openDownloadForm\('([^']+)'\);").Groups(1).Value
        Assert.EndsWith(".fex", package)
        Dim bytes As Byte() = File.ReadAllBytes(Path.Combine(SiteHost.WebFolder, package.TrimStart("/"c)))

        ' the list's import dialog (ShowImportForm) for the area it shows
        Dim areaCode As String = b.Field("SelectedAreaId")
        Dim dialog = Portal.AdminScreensTests.NewAdmin()
        dialog.Open("WFAdmin/Alvitix/AlvitixMobileImport.aspx", "AREAID=" & HttpUtility.UrlEncode(areaCode))
        dialog.Upload("fuarquivo", Path.GetFileName(package), bytes).Click("btnUploadOk")
        Assert.Equal("Inspecao", dialog.Field("txtTitle"))
        Assert.Equal(form.TableName, dialog.Field("txtTableName"))
        Dim table As String = "T" & Guid.NewGuid().ToString("N").Substring(0, 12).ToUpper()
        dialog.Set("lstForms", "0").Set("txtTitle", "Inspecao importada").Set("txtTableName", table).Click("btnImportOk")
        Assert.Contains("CloseAndRebind();", dialog.Html)

        ' the list, refreshed, shows the new form beside the first
        b.Change("PostBackHidden", "REFRESH")
        Assert.Contains(table, b.Text)
        Assert.Contains(form.TableName, b.Text)
        NewRequest()
        Dim imported As Objects.Form = Management.Form.List(subPortal.RootAreaId).Single(Function(f) f.TableName = table)
        Assert.Equal("Inspecao importada", imported.Title)
        Assert.NotEqual(form.GUID, imported.GUID)
        Assert.Contains(Management.FormField.List(imported.Id), Function(f) f.Title = "Nome")
    End Sub

End Class
