' Imports an exported portal page from an uploaded .page file, whose text is Base64 over UTF-8
' JSON that is deserialized into an ExportedPortalPage. btnOk_Click must run first: it stores the
' imported data and chosen area in ViewState and checks that every referenced module exists. It
' then either fills an edit form for a new page or, when the area already has a page with that
' alias, shows a list so the user can choose "add new" or overwrite. Creating or updating the page
' then replaces all of the page's contents with the exported ones and opens a preview window.
Imports System.IO
Imports Newtonsoft.Json
Imports Telerik.Web.UI
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.WebControls
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Globalization
Imports DrataVia.ValdaRex.ValueObjects.Constants
Imports DrataVia.Monitoring.Constants

Partial Public Class PageImport
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' False after btnOk_Click finds no page with the imported alias, True when the user picks "add
    ''' new" although one exists; btnImport_Click reads it to decide whether to check the typed
    ''' alias again. Unset ViewState converts to False.
    ''' </summary>
    Private Property CheckIfExists As Boolean
        Get
            Return CBool(ViewState("CheckIfExists"))
        End Get
        Set(value As Boolean)
            ViewState("CheckIfExists") = value
        End Set
    End Property

    ''' <summary>
    ''' Kept in ViewState so later postbacks (btnOkUpdate_Click, UpdatePage, CreateContent) can
    ''' reuse the deserialized file; it is Nothing until btnOk_Click has read a file.
    ''' </summary>
    Private Property ImportedPage As ExportedPortalPage
        Get
            Return ViewState("ImportedPage")
        End Get
        Set(value As ExportedPortalPage)
            ViewState("ImportedPage") = value
        End Set
    End Property

    ''' <summary>
    ''' Captured from portalPicker in btnOk_Click and reused by every later alias lookup and by
    ''' CreateNewPage; unset it converts to 0.
    ''' </summary>
    Private Property SelectedArea As Integer
        Get
            Return CInt(ViewState("SelectedArea"))
        End Get
        Set(value As Integer)
            ViewState("SelectedArea") = value
        End Set
    End Property

    ''' <summary>
    ''' Control texts are set only on the first request because ViewState carries them across
    ''' postbacks; the title is set on every request.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        If Not Me.IsPostBack Then
            TrataRegionalization()
        End If

        Me.Page.Title = MngGlossary.GetText("pageimport")
    End Sub

    Private Sub TrataRegionalization()
        lblArea.Text = MngGlossary.GetText("selectarea")
        lblUpload.Text = MngGlossary.GetText("selectfile")
        btnImport.Text = String.Format(MngGlossary.GetText("import"), String.Empty)
        btnCancel.Value = MngGlossary.GetText("cancel")
        btnCancel.Attributes.Add("onclick", "CancelEdit();")
        btnCancelUpload.Value = MngGlossary.GetText("cancel")
        btnCancelUpload.Attributes.Add("onclick", "CancelEdit();")
        btnCancelUpdate.Value = MngGlossary.GetText("cancel")
        btnCancelUpdate.Attributes.Add("onclick", "CancelEdit();")
        lblAlias.Text = Glossary.GetText("msgalias", Nothing)
        lblTitle.Text = Glossary.GetText("title", Nothing)
        lblKeywords.Text = MngGlossary.GetText("keywords")
        lblMetatags.Text = MngGlossary.GetText("metatags")
        lblReaders.Text = Glossary.GetText("groupsaccess", Nothing)
        lblEditors.Text = Glossary.GetText("groupsedit", Nothing)
        chkLocal.Text = Glossary.GetText("localonly", Nothing)
        reqAlias.ErrorMessage = Glossary.GetText("required", Nothing)
        reqTitle.ErrorMessage = Glossary.GetText("required", Nothing)
        vlAlias.ErrorMessage = MngGlossary.GetText("errformat")
        fuArquivo.Localization.Cancel = Glossary.GetText("cancel", Nothing)
        fuArquivo.Localization.Remove = Glossary.GetText("remove", Nothing)
        fuArquivo.Localization.Select = Glossary.GetText("msgselect", Nothing)

        ' Limits uploads to the .page extension and makes the upload control save into the same
        ' temp folder btnOk_Click later reads from.
        fuArquivo.AllowedFileExtensions = "page;".Split(";"c)
        fuArquivo.TargetFolder = GetFilePath()
    End Sub

    Protected Sub btnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click
        ' Without an uploaded file the user gets an alert and stays on the upload panel.
        If fuArquivo.UploadedFiles.Count = 0 Then
            Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", String.Format("alert('{0}');", MngGlossary.GetText("errselectfile")), True)
            Return
        End If

        Try
            SelectedArea = portalPicker.CurrentArea
            ' Reads only the first uploaded file; malformed Base64 or JSON throws and is handled
            ' by the Catch below.
            Dim filePath As String = Path.Combine(GetFilePath(), fuArquivo.UploadedFiles(0).FileName)
            Dim JSONstring As String = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(File.ReadAllText(filePath)))
            ImportedPage = JsonConvert.DeserializeObject(Of ExportedPortalPage)(JSONstring)

            'Verifica se todos os modulos utilizados pela página existe nesse portal
            Dim allModulesExists As Boolean = True
            Dim moduleNotFound As Integer = 0
            ' Only the first missing module id is remembered, e.g. modules 4, 9 and 12 with 9 and
            ' 12 missing report 9.
            For Each moduleid As Integer In ImportedPage.ContentConfigList.Select(Function(x) x.ContentInfo.ModuleId)
                If Management.Modules.GetInfo(moduleid) Is Nothing Then
                    If allModulesExists Then
                        allModulesExists = False
                        moduleNotFound = moduleid
                    End If
                End If
            Next

            If Not allModulesExists Then
                Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", String.Format("alert('{0}');CancelEdit();",
                        String.Format(MngGlossary.GetText("errmodulenotfound"), moduleNotFound)), True)
                Return
            End If

            ' The alias lookup is scoped to the selected area and decides the path: no match goes
            ' straight to the prefilled form, a match asks the user first.
            Dim pageInfo As ValueObjects.PortalPage = Management.PortalPage.GetPagebyAlias(SelectedArea, ImportedPage.Alias)
            If pageInfo Is Nothing Then
                CheckIfExists = False
                AddNewPage()
            Else
                LoadUpdate(pageInfo)
            End If

        Catch ex As Exception

            ' Any failure reading, decoding, deserializing or looking up is logged as an
            ' application error, then the user is alerted and CancelEdit runs on the client.
            Monitoring.Events.Raise(EventTypes.Error, "Lorvavex.PageImport", ex.ToString(), EventCodes.ApplicationError, Nothing)
            Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Lorvavex.PageImport", "alert('" + MngGlossary.GetText("pageexporterror") + "');CancelEdit();", True)

        End Try
    End Sub

    Protected Sub btnOkUpdate_Click(sender As Object, e As EventArgs) Handles btnOkUpdate.Click
        ' Index 0 is the "add new page" item inserted by LoadUpdate; choosing it sets
        ' CheckIfExists so the import is refused if the alias is still taken.
        If lstPages.SelectedIndex = 0 Then
            CheckIfExists = True
            AddNewPage()
        Else
            UpdatePage()
        End If
    End Sub

    Protected Sub btnImport_Click(sender As Object, e As EventArgs) Handles btnImport.Click
        ' When the flag is set, the alias typed in the form is looked up again in the selected
        ' area before anything is created.
        If CheckIfExists Then
            Dim pageInfo As ValueObjects.PortalPage = Management.PortalPage.GetPagebyAlias(SelectedArea, txtAlias.Text)
            If Not pageInfo Is Nothing Then
                Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & MngGlossary.GetText("errpageexists") & "');", True)
                Return
            End If
        End If

        CreateNewPage()
    End Sub

    Private Function GetFilePath() As String
        ' The folder is created on demand, since both the upload setup and btnOk_Click depend on
        ' it existing.
        Dim filepath As String = Path.Combine(Management.Portal.GetPhysicalPath(-1), "Pages\ImportTemp\")
        If Not Directory.Exists(filepath) Then
            Directory.CreateDirectory(filepath)
        End If

        Return filepath
    End Function

    ''' <summary>
    ''' The list holds the single page found by alias, preceded by the "add new page" entry with
    ''' value "0".
    ''' </summary>
    Private Sub LoadUpdate(ByVal pageInfo As ValueObjects.PortalPage)
        pnlUpload.Visible = False
        pnlUpdate.Visible = True
        lblUpdate.Text = MngGlossary.GetText("selpagefromlist")
        lstPages.DataTextField = "Alias"
        lstPages.DataValueField = "Id"
        lstPages.DataSource = New List(Of ValueObjects.PortalPage) From {pageInfo}
        lstPages.DataBind()
        lstPages.Items.Insert(0, New ListItem(MngGlossary.GetText("addnewpage"), "0"))
    End Sub

    ''' <summary>
    ''' Prefills the form from the imported data so the user can change alias, title and groups
    ''' before btnImport_Click creates the page.
    ''' </summary>
    Private Sub AddNewPage()
        pnlUpload.Visible = False
        pnlUpdate.Visible = False
        pnlImport.Visible = True
        With ImportedPage
            txtAlias.Text = .Alias
            txTtitle.Text = .Title
            txtKeywords.Text = .Keywords
            txtMetatags.Text = .MetaTags
            Readers.SelectedValues = .Readers
            Editors.SelectedValues = .Editors
            chkLocal.Checked = .LocalOnly
        End With
    End Sub

    ''' <summary>
    ''' Values come from the form rather than ImportedPage, so the user's edits are what gets saved;
    ''' the page starts unpublished with status Alteracao.
    ''' </summary>
    Private Sub CreateNewPage()
        Dim pageInfo As ValueObjects.PortalPage
        pageInfo = New ValueObjects.PortalPage
        With pageInfo
            .Alias = txtAlias.Text
            .Title = txTtitle.Text
            .Keywords = txtKeywords.Text
            .MetaTags = txtMetatags.Text
            .Readers = Readers.SelectedValues
            .Editors = Editors.SelectedValues
            .LocalOnly = chkLocal.Checked
            .Status = PageStatus.Alteracao
            .SystemPage = False
            .Area = Management.Area.GetInfo(SelectedArea)
            .Creation = Now
            .Creator = Management.Settings.CurrentUser.ToString
            .Published = False
            ' Create returns the new page id, which CreateContent and OpenPreview need.
            .Id = Management.PortalPage.Create(pageInfo, False)
        End With

        CreateContent(pageInfo.Id)
        OpenPreview(pageInfo.Id)
    End Sub

    Private Sub UpdatePage()
        ' The page to overwrite is looked up again by the imported alias instead of the list
        ' selection, and its fields are taken from ImportedPage, not from the form.
        Dim pageInfo As ValueObjects.PortalPage = Management.PortalPage.GetPagebyAlias(SelectedArea, ImportedPage.Alias)
        pageInfo.Alias = ImportedPage.Alias
        pageInfo.Title = ImportedPage.Title
        pageInfo.Keywords = ImportedPage.Keywords
        pageInfo.MetaTags = ImportedPage.MetaTags
        pageInfo.Readers = ImportedPage.Readers
        pageInfo.Editors = ImportedPage.Editors
        pageInfo.LocalOnly = ImportedPage.LocalOnly
        pageInfo.Status = PageStatus.Alteracao
        pageInfo.Published = False
        Management.PortalPage.Update(pageInfo)
        CreateContent(pageInfo.Id)
        OpenPreview(pageInfo.Id)
    End Sub

    ''' <summary>
    ''' Existing contents and their configs are deleted first, so the page ends up with exactly one
    ''' new content per exported config.
    ''' </summary>
    Private Sub CreateContent(pageId As Integer)
        'APAGA TODOS OS CONTEUDOS QUE EXISTIREM NESSE PAGE
        Dim contents As List(Of ValueObjects.Content) = Management.Content.List(pageId)
        For Each c As ValueObjects.Content In contents
            Management.Content.Delete(c.Id)
            Management.Content.Config.Delete(c.Id)
        Next

        'ADICIONA OS CONTEUDOS CONFIG
        For Each conf As ContentConfig In ImportedPage.ContentConfigList
            Dim contentInfo As New ValueObjects.Content With {.ModuleId = conf.ContentInfo.ModuleId,
                                                 .PageId = pageId,
                                                 .Published = False}

            ' Each new content is created unpublished on the target page, and its new id is needed
            ' by the config below.
            contentInfo.Id = Management.Content.Create(contentInfo)

            Dim confInfo As New ContentConfig
            ' The reassignments come after Clone so the new content and its id take the place of
            ' those copied from the exported config.
            Library.Objects.Clone(confInfo, conf)
            confInfo.ContentInfo = contentInfo
            confInfo.ContentId = contentInfo.Id
            Management.Content.Config.Create(confInfo)
        Next
    End Sub

    Private Sub OpenPreview(pageId As Integer)
        Dim pageUrl = Management.PortalPage.GetURL(pageId)
        ' Appends the encrypted Preview request type as the ACTION parameter, then opens the page
        ' in a window named PREVIEW and calls CancelEdit on the client.
        pageUrl += "?ACTION=" + Encryption.EncNumber(CInt(RequestType.Preview))

        Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "OpenPreview", "window.open('" + pageUrl + "', 'PREVIEW');CancelEdit();", True)
    End Sub
End Class
