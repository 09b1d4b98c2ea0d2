Imports System.Web.UI.WebControls
Imports DrataVia.Library
Imports DrataVia.Globalization
Imports SELVILOR.License
Imports Settings = DrataVia.ValdaRex.Management.Settings
Imports MngGlossary = DrataVia.ValdaRex.BaseModules.Management.MngGlossary

''' <summary>
''' Dialog of the news list (Noticia.aspx): adds a news item, or edits the one whose encrypted Id
''' the list passes. Its images are kept in the item's folder (CentralNoticias.Tools.NewsPath); the
''' dialog closes through CloseAndRebind, which has the list rebind.
''' </summary>
Public Class NoticiaEdit
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' 0 while the item is new; Save then adds it.
    ''' </summary>
    Private Property NoticiaId() As Integer
        Get
            If ViewState("NoticiaId") Is Nothing Then Return 0
            Return CInt(ViewState("NoticiaId"))
        End Get
        Set(ByVal value As Integer)
            ViewState.Add("NoticiaId", value)
        End Set
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            ' The same licence and access checks as the list that opens this dialog.
            If Not Manager.IsFeatureLicensed("48B88648-9379-4986-BFBC-313AE5334C12") Then
                Response.Redirect(Settings.AppSettings.Paths.Root & "AccessDenied.htm")
            End If
            DrataVia.ValdaRex.PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/Modules/CentralNoticias/Noticia.aspx")
            TrataRegionalization()
            ListEditorias()
            If Not String.IsNullOrEmpty(Request("Id")) Then
                RestoreValues(Encryption.DecNumber(Request("Id")))
            End If
        End If
        Page.Title = MngGlossary.GetText("noticia")
    End Sub

    Private Sub TrataRegionalization()
        lbltitulo.Text = Glossary.GetText("title")
        lblconteudo.Text = Glossary.GetText("content")
        lblinicio.Text = Glossary.GetText("startdate")
        lblfinal.Text = Glossary.GetText("enddate")
        lbleditorias.Text = MngGlossary.GetText("editoria")
        lblreaders.Text = Glossary.GetText("accesslist")
        lblpage.Text = Glossary.GetText("page")
        reqtitulo.ErrorMessage = Glossary.GetText("required")
        btnok.Text = Glossary.GetText("ok")
        btncancel.Value = Glossary.GetText("cancel")
        btncancel.Attributes.Add("onclick", "CancelEdit();")
    End Sub

    ''' <summary>
    ''' The sections the user edits, as the news list counts them (Editors).
    ''' </summary>
    Private Sub ListEditorias()
        lsteditorias.DataTextField = "Nome"
        lsteditorias.DataValueField = "Id"
        lsteditorias.DataSource = From edt In Management.Editoria.List() Where DrataVia.ValdaRex.PortalCore.Security.User.IsInRoles(edt.Editors) Select edt
        lsteditorias.DataBind()
    End Sub

    Private Sub RestoreValues(ByVal Id As Integer)
        Dim item As ValueObjects.Noticia = Management.Noticia.Load(Id)
        ' Load answers an empty item when none is found: the dialog then adds a new one.
        If item Is Nothing OrElse item.Id < 1 Then Exit Sub
        NoticiaId = item.Id
        With item
            txttitulo.Text = .Titulo
            txtsubtitulo.Text = .Subtitulo
            txtolho.Text = .OlhoNoticia
            txtfonte.Text = .Fonte
            radconteudo.Content = .Conteudo
            lnkimgolho.Text = .ImgOlho
            lnkimgolho.NavigateUrl = Management.CentralNoticias.Tools.NewsPath(.Id) & .ImgOlho
            lnkimgbanner.Text = .ImgBanner
            lnkimgbanner.NavigateUrl = Management.CentralNoticias.Tools.NewsPath(.Id) & .ImgBanner
            dtinicio.SelectedDate = .Inicio
            dtfinal.SelectedDate = .Final
            chkdestaque.Checked = .Destaque
            For Each edt As ValueObjects.Editoria In .Editorias
                Dim listed As ListItem = lsteditorias.Items.FindByValue(CStr(edt.Id))
                If listed IsNot Nothing Then listed.Selected = True
            Next
            lstreaders.SelectedValues = .Readers
            If .PageId > 0 Then pagepicker.InitializeValues(0, 0, .PageId)
        End With
    End Sub

    Protected Sub btnok_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnok.Click
        If Not Page.IsValid Then Exit Sub

        For Each upload As FileUpload In {fupimgolho, fupimgbanner}
            If upload.HasFile AndAlso Not Settings.Readers.IsExtentionValid(upload.FileName) Then
                ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & MngGlossary.GetText("filenotallowed") & "');", True)
                Exit Sub
            End If
        Next

        Dim item As ValueObjects.Noticia
        If NoticiaId > 0 Then
            item = Management.Noticia.Load(NoticiaId)
        Else
            item = New ValueObjects.Noticia With {.Criacao = Now, .ImgOlho = "", .ImgBanner = ""}
            If Settings.CurrentUser IsNot Nothing Then item.Criador = Settings.CurrentUser.Id
        End If

        With item
            .Titulo = txttitulo.Text
            .Subtitulo = txtsubtitulo.Text
            .OlhoNoticia = txtolho.Text
            .Fonte = txtfonte.Text
            .Conteudo = radconteudo.Content
            .Inicio = dtinicio.SelectedDate
            .Final = dtfinal.SelectedDate
            .Destaque = chkdestaque.Checked
            .Readers = lstreaders.SelectedValues
            .PageId = pagepicker.CurrentPage
            ' The sections the user does not edit are not listed, and stay as they were.
            For Each listed As ListItem In lsteditorias.Items
                Dim edtId As Integer = CInt(listed.Value)
                Dim current As ValueObjects.Editoria = .Editorias.FirstOrDefault(Function(edt) edt.Id = edtId)
                If listed.Selected AndAlso current Is Nothing Then
                    .Editorias.Add(Management.Editoria.Load(edtId))
                ElseIf Not listed.Selected AndAlso current IsNot Nothing Then
                    .Editorias.Remove(current)
                End If
            Next
        End With

        ' Save answers 0 when the item could not be stored; it makes the item's folder.
        If Management.Noticia.Save(item) = 0 Then
            ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & MngGlossary.GetText("errinsert") & "');", True)
            Exit Sub
        End If
        NoticiaId = item.Id

        ' The images are named as uploaded, in the item's folder, which stands once the item is saved.
        If fupimgolho.HasFile OrElse fupimgbanner.HasFile Then
            If fupimgolho.HasFile Then
                item.ImgOlho = IO.Path.GetFileName(fupimgolho.FileName)
                fupimgolho.SaveAs(Management.CentralNoticias.Tools.NewsPathPhysical(item.Id) & item.ImgOlho)
            End If
            If fupimgbanner.HasFile Then
                item.ImgBanner = IO.Path.GetFileName(fupimgbanner.FileName)
                fupimgbanner.SaveAs(Management.CentralNoticias.Tools.NewsPathPhysical(item.Id) & item.ImgBanner)
            End If
            Management.Noticia.Save(item)
        End If

        ClientScript.RegisterStartupScript(Page.GetType(), "Close", "CloseAndRebind();", True)
    End Sub

End Class
