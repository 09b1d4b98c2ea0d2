' On page load, loads the settings stored under this control's own ID and passes them to the Files
' management layer to get a list of files, which is bound to the repFiles repeater. Each repeater
' row then hands its FileItem and the same settings to a child control named "fiFile". The
' fileSettings field is set in LoadContent and read by the ItemDataBound handler, so settings must
' be loaded before List binds the repeater.
Imports DrataVia.ValdaRex.BaseModules.Management
Imports DrataVia.ValdaRex.BaseModules.Management.Files

Partial Public Class FilesTiles
#Region " Base Classes in Version 09.00.01 "
    Inherits BaseModulesFactory

#Region " Properties "

#End Region

#Region " DrataVia.ValdaRex.BaseModules.UI.BaseModulesFactory "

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

    Public Overrides ReadOnly Property Interactive() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property ConfigPage() As String
        Get
            Return "Files.aspx"
        End Get
    End Property

#End Region
#End Region

#Region " Events "
#End Region

#Region " Event Handlers "
#End Region

#Region " Page Load "

#End Region

#Region " Methods "
    ''' <summary>
    ''' DataBind raises ItemDataBound for each row before it returns, and the handler reads the
    ''' fileSettings field rather than this parameter, so rows are loaded with whatever the field
    ''' holds at that moment.
    ''' </summary>
    Friend Sub List(ByVal settings As Files.FilesSettings)

        Me.repFiles.DataSource = DrataVia.ValdaRex.BaseModules.Management.Files.List(settings)
        Me.repFiles.DataBind()
    End Sub

#End Region

#Region " Event Handlers "

    Private Sub repFiles_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles repFiles.ItemDataBound

        ' Header, footer and separator rows skip this block and keep their default visibility.
        If e.Item.ItemType = ListItemType.Item OrElse e.Item.ItemType = ListItemType.AlternatingItem Then
            ' Each row starts hidden and is shown only once its data item is a FileItem, so rows
            ' with other or null data render nothing; a row whose template lacks "fiFile" is still
            ' shown.
            e.Item.Visible = False

            Dim FileInfo As Files.FileItem = TryCast(e.Item.DataItem, Files.FileItem)
            If FileInfo IsNot Nothing Then
                Dim fiFile As FileItem = TryCast(e.Item.FindControl("fiFile"), FileItem)
                If fiFile IsNot Nothing Then
                    fiFile.LoadItem(fileSettings, FileInfo)
                End If

                e.Item.Visible = True
            End If
        End If
    End Sub

#End Region

#Region " Page Load "
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        LoadContent()

    End Sub
#End Region

#Region " Methods "

    Private Sub LoadContent()
        ' The settings are looked up by the control ID, so the ID a control is given decides which
        ' stored configuration it lists.
        fileSettings = DrataVia.ValdaRex.BaseModules.Management.Files.FilesSettings.GetSettings(Me.ID)
        List(fileSettings)
    End Sub


#End Region

#Region " Controls "

#End Region

End Class
