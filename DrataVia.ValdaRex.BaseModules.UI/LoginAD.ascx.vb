' Login form that checks credentials against an Active Directory domain, with local portal
' accounts as an optional fallback or first choice. On first display it localizes the labels and
' fills ddlDominios with domain names and their LDAP paths. It hides itself when a user is already
' signed in outside edit mode, or when no domains exist. btnok_Click uses the trylocal/preferlocal
' settings, each combined with Or with UseLocalFallBack/LocalUserFirst, to decide the order of AD
' and local attempts. A successful AD check is mapped to a portal user through a "WinLogon" lookup
' before that user is marked authenticated.
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.BaseProviders

Public Class LoginAD
    Inherits BaseModulesFactory

    Public Overrides ReadOnly Property Interactive As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property ModuleGUID As String
        Get
            Return "BD269303-2E2F-4D09-8726-928DFFEFE58B"
        End Get
    End Property

    Public Overrides ReadOnly Property ModuleName As String
        Get
            Return "LoginAD"
        End Get
    End Property

    Public Overrides ReadOnly Property MetadataCollection As System.Collections.Generic.List(Of ValdaRex.ValueObjects.Modules.Metadata)
        Get
            Dim ls As New System.Collections.Generic.List(Of ValdaRex.ValueObjects.Modules.Metadata)
            AddMetaData(ls, ValdaRex.ValueObjects.Modules.Metadata.InputTypes.Boolean, "redirecttohome", True)
            AddMetaData(ls, ValdaRex.ValueObjects.Modules.Metadata.InputTypes.Boolean, "trylocal", False)
            AddMetaData(ls, ValdaRex.ValueObjects.Modules.Metadata.InputTypes.Boolean, "preferlocal", False)
            Return ls
        End Get
    End Property

    Public Overrides Function LicenseOK() As Boolean
        ' The module counts as licensed only when the feature with this identifier is licensed.
        Dim retval As Boolean = SELVILOR.License.Manager.IsFeatureLicensed("BE635139-7383-4ba1-AF27-1FC018543B4A")
        Return retval
    End Function

    ''' <summary>
    ''' Code-side equivalents of trylocal and preferlocal; btnok_Click combines each with its
    ''' setting using Or, so either one turns the option on.
    ''' </summary>
    Public Property UseLocalFallBack() As Boolean
    Public Property LocalUserFirst() As Boolean

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' An empty login label marks the first setup; the label keeps its text on postbacks, so
        ' ddlDominios is not refilled and the chosen domain is kept.
        If lbllogin.Text = "" Then
            TrataRegionalization()
            MontaTela()
        End If
    End Sub

    Private Sub TrataRegionalization()
        lblDomain.Text = BaseModules.Management.MngGlossary.GetText("domain")
        lblpwd.Text = Globalization.Glossary.GetText("password", Nothing)
        lbllogin.Text = Globalization.Glossary.GetText("login", Nothing)
        btnok.Text = Globalization.Glossary.GetText("ok", Nothing)

    End Sub

    Private Sub MontaTela()
        ' In edit mode the form still shows, even for a signed-in user, but the button is
        ' disabled; btnok_Click also ignores edit mode.
        If Settings.Request.IsEditMode Then
            btnok.Enabled = False
        End If

        If Not Settings.CurrentUser Is Nothing AndAlso Settings.CurrentUser.Id > 0 AndAlso Not Settings.Request.IsEditMode Then
            HideMe()
            Return
        End If
        ddlDominios.Items.Clear()
        ' The ?. operator makes doms Nothing when ListDomains returns Nothing. That case and an
        ' empty list both hide the form.
        Dim doms As System.Collections.Generic.List(Of String) = ADLogin.ListDomains()?.ToList()
        If doms Is Nothing OrElse doms.Count = 0 Then
            HideMe()
            Return
        End If
        For i As Integer = 0 To doms.Count - 1
            ' The item value is the domain's LDAP path, used by ADLogin.ValidateLogin. The text is
            ' the domain name, used to build "domain\login" for the user lookup.
            ddlDominios.Items.Add(New System.Web.UI.WebControls.ListItem(doms(i), ADLogin.LDAPPaths(doms(i))))
        Next
        ' With one domain the picker is hidden, and LoginToAD then reads item 0 directly.
        If ddlDominios.Items.Count = 1 Then
            pnlDomain.Visible = False
        Else
            pnlDomain.Visible = True
        End If
    End Sub

    Protected Sub btnok_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnok.Click
        If Not Settings.Request.IsEditMode Then

            Dim logged As Boolean = False
            ' Resulting order: trylocal off gives AD only; trylocal on with preferlocal off gives
            ' AD then local; both on gives local then AD. preferlocal without trylocal changes
            ' nothing.
            Dim tryLocalFirst As Boolean = CBool(GetMetaValue("trylocal")) Or Me.UseLocalFallBack
            Dim preferLocalFirst As Boolean = CBool(GetMetaValue("preferlocal")) Or Me.LocalUserFirst

            If Not tryLocalFirst OrElse ((tryLocalFirst AndAlso Not preferLocalFirst)) Then
                logged = LoginToAD()
            End If
            If Not logged Then
                If tryLocalFirst Then
                    logged = LocalLogin()
                End If
            End If

            If Not logged Then
                If tryLocalFirst Then
                    If preferLocalFirst Then
                        logged = LoginToAD()
                    End If
                End If
            End If

            If Not logged Then
                ' One alert, with the glossary's failure text, is shown only after every permitted
                ' attempt has failed.
                Page.ClientScript.RegisterStartupScript(Page.GetType(), "LoginNOK", "alert('" + ValdaRex.Management.MngGlossary.LoginFailedMsg() + "');", True)
            End If
        End If
    End Sub

    Private Function LoginToAD() As Boolean
        Try
            Dim dom, domnm As String
            ' The panel's visibility mirrors the domain count set in MontaTela.
            If pnlDomain.Visible Then
                dom = ddlDominios.SelectedValue
                domnm = ddlDominios.SelectedItem.Text
            Else
                dom = ddlDominios.Items(0).Value
                domnm = ddlDominios.Items(0).Text
            End If
            If Not ADLogin.ValidateLogin(dom, txtlogin.Text, txtpwd.Text) Then
                Return False
            End If
            Dim user As DrataVia.Objects.Interfaces.IUserInfo = AccessManagement.AdvancedManagement.UserInfoManager.FindUser("WinLogon", domnm + "\" + txtlogin.Text)
            If user Is Nothing Then
                ' Valid directory credentials without a mapped portal user count as a failure, so
                ' btnok_Click can still try the local login.
                Monitoring.Events.Raise(Monitoring.EventTypes.Warning, "User Login", String.Format("User information not found for [{0}]", txtlogin.Text), Monitoring.EventCodes.UserNotDefined, Nothing)
                Return False
            End If
            ' The flag passed is the inverse of redirecttohome, so the default True passes False.
            PortalCore.Security.Authentication.UpdateAuthenticatedUser(user.Login, Not Boolean.Parse(GetMetaValue("redirecttohome")))
            Return True
        Catch ex As Exception
            ' Any exception is logged as an Error event and treated as a failed attempt, so the
            ' remaining fallback still runs.
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "User Login", ex.ToString(), Monitoring.EventCodes.UserNotDefined, Nothing)
            Return False
        End Try
    End Function

    Private Function LocalLogin() As Boolean
        ' Uses the same typed login and password and the same inverted redirecttohome flag as the
        ' AD path.
        Return PortalCore.Security.Authentication.AuthenticateUser(txtlogin.Text, txtpwd.Text, String.Empty, False, Not Boolean.Parse(GetMetaValue("redirecttohome")))
    End Function

End Class
