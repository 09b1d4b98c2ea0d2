' Lets a user either upload a file into a destination folder or pick a file already there from a
' drop-down list. The list is filled by Folders.List from the destination folder and a
' semicolon-separated extension filter, and a placeholder item is inserted at index 0. On
' postback, Page_Load saves an upload whose extension passes CheckFileExt, reloads the list and
' selects the new file; a rejected upload records a glossary error text instead. The folder and
' the filter are kept in ViewState, and when no filter is set it is built from the readers in
' settings that allow upload. Filename reports the upload first, then the list selection, and
' returns empty whenever an error was recorded.
Imports System.Web.UI.WebControls
Imports DrataVia.DataAccess
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Library
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.Globalization
Public Class FilePicker
    Inherits System.Web.UI.UserControl

    Private _ErrorMessage As String = ""

    ''' <summary>
    ''' With nothing stored, the area path of the current page is recomputed on every read rather
    ''' than cached.
    ''' </summary>
    Public Property DestinationPath As String
        Get
            If ViewState("DestinationPath") Is Nothing Then
                Return Management.Area.GetPhysicalPath(Management.Settings.Request.CurrentPage.Area.Id)
            Else
                Return CStr(ViewState("DestinationPath"))
            End If
        End Get

        Set(value As String)
            ViewState.Add("DestinationPath", value)
        End Set
    End Property

    ''' <summary>
    ''' Setting a value calls LoadCombo, which only binds while the list is empty, so an already
    ''' filled list keeps its old items.
    ''' </summary>
    Public Property Extentions() As String
        Get
            If ViewState("Extentions") Is Nothing Then
                GetDefaultExtentions()
            End If
            Return CStr(ViewState("Extentions"))
        End Get

        Set(value As String)
            ViewState.Add("Extentions", value)
            LoadCombo()
        End Set
    End Property

    Public ReadOnly Property ErrorMessage
        Get
            Return _ErrorMessage
        End Get
    End Property

    ''' <summary>
    ''' Order of precedence: a recorded error gives "", then the posted upload with any client path
    ''' stripped, then the list selection unless it is the placeholder at index 0.
    ''' </summary>
    Public Property Filename As String
        Get
            If Not _ErrorMessage = "" Then
                Return ""
            End If
            If Not fileuploader.FileName = "" Then
                Return System.IO.Path.GetFileName(fileuploader.FileName)
            End If
            If Not lstfiles.SelectedIndex = 0 Then
                Return lstfiles.SelectedValue
            End If
            Return ""
        End Get
        Set(value As String)
            ' The list is loaded first so FindByText has items to match; a name not in the list
            ' leaves the current selection untouched.
            LoadCombo()
            If value = "" Then
                lstfiles.ClearSelection()
                Exit Property
            End If
            If Not lstfiles.Items.FindByText(value) Is Nothing Then
                lstfiles.ClearSelection()
                lstfiles.Items.FindByText(value).Selected = True
            End If
        End Set
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not IsPostBack Then
            LoadCombo()
        Else
            If Not fileuploader.FileName = "" Then
                Dim uploadName As String = System.IO.Path.GetFileName(fileuploader.FileName)
                If Not uploadName = "" AndAlso CheckFileExt(uploadName) Then
                    ' The name is appended directly, so DestinationPath must end with a separator,
                    ' e.g. "C:\docs\" & "a.pdf".
                    fileuploader.SaveAs(DestinationPath & uploadName)
                    ' ForceReload is needed because the list is already filled and would otherwise
                    ' not show the new file.
                    LoadCombo(True)
                    If Not lstfiles.Items.FindByText(uploadName) Is Nothing Then
                        lstfiles.ClearSelection()
                        lstfiles.Items.FindByText(uploadName).Selected = True
                    End If
                Else
                    _ErrorMessage = MngGlossary.GetText("errfiletype")
                End If
            End If

        End If

    End Sub

    Private Function CheckFileExt(Filename As String) As Boolean

        ' "*.*" accepts any name and an empty list accepts none. A single "*.pdf" checks for ".pdf", ignoring
        ' case.
        If Extentions = "*.*" Then
            Return True
        End If
        If Extentions = "" Then
            Return False
        End If

        ' For "*.pdf;*.doc" the split branch runs, and "report.DOC" matches the second entry
        ' because the comparison ignores case.
        If Extentions.IndexOf(";") = -1 Then ' es un único tipo
            If Filename.EndsWith("." & Extentions.Replace("*.", ""), StringComparison.OrdinalIgnoreCase) Then
                Return True
            Else
                Return False
            End If
        Else
            Dim Exts() As String = Extentions.Split(";")
            For x As Int16 = 0 To UBound(Exts)
                ' Skips the empty entry left by a trailing ";", so "*.pdf;" still behaves like
                ' "*.pdf".
                If Not Exts(x) = "" Then
                    If Filename.EndsWith("." & Exts(x).Replace("*.", ""), StringComparison.OrdinalIgnoreCase) Then
                        Return True
                    End If
                End If
            Next
            Return False
        End If

    End Function

    Private Sub LoadCombo(Optional ForceReload As Boolean = False)

        If lstfiles.Items.Count > 0 And ForceReload = False Then
            Exit Sub
        End If
        ' With no extensions, the list stays empty and CheckFileExt rejects every upload.
        If Not Extentions = "" Then

            lstfiles.DataTextField = "FILENAME"
            ' A path without a backslash is taken as virtual and mapped; the physical result is
            ' written back to ViewState, so later reads skip the mapping.
            If DestinationPath.IndexOf("\") = -1 Then
                DestinationPath = Server.MapPath(DestinationPath)
            End If
            lstfiles.DataSource = Folders.List(DestinationPath, Extentions)
            lstfiles.DataBind()
            ' The placeholder has value 0 and sits at index 0, which the Filename getter treats as
            ' no selection.
            lstfiles.Items.Insert(0, New ListItem(Glossary.GetText("msgselect"), 0))
        End If
    End Sub

    ''' <summary>
    ''' Builds "*.ext1;*.ext2" from readers with AllowUpload; the local Extentions hides the
    ''' property, so ViewState is written without calling LoadCombo, and if no reader allows upload
    ''' the stored filter is "".
    ''' </summary>
    Private Sub GetDefaultExtentions()

        Dim readers As Dictionary(Of String, Reader) = Management.Settings.Readers.GetReaders
        Dim tmp As String
        Dim Extentions As String = ""
        For Each tmp In readers.Keys
            If readers(tmp).AllowUpload Then
                If Not Extentions = "" Then
                    Extentions &= ";"
                End If
                Extentions &= "*." & readers(tmp).Extention
            End If
        Next

        ViewState.Add("Extentions", Extentions)

    End Sub



End Class
