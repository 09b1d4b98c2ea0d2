' Configures a Telerik RadEditor for portal content: culture, toolbar, upload patterns from
' readers that allow upload, an optional upload size limit, and edit modes. The edit modes depend
' on whether HTML tags are allowed globally or for a role. Setting BasePath confines the image,
' template, Flash, media and document managers to that one folder for viewing, uploading and
' deleting. All their file access goes through the nested RestrictedFileProvider, which refuses
' directories outside the view paths and uploads outside the upload paths.
Imports Telerik.Web.UI.FileExplorer
Imports Telerik.Web.UI.Widgets
Imports System.Web
Imports Telerik.Web.UI

Namespace Content
Public Class RichTextEditor
    Inherits RadEditor
    ''' <summary>
    ''' Backing field for BasePath; Nothing until BasePath is set.
    ''' </summary>
    Private basePathValue As String

    ''' <summary>
    ''' Hides the base Content, so only reads through this type get em tags swapped for i tags;
    ''' reads through a RadEditor reference get the base value.
    ''' </summary>
    Public Overloads Property Content As String
        Get
            ' The setting is parsed on every read and defaults to "false"; a stored value other
            ' than true or false makes Boolean.Parse throw.
            If Boolean.Parse(DrataVia.Library.Settings.GetSetting("ValdaRex.HTMLEditor.ReplaceItalic", "false")) Then
                Return MyBase.Content.Replace("<em>", "<i>").Replace("</em>", "</i>") ' Fix for Font Awesome
            Else
                Return MyBase.Content
            End If
        End Get
        Set(value As String)
            MyBase.Content = value
        End Set
    End Property

    ''' <summary>
    ''' Markup attributes are applied after construction and can override these values, so ToolsFile
    ''' here acts only as a default.
    ''' </summary>
    Public Sub New()
        Language = DrataVia.ValdaRex.Management.Settings.Request.CurrentCulture
        LocalizationPath = "~/WFResources/Content/Editor/Localization"
        If String.IsNullOrEmpty(ToolsFile) Then ToolsFile = "~/WFResources/Content/Editor/WFToolbar.xml"
        Dim allowedFiles As New ArrayList
        Dim readers As Dictionary(Of String, ValueObjects.Reader) = ValdaRex.Management.Settings.Readers.GetReaders
        For Each reader As String In readers.Keys
            If readers(reader).AllowUpload Then
                ' A reader with extension "pdf" adds "*.pdf"; readers without AllowUpload add
                ' nothing.
                allowedFiles.Add(String.Format("*.{0}", readers(reader).Extention))
            End If
        Next
        DocumentManager.SearchPatterns = DirectCast(allowedFiles.ToArray(GetType(String)), String())
        NewLineMode = EditorNewLineModes.Br
        ' 0, the default, or any negative value leaves the managers' own size limits in place.
        Dim NewSize As Integer = CInt(Library.Settings.GetSetting("ValdaRex.HTMLEditor.MaxUploadSize", "0"))
        If NewSize > 0 Then
            ImageManager.MaxUploadFileSize = NewSize
            TemplateManager.MaxUploadFileSize = NewSize
            FlashManager.MaxUploadFileSize = NewSize
            DocumentManager.MaxUploadFileSize = NewSize
        End If
        ' The managers create the provider from this assembly-qualified name, so
        ' RestrictedFileProvider must keep the seven-argument constructor.
        Dim ProviderName As String = GetType(RestrictedFileProvider).AssemblyQualifiedName
        ImageManager.ContentProviderTypeName = ProviderName
        TemplateManager.ContentProviderTypeName = ProviderName
        FlashManager.ContentProviderTypeName = ProviderName
        MediaManager.ContentProviderTypeName = ProviderName
        DocumentManager.ContentProviderTypeName = ProviderName
        ImageManager.EnableImageEditor = False
        ' Xor clears a flag only when it is set: Design|Html|Preview minus Preview leaves Design
        ' and Html.
        EditModes = EditModes.Design Or EditModes.Html Or EditModes.Preview
        EditModes = EditModes Xor EditModes.Preview
        Dim AllowTags As Boolean = False
        ' The role check runs only when HTML tags are not allowed globally and a role id is
        ' configured.
        If Not Boolean.Parse(CStr(Library.Settings.GetSetting(Of Boolean)("ValdaRex.AllowHTMLTags", True))) Then
            If Not String.IsNullOrEmpty(Library.Settings.GetSetting("ValdaRex.HTMLTagsRoleId", "")) Then AllowTags = ValdaRex.PortalCore.Security.User.IsInRoles(Library.Settings.GetSetting("ValdaRex.HTMLTagsRoleId", ""), True, False)
        End If
        ' Either the global setting or role membership keeps the Html mode and scripts; otherwise
        ' Xor drops Html and the editor offers Design only.
        If Library.Settings.GetSetting(Of Boolean)("ValdaRex.AllowHTMLTags", True) Or AllowTags Then
            AllowScripts = True
        Else
            EditModes = EditModes Xor EditModes.Html
            AllowScripts = False
        End If
    End Sub

    ''' <summary>
    ''' Setting it replaces the view, upload and delete paths of all five managers with this single
    ''' path; reading returns the last value set.
    ''' </summary>
    Public Property BasePath() As String
        Get
            Return basePathValue
        End Get
        Set(value As String)
            basePathValue = value
            Dim allowedPaths As String() = {basePathValue}
            ImageManager.ViewPaths = allowedPaths
            ImageManager.UploadPaths = allowedPaths
            ImageManager.DeletePaths = allowedPaths
            TemplateManager.ViewPaths = allowedPaths
            TemplateManager.UploadPaths = allowedPaths
            TemplateManager.DeletePaths = allowedPaths
            FlashManager.ViewPaths = allowedPaths
            FlashManager.UploadPaths = allowedPaths
            FlashManager.DeletePaths = allowedPaths
            MediaManager.ViewPaths = allowedPaths
            MediaManager.UploadPaths = allowedPaths
            MediaManager.DeletePaths = allowedPaths
            DocumentManager.ViewPaths = allowedPaths
            DocumentManager.UploadPaths = allowedPaths
            DocumentManager.DeletePaths = allowedPaths
        End Set
    End Property
    ''' <summary>
    ''' Plugged in through ContentProviderTypeName, it checks every directory resolution and upload
    ''' against the configured paths before deferring to the file system provider.
    ''' </summary>
    Public Class RestrictedFileProvider
        Inherits FileSystemContentProvider

        Public Sub New(context As HttpContext, searchPatterns As String(), viewPaths As String(), _
          uploadPaths As String(), deletePaths As String(), selectedUrl As String, selectedItemTag As String)
            MyBase.New(context, searchPatterns, viewPaths, uploadPaths, deletePaths, selectedUrl, selectedItemTag)
        End Sub

        Public Overrides Function ResolveDirectory(path As String) As DirectoryItem
            ' When this setting is on, all checks below are skipped.
            If Library.Settings.GetSetting(Of Boolean)("Lorvavex.BypassEditorFolderCheck", False) Then Return MyBase.ResolveDirectory(path)
            Dim IsAuth As Boolean = False
            Dim PhysPath As String = HttpContext.Current.Server.MapPath(path)
            For Each viewPath As String In ViewPaths
                ' The trailing separator on both sides stops prefix matches on sibling folders.
                ' With view path "/A" mapped to "C:\site\A\", "/A/img" maps to "C:\site\A\img\"
                ' and passes, while "/AB" maps to "C:\site\AB\" and fails.
                Dim AuthPath As String = HttpContext.Current.Server.MapPath(viewPath).TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
                ' The mapped path must be the mapped form of a view path or a folder inside it.
                If (PhysPath.TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar).StartsWith(AuthPath) Then
                    IsAuth = True
                    Exit For
                End If
            Next
            Dim HomeFolder As String
            ' The virtual path is rebuilt from the physical path by stripping a physical root and
            ' turning backslashes into slashes. AppData and SubPortals folders use their own
            ' configured roots; other folders use the site's physical root.
            If path.ToLower.Contains("/appdata/") AndAlso Not String.IsNullOrEmpty(DrataVia.Library.Settings.GetSetting("ValdaRex.HTMLEditor.AppDataPath", String.Empty)) Then
                HomeFolder = "/WFContent/AppData/" & PhysPath.Replace(DrataVia.Library.Settings.GetSetting("ValdaRex.HTMLEditor.AppDataPath", String.Empty), String.Empty).Replace("\", "/")
            ElseIf path.ToLower.Contains("/subportals/") AndAlso Not String.IsNullOrEmpty(DrataVia.Library.Settings.GetSetting("ValdaRex.HTMLEditor.SubPortalsPath", String.Empty)) Then
                HomeFolder = "/WFContent/SubPortals/" & PhysPath.Replace(DrataVia.Library.Settings.GetSetting("ValdaRex.HTMLEditor.SubPortalsPath", String.Empty), String.Empty).Replace("\", "/")
            Else
                HomeFolder = ValdaRex.Management.Settings.AppSettings.Paths.Root & PhysPath.Replace(ValdaRex.Management.Settings.AppSettings.Paths.RootPhysical, String.Empty).Replace("\", "/")
            End If
            ' The requested path must equal that rebuilt path, ignoring case, so any other
            ' spelling of the same folder is refused even inside a view path.
            If path.ToLower <> HomeFolder.ToLower Then IsAuth = False
            If IsAuth Then Return MyBase.ResolveDirectory(path)
            ' A refusal is logged as a system error event and then thrown, so the editor gets an
            ' exception rather than a directory.
            Monitoring.Events.Raise(Monitoring.EventTypes.System_Error, "HACKER ALERT", "One illegal attempt to access the path " & path & " was intercepted and corrected!", Monitoring.EventCodes.UnkownUnhandled, Nothing)
            Throw New Exception("Access not granted!")
        End Function

        Public Overrides Function StoreFile(file As UploadedFile, path As String, name As String, ParamArray arguments As String()) As String
            For Each UploadPath As String In UploadPaths
                ' The target path must map inside every upload path and must not contain "..".
                ' Otherwise Nothing is returned and the file is not stored.
                If path.Contains("..") Then Return Nothing
                ' Trailing separators are added as in ResolveDirectory, so a sibling folder that
                ' shares a name prefix does not count as inside.
                Dim TargetPhys As String = HttpContext.Current.Server.MapPath(path).TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
                Dim UploadPhys As String = HttpContext.Current.Server.MapPath(UploadPath).TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
                If Not TargetPhys.StartsWith(UploadPhys) Then Return Nothing
            Next
            ' Reached only when every upload path check has passed.
            Return MyBase.StoreFile(file, path, name, arguments)
        End Function

    End Class

End Class
End Namespace
