' Serves the site's bundled theme assets over Web API. Each of the four endpoints passes a
' generated ContentInfo and a MIME type to Process, and each Get method hands a key and a Generate
' method to GetContent. The generators join files from the WFResources theme folders, the editable
' WFCustom.css, a logo rule, and the styles or scripts of every ThemeResourceProviderBase that
' MEFHelper lists. When the configured theme is custom.min.css, that file is compiled from
' public.less with dotless, and it is rebuilt on request when the settings file or any .less file
' is newer than it. Before WFCustom.css is read, CreateDefaultCustomIfNotExists copies an embedded
' default into place.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.IO
Imports System.Linq
Imports DrataVia.ValdaRex.ValueObjects
Imports System.Text
Imports DrataVia.Api
Imports dotless.Core
Imports DrataVia.Library
Imports System.Web.Hosting
Imports System.Web.Http
Imports DrataVia.Providers

Public Class ThemeController
    Inherits ThemeControllerBase

    ''' <summary>
    ''' Every endpoint uses the same authentication filter and answers GET, POST, PUT and DELETE
    ''' alike; the verb makes no difference to the response.
    ''' </summary>
    <ApiAuthenticationFilter()>
    <HttpGet>
    <HttpPost>
    <HttpPut>
    <HttpDelete>
    Public Function Html5() As Net.Http.HttpResponseMessage
        Return Process(GetHtml5(), "application/javascript")
    End Function

    <ApiAuthenticationFilter()>
    <HttpGet>
    <HttpPost>
    <HttpPut>
    <HttpDelete>
    Public Function Admin() As Net.Http.HttpResponseMessage
        Return Process(GetAdmin(), "text/css")
    End Function

    <ApiAuthenticationFilter()>
    <HttpGet>
    <HttpPost>
    <HttpPut>
    <HttpDelete>
    Public Function Styles() As Net.Http.HttpResponseMessage
        Return Process(GetTheme(), "text/css")
    End Function

    <ApiAuthenticationFilter()>
    <HttpGet>
    <HttpPost>
    <HttpPut>
    <HttpDelete>
    Public Function Scripts() As Net.Http.HttpResponseMessage
        Return Process(GetScripts(), "application/javascript")
    End Function
    ''' <summary>
    ''' Lets each theme resource provider append its own styles, and isAdmin tells the provider
    ''' whether the admin or the public stylesheet is being built. A Nothing result is replaced by a
    ''' new ContentInfo. An exception from one provider is caught and ignored, so the remaining
    ''' providers still contribute.
    ''' </summary>
    Private Function AddResourceProvidedStyles(result As ContentInfo, isAdmin As Boolean) As ContentInfo
        result = If(result, New ContentInfo)
        Dim configs = MEFHelper.List(Of ThemeResourceProviderBase)(True)
        If configs IsNot Nothing AndAlso configs.Any
            For Each theme In configs
                Try
                    result.Add(theme.GetStyles(isAdmin))
                Catch ex As Exception

                End Try
            Next
        End If
        Return result
    End Function
    ''' <summary>
    ''' Same pattern as AddResourceProvidedStyles, but collects each provider's GetScripts output
    ''' instead of its styles.
    ''' </summary>
    Private Function AddResourceProvidedScripts(result As ContentInfo, isAdmin As Boolean) As ContentInfo
        result = If(result, New ContentInfo)
        Dim configs = MEFHelper.List(Of ThemeResourceProviderBase)(True)
        If configs IsNot Nothing AndAlso configs.Any
            For Each theme In configs
                Try
                    result.Add(theme.GetScripts(isAdmin))
                Catch ex As Exception

                End Try
            Next
        End If
        Return result
    End Function
    Private Function GetAdmin() As ContentInfo
        Return GetContent("theme/admin", AddressOf GenerateAdmin)
    End Function
    Private Function GetTheme() As ContentInfo
        Return GetContent("theme/styles", AddressOf GenerateTheme)
    End Function
    Private Function GetHtml5() As ContentInfo
        Return GetContent("theme/html5", AddressOf GenerateHtml5)
    End Function
    Private Function GetScripts() As ContentInfo
        Return GetContent("theme/scripts", AddressOf GenerateScripts)
    End Function
    ''' <summary>
    ''' Builds the admin stylesheet in cascade order: admin.min.css, admin-*.css, wf-*.css, provider
    ''' styles, and WFCustom.css last. Because custom rules come last, they win over earlier rules
    ''' of equal specificity.
    ''' </summary>
    Private Function GenerateAdmin() As ContentInfo
        Dim fileName = HostingEnvironment.MapPath("~/WFResources/Themes/styles/admin/admin.min.css")
        Dim source As ContentInfo
        source = AddFiles(ReadFile(fileName), "~/WFResources/Themes/styles/admin", "admin-*.css")
        source = AddFiles(source, "~/WFResources/Themes/styles", "wf-*.css")
        AddResourceProvidedStyles(source, True)
        ' Must run before WFCustom.css is read, so the first request on a fresh site already finds
        ' the default file.
        CreateDefaultCustomIfNotExists()
        source.Add(ReadFile("~/WFResources/WFCustom/styles/WFCustom.css"))
        Return source
    End Function

    ''' <summary>
    ''' Writes the embedded WFCustom.css resource to the site only when no file exists there yet, so
    ''' an edited copy is never overwritten. The folder is created if needed. If the resource is
    ''' missing nothing is written, and any exception is caught so the request goes on without the
    ''' file.
    ''' </summary>
    Private Sub CreateDefaultCustomIfNotExists()
        Dim fileName = HostingEnvironment.MapPath("~/WFResources/WFCustom/styles/WFCustom.css")
        If (Not File.Exists(fileName)) Then
            Try
                Using stream = GetType(ThemeSettings).Assembly.GetManifestResourceStream("DrataVia.ValdaRex.UI.WFCustom.css")
                    If stream IsNot Nothing Then
                        Using reader = New StreamReader(stream)
                            Dim text = reader.ReadToEnd()

                            Dim dir As String = Path.GetDirectoryName(fileName)
                            If Not Directory.Exists(dir) Then
                                Directory.CreateDirectory(dir)
                            End If

                            File.WriteAllText(fileName, text, Encoding.UTF8)
                        End Using
                    End If
                End Using
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Builds the public stylesheet from the theme, the logo rule and WFCustom.css, and collects
    ''' the files they came from. LastModified is the newest of those times and the settings file's
    ''' time. For example, settings at T, theme at T-1h and custom at T+1h give T+1h.
    ''' </summary>
    Private Function GenerateTheme() As ContentInfo
        Dim currentSettings As ValueObjects.Settings = Management.Settings.AppSettings
        Dim settingsFilename = Management.Settings.GetSettingsFilename(Nothing)
        Dim lastModified As DateTimeOffset = New FileInfo(settingsFilename).LastWriteTime
        Dim result As ContentInfo
        Dim filenames As New List(Of String)
        ' The settings file is listed first, and its write time is the starting LastModified,
        ' because the theme and logo names are read from it.
        filenames.Add(settingsFilename)
        Dim content As String = String.Empty
        Dim theme As ContentInfo = GetThemeStyle(currentSettings.Theme)

        ' A theme with blank content adds neither its files nor its time.
        If Not theme Is Nothing Then
            If Not String.IsNullOrWhiteSpace(theme?.Content) Then
                If theme.LastModified > lastModified Then
                    lastModified = theme.LastModified
                End If
                filenames.AddRange(theme.Filenames)
                content = theme.Content
            End If
        End If

        ' The logo rule is appended after the theme content, so it follows the theme rules.
        Dim logo As ContentInfo = GetLogoStyle(currentSettings.Logo)

        If Not logo Is Nothing Then
            If Not String.IsNullOrWhiteSpace(logo?.Content) Then
                If logo.LastModified > lastModified Then
                    lastModified = logo.LastModified
                End If
                filenames.AddRange(logo.Filenames)
                content += logo.Content
            End If
        End If

        CreateDefaultCustomIfNotExists()

        Dim custom = ReadFile(HostingEnvironment.MapPath("~/WFResources/WFCustom/styles/WFCustom.css"))

        ' Skipped when ReadFile returns Nothing, and a Nothing Content is treated as empty.
        If Not custom Is Nothing Then
            If custom.LastModified > lastModified Then
                lastModified = custom.LastModified
            End If
            filenames.AddRange(custom.Filenames)
            content &= If(custom.Content, String.Empty)
        End If

        result = New ContentInfo With {
            .Filenames = filenames.ToArray(),
            .LastModified = lastModified,
            .Content = content
        }

        ' Provider styles are added after WFCustom.css, with isAdmin False.
        Return AddResourceProvidedStyles(result, False)
    End Function
    Private Function GenerateHtml5() As ContentInfo
        Return ReadFile(HostingEnvironment.MapPath("~/WFResources/Themes/js/html5.min.js"))
    End Function

    ''' <summary>
    ''' jquery.js is read first and the wf-*.js matches are added to it; provider scripts come last.
    ''' </summary>
    Private Function GenerateScripts() As ContentInfo
        Dim source As ContentInfo
        source = ReadFile(HostingEnvironment.MapPath("~/WFResources/Themes/js/jquery.js"))
        source = AddFiles(source, "~/WFResources/Themes/js", "wf-*.js")
        Return AddResourceProvidedScripts(source, False)
    End Function
    ''' <summary>
    ''' Compiles public.less into custom.min.css using the custom background color. Settings are
    ''' reloaded first so a newly saved color is used, and a blank color falls back to a fixed
    ''' default.
    ''' </summary>
    Friend Shared Sub UpdateCustomTheme()
        Dim lessSourceFile = HostingEnvironment.MapPath("~/WFResources/Themes/styles/public.less")
        If File.Exists(lessSourceFile) Then
            Try
                Management.Settings.ReloadSettings()
                Dim color As String = Management.Settings.AppSettings?.ThemeCustomBackground
                If String.IsNullOrWhiteSpace(color) Then
                    color = "#12364A"
                End If
                ' The variable is appended after the source. Less resolves a variable by its last
                ' definition in scope, so this value overrides any @theme-color that public.less
                ' sets.
                Dim content = String.Format("{0} @theme-color:{1};", File.ReadAllText(lessSourceFile), color)
                ' Setting LessSource makes imports resolve through LessFileReader, that is,
                ' against the styles folder. The output is minified.
                Dim config As New dotless.Core.configuration.DotlessConfiguration With {.MinifyOutput = True, .StrictMath = True, .LessSource = GetType(LessFileReader)}
                content = Less.Parse(content, config)
                Files.WriteFile(HostingEnvironment.MapPath("~/WFResources/Themes/styles/custom.min.css"), content, Nothing, System.Text.Encoding.UTF8)
            Catch ex As Exception

            End Try
        End If
    End Sub
    ''' <summary>
    ''' File reader for dotless: it combines every name it is given with the styles folder, whose
    ''' path is computed once per process. Path.Combine returns an absolute name unchanged.
    ''' </summary>
    Private Class LessFileReader
        Implements Input.IFileReader
        Private Shared root As String = HostingEnvironment.MapPath("~/WFResources/Themes/styles/")
        Public ReadOnly Property UseCacheDependencies As Boolean Implements Input.IFileReader.UseCacheDependencies
            Get
                Return True
            End Get
        End Property

        Private Shared Function GetFilename(filename As String) As String
            Return Path.Combine(root, filename)
        End Function

        Public Function GetBinaryFileContents(fileName As String) As Byte() Implements Input.IFileReader.GetBinaryFileContents
            Return File.ReadAllBytes(GetFilename(fileName))
        End Function

        Public Function GetFileContents(fileName As String) As String Implements Input.IFileReader.GetFileContents
            Return File.ReadAllText(GetFilename(fileName))
        End Function

        Public Function DoesFileExist(fileName As String) As Boolean Implements Input.IFileReader.DoesFileExist
            Return File.Exists(GetFilename(fileName))
        End Function
    End Class

    ''' <summary>
    ''' Returns True when custom.min.css is missing, or when the settings file or any .less file
    ''' under the styles folder, subfolders included, was written later than it. For example, custom
    ''' at T and a .less file at T+1s give True, and the loop stops at the first newer file. An
    ''' exception leaves the value reached so far, which is False if it came before the first
    ''' comparison.
    ''' </summary>
    Private Shared Function IsCustomThemeOutdated() As Boolean
        Dim result As Boolean = False
        Try
            Dim lessFiles = Directory.GetFiles(HostingEnvironment.MapPath("~/WFResources/Themes/styles"), "*.less", SearchOption.AllDirectories)
            Dim customTheme = HostingEnvironment.MapPath("~/WFResources/Themes/styles/custom.min.css")
            Dim settingsFilename = Management.Settings.GetSettingsFilename(Nothing)

            If File.Exists(customTheme)
                Dim customThemeLastWriteTime As Date = New FileInfo(customTheme).LastWriteTimeUtc
                result = Date.Compare(New FileInfo(settingsFilename).LastWriteTimeUtc, customThemeLastWriteTime) > 0
                If Not result then
                    If lessFiles IsNot Nothing AndAlso lessFiles.Any()
                        For Each lessFile In lessFiles
                            result = Date.Compare(New FileInfo(lessFile).LastWriteTimeUtc, customThemeLastWriteTime) > 0
                            If result Then
                                Exit For
                            End If
                        Next
                    End If
                End If
            Else
                result = True
            End If
        Catch
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Resolves the configured theme file in the styles folder; a Nothing name means
    ''' public.min.css.
    ''' </summary>
    Private Function GetThemeStyle(name As String) As ContentInfo
        Dim themePath As String = Path.Combine(HostingEnvironment.MapPath("~/WFResources/Themes/styles"), If(name, "public.min.css"))
        Dim result As ContentInfo = ReadFile(themePath)
        ' Only custom.min.css is generated. It is rebuilt and re-read when outdated, and every
        ' .less file is added to its Filenames because the output depends on them.
        If "custom.min.css".Equals(name, StringComparison.InvariantCultureIgnoreCase) Then
            If IsCustomThemeOutdated() Then
                UpdateCustomTheme()
                result = ReadFile(themePath)
            End If
            If result IsNot Nothing Then
                Dim filenames As New List(Of String)(result.Filenames)
                Dim lessFiles = Directory.GetFiles(HostingEnvironment.MapPath("~/WFResources/Themes/styles"), "*.less", SearchOption.AllDirectories)
                result.Filenames = filenames
                If lessFiles IsNot Nothing AndAlso lessFiles.Any()
                    For Each lessFile In lessFiles
                        filenames.Add(lessFile)
                    Next
                End If
            End If
        End If
        ' If the named theme could not be read, public.min.css is used instead. The wf-*.css files
        ' are added in both cases.
        themePath = Path.Combine(HostingEnvironment.MapPath("~/WFResources/Themes/styles"), "public.min.css")
        Return AddFiles(If(result, ReadFile(themePath)), "~/WFResources/Themes/styles", "wf-*.css")
    End Function

    ''' <summary>
    ''' Produces the header logo rule from a file in the AppData Theme folder. It returns Nothing
    ''' when the name is blank or the file is missing, and GenerateTheme then skips the logo.
    ''' </summary>
    Private Function GetLogoStyle(logo As String) As ContentInfo
        If (Not String.IsNullOrWhiteSpace(logo))
            Dim logoPath = Path.Combine(Management.Settings.AppSettings.Paths.AppDataPhysical(), "Theme", logo)
            If File.Exists(logoPath)
                Dim fileInfo As New FileInfo(logoPath)
                Dim extension As String = Path.GetExtension(logoPath)
                Dim type As String = String.Empty
                ' The data URI's MIME subtype comes from the extension; any other extension leaves
                ' it empty.
                If extension.Equals(".png", StringComparison.InvariantCultureIgnoreCase) Then
                    type = "png"
                ElseIf extension.Equals(".jpg", StringComparison.InvariantCultureIgnoreCase) OrElse extension.Equals(".jpeg", StringComparison.InvariantCultureIgnoreCase) Then
                    type = "jpeg"
                ElseIf extension.Equals(".gif", StringComparison.InvariantCultureIgnoreCase) Then
                    type = "gif"
                End If
                Dim bytes = File.ReadAllBytes(logoPath)
                Dim bgLogo As String = String.Empty
                ' Files under 32000 bytes are also inlined as base64 in a second background-image
                ' declaration, which overrides the URL one because it comes later. For example, a
                ' 20000-byte PNG is inlined, while a 40000-byte one is only referenced by URL.
                If (fileInfo.Length < 32000)
                    bgLogo = String.Format("background-image: Url(data:image/{0};base64,{1});", type, Convert.ToBase64String(bytes))
                End If
                ' The image is decoded only for its pixel size, which becomes the rule's width and
                ' height; a 200x60 logo gives width:200px;height:60px. Using disposes the bitmap
                ' even though Return sits inside it.
                Using bitmap As New Bitmap(logoPath)
                    Return New ContentInfo() With {.LastModified = fileInfo.LastWriteTime, .Filenames = {logoPath}, .Content = String.Format("header .logo h1{{background-image:Url({0}Theme/{1});{2}width:{3}px;height:{4}px;}}",
                                               Management.Settings.AppSettings.Paths.AppData(),
                                               logo,
                                               bgLogo,
                                               bitmap.Width,
                                               bitmap.Height)}
                End Using
            End If
        End If
        Return Nothing
    End Function

End Class
