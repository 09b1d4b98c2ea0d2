' Edits one file record: the form fields, an upload control and a list of files already on disk
' are copied into a file item that is saved or deleted, after which the form is reset and
' ItemChanged is raised. The selected item and the files settings survive postbacks by being
' wrapped together with the base view state. LoadItem opens the editor for an id (0 for a new
' item), and SetVisibility switches between the Add button and the edit panel.
Imports DrataVia.ValdaRex.BaseModules.Management
Imports DrataVia.ValdaRex.BaseModules.Management.Files
Imports DrataVia.Globalization

Partial Public Class FileEdit
    Inherits Global.System.Web.UI.UserControl

    Friend Property FilesSettings As FilesSettings

    ''' <summary>
    ''' Takes either the wrapped state written by SaveViewState or plain base state. Only the
    ''' wrapped form restores the selected file and settings, and the base always receives its own
    ''' part.
    ''' </summary>
    Protected Overrides Sub LoadViewState(savedState As Object)
        Dim baseState As Object = savedState
        Dim myState As FileEditState = TryCast(savedState, FileEditState)
        If myState IsNot Nothing Then
            baseState = myState.BaseState
            SelectedFile = myState.Selected
            FilesSettings = myState.FilesSettings
        End If
        MyBase.LoadViewState(baseState)
    End Sub

    Protected Overrides Function SaveViewState() As Object
        Return New FileEditState() With {.BaseState = MyBase.SaveViewState(), .Selected = SelectedFile, .FilesSettings = FilesSettings}
    End Function

    ''' <summary>
    ''' Marked serializable because view state serializes the whole object, including the item and
    ''' settings it holds.
    ''' </summary>
    <Serializable>
    Private Class FileEditState
        Public Property BaseState As Object
        Public Property Selected As Files.FileItem
        Public Property FilesSettings As FilesSettings
    End Class

    Public Event ItemChanged As EventHandler

    ''' <summary>
    ''' Clears first, so handlers of ItemChanged see the editor already reset.
    ''' </summary>
    Private Sub OnItemChanged()
        Clear()
        RaiseEvent ItemChanged(Me, New EventArgs())
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Labels are set only on the first request, and later requests rely on view state to keep
        ' their text.
        If Not Page.IsPostBack Then
            SelectedFile = Nothing
            TrataRegionalization()
        End If
    End Sub

    Private Sub LoadCombo(settings As FilesSettings)
        lstfile.Items.Clear()
        lstfile.DataSource = FilesCustom.ListDiskFiles(FilesSettings)
        lstfile.DataBind()
        ' The prompt is inserted after binding so it stays first, and its empty value gives an
        ' empty file name when nothing is picked.
        lstfile.Items.Insert(0, New System.Web.UI.WebControls.ListItem(Glossary.GetText("msgselect", Nothing), String.Empty))
    End Sub

    Private Function ReadItem() As Files.FileItem
        Dim item As Files.FileItem = If(SelectedFile, FilesCustom.Create(FilesSettings))
        If item IsNot Nothing Then
            item.Name = txttitle.Text
            item.Description = txtdescription.Text
            item.Category = txtcategory.Text
            ' An uploaded file's name takes precedence over the list choice.
            If String.IsNullOrWhiteSpace(loadFile.FileName) Then
                item.FileName = lstfile.SelectedValue
            Else
                item.FileName = loadFile.FileName
            End If
        End If
        Return item
    End Function

    Private Sub TrataRegionalization()
        lbltitle.Text = Glossary.GetText("title", Nothing)
        lbldescription.Text = Glossary.GetText("description", Nothing)
        lblfile.Text = MngGlossary.GetText("file")
        lblcategory.Text = Glossary.GetText("category", Nothing)
        reqtitle.ErrorMessage = Glossary.GetText("required", Nothing)
    End Sub

    Private Sub Clear()
        ' Loading id 0 empties the fields, and then the panel is hidden again.
        LoadItem(FilesSettings, 0)
        SetVisibility(False)
    End Sub

    Private Sub SetVisibility(view As Boolean)
        If view Then LoadCombo(FilesSettings)
        btAdd.Visible = (Not view)
        pnEdit.Visible = view
        ' Delete is offered only for an item with a positive id.
        btDelete.Visible = (SelectedFile IsNot Nothing AndAlso SelectedFile.Id > 0)
    End Sub

    Friend Sub LoadItem(settings As FilesSettings, itemid As Integer)
        SelectedFile = FilesCustom.Read(itemid, settings)
        SetVisibility(True)
        txttitle.Text = If(SelectedFile?.Name, String.Empty)
        txtdescription.Text = If(SelectedFile?.Description, String.Empty)
        txtcategory.Text = If(SelectedFile?.Category, String.Empty)
        Try
            ' Lowercased to match the list values, so "Report.PDF" becomes "report.pdf". If the
            ' name is not in the list, the exception is swallowed and the selection is left as it
            ' was.
            lstfile.SelectedValue = If(SelectedFile?.FileName, String.Empty).ToLowerInvariant
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btAdd.Click
        LoadItem(FilesSettings, 0)
    End Sub

    Private Sub btSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btSave.Click
        If Me.Page.IsValid Then
            Dim item As Files.FileItem = ReadItem()
            If item IsNot Nothing Then
                ' The content stream is passed only when a file was uploaded, and Nothing
                ' otherwise.
                item.Save(If(String.IsNullOrWhiteSpace(loadFile.FileName), Nothing, loadFile.FileContent))
                OnItemChanged()
            End If
        End If
    End Sub

    Private Sub btDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btDelete.Click
        ' Relies on btDelete being visible only while a stored item is selected.
        SelectedFile.Delete()
        OnItemChanged()
    End Sub

    Private Sub btCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btCancel.Click
        Clear()
    End Sub

    Private Property SelectedFile As Files.FileItem

End Class
