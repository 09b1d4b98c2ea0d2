Imports System.IO
Imports DrataVia
Imports DrataVia.Globalization
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.ValdaRex.Management.Settings
Imports MngGlossary = SELVILOR.Alvitix.Management.MngGlossary

''' <summary>
''' Imports a mobile form's package (the .fex that the list's export makes) into the area (AREAID): as a new form, or
''' over a form of the area of the same release, under the title and table name given; the list that opened the dialog
''' is refreshed (CloseAndRebind).
''' </summary>
Partial Public Class AlvitixMobileImport
    Inherits System.Web.UI.Page

    ''' <summary>The package uploaded, kept between the two steps.</summary>
    Private Property FileName() As String
        Get
            Return CType(ViewState("FileName"), String)
        End Get
        Set(ByVal value As String)
            ViewState.Add("FileName", value)
        End Set
    End Property

    Private ReadOnly Property AreaId() As Integer
        Get
            Return Encryption.DecNumber(Request("AREAID"))
        End Get
    End Property

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        'Para utilizar Alvitix deve ter a licença
        If Not SELVILOR.License.Manager.IsFeatureLicensed("3E74D746-C5AA-4D97-B7F3-CECD67340A39") Then
            DrataVia.Monitoring.Events.Raise(EventTypes.CriticalError, "WFWorkflow Runtime", "License not found for Alvitix Mobile Design", EventCodes.AlvitixMobileDesigner_NotLicensed)
            Response.Redirect(AppSettings.Paths.Root & "AccessDenied.htm")
            Exit Sub
        End If
        'Check Permission On a Admin Item
        DrataVia.ValdaRex.PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/Alvitix/AlvitixMobile.aspx")
        If Not IsPostBack Then
            pnlStart.Visible = True
            pnlConfirm.Visible = False
            LoadGlobalization()
        End If
        Page.Title = String.Format(MngGlossary.GetText("import"), MngGlossary.GetText("form")).Trim()
    End Sub

    Private Sub LoadGlobalization()
        lblupload.Text = MngGlossary.GetText("fileload")
        btnUploadOk.Text = Glossary.GetText("ok")
        btnUploadcancel.Value = Glossary.GetText("cancel")
        btnUploadcancel.Attributes.Add("onclick", "CancelEdit();")

        lblform.Text = MngGlossary.GetText("form")
        lbltitle.Text = MngGlossary.GetText("title")
        lbltablename.Text = MngGlossary.GetText("tablename")
        btnImportOk.Text = Glossary.GetText("ok")
        btnImportCancel.Value = Glossary.GetText("cancel")
        btnImportCancel.Attributes.Add("onclick", "CancelEdit();")

        fuarquivo.Localization.Cancel = Glossary.GetText("cancel")
        fuarquivo.Localization.Remove = Glossary.GetText("remove")
        fuarquivo.Localization.Select = Glossary.GetText("msgselect")
        fuarquivo.AllowedFileExtensions = {"fex"}
        fuarquivo.TargetFolder = GetFilePath()
    End Sub

    ''' <summary>The uploads' folder, beside the folders in which Export reads the packages.</summary>
    Private Function GetFilePath() As String
        Dim importFolder As String = Path.Combine(SELVILOR.Alvitix.Management.Form.GetBasePath(), "Import")
        Folders.Create(importFolder, Nothing)
        Return importFolder
    End Function

    Private Sub btnUploadOk_Click(sender As Object, e As EventArgs) Handles btnUploadOk.Click
        Dim packageForm As SELVILOR.Alvitix.Objects.Form = Nothing
        If fuarquivo.UploadedFiles.Count > 0 Then
            FileName = Path.Combine(GetFilePath(), fuarquivo.UploadedFiles(0).FileName)
            Try
                packageForm = Global.SELVILOR.Alvitix.Engine.Export.PrepareImport(FileName)
            Catch ex As Exception
                Monitoring.Events.Raise(EventTypes.Err, "Alvitix.Import", ex.ToString, EventCodes.Alvitix, Nothing)
            End Try
        End If
        If packageForm Is Nothing Then
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", String.Format("alert('{0}');", MngGlossary.GetText("errload")), True)
            Exit Sub
        End If

        ' A new form, or one of the area's forms of the package's release, which the import updates.
        lstForms.Items.Clear()
        lstForms.Items.Add(New ListItem(String.Format(Glossary.GetText("add"), MngGlossary.GetText("form").ToLower()).Trim(), "0"))
        If Not String.IsNullOrWhiteSpace(packageForm.ReleaseIdentifier) Then
            For Each f As SELVILOR.Alvitix.Objects.Form In SELVILOR.Alvitix.Management.Form.ListByGUID(packageForm.ReleaseIdentifier)
                If f.AreaId = AreaId Then lstForms.Items.Add(New ListItem(f.Title, f.Id.ToString()))
            Next
        End If
        txtTitle.Text = packageForm.Title
        txtTableName.Text = packageForm.TableName

        pnlStart.Visible = False
        pnlConfirm.Visible = True
    End Sub

    Private Sub btnImportOk_Click(sender As Object, e As EventArgs) Handles btnImportOk.Click
        ' ImportForm answers 0 when the form could not be saved (the error is logged).
        Dim formId As Integer = Global.SELVILOR.Alvitix.Engine.Export.ImportForm(FileName, CInt(lstForms.SelectedValue), txtTableName.Text, txtTitle.Text, AreaId)
        If formId > 0 Then
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Close", "CloseAndRebind();", True)
        Else
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", String.Format("alert('{0}');", MngGlossary.GetText("errssaveform")), True)
        End If
    End Sub

End Class
