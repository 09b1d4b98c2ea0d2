' Drives a two-step admin page, built on a Telerik tab strip, that creates or edits a gallery and
' then manages its items. The first step stores the description and folder path, creates the
' gallery's folder and saves its record. The second step uploads images, videos or PowerPoint
' decks, whose slides Aspose.Slides renders into one JPG item each. The working gallery, the item
' being edited and the page mode sit in view state between postbacks. File writes and deletions
' use the gallery's mapped folder, and every saved file gets a matching file in its "thumbs"
' subfolder.
Imports System.Globalization
Imports DrataVia.Library
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.ValdaRex.UI
Imports MngGlossary = DrataVia.ValdaRex.BaseModules.Management.MngGlossary
Imports DrataVia.Library.Imaging
Imports DrataVia.Globalization

Imports Telerik.Web.UI
Imports DrataVia.ValdaRex.BaseModules.ValueObjects
Imports System.Drawing
Imports Aspose.Slides

''' <summary>
''' The edit window is driven by client functions CancelEdit and CloseAndRebind, which the page
''' registers as startup scripts when it finishes.
''' </summary>
Public Class GalleryEdit : Inherits System.Web.UI.Page

    ''' <summary>
    ''' True while a new gallery is going through the wizard; it defaults to False when absent from
    ''' view state.
    ''' </summary>
    Private Property InsertMode() As Boolean
        Get
            If Me.ViewState("InsertMode") Is Nothing Then Return False
            Return CType(Me.ViewState("InsertMode"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me.ViewState.Add("InsertMode", value)
        End Set
    End Property

    ''' <summary>
    ''' Defaults to 0 when view state holds no value.
    ''' </summary>
    Private Property GalleryItemId() As Integer
        Get
            If Me.ViewState("GalleryItemId") Is Nothing Then Return 0
            Return CType(Me.ViewState("GalleryItemId"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me.ViewState.Add("GalleryItemId", value)
        End Set
    End Property

    ''' <summary>
    ''' Area the gallery belongs to, taken from the decrypted "AreaId" query value on first load. It
    ''' scopes folder paths in CheckFolder and MoveConteudo, and it is copied onto the gallery when
    ''' saved.
    ''' </summary>
    Private Property AreaId() As Integer
        Get
            If Me.ViewState("AreaId") Is Nothing Then Return 0
            Return CType(Me.ViewState("AreaId"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me.ViewState.Add("AreaId", value)
        End Set
    End Property

    ''' <summary>
    ''' Defaults to -1 rather than 0 when view state holds no value.
    ''' </summary>
    Private Property ItemIndex() As Integer
        Get
            If Me.ViewState("ItemIndex") Is Nothing Then Return -1
            Return CType(Me.ViewState("ItemIndex"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me.ViewState.Add("ItemIndex", value)
        End Set
    End Property

    ''' <summary>
    ''' Working copy of the gallery, kept in view state so later postbacks can update it without
    ''' reloading; this requires Gallery to be serializable. It stays Nothing until a gallery is
    ''' loaded or the first wizard step creates one.
    ''' </summary>
    Private Property MyGallery() As Gallery
        Get
            Return CType(Me.ViewState("MyGallery"), Gallery)
        End Get
        Set(ByVal value As Gallery)
            Me.ViewState.Add("MyGallery", value)
        End Set
    End Property

    ''' <summary>
    ''' Item currently being added or edited. Nothing means the next save creates a new item, and a
    ''' value means the next save updates that item.
    ''' </summary>
    Private Property MyItem() As GalleryItem
        Get
            Return CType(Me.ViewState("MyItem"), GalleryItem)
        End Get
        Set(ByVal value As GalleryItem)
            Me.ViewState.Add("MyItem", value)
        End Set
    End Property

    ''' <summary>
    ''' On first load, the page checks the license and admin access, then chooses edit or insert
    ''' mode from the encrypted "ID" query value.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not IsPostBack Then

            ' Without the gallery feature license, a warning event is raised and the user is sent
            ' to the access-denied page before any gallery data is read.
            If Not (SELVILOR.License.Manager.IsFeatureLicensed("71908ACA-C577-4d9d-867C-740DB6BD5384")) Then
                Monitoring.Events.Raise(Monitoring.EventTypes.Warning, "Gallery Runtime", "License not found for gallery module", CType(107000, Monitoring.EventCodes), Nothing)
                Response.Redirect(ValdaRex.Management.Settings.AppSettings.Paths.Root & "AccessDenied.htm")
                Return
            End If

            PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/Modules/Gallery/Galleries.aspx")
            TrataRegionalization()
            ' An "ID" value is decrypted to a gallery id. If RecuperaGaleria cannot load that
            ' gallery, it switches back to insert mode itself.
            If (Request.Item("ID") <> "") Then
                Me.InsertMode = False
                Me.RecuperaGaleria(Encryption.DecNumber(Request.Item("ID")))
            Else
                Me.InsertMode = True
                Me.InicializaGaleria()
            End If

            ' AreaId is set after InicializaGaleria; the mode setup does not use it, and only
            ' later saves and folder checks do.
            If (Request.Item("AreaId") <> "") Then
                Me.AreaId = Encryption.DecNumber(Request.Item("AreaId"))
            End If
        Else
            ' Postbacks add, change and delete galleries and items, so the access check runs on
            ' them too.
            PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/Modules/Gallery/Galleries.aspx")
        End If
        ' Disables browser caching so reopening the window always shows current gallery data.
        Response.Expires = 0
        Response.Cache.SetCacheability(System.Web.HttpCacheability.NoCache)
        Me.Header.Title = MngGlossary.GetText("gallery")
    End Sub

    ''' <summary>
    ''' Validates the uploaded file name against the allowed extensions.
    ''' </summary>
    Protected Sub valFileFormat_Validate(sender As Object, e As System.Web.UI.WebControls.ServerValidateEventArgs)

        Dim validFileName = uplGalleryItem.FileName

        ' GetExtension returns Nothing for a Nothing name, and appending String.Empty turns that
        ' into "" so the StartsWith calls below cannot fail.
        Dim ext As String = System.IO.Path.GetExtension(validFileName).ToLowerInvariant() & String.Empty

        ' Any extension starting with .ppt or .pps passes here, including .pptx and .ppsx;
        ' HandlePowerpoint later decides which reader applies.
        If (ext.StartsWith(".ppt") Or ext.StartsWith(".pps")) Then

            'Does nothing - allow to continue processing

        ElseIf Not (String.IsNullOrEmpty(validFileName)) Then

            ' An empty file name skips both checks and stays valid. This lets an existing item be
            ' edited without a new upload, while the obrItem validator decides whether a file is
            ' required.
            If Not (ValdaRex.Management.Settings.Readers.IsExtentionValid(validFileName)) Then
                e.IsValid = False
                valFileFormat.ErrorMessage = MngGlossary.GetText("filenotallowed")
                Exit Sub
            End If

            ' Besides the site-wide allowed list, the file must be one of these image or video
            ' types; for example, ".bmp" fails here even if the site allows it.
            If (Not ext.Equals(".jpg") AndAlso Not ext.Equals(".jpeg") AndAlso Not ext.Equals(".png") AndAlso Not ext.Equals(".gif") AndAlso Not ext.Equals(".mp4") AndAlso Not ext.Equals(".mp4") AndAlso Not ext.Equals(".wmv") AndAlso Not ext.Equals(".mpeg") AndAlso Not ext.Equals(".avi") AndAlso Not ext.Equals(".mpg")) Then
                e.IsValid = False
                valFileFormat.ErrorMessage = MngGlossary.GetText("filenotimage")
            End If

        End If

    End Sub

    ''' <summary>
    ''' Fills labels, buttons, validator messages and grid texts from the glossaries.
    ''' </summary>
    Private Sub TrataRegionalization()

        Me.PainelTabs.Tabs(0).Text = MngGlossary.GetText("gallery")
        Me.PainelTabs.Tabs(1).Text = MngGlossary.GetText("galleryitems")

        Me.btnNextStepImagem.Text = MngGlossary.GetText("items")
        Me.btnBackStepGaleria.Text = MngGlossary.GetText("configuration")
        Me.btnAdicionarItem.Text = MngGlossary.GetText("add")
        Me.btnNewItem.Text = MngGlossary.GetText("add")
        Me.btnConfirmar.Text = MngGlossary.GetText("confirm")
        Me.btnConcluir.Text = MngGlossary.GetText("finish")
        Me.btnCancelar.Text = Glossary.GetText("cancel", Nothing)
        Me.btnCancelarEdicaoItem.Text = Glossary.GetText("cancel", Nothing)

        Me.lblItem.Text = MngGlossary.GetText("file")
        Me.lblTitulo.Text = Glossary.GetText("title", Nothing)
        Me.lblGaleria.Text = Glossary.GetText("title", Nothing)
        Me.lblOrdem.Text = MngGlossary.GetText("order")
        Me.lblDescricao.Text = MngGlossary.GetText("description")
        Me.lblGalleryPath.Text = MngGlossary.GetText("path")

        Me.obrOrdem.ErrorMessage = Glossary.GetText("required", Nothing) & " : " & MngGlossary.GetText("order")
        Me.obrTituloGaleria.ErrorMessage = Glossary.GetText("required", Nothing) & " : " & Glossary.GetText("title", Nothing)
        Me.obrItem.ErrorMessage = Glossary.GetText("required", Nothing) & " : " & MngGlossary.GetText("file")
        Me.obrGalleryPath.ErrorMessage = Glossary.GetText("required", Nothing) & " : " & MngGlossary.GetText("path")
        Me.vlOrdem.ErrorMessage = Glossary.GetText("errnumber", Nothing)

        ' alt PT: colocar a configuração de regionalização relacionada as imagens da galeria
        gridImagem.PagerStyle.PagerTextFormat = ValdaRex.Management.MngGlossary.GetText("pagertext")
        gridImagem.SortingSettings.SortToolTip = ValdaRex.Management.MngGlossary.GetText("clicksort")
        ' The "errnotfoundm" text is a format string whose placeholder receives the lowercase word
        ' for "item".
        gridImagem.MasterTableView.NoMasterRecordsText = String.Format(Glossary.GetText("errnotfoundm", Nothing), MngGlossary.GetText("item").ToLower)
        ' Column positions 3 and 4 must match the column order defined for gridImagem in the page
        ' markup.
        gridImagem.Columns(3).HeaderText = MngGlossary.GetText("order")
        gridImagem.Columns(4).HeaderText = Glossary.GetText("title", Nothing)

    End Sub

    ''' <summary>
    ''' In insert mode the gallery is already saved once the first step has run, so cancelling
    ''' removes its record and, if a path was set, its folder too.
    ''' </summary>
    Protected Sub btnCancelar_click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancelar.Click

        If Me.InsertMode AndAlso Not (Me.MyGallery Is Nothing) AndAlso Me.MyGallery.Id > 0 Then
            Management.Gallery.Delete(Me.MyGallery.Id)
            If Me.MyGallery.Path.Trim() <> "" Then Library.Folders.Delete(Server.MapPath(ValdaRex.BaseModules.Management.Gallery.GetPath(Me.MyGallery)), Nothing)
        End If

        btnAdicionarItem.Enabled = True
        btnAdicionarItem.Visible = True

        ' Hands control to the client-side CancelEdit function, which closes the edit window.
        ClientScript.RegisterStartupScript(Page.GetType(), "CloseWindow", "CancelEdit();", True)

    End Sub

    ''' <summary>
    ''' Both finish buttons save the gallery and close the window through CloseAndRebind.
    ''' </summary>
    Protected Sub btnConcluir_Click(sender As Object, e As EventArgs) Handles btnConcluir.Click

        Me.UpdateGalleryInfo(True)

    End Sub

    Protected Sub btnConfirmar_Click(sender As Object, e As EventArgs) Handles btnConfirmar.Click

        Me.UpdateGalleryInfo(True)

    End Sub

    ''' <summary>
    ''' Tab 0 shows the gallery settings and any other index shows the items.
    ''' </summary>
    Private Sub PainelTabs_TabClick(sender As Object, e As Telerik.Web.UI.RadTabStripEventArgs) Handles PainelTabs.TabClick

        Me.ToggleEditMode(CType(e.Tab, ControlItem).Index)

    End Sub

#Region " Métodos da página "

    ''' <summary>
    ''' Recupera a galeria com o Id especificado
    ''' </summary>
    ''' <param name="GalleryId">Parâmetro que indica o Id da galeria</param>
    ''' <remarks>
    ''' </remarks>
    Private Sub RecuperaGaleria(ByVal GalleryId As Integer)

        ' An id of 0 or less leaves MyGallery as Nothing, which puts the page into insert mode.
        If (GalleryId > 0) Then Me.MyGallery = Management.Gallery.GetInfo(GalleryId, True)

        If (Me.MyGallery Is Nothing OrElse Me.MyGallery.Id < 1) Then
            Me.InsertMode = True
        End If

        Me.InicializaGaleria()

    End Sub

#End Region

#Region " Métodos Auxiliares "

    ''' <summary>
    ''' Inicializa dados na tela
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Private Sub InicializaGaleria()

        ' Insert mode hides the tab strip so the user can only move between steps with the wizard
        ' buttons, starting on the settings step.
        If Me.InsertMode = True Then

            Me.PainelTabs.Visible = False
            Me.btnConfirmar.Visible = False
            Me.PainelTabs.SelectedIndex = 0
            ToggleEditMode(0)

        Else

            ' In edit mode the gallery already exists, so the tabs take over navigation and the
            ' wizard buttons are hidden.
            Me.PainelTabs.Visible = True
            Me.btnConfirmar.Visible = True

            Me.btnNextStepImagem.Visible = False
            Me.btnBackStepGaleria.Visible = False
            Me.btnConcluir.Visible = False

            Me.txtGaleria.Text = Me.MyGallery.Description
            Me.txtGalleryPath.Text = Me.MyGallery.Path

            ' Binds the items already held by MyGallery without querying the store again.
            Me.RefreshGridItems(False)

            Me.Tabs.CssClass = "TabsBorder"

            Me.PainelTabs.SelectedIndex = 1
            Me.ToggleEditMode(1)

        End If

    End Sub

    ''' <summary>
    ''' Alterna modo de edição das tabs (ativadas/desativadas)
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Private Sub ToggleEditMode(TabIndex As Integer)

        Dim isEditMode As Boolean

        ' Each tab uses its own validation group, so the summary only reports errors from the
        ' visible form.
        If TabIndex = 0 Then
            isEditMode = True
            Tabs.SelectedIndex = 0
            Me.vsuGeral.ValidationGroup = "Galeria"
        Else
            isEditMode = False
            Tabs.SelectedIndex = 1
            Me.vsuGeral.ValidationGroup = "Item"
        End If

        Me.lblAvisosGerais.Text = ""

        ' Gallery tab
        Me.TabGaleria.Enabled = isEditMode
        Me.TabGaleria.Visible = isEditMode

        ' Gallery Items tab
        Me.TabImagem.Enabled = Not isEditMode
        Me.TabImagem.Visible = Not isEditMode

        ' Wizard buttons follow the tab only in insert mode: "next" on the settings step, "back"
        ' and "finish" on the items step.
        If (Me.InsertMode) Then
            If isEditMode Then
                Me.lblAvisosGerais.Text = MngGlossary.GetText("creation")
            End If

            Me.btnNextStepImagem.Visible = isEditMode
            Me.btnBackStepGaleria.Visible = Not isEditMode
            Me.btnConcluir.Visible = Not isEditMode
        End If

    End Sub

    Protected Sub btnBackStepGaleria_click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBackStepGaleria.Click
        ToggleEditMode(0)
    End Sub

    ''' <summary>
    ''' Runs the first wizard step: it creates the gallery, or updates it if the user returned with
    ''' "back", and then moves to the items step.
    ''' </summary>
    Protected Sub btnNextStepImagem_Click(sender As Object, e As EventArgs) Handles btnNextStepImagem.Click

        Try
            If Not Page.IsValid Then Return

            ' A gallery already created on an earlier pass is updated instead, with CloseWindow
            ' False so the window stays open on the items tab.
            If Me.MyGallery IsNot Nothing Then
                Me.UpdateGalleryInfo(False)
                Return
            End If

            MyGallery = New Gallery()
            Me.MyGallery.Path = ""
            Me.MyGallery.Id = 0
            ' The path entered by the user is run through ClearString before it is checked and
            ' used as a folder name.
            txtGalleryPath.Text = Library.Text.ClearString(txtGalleryPath.Text)

            ' A folder that already exists for this area and path is treated as a duplicate
            ' gallery, and the step stops with an alert.
            If Not CheckFolder(txtGalleryPath.Text) Then
                ClientScript.RegisterStartupScript(Page.GetType(), "Duplicated", "alert('" & MngGlossary.GetText("dupfolder") & "');", True)
                Return
            End If

            With Me.MyGallery
                .AreaId = Me.AreaId
                .Description = txtGaleria.Text
                .Path = txtGalleryPath.Text
            End With

            ' The folder is created before the record is saved; if Create then throws, the catch
            ' below only shows an alert and the folder remains.
            Folders.Create(Server.MapPath(Management.Gallery.GetPath(Me.MyGallery)), Nothing)

            Management.Gallery.Create(Me.MyGallery)
            RefreshGridItems(False)

            ToggleEditMode(1)
        Catch ex As Exception
            ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & MngGlossary.GetText("errinsert") & "');", True)
        End Try

    End Sub

    ''' <summary>
    ''' Returns True when no folder exists yet for this area and path, meaning the path is free to
    ''' use.
    ''' </summary>
    Private Function CheckFolder(Path As String) As Boolean
        Return Not (Folders.Exists(Server.MapPath(DrataVia.ValdaRex.BaseModules.Management.Gallery.GetPath(Me.AreaId, Path))))
    End Function

    ''' <summary>
    ''' Moves a gallery's whole folder, files and thumbs together, from one path to another inside
    ''' the same area.
    ''' </summary>
    Private Sub MoveConteudo(ByVal PathOrigem As String, ByVal PathDestino As String)
        Dim CaminhoGaleriaOrigem As String = Server.MapPath(DrataVia.ValdaRex.BaseModules.Management.Gallery.GetPath(Me.AreaId, PathOrigem))
        Dim CaminhoGaleriaDestino As String = Server.MapPath(DrataVia.ValdaRex.BaseModules.Management.Gallery.GetPath(Me.AreaId, PathDestino))
        Folders.Move(CaminhoGaleriaOrigem, CaminhoGaleriaDestino, Nothing)
    End Sub

    ''' <summary>
    ''' Saves edited gallery settings and renames the folder when the path changed. The file system
    ''' is handled first, then the record, then the display.
    ''' </summary>
    Private Sub UpdateGalleryInfo(ByVal CloseWindow As Boolean)

        Try

            If (Me.MyGallery Is Nothing) Then
                ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & MngGlossary.GetText("errinsert") & "');", True)
                Return
            End If

            txtGalleryPath.Text = Library.Text.ClearString(txtGalleryPath.Text)
            ' A rename happens only when the path changed and the gallery already had one. For
            ' example, changing "summer" to "summer2024" checks that "summer2024" is free and then
            ' moves the folder's contents into it.
            If (txtGalleryPath.Text <> Me.MyGallery.Path And Me.MyGallery.Path <> "") Then
                If Not CheckFolder(txtGalleryPath.Text) Then
                    ClientScript.RegisterStartupScript(Page.GetType(), "Duplicated", "alert('" & MngGlossary.GetText("dupfolder") & "');", True)
                    Return
                End If
                MoveConteudo(Me.MyGallery.Path, txtGalleryPath.Text)
            End If

            ' alt.: O método chamado modifica o estado do galeria no metodo padrão
            With Me.MyGallery

                .AreaId = Me.AreaId
                .Description = txtGaleria.Text
                .Path = txtGalleryPath.Text
            End With

            ' Ensures the folder exists, which covers a gallery whose previous path was empty and
            ' so had nothing to move.
            Folders.Create(Server.MapPath(DrataVia.ValdaRex.BaseModules.Management.Gallery.GetPath(Me.MyGallery)), Nothing)

            Management.Gallery.Update(Me.MyGallery)
            RefreshGridItems(False)

            ToggleEditMode(1)

            ' With CloseWindow False the window stays open on the items tab.
            If CloseWindow Then
                ClientScript.RegisterStartupScript(Page.GetType(), "Close", "CloseAndRebind();", True)
            End If

        Catch ex As Exception
            ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & MngGlossary.GetText("errinsert") & "');", True)
        End Try

    End Sub

    ''' <summary>
    ''' With refreshItems True the items are reloaded from the store for this gallery id before
    ''' binding; otherwise the cached MyGallery.Items are bound.
    ''' </summary>
    Private Sub RefreshGridItems(refreshItems As Boolean)
        If refreshItems Then MyGallery.Items = Management.GalleryItem.List(MyGallery.Id, Nothing, Nothing, True).ToArray()

        gridImagem.DataSource = MyGallery.Items
        gridImagem.DataBind()

    End Sub

#End Region

#Region " Item "

    ''' <summary>
    ''' Adds or updates an item after validation, routing the upload by extension to the slide
    ''' import, video or image path.
    ''' </summary>
    Protected Sub btnAdicionarItem_Click(sender As Object, e As EventArgs) Handles btnAdicionarItem.Click

        If Not IsValid Then Exit Sub

        '- Foi definida uma hierarquia do Formulário
        '  1 - Arquivos do PPT
        '  2 - Video (Arquivos .mp4, .wmv, .mpeg, .avi, .mpg )
        '  3 - Imagens (Arquivos .jpg, .gif, etc)

        Dim ext As String = System.IO.Path.GetExtension(uplGalleryItem.FileName).ToLowerInvariant()

        If (ext.StartsWith(".ppt") Or ext.StartsWith(".pps")) Then

            'PPT Format - import slides

            HandlePowerpoint(uplGalleryItem.FileName, uplGalleryItem.FileContent)

        ElseIf (ext.StartsWith(".mp4") Or ext.StartsWith(".wmv") Or ext.StartsWith(".mpeg") Or ext.StartsWith(".avi") Or ext.StartsWith(".mpg")) Then

            ' CInt relies on the order validators having already accepted txtOrdem as a number.
            AddGalleryItemVideo(uplGalleryItem.FileName, txtTitulo.Text, txtDescricao.Text, CInt(txtOrdem.Text))

        Else

            ' With no upload, which happens when editing an existing item, the image is Nothing
            ' and AddGalleryItem only updates the item's data and keeps its file.
            Dim NewFileImage As Bitmap = If(String.IsNullOrWhiteSpace(uplGalleryItem.FileName), Nothing, New Bitmap(uplGalleryItem.FileContent))

            AddGalleryItem(uplGalleryItem.FileName, txtTitulo.Text, txtDescricao.Text, CInt(txtOrdem.Text), NewFileImage)
            If NewFileImage IsNot Nothing Then NewFileImage.Dispose()

        End If

        ' Reloads the items so the grid shows the saved changes, then clears the form and MyItem
        ' for the next item.
        Me.RefreshGridItems(True)
        Me.LimparCtrlImagem()

    End Sub

    ''' <summary>
    ''' Turns each slide into a separate image item. For "deck.pptx" with order 10, title "Intro"
    ''' and 3 slides, it saves deck_1.jpg to deck_3.jpg with titles Intro_1 to Intro_3 and orders 10
    ''' to 12.
    ''' </summary>
    Private Sub HandlePowerpoint(filename As String, content As System.IO.Stream)

        Dim pptImages As List(Of Image) = New List(Of Image)()

        ' ".ppt" and ".pps" use the older-format reader and ".pptx" and ".ppsx" use the Pptx
        ' reader; any other extension leaves the list empty, so no items are added.
        If (filename.ToLower().EndsWith("ppt") Or filename.ToLower().EndsWith("pps")) Then

            pptImages = GetPPTImages(content)

        ElseIf (filename.ToLower().EndsWith("pptx") Or filename.ToLower().EndsWith("ppsx")) Then

            pptImages = GetPPTXImages(content)

        End If

        Dim imageIndex As Integer = 1
        Dim itemOrder As Integer = CInt(txtOrdem.Text)

        For Each slideImage As Image In pptImages

            Dim newFileName As String = String.Format("{0}_{1}.jpg", System.IO.Path.GetFileNameWithoutExtension(filename), imageIndex)
            ' An empty title falls back to the generated file name, and an empty description also
            ' uses that file name.
            Dim newFileTitle As String = If(String.IsNullOrEmpty(txtTitulo.Text), newFileName, String.Format("{0}_{1}", txtTitulo.Text, imageIndex))
            Dim newFileDescription As String = If(String.IsNullOrEmpty(txtDescricao.Text), newFileName, txtDescricao.Text)

            ' If an item was open for editing, the first slide updates that item; clearing MyItem
            ' afterwards makes every later slide a new item.
            Me.AddGalleryItem(newFileName, newFileTitle, newFileDescription, itemOrder, slideImage)
            slideImage.Dispose()
            Me.MyItem = Nothing

            itemOrder = itemOrder + 1
            imageIndex = imageIndex + 1

        Next

    End Sub

    ''' <summary>
    ''' Cache for PowerPointSlideScale; 0.0 means "not read yet".
    ''' </summary>
    Private pptSlideScale As Double = 0.0

    Private ReadOnly Property PowerPointSlideScale As Double
        Get
            ' Every computed scale is at least 1.0, so after the first read the setting is not
            ' read again for this page instance.
            If (pptSlideScale < 1.0) Then
                Dim newScale = Library.Settings.GetSetting(Of String)("WF.Gallery.PowerPoint.SlideImportScale", "1.0")
                Dim resultScale = 1.0
                Try
                    If Not String.IsNullOrEmpty(newScale) Then
                        ' Drops every "." or "," that has another separator after it, keeps only
                        ' the last one, strips anything else but digits, and then uses "." as the
                        ' decimal point. For example, "1.500,5" becomes "1500.5" and "abc2,5"
                        ' becomes "2.5".
                        newScale = System.Text.RegularExpressions.Regex.Replace(newScale, "[.,](?=.*?[.,])|[^.,0-9]", String.Empty).Replace(",", ".")
                        Dim newScaleDouble As Double
                        If Double.TryParse(newScale, NumberStyles.Any, CultureInfo.InvariantCulture, newScaleDouble) Then
                            ' Clamps the scale to between 1.0 and 5.0, so "0.5" gives 1.0, "2.5"
                            ' stays 2.5 and "1500.5" gives 5.0; unparseable text keeps 1.0.
                            resultScale = Math.Min(Math.Max(resultScale, newScaleDouble), 5.0)
                        End If
                    End If
                Catch
                End Try
                pptSlideScale = resultScale
            End If
            Return pptSlideScale
        End Get
    End Property

    ''' <summary>
    ''' Renders every slide of an older-format presentation into an image at the configured scale on
    ''' both axes. The caller disposes each image.
    ''' </summary>
    Private Function GetPPTImages(content As System.IO.Stream) As List(Of Image)

        SetAsposeLicense()

        Dim pptPresentation As Presentation = New Presentation(content)
        Dim imageList As List(Of Image) = New List(Of Image)()

        For Each pptSlide As Slide In pptPresentation.Slides
            imageList.Add(pptSlide.GetThumbnail(PowerPointSlideScale, PowerPointSlideScale))
        Next

        Return imageList

    End Function

    ''' <summary>
    ''' Does the same as GetPPTImages for the newer Pptx format, using the PresentationEx and
    ''' SlideEx types.
    ''' </summary>
    Private Function GetPPTXImages(content As System.IO.Stream) As List(Of Image)

        SetAsposeLicense()

        Dim pptxPresentation As Pptx.PresentationEx = New Pptx.PresentationEx(content)
        Dim imageList As List(Of Image) = New List(Of Image)()

        For Each pptxSlide As Pptx.SlideEx In pptxPresentation.Slides
            imageList.Add(pptxSlide.GetThumbnail(PowerPointSlideScale, PowerPointSlideScale))
        Next

        Return imageList

    End Function

    ''' <summary>
    ''' Applies the Aspose.Slides license before each presentation is loaded.
    ''' </summary>
    Private Shared Sub SetAsposeLicense()
        Dim asposeLicense As Aspose.Slides.License = New Aspose.Slides.License()
        asposeLicense.SetLicense(ValdaRex.BaseModules.ValueObjects.Constants.AsposeLicense)
    End Sub

    ''' <summary>
    ''' Saves a gallery item's data and, when a file name is given, writes its image and thumbnail.
    ''' On failure it rolls back to the state the item had before.
    ''' </summary>
    Private Sub AddGalleryItem(filename As String, title As String, description As String, order As Integer, itemImage As Image)

        Dim prevFileName As String = ""

        ' prevFileName is only filled when an existing item is updated, so SaveContent can delete
        ' the old file when the name changes.
        If (Me.MyItem Is Nothing) Then
            Me.MyItem = New GalleryItem()
        Else
            prevFileName = Me.MyItem.FileName
        End If

        With Me.MyItem
            .Description = description
            ' A blank file name keeps the item's current file.
            If filename.Trim <> "" Then
                .FileName = filename
            End If
            .Gallery = Me.MyGallery
            .Order = order
            .Title = title
        End With

        Try
            ' Id 0 marks a new item, and the store's Create is expected to set a positive Id; an
            ' Id still below 1 afterwards is reported as an error.
            If Me.MyItem.Id = 0 Then
                Management.GalleryItem.Create(Me.MyItem)
                If Me.MyItem.Id > 0 AndAlso filename <> "" Then
                    SaveContent("", filename, itemImage)
                ElseIf Me.MyItem.Id < 1 Then
                    ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & MngGlossary.GetText("erritemadd") & "');", True)
                    Exit Sub
                End If
            Else
                Management.GalleryItem.Update(Me.MyItem)
                If filename <> "" Then
                    SaveContent(prevFileName, filename, itemImage)
                End If
            End If
        Catch ex As Exception
            ' Rollback: an updated item gets its previous file name restored, and a newly created
            ' item whose file failed to save has its record deleted so no item is left without a
            ' file.
            If Me.MyItem.Id > 0 Then
                If prevFileName <> "" Then
                    Me.MyItem.FileName = prevFileName
                    Management.GalleryItem.Update(Me.MyItem)
                Else
                    Management.GalleryItem.Delete(Me.MyItem.Id)
                    Me.MyItem = Nothing
                End If
            End If
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "Gallery Save/Update", ex.ToString, Monitoring.EventCodes.General, Nothing)
            ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & MngGlossary.GetText("erritemadd") & "');", True)
            Exit Sub

        End Try

    End Sub

    ''' <summary>
    ''' Mirrors AddGalleryItem for videos; the posted file is saved as it is and the thumbnail comes
    ''' from a template image.
    ''' </summary>
    Private Sub AddGalleryItemVideo(filename As String, title As String, description As String, order As Integer)

        Dim prevFileName As String = ""

        If (Me.MyItem Is Nothing) Then
            Me.MyItem = New GalleryItem()
        Else
            prevFileName = Me.MyItem.FileName
        End If

        With Me.MyItem
            .Description = description
            If filename.Trim <> "" Then
                .FileName = filename
            End If
            .Gallery = Me.MyGallery
            .Order = order
            .Title = title
        End With

        Try
            If Me.MyItem.Id = 0 Then
                Management.GalleryItem.Create(Me.MyItem)
                If Me.MyItem.Id > 0 AndAlso filename <> "" Then
                    SaveContentVideo("", filename)
                ElseIf Me.MyItem.Id < 1 Then
                    ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & MngGlossary.GetText("erritemadd") & "');", True)
                    Exit Sub
                End If
            Else
                Management.GalleryItem.Update(Me.MyItem)
                If filename <> "" Then
                    SaveContentVideo(prevFileName, filename)
                End If
            End If
        Catch ex As Exception
            If Me.MyItem.Id > 0 Then
                If prevFileName <> "" Then
                    Me.MyItem.FileName = prevFileName
                    Management.GalleryItem.Update(Me.MyItem)
                Else
                    Management.GalleryItem.Delete(Me.MyItem.Id)
                    Me.MyItem = Nothing
                End If
            End If
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "Gallery Save/Update", ex.ToString, Monitoring.EventCodes.General, Nothing)
            ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & MngGlossary.GetText("erritemadd") & "');", True)
            Exit Sub

        End Try

    End Sub

    ''' <summary>
    ''' Resets the item form to a new, empty item and makes the file required again.
    ''' </summary>
    Public Sub LimparCtrlImagem()

        txtDescricao.Text = String.Empty
        txtTitulo.Text = String.Empty
        txtOrdem.Text = String.Empty

        Me.MyItem = Nothing

        obrItem.Enabled = True
        btnAdicionarItem.Text = MngGlossary.GetText("add")
        pnlEditItem.Visible = False
        btnNewItem.Visible = True

    End Sub

    ''' <summary>
    ''' Sets up each grid row's preview link and its delete and edit buttons for the bound item.
    ''' </summary>
    Protected Sub gridImagem_ItemCreated(ByVal source As Object, ByVal e As Telerik.Web.UI.GridItemEventArgs) Handles gridImagem.ItemCreated

        ' DataItem exists only while data is bound. When rows are rebuilt from view state on a
        ' postback it is Nothing, and the controls keep their saved settings.
        If (e.Item.ItemType <> GridItemType.Item And e.Item.ItemType <> GridItemType.AlternatingItem) OrElse (e.Item.DataItem Is Nothing) Then Exit Sub

        Dim MyItem As GalleryItem = CType(e.Item.DataItem, GalleryItem)
        Dim hypGallery As System.Web.UI.WebControls.HyperLink = CType(e.Item.FindControl("hypImagem"), System.Web.UI.WebControls.HyperLink)

        If MyItem.Title <> "" Then
            hypGallery.Text = MyItem.Title
        Else
            hypGallery.Text = MyItem.FileName
        End If

        ' The link points at the file inside the gallery's virtual folder and opens in a named
        ' "_previewimg" window.
        hypGallery.NavigateUrl = DrataVia.ValdaRex.BaseModules.Management.Gallery.GetPath(Me.MyGallery) & MyItem.FileName
        hypGallery.Target = "_previewimg"

        Dim btnDelete As System.Web.UI.WebControls.ImageButton = CType(e.Item.FindControl("btndelete"), System.Web.UI.WebControls.ImageButton)
        ' The delete button asks the browser to confirm; cancelling returns false, so no postback
        ' happens.
        btnDelete.Attributes.Add("onclick", "return confirm('" & String.Format(Glossary.GetText("msgsurem", Nothing), MngGlossary.GetText("item").ToLower) & "');")
        btnDelete.CommandName = "EXCLUIR"
        btnDelete.CommandArgument = CStr(MyItem.Id)

        Dim btnEdit As System.Web.UI.WebControls.ImageButton = CType(e.Item.FindControl("btnedit"), System.Web.UI.WebControls.ImageButton)
        btnEdit.CommandName = "EDITAR"
        btnEdit.CommandArgument = CStr(MyItem.Id)

    End Sub

    ''' <summary>
    ''' The item is reloaded from the store by the id in CommandArgument. An id that no longer
    ''' matches an item is ignored.
    ''' </summary>
    Protected Sub gridImagem_ItemCommandID(ByVal source As Object, ByVal e As GridCommandEventArgs) Handles gridImagem.ItemCommand

        Dim Item As GalleryItem = Management.GalleryItem.GetInfo(CInt(e.CommandArgument))

        If (Item Is Nothing) Then Exit Sub

        Select Case e.CommandName
            Case "EXCLUIR"
                Me.ExcluiItem(Item)
            Case "EDITAR"
                Me.RecuperaItem(Item)
        End Select

    End Sub

    ''' <summary>
    ''' Removes the record first and then the file and its thumbnail; any failure is logged and
    ''' shown as an alert.
    ''' </summary>
    Private Sub ExcluiItem(ByVal Item As GalleryItem)

        Try
            Management.GalleryItem.Delete(Item.Id)
            Me.DeleteItem(Item.FileName)
            Me.RefreshGridItems(True)
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "Gallery Delete", ex.ToString, Monitoring.EventCodes.General, Nothing)
            ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & MngGlossary.GetText("errinsert") & "');", True)
        End Try

    End Sub

    ''' <summary>
    ''' Loads an item into the form for editing. The file stops being required, so saving without a
    ''' new upload keeps the current file.
    ''' </summary>
    Private Sub RecuperaItem(ByVal Item As GalleryItem)

        Me.MyItem = Item

        With Me.MyItem
            txtDescricao.Text = .Description
            txtOrdem.Text = CStr(.Order)
            txtTitulo.Text = .Title
        End With

        btnAdicionarItem.Text = MngGlossary.GetText("update")
        obrItem.Enabled = False
        btnNewItem.Visible = False
        pnlEditItem.Visible = True

    End Sub

    Private Sub btnCancelarEdicaoItem_Click(sender As Object, e As EventArgs) Handles btnCancelarEdicaoItem.Click
        Me.LimparCtrlImagem()
    End Sub

#End Region

#Region "Manip de Arquivos"

    ''' <summary>
    ''' Writes an image item's file and thumbnail into the gallery folder, under the configured
    ''' impersonation account when one is set.
    ''' </summary>
    Private Sub SaveContent(ByVal previousFileName As String, ByVal currentFileName As String, itemImage As Image)
        ' The check uses the uploaded name, not currentFileName, so slides from a deck are checked
        ' by the deck's extension.
        If Not ValdaRex.Management.Settings.Readers.IsExtentionValid(Me.uplGalleryItem.FileName) Then
            Throw New Exception(String.Format("File extention not allowed for upload : {0} !", Me.uplGalleryItem.FileName))
        End If

        Dim Credentials As String = Library.Settings.GetSetting(Of String)("WFFramework.Security.Credentials", "")
        Dim token As String = ""

        ' The impersonation token is ended in the Finally block even if deleting or saving throws.
        If (Credentials <> "") Then token = Library.Impersonation.StartImpersonation(Credentials)
        Try
            ' When an item gets a file with a different name, the old file and its thumbnail are
            ' removed first.
            If previousFileName <> currentFileName AndAlso previousFileName.Trim() <> "" Then
                DeleteItem(previousFileName)
            End If

            Dim FileName As String = Server.MapPath(DrataVia.ValdaRex.BaseModules.Management.Gallery.GetPath(Me.MyGallery)) & currentFileName
            SaveImage(FileName, itemImage)
        Finally
            If (token <> "") Then Library.Impersonation.EndImpersonation(token)
        End Try
    End Sub

    ''' <summary>
    ''' Saves the posted video as it is to the gallery folder, then writes its thumbnail, under the
    ''' same impersonation rules as SaveContent.
    ''' </summary>
    Private Sub SaveContentVideo(ByVal previousFileName As String, ByVal currentFileName As String)
        If Not ValdaRex.Management.Settings.Readers.IsExtentionValid(Me.uplGalleryItem.FileName) Then
            Throw New Exception(String.Format("File extention not allowed for upload : {0} !", Me.uplGalleryItem.FileName))
        End If

        Dim Credentials As String = Library.Settings.GetSetting(Of String)("WFFramework.Security.Credentials", "")
        Dim token As String = ""

        If (Credentials <> "") Then token = Library.Impersonation.StartImpersonation(Credentials)
        Try
            If previousFileName <> currentFileName AndAlso previousFileName.Trim() <> "" Then
                DeleteItem(previousFileName)
            End If

            Dim FileName As String = Server.MapPath(DrataVia.ValdaRex.BaseModules.Management.Gallery.GetPath(Me.MyGallery)) & currentFileName
            uplGalleryItem.PostedFile.SaveAs(FileName)
            CreateVideoThumb(FileName, currentFileName)
        Finally
            If (token <> "") Then Library.Impersonation.EndImpersonation(token)
        End Try
    End Sub

    ''' <summary>
    ''' Picks the save format from the target extension, using PNG for any other extension, and then
    ''' creates a thumbnail for the four image types.
    ''' </summary>
    Private Sub SaveImage(ByVal fileName As String, ByVal itemImage As Image)

        Dim saveFormat As System.Drawing.Imaging.ImageFormat = System.Drawing.Imaging.ImageFormat.Png
        Dim ext As String = System.IO.Path.GetExtension(fileName).ToLowerInvariant()

        Select Case ext
            Case ".gif"
                saveFormat = System.Drawing.Imaging.ImageFormat.Gif
            Case ".jpg"
                saveFormat = System.Drawing.Imaging.ImageFormat.Jpeg
            Case ".jpeg"
                saveFormat = System.Drawing.Imaging.ImageFormat.Jpeg
            Case ".png"
                saveFormat = System.Drawing.Imaging.ImageFormat.Png

        End Select

        itemImage.Save(fileName, saveFormat)

        Select Case System.IO.Path.GetExtension(fileName.ToLowerInvariant)
            Case ".gif", ".jpg", ".jpeg", ".png"
                Me.CreateImageThumb(fileName)
        End Select

    End Sub

    ''' <summary>
    ''' Deletes both the item's file and thumbs\ plus the same file name. Errors come back through
    ''' Message and are not checked, so a missing file does not stop the caller.
    ''' </summary>
    Private Sub DeleteItem(ByVal FileName As String)

        Dim Path As String = Server.MapPath(DrataVia.ValdaRex.BaseModules.Management.Gallery.GetPath(Me.MyGallery)) & FileName
        Dim Message As String = Nothing

        Files.DeleteFile(Path, Message)
        Path = Server.MapPath(DrataVia.ValdaRex.BaseModules.Management.Gallery.GetPath(Me.MyGallery)) & "thumbs\" & FileName
        Message = Nothing

        Files.DeleteFile(Path, Message)

    End Sub

    ''' <summary>
    ''' Builds the thumbnail by swapping the gallery folder for its thumbs folder in the path, so
    ''' "...\gallery\photo.jpg" becomes "...\gallery\thumbs\photo.jpg".
    ''' </summary>
    Private Sub CreateImageThumb(ByVal FileName As String)

        Dim PathThumbs As String = Server.MapPath(DrataVia.ValdaRex.BaseModules.Management.Gallery.GetPath(Me.MyGallery)) & "thumbs\"

        Folders.Create(PathThumbs, Nothing)

        ' Bitmap(FileName) keeps the source file open until it is disposed, which happens right
        ' after resizing.
        Dim bmp As New Bitmap(FileName)
        FileName = FileName.Replace(Server.MapPath(DrataVia.ValdaRex.BaseModules.Management.Gallery.GetPath(Me.MyGallery)), PathThumbs)
        Dim bmp2 As Bitmap

        ' Thumbnail size comes from settings and defaults to 60 by 60 pixels.
        Dim height As Integer = Library.Settings.GetSetting(Of Integer)("ValdaRex.Gallery.ThumbsHeight", 60)
        Dim width As Integer = Library.Settings.GetSetting(Of Integer)("ValdaRex.Gallery.ThumbsWidth", 60)

        bmp2 = ResizeImage(bmp, width, height, Drawing2D.InterpolationMode.HighQualityBicubic, Drawing2D.PixelOffsetMode.HighQuality)
        bmp.Dispose()
        bmp = New Bitmap(bmp2)
        bmp2.Dispose()

        ' Keeps GIF and PNG thumbnails in their own format and saves everything else as JPEG.
        If FileName.ToLower.EndsWith("gif") Then
            bmp.Save(FileName, System.Drawing.Imaging.ImageFormat.Gif)
        ElseIf FileName.ToLower.EndsWith("png") Then
            bmp.Save(FileName, System.Drawing.Imaging.ImageFormat.Png)
        Else
            bmp.Save(FileName, System.Drawing.Imaging.ImageFormat.Jpeg)
        End If

        bmp.Dispose()
    End Sub

    ''' <summary>
    ''' A video thumbnail is the shared template image resized, saved as PNG under the video's base
    ''' name; "clip.mp4" gives "thumbs\clip.png".
    ''' </summary>
    Private Sub CreateVideoThumb(ByVal FileName As String, ByVal currentFileName As String)

        Dim PathThumbs As String = Server.MapPath(DrataVia.ValdaRex.BaseModules.Management.Gallery.GetPath(Me.MyGallery)) & "thumbs\"
        Folders.Create(PathThumbs, Nothing)
        Dim bmp As New Bitmap(Server.MapPath("/WFResources/Content/SlideShow/TemplateThumb.png"))

        FileName = FileName.Replace(Server.MapPath(DrataVia.ValdaRex.BaseModules.Management.Gallery.GetPath(Me.MyGallery)), PathThumbs)
        Dim bmp2 As Bitmap

        Dim height As Integer = Library.Settings.GetSetting(Of Integer)("ValdaRex.Gallery.ThumbsHeight", 60)
        Dim width As Integer = Library.Settings.GetSetting(Of Integer)("ValdaRex.Gallery.ThumbsWidth", 60)

        bmp2 = ResizeImage(bmp, width, height, Drawing2D.InterpolationMode.HighQualityBicubic, Drawing2D.PixelOffsetMode.HighQuality)
        bmp.Dispose()
        bmp = New Bitmap(bmp2)
        bmp2.Dispose()

        bmp.Save(System.IO.Path.ChangeExtension(FileName, ".png"), System.Drawing.Imaging.ImageFormat.Png)

        bmp.Dispose()
    End Sub

#End Region
    ''' <summary>
    ''' Opens an empty item form and hides the "add" button while the form is shown.
    ''' </summary>
    Private Sub btnNewItem_Click(sender As Object, e As EventArgs) Handles btnNewItem.Click
        Me.LimparCtrlImagem()
        pnlEditItem.Visible = True
        btnNewItem.Visible = False
    End Sub
End Class
