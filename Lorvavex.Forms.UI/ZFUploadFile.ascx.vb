' Implements a form field for uploading one file: it finds its enclosing form module by walking up
' the parent controls, reads its configuration by ID, and uses a Telerik RadAsyncUpload to receive
' the file into a per-submission folder under the form path. SetupControl runs first and sets the
' panel state, the delete permission and the allowed extensions, which are kept in ViewState
' across postbacks. PreRender then either shows the stored file as download links through
' LoadFileInfo or configures the uploader. The field's value is the virtual path held in
' hidfileName, which ControlValue, upload and delete all read and write.
Imports System.IO
Imports DrataVia
Imports DrataVia.ValdaRex.PortalCore.Handlers
Imports Telerik.Web.UI
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.AccessManagement
Imports Lorvavex.Forms.Engine
Imports System.Web.UI

Partial Class ZFUploadFile
    Inherits System.Web.UI.UserControl
    Implements Interfaces.IFormControl

    Public Event ControlChanged As Interfaces.IFormControl.ControlChangedEventHandler Implements Interfaces.IFormControl.ControlChanged

    Private _FormControl As Interfaces.IFormModule = Nothing
    ''' <summary>
    ''' Searches up the parent chain for the nearest IFormModule and caches it. If none is found the
    ''' field stays Nothing, so the search runs again on every access.
    ''' </summary>
    Private ReadOnly Property FormControl() As Interfaces.IFormModule
        Get
            If _FormControl Is Nothing Then
                Dim objParent As System.Web.UI.Control = Parent
                While Not objParent Is Nothing AndAlso Not TypeOf objParent Is Interfaces.IFormModule
                    objParent = objParent.Parent
                End While
                _FormControl = objParent

            End If
            Return _FormControl
        End Get
    End Property

    Private _ControlConfig As Toolbox.ControlDefinitions.ZUploadFile.Configuration
    ''' <summary>
    ''' Loaded lazily from the form module using this control's ID, so it depends on FormControl
    ''' being found.
    ''' </summary>
    Private ReadOnly Property ControlConfig() As Toolbox.ControlDefinitions.ZUploadFile.Configuration
        Get
            If _ControlConfig Is Nothing Then
                _ControlConfig = FormControl.GetControlConfig(Me.ID)
            End If

            Return _ControlConfig
        End Get
    End Property

    ''' <summary>
    ''' Returns a new empty list when ViewState has no entry, so changes to that returned list are
    ''' lost unless it is assigned back through the setter.
    ''' </summary>
    Private Property AllowedExtentions() As List(Of String)
        Get
            If ViewState("AllowedExtentions") Is Nothing Then
                Return New List(Of String)
            Else
                Return CType(ViewState("AllowedExtentions"), List(Of String))
            End If
        End Get
        Set(value As List(Of String))
            ViewState.Add("AllowedExtentions", value)
        End Set
    End Property

    ''' <summary>
    ''' Defaults to False until SetupControl stores a value, so btnExcluir_Click does nothing before
    ''' setup has run.
    ''' </summary>
    Private Property CanDelete() As Boolean
        Get
            If ViewState("CanDelete") Is Nothing Then
                Return False
            Else
                Return CBool(ViewState("CanDelete"))
            End If
        End Get
        Set(value As Boolean)
            ViewState.Add("CanDelete", value)
        End Set
    End Property

    ''' <summary>
    ''' Holds a virtual path made of the submission folder plus the stored name, as written by
    ''' asyncUpload_FileUploaded, not a bare file name.
    ''' </summary>
    Public ReadOnly Property FileName() As String
        Get
            Return hidfileName.Text
        End Get
    End Property

    Public ReadOnly Property FileURL() As String
        Get
            ' Builds the form path followed by the submission GUID and a slash. For example, a
            ' form path of /forms/12/ and a GUID g1 give /forms/12/g1/. The physical folder is
            ' created on every read.
            Dim strFileURL As String = String.Format("{0}{1}/", Lorvavex.Forms.Management.FormManagement.GetFormPath(FormControl.FormId, True), FormControl.CurrentGUID)
            DrataVia.Library.Folders.Create(Server.MapPath(strFileURL), Nothing)
            Return strFileURL
        End Get
    End Property

    Public ReadOnly Property TempURL() As String
        Get
            ' One temporary folder per form, shared by all submissions of that form.
            Dim strTempURL As String = String.Format("{0}ZUPLOADFILETEMP/", Lorvavex.Forms.Management.FormManagement.GetFormPath(FormControl.FormId, True))
            DrataVia.Library.Folders.Create(Server.MapPath(strTempURL), Nothing)
            Return strTempURL
        End Get
    End Property

    Private ReadOnly Property IsEnabled As Boolean Implements Interfaces.IFormControl.IsEnabled
        Get
            Return asyncUpload.Enabled
        End Get
    End Property

#Region "SetupControl"
    ''' <summary>
    ''' Resets the field to the upload panel. A later ControlValue assignment or PreRender can
    ''' switch it to the file panel.
    ''' </summary>
    Public Sub SetupControl(ByVal isFormPostback As Boolean) Implements Interfaces.IFormControl.SetupControl
        pnlFile.Visible = False
        pnlUpload.Visible = True

        Toolbox.ServerControls.WebControlExtensions.CheckDefaultVisibility(pnlcontrol, ControlConfig.DefaultVisibility)

        ' An empty DeleteAccessList lets every user delete. Otherwise the user must be in one of
        ' the listed roles.
        If Not String.IsNullOrWhiteSpace(ControlConfig.DeleteAccessList) Then
            CanDelete = DrataVia.AccessManagement.Security.IsInRoles(ControlConfig.DeleteAccessList)
        Else
            CanDelete = True
        End If


        AllowedExtentions = ControlTools.GetAllowedExtentions(ControlConfig.Extensoes)

        ' These name client-side script functions that the page must provide.
        asyncUpload.OnClientFileUploaded = "UploadValidatorAdded"
        asyncUpload.OnClientFileUploadRemoved = "UploadValidatorRemoved"

        If FormControl.IsGridMode Then
            asyncUpload.CssClass = "grid-upload"
        End If
    End Sub
#End Region

    Public Property ControlValue() As Object Implements Interfaces.IFormControl.ControlValue
        Get
            Return hidfileName.Text
        End Get
        Set(value As Object)
            ' CStr turns Nothing into an empty string, so clearing the value and passing Nothing
            ' both show the upload panel.
            If String.IsNullOrWhiteSpace(CStr(value)) Then
                hidfileName.Text = String.Empty
                pnlFile.Visible = False
                pnlUpload.Visible = True
            Else
                hidfileName.Text = value.ToString()
                ' If the file is missing or outside the form folder, LoadFileInfo shows the upload
                ' panel again, but hidfileName keeps the value.
                LoadFileInfo()
            End If
        End Set
    End Property

    Public Property ControlText() As String Implements Interfaces.IFormControl.ControlText
        Get
            Return Nothing
        End Get
        Set(value As String)

        End Set
    End Property

    Public Sub SetControlClass(ByVal cssClass As String) Implements Interfaces.IFormControl.SetControlClass
        Toolbox.ServerControls.WebControlExtensions.SetControlCSS(pnlcontrol, cssClass)
    End Sub

    Public Sub SetControlAttribute(ByVal attributeName As String, ByVal attributeValue As String) Implements Interfaces.IFormControl.SetControlAttribute
        Toolbox.ServerControls.WebControlExtensions.SetControlAtt(pnlcontrol, attributeName, attributeValue)
    End Sub

    Public Sub SetAutoPostback(ByVal isEnabled As Boolean) Implements Interfaces.IFormControl.SetAutoPostback

    End Sub

    Public Sub UpdateDataSourceValues(ByVal dsName As String) Implements Interfaces.IFormControl.UpdateDataSourceValues

    End Sub

    Public Sub ToggleEnabled(ByVal isEnabled As Boolean) Implements Interfaces.IFormControl.ToggleEnabled
        asyncUpload.Enabled = isEnabled
        ' The delete button follows the enabled state only for users who may delete; otherwise it
        ' is left as it is.
        If CanDelete Then
            btnExcluir.Enabled = isEnabled
        End If
    End Sub

    ''' <summary>
    ''' Panels are decided here rather than in event handlers so the display reflects any upload or
    ''' delete handled earlier in the same postback.
    ''' </summary>
    Private Sub ZFUploadFile_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        ' These attributes tie the hidden value to the panel and the uploader for client-side
        ' validation.
        hidfileName.Attributes.Add("vlControlName", pnlcontrol.ClientID)
        Toolbox.ServerControls.WebControlExtensions.SetControlAtt(hidfileName, "vlControlSelector", asyncUpload.UniqueID)

        If Not String.IsNullOrWhiteSpace(FileName) Then
            LoadFileInfo()
        Else
            If pnlUpload.Visible AndAlso IsEnabled Then
                PrepareAsyncUpload()
            End If
        End If

        btnExcluir.Visible = IsEnabled
    End Sub

    ''' <summary>
    ''' Only runs while no file is stored and the uploader is enabled.
    ''' </summary>
    Private Sub PrepareAsyncUpload()
        asyncUpload.Localization.Cancel = Management.MngGlossary.GetText("cancel")
        asyncUpload.Localization.Remove = Management.MngGlossary.GetText("B9")
        asyncUpload.Localization.Select = Management.MngGlossary.GetText("T78")
        asyncUpload.AllowedFileExtensions = AllowedExtentions.ToArray()

        asyncUpload.TemporaryFolder = Server.MapPath(TempURL)
        asyncUpload.TargetFolder = Server.MapPath(FileURL)

        ' The size cap applies unless the RemoveAttachmentSizeLimit setting is true.
        If Not Library.Settings.GetSetting("Lorvavex.RemoveAttachmentSizeLimit", False) Then
            asyncUpload.MaxFileSize = Constantes.RadUploadFileMaxSize
        End If

        btnExcluir.AlternateText = Management.MngGlossary.GetText("B9")
    End Sub

    ''' <summary>
    ''' Saves the file itself instead of relying on TargetFolder. It can replace an earlier file of
    ''' the same name.
    ''' </summary>
    Private Sub asyncUpload_FileUploaded(sender As Object, e As FileUploadedEventArgs) Handles asyncUpload.FileUploaded

        If Not String.IsNullOrWhiteSpace(e.File.FileName) Then
            Dim fileNameToSave As String = Toolbox.Tools.GetFileName(FileName, ControlConfig.FileName)
            Dim filePath As String = Server.MapPath(FileURL & fileNameToSave)
            Dim backupFilePath As String = String.Empty

            ' Any existing file is renamed to .bkp first so it can be restored if saving or
            ' encrypting fails.
            If Library.Files.FileExists(filePath) Then
                backupFilePath = filePath & ".bkp"
                Library.Files.RenameFile(filePath, backupFilePath)
            End If

            Try
                e.File.SaveAs(filePath)

                If ControlConfig.Sensivel Then
                    ' EncryptFile returns the new physical path, and the stored name is taken from
                    ' after its last backslash. LoadFileInfo treats names ending in .encrypted as
                    ' encrypted files.
                    filePath = Library.Encryption.EncryptFile(filePath, True)
                    fileNameToSave = filePath.Substring(filePath.LastIndexOf("\") + 1)
                End If

                If Not String.IsNullOrWhiteSpace(backupFilePath) Then
                    Library.Files.DeleteFile(backupFilePath, Nothing)
                End If
            Catch ex As Exception
                DrataVia.Monitoring.Events.Raise(EventTypes.Error, "ZFUploadFile.asyncUpload_FileUploaded", ex.ToString, Monitoring.EventCodes.Unhandled, Nothing)
                ' On failure the partly written file is removed and the backup is put back.
                ' Returning early leaves hidfileName unchanged.
                If Not String.IsNullOrWhiteSpace(backupFilePath) Then
                    Library.Files.DeleteFile(filePath, Nothing)
                    Library.Files.RenameFile(backupFilePath, filePath)
                End If
                Return
            End Try

            ' Only reached after a successful save, so the field's value always points at the
            ' newly written file.
            hidfileName.Text = FileURL & fileNameToSave
            LoadFileInfo()
        End If
    End Sub

    Private Sub LoadFileInfo()

        Try

            If Not String.IsNullOrWhiteSpace(FileName) Then
                Dim fileNFO As New FileInfo(MapPath(FileName))

                ' Throwing here sends a missing file, or one outside the form folder, to the Catch
                ' block, which logs it and shows the upload panel.
                If Not fileNFO.Exists OrElse Not IsInsideFormFolder(fileNFO.FullName) Then
                    Throw New Exception(String.Format("The file {0} was not found!", FileName))
                End If

                pnlFile.Visible = True
                pnlUpload.Visible = False

                Dim fileNameOnly As String = FileName.Substring(FileName.LastIndexOf("/") + 1)
                Dim fileDownloadPath As String = "#"
                If fileNameOnly.ToLower().EndsWith(".encrypted") Then
                    ' Removes the 10 characters of ".encrypted", so report.pdf.encrypted is shown
                    ' as report.pdf.
                    fileNameOnly = fileNameOnly.Substring(0, fileNameOnly.Length - 10)
                    ' The decrypt link is built for the current user's identity name.
                    fileDownloadPath = DrataVia.Library.Encryption.GetDecryptFileURL(FileName, System.Web.HttpContext.Current.User.Identity.Name)
                Else
                    ' The download link expires 15 minutes after the page is built.
                    fileDownloadPath = DownloadHandler.GetLink(FileName, Now.AddMinutes(15), "")
                End If

                ' Cleared first because LoadFileInfo can run more than once per request, for
                ' example from ControlValue and from PreRender, and links would otherwise be
                ' duplicated.
                phlnk.Controls.Clear()

                phlnk.Controls.Add(New LiteralControl(String.Format("<a href=""{0}"" class=""fileIcon"" target=""_fileDownload""><img src=""/WFResources/FormsWeb/Images/fileuploaded.png"" style=""border-width:0px;width:2em;height:2em;""></a>", fileDownloadPath)))
                phlnk.Controls.Add(New LiteralControl(String.Format("<a href=""{0}"" class=""fileName"" target=""_fileDownload"">{1}</a>", fileDownloadPath, fileNameOnly)))

            Else
                pnlFile.Visible = False
                pnlUpload.Visible = True
            End If


        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.Error, "ZFUploadFile.LoadFileInfo", ex.ToString, Monitoring.EventCodes.Unhandled, Nothing)
            pnlFile.Visible = False
            pnlUpload.Visible = True
        End Try

    End Sub

    Private Sub btnExcluir_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles btnExcluir.Click
        ' Checked on the server as well, since the button alone does not enforce the role rule.
        If Not CanDelete Then
            Return
        End If

        pnlFile.Visible = False
        pnlUpload.Visible = True

        Dim uploadedFilePath As String = Server.MapPath(FileName)

        ' A trailing separator is added so a sibling folder that shares the prefix does not match.
        ' For example, ...\g1\ does not match ...\g10\file.
        Dim submissionPath As String = Path.GetFullPath(Server.MapPath(FileURL)).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        If IsInsideFormFolder(uploadedFilePath) AndAlso Path.GetFullPath(uploadedFilePath).StartsWith(submissionPath, StringComparison.OrdinalIgnoreCase) Then
            Library.Files.DeleteFile(uploadedFilePath, Nothing)
        End If
        ' The value is cleared even when the path check blocks the physical delete.
        hidfileName.Text = String.Empty
    End Sub

    ''' <summary>
    ''' GetFullPath resolves ".." segments before the case-insensitive prefix test. The trailing
    ''' separator means only paths beneath the form folder count, not the folder itself or a name
    ''' that merely starts with it.
    ''' </summary>
    Private Function IsInsideFormFolder(ByVal mappedPath As String) As Boolean
        Dim basePath As String = Path.GetFullPath(Server.MapPath(Lorvavex.Forms.Management.FormManagement.GetFormPath(FormControl.FormId, True)))
        If Not basePath.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            basePath &= Path.DirectorySeparatorChar
        End If
        Return Path.GetFullPath(mappedPath).StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
    End Function

End Class
