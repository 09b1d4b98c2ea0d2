' Serves the mobile web app's assets through anonymous GET/HEAD endpoints: a stylesheet, a script
' bundle, a web app manifest, a service worker and a PNG icon. Each endpoint passes a cache key
' and a generator delegate to the base controller's GetContent, then hands the resulting
' ContentInfo to Process along with the response media type. Styles are keyed by the platform
' detected from the user agent, and scripts are keyed by the UI culture. Less theme files are
' compiled with colour variables and a logo rule taken from the mobile configuration, and the
' manifest reuses the same theme colour.
Imports System.Net.Http
Imports System.Web.Http
Imports DrataVia.Api
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.ValdaRex.ValueObjects
Imports ConfigService = DrataVia.WFWorkflow.Services.MobileConfig
Imports SettingsManager = DrataVia.ValdaRex.Management.Settings

Public Class PWAController
    Inherits ThemeControllerBase

    <ApiAuthenticationFilter(ApiAuthenticationType.None)>
    <HttpGet>
    <HttpHead>
    Public Function Styles() As HttpResponseMessage
        ' The key varies with the platform, so an iPhone gets "mobile/styles/ios" while an
        ' unrecognised agent gets the empty key, "mobile/styles/".
        Dim info As ContentInfo = Me.GetContent($"mobile/styles/{GetPlatformKey()}", AddressOf GenerateStyles)
        Return MyBase.Process(info, "text/css")
    End Function

    <ApiAuthenticationFilter(ApiAuthenticationType.None)>
    <HttpGet>
    <HttpHead>
    Public Function Scripts() As HttpResponseMessage
        ' For a pt-BR UI culture the key is "mobile/scripts/pt-br", so each language has its own
        ' bundle with its own translations.
        Dim info As ContentInfo = Me.GetContent($"mobile/scripts/{GetLanguageKey()}", AddressOf GenerateScripts)
        Return MyBase.Process(info, "application/javascript")
    End Function

    <ApiAuthenticationFilter(ApiAuthenticationType.None)>
    <HttpGet>
    <HttpHead>
    Public Function Manifest() As HttpResponseMessage
        Dim info As ContentInfo = Me.GetContent("mobile/manifest", AddressOf GenerateManifest)
        Return MyBase.Process(info, "application/json")
    End Function

    <ApiAuthenticationFilter(ApiAuthenticationType.None)>
    <HttpGet>
    <HttpHead>
    Public Function ServiceWorker() As HttpResponseMessage
        Dim info As ContentInfo = Me.GetContent("mobile/sw", AddressOf GenerateServiceWorker)
        Return MyBase.Process(info, "application/javascript")
    End Function

    <ApiAuthenticationFilter(ApiAuthenticationType.None)>
    <HttpGet>
    <HttpHead>
    Public Function Icon(size As Integer) As HttpResponseMessage
        Dim path = System.Web.Hosting.HostingEnvironment.MapPath("~/wfresources/mobile/styles/images/lorvavex.png")
        ' The file is opened read-only with FileShare.Read so concurrent icon requests can open it
        ' at the same time, and the stream is handed to StreamContent to be written as the body.
        Dim file = New System.IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)

        Dim response = New HttpResponseMessage(Net.HttpStatusCode.OK)
        response.Content = New StreamContent(file)
        response.Content.Headers.ContentType = New Headers.MediaTypeHeaderValue("image/png")

        Return response
    End Function

    ''' <summary>
    ''' Returns "windows-phone", "android", "ios" or an empty string. The tests run in order, so an
    ''' agent containing both "Windows Phone" and "Android" yields "windows-phone". The (?is) prefix
    ''' makes each match case-insensitive, and any exception leaves the empty result.
    ''' </summary>
    Private Function GetPlatformKey() As String
        Dim result As String = String.Empty
        Try
            Dim agent As String = Me.Request.Headers.UserAgent.ToString

            If (Not String.IsNullOrWhiteSpace(agent)) Then
                Dim platform As String = String.Empty

                If (Text.RegularExpressions.Regex.IsMatch(agent, "(?is)windows phone")) Then
                    platform = "windows-phone"

                ElseIf (Text.RegularExpressions.Regex.IsMatch(agent, "(?is)android")) Then
                    platform = "android"

                ElseIf (Text.RegularExpressions.Regex.IsMatch(agent, "(?is)ipad|iphone|ipod")) Then
                    platform = "ios"

                End If

                If (Not String.IsNullOrWhiteSpace(platform)) Then
                    result = $"{platform}".ToLowerInvariant()
                End If

            End If
        Catch ex As Exception
        End Try

        Return result
    End Function

    Private Function GetLanguageKey() As String
        ' Both accesses are null-conditional and "pt-br" replaces only Nothing. The invariant
        ' culture's Name is an empty string, so it gives the key "mobile/scripts/".
        Dim culture As String = Threading.Thread.CurrentThread?.CurrentUICulture?.Name
        Return If(culture, "pt-br").ToLowerInvariant()
    End Function

    Private Function GenerateServiceWorker() As ContentInfo
        Return MyBase.ReadFile("~/WFResources/Mobile/js/sw.min.js")
    End Function

    Private Function GenerateStyles() As ContentInfo
        ' Parts are added in this order: main.min.css, the pwa-*.css files, the compiled theme,
        ' the platform styles, and finally WFCustom.css.
        Dim result As ContentInfo = MyBase.AddFiles(MyBase.ReadFile("~/WFResources/Mobile/styles/main.min.css"), "~/WFResources/Mobile/styles/", "pwa-*.css")
        AddMobileTheme(result)
        AddPlatformStyle(result)
        Dim custom = MyBase.ReadFile("~/WFResources/WFCustom/styles/WFCustom.css")
        result.Add(custom)
        Return result
    End Function

    ''' <summary>
    ''' Does nothing for unrecognised platforms. For "android", the platform-android*.less files are
    ''' compiled first, and only then are the platform-android*.css files added, so plain CSS never
    ''' goes through the Less parser.
    ''' </summary>
    Private Sub AddPlatformStyle(ByVal info As ContentInfo)
        Dim platform As String = GetPlatformKey()
        If (Not String.IsNullOrWhiteSpace(platform)) Then
            Dim styles As ContentInfo = MyBase.AddFiles(Nothing, "~/WFResources/Mobile/styles/", $"platform-{platform}*.less")
            ProcessLessStylesheet(styles)
            ' The return value is not reassigned, so this relies on AddFiles adding to the styles
            ' instance passed in.
            MyBase.AddFiles(styles, "~/WFResources/Mobile/styles/", $"platform-{platform}*.css")
            info.Add(styles)
        End If

    End Sub

    ''' <summary>
    ''' When no theme*.less file yields content, no theme part is added.
    ''' </summary>
    Private Sub AddMobileTheme(ByVal info As ContentInfo)
        Dim theme As ContentInfo = MyBase.AddFiles(Nothing, "~/WFResources/Mobile/styles/", "theme*.less")
        If (Not String.IsNullOrWhiteSpace(theme?.Content)) Then
            ProcessLessStylesheet(theme)
            info.Add(theme)
        End If
    End Sub

    Private Shared Sub ProcessLessStylesheet(ByVal info As ContentInfo)
        If (Not String.IsNullOrWhiteSpace(info?.Content)) Then
            Dim cfg As Objects.MobileConfig = ConfigService.GetConfig
            Dim variables = $"{info.Content}
                @theme-color:  {ReadColor(cfg, "theme", "#12364A")};
                @theme-contrast: {ReadColor(cfg, "contrast", "#fff")};
                @background-color: {ReadColor(cfg, "background", "#f3f3f3")};
                @text-color: {ReadColor(cfg, "text", "#444")};
                {ReadLogoAsCss(cfg)}"

            info.Content = dotless.Core.Less.Parse(variables)
        End If
    End Sub

    ''' <summary>
    ''' Finds the first Image part named "logo" (case-insensitively) and treats its value as an
    ''' app-relative path. That path is used both for MapPath and as the CSS url. The bitmap is
    ''' opened only to read its pixel size, which becomes the element's width and height, with
    ''' max-width keeping it within the container. The result is empty when there is no such part or
    ''' the mapped file does not exist.
    ''' </summary>
    Private Shared Function ReadLogoAsCss(ByVal cfg As Objects.MobileConfig) As String
        Dim result = String.Empty
        If (cfg?.Theme?.Any() = True) Then
            Dim logo As String = cfg.Theme.
                Where(Function(t) t.Type = Objects.MobileConfig.MobileThemePartType.Image AndAlso "logo".Equals(t.Name, StringComparison.InvariantCultureIgnoreCase))?.
                    FirstOrDefault?.Value

            If (Not String.IsNullOrWhiteSpace(logo)) Then
                'Check if file exists
                Dim file = System.Web.Hosting.HostingEnvironment.MapPath(logo)

                If (System.IO.File.Exists(file)) Then
                    'Read file dimensions
                    Using img As New Drawing.Bitmap(file)
                        'Limit size to container width
                        result = $"body.pwa.login a.logo h1, body.pwa .app-logo{{background:url('{logo}')center center no-repeat; overflow:hidden; text-indent: 100%; text-wrap: none; white-space: nowrap; max-width:calc(100% - 2.5em); width:{img.Width}px; height:{img.Height}px;}}"
                    End Using
                End If
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Takes the first Color part whose name matches the key case-insensitively. The fallback
    ''' covers a missing theme list, no matching part, and a matching part whose value is Nothing.
    ''' For example, no "contrast" part gives "#fff".
    ''' </summary>
    Private Shared Function ReadColor(ByVal cfg As Objects.MobileConfig, ByVal key As String, ByVal fallback As String) As String
        Dim result As String = fallback
        If (cfg?.Theme?.Any() = True) Then
            Dim part As Objects.MobileConfig.MobileThemePartDefinition = cfg.Theme.
                Where(Function(t) t.Type = Objects.MobileConfig.MobileThemePartType.Color AndAlso key.Equals(t.Name, StringComparison.InvariantCultureIgnoreCase)).
                    FirstOrDefault

            result = If(part?.Value, fallback)
        End If
        Return result
    End Function

    Private Function GenerateScripts() As ContentInfo
        ' jQuery is read first, so it comes before main.min.js and every pwa-*.js file.
        Dim result As ContentInfo = MyBase.ReadFile("~/WFResources/Themes/js/jquery.js")
        result.Add(MyBase.ReadFile("~/WFResources/Mobile/js/main.min.js"))
        ' Translations sit after main.min.js and before the pwa-*.js files, so those files run
        ' after LorvavexLight.translations is set.
        result = AddTranslatedMessages(result)
        Return MyBase.AddFiles(result, "~/WFResources/Mobile/js/", "pwa-*.js")
    End Function

    ''' <summary>
    ''' Builds a JavaScript object literal from the public static String properties of
    ''' LorvavexMobileTranslations whose names start with "js" (case-insensitively), dropping those
    ''' two characters to form each key. For example, a property jsSave with the value "Save"
    ''' becomes Save: "Save". The keys are unquoted but are valid identifiers because they come from
    ''' property names. Any exception is swallowed, and the input is returned without translations.
    ''' </summary>
    Private Function AddTranslatedMessages(ByVal result As ContentInfo) As ContentInfo
        result = If(result, New ContentInfo())
        Try
            Dim translations As New ContentInfo()
            Dim source = GetType(LorvavexMobileTranslations)
            Dim properties = source.GetProperties(Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.GetProperty)

            Dim json As New System.Text.StringBuilder()
            If (Not properties Is Nothing AndAlso properties.Length > 0) Then
                For Each p In properties
                    If (p.PropertyType = GetType(String) AndAlso p.Name.StartsWith("js", StringComparison.InvariantCultureIgnoreCase)) Then
                        If (json.Length > 0) Then json.AppendFormat(",{0}", vbCrLf)
                        ' GetValue(Nothing) reads the static value, and JavaScriptStringEncode
                        ' with True wraps it in double quotes and escapes it.
                        json.AppendFormat("{0}: {1}", p.Name.Substring(2, p.Name.Length - 2), System.Web.HttpUtility.JavaScriptStringEncode(p.GetValue(Nothing), True))
                    End If
                Next

                If (json.Length > 0) Then
                    ' The translations part takes the assembly file's creation time as its
                    ' modification time, because its text comes from that assembly.
                    translations.LastModified = System.IO.File.GetCreationTime(source.Assembly.Location)
                    ' The wrapper keeps an existing global LorvavexLight and adds translations to it.
                    translations.Content = "var LorvavexLight; (function (LorvavexLight) {try{ LorvavexLight.translations = {" & json.ToString & "}}catch(erro){console.log(erro);}" & "})(LorvavexLight || (LorvavexLight = {}));"
                    result.Add(translations)
                End If
            End If
        Catch ex As Exception
        End Try
        Return result
    End Function

    Private Function GenerateManifest() As ContentInfo
        ' The manifest's modification time and file list come from the settings file, which is the
        ' source of the site title.
        Dim appSettings As Settings = SettingsManager.AppSettings
        Dim changelogFilename As String = SettingsManager.GetSettingsFilename(Nothing)
        Dim lastModified As DateTimeOffset = New IO.FileInfo(changelogFilename).LastWriteTime
        Dim filenames As New List(Of String)(New String() {changelogFilename})

        Dim siteTitle As String = appSettings.SiteTitle
        ' A blank SiteTitle falls back to "Lorvavex" for both name and short_name.
        If (String.IsNullOrWhiteSpace(siteTitle)) Then siteTitle = "Lorvavex"
        Dim themeColor As String = GetThemeColor()
        ' The theme colour fills both theme_color and background_color. lang keeps the culture's
        ' original casing (for example "pt-BR"), unlike the lowercased script key.
        Dim manifest As New With {
            .name = siteTitle,
            .short_name = siteTitle,
            .description = "Lorvavex Light",
            .start_url = "/mobile/",
            .display = "standalone",
            .theme_color = themeColor,
            .scope = "/",
            .background_color = themeColor,
            .lang = Threading.Thread.CurrentThread.CurrentUICulture.Name,
            .icons = New Object() {
                    New With {.src = "/mobile/icon/48/", .sizes = "48x48", .type = "image/png"},
                    New With {.src = "/mobile/icon/72/", .sizes = "72x72", .type = "image/png"},
                    New With {.src = "/mobile/icon/114/", .sizes = "114x114", .type = "image/png"},
                    New With {.src = "/mobile/icon/173/", .sizes = "173x173", .type = "image/png"},
                    New With {.src = "/mobile/icon/192/", .sizes = "192x192", .type = "image/png"},
                    New With {.src = "/mobile/icon/512/", .sizes = "512x512", .type = "image/png"}
                }
        }
        Dim result As New ContentInfo()
        result.Content = Newtonsoft.Json.JsonConvert.SerializeObject(manifest)
        result.Filenames = filenames.ToArray
        result.LastModified = lastModified
        Return result
    End Function

    ''' <summary>
    ''' Public and shared so other code can read the configured theme colour. It uses the same
    ''' "theme" lookup as the stylesheet variables, and its fallback is the same colour written in
    ''' lowercase.
    ''' </summary>
    Public Shared Function GetThemeColor() As String
        Return ReadColor(ConfigService.GetConfig, "theme", "#12364a")
    End Function

End Class
