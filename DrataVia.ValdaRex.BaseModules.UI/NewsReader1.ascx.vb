' Displays a single news item inside a portal module. Page_Load reads an encrypted return URL and
' news id from the request and keeps them in ViewState. When an id is known, LoadNews fetches the
' item, logs a tracking event, redirects if the item points to a page, and checks reader roles. It
' then fills the labels according to the module's yes/no settings. The tag repeater builds its
' links from ListURL, so LoadNews sets ListURL before binding. PreRender may take an id from the
' request Items collection, and when no id is known HideorReturn redirects or hides the module.
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.BaseModules.ValueObjects
Imports DrataVia.ValdaRex.BaseModules.Management
Imports DrataVia.ValdaRex.Management.Security
Imports DrataVia.ValdaRex.ValueObjects.Modules
Imports DrataVia.ValdaRex.PortalCore.Security
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Settings = DrataVia.ValdaRex.Management.Settings
Imports PortalPage = DrataVia.ValdaRex.Management.PortalPage

Partial Public Class NewsReader1
    Inherits BaseModulesFactory
    Implements ValdaRex.ValueObjects.Modules.ILicensedModule

#Region "Simbiose do módulo com o DrataVia.ValdaRex.Core"
    Public Overrides ReadOnly Property Interactive() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Recupera o Modulo GUID
    ''' </summary>
    Public Overrides ReadOnly Property ModuleGUID() As String
        Get
            Return "326B0A6C-DDBE-4eda-9670-C3C1DCF574F6"
        End Get
    End Property
    ''' <summary>
    ''' Recupera o Nome do Módulo
    ''' </summary>
    Public Overrides ReadOnly Property ModuleName() As String
        Get
            Return "newsreader"
        End Get
    End Property

    ''' <summary>
    ''' Delegates to the license manager with a fixed feature key; the module is licensed only when
    ''' that feature is.
    ''' </summary>
    Public Overrides Function LicenseOK() As Boolean
        Return SELVILOR.License.Manager.IsFeatureLicensed("48B88648-9379-4986-BFBC-313AE5334C12")
    End Function

    ''' <summary>
    ''' Builds the module's settings: seven yes/no switches that default to True, plus a page picker
    ''' "listurl" that defaults to 0. LoadNews reads these back through GetMetaValue, and a
    ''' "listurl" of 0 means the current page.
    ''' </summary>
    Public Overrides ReadOnly Property MetadataCollection() As System.Collections.Generic.List(Of ValdaRex.ValueObjects.Modules.Metadata)
        Get
            Dim Col As New System.Collections.Generic.List(Of ValdaRex.ValueObjects.Modules.Metadata)
            ' Never assigned; it is used only to name the enum members below.
            Dim InputType As Metadata.InputTypes

            AddMetaData(Col, InputType.YesNoInput, "showsubtitle", True)
            AddMetaData(Col, InputType.YesNoInput, "showdate", True)
            AddMetaData(Col, InputType.YesNoInput, "showtime", True)
            AddMetaData(Col, InputType.YesNoInput, "showsource", True)
            AddMetaData(Col, InputType.YesNoInput, "showauthor", True)
            AddMetaData(Col, InputType.YesNoInput, "showtags", True)
            AddMetaData(Col, InputType.YesNoInput, "showback", True)

            AddMetaData(Col, InputType.PageListInput, "listurl", 0)

            Return col
        End Get
    End Property
#End Region

#Region "Properties"

    ' Tag list page address (ends in "?CTRTAGS="), set before the tags are bound.
    Private ListURL As String

    ''' <summary>
    ''' Kept in ViewState so the id survives postbacks that carry no CTRNOTID; 0 means no news item.
    ''' </summary>
    Public Property NoticiaId() As Integer
        Get
            If ViewState("NoticiaId") Is Nothing Then
                Return 0
            Else
                Return CInt(ViewState("NoticiaId"))
            End If

        End Get
        Set(ByVal value As Integer)
            ' Writes only on a change, so setting 0 while nothing is stored adds no ViewState
            ' entry.
            If value <> NoticiaId Then
                ViewState.Add("NoticiaId", value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' An empty string means no return address, which makes HideorReturn hide the module instead of
    ''' redirecting.
    ''' </summary>
    Public Property ReturnURL() As String
        Get
            If ViewState("ReturnURL") Is Nothing Then
                Return ""
            Else
                Return CStr(ViewState("ReturnURL"))
            End If

        End Get
        Set(ByVal value As String)
            ViewState.Add("ReturnURL", value)
        End Set
    End Property

#End Region

#Region "Page Handlers"
    ''' <summary>
    ''' Page Load
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Request() searches the query string, form, cookies and server variables; the value
        ' arrives encrypted and is decrypted before it is stored.
        If Not String.IsNullOrEmpty(Request("CTRRETURL")) Then
            ReturnURL = Encryption.DecQueryStr(Request("CTRRETURL"))
        End If

        ' On a postback without this parameter, the id already held in ViewState is kept.
        If Not String.IsNullOrEmpty(Request("CTRNOTID")) Then
            NoticiaId = Encryption.DecNumber(Request("CTRNOTID"))
        End If


        'Posso ser chamado em diferentes linguas,... temos que tratar o conteudo de labels em funcao da regionalização
        'solução - chamar trataregionalização - que so é feito 1 x (assim qd o conteudo ja foi tratado, o balanco de exceção, não é feito
        If lbltags.Text = "" Then
            ' Label text persists across postbacks, so the glossary lookup runs only on the first
            ' load.
            Me.TrataRegionalization()
        End If

        ' With no id, nothing is loaded here; PreRender then hides the module or redirects.
        If NoticiaId > 0 Then
            LoadNews()
        End If
    End Sub

    Private Sub TrataRegionalization()
        lbltags.Text = Management.MngGlossary.GetText("tags") & " : "
        ' The glossary text is used only when the back link has no image configured.
        If lnkback.ImageUrl = "" Then lnkback.Text = Management.MngGlossary.GetText("back")
    End Sub

    ''' <summary>
    ''' Page PreRender
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        ' IsNumeric guards the CInt. This runs after Load, so an id found here does not call
        ' LoadNews; it only affects the zero check below.
        If HttpContext.Current.Items("CTRNOTID") IsNot Nothing AndAlso _
           IsNumeric(HttpContext.Current.Items("CTRNOTID")) Then
            NoticiaId = CInt(HttpContext.Current.Items("CTRNOTID"))
        End If

        If NoticiaId = 0 Then
            HideorReturn()
        End If

    End Sub
#End Region

#Region "Implementation"
    ''' <summary>
    ''' Carrega Noticia
    ''' </summary>
    Private Sub LoadNews()
        ' Load signals "not found" either by returning Nothing or by an Id below 1; both cases
        ' take the same exit.
        Dim myNews As ValueObjects.Noticia = Management.Noticia.Load(NoticiaId)
        If myNews Is Nothing OrElse myNews.Id < 1 Then
            HideorReturn()
            'nao devolvo nenhum resultado
            Exit Sub
        Else

            ' Grava Leitura
            GravaAcesso()

            ' Tracking is recorded before the redirect and the permission checks, so reads that
            ' end up redirected or denied are logged as well.
            If myNews.PageId > 0 Then
                ' Redirect ends the response by default, so the Exit Sub is not normally reached.
                Response.Redirect(PortalPage.GetURL(myNews.PageId))
                Exit Sub
            End If

            'eventuais permissões de notícia
            If myNews.Readers <> "" Then
                ' A reader list on the news item itself takes precedence over its editorias'
                ' reader lists.
                If Not DrataVia.ValdaRex.PortalCore.Security.User.IsInRoles(myNews.Readers, True, False) Then
                    HideorReturn()
                    Exit Sub
                End If
            Else
                'faço a validação para cada 1 das eloitorias
                Dim oke As Boolean = False
                ' One editoria whose readers include the user is enough. With no editorias, oke
                ' stays False and the user is denied.
                For i = 0 To myNews.Editorias.Count - 1
                    If DrataVia.ValdaRex.PortalCore.Security.User.IsInRoles(myNews.Editorias(i).Readers, True, False) Then
                        oke = True
                        Exit For
                    End If
                Next
                If Not oke Then
                    'Utilizador não tem permissões nas noticias
                    HideorReturn()
                    Exit Sub
                End If
            End If

            With myNews
                lbltitulo.Text = .Titulo

                If CBool(Me.GetMetaValue("showsubtitle")) = True Then
                    lblsubtitulo.Text = .Subtitulo
                Else
                    lblsubtitulo.Visible = False
                End If

                If CBool(Me.GetMetaValue("showdate")) = True Then
                    lblData.Text = Library.DateTime.ToShortDate(.Criacao)
                Else
                    lblData.Visible = False
                End If

                ' The " - " separator appears only when the date is shown as well, giving for
                ' example the date followed by " - 14:30".
                If CBool(Me.GetMetaValue("showtime")) = True Then
                    If CBool(Me.GetMetaValue("showdate")) = True Then
                        lblHora.Text = " - "
                    Else
                        lblHora.Text = ""
                    End If
                    lblHora.Text = lblHora.Text & .Criacao.ToShortTimeString
                Else
                    lblHora.Visible = False
                End If

                If CBool(Me.GetMetaValue("showsource")) = True Then
                    ' The source gets a leading separator only when the date or time precedes it.
                    If Boolean.Parse(Me.GetMetaValue("showdate")) = True Or _
                       Boolean.Parse(Me.GetMetaValue("showtime")) = True Then
                        lblFonte.Text = " - "
                    Else
                        lblFonte.Text = ""
                    End If
                    lblFonte.Text = lblFonte.Text & .Fonte
                Else
                    lblFonte.Visible = False
                End If

                If CBool(Me.GetMetaValue("showauthor")) = True Then
                    lblAuthor.Visible = True
                    ' With only showauthor on, the label holds just the name and no separator.
                    If Boolean.Parse(Me.GetMetaValue("showdate")) = True Or _
                       Boolean.Parse(Me.GetMetaValue("showtime")) = True Or _
                       Boolean.Parse(Me.GetMetaValue("showsource")) = True Then
                        lblAuthor.Text = " - "
                    Else
                        lblAuthor.Text = ""
                    End If

                    ' The creator id is resolved to a user, and "N/A" is shown when no user is
                    ' found.
                    Dim myUser As DrataVia.Objects.Interfaces.IUserInfo = DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.GetUser(myNews.Criador)

                    If Not myUser Is Nothing Then
                        lblAuthor.Text = lblAuthor.Text & myUser.FullName
                    Else
                        lblAuthor.Text = lblAuthor.Text & "N/A"
                    End If
                Else
                    lblAuthor.Visible = False
                End If

                ' The stored content is emitted as markup, without encoding.
                phnoticia.Controls.Add(New LiteralControl(.Conteudo))
            End With


            If CBool(Me.GetMetaValue("showtags")) = True Then

                ' The setting defaults to 0, in which case the tag links point back to the current
                ' page.
                Dim listPageId As Integer = GetMetaValue("listurl")
                If listPageId = 0 Then
                    'apontar para esta pagina 
                    listPageId = Settings.Request.CurrentPage.Id
                End If

                ' The URL must be set before DataBind, because rpttags_ItemDataBound appends each
                ' encrypted tag name to it.
                ListURL = PortalPage.GetURL(listPageId) & "?CTRTAGS="
                ' Tags are looked up by the news id as text plus the news module GUID.
                rpttags.DataSource = ValdaRex.Management.Tags.List("", CStr(myNews.Id), DrataVia.ValdaRex.BaseModules.Management.Noticia.GetModuleGUID)
                rpttags.DataBind()
                ' The "tags" caption is hidden when the item has no tags.
                lbltags.Visible = rpttags.Items.Count > 0
            Else
                lbltags.Visible = False
            End If


            ' o link de retorno
            If CBool(Me.GetMetaValue("showback")) = True Then
                lnkback.Visible = True
                ' A return URL passed in CTRRETURL wins over the portal's request return URL.
                If Me.ReturnURL <> "" Then
                    lnkback.NavigateUrl = Me.ReturnURL
                Else
                    lnkback.NavigateUrl = Settings.Request.ReturnURL
                End If
            Else
                lnkback.Visible = False
            End If

        End If

    End Sub

    ''' <summary>
    ''' Called on a missing id, an unknown item or denied access; a known return URL takes the user
    ''' back there, otherwise the module hides itself.
    ''' </summary>
    Private Sub HideorReturn()
        ' Retorna para LISTAR isto se ja nao estava a fazer load do retorno
        If Me.ReturnURL <> "" Then
            Response.Redirect(Me.ReturnURL)
        Else
            Me.HideMe()
        End If
    End Sub

    Private Sub rpttags_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rpttags.ItemDataBound
        ' Header, footer and separator items carry no data item and are skipped.
        If Not e.Item.ItemType = ListItemType.AlternatingItem And Not e.Item.ItemType = ListItemType.Item Then Exit Sub
        'carrega o controle (LINK BUTTON)
        Dim myTags As ValdaRex.ValueObjects.Tags = CType(e.Item.DataItem, ValdaRex.ValueObjects.Tags)
        Dim wlinkbutton As HyperLink = CType(e.Item.FindControl("lnktags"), HyperLink)

        wlinkbutton.Text = myTags.Name
        ' For example, a ListURL of "page?CTRTAGS=" becomes "page?CTRTAGS=" followed by the
        ' encrypted tag name.
        wlinkbutton.NavigateUrl = Me.ListURL & Encryption.EncQueryStr(myTags.Name)
    End Sub

    ''' <summary>
    ''' Raises a tracking event that records which news item was read, on which page, area and
    ''' portal, and by which user.
    ''' </summary>
    Private Sub GravaAcesso()
        ' Para exportar a informação sobre as noticias
        Dim oTrackingInfo As New ValdaRex.ValueObjects.Tracking
        With oTrackingInfo
            .MenuItemId = 0
            ' Id 42 is recorded as "NEWSID:42"; the menu item id is always 0 for news reads.
            .MenuPath = String.Format("NEWSID:{0}", Me.NoticiaId)
            .PageAlias = Settings.Request.CurrentPage.Alias
            .PageId = Settings.Request.CurrentPage.Id
            .AreaName = Settings.Request.CurrentPage.Area.Name
            .AreaId = Settings.Request.CurrentPage.Area.Id
            .PortalId = Settings.Request.CurrentPage.Area.Portal.Id
            .PortalName = Settings.Request.CurrentPage.Area.Portal.Name
            .TimeStamp = Now()

            ' Anonymous visitors are recorded with user id 0 and an empty user name.
            If Not Settings.CurrentUser Is Nothing Then
                .UserId = Settings.CurrentUser.Id
                .Username = Settings.CurrentUser.ToString
            Else
                .UserId = 0
                .Username = ""
            End If

            .UserIP = HttpContext.Current.Request.UserHostAddress
        End With

        ' The record is passed both as an XML string and as the object itself.
        Monitoring.Events.Raise(Monitoring.EventTypes.Tracking, "News Tracking", Library.Objects.ConvertObjectToString(oTrackingInfo, System.Configuration.SettingsSerializeAs.Xml), Monitoring.EventCodes.NewsTracking, oTrackingInfo)
    End Sub

#End Region

End Class
