' Runs a dialog for adding, editing or copying a portal page within an area. On the first request
' it reads the encrypted id, copyid and areaid query values into view-state properties, and the
' first two setters fill the form right away, from the stored page or from a prefixed copy of the
' source page. On OK, btnok_Click adds the current user to the readers and editors when the chosen
' groups don't already cover them. It then updates the page when PageId is nonzero and creates one
' otherwise. A successful create may copy structure or content and switches to a preview panel, an
' update closes the dialog, and failures show alerts.
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Globalization
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.Library
Imports DrataVia.ValdaRex.PortalCore.Security
Imports MngPage = DrataVia.ValdaRex.Management.PortalPage
Imports MngArea = DrataVia.ValdaRex.Management.Area
Imports PortalPage = DrataVia.ValdaRex.ValueObjects.PortalPage

Public Partial Class PageConfig
    Inherits System.Web.UI.Page

#Region " Class Properties "

    ''' <summary>
    ''' Kept in view state so it survives postbacks; 0 means no existing page, which btnok_Click
    ''' treats as a create.
    ''' </summary>
    Private Property PageId As Integer
        Get
            If ViewState("PageId") Is Nothing Then Return 0
            Return ViewState.Item("PageId")
        End Get
        Set(value As Integer)
            ViewState.Add("PageId", value)
            ' Setting the id also fills the form from the stored page, so assigning it is enough
            ' to show an existing page.
            RestoreValues()
        End Set
    End Property

    ''' <summary>
    ''' Setting a nonzero value shows the copy options and fills the form from the source page;
    ''' AddNewPage later uses it to decide whether to copy structure or content.
    ''' </summary>
    Private Property CopyPageId As Integer
        Get
            If ViewState("CopyPageId") Is Nothing Then Return 0
            Return ViewState.Item("CopyPageId")
        End Get
        Set(value As Integer)
            ViewState.Add("CopyPageId", value)
            copyoptions.Visible = True
            CopyPage()
        End Set
    End Property

    ''' <summary>
    ''' The area a new page is created in; 0 when the query value is missing.
    ''' </summary>
    Private Property AreaId As Integer
        Get
            If ViewState("AreaId") Is Nothing Then Return 0
            Return ViewState.Item("AreaId")
        End Get
        Set(value As Integer)
            ViewState.Add("AreaId", value)
        End Set
    End Property

#End Region

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Checked on every request, postbacks included.
        PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/Pages/Pages.aspx")
        If Not IsPostBack Then
            copyoptions.Visible = False

            ' The id is read before copyid, so when both are present the copy's values overwrite
            ' the form while PageId stays nonzero and OK updates the existing page.
            If String.IsNullOrEmpty(Request.Item("id")) = False Then PageId = Encryption.DecNumber(Request.Item("id"))
            If String.IsNullOrEmpty(Request.Item("copyid")) = False Then CopyPageId = Encryption.DecNumber(Request.Item("copyid"))
            If String.IsNullOrEmpty(Request.Item("areaid")) = False Then AreaId = Encryption.DecNumber(Request.Item("areaid"))
            ' Checked even when editing an existing page: without an area the dialog alerts and
            ' then closes.
            If AreaId = 0 Then
                Page.ClientScript.RegisterStartupScript(Page.GetType,
                        "Error", "alert('" & MngGlossary.GetText("errareamissing") & "');CloseAndRebind();", True)
            End If

            TrataRegionalization()
        End If

        Page.Title = String.Format(Glossary.GetText("edition"), Glossary.GetText("page").ToLower)

    End Sub

#Region " Initialisations "
    Private Sub RestoreValues()
        'Restaurar valores de la página.
        Dim p As PortalPage = MngPage.GetInfo(PageId)
        If p IsNot Nothing Then LoadPageFields(p)
    End Sub
    ''' <summary>
    ''' Fills the form with a clone of the source page, marked as a copy.
    ''' </summary>
    Private Sub CopyPage()
        Dim p As PortalPage
        p = MngPage.GetInfo(CopyPageId)
        If p IsNot Nothing Then
            Dim vo As New PortalPage
            Library.Objects.Clone(vo, p)
            ' Only the alias prefix goes through Text.ClearString; the title prefix is used as
            ' returned.
            vo.Alias = Text.ClearString(MngGlossary.GetText("copyfrom")) & vo.Alias
            ' An alias longer than 79 characters is cut to its first 80: a 95-character alias
            ' becomes 80 long, and an 80-character one is kept whole.
            If vo.Alias.Length > 79 Then
                vo.Alias = vo.Alias.Substring(0, 80)
            End If
            vo.Title = MngGlossary.GetText("copyfrom") & vo.Title
            If vo.Title.Length > 120 Then
                vo.Title = vo.Title.Substring(0, 120)
            End If
            ' Clearing the Id keeps the copy from carrying the source page's identity.
            vo.Id = Nothing
            LoadPageFields(vo)
        End If
    End Sub
    ''' <summary>
    ''' The only place the form is filled from a page object; both RestoreValues and CopyPage go
    ''' through it.
    ''' </summary>
    Private Sub LoadPageFields(ByVal PageInfo As PortalPage)
        With PageInfo
            txtalias.Text = .Alias
            txttitle.Text = .Title
            txtkeywords.Text = .Keywords
            txtmetatags.Text = .MetaTags
            readers.SelectedValues = .Readers
            editors.SelectedValues = .Editors
            chklocal.Checked = .LocalOnly

            ' For a copy this shows the source page's creator and creation time, since those were
            ' cloned.
            lblcreated.Text = String.Format(MngGlossary.GetText("created"), .Creator, .Creation)
        End With

    End Sub

    ''' <summary>
    ''' Called only on the first request; the localized texts are expected to persist across
    ''' postbacks.
    ''' </summary>
    Private Sub TrataRegionalization()
        txtalias.Attributes.Add("placeholder", MngGlossary.GetText("aliaswmk"))
        lblalias.Text = Glossary.GetText("msgalias")
        lbltitle.Text = Glossary.GetText("title")
        lblkeywords.Text = MngGlossary.GetText("keywords")
        lblmetatags.Text = MngGlossary.GetText("metatags")
        lblreaders.Text = Glossary.GetText("groupsaccess")
        lbleditors.Text = Glossary.GetText("groupsedit")
        chklocal.Text = Glossary.GetText("localonly")
        ' Formatting with an empty argument and trimming leaves just the word from the "copy"
        ' text.
        lblcopy.Text = String.Format(Glossary.GetText("copy"), "").Trim
        chkstructure.Text = MngGlossary.GetText("struct")
        chkcontent.Text = Glossary.GetText("content")

        reqalias.ErrorMessage = Glossary.GetText("required")
        reqtitle.ErrorMessage = Glossary.GetText("required")
        vlalias.ErrorMessage = MngGlossary.GetText("errformat")

        lnkpreview.Text = MngGlossary.GetText("previewpage")

        btnok.Text = Glossary.GetText("ok")
        btncancel.Value = Glossary.GetText("cancel")
        ' The two cancel buttons call different client functions: CancelEdit for the form and
        ' CloseAndRebind for the preview panel.
        btncancel.Attributes.Add("onclick", "CancelEdit();")
        btncancel2.Value = Glossary.GetText("cancel")
        btncancel2.Attributes.Add("onclick", "CloseAndRebind();")
    End Sub

#End Region

#Region " Page Add/Update "
    Protected Sub btnok_Click(ByVal sender As Object,
        ByVal e As System.EventArgs) Handles btnok.Click

        'Añadir a readers el usuario
        If readers.SelectedValues <> "" And PortalCore.Security.User.IsInRoles(readers.SelectedValues) = False Then
            ' A selection containing "[" is left as is; otherwise a selection "A" becomes "A;u"
            ' followed by the current user's id.
            If readers.SelectedValues.IndexOf("[") = -1 Then
                If readers.SelectedValues.EndsWith(";") = False Then readers.SelectedValues &= ";"
                readers.SelectedValues &= "u" & Management.Settings.CurrentUser.Id
            End If
        End If

        ' At least one editor is required; an empty selection stops here before anything is saved.
        If editors.SelectedValues.Trim = "" Then
            Page.ClientScript.RegisterStartupScript(Page.GetType,
                                                    "Error", "alert('" & MngGlossary.GetText("errnoeditor") & "');", True)
            Exit Sub
        Else
            ' Unlike the readers, the user is added to editors whether or not the selection
            ' contains "[".
            If editors.SelectedValues <> "" And PortalCore.Security.User.IsInRoles(editors.SelectedValues) = False Then
                If editors.SelectedValues.EndsWith(";") = False Then editors.SelectedValues &= ";"
                editors.SelectedValues &= "u" & Management.Settings.CurrentUser.Id
            End If
        End If

        If PageId <> 0 Then
            UpdatePage()
        Else
            AddNewPage()
        End If

    End Sub

    ''' <summary>
    ''' Copies only the form fields onto the page, so on update all other stored properties stay as
    ''' loaded.
    ''' </summary>
    Private Sub AddPageProperties(ByVal PageInfo As PortalPage)

        With PageInfo
            .Alias = txtalias.Text
            .Title = txttitle.Text
            .Keywords = txtkeywords.Text
            .MetaTags = txtmetatags.Text
            .Readers = readers.SelectedValues
            .Editors = editors.SelectedValues
            .LocalOnly = chklocal.Checked
        End With

    End Sub
    ''' <summary>
    ''' New pages always start as unpublished, non-system drafts in the area given by AreaId.
    ''' </summary>
    Private Sub AddNewPage()

        Dim DuplicatedName As Boolean = False
        Dim PageInfo As New PortalPage

        AddPageProperties(PageInfo)

        With PageInfo
            .Area = MngArea.GetInfo(AreaId)
            .Creation = Now
            .Creator = Management.Settings.CurrentUser.ToString
            .Published = False
            .Status = ValueObjects.Constants.PageStatus.Draft
            .SystemPage = False
        End With

        ' Create returns the new id; a value above 0 means success, and DuplicatedName is read
        ' afterwards to pick the alert.
        PageInfo.Id = MngPage.Create(PageInfo, DuplicatedName)

        If PageInfo.Id > 0 Then

            If CopyPageId <> 0 Then
                ' Structure alone is copied only when content is unchecked; a checked content box
                ' copies content whatever the structure box says.
                If chkstructure.Checked = True And chkcontent.Checked = False Then
                    MngPage.CopyPageStructure(CopyPageId, PageInfo.Id)
                ElseIf chkcontent.Checked = True Then
                    MngPage.CopyPageContent(CopyPageId, PageInfo.Id)
                End If
            End If
            ' After a create the dialog shows the preview instead of closing.
            OpenPreview(PageInfo.Id)

        Else
            If DuplicatedName = True Then
                Page.ClientScript.RegisterStartupScript(Page.GetType,
                                     "Error", "alert('" & MngGlossary.GetText("errduppage") & "');", True)
            Else
                Page.ClientScript.RegisterStartupScript(Page.GetType,
                                     "Error", "alert('" & String.Format(Glossary.GetText("errupdatef"), Glossary.GetText("page").ToLower) & "');", True)
            End If
        End If

    End Sub
    Private Sub UpdatePage()

        Dim DuplicatedName As Boolean = False
        Dim PageInfo As PortalPage

        ' Reloading from the store means properties the form does not edit keep their saved
        ' values.
        PageInfo = MngPage.GetInfo(PageId)
        If PageInfo Is Nothing Then
            Page.ClientScript.RegisterStartupScript(Page.GetType,
                                 "Error", "alert('" & String.Format(Glossary.GetText("errupdatef"), Glossary.GetText("page").ToLower) & "');", True)
            Exit Sub
        End If
        AddPageProperties(PageInfo)

        ' On success the parent is rebound and the dialog closed through client script.
        If MngPage.Update(PageInfo, DuplicatedName) = True Then
            Page.ClientScript.RegisterStartupScript(Page.GetType,
                                    "Close", "CloseAndRebind();", True)
        Else
            If DuplicatedName = True Then
                Page.ClientScript.RegisterStartupScript(Page.GetType,
                                     "Error", "alert('" & MngGlossary.GetText("errduppage") & "');", True)
            Else
                Page.ClientScript.RegisterStartupScript(Page.GetType,
                                     "Error", "alert('" & String.Format(Glossary.GetText("errupdatef"), Glossary.GetText("page").ToLower) & "');", True)
            End If
        End If

    End Sub
#End Region

    ''' <summary>
    ''' The parameter hides the PageId property, so the preview uses the id just created. The link
    ''' is also set so the preview can be reopened if the popup is blocked.
    ''' </summary>
    Private Sub OpenPreview(ByVal PageId As Integer)
        pnlconfig.Visible = False
        pnlpreview.Visible = True
        lnkpreview.NavigateUrl = MngPage.GetURL(PageId) & "?ACTION=" & Encryption.EncNumber(DrataVia.ValdaRex.ValueObjects.Constants.RequestType.Preview)

        ' The window name PREVIEW makes repeated previews reuse one browser window.
        Page.ClientScript.RegisterStartupScript(Page.GetType, "OpenPreview", "window.open('" & lnkpreview.NavigateUrl & "', 'PREVIEW');", True)
    End Sub

End Class
