' Pairs an ImageUploader control with a list of the images already in its destination folder.
' Every size, path and thumbnail property passes straight through to ImageUploader, so those
' settings live in that control. On first load the list is filled with the .jpg, .gif and .png
' files of the folder; on postback with a posted file, ImageUploader.Save runs, the list is
' rebuilt and the uploaded name is selected when it appears. ImageName returns the posted upload
' first, then the selected list entry.
Imports System.Web.UI.WebControls
Imports DrataVia.DataAccess
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Library
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ServerControls
Imports DrataVia.Globalization

Public Class ImagePicker
    Inherits System.Web.UI.UserControl
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Only supplies the glossary text when the markup left the validator message empty.
        If String.IsNullOrEmpty(vlimage.ErrorMessage) Then
            vlimage.ErrorMessage = MngGlossary.GetText("imagesonly")
        End If
        If Not IsPostBack Then
            LoadCombo()
        Else

            If Not ImageUploader.FileName = "" Then

                ImageUploader.Save()
                ' Forces a rebind so the saved file appears even though the list is already
                ' filled.
                LoadCombo(True)

                ' Selection happens only when an entry's text equals ImageUploader.FileName
                ' exactly; otherwise no new selection is made.
                If Not lstImages.Items.FindByText(ImageUploader.FileName) Is Nothing Then
                    lstImages.ClearSelection()
                    lstImages.Items.FindByText(ImageUploader.FileName).Selected = True
                End If
            End If
        End If

    End Sub

    Public Property DestinationPath As String
        Get
            Return ImageUploader.DestinationPath
        End Get
        Set(value As String)
            ImageUploader.DestinationPath = value
        End Set
    End Property

    Public Property MaxFileSize As Long
        Get
            Return ImageUploader.MaxFileSize
        End Get
        Set(value As Long)
            ImageUploader.MaxFileSize = value
        End Set
    End Property

    Public Property MaxWidth As Long
        Get
            Return ImageUploader.MaxWidth
        End Get
        Set(value As Long)
            ImageUploader.MaxWidth = value
        End Set
    End Property


    Public Property MaxHeight As Long
        Get
            Return ImageUploader.MaxHeight
        End Get
        Set(value As Long)
            ImageUploader.MaxHeight = value
        End Set
    End Property

    Public Property ThumbPath As String
        Get
            Return ImageUploader.ThumbPath
        End Get
        Set(value As String)
            ImageUploader.ThumbPath = value
        End Set
    End Property

    Public Property SaveAsFileName As String
        Get
            Return ImageUploader.SaveAsFileName
        End Get
        Set(value As String)
            ImageUploader.SaveAsFileName = value
        End Set
    End Property

    Public Property ThumbWidth As Long
        Get
            Return ImageUploader.ThumbWidth
        End Get
        Set(value As Long)
            ImageUploader.ThumbWidth = value
        End Set
    End Property

    Public Property ThumbHeight As Long
        Get
            Return ImageUploader.ThumbHeight
        End Get
        Set(value As Long)
            ImageUploader.ThumbHeight = value
        End Set
    End Property

    Public Property ThumbSuffix As String
        Get
            Return ImageUploader.ThumbSuffix
        End Get
        Set(value As String)
            ImageUploader.ThumbSuffix = value
        End Set
    End Property

    Public Property ThumbFileSize As Long
        Get
            Return ImageUploader.ThumbFileSize
        End Get
        Set(value As Long)
            ImageUploader.ThumbFileSize = value
        End Set
    End Property


    Public Property ImageName As String
        Get
            If Not ImageUploader.FileName = "" Then
                Return ImageUploader.FileName
            End If
            ' Index 0 is the placeholder inserted by LoadCombo, so it counts as no image chosen.
            If Not lstImages.SelectedIndex = 0 Then
                Return lstImages.SelectedValue
            End If
            Return ""
        End Get
        Set(value As String)
            ' Loads the list first so a name set before the first bind can still be found; an
            ' unknown name keeps the current selection.
            LoadCombo()
            If value = "" Then
                lstImages.ClearSelection()
                Exit Property
            End If
            If Not lstImages.Items.FindByText(value) Is Nothing Then
                lstImages.ClearSelection()
                lstImages.Items.FindByText(value).Selected = True
            End If
        End Set
    End Property


    ''' <summary>
    ''' Without ForceReload a filled list is left as is; DestinationPath always goes through
    ''' Server.MapPath here, so it is expected to be a virtual path.
    ''' </summary>
    Private Sub LoadCombo(Optional ForceReload As Boolean = False)
        If lstImages.Items.Count > 0 And ForceReload = False Then
            Exit Sub
        End If

        lstImages.DataTextField = "FILENAME"
        lstImages.DataSource = Folders.List(Server.MapPath(DestinationPath), "*.jpg;*.gif;*.png")
        lstImages.DataBind()
        lstImages.Items.Insert(0, New ListItem(Glossary.GetText("msgselect"), 0))


    End Sub

End Class
