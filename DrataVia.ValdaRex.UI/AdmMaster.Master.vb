' Gates the pages that use this master on admin access and a licensed feature, then fills the
' shared admin header. Init warns once per session when the license is close to expiring and
' emails a registration notice; Load runs the access checks and, on the first request only, fills
' the date, greeting and localized button labels; PreRender hides header panels whose content
' regions are empty and embeds the user's avatar as a data URI. The logoff handler clears the
' session and forms authentication before redirecting.
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.PortalCore.Security
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Objects.Interfaces
Imports DrataVia.AccessManagement
Imports System.Web
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Security

Partial Public Class AdmMaster
    Inherits System.Web.UI.MasterPage

    ''' <summary>
    ''' Position kept in ViewState, so it lasts only across postbacks of the same page; it reads as
    ''' 0 until something is stored.
    ''' </summary>
    Private Property CurrentNav As Integer
        Get
            If (ViewState("CurrentNav") Is Nothing) Then
                Return 0
            Else
                Return CInt(ViewState("CurrentNav"))
            End If
        End Get
        Set(Value As Integer)
            ' StateBag.Add replaces any earlier value under the same key.
            ViewState.Add("CurrentNav", Value)
        End Set
    End Property

    Private Sub Page_Init(sender As Object, e As System.EventArgs) Handles Me.Init

        'Throw the expiration message
        If Session("ExpireMessage") Is Nothing Then
            ' The license is read only while the session flag is unset, so this check runs at most
            ' once per session.
            Dim license As SELVILOR.License.Objects.License = SELVILOR.License.Manager.GetLicenseInfo()
            If license.Expiration.HasValue Then
                ' Both licenses that are already expired and those expiring within ten days match;
                ' with an expiry four days ahead the alert shows 4 in the "expires" text, and an
                ' expired license gives zero or a negative count.
                If license.Expiration.Value <= Now.AddDays(10) Then
                    Page.ClientScript.RegisterStartupScript(Page.GetType(),
                        "ExpireMessage", "alert('" & String.Format(MngGlossary.GetText("expires"), DateDiff(DateInterval.Day, Now, license.Expiration.Value)) & "');", True)
                    SendRegistration()
                End If
            End If
            ' The flag is set whether or not a warning was shown, so a license without an expiry
            ' date is not checked again in this session.
            Session.Add("ExpireMessage", True)
        End If

    End Sub

    Private Shared Sub SendRegistration()
        ' Every failure is swallowed, so a broken license read or mail send never stops page
        ' initialization.
        Try
            Dim license As SELVILOR.License.Objects.License = SELVILOR.License.Manager.GetLicenseInfo()
            Dim msg As String = "===========================================================================" & vbNewLine
            msg += "Cliente : " & license.Customer & vbNewLine
            msg += "Alias : " & license.Alias & vbNewLine
            msg += "Server : " & license.ServerName & vbNewLine
            ' A license without an expiry date is reported with the NOEXPIRE marker.
            If license.Expiration IsNot Nothing Then
                msg += "Expiração : " & license.Expiration.Value.ToShortDateString & vbNewLine
            Else
                msg += "Expiração : NOEXPIRE" & vbNewLine
            End If
            msg += "Tipo : " & license.LicenseType.ToString & vbNewLine
            msg += "===========================================================================" & vbNewLine
            Library.Email.SendEmail("REGISTRO EXPIRANDO : " & license.Customer & " :: " & license.ServerName, "registration@vendor.example", msg)
        Catch ex As Exception

        End Try
    End Sub

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load

        ' Response.Redirect ends the request, so the feature check and the rest of the page only
        ' run for admins.
        If Not PortalCore.Security.User.HasAdminAccess Then Response.Redirect(Management.Settings.AppSettings.Paths.Root & "AccessDenied.htm")
        If Not SELVILOR.License.Manager.IsFeatureLicensed("94FE5D41-99B9-44b1-B4C0-3EFE7205913B") Then Response.Redirect(Management.Settings.AppSettings.Paths.Root & "AccessDenied.htm?FEATURENOTALLOWED=94FE5D41-99B9-44b1-B4C0-3EFE7205913B")

        'Trata as tags que devem ser alteradas com a data e o próprio usuário
        If Not IsPostBack Then TrataRegionalization()

        'THIS IS A TOTAL HACK FOR THE 2022 RELEASE TO WORK - SEE WEBUSER
        If Not (Library.CacheManagement.GetFromCache("ztemplate2022") Is Nothing) AndAlso Library.CacheManagement.GetFromCache("ztemplate2022") = "true" Then divNavigation.Attributes.Remove("style")

    End Sub


    Private Sub TrataRegionalization()

        Dim lbl As Label = CType(FindControl("lbldate"), Label)

        If Not lbl Is Nothing Then
            ' The markup text "shortdate" picks the short date format; any other text gets the
            ' long date.
            If lbl.Text = "shortdate" Then
                lbl.Text = Library.DateTime.ToShortDate(Now)
            Else
                lbl.Text = Now.ToLongDateString
            End If
        End If

        lbl = CType(FindControl("lbluser"), Label)

        ' A current user without a full name is sent to logoff before the greeting is built.
        If Management.Settings.CurrentUser.FullName Is Nothing Then
            Response.Redirect(Management.Settings.AppSettings.Paths.Root & "logoff.aspx")
        End If

        If Not lbl Is Nothing Then lbl.Text = String.Format("{0}, {1}!", MngGlossary.GetText("hello"), Management.Settings.CurrentUser.ToString)

        If Not lblacoes Is Nothing Then lblacoes.Text = Globalization.Glossary.GetText("action", Nothing)
        If Not lblfiltros Is Nothing Then lblfiltros.Text = MngGlossary.GetText("filters")
        If Not meudadosbutton Is Nothing Then meudadosbutton.Text = MngGlossary.GetText("mydata")
        If Not dropdownportallabel Is Nothing Then dropdownportallabel.Text = MngGlossary.GetText("portal")
        If Not logoffbutton Is Nothing Then logoffbutton.Text = MngGlossary.GetText("logoff")
        If Not portalbuttonlabel Is Nothing Then portalbuttonlabel.Text = MngGlossary.GetText("portal")
        If Not studiobuttonlabel Is Nothing Then studiobuttonlabel.Text = MngGlossary.GetText("studio")

    End Sub

    Private Sub Page_PreRender(sender As Object, e As System.EventArgs) Handles Me.PreRender

        'if there is no action and no filter context, hide the header group
        If ActionContent.Controls.Count < 2 And FilterContent.Controls.Count < 2 Then
            pnlheader.Visible = False
            'if only there is no filter context, use extra space for actions
        ElseIf FilterContent.Controls.Count < 2 Then
            pnlfiltros.Visible = False
            'if there is no action context just hide actions group
        ElseIf ActionContent.Controls.Count < 2 Then
            pnlaction.Visible = False
        End If

        ' Runs on every render; the avatar file is read from disk each time, and a missing file
        ' falls back to the default photo.
        Dim currentUser As IUserInfo = AdvancedManagement.UserInfoManager.GetUser(Management.Settings.CurrentUser.Id)
        ' The avatar path is the users folder plus the user id plus the image file name, mapped to
        ' a physical path.
        If Not String.IsNullOrWhiteSpace(currentUser.Image1) AndAlso File.Exists(Server.MapPath(Management.Settings.AppSettings.Paths.Users & currentUser.Id & "/" & currentUser.Image1)) Then
            imgUser.Src = String.Format("data:image/png;base64,{0}", Convert.ToBase64String(File.ReadAllBytes(Server.MapPath(Management.Settings.AppSettings.Paths.Users & currentUser.Id & "/" & currentUser.Image1))))
        Else
            imgUser.Src = "data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAAC0AAAAtCAQAAACQEyoRAAAAoklEQVR4Ae3WuQ0DMAxDUY6RWVxqCbfZfwmnSmd8EGbuCOqfb5la12fV79Jz1aamTQM71mVTY82Ennv2jvPcZcBUBXQE07YAXQaMuKI546aI59x00003/X467Xxv6NfBvOvkb6xkzjld7/rRg3nDdqR05ekpof15+6lPnE8583Fi1QFqDiAj9B4OoIO5mrFY0Vxx/gpZuD0KWcAVAlBNv46+AR5dvGwF+g/lAAAAAElFTkSuQmCC"
        End If

        ' The tooltip uses the user record loaded for this render.
        imgUser.Attributes.Add("title", currentUser.FullName)

    End Sub

    Private Sub btnlogoff_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnLogoff.Click

        ' Whitelist, session and forms ticket are cleared before any redirect, so the user is
        ' signed out even if reading the setting fails.
        Try
            PortalCore.Security.Authentication.ClearWhiteList()
            HttpContext.Current.Session.Clear()
            HttpContext.Current.Session.Abandon()
            FormsAuthentication.SignOut()

            ' An empty default means an unset setting falls back to /login.aspx.
            Dim redirectTo As String = Library.Settings.GetSetting(Of String)("ValdaRex.LogoffRedirect", String.Empty)

            If Not String.IsNullOrWhiteSpace(redirectTo) Then
                HttpContext.Current.Response.Redirect(redirectTo)
            Else
                HttpContext.Current.Response.Redirect("/login.aspx")
            End If
        Catch ex As System.Threading.ThreadAbortException
            ' Response.Redirect ends the request by raising ThreadAbortException; rethrowing keeps
            ' the general catch from overriding the configured target with /login.aspx.
            Throw
        Catch ex As Exception
            HttpContext.Current.Response.Redirect("/login.aspx")
        End Try

    End Sub

    Public Function GetRegionalization() As String
        ' Gives only the language part of the current culture, for example "pt" under pt-BR.
        Return System.Globalization.CultureInfo.CurrentCulture.TwoLetterISOLanguageName
    End Function


End Class
