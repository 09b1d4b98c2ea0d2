' Shows one Noticia record inside a portal page as a licensed, configurable module. Page_Load
' decrypts a return URL and record id from the request into view-state properties and calls
' LoadNews. LoadNews records an access event, redirects or enforces reader roles, and fills the
' labels according to the metadata flags. PreRender can take the id from the request's context
' items instead. When no readable record remains, HideorReturn either sends the user back or hides
' the module.
Imports System.Web
Imports System.Web.UI
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.ValdaRex.ValueObjects.Modules
Imports DrataVia.ValdaRex.PortalCore.Modules
Imports DrataVia.ValdaRex.BaseModules.Management
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.UI.Modules
Imports DrataVia.ValdaRex.BaseModules.ValueObjects
Imports DrataVia.ValdaRex.ValueObjects

Partial Public Class NewsReader1
    Inherits BaseModulesFactory
    Implements ILicensedModule

    Public Overrides ReadOnly Property Interactive As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property ModuleGUID As String
        Get
            Return "326B0A6C-DDBE-4eda-9670-C3C1DCF574F6"
        End Get
    End Property
    Public Overrides ReadOnly Property ModuleName As String
        Get
            Return "newsreader"
        End Get
    End Property
    Public Overrides Function LicenseOK() As Boolean Implements ILicensedModule.LicenseOK
        ' The module is only usable when the license manager reports this feature id as licensed.
        Return SELVILOR.License.Manager.IsFeatureLicensed("48B88648-9379-4986-BFBC-313AE5334C12")
    End Function

    Public Overrides ReadOnly Property MetadataCollection As System.Collections.Generic.List(Of Metadata)
        Get
            ' Each of the seven Boolean flags defaults to True, so every part of the record is
            ' shown until configured otherwise. LoadNews reads them back through GetMetaValue.
            Dim medCollection As New List(Of Metadata)
            AddMetaData(medCollection, Metadata.InputTypes.Boolean, "showsubtitle", True)
            AddMetaData(medCollection, Metadata.InputTypes.Boolean, "showdate", True)
            AddMetaData(medCollection, Metadata.InputTypes.Boolean, "showtime", True)
            AddMetaData(medCollection, Metadata.InputTypes.Boolean, "showsource", True)
            AddMetaData(medCollection, Metadata.InputTypes.Boolean, "showauthor", True)
            AddMetaData(medCollection, Metadata.InputTypes.Boolean, "showtags", True)
            AddMetaData(medCollection, Metadata.InputTypes.Boolean, "showback", True)
            AddMetaData(medCollection, Metadata.InputTypes.GalleryLookup, "listurl", 0)
            Return medCollection
        End Get
    End Property

    Public Property NoticiaId() As Integer
        Get
            ' A missing view-state entry reads as 0, which every caller treats as "no record".
            If ViewState("NoticiaId") Is Nothing Then
                Return 0
            End If
            Return CType(ViewState("NoticiaId"), Integer)
        End Get
        Set(ByVal Value As Integer)
            ' Writing only on a change means assigning 0 while nothing is stored adds no
            ' view-state entry.
            If Value <> NoticiaId Then
                ViewState.Add("NoticiaId", Value)
            End If
        End Set
    End Property

    Public Property ReturnURL() As String
        Get
            ' Reads as an empty string when unset, and both HideorReturn and the back link test
            ' for that.
            If ViewState("ReturnURL") Is Nothing Then
                Return ""
            End If
            Return CType(ViewState("ReturnURL"), String)
        End Get
        Set(value As String)
            ViewState.Add("ReturnURL", value)
        End Set
    End Property
    ''' <summary>
    ''' LoadParameters
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        'Load Parameters

        If Not String.IsNullOrEmpty(Request.Item("CTRRETURL")) Then
            ' Request.Item searches the query string, form, cookies and server variables. The
            ' value arrives encrypted and is decoded before being kept in view state, so it
            ' survives postbacks.
            ReturnURL = Library.Encryption.DecQueryStr(Request.Item("CTRRETURL"))
        End If
        If Not String.IsNullOrEmpty(Request.Item("CTRNOTID")) Then
            ' A decoded id that is not positive leaves nothing to load, and PreRender then hides
            ' the module or redirects.
            NoticiaId = Library.Encryption.DecNumber(Request.Item("CTRNOTID"))
        End If
        If NoticiaId > 0 Then LoadNews()
    End Sub

    ''' <summary>
    ''' RenderControl
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender

        'RenderControl
        If HttpContext.Current.Items.Item("CTRNOTID") IsNot Nothing Then
            ' A numeric id placed in the context items by other code for this request replaces the
            ' one stored in view state. This runs after Page_Load, so LoadNews has already run by
            ' then.
            If IsNumeric(HttpContext.Current.Items.Item("CTRNOTID")) Then
                NoticiaId = CType(HttpContext.Current.Items.Item("CTRNOTID"), Integer)
            End If
        End If
        If NoticiaId = 0 Then HideorReturn()
    End Sub


    Private Sub LoadNews()
        Dim objNoticia As ValueObjects.Noticia = Management.Noticia.Load(NoticiaId)
        ' Covers both a null result and a record whose Id is below 1.
        If IsNothing(objNoticia) OrElse objNoticia.Id < 1 Then
            HideorReturn()
            Exit Sub
        End If
        'AcessTracking
        GravaAcesso()
        If objNoticia.PageId > 0 Then
            ' A record tied to a portal page is shown by that page instead.
            ' Response.Redirect(String) ends the current response.
            Response.Redirect(PortalPage.GetURL(objNoticia.PageId))
            Exit Sub
        End If
        If objNoticia.Readers <> "" Then
            ' Roles set on the record itself take precedence over the roles of its Editorias.
            If Not (Security.User.IsInRoles(objNoticia.Readers, True, False)) Then
                HideorReturn()
                Exit Sub
            End If
        Else
            Dim hasrole As Boolean = False
            ' The user needs a reader role in at least one Editoria. A record with no Editorias
            ' leaves hasrole False, so it is hidden.
            For i = 0 To objNoticia.Editorias.Count - 1
                If Security.User.IsInRoles(objNoticia.Editorias(i).Readers, True, False) Then
                    hasrole = True
                    Exit For
                End If
            Next
            If Not hasrole Then
                HideorReturn()
                Exit Sub
            End If
        End If
        With objNoticia
            lbltitulo.Text = .Titulo

            If CType(GetMetaValue("showsubtitle"), Boolean) Then
                lblsubtitulo.Text = .Subtitulo
            Else
                lblsubtitulo.Visible = False
            End If
            If Not String.IsNullOrEmpty(.ImgBanner) Then
                ' The banner path is the folder that CentralNoticias.Tools.NewsPath builds for
                ' this id, followed by the stored file name.
                newsimg.Src = CentralNoticias.Tools.NewsPath(NoticiaId) & .ImgBanner
            Else
                newsimg.Visible = False
            End If
            If CType(GetMetaValue("showdate"), Boolean) Then
                lblData.Text = Library.DateTime.ToShortDate(.Criacao)
            Else
                lblData.Visible = False
            End If
            If CType(GetMetaValue("showtime"), Boolean) Then
                ' The separator is added only when the date is also shown, so a time of 10:30
                ' renders as " - 10:30" after the date, or as "10:30" alone.
                If CType(GetMetaValue("showdate"), Boolean) Then
                    lblHora.Text = " - "
                Else
                    lblHora.Text = ""
                End If
                lblHora.Text &= .Criacao.ToShortTimeString
            Else
                lblHora.Visible = False
            End If
            If CType(GetMetaValue("showsource"), Boolean) Then
                ' Text is appended to the label's markup text. Turning off view state makes each
                ' request start from that markup text, so the value is not appended twice after a
                ' postback.
                lblFonte.EnableViewState = False
                lblFonte.Text &= .Fonte
            Else
                lblFonte.Visible = False
            End If
            If CType(GetMetaValue("showauthor"), Boolean) Then
                lblAuthor.Visible = True
                lblAuthor.EnableViewState = False
                Dim uAutor As Objects.Interfaces.IUserInfo = AccessManagement.AdvancedManagement.UserInfoManager.GetUser(objNoticia.Criador)
                If uAutor IsNot Nothing Then
                    lblAuthor.Text &= uAutor.FullName
                Else
                    lblAuthor.Text &= "N/A"

                End If
            Else
                lblAuthor.Visible = False
            End If
            ' The content is added as a LiteralControl, so it is written to the page as markup
            ' without HTML encoding.
            phnoticia.Controls.Add(TryCast(New LiteralControl(.Conteudo), Control))
        End With
        If CType(GetMetaValue("showback"), Boolean) Then
            lnkback.Visible = True
            If ReturnURL <> "" Then
                lnkback.NavigateUrl = ReturnURL

            Else
                ' With no decrypted return URL, the back link falls back to the request-level
                ' return URL from Settings.
                lnkback.NavigateUrl = Settings.Request.ReturnURL
            End If
        Else
            lnkback.Visible = False
        End If
    End Sub

    Private Sub HideorReturn()
        ' A stored return URL takes priority, and the user is redirected there. Otherwise HideMe
        ' is used.
        If ReturnURL <> "" Then
            Response.Redirect(ReturnURL)
        Else
            HideMe()
        End If
    End Sub


    Private Sub GravaAcesso()
        Dim RecAccess As New Tracking
        With RecAccess
            .MenuItemId = 0
            ' For example, id 42 gives "NEWSID:42", which ties the tracking record to the Noticia
            ' because MenuItemId is 0.
            .MenuPath = String.Format("NEWSID:{0}", NoticiaId)
            .PageAlias = Settings.Request.CurrentPage.Alias
            .PageId = Settings.Request.CurrentPage.Id
            .AreaName = Settings.Request.CurrentPage.Area.Name
            .AreaId = Settings.Request.CurrentPage.Area.Id
            .PortalId = Settings.Request.CurrentPage.Area.Portal.Id
            .PortalName = Settings.Request.CurrentPage.Area.Portal.Name
            .TimeStamp = Now
            If Not Settings.CurrentUser Is Nothing Then
                .UserId = Settings.CurrentUser.Id
                .Username = Settings.CurrentUser.ToString()
            Else
                ' Anonymous readers are logged with user id 0 and an empty user name.
                .UserId = 0
                .Username = ""
            End If
            .UserIP = HttpContext.Current.Request.UserHostAddress

        End With
        ' The record is sent twice: serialized to XML as the event text, and as the object itself,
        ' under the NewsAccessReaded event code.
        Monitoring.Events.Raise(Monitoring.EventTypes.Tracking, "News Tracking", Library.Objects.ConvertObjectToString(RecAccess, Configuration.SettingsSerializeAs.Xml), Monitoring.EventCodes.NewsAccessReaded, RecAccess)
    End Sub

End Class
