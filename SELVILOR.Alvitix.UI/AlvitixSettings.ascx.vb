' Lets a user edit a form's settings in a user control. On the first request it does four things
' in order: it reads the area and form ids from the query string into ViewState, fills the
' template drop-down from the .ascx files in a templates folder, copies the stored form's values
' into the fields, and applies glossary texts to the labels. On OK it writes the validated input
' onto the stored form, or onto a new form with creation defaults. It then creates or updates the
' form through Management.Form and raises Saved with the result.
Imports SELVILOR.Alvitix.Objects
Imports SELVILOR.Alvitix.Management
Imports DrataVia.Library.Encryption
Imports DrataVia.Globalization
Imports DrataVia.AccessManagement

Partial Class AlvitixSettings
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Raised only after a create or update has run in btnok_Click.
    ''' </summary>
    Public Event Saved As EventHandler(Of FormSettingsSavedArgs)

#Region "Properties"

    ''' <summary>
    ''' Kept in ViewState so it survives postbacks, and reads 0 when never set.
    ''' </summary>
    Public Property AreaId As Integer
        Get
            If ViewState("AreaId") Is Nothing Then
                Return 0
            Else
                Return ViewState("AreaId")
            End If
        End Get
        Set(value As Integer)
            ViewState.Add("AreaId", value)
        End Set
    End Property

    ''' <summary>
    ''' A value of 0 means a new form: RestoreValues skips loading and btnok_Click creates one.
    ''' After a create this holds the new id, so a second click updates instead of creating again.
    ''' </summary>
    Public Property FormId As Integer
        Get
            If ViewState("FormId") Is Nothing Then
                Return 0
            Else
                Return ViewState("FormId")
            End If
        End Get
        Set(value As Integer)
            ViewState.Add("FormId", value)
        End Set
    End Property

    Private Sub LoadTemplateFiles()
        Dim baseFolder As String = Server.MapPath("/WFContent/Alvitix/Templates")
        ' Creating the folder when it is missing lets GetFiles return an empty list on a fresh
        ' site.
        If Not IO.Directory.Exists(baseFolder) Then IO.Directory.CreateDirectory(baseFolder)
        Dim fileList As String() = IO.Directory.GetFiles(baseFolder)

        ddlTemplateFile.ClearSelection()
        ddlTemplateFile.Items.Clear()
        Dim items As New List(Of ListItem)
        If fileList IsNot Nothing Then
            For i = 0 To fileList.Length - 1
                ' Keeps the text after the last backslash, so "...\Templates\Basic.ascx" becomes
                ' an item shown as "Basic" with value "Basic.ascx".
                Dim filename As String = fileList(i).Substring(fileList(i).LastIndexOf("\"c) + 1)
                If filename.ToUpperInvariant.EndsWith(".ASCX") Then
                    filename = filename.Substring(0, filename.LastIndexOf("."c))
                    items.Add(New ListItem(filename, filename & ".ascx"))
                End If
            Next

            ' Items are sorted by display text; the Select call passes each item through
            ' unchanged.
            ddlTemplateFile.Items.AddRange(items.OrderBy(Function(l) l.Text).
                                           Select(Function(l) l).ToArray)
        End If

        ' A "select" prompt is added only when there is a choice to make. With exactly one
        ' template the section stays hidden and that item remains selected, so it is what gets
        ' saved.
        If ddlTemplateFile.Items.Count > 1 Then
            phTemplateFile.Visible = True
            ddlTemplateFile.Items.Insert(0, New ListItem(Glossary.GetText("msgselect", Nothing), ""))
        Else
            phTemplateFile.Visible = False
        End If
    End Sub

#End Region

#Region "Page"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            ' These ids are read only on the first request; postbacks rely on the ViewState
            ' copies.
            If Not String.IsNullOrWhiteSpace(Request("AREAID")) Then
                AreaId = DecNumber(Request("AREAID"))
            End If
            If Not String.IsNullOrWhiteSpace(Request("formid")) Then
                FormId = DecNumber(Request("formid"))
            End If

            ' Must run before RestoreValues, otherwise FindByValue cannot find the stored template
            ' to select it.
            LoadTemplateFiles()

            RestoreValues()
            TrataRegionalization()
        End If
    End Sub

#End Region

#Region "Form"

    Private Sub TrataRegionalization()
        litTitle.Text = MngGlossary.GetText("forms")
        lbltitulo.Text = MngGlossary.GetText("title")
        lblapelido.Text = MngGlossary.GetText("formalias")
        chkCompatible.Text = MngGlossary.GetText("formcompatibility")
        lblTemplateFile.Text = MngGlossary.GetText("templatename")
        reqTemplate.Text = MngGlossary.GetText("reqtemplate")

        obrtitulo.ErrorMessage = Glossary.GetText("required", Nothing)
        obrapelido.ErrorMessage = Glossary.GetText("required", Nothing)
        btnok.Text = Glossary.GetText("ok", Nothing)
    End Sub

    Private Sub RestoreValues()
        ' The Integer id is converted to Boolean, so any nonzero id loads the form and 0 skips
        ' loading.
        If FormId Then

            Dim frm As Objects.Form = Management.Form.GetInfo(FormId)

            If frm IsNot Nothing Then
                With frm
                    txttitulo.Text = .Title
                    txtapelido.Text = .TableName
                    ' If the stored template file is no longer in the folder, the drop-down keeps
                    ' its current selection.
                    Dim li As ListItem = ddlTemplateFile.Items.FindByValue(.TemplateFile)
                    If li IsNot Nothing Then
                        ddlTemplateFile.ClearSelection()
                        li.Selected = True
                    End If
                    chkCompatible.Checked = .CompatibleFormat
                End With
                ' Once a form has a publish date, its alias and compatibility setting can no
                ' longer be edited here.
                If frm.PublishDate.HasValue Then
                    txtapelido.Enabled = False
                    chkCompatible.Enabled = False
                End If
            End If
        End If
    End Sub

    Protected Sub btnok_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnok.Click
        If Page.IsValid AndAlso Not String.IsNullOrWhiteSpace(txtapelido.Text) Then
            Dim frm As Objects.Form = Management.Form.GetInfo(FormId)
            ' A form that is not found becomes a new one with Id 0, which triggers the
            ' creation-only defaults below.
            If frm Is Nothing Then frm = New Objects.Form
            With frm
                ' Area, creator, release number 1 with the form's GUID as identifier, and the
                ' compatibility flag are set only at creation. Later saves leave these values
                ' unchanged.
                If .Id = 0 Then
                    .AreaId = Me.AreaId
                    .CreateDate = Now
                    .CreatorId = AdvancedManagement.UserInfoManager.CurrentUser.Id
                    .ReleaseIdentifier = .GUID
                    .ReleaseNumber = 1
                    .CompatibleFormat = chkCompatible.Checked
                End If
                .IsEditing = True
                .EditorId = AdvancedManagement.UserInfoManager.CurrentUser.Id
                .TableName = txtapelido.Text
                .TemplateFile = ddlTemplateFile.SelectedValue
                .Title = txttitulo.Text
                .AttachToUser = False
                .MobileEnabled = True
                .ReadOnly = False
            End With
            If frm.Id = 0 Then
                ' FormId is read back from frm.Id after Create, so Create must assign the id. The
                ' id is also stored in Session under "FormId".
                Management.Form.Create(frm, True)
                FormId = frm.Id
                Session("FormId") = FormId
            Else
                Management.Form.Update(frm)
            End If
            RaiseEvent Saved(Me, New FormSettingsSavedArgs(frm))
        End If
    End Sub


    ''' <summary>
    ''' Passes the saved form to Saved handlers.
    ''' </summary>
    Public Class FormSettingsSavedArgs
        Inherits EventArgs

        Public Sub New(ByVal form As Objects.Form)
            _Form = form
        End Sub

        Public ReadOnly Property Form As Objects.Form
    End Class

#End Region

End Class
