' Admin page for the portal's look: site title, default container and template, theme stylesheet,
' custom background color, logo, a custom CSS file, and extra tabs supplied by provider plugins.
' OnInit rebuilds the provider tabs on every request, and SavePanels reads them back through
' ConfigPanels. Page_Load checks admin access and fills every control through LoadAll only on the
' first request. btnok_Click saves the provider panels first, and only if all of them succeed does
' it write the settings and the CSS file and reload the page. Logo upload and delete work on a
' Theme folder under the physical app-data path, under impersonation, and rebind the logo repeater
' afterwards.
Imports System.Drawing
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.UI.WebControls

Imports DrataVia.Library
Imports DrataVia.Library.ExtensionMethods
Imports DrataVia.Monitoring
Imports DrataVia.ValdaRex.PortalCore.Security
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.ValdaRex.ValueObjects

Public Class ThemeSettings
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Filled in OnInit and read by SavePanels. It holds only the provider controls that implement
    ''' IThemeConfigPanel.
    ''' </summary>
    Private ConfigPanels As IEnumerable(Of IThemeConfigPanel)

    ''' <summary>
    ''' Runs on postbacks as well as the first request, so the dynamic page views and their controls
    ''' exist again before postback data is loaded and saved.
    ''' </summary>
    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        MyBase.OnInit(e)
        Try
            Dim l = Library.MEFHelper.List(Of ThemeConfigPanelProvider)(True)
            Dim panels = New List(Of IThemeConfigPanel)
            ' Assigned before the loop, so if a provider throws partway through, the panels
            ' already added remain available to SavePanels.
            ConfigPanels = panels
            If l IsNot Nothing Then
                For Each provider In l
                    If provider IsNot Nothing Then
                        ' The page view and its tab are created even when the provider's control
                        ' is not an IThemeConfigPanel, which leaves an empty tab. A provider named
                        ' "Fonts" gets the view ID "pvFonts", and the tab's PageViewID matches it.
                        Dim pv = New Telerik.Web.UI.RadPageView() With {.ID = $"pv{provider.Name}"}
                        mpPages.PageViews.Add(pv)

                        Dim c = provider.Create()
                        Dim panelObj = TryCast(c, IThemeConfigPanel)
                        If panelObj IsNot Nothing Then
                            pv.Controls.Add(c)
                            panels.Add(panelObj)
                        End If
                        Dim tab1 = New Telerik.Web.UI.RadTab() With {.Text = provider.Name, .PageViewID = $"pv{provider.Name}"}
                        tsTabs.Tabs.Add(tab1)
                    End If
                Next
            End If
        Catch ex As Exception
            ' Logs the error and lets the page continue with whatever tabs were added before the
            ' failure.
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, HttpContext.Current.Request.Url.AbsolutePath, $"Erro carregando painéis de tema: {ex}", Monitoring.EventCodes.ContentManagement, Nothing)
        End Try

    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        'localização e permissões de acesso
        PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/Pages/ThemeSettings.aspx")
        ' Loading only on the first request keeps the values the user typed when the page posts
        ' back.
        If (Not Me.Page.IsPostBack) Then
            ' Internationalization
            TrataRegionalization()

            ' Carregamento
            LoadAll()
        End If
    End Sub
    ''' <summary>
    ''' Combos are bound before LoadSettings because selecting a value needs the list items to exist
    ''' already.
    ''' </summary>
    Private Sub LoadAll()
        msg.Text = String.Empty
        msg.CssClass = String.Empty
        ' temas e templates instalados
        LoadCombos()
        ' resgata as configurações gerais do portal
        LoadSettings()
        ' Estilo Customizado
        LoadCssCustom()
        LoadLogos()

    End Sub


    Private Sub LoadCssCustom()
        ' A saved WFCustom.css takes precedence. Otherwise the embedded resource named after this
        ' class's namespace plus ".WFCustom.css" is used, and any failure there leaves the box
        ' empty.
        Dim filename As String = Server.MapPath("~/WFResources/WFCustom/styles/WFCustom.css")
        Dim css As String = String.Empty
        If File.Exists(filename) Then
            css = File.ReadAllText(filename)
        Else
            Try
                Using st = GetType(ThemeSettings).Assembly.GetManifestResourceStream($"{GetType(ThemeSettings).Namespace}.WFCustom.css")
                    If st IsNot Nothing Then
                        Using r = New StreamReader(st)
                            css = r.ReadToEnd()
                        End Using
                    End If
                End Using
            Catch
            End Try

        End If
        txtCustom.Text = If(css, String.Empty)
    End Sub

    Private Sub LoadSettings()
        Dim siteSettings = Management.Settings.AppSettings

        txttitle.Text = siteSettings.SiteTitle
        lstcontainer.SelectedValue = siteSettings.DefaultContainer
        lsttemplates.SelectedValue = siteSettings.DefaultTemplate
        ' A null theme becomes an empty string, which selects the default "WF" entry because
        ' LoadThemes inserts it with an empty value.
        lstthemes.SelectedValue = If(siteSettings.Theme, String.Empty)
        ' The same fallback color is applied on save when the field is blank.
        cpkcustomtheme.Text = If(siteSettings.ThemeCustomBackground, "#12364A")
    End Sub

    Private Sub TrataRegionalization()
        Me.Page.Title = MngGlossary.GetText("theme")
        Me.tabModel.Text = Globalization.Glossary.GetText("template", Nothing)
        Me.litModel.Text = Globalization.Glossary.GetText("template", Nothing)
        ' Fills the "msgtitlem" format with the lowercased glossary word for "site".
        Me.lblsitetitle.Text = String.Format(Globalization.Glossary.GetText("msgtitlem", Nothing), Globalization.Glossary.GetText("site", Nothing).ToLower())
        Me.lblcontainer.Text = MngGlossary.GetText("defcontainer")
        Me.lbltemplate.Text = MngGlossary.GetText("deftemplate")
        Me.lblTheme.Text = MngGlossary.GetText("theme")
        Me.litThemeDesc.Text = MngGlossary.GetText("themedesc")
        Me.litLogo.Text = MngGlossary.GetText("logo")
        ' Formats "add" with an empty argument and trims the leftover spaces.
        Me.btAddLogo.Text = String.Format(Globalization.Glossary.GetText("add", Nothing), String.Empty).Trim()

        Me.litCustomCss.Text = MngGlossary.GetText("customcss")
        Me.litCustomCssDesc.Text = MngGlossary.GetText("customcssdesc")
    End Sub

    Private Sub LoadCombos()
        Me.lstcontainer.DataTextField = "Title"
        Me.lstcontainer.DataValueField = "Id"
        Dim sort = New List(Of DataMapper.DMPAttributes.Interfaces.ISortCriteria) From {
            DataMapper.Sort.CreateSortCriteria("Title", True)
        }
        Me.lstcontainer.DataSource = Management.Container.List(sort, Nothing)
        Me.lstcontainer.DataBind()
        Me.lsttemplates.DataSource = Management.Settings.ListPageTemplates()
        Me.lsttemplates.DataBind()
        LoadThemes()
    End Sub
    Private Sub LoadThemes()
        Me.lstthemes.Items.Clear()
        ' Each stylesheet named theme-*.css in the themes folder becomes one option, and the file
        ' name is the stored value.
        Dim themes As String() = Directory.GetFiles(Server.MapPath("~/WFResources/Themes/styles"), "theme-*.css")
        If themes IsNot Nothing Then
            For Each t In themes
                Dim themefilename = Path.GetFileName(t)
                ' Extracts the middle of the file name. For example, "theme-dark-blue.min.css"
                ' yields "dark-blue", the next line turns that into "dark blue", and ToTitleCase
                ' shows it as "Dark Blue".
                Dim name = Regex.Replace(themefilename, "(?i)theme-(.+?)(\.min)*.css", "$1")
                name = Regex.Replace(name, "(?i)[^a-z0-9]+", " ")
                Dim item As New ListItem(System.Globalization.CultureInfo.InvariantCulture.TextInfo.ToTitleCase(name), themefilename)
                SetItemStyle(item, t)
                Me.lstthemes.Items.Add(item)
            Next
        End If
        ' Adiciona o 'default'
        Me.lstthemes.Items.Insert(0, SetItemStyle(New ListItem("WF", String.Empty), MapPath("~/WFResources/Themes/styles/public.min.css")))

        ' adiciona o custom (se houver)
        ThemeController.UpdateCustomTheme()
        ' The Custom option is appended last, and only if custom.min.css exists after the
        ' controller call above.
        Dim customfilename As String = MapPath("~/WFResources/Themes/styles/custom.min.css")
        If File.Exists(customfilename) Then
            Me.lstthemes.Items.Add(SetItemStyle(New ListItem("Custom", "custom.min.css"), customfilename))
        End If
    End Sub
    ''' <summary>
    ''' Recupera o background-color da regra '.theme-bg' e coloca no 'style' do ListItem
    ''' </summary>
    Private Function SetItemStyle(ByVal item As ListItem, ByVal filename As String) As ListItem
        ' Returns the item unchanged when the file is missing. The pattern takes the body of the
        ' first ".theme-bg{...}" rule written with no space before the brace, so
        ' ".theme-bg{background-color:#333}" gives the option the style "background-color:#333".
        If item IsNot Nothing AndAlso File.Exists(filename) Then
            Dim style = Regex.Match(File.ReadAllText(filename), "\.theme-bg\{(?<t>[^}]+)\}")
            If style.Success Then
                item.Attributes.Add("style", style.Groups("t").Value)
            End If
        End If
        Return item
    End Function

    Private Sub LoadLogos()
        ' Logos live in a Theme folder under the physical app-data path. Their URLs are built from
        ' the virtual AppData path plus "Theme/".
        Dim themedir As String = Path.Combine(Management.Settings.AppSettings.Paths.AppDataPhysical, "Theme")
        Dim images As New List(Of Object)
        Dim defaultcontains As Boolean = False
        If Directory.Exists(themedir) Then
            Dim filenames As String() = Directory.GetFiles(themedir)
            If filenames IsNot Nothing Then
                Dim defaultname As String = If(Management.Settings.AppSettings.Logo, String.Empty)
                For Each f As String In filenames
                    Try
                        ' Only files ending in png, gif, jpeg or jpg, in any letter case, are
                        ' listed.
                        If Regex.IsMatch(f, "(?is)(:?(:?.png)|(:?.gif)|(:?.jpeg)|(:?.jpg))$") Then
                            Dim fi = New FileInfo(f)
                            If fi.Length > 0 Then
                                Dim name As String = Path.GetFileName(f)
                                Dim checked As String = ""
                                ' At most one entry is pre-checked: the first file whose name
                                ' matches the saved logo, ignoring case.
                                If Not defaultcontains AndAlso name.Equals(defaultname, StringComparison.InvariantCultureIgnoreCase) Then
                                    defaultcontains = True
                                    checked = "checked='checked'"
                                End If
                                ' The repeater template binds to these anonymous-object property
                                ' names, so renaming them changes what the template receives.
                                images.Add(New With {.value = name, .name = name, .path = $"{Management.Settings.AppSettings.Paths.AppData}Theme/{name}", .size = GetSize(f), .checked = checked})
                            Else
                                Monitoring.Events.Raise(Monitoring.EventTypes.Warning, HttpContext.Current.Request.Url.AbsolutePath, $"Imagem ignorada pois o arquivo '{f}' está vazio.", Monitoring.EventCodes.ContentManagement, Nothing)
                            End If
                        End If
                    Catch ex As Exception
                        ' A failure on one file, such as GetSize unable to open it as an image,
                        ' skips only that file.
                        Monitoring.Events.Raise(Monitoring.EventTypes.Error, HttpContext.Current.Request.Url.AbsolutePath, $"Erro tentando carregar imagem {f}: {ex}", Monitoring.EventCodes.ContentManagement, Nothing)
                    End Try
                Next
            End If
        End If
        ' The built-in logo always comes first with an empty value. It is checked when no saved
        ' logo file matched, which also covers an empty Logo setting.
        images.Insert(0, New With {.value = String.Empty, .name = "lorvavex", .path = "/WFResources/Themes/images/lorvavex.png", .size = "142 x 54", .checked = If(defaultcontains, "", "checked=checked")})
        If images.Any() Then
            Me.rptLogos.DataSource = images
            Me.rptLogos.DataBind()
        Else
            Me.rptLogos.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' Loads the file as a Bitmap just to read its dimensions, for example "142 x 54", and disposes
    ''' it at once to release the file. It throws for files that are not images, and LoadLogos
    ''' catches that.
    ''' </summary>
    Private Function GetSize(ByVal filename As String) As String
        Dim size As String
        Using f = New Bitmap(filename)
            size = $"{f.Width} x {f.Height}"
        End Using
        Return size
    End Function

    Private Sub btnok_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnok.Click
        Try
            ' Provider panels are saved first. If any panel refuses, nothing on this page is
            ' written.
            If SavePanels() Then
                Dim siteSettings = Management.Settings.AppSettings
                siteSettings.SiteTitle = Me.txttitle.Text
                ' The container list's values are the numeric container Ids, so the selected value
                ' converts to Integer.
                siteSettings.DefaultContainer = CInt(Me.lstcontainer.SelectedValue)
                siteSettings.DefaultTemplate = Me.lsttemplates.SelectedValue
                siteSettings.Theme = Me.lstthemes.SelectedValue
                siteSettings.ThemeCustomBackground = Me.cpkcustomtheme.Text
                If String.IsNullOrWhiteSpace(siteSettings.ThemeCustomBackground) Then
                    siteSettings.ThemeCustomBackground = "#12364A"
                End If
                ' The cache key is cleared first and set to "true" only when the chosen template
                ' name contains it, so switching away from that template resets the flag.
                CacheManagement.SaveToCache("ztemplate2022", "")
                If siteSettings.DefaultTemplate.Contains("ztemplate2022") Then
                    CacheManagement.SaveToCache("ztemplate2022", "true")
                End If
                ' The posted "selected-logo" field carries the chosen logo's file name. Empty
                ' means the built-in logo.
                siteSettings.Logo = If(Request("selected-logo"), String.Empty)

                ' Save/Publish
                Management.Settings.AppSettings = siteSettings

                ' WFCustom.css
                Try
                    ' The CSS file is written after the settings are assigned. A failure here
                    ' still leaves the settings saved and reports only the custom-CSS error.
                    Dim filename As String = Server.MapPath("~/WFResources/WFCustom/styles/WFCustom.css")
                    Dim folder As String = Path.GetDirectoryName(filename)
                    If Not Directory.Exists(folder) Then Directory.CreateDirectory(folder)
                    File.WriteAllText(filename, Me.txtCustom.Text, System.Text.Encoding.UTF8)

                    ' LoadAll clears the message, so the success text is set after it.
                    LoadAll()
                    ' The round-trip "o" timestamp makes each save message distinct.
                    Me.msg.Text = $"[{Now.ToString("o")}] {MngGlossary.GetText("themesavesuccess")}"
                    Me.msg.CssClass = "success"
                Catch ex As Exception
                    Me.msg.Text = String.Format(MngGlossary.GetText("themesaveerroof"), MngGlossary.GetText("customcss"))
                    Me.msg.CssClass = "error"
                End Try
            End If
        Catch ex As Exception
            Me.msg.Text = MngGlossary.GetText("themesaveerror")
            Me.msg.CssClass = "error"
        End Try
    End Sub

    ''' <summary>
    ''' Stops at the first panel whose Save returns False, selects that panel's tab by its name and
    ''' shows the error. It returns True when there are no panels, and False after an exception.
    ''' </summary>
    Private Function SavePanels() As Boolean
        Try
            If ConfigPanels IsNot Nothing AndAlso ConfigPanels.Any Then
                For Each ctl In ConfigPanels
                    If ctl IsNot Nothing Then
                        If Not ctl.Save() Then
                            Me.msg.Text = String.Format(MngGlossary.GetText("themesaveerroof"), ctl.Name)
                            Dim tab = Me.tsTabs.FindTabByText(ctl.Name)
                            If tab IsNot Nothing Then
                                tab.Selected = True
                            End If
                            Me.msg.CssClass = "error"
                            Return False
                        End If
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            Me.msg.Text = MngGlossary.GetText("themesaveerror")
            Me.msg.CssClass = "error"
        End Try
        Return False
    End Function

    Private Sub btAddLogo_Click(sender As Object, e As EventArgs) Handles btAddLogo.Click
        ' File writes run under the identity named by the credentials setting. The Finally block
        ' ends impersonation even if saving fails.
        Dim impersonated As String = Library.Impersonation.StartImpersonation(Library.Settings.GetSetting(Of String)("WFFramework.Security.Credentials", String.Empty))
        Try
            ' Does nothing if no file was posted or the extension is not one of the accepted image
            ' types.
            If Not String.IsNullOrWhiteSpace(Me.upLogo.FileName) Then
                Dim name As String = Me.upLogo.FileName
                If Regex.IsMatch(name, "(?is)(:?(:?.png)|(:?.gif)|(:?.jpeg)|(:?.jpg))$") Then
                    Dim rootdir As String = Path.Combine(Management.Settings.AppSettings.Paths.AppDataPhysical, "Theme")
                    If Not Directory.Exists(rootdir) Then Directory.CreateDirectory(rootdir)
                    Dim filename = Path.Combine(rootdir, name)
                    ' A file with the same name is deleted and replaced, so uploading a name again
                    ' overwrites the earlier logo.
                    If File.Exists(filename) Then
                        File.Delete(filename)
                    End If
                    Me.upLogo.SaveAs(filename)
                    ' Rebinding lists the new file right away without a full reload.
                    LoadLogos()
                End If
            End If
        Finally
            Library.Impersonation.EndImpersonation(impersonated)
        End Try
    End Sub

    Private Sub rptLogos_ItemCommand(source As Object, e As RepeaterCommandEventArgs) Handles rptLogos.ItemCommand
        Dim command As String = TryCast(e.CommandArgument, String)
        ' An argument of "delete:logo.png" passes "logo.png". The length check rejects a bare
        ' "delete:" with no name.
        If Not String.IsNullOrWhiteSpace(command) AndAlso command.StartsWith("delete:") AndAlso command.Length > 7 Then
            ' deletar o logo
            DeleteLogo(command.Substring(7))
        End If
    End Sub
    Private Sub DeleteLogo(ByVal filename As String)
        ' The logo currently saved in settings, compared without regard to case, cannot be
        ' deleted. That case and a blank name show the "logousecantdelete" message.
        If Not String.IsNullOrWhiteSpace(filename) AndAlso
            Not filename.Equals(Management.Settings.AppSettings.Logo, StringComparison.InvariantCultureIgnoreCase) Then

            Dim filePath = Path.Combine(Path.Combine(Management.Settings.AppSettings.Paths.AppDataPhysical, "Theme"), filename)
            ' A name with no matching file is ignored, and no message is shown.
            If File.Exists(filePath) Then
                Dim impersonated As String = Library.Impersonation.StartImpersonation(Library.Settings.GetSetting(Of String)("WFFramework.Security.Credentials", String.Empty))
                Try
                    File.Delete(filePath)
                    LoadLogos()
                Finally
                    Library.Impersonation.EndImpersonation(impersonated)
                End Try
                ' Uses the "msgdeletokm" format with the quoted file name, falling back to "Ok"
                ' when the glossary returns Nothing.
                Me.msg.Text = $"[{Now.ToString("o")}] {String.Format(If(MngGlossary.GetText("msgdeletokm"), "Ok"), $"'{filename}'")}"
                Me.msg.CssClass = "success"
            End If
        Else
            Me.msg.Text = If(MngGlossary.GetText("logousecantdelete"), "Error")
            Me.msg.CssClass = "error"
        End If
    End Sub
End Class
