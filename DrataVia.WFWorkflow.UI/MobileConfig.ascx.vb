' Provides the "Mobile" theme settings panel, with two colour pickers and a choice of logo. On
' first load it fills labels, copies the stored theme and contrast colours into the pickers, and
' lists logo images found in the AppData Theme folder, with a built-in default entry first.
' Uploading an image writes it into that folder and rebuilds the list. Save writes the picker
' colours and the posted logo choice into the theme parts of the mobile configuration and stores
' it. The logo is stored as a virtual path, which LoadLogos maps back to a physical file to decide
' which entry is checked.
Imports DrataVia.WFWorkflow.Objects
Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.Text
Imports DrataVia.ValdaRex.UI
Imports DrataVia.ValdaRex.Management

Public Partial Class MobileConfig
    Inherits System.Web.UI.UserControl
    Implements IThemeConfigPanel

    Const themekey As String = "theme"
    Const contrastkey As String = "contrast"
    Const logokey As String = "logo"
    Const logodefault As String = "/WFResources/Themes/Images/lorvavex-admin.png"

    Public ReadOnly Property Name As String Implements ValdaRex.UI.IThemeConfigPanel.Name
        Get
            Return "Mobile"
        End Get

    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then
            TrataRegionalization()
            LoadSettings()
            LoadLogos()
        End If
    End Sub

    Private Sub TrataRegionalization()
        lblTheme.Text = Domain.MngGlossary.GetText("colortheme")
        lblContrast.Text = Domain.MngGlossary.GetText("colorcontrast")
        ' The "add" glossary text is formatted with an empty argument, and Trim removes the
        ' spacing left where the argument would go.
        btAddLogo.Text = String.Format(Globalization.Glossary.GetText("add", Nothing), String.Empty).Trim
    End Sub

    Private Sub LoadSettings()
        Dim cfg = Services.MobileConfig.GetConfig

        LoadColor(cfg, themekey, cpkTheme)
        LoadColor(cfg, contrastkey, cpkContrast)
    End Sub

    Private Sub LoadLogos()
        Dim themepath = IO.Path.Combine(Settings.AppSettings.Paths.AppDataPhysical, "Theme")
        Dim coll As New List(Of Object)

        Dim sel As Boolean = False

        If IO.Directory.Exists(themepath) Then
            Dim thimes() = IO.Directory.GetFiles(themepath)
            If Not IsNothing(thimes) Then

                ' The stored logo is a virtual path. When that file exists it is mapped to a
                ' physical path, so it can equal one of the full paths returned by GetFiles.
                Dim selTheme As String = GetSelectedLogo()
                If String.IsNullOrEmpty(selTheme) Then
                    selTheme = String.Empty
                End If

                If Not String.IsNullOrEmpty(selTheme) AndAlso IO.File.Exists(Server.MapPath(selTheme)) Then
                    selTheme = Server.MapPath(selTheme)
                End If

                For Each theme In thimes
                    ' The (?is) options make the match case-insensitive. Only names ending in png,
                    ' gif, jpeg or jpg are listed.
                    If RegularExpressions.Regex.IsMatch(theme, "(?is)(:?(:?.png)|(:?.gif)|(:?.jpeg)|(:?.jpg))$") Then
                        Dim logoName As String = IO.Path.GetFileName(theme)
                        Dim chk As String = ""

                        ' The sel flag ensures at most one file entry is marked as checked.
                        If Not sel AndAlso theme.Equals(selTheme, StringComparison.InvariantCultureIgnoreCase) Then
                            sel = True
                            chk = "checked='checked'"
                        End If

                        ' Each entry carries the file name as its value, a virtual URL for the
                        ' preview, the pixel size and the checked attribute text for the repeater
                        ' template.
                        coll.Add(New With {.value = logoName, .name = logoName, .path = $"{Settings.AppSettings.Paths.AppData}Theme/{logoName}", .size = GetSize(theme), .checked = chk})
                    End If
                Next
            End If
        End If

        ' The default logo always sits at index 0, with an empty value. It is checked only when no
        ' file in the folder matched the stored logo.
        coll.Insert(0, New With {.value = "", .name = "lorvavex", .path = "/WFResources/Themes/images/lorvavex-admin.png", .size = "160 x 60", .checked = If(sel, "", "checked=checked")})

        If coll.Any Then
            rptLogos.DataSource = coll
            rptLogos.DataBind()
        Else
            rptLogos.Visible = False
        End If
    End Sub

    Private Function GetSelectedLogo() As String
        Dim cfg = Services.MobileConfig.GetConfig
        ' The logo part is looked up by name in any case. The ?. operator returns Nothing when no
        ' such part exists.
        Return cfg.Theme.Where(Function(part As Objects.MobileConfig.MobileThemePartDefinition) _
            part.Name.Equals(logokey, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault?.Value
    End Function


    Private Shared Function GetSize(filename As String) As String
        Try
            ' Using disposes the bitmap, which releases its hold on the file before the size text
            ' is returned.
            Using img As New Bitmap(filename)
                Return String.Format("{0} x {1}", img.Width, img.Height)
            End Using
        Catch ex As ArgumentException
            Return String.Empty
        End Try
    End Function

    Private Sub btAddLogo_Click(sender As Object, e As System.EventArgs) Handles btAddLogo.Click
        ' Impersonation starts with the configured credentials before the upload touches the theme
        ' folder.
        Library.Impersonation.StartImpersonation(Library.Settings.GetSetting(Of String)("WFFramework.Security.Credentials", String.Empty))
        If Not String.IsNullOrWhiteSpace(upLogo.FileName) Then
            Dim filename As String = upLogo.FileName

            If RegularExpressions.Regex.IsMatch(filename, "(?is)(:?(:?.png)|(:?.gif)|(:?.jpeg)|(:?.jpg))$") Then
                'PATHs
                Dim path As String = IO.Path.Combine(Settings.AppSettings.Paths.AppDataPhysical, "Theme")

                If Not IO.Directory.Exists(path) Then
                    IO.Directory.CreateDirectory(path)
                End If

                'Delete olds files
                Dim completefilename As String = IO.Path.Combine(path, filename)

                ' An existing file with the same name is deleted first, so the upload replaces it.
                If IO.File.Exists(completefilename) Then
                    IO.File.Delete(completefilename)
                End If

                'SAVE
                upLogo.SaveAs(completefilename)

                LoadLogos()
            End If
        End If
    End Sub

    Private Sub LoadColor(ByVal cfg As WFWorkflow.Objects.MobileConfig, ByVal partname As String, ByVal cpk As ServerControls.ColorPicker)
        ' Only parts of type Color with a matching name, in any case, are read. If there is none,
        ' the picker keeps its markup value.
        Dim el = (From t In cfg.Theme Where t.Type = Objects.MobileConfig.MobileThemePartType.Color _
                            AndAlso partname.Equals(t.Name, StringComparison.InvariantCultureIgnoreCase) _
                  Select t).FirstOrDefault

        If Not IsNothing(el) Then
            cpk.Text = el.Value
        End If
    End Sub

    Private Sub SaveThemePart(ByVal cfg As WFWorkflow.Objects.MobileConfig, ByVal partname As String, ByVal value As String)
        ' Any part with the name is matched, whatever its type. A name missing from cfg.Theme is
        ' not added, so the value is dropped.
        Dim obj = (From part In cfg.Theme Where part.Name.Equals(partname, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault

        If Not IsNothing(obj) Then
            obj.Value = value
        End If
    End Sub

    Public Function Save() As Boolean Implements IThemeConfigPanel.Save
        Dim cfg = Services.MobileConfig.GetConfig

        ' A blank picker leaves the stored colour unchanged.
        If Not String.IsNullOrWhiteSpace(cpkTheme.Text) Then
            SaveThemePart(cfg, themekey, cpkTheme.Text)
        End If

        If Not String.IsNullOrWhiteSpace(cpkContrast.Text) Then
            SaveThemePart(cfg, contrastkey, cpkContrast.Text)
        End If

        ' Reads the posted logo choice, which is a file name from the logo list or an empty string
        ' for the default entry.
        Dim logo As String = Request("selected-logo-mobile")

        If String.IsNullOrWhiteSpace(logo) Then
            logo = logodefault
        End If

        ' Choosing "brand.png" checks for AppDataPhysical\Theme\brand.png. If that file exists,
        ' "<AppData>Theme/brand.png" is stored; if it is missing, the default logo path is stored.
        If Not IO.File.Exists(IO.Path.Combine(Settings.AppSettings.Paths.AppDataPhysical, "Theme", logo)) Then
            logo = logodefault
        Else
            logo = $"{Settings.AppSettings.Paths.AppData}Theme/{logo}"
        End If

        SaveThemePart(cfg, logokey, logo)

        Services.MobileConfig.Save(cfg)
        LoadLogos()
        Return True
    End Function

End Class
