' Loads, caches and saves the application's settings, and provides per-request values such as the
' current user, the site URL and the response scheme. ReadSettings loads the settings file, which
' may be binary or XML. It then rebuilds every path from the root, looks up the home page and
' stores the result in application state under "WFSettings". When no usable file exists,
' CreateSettings writes a default file. The AppSettings getter calls ReadSettings again whenever
' no HTTP context exists or the cached copy lacks a default template or a positive home page id.
' The nested Readers class keeps a similar application-wide dictionary of file readers, keyed by
' extension.
#Region "Usings"

Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient
Imports DrataVia.Library.Utility

Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.AccessManagement
Imports DrataVia.DataAccess
Imports DrataVia.Objects
Imports DrataVia.DataMapper
Imports WFDataMapperObjAttributes = DrataVia.DataMapper.DMPAttributes
Imports DrataVia.ValdaRex.ValueObjects
Imports System.Text


#End Region

Public Class Settings


#Region "Public Methods"


    ''' <summary>
    ''' A non-empty "ValdaRex.ResponseScheme" setting always wins. Otherwise the scheme of the
    ''' current request is used. With no request or URL available, as in background code, it falls
    ''' back to "http".
    ''' </summary>
    Public Shared Function GetResponseScheme() As String
        Dim ConfiguredSheme As String = DrataVia.Library.Settings.GetSetting(Of String)("ValdaRex.ResponseScheme", String.Empty)
        If Not String.IsNullOrEmpty(ConfiguredSheme) Then
            Return ConfiguredSheme
        ElseIf System.Web.HttpContext.Current Is Nothing OrElse System.Web.HttpContext.Current.Request Is Nothing OrElse System.Web.HttpContext.Current.Request.Url Is Nothing Then
            Return "http"
        Else
            Return System.Web.HttpContext.Current.Request.Url.Scheme
        End If
    End Function

    ''' <summary>
    ''' Turns an absolute URL into a path relative to the site, and keeps a leading slash whenever
    ''' something was removed.
    ''' </summary>
    Public Shared Function ClearSiteUrl(CompleteURL As String, SiteURL As String) As String
        Dim Finalpath As String = Nothing
        ' When the application runs under a virtual directory, the root prefix is cut off.
        ' Substring starts at Root.Length - 1, so the root's trailing slash is kept: with Root
        ' "/site/" (length 6), "/site/page.aspx" becomes "/page.aspx".
        If AppSettings.Paths.Root <> "/" AndAlso CompleteURL.ToLower.StartsWith(AppSettings.Paths.Root.ToLower) Then
            Finalpath = CompleteURL.Substring(AppSettings.Paths.Root.Length - 1)
        Else
            Dim ResponseScheme As String = DrataVia.Library.Settings.GetSetting("ValdaRex.ResponseScheme", "")
            If Not String.IsNullOrEmpty(ResponseScheme) AndAlso Not SiteURL.ToLower.StartsWith(ResponseScheme.ToLower) Then
                SiteURL = ResponseScheme + SiteURL.Substring(4)
            End If
            Finalpath = CompleteURL.Replace(SiteURL, String.Empty)
        End If


        ' If the URL did not contain the site prefix, nothing was removed and the URL is returned
        ' unchanged. A slash is only prepended after a successful strip.
        If Not CompleteURL = Finalpath AndAlso Not Finalpath.StartsWith("/") Then
            Finalpath = "/" + Finalpath
        End If
        Return Finalpath
    End Function


    ''' <summary>
    ''' Re-reads the settings file and refreshes the cached application copy. The returned object is
    ''' discarded because ReadSettings already caches it.
    ''' </summary>
    Public Shared Sub ReloadSettings()
        ReadSettings()
    End Sub

#End Region

    ''' <summary>
    ''' Returns the names of .aspx files in the templates folder whose markup contains a tag of the
    ''' form "&lt;prefix:repository", matched case-insensitively. "headerfooter.aspx" is always
    ''' excluded.
    ''' </summary>
    Public Shared Function ListPageTemplates() As IEnumerable(Of String)
        Dim Templates As New List(Of String)()
        For Each foundedFile As String In IO.Directory.GetFiles(AppSettings.Paths.TemplatesPhysical, "*.aspx")
            Dim Filename As String = IO.Path.GetFileName(foundedFile)
            If Not Filename.Equals("headerfooter.aspx", StringComparison.OrdinalIgnoreCase) Then
                If System.Text.RegularExpressions.Regex.IsMatch(IO.File.ReadAllText(foundedFile), "(?i)\<[a-z0-9]+:repository", System.Text.RegularExpressions.RegexOptions.CultureInvariant) Then
                    Templates.Add(Filename)
                End If
            End If

        Next
        Return Templates

    End Function

#Region "Private Methods"

    ''' <summary>
    ''' Builds the settings object from the settings file. On success it is cached in application
    ''' state but not rewritten to disk. Errors are logged, and an object with no DefaultTemplate is
    ''' replaced by freshly created defaults.
    ''' </summary>
    Private Shared Function ReadSettings() As ValueObjects.Settings
        Dim CurrentSetting As New ValueObjects.Settings

        Try


            Dim SettingFile As String = GetSettingsFilename(CurrentSetting)

            If Not Files.FileExists(SettingFile) Then
                Events.Raise(EventTypes.Error, "Application Settings", "Application settings not found on : " & SettingFile, EventCodes.SettingsGetFileError, Nothing)
                ' This return happens inside the Try, so the DefaultTemplate check at the end is
                ' skipped for a missing file.
                Return CreateSettings()
            End If

            Dim Content As String = Files.ReadFile(SettingFile, Nothing, Nothing)
            ' Content not starting with "<settings" (any case) is treated as the binary serialized
            ' form. Anything else goes through XML deserialization.
            If Not Content.ToLower.StartsWith("<settings") Then
                CurrentSetting = CType(Library.Objects.GetObjectFromString(GetType(ValueObjects.Settings), SettingsSerializeAs.Binary, Content), ValueObjects.Settings)
            Else
                Try
                    CurrentSetting = CType(Library.Objects.GetObjectFromString(GetType(ValueObjects.Settings), Content), ValueObjects.Settings)
                Catch
                    ' If XML deserialization fails, each field is read by hand. The first child
                    ' element whose name ends with the expected word is used. XName.ToString
                    ' includes any namespace as "{ns}name", so the suffix match ignores
                    ' namespaces. A missing element makes FirstOrDefault return Nothing, and the
                    ' exception reaches the outer Catch.
                    CurrentSetting = New ValueObjects.Settings()
                    Dim SetGroup = XElement.Parse(Content)
                    CurrentSetting.DefaultContainer = CInt(SetGroup.Elements.Where(Function(x) x.Name.ToString.EndsWith("DefaultContainer")).FirstOrDefault.Value)
                    CurrentSetting.DefaultTemplate = SetGroup.Elements.Where(Function(x) x.Name.ToString.EndsWith("DefaultTemplate")).FirstOrDefault.Value
                    CurrentSetting.EmailLogin = CBool(SetGroup.Elements.Where(Function(x) x.Name.ToString.EndsWith("EmailLogin")).FirstOrDefault.Value)
                    CurrentSetting.EnablePageExport = CBool(SetGroup.Elements.Where(Function(x) x.Name.ToString.EndsWith("EnablePageExport")).FirstOrDefault.Value)
                    CurrentSetting.EnableSelfRegistering = CBool(SetGroup.Elements.Where(Function(x) x.Name.ToString.EndsWith("EnableSelfRegistering")).FirstOrDefault.Value)
                    CurrentSetting.LastScheduleExecution = CDate(SetGroup.Elements.Where(Function(x) x.Name.ToString.EndsWith("LastScheduleExecution")).FirstOrDefault.Value)
                    CurrentSetting.LoadControls = SetGroup.Elements.Where(Function(x) x.Name.ToString.EndsWith("LoadControls")).FirstOrDefault.Value
                    CurrentSetting.LoginText = SetGroup.Elements.Where(Function(x) x.Name.ToString.EndsWith("LoginText")).FirstOrDefault.Value
                    CurrentSetting.Logo = SetGroup.Elements.Where(Function(x) x.Name.ToString.EndsWith("Logo")).FirstOrDefault.Value
                    CurrentSetting.SiteTitle = SetGroup.Elements.Where(Function(x) x.Name.ToString.EndsWith("SiteTitle")).FirstOrDefault.Value
                    CurrentSetting.Theme = SetGroup.Elements.Where(Function(x) x.Name.ToString.EndsWith("Theme")).FirstOrDefault.Value
                    CurrentSetting.ThemeCustomBackground = SetGroup.Elements.Where(Function(x) x.Name.ToString.EndsWith("ThemeCustomBackground")).FirstOrDefault.Value
                    CurrentSetting.Languages = SetGroup.Elements.Where(Function(x) x.Name.ToString.EndsWith("languages")).FirstOrDefault.Value
                    Dim Str As String = SetGroup.Elements.Where(Function(x) x.Name.ToString.EndsWith("ViewstateType")).FirstOrDefault.Value
                    ' Any ViewstateType text other than the three listed values leaves the
                    ' property at the default of a new Settings object.
                    If Str = "Default" Then
                        CurrentSetting.ViewstateType = ValueObjects.Settings.ViewStateTypes.Default
                    ElseIf Str = "Compressed" Then
                        CurrentSetting.ViewstateType = ValueObjects.Settings.ViewStateTypes.Compressed
                    ElseIf Str = "Hidden" Then
                        CurrentSetting.ViewstateType = ValueObjects.Settings.ViewStateTypes.Hidden
                    End If
                    Dim PathsGroup = SetGroup.Elements.Where(Function(x) x.Name.ToString.EndsWith("Paths")).FirstOrDefault
                    CurrentSetting.Paths = New ValueObjects.Settings.PathsClass(PathsGroup.Elements.Where(Function(x) x.Name.ToString.EndsWith("BasePath")).FirstOrDefault.Value) With {
                        .[Admin] = PathsGroup.Elements.Where(Function(x) x.Name.ToString.EndsWith("Admin")).FirstOrDefault.Value,
                        .AppData = PathsGroup.Elements.Where(Function(x) x.Name.ToString.EndsWith("AppData")).FirstOrDefault.Value,
                        .Containers = PathsGroup.Elements.Where(Function(x) x.Name.ToString.EndsWith("Containers")).FirstOrDefault.Value,
                        .Modules = PathsGroup.Elements.Where(Function(x) x.Name.ToString.EndsWith("Modules")).FirstOrDefault.Value,
                        .Pages = PathsGroup.Elements.Where(Function(x) x.Name.ToString.EndsWith("Pages")).FirstOrDefault.Value,
                        .SubPortal = PathsGroup.Elements.Where(Function(x) x.Name.ToString.EndsWith("SubPortal")).FirstOrDefault.Value,
                        .Templates = PathsGroup.Elements.Where(Function(x) x.Name.ToString.EndsWith("Templates")).FirstOrDefault.Value,
                        .Users = PathsGroup.Elements.Where(Function(x) x.Name.ToString.EndsWith("Users")).FirstOrDefault.Value}
                End Try
            End If

            ' GetPaths overwrites every sub-path read from the file with one derived from Root and
            ' RootContent, so only the base path from the file has effect.
            GetPaths(CurrentSetting)
            ' In setup mode the home page lookup and caching are skipped. The object is returned
            ' as read, and the next AppSettings access reads the file again.
            If DrataVia.Library.Settings.GetSetting(Of Boolean)("ValdaRex.SetupMode", False) Then Return CurrentSetting
            SetHomePage(CurrentSetting)

            ' Passing False updates application state only, so a normal read never rewrites the
            ' file.
            SaveSettings(CurrentSetting, False)


        Catch ex As Exception
            Events.Raise(EventTypes.Exception, "Management.Settings.ReadSettings", ex.ToString, EventCodes.SettingsGetFileError, ex)
        End Try
        If CurrentSetting.DefaultTemplate = "" Then CurrentSetting = CreateSettings()
        Return CurrentSetting
    End Function

    ''' <summary>
    ''' Creates default settings with "roottemplate.aspx" as the template and writes them to the
    ''' settings file, so later reads find a file.
    ''' </summary>
    Private Shared Function CreateSettings() As ValueObjects.Settings
        Dim CurrentSetting As New ValueObjects.Settings

        GetPaths(CurrentSetting)
        CurrentSetting.DefaultTemplate = "roottemplate.aspx"
        ' The same setup-mode switch as in ReadSettings, read here as a string and parsed. A value
        ' that is not "true" or "false" makes Boolean.Parse throw.
        If Not Boolean.Parse(DrataVia.Library.Settings.GetSetting("ValdaRex.SetupMode", "false")) Then
            SetHomePage(CurrentSetting)
        End If
        SaveSettings(CurrentSetting, True)
        Return CurrentSetting
    End Function

    ''' <summary>
    ''' Removes the cached "PAGEMAP_default.ashx" entry and takes the home page id from the root
    ''' area of portal -1. On any failure, such as a missing database table, it logs a warning and
    ''' stores -1. A home page id below 1 makes the AppSettings getter re-read the settings on every
    ''' access.
    ''' </summary>
    Private Shared Sub SetHomePage(ByRef MySettings As ValueObjects.Settings)
        Try
            DrataVia.Library.CacheManagement.RemoveFromCache("PAGEMAP_default.ashx")
            Dim SubPortal As DrataVia.ValdaRex.ValueObjects.Area = Management.Area.GetInfo(Management.Portal.GetInfo(-1).RootAreaId)
            MySettings.HomePageId = SubPortal.HomePageId
        Catch ex As Exception
            Events.Raise(EventTypes.Warning, "ValdaRex.Settings", ex.ToString, EventCodes.DbSettingTableNotFound, Nothing)
            MySettings.HomePageId = -1
        End Try

    End Sub

    ''' <summary>
    ''' Admin lives under Root. Every other folder lives under RootContent and is created on disk if
    ''' needed. An exception stops the remaining folder creation and is only logged.
    ''' </summary>
    Private Shared Sub GetPaths(ByRef MySettings As ValueObjects.Settings)
        Try
            With MySettings.Paths
                .Admin = .Root + "WFAdmin/"
                .AppData = .RootContent + "AppData/"
                .Containers = .RootContent + "Containers/"
                .Templates = .RootContent + "Templates/"
                .Modules = .RootContent + "Modules/"
                .Pages = .RootContent + "Pages/"
                .SubPortal = .RootContent + "SubPortals/"
                .Users = .RootContent + "Users/"
                Folders.Create(.AppDataPhysical, Nothing)
                Folders.Create(.ContainersPhysical, Nothing)
                Folders.Create(.ModulesPhysical, Nothing)
                Folders.Create(.PagesPhysical, Nothing)
                Folders.Create(.SubPortalPhysical, Nothing)
                Folders.Create(.UsersPhysical, Nothing)
                Folders.Create(.TemplatesPhysical, Nothing)

            End With
        Catch ex As Exception
            Events.Raise(EventTypes.Exception, ex.ToString, "Management.Settings.GetPath", EventCodes.SettingsGetFileError, ex)
        End Try
    End Sub

    ''' <summary>
    ''' SaveSettings to cache and file
    ''' </summary>
    ''' <param name="MySettings">The object to be saved</param>
    ''' <param name="SaveToFile">If true, a file is write, if false only cache are updated.</param>
    Private Shared Sub SaveSettings(MySettings As ValueObjects.Settings, SaveToFile As Boolean)
        Try
            ' Without an HTTP context nothing is cached. The first store uses Add without a lock,
            ' and later stores replace the entry under the application lock.
            If System.Web.HttpContext.Current IsNot Nothing Then
                If System.Web.HttpContext.Current.Application("WFSettings") Is Nothing Then
                    System.Web.HttpContext.Current.Application.Add("WFSettings", MySettings)
                Else
                    System.Web.HttpContext.Current.Application.Lock()
                    System.Web.HttpContext.Current.Application("WFSettings") = MySettings
                    System.Web.HttpContext.Current.Application.UnLock()
                End If
            End If
            If SaveToFile Then Files.WriteFile(GetSettingsFilename(MySettings), Library.Objects.ConvertObjectToString(MySettings), Nothing, Nothing)
        Catch ex As Exception
            Events.Raise(EventTypes.Exception, ex.ToString, "Management.Settings.SaveSettings", EventCodes.SettingsGetFileError, ex)
        End Try
    End Sub

    ''' <summary>
    ''' When no settings object is passed, AppSettings supplies the base path. ReadSettings always
    ''' passes its own object, so this fallback does not loop back into ReadSettings. The file is
    ''' "ValdaRex.Settings" in the physical folder for AppPath combined with BasePath.
    ''' </summary>
    Public Shared Function GetSettingsFilename(Optional ByVal settings As ValueObjects.Settings = Nothing) As String
        settings = If(settings, AppSettings)
        Return IO.Path.Combine(Folders.GetPhysicalPath(IO.Path.Combine(DrataVia.Library.Settings.AppPath, settings.BasePath), False), "ValdaRex.Settings")
    End Function

#End Region


#Region "Properties"

    ''' <summary>
    ''' Outside a request an empty UserInfo is returned. Within a request the user manager's result
    ''' is cached in Items under "WFUser". When the manager returns Nothing, nothing is cached, the
    ''' property returns Nothing and the lookup repeats on the next access.
    ''' </summary>
    Public Shared ReadOnly Property CurrentUser As Interfaces.IUserInfo
        Get
            If System.Web.HttpContext.Current Is Nothing Then
                Return New UserInfo
            Else
                If System.Web.HttpContext.Current.Items("WFUser") Is Nothing Then
                    If AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser IsNot Nothing Then
                        System.Web.HttpContext.Current.Items.Add("WFUser", AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser)
                    End If
                End If
                Return CType(System.Web.HttpContext.Current.Items("WFUser"), Interfaces.IUserInfo)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Per-request settings are created lazily by LoadRequest and kept in Items under "WFRequest".
    ''' Outside a request the getter returns Nothing and the setter does nothing.
    ''' </summary>
    Public Shared Property Request() As DrataVia.ValdaRex.ValueObjects.RequestSettings
        Get
            If System.Web.HttpContext.Current IsNot Nothing Then
                If System.Web.HttpContext.Current.Items("WFRequest") Is Nothing Then
                    LoadRequest()
                End If
                Return CType(System.Web.HttpContext.Current.Items("WFRequest"), DrataVia.ValdaRex.ValueObjects.RequestSettings)
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As DrataVia.ValdaRex.ValueObjects.RequestSettings)
            If System.Web.HttpContext.Current IsNot Nothing Then
                If System.Web.HttpContext.Current.Items("WFRequest") Is Nothing Then
                    System.Web.HttpContext.Current.Items.Add("WFRequest", value)
                Else
                    System.Web.HttpContext.Current.Items("WFRequest") = value
                End If
            End If

        End Set
    End Property

    Private Shared Sub LoadRequest()
        Dim MyRequest As New ValueObjects.RequestSettings
        Dim SpecInfo As New System.Text.StringBuilder

        SpecInfo.Append(GetResponseScheme())
        SpecInfo.Append(Uri.SchemeDelimiter)
        SpecInfo.Append(System.Web.HttpContext.Current.Request.Url.Host)
        If System.Web.HttpContext.Current.Request.Url.Port <> 80 AndAlso System.Web.HttpContext.Current.Request.Url.Port <> 443 Then
            SpecInfo.AppendFormat(":{0}", System.Web.HttpContext.Current.Request.Url.Port)
        End If
        SpecInfo.Append(AppSettings.Paths.Root)
        MyRequest.SiteURL = SpecInfo.ToString
        System.Web.HttpContext.Current.Items.Add("WFRequest", MyRequest)
    End Sub

    ''' <summary>
    ''' The cached copy is used only when it has a DefaultTemplate and a HomePageId of at least 1.
    ''' Otherwise the file is read again on each access, so a failed home page lookup makes every
    ''' access read the file.
    ''' </summary>
    Public Shared Property AppSettings() As DrataVia.ValdaRex.ValueObjects.Settings
        Get
            If System.Web.HttpContext.Current Is Nothing OrElse System.Web.HttpContext.Current.Application Is Nothing OrElse System.Web.HttpContext.Current.Application("WFSettings") Is Nothing Then
                Return ReadSettings()
            Else
                Dim Temp As DrataVia.ValdaRex.ValueObjects.Settings = CType(System.Web.HttpContext.Current.Application("WFSettings"), DrataVia.ValdaRex.ValueObjects.Settings)
                If Temp.DefaultTemplate = "" OrElse Temp.HomePageId < 1 Then
                    Return ReadSettings()
                Else
                    Return CType(System.Web.HttpContext.Current.Application("WFSettings"), DrataVia.ValdaRex.ValueObjects.Settings)
                End If

            End If
        End Get
        Set(value As DrataVia.ValdaRex.ValueObjects.Settings)
            ' The page map cache is cleared before saving, because it depends on the home page
            ' setting. Assigned settings are written both to application state and to the file.
            DrataVia.Library.CacheManagement.RemoveFromCache("PAGEMAP_default.ashx")
            SaveSettings(value, True)

        End Set
    End Property

    ''' <summary>
    ''' Loads the user complement once per request into Items under "WFUserComplement", and only for
    ''' a user with a positive Id. For anonymous users the Items lookup is Nothing, so the property
    ''' returns Nothing.
    ''' </summary>
    Public Shared ReadOnly Property CurrentUserComplement() As DrataVia.ValdaRex.ValueObjects.UserComplement
        Get
            Dim UserComplement As New ValueObjects.UserComplement
            If System.Web.HttpContext.Current.Items("WFUserComplement") Is Nothing Then
                If CurrentUser IsNot Nothing AndAlso CurrentUser.Id > 0 Then
                    UserComplement = Management.UserComplement.GetInfo(CurrentUser.Id)
                    System.Web.HttpContext.Current.Items.Add("WFUserComplement", UserComplement)
                End If
            End If
            Return CType(System.Web.HttpContext.Current.Items("WFUserComplement"), ValueObjects.UserComplement)
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Names of fixed folders under the application root.
    ''' </summary>
    Public Class FolderName
        Public Const ContentRoot As String = "WFContent"
        Public Const Logs As String = "Logs"
    End Class

    ''' <summary>
    ''' Keeps the list of known file readers, keyed by lowercased extension and shared across the
    ''' application.
    ''' </summary>
    Public Class Readers
        ''' <summary>
        ''' On first use it merges Readers.xml and then CustomReaders.xml and caches the result
        ''' under "WFREADERS". An empty or blank file is skipped.
        ''' </summary>
        Public Shared Function GetReaders() As Dictionary(Of String, Reader)

            If System.Web.HttpContext.Current.Application("WFREADERS") Is Nothing Then
                Dim ReadersListPath As String = Settings.AppSettings.Paths.RootPhysical + "WFResources/Common/Readers/Readers.xml"
                Dim ListContent As String = Files.ReadFile(ReadersListPath, Nothing, Nothing)
                Dim ReadersFound As Dictionary(Of String, Reader) = New Dictionary(Of String, Reader)()
                If Not String.IsNullOrWhiteSpace(ListContent) Then AddValuesToReaders(ReadersFound, ListContent)

                Dim ReadersCustomListPath As String = Settings.AppSettings.Paths.RootPhysical + "WFResources/Common/Readers/CustomReaders.xml"
                ListContent = Files.ReadFile(ReadersCustomListPath, Nothing, Nothing)
                ' Keys already present are not replaced, so a built-in entry takes precedence over
                ' a custom one for the same extension.
                If Not String.IsNullOrWhiteSpace(ListContent) Then AddValuesToReaders(ReadersFound, ListContent)

                System.Web.HttpContext.Current.Application.Add("WFREADERS", ReadersFound)
            End If
            Return CType(System.Web.HttpContext.Current.Application("WFREADERS"), Dictionary(Of String, Reader))
        End Function

        ''' <summary>
        ''' Deserializes an XML list of Reader objects. Only the first entry for each lowercased
        ''' extension is kept, whether it comes from an earlier file or from earlier in the same
        ''' list.
        ''' </summary>
        Private Shared Sub AddValuesToReaders(ByRef readesList As Dictionary(Of String, Reader), ByVal serializedList As String)
            Dim ReadersItems As List(Of Reader) = New List(Of Reader)()
            ReadersItems = CType(Library.Objects.GetObjectFromString(ReadersItems.GetType(), SettingsSerializeAs.Xml, serializedList), List(Of Reader))
            For i As Int16 = 0 To ReadersItems.Count - 1
                If Not readesList.ContainsKey(ReadersItems.Item(i).Extention.ToLower()) Then
                    readesList.Add(ReadersItems.Item(i).Extention.ToLower(), ReadersItems.Item(i))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Overwrites Readers.xml only, leaving CustomReaders.xml untouched. The cache entry is
        ''' removed so the next GetReaders call rebuilds the dictionary from both files.
        ''' </summary>
        Public Shared Sub SaveReaders(ByVal ReadersList As List(Of Reader))
            Dim ReadersListPath As String = Settings.AppSettings.Paths.RootPhysical + "WFResources/Common/Readers/Readers.xml"
            Files.WriteFile(ReadersListPath, Library.Objects.ConvertObjectToString(ReadersList, SettingsSerializeAs.Xml), Nothing, Nothing)

            System.Web.HttpContext.Current.Application.Lock()
            System.Web.HttpContext.Current.Application.Remove("WFREADERS")
            System.Web.HttpContext.Current.Application.UnLock()

        End Sub

        Public Shared Function IsExtentionValid(ByVal Filename As String) As Boolean
            ' Reads the cached dictionary, so changes from SaveReaders apply once the cache is
            ' rebuilt. Every entry is scanned because matching is done by suffix rather than by
            ' key lookup.
            Dim ReadersList As Dictionary(Of String, Reader) = Management.Settings.Readers.GetReaders
            For Each key As String In ReadersList.Keys
                ' The filename is lowercased and compared against the lowercased stored extension as a
                ' plain suffix. Only entries with AllowUpload set can make the file valid.
                If ReadersList.Item(key).AllowUpload AndAlso Filename.ToLower.EndsWith(ReadersList.Item(key).Extention.ToLower()) Then Return True
            Next
            ' Reached when no upload-enabled extension matches, including when the reader list is
            ' empty.
            Return False
        End Function

    End Class

End Class
