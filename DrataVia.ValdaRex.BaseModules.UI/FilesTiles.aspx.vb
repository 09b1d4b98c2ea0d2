' Renders the files module as a list of tiles. On every page load it reads this control's module
' settings and marks the wrapper element for highlighting when extra details are enabled. It then
' binds the repeater to the file list that those settings select. Each row passes its file and the
' same settings to a nested file control, so the settings field must be set before binding starts.
Imports DrataVia.ValdaRex.BaseModules.Management.Files
Imports DrataVia.ValdaRex.BaseModules.Management
Imports DrataVia.ValdaRex.BaseModules.ValueObjects
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class FilesTiles
    Inherits BaseModulesFactory

    Protected WithEvents lorvavexFiles As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents repFiles As Repeater

    Public Overrides ReadOnly Property ModuleGUID() As String
        Get
            Return "59889CA0-02AA-404a-9B3C-626FB8811F91"
        End Get
    End Property

    Public Overrides ReadOnly Property ModuleName() As String
        Get
            Return "files"
        End Get
    End Property

    Public Overrides ReadOnly Property Interactive As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property ConfigPage As String
        Get
            Return "Files.aspx"
        End Get
    End Property

    ''' <summary>
    ''' Binding raises ItemDataBound for each row, and that handler reads the fileSettings field
    ''' rather than this parameter, so any caller other than LoadContent must set that field first.
    ''' </summary>
    Friend Sub List(ByVal settings As FilesSettings)
        repFiles.DataSource = Files.List(settings)
        repFiles.DataBind()
    End Sub

    Private Sub repFiles_ItemDataBound(ByVal sender As Object, ByVal e As RepeaterItemEventArgs) Handles repFiles.ItemDataBound
        If (e.Item.ItemType = ListItemType.AlternatingItem) OrElse (e.Item.ItemType = ListItemType.Item) Then

            ' Each row starts hidden and is shown only when its data item is a file record, so any
            ' other object in the data source produces no visible tile.
            e.Item.Visible = False
            Dim file As Files.FileItem = TryCast(e.Item.DataItem, Files.FileItem)
            If Not file Is Nothing Then
                Dim fiFile As FileItem = TryCast(e.Item.FindControl("fiFile"), FileItem)
                fiFile?.LoadItem(fileSettings, file)
                e.Item.Visible = True
            End If
        End If
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        LoadContent()

    End Sub

    Private fileSettings As FilesSettings
    Private Sub LoadContent()

        fileSettings = ModuleSettingsBase(Of FilesSettings).GetSettings(Me.ID)
        If Not lorvavexFiles Is Nothing Then
            ' The wrapper gets the highlight class when category, creator or date display is on;
            ' otherwise its class is left empty, and that includes the case where no settings are
            ' found.
            lorvavexFiles.Attributes("class") = $"{If(fileSettings?.ShowCategory Or fileSettings?.ShowCreator Or fileSettings?.ShowDate, "highlight", String.Empty)}"
        End If
        List(fileSettings)

    End Sub
End Class
