' Configuration page for a files module. On the first request it localizes labels, fills the
' gallery dropdown and copies the stored settings, keyed by the decoded ID query value, into the
' controls. The settings object rides in view state, so postbacks reuse it without reloading. The
' gallery checkbox switches between the gallery panel and the custom-files panel and tab. OK
' copies the controls back into the settings and saves them, and the files tab lists files for the
' item editor.
Imports System.Web.UI.WebControls
Imports DrataVia.ValdaRex.BaseModules.Management
Imports DrataVia.ValdaRex.BaseModules.Management.Files
Imports DrataVia.ValdaRex.BaseModules.ValueObjects
Imports DrataVia.Library.Encryption
Imports DrataVia.Globalization
Imports Telerik.Web.UI

Partial Public Class Files2
  Inherits System.Web.UI.Page

  Protected Overrides Function SaveViewState() As Object

    ' Bundles the base view state with the settings so FilesSettings survives postbacks, which is
    ' why the wrapper class is Serializable.
    Return New UserBookConfigState() With {.BaseState = MyBase.SaveViewState(), .Settings = FilesSettings}
  End Function

  Protected Overrides Sub LoadViewState(savedState As Object)
    Dim state = TryCast(savedState, UserBookConfigState)

    ' A saved state that is not the wrapper goes to the base unchanged, and FilesSettings keeps
    ' its current value.
    Dim baseState = savedState
    If (state IsNot Nothing) Then
      baseState = state.BaseState
      FilesSettings = state.Settings
    End If
    MyBase.LoadViewState(baseState)
  End Sub

  <Serializable>
  Private Class UserBookConfigState
    Public Property BaseState() As Object
    Public Property Settings As FilesSettings
  End Class

  Private Property FilesSettings As FilesSettings
  Private ReadOnly Property ContentId As Integer
    Get
      ' Every settings load and save is keyed on this decoded ID value.
      Return DecNumber(Request("ID"))
    End Get
  End Property

  Private Sub chkUseGallery_CheckedChanged(sender As Object, e As EventArgs) Handles chkUseGallery.CheckedChanged
    CheckSettingsCompatibility()
  End Sub

  Private Sub Files2_Load(sender As Object, e As EventArgs) Handles Me.Load
    If Not Page.IsPostBack Then
      TrataRegionalization()
      ListGalleries()
      LoadSettings()
    End If
    ' The title is set on every request, postbacks included.
    Page.Title = DrataVia.ValdaRex.BaseModules.Management.MngGlossary.GetText("filesconfig")
  End Sub

  Private Sub ListGalleries()
    Dim galleries = Management.Gallery.ListAll(0)

    ddlGallery.Items.Clear()
    ddlGallery.DataTextField = "Description"
    ddlGallery.DataValueField = "Id"
    ' With no galleries the checkbox is disabled, though LoadSettings can still check it from
    ' stored settings.
    If (galleries IsNot Nothing AndAlso galleries.Count > 0) Then
      ddlGallery.DataSource = galleries
      ddlGallery.DataBind()
    Else
      chkUseGallery.Enabled = False
    End If
  End Sub

  Private Sub LoadSettings()
    FilesSettings = ModuleSettingsBase(Of FilesSettings).GetSettings(ContentId)

    chkShowCreator.Checked = FilesSettings.ShowCreator
    chkShowDate.Checked = FilesSettings.ShowDate
    chkShowDescription.Checked = FilesSettings.ShowDescription
    chkShowCategory.Checked = FilesSettings.ShowCategory
    chkDirectLink.Checked = FilesSettings.UseDirectLink
    chkUseGallery.Checked = FilesSettings.UseGallery
    ' A GalleryId of zero or less leaves the dropdown on its default item.
    If (FilesSettings.UseGallery AndAlso FilesSettings.GalleryId > 0) Then
      ddlGallery.SelectedValue = FilesSettings.GalleryId.ToString()
    End If
    chkSyncRemove.Checked = FilesSettings.SyncDelete

    txtFolder.Text = If(FilesSettings.FolderName, String.Empty)
    CheckSettingsCompatibility()
  End Sub

  Private Sub ReadSettings()
    FilesSettings.ShowCreator = chkShowCreator.Checked
    FilesSettings.ShowDate = chkShowDate.Checked
    FilesSettings.ShowDescription = chkShowDescription.Checked
    FilesSettings.ShowCategory = chkShowCategory.Checked
    FilesSettings.UseDirectLink = chkDirectLink.Checked
    FilesSettings.UseGallery = chkUseGallery.Checked
    ' GalleryId is written only in gallery mode with a numeric selection, so unchecking the
    ' gallery keeps the old id.
    If (chkUseGallery.Checked AndAlso IsNumeric(ddlGallery.SelectedValue)) Then
      FilesSettings.GalleryId = CInt(ddlGallery.SelectedValue)
    End If
    FilesSettings.SyncDelete = chkSyncRemove.Checked
    FilesSettings.FolderName = txtFolder.Text
  End Sub

  Private Sub SaveSettings()
    ' ReadSettings edits the object restored from view state, so LoadSettings must have run on the
    ' first request.
    ReadSettings()
    FilesSettings.Save()

    EditorManager1.CloseRefresh()
  End Sub

  Private Sub TrataRegionalization()
    btnok.Text = Glossary.GetText("ok", Nothing)
    btncancel.Value = Glossary.GetText("cancel", Nothing)
    ' Toggling the checkbox posts back so CheckSettingsCompatibility can swap panels.
    chkUseGallery.AutoPostBack = True

    ' Indexes assume the grid's first five columns appear in this order.
    grdFiles.Columns(0).HeaderText = Glossary.GetText("title", Nothing)
    grdFiles.Columns(1).HeaderText = Glossary.GetText("creation", Nothing)
    grdFiles.Columns(2).HeaderText = Glossary.GetText("user", Nothing)
    grdFiles.Columns(3).HeaderText = Glossary.GetText("category", Nothing)
    grdFiles.Columns(4).HeaderText = Glossary.GetText("description", Nothing)
  End Sub

  Private Sub CheckSettingsCompatibility()
    ' Exactly one panel is visible, and the files tab follows the custom panel.
    phGallery.Visible = chkUseGallery.Checked
    phCustom.Visible = Not phGallery.Visible
    tabFiles.Visible = phCustom.Visible
  End Sub

  Private Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
    SaveSettings()
  End Sub

  Private Sub grdFiles_RowCommand(sender As Object, e As GridViewCommandEventArgs) Handles grdFiles.RowCommand
    ' Blank or non-numeric arguments are ignored.
    If Not String.IsNullOrWhiteSpace(CStr(e.CommandArgument)) AndAlso IsNumeric(e.CommandArgument) Then
      feEditor.LoadItem(FilesSettings, CInt(e.CommandArgument))
    End If
  End Sub

  Private Sub ListFiles()
    ' If FilesSettings is Nothing the comparison yields Nothing, which If treats as false, so
    ' nothing binds; gallery mode also skips binding.
    If (FilesSettings?.UseGallery = False) Then
      Dim files = Management.Files.List(FilesSettings)
      grdFiles.DataSource = files
      grdFiles.DataBind()
    End If
  End Sub

  Private Sub feEditor_ItemChanged(sender As Object, e As EventArgs) Handles feEditor.ItemChanged
    ' Rebinds the grid after the editor changes an item.
    ListFiles()
  End Sub

  Private Sub configTabs_TabClick(sender As Object, e As RadTabStripEventArgs) Handles configTabs.TabClick
    If (e.Tab.Value = "files") Then
      ' Handing the editor the same settings object keeps its edits consistent with the listed
      ' files.
      feEditor.FilesSettings = FilesSettings
      ListFiles()
    End If
  End Sub

End Class
