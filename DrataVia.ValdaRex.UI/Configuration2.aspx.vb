' Serves a configuration and diagnostics page that first checks access in Page_Load, then lets a
' site administrator, or anyone who enters the configured password, run actions from a side menu.
' Most handlers build an HTML fragment (license data, paths with a folder write test, database
' connection tests, or a settings summary) and add it as a literal to the phcontent placeholder.
' Setup, module, language and provider-driven actions return message lists that
' ShowConfigResultMessages renders as headers and item lists. State between requests is held in
' panel visibility: pnlLogin and pnlconfig swap after a good login, while pnlSetupType and
' pnlLanguage are hidden on every load and reopened only by their own buttons.
Imports DrataVia.Library
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.ValdaRex.PortalCore
Imports WF

Partial Public Class Configuration2
    Inherits System.Web.UI.Page

    Private Sub Page_Init(sender As Object, e As System.EventArgs) Handles Me.Init
        ' Disable Ajax (Partial Pages Update) depending on error handler settings on web.config.
        If Boolean.Parse(CStr(Settings.GetSetting(Of Boolean)("WFFramework.Monitoring.RaiseAllErrors", False))) Then
            ' ScriptManager.GetCurrent finds the manager on this page or its master page, and the
            ' property is set on it directly, so the page needs one to be present.
            ScriptManager.GetCurrent(Me.Page).EnablePartialRendering = False
        End If
    End Sub

    ''' <summary>
    ''' Decides who may use the page, sets the starting panels on the first request, and closes the
    ''' two sub-menus on every request.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' In setup mode the access check is skipped entirely, so anyone reaching the page gets the
        ' configuration panel.
        If Not Configurator.SetupMode Then
            ' Redirects when configuration is disabled (an absent setting counts as enabled), or
            ' when the user is not a site administrator and no password is configured. A
            ' non-administrator can therefore only stay on the page when a password exists, and
            ' then sees the login panel.
            If Not (Settings.GetSetting(Of Boolean)("Lorvavex.Configuration.Enable", True)) OrElse (Not DrataVia.ValdaRex.PortalCore.Security.User.IsSiteAdministrator AndAlso String.IsNullOrWhiteSpace(Settings.GetSetting(Of String)("Lorvavex.Configuration.Password", String.Empty))) Then
                Response.Redirect("AccessDenied.htm")
            End If
        End If

        ' Controls added to phcontent at run time last for one request only, so this prompt shows
        ' on the first load and is gone after any button postback.
        If Not Page.IsPostBack Then
            phcontent.Controls.Add(New LiteralControl("Selecione a ação ao lado"))

            If Configurator.SetupMode Then
                Me.pnlLogin.Visible = False
                Me.pnlconfig.Visible = True
            Else
                Me.pnlsetup.Visible = False
                ' Administrators see the configuration menu at once, and everyone else gets the
                ' login panel, because the two visibilities are always set as opposites here.
                Me.pnlconfig.Visible = DrataVia.ValdaRex.PortalCore.Security.User.IsSiteAdministrator
                Me.pnlLogin.Visible = Not (pnlconfig.Visible)
                ' The dynamic provider buttons are bound only on the first load outside setup
                ' mode. In setup mode the repeater keeps whatever visibility the markup gives it.
                LoadDynamic()
            End If
        End If

        ' These run on every request, postbacks included. Button click events fire after Load, so
        ' btnsetup_Click and btnLanguage_Click can show their panel again in the same request; any
        ' other action closes them.
        pnlSetupType.Visible = False
        pnlLanguage.Visible = False
    End Sub

    '  Login 
    Private Sub btnlogin_Click(sender As Object, e As EventArgs) Handles btnlogin.Click
        ' Only the emptiness check trims the input. The comparison below uses the raw text, so
        ' "secret " does not match a stored "secret".
        If Me.txtconfigpwd.Text.Trim <> "" Then
            Dim cfg As String = Settings.GetSetting(Of String)("Lorvavex.Configuration.Password", String.Empty)

            If Not String.IsNullOrWhiteSpace(cfg) Then
                ' The stored setting is passed through Encryption.DecQueryStr before comparing, so
                ' the configuration file keeps that encoded form rather than the plain password.
                cfg = Encryption.DecQueryStr(cfg)
                ' The comparison is exact and case-sensitive. On a mismatch nothing changes and no
                ' message is shown, so the login panel simply stays up.
                If Me.txtconfigpwd.Text.Equals(cfg) Then
                    Me.pnlLogin.Visible = False
                    Me.pnlconfig.Visible = True
                End If
            End If
        End If
    End Sub
    ' Login 

    ' Licença 
    Protected Sub btnlicense_Click(sender As Object, e As EventArgs)
        ' ResetLicense runs before the license is read, so this view reflects data read after that
        ' reset. btnlicdet_Click reads without resetting.
        SELVILOR.License.Manager.ResetLicense()
        Dim knd As SELVILOR.License.Objects.License
        knd = SELVILOR.License.Manager.GetLicenseInfo

        Dim tbl As String = "<table border=""0"" cellpadding=""2"" cellspacing=""0"">" &
                            "<tr><td colspan=2 align=center>Licença ValdaRex </td></tr>"

        tbl &= "<tr><td align=center colspan=""2""><hr style=""size:1; width:80%; "" /></td></tr>"
        tbl &= "<tr><td align=center colspan=""2""><B>DADOS DO SERVIDOR</B></td></tr>"
        tbl &= "<tr><td align=right>Server : </td><td>" & System.Web.HttpContext.Current.Server.MachineName.ToUpper & "</td></tr>"
        tbl &= "<tr><td align=right>Versão :</td><td>" & knd.Version & "</td></tr>"
        tbl &= "<tr><td align=right valign=middle>Arquivo :</td><td align=center>" & knd.FileName & "</td></tr>"

        tbl &= "<tr><td align=center colspan=""2""><B>DADOS DA LICENCA</B></td></tr>"
        ' Any status other than Valid is printed in red, along with the enum name as text.
        If knd.Status <> SELVILOR.License.Constantes.LicenseStatusValues.Valid Then
            tbl &= "<tr><td align=right>Status :</td><td style=""color:Red;""><b>" + knd.Status.ToString + "</b></td></tr>"
        Else
            tbl &= "<tr><td align=right>Status :</td><td><b>" + knd.Status.ToString + "</b></td></tr>"
        End If

        tbl &= "<tr><td align=right>Empresa :</td><td>" & knd.Customer & "</td></tr>"
        ' A license without an expiration date shows NOEXPIRE. Otherwise the date uses the short
        ' date format of the current thread culture.
        If knd.Expiration.HasValue Then
            tbl &= "<tr><td align=right>Expiração :</td><td><b>" & knd.Expiration.Value.ToShortDateString & "</b></td></tr>"
        Else
            tbl &= "<tr><td align=right>Expiração :</td><td><b>NOEXPIRE</b></td></tr>"
        End If
        tbl &= "<tr><td align=right>Tipo :</td><td>" & knd.LicenseType.ToString & "</td></tr>"
        tbl &= "<tr><td align=right>Servidor :</td><td>" & knd.ServerName & "</td></tr>"
        tbl &= "</table>"

        phcontent.Controls.Add(New LiteralControl(tbl))
    End Sub

    ''' <summary>
    ''' Builds the same server and license rows as btnlicense_Click, then adds one row per licensed
    ''' feature.
    ''' </summary>
    Private Sub btnlicdet_Click(sender As Object, e As EventArgs) Handles btnlicdet.Click
        Dim knd As SELVILOR.License.Objects.License
        knd = SELVILOR.License.Manager.GetLicenseInfo

        Dim tbl As String = "<table border=""0"" cellpadding=""2"" cellspacing=""0"">" &
                            "<tr><td colspan=2 align=center>Licença ValdaRex </td></tr>"

        tbl &= "<tr><td align=center colspan=""2""><hr style=""size:1; width:80%; "" /></td></tr>"
        tbl &= "<tr><td align=center colspan=""2""><B>DADOS DO SERVIDOR</B></td></tr>"
        tbl &= "<tr><td align=right>Server : </td><td>" & System.Web.HttpContext.Current.Server.MachineName.ToUpper & "</td></tr>"
        tbl &= "<tr><td align=right>Versão :</td><td>" & knd.Version & "</td></tr>"
        tbl &= "<tr><td align=right valign=middle>Arquivo :</td><td align=center>" & knd.FileName & "</td></tr>"

        tbl &= "<tr><td align=center colspan=""2""><B>DADOS DA LICENCA</B></td></tr>"
        If knd.Status <> SELVILOR.License.Constantes.LicenseStatusValues.Valid Then
            tbl &= "<tr><td align=right>Status :</td><td style=""color:Red;""><b>" + knd.Status.ToString + "</b></td></tr>"
        Else
            tbl &= "<tr><td align=right>Status :</td><td><b>" + knd.Status.ToString + "</b></td></tr>"
        End If

        tbl &= "<tr><td align=right>Empresa :</td><td>" & knd.Customer & "</td></tr>"
        If knd.Expiration.HasValue Then
            tbl &= "<tr><td align=right>Expiração :</td><td><b>" & knd.Expiration.Value.ToShortDateString & "</b></td></tr>"
        Else
            tbl &= "<tr><td align=right>Expiração :</td><td><b>NOEXPIRE</b></td></tr>"
        End If
        tbl &= "<tr><td align=right>Tipo :</td><td>" & knd.LicenseType.ToString & "</td></tr>"
        tbl &= "<tr><td align=right>Servidor :</td><td>" & knd.ServerName & "</td></tr>"

        ' Detalhes da Licença
        tbl &= "<tr><td align=center colspan=""2""><B>DETALHES DA LICENCA</B></td></tr>"
        Dim f As SELVILOR.License.Objects.Feature
        For Each f In knd.Features
            ' A feature value of zero prints only the product and feature names. Any other value
            ' is appended in brackets, so a value of 10 shows as "FeatureName  [10]".
            If f.FeatureValue = 0 Then
                tbl &= "<tr><td align=center>" & f.ProductName & "</td><td align=center>" & f.FeatureName & "</td></tr>"
            Else
                tbl &= "<tr><td align=center>" & f.ProductName & "</td><td align=center>" & f.FeatureName & "  [" & f.FeatureValue & "]</td></tr>"
            End If
        Next

        tbl &= "</table>"
        ' Clears anything added to phcontent earlier in this request, such as the first-load
        ' prompt, so only the detailed table shows.
        phcontent.Controls.Clear()
        phcontent.Controls.Add(New LiteralControl(tbl))
    End Sub
    ' Licença 

    Protected Sub btngrants_Click(sender As Object, e As EventArgs) Handles btngrants.Click
        Dim tbl As String = "<table border=""0"" cellpadding=""2"" cellspacing=""0"">" &
                            "<tr><td colspan=2 align=center>Permissionamento</td></tr>"

        tbl &= "<tr><td align=right>Server :</td><td>" & System.Web.HttpContext.Current.Server.MachineName.ToUpper & "</td></tr>"
        ' Reports only which authentication mode Settings says is active; no credential is checked
        ' here.
        If Settings.IsWindowsAuthentication Then
            tbl &= "<tr><td align=right>Autenticação :</td><td>Windows</td></tr>"
        Else
            tbl &= "<tr><td align=right>Autenticação :</td><td>Forms</td></tr>"
        End If

        ' The credentials setting is printed as stored whenever it is non-empty.
        If Settings.GetSetting("WFFramework.Security.Credentials", "") <> "" Then
            tbl &= "<tr><td align=right>Credenciais :</td><td>" & Settings.GetSetting("WFFramework.Security.Credentials", "") & "</td></tr>"
        Else
            tbl &= "<tr><td align=right>Credenciais :</td><td>Não definida</td></tr>"
        End If

        ' ValdaRex Settings.AppSettings.PATHS
        tbl &= "<tr><td align=right>Conteudo :</td><td>" & DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.RootContent & "</td></tr>"
        tbl &= "<tr><td align=right>Conteudo (F) :</td><td>" & DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.rootcontentphysical & "</td></tr>"
        tbl &= "<tr><td align=right>AppData :</td><td>" & DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.appdata & "</td></tr>"
        tbl &= "<tr><td align=right>AppData (F) :</td><td>" & DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.appdataphysical & "</td></tr>"
        tbl &= "<tr><td align=right>Pages :</td><td>" & DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.pages & "</td></tr>"
        tbl &= "<tr><td align=right>Pages (F) :</td><td>" & DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.pagesphysical & "</td></tr>"
        tbl &= "<tr><td align=right>SubPortal :</td><td>" & DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.subportal & "</td></tr>"
        tbl &= "<tr><td align=right>SubPortal (F) :</td><td>" & DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.subportalphysical & "</td></tr>"
        tbl &= "<tr><td align=right>Users :</td><td>" & DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.users & "</td></tr>"
        tbl &= "<tr><td align=right>Users (F) :</td><td>" & DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.UsersPhysical & "</td></tr>"

        ' Teste de pastas ValdaRex Settings.AppSettings.PATHS
        tbl &= TestFolders(DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.AppDataPhysical & "T_S_T_FOLDER", "AppData")
        ' Each call creates a T_S_T_FOLDER folder by plain string concatenation onto a physical
        ' path, so the folder lands inside that path only when the path ends with a separator.
        tbl &= TestFolders(DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.PagesPhysical & "T_S_T_FOLDER", "Pages")
        tbl &= TestFolders(DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.SubPortalPhysical & "T_S_T_FOLDER", "Subportals")
        tbl &= TestFolders(DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.UsersPhysical & "T_S_T_FOLDER", "Users")

        tbl &= "</table>"

        phcontent.Controls.Add(New LiteralControl(tbl))
    End Sub

    ''' <summary>
    ''' Builds four table rows for one location: create the folder, write a test file, delete the
    ''' file, delete the folder. Each step counts as OK only when no message comes back and the file
    ''' system confirms the expected state.
    ''' </summary>
    Private Function TestFolders(Path As String, Subject As String)
        Dim result As String = ""
        Dim msg As String = ""

        ' Pasta
        Folders.Create(Path, msg)
        ' The existence check is a second test beside the message, so a create that reports
        ' nothing but leaves no folder is still shown as ERRO.
        If (msg <> "") OrElse (Not IO.Directory.Exists(Path)) Then
            result &= "<tr><td align=right>Criação de diretório (" & Subject & "):</td><td>ERRO (verifique as permissões no servidor)</td></tr>"
        Else
            result &= "<tr><td align=right>Criação de diretório (" & Subject & "):</td><td>OK</td></tr>"
        End If

        ' Arquivo
        Files.WriteFile(Path & "\TSTFILE.TXT", "NENHUM CONTEUDO.ARQUIVO DE TESTE", msg, Nothing)
        ' The file is written inside the test folder, so this step reports ERRO when the folder
        ' step above failed.
        If (msg <> "") OrElse (Not IO.File.Exists(Path & "\TSTFILE.TXT")) Then
            result &= "<tr><td align=right>Criação de arquivo (" & Subject & "):</td><td>ERRO (verifique as permissões no servidor)</td></tr>"
        Else
            result &= "<tr><td align=right>Criação de arquivo (" & Subject & "):</td><td>OK</td></tr>"
        End If

        ' For deletes the check is reversed: the file must no longer exist.
        Files.DeleteFile(Path & "\TSTFILE.TXT", msg)
        If (msg <> "") OrElse (IO.File.Exists(Path & "\TSTFILE.TXT")) Then
            result &= "<tr><td align=right>Exclusão de arquivo (" & Subject & "):</td><td>ERRO (verifique as permissões no servidor)</td></tr>"
        Else
            result &= "<tr><td align=right>Exclusão de arquivo (" & Subject & "):</td><td>OK</td></tr>"
        End If

        ' The folder is deleted last, once the file is gone, so a failed file delete can leave the
        ' folder non-empty and make this step report ERRO too.
        Folders.Delete(Path, msg)
        If (msg <> "") OrElse (IO.Directory.Exists(Path)) Then
            result &= "<tr><td align=right>Exclusão de diretório (" & Subject & "):</td><td>ERRO (verifique as permissões no servidor)</td></tr>"
        Else
            result &= "<tr><td align=right>Exclusão de diretório (" & Subject & "):</td><td>OK</td></tr>"
        End If

        Return result
    End Function

    ''' <summary>
    ''' Opens and closes each configured connection string to show whether it connects. It then
    ''' reports, for each of the three expected names, whether it is present, covered by a generic
    ''' "connectionstring" entry, or missing.
    ''' </summary>
    Private Sub btndatabase_Click(sender As Object, e As EventArgs) Handles btndatabase.Click
        Dim tbl As String = "<table border=""0"" cellpadding=""2"" cellspacing=""0"">" &
                            "<tr><td colspan=2 align=center>Acesso a dados</td></tr>"

        ' With no connection strings at all, only the "none configured" row is shown and the
        ' per-name summary is skipped.
        If System.Configuration.ConfigurationManager.ConnectionStrings.Count = 0 Then
            tbl &= "<tr><td align=right></td><td>Nenhuma conexão configurada !</td></tr>"
        Else
            Dim hasWFFramework As Boolean = False
            Dim hasValdaRex As Boolean = False
            Dim hasWFContent As Boolean = False
            Dim useConnectionString As Boolean = False
            Dim cnt As Short
            For cnt = 0 To CShort(System.Configuration.ConfigurationManager.ConnectionStrings.Count - 1)
                ' Entries named LocalSqlServer are neither tested nor listed.
                If System.Configuration.ConfigurationManager.ConnectionStrings(cnt).Name <> "LocalSqlServer" Then
                    Try
                        ' Names are compared in lower case, so "WFFramework" and "wfframework"
                        ' both count.
                        If System.Configuration.ConfigurationManager.ConnectionStrings.Item(cnt).Name.ToLower = "connectionstring" Then
                            useConnectionString = True
                        End If
                        If System.Configuration.ConfigurationManager.ConnectionStrings.Item(cnt).Name.ToLower = "wfframework" Then
                            hasWFFramework = True
                        End If
                        If System.Configuration.ConfigurationManager.ConnectionStrings.Item(cnt).Name.ToLower = "valdarex" Then
                            hasValdaRex = True
                        End If
                        If System.Configuration.ConfigurationManager.ConnectionStrings.Item(cnt).Name.ToLower = "wfcontent" Then
                            hasWFContent = True
                        End If

                        ' The flags above are set before the connection opens, so a name that
                        ' fails to connect still counts as present in the summary. Every entry is
                        ' opened with SqlConnection, whatever provider name it lists.
                        Dim objConn As New System.Data.SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings(cnt).ConnectionString)
                        objConn.Open()
                        objConn.Close()

                        tbl &= "<tr><td align=right>" & System.Configuration.ConfigurationManager.ConnectionStrings(cnt).Name & " (" & System.Configuration.ConfigurationManager.ConnectionStrings(cnt).ProviderName & ") :</td><td>OK</td></tr>"
                    Catch ex As Exception
                        tbl &= "<tr><td align=right valign=top>" & System.Configuration.ConfigurationManager.ConnectionStrings(cnt).Name & " (" & System.Configuration.ConfigurationManager.ConnectionStrings(cnt).ProviderName & ") :</td><td>ERRO NA CONEXÃO !<br />" & ex.Message & "</td></tr>"
                    End Try
                End If
            Next
            ' Example: with only "connectionstring" defined, all three names show
            ' ConnectionString. With neither that entry nor "wfframework" defined, WFFramework
            ' shows FALTANDO. A name that is present adds no summary row.
            If (Not hasWFFramework) And useConnectionString Then
                tbl &= "<tr><td align=right>WFFramework :</td><td>ConnectionString</td></tr>"
            ElseIf Not hasWFFramework Then
                tbl &= "<tr><td align=right>WFFramework :</td><td>FALTANDO !</td></tr>"
            End If

            If (Not hasValdaRex) And useConnectionString Then
                tbl &= "<tr><td align=right>ValdaRex :</td><td>ConnectionString</td></tr>"
            ElseIf Not hasValdaRex Then
                tbl &= "<tr><td align=right>ValdaRex :</td><td>FALTANDO !</td></tr>"
            End If

            If (Not hasWFContent) And useConnectionString Then
                tbl &= "<tr><td align=right>WFContent :</td><td>ConnectionString</td></tr>"
            ElseIf Not hasWFContent Then
                tbl &= "<tr><td align=right>WFContent :</td><td>FALTANDO !</td></tr>"
            End If
        End If

        tbl &= "</table>"

        phcontent.Controls.Add(New LiteralControl(tbl))
    End Sub

    ''' <summary>
    ''' Summarizes the main settings as an HTML table, using the same defaults the settings reads
    ''' pass in when a key is absent: 5 minutes for both caches, online status, and "00:05" for the
    ''' scheduler interval.
    ''' </summary>
    Private Sub btnconfig_Click(sender As Object, e As EventArgs) Handles btnconfig.Click
        Dim body As New System.Text.StringBuilder

        body.AppendLine("<table border=""0"" cellpadding=""2"" cellspacing=""0"">")
        body.AppendLine("<tr><td colspan=2 align=center>" & "Configurações" & "</td></tr>")

        ' Monitoring
        If (Settings.GetSetting(Of Boolean)("WFFramework.Monitoring.RaiseAllErrors", False) = True) Then
            ' An absent RaiseAllErrors setting counts as False here and shows Produção, matching
            ' Page_Init, which reads it with False and keeps partial rendering on.
            body.AppendLine("<tr><td align=right>Tratamento de erros :</td><td>Desenvolvimento</td></tr>")
        Else
            body.AppendLine("<tr><td align=right>Tratamento de erros :</td><td>Produção</td></tr>")
        End If
        body.AppendFormat("<tr><td align=right>Tempo de cache dinamico :</td><td>{0} min.</td></tr>", Settings.GetSetting(Of Integer)("WFFramework.Cache.TimeSpan", 5))
        body.AppendLine()
        body.AppendFormat("<tr><td align=right>Tempo de cache estatico :</td><td>{0} min.</td></tr>", Settings.GetSetting(Of Integer)("WFFramework.Cache.Static", 5))
        body.AppendLine()

        ' Site
        If (Settings.GetSetting(Of Boolean)("ValdaRex.SiteOnline", True) = True) Then
            ' The site status setting defaults to True, so a missing key reports Online.
            body.AppendLine("<tr><td align=right>Status do site :</td><td>Online</td></tr>")
        Else
            body.AppendLine("<tr><td align=right>Status do site :</td><td>Offline</td></tr>")
        End If

        ' Encapsulate Users
        If Settings.EncapsulateOwner Then
            body.AppendLine("<tr><td align=right>Encapsulamento de usuários :</td><td>Habilitado</td></tr>")
        Else
            body.AppendLine("<tr><td align=right>Encapsulamento de usuários :</td><td>Desabilitado</td></tr>")
        End If

        ' ValdaRex Paths Settings.AppSettings.PATHS
        body.AppendFormat("<tr><td align=right>Path Fisico :</td><td>{0}</td></tr>", DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.RootPhysical)
        body.AppendLine()
        body.AppendFormat("<tr><td align=right>Path Fisico (WFContent) :</td><td>{0}</td></tr>", DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.rootcontentphysical)
        body.AppendLine()
        body.AppendFormat("<tr><td align=right>Path Fisico (Pages) :</td><td>{0}</td></tr>", DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.pagesphysical)
        body.AppendLine()
        body.AppendFormat("<tr><td align=right>Path Fisico (AppData) :</td><td>{0}</td></tr>", DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.appdataphysical)
        body.AppendLine()
        body.AppendFormat("<tr><td align=right>Path Fisico (SubPortals) :</td><td>{0}</td></tr>", DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.subportalphysical)
        body.AppendLine()

        ' WFFramework Paths
        If Not String.IsNullOrWhiteSpace(Settings.GetSetting("WFFramework.AdmMenuPath", String.Empty)) Then
            ' Showing the configuration also rewrites stored menu item URLs through AjustaMenuAdm
            ' whenever an admin menu path is set. Viewing this report therefore changes data.
            AjustaMenuAdm()
            body.AppendFormat("<tr><td align=right>Menu Administrativo :</td><td>Path relativo - {0}</td></tr>", Settings.GetSetting("WFFramework.AdmMenuPath", String.Empty))
            body.AppendLine()
        End If

        ' ValdaRex Scheduler
        body.AppendFormat("<tr><td align=right>Intervalo para agendamento :</td><td>{0}</td></tr>", Settings.GetSetting("ValdaRex.SchedulerInterval", "00:05"))
        ' The scheduler interval is shown as the raw setting text; it is not parsed or validated.
        body.AppendLine()

        body.AppendLine("</table>")

        phcontent.Controls.Add(New LiteralControl(body.ToString))
    End Sub

    ''' <summary>
    ''' Prefixes root-relative menu item URLs with the admin menu path and saves each changed item.
    ''' </summary>
    Private Sub AjustaMenuAdm()
        Dim menuadm As String = Settings.GetSetting("WFFramework.AdmMenuPath", String.Empty)
        If Not String.IsNullOrWhiteSpace(menuadm) Then
            ' Loads the menu items whose URLs are rewritten below.
            Dim lst = DrataVia.Menu.Management.MenuItem.List(Nothing, Nothing, 0, 0, Nothing)
            ' A path configured as "adm" becomes "/adm", so the prefix is always root-relative. An
            ' item "/users.aspx" then becomes "/adm/users.aspx".
            If Not menuadm.StartsWith("/") Then
                menuadm = "/" & menuadm
            End If

            For Each itm In lst
                ' Only root-relative URLs are prefixed; absolute or relative ones are left alone.
                ' The StartsWith check keeps repeated runs from prefixing twice; it compares the
                ' whole folder segment, so a URL such as /admin.aspx still gets the prefix.
                If itm.Url.StartsWith("/") Then
                    If Not itm.Url.StartsWith(menuadm.TrimEnd("/"c) & "/") Then
                        itm.Url = menuadm & itm.Url
                        ' Handles a prefix ending in a slash: "/adm/" plus "/users.aspx" gives
                        ' "/adm//users.aspx", which becomes "/adm/users.aspx". Only the slash at
                        ' the joint is removed.
                        If menuadm.EndsWith("/") Then itm.Url = itm.Url.Remove(menuadm.Length - 1, 1)
                        ' Each changed item is saved on its own. Items already under the prefix
                        ' are skipped and never updated.
                        DrataVia.Menu.Management.MenuItem.Update(itm)
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Turns a configuration result into HTML: header messages become h3 elements, and runs of
    ''' other messages become li items inside a ul. Error entries get their own CSS class.
    ''' </summary>
    Private Sub ShowConfigResultMessages(ByVal result As Configurator.ConfigurationResult)
        If result IsNot Nothing Then
            If result.Messages IsNot Nothing AndAlso result.Messages.Any Then
                Dim sb As New System.Text.StringBuilder
                Dim itemListOpened As Boolean = False

                For Each resultMsg As Configurator.ConfigurationResult.ConfigurationResultMessage In result.Messages
                    If resultMsg.IsHeader Then
                        ' A header ends the current item list. For example, [Header A, item 1,
                        ' item 2, Header B] renders as h3, ul with two li, closing ul, then h3.
                        If itemListOpened Then
                            sb.AppendLine("</ul>")
                            itemListOpened = False
                        End If
                        If resultMsg.IsError Then
                            sb.AppendLine(String.Format("<h3 class=""errorHeader"">{0}</h3>", resultMsg.Message))
                        Else
                            sb.AppendLine(String.Format("<h3 class=""msgHeader"">{0}</h3>", resultMsg.Message))
                        End If
                    Else
                        ' The first item after a header, or at the start, opens a new list.
                        If Not itemListOpened Then
                            sb.AppendLine("<ul class=""itemList"">")
                            itemListOpened = True
                        End If
                        If resultMsg.IsError Then
                            sb.AppendLine(String.Format("<li class=""errorItem"">{0}</li>", resultMsg.Message))
                        Else
                            sb.AppendLine(String.Format("<li class=""listItem"">{0}</li>", resultMsg.Message))
                        End If
                    End If
                Next
                ' Nothing is added when the result is Nothing or holds no messages.
                phcontent.Controls.Add(New LiteralControl(sb.ToString))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only reveals the setup type choices. The setup itself runs from btnEmpty, btnBasic or
    ''' btnContent in a later postback.
    ''' </summary>
    Private Sub btnsetup_Click(sender As Object, e As EventArgs) Handles btnsetup.Click
        Me.pnlSetupType.Visible = True
    End Sub

    Private Sub btnEmpty_Click(sender As Object, e As EventArgs) Handles btnEmpty.Click
        ' Each setup button passes only its mode to Configurator.Setup and shows the returned
        ' messages.
        ShowConfigResultMessages(Configurator.Setup(Configurator.ConfigurationModes.Empty, Nothing))
    End Sub

    Private Sub btnBasic_Click(sender As Object, e As EventArgs) Handles btnBasic.Click
        ShowConfigResultMessages(Configurator.Setup(Configurator.ConfigurationModes.Basic, Nothing))
    End Sub

    Private Sub btnContent_Click(sender As Object, e As EventArgs) Handles btnContent.Click
        ShowConfigResultMessages(Configurator.Setup(Configurator.ConfigurationModes.CustomerContent, Nothing))
    End Sub

    Private Sub btnmodules_Click(sender As Object, e As EventArgs) Handles btnmodules.Click
        ' Runs module configuration and shows its messages the same way as the setup buttons.
        ShowConfigResultMessages(Configurator.Modules(Nothing, True, False))
    End Sub

    ''' <summary>
    ''' Binds the repeater to the registered config providers that have setup button text. The
    ''' repeater is hidden when the list is empty or no provider has text.
    ''' </summary>
    Private Sub LoadDynamic()
        Me.repdynamic.Visible = False
        Dim result = PortalConfigProviders.GetProviderList
        If result IsNot Nothing AndAlso result.Count <> 0 Then
            Dim providerList = From pvd In result
                Where Not String.IsNullOrWhiteSpace(pvd.SetupButtonText)
                Select pvd

            ' The query runs each time it is enumerated, so Count and the data binding both filter
            ' the provider list again.
            If providerList IsNot Nothing AndAlso providerList.Count <> 0 Then
                Me.repdynamic.Visible = True
                Me.repdynamic.DataSource = providerList
                Me.repdynamic.DataBind()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets up each repeater button for its provider: the label comes from the setup text, and the
    ''' control identifier travels as the command argument.
    ''' </summary>
    Private Sub repdynamic_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles repdynamic.ItemDataBound
        If e.Item.DataItem IsNot Nothing Then
            Dim pvd As PortalConfigProvider = CType(e.Item.DataItem, PortalConfigProvider)
            Dim btn As Button = CType(e.Item.FindControl("dynCommand"), Button)
            btn.Text = pvd.SetupButtonText
            btn.CommandName = "EXECSETUP"
            ' repdynamic_ItemCommand looks up the provider by this value, so it must match what
            ' PortalConfigProviders.GetProvider accepts.
            btn.CommandArgument = pvd.ControlIdentifier
        End If
    End Sub

    ''' <summary>
    ''' Uses the command argument both to find the provider and as the argument to its ExecuteSetup.
    ''' CommandName is not checked, so any command from the repeater runs the setup.
    ''' </summary>
    Private Sub repdynamic_ItemCommand(source As Object, e As RepeaterCommandEventArgs) Handles repdynamic.ItemCommand
        Dim result As List(Of PortalConfigProvider.ExecResult) = PortalConfigProviders.GetProvider(CStr(e.CommandArgument)).ExecuteSetup(CStr(e.CommandArgument))

        ' Copies each provider result into a ConfigurationResult, keeping message, error and
        ' header flags, so the shared renderer can show it.
        Dim rslt As New Configurator.ConfigurationResult
        For Each itm In result
            rslt.Add(itm.ExecMessage, itm.IsError, itm.IsHeader)
        Next
        ShowConfigResultMessages(rslt)
    End Sub

    Private Sub btnLanguage_Click(sender As Object, e As EventArgs) Handles btnLanguage.Click
        ' Like btnsetup_Click, this only reveals the language buttons; each of those passes its
        ' culture name to Configurator.ChangeLanguage.
        Me.pnlLanguage.Visible = True
    End Sub

    Private Sub bntPT_Click(sender As Object, e As EventArgs) Handles bntPT.Click
        ' The ChangeLanguage result is cast to ConfigurationResult so it can be shown by the same
        ' message renderer as the setup actions.
        ShowConfigResultMessages(CType(Configurator.ChangeLanguage("pt-BR"), Configurator.ConfigurationResult))
    End Sub

    Private Sub btnEN_Click(sender As Object, e As EventArgs) Handles btnEN.Click
        ShowConfigResultMessages(CType(Configurator.ChangeLanguage("en-US"), Configurator.ConfigurationResult))
    End Sub

    Private Sub btnES_Click(sender As Object, e As EventArgs) Handles btnES.Click
        ShowConfigResultMessages(CType(Configurator.ChangeLanguage("es-ES"), Configurator.ConfigurationResult))
    End Sub
End Class
