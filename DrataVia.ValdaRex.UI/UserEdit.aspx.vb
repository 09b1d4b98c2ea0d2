' Creates, edits or clones a user and keeps its user record, membership account, role and
' role-group assignments and profile properties in step. On the first request, ids in the query
' string are decrypted into view-state properties. RestoreValues then fills the form and records
' which of the user's roles and groups the signed-in editor may see, and LoadMembership shows the
' account status. The OK button calls AddUser when UserId is 0 and UpdateUser otherwise. Both
' validate the form, write the user record, upload images, hand the chosen access to AddAccess,
' which compares it with that record, and save the profile values whose controls LoadProfileFields
' builds on every request.
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.ValdaRex.Management
Imports DrataVia.AccessManagement
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.AccessManagement.RoleManager
Imports DrataVia.BaseProviders
Imports DrataVia.Library
Imports DrataVia.Objects.Interfaces
Imports DrataVia.Objects
Imports DrataVia.Monitoring
Imports DrataVia.Logs
Imports DrataVia.Globalization
Imports DrataVia.ValdaRex.Management.Settings
Imports DrataVia.ServerControls
Imports Membership = System.Web.Security.Membership

Partial Public Class UserEdit
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set by DateError when the birth date picker raises its format event; CheckDateFormat clears
    ''' it before the check and reads it afterwards.
    ''' </summary>
    Dim _dateErrorRaised As Boolean
    ''' <summary>
    ''' Runs at the start of every Page_Load, postbacks included, and checks the caller's admin
    ''' access against the users list page path; derived pages can replace the check.
    ''' </summary>
    Protected Overridable Sub CheckAccess()
        PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/Registration/Users.aspx")
    End Sub
#Region "Properties"
    ''' <summary>
    ''' Kept in view state so it survives postbacks; 0 when it was never set. The user record's
    ''' Owner is taken from here when a user is added.
    ''' </summary>
    Private Property PortalID() As Int32
        Get
            If ViewState("PortalID") Is Nothing Then
                Return 0
            Else
                Return ViewState("PortalID")
            End If

        End Get
        Set(ByVal Value As Int32)
            ' The value must be stored before the lookup below, because the lookup reads PortalID
            ' back through the getter.
            ViewState.Add("PortalID", Value)
            Dim mPortal As ValueObjects.Portal = Management.Portal.GetInfo(PortalID)
            Me.lblportal.Text = mPortal.Name
        End Set
    End Property
    ''' <summary>
    ''' A value of 0 means no saved user yet, and btnok_Click adds instead of updating. AddUser sets
    ''' it from the new record's id and puts it back to 0 if the membership account cannot be
    ''' created.
    ''' </summary>
    Private Property UserId() As Int32
        Get
            If ViewState("UserId") Is Nothing Then
                Return 0
            Else
                Return ViewState("UserId")
            End If

        End Get
        Set(ByVal Value As Int32)
            ViewState.Add("UserId", Value)
        End Set
    End Property
    ''' <summary>
    ''' Membership user name that the account, profile and password code look up; an empty string
    ''' means no account is known, and those steps then do nothing.
    ''' </summary>
    Private Property UserName() As String
        Get
            If ViewState("UserName") Is Nothing Then
                Return ""
            Else
                Return ViewState("UserName")
            End If

        End Get
        Set(ByVal Value As String)
            ViewState.Add("UserName", Value)
        End Set
    End Property
    ''' <summary>
    ''' Copied from the loaded record; LoadMembership hides the approve button for such users.
    ''' </summary>
    Private Property SystemUser() As Boolean
        Get
            If ViewState("SystemUser") Is Nothing Then
                Return False
            Else
                Return ViewState("SystemUser")
            End If

        End Get
        Set(ByVal Value As Boolean)
            ViewState.Add("SystemUser", Value)
        End Set
    End Property

    ''' <summary>
    ''' Ids of the role groups that were assigned when the form loaded and that the editor could
    ''' see. When nothing is stored the getter returns a new empty list, so changes to that list are
    ''' not kept. When a list is stored, the same ArrayList object is returned for the rest of the
    ''' request, so AddAccess's removals change it in place.
    ''' </summary>
    Private Property UserRoleGroups As ArrayList
        Get
            If ViewState("UserRoleGroups") Is Nothing Then
                Return New ArrayList
            Else
                Return ViewState("UserRoleGroups")
            End If

        End Get
        Set(ByVal Value As ArrayList)
            ViewState.Add("UserRoleGroups", Value)
        End Set
    End Property
    ''' <summary>
    ''' Ids of the roles that were assigned and visible when the form loaded, with the same getter
    ''' behaviour as UserRoleGroups; AddAccess compares the submitted selection against it.
    ''' </summary>
    Private Property UserRoles As ArrayList
        Get
            If ViewState("UserRoles") Is Nothing Then
                Return New ArrayList
            Else
                Return ViewState("UserRoles")
            End If

        End Get
        Set(ByVal Value As ArrayList)
            ViewState.Add("UserRoles", Value)
        End Set
    End Property
    ''' <summary>
    ''' Source user when cloning. RestoreValues then copies company, location, the system flag and
    ''' access from this user, but no name, email, login or images. UserId stays 0, so saving adds a
    ''' new user.
    ''' </summary>
    Private Property CloneUserId() As Int32
        Get
            If ViewState("CloneUserId") Is Nothing Then
                Return 0
            Else
                Return ViewState("CloneUserId")
            End If

        End Get
        Set(ByVal Value As Int32)
            ViewState.Add("CloneUserId", Value)
        End Set
    End Property
#End Region
    ''' <summary>
    ''' Runs at Init, before the access control is used. Site administrators and members of role -5
    ''' get AdmMode switched off, and the latter also get the listed items disabled.
    ''' </summary>
    Private Sub UserEdit_Init(sender As Object, e As EventArgs) Handles Me.Init

        ' The default for every other editor; the two branches below are the only ways it becomes
        ' False.
        useraccess.AdmMode = True
        'if user is siteadmin, show all
        If PortalCore.Security.User.IsSiteAdministrator Then
            useraccess.AdmMode = False
            Return
        End If
        If AccessManagement.Security.IsInRoles(CStr(-5)) Then
            useraccess.AdmMode = False
            useraccess.DisableItems = "-7;-6;-4;-3;-2;-1"
            Return
        End If

    End Sub
    ''' <summary>
    ''' First request: reads the query string, loads values and sets captions. Every request:
    ''' rebuilds the profile controls and sets the title.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CheckAccess()
        If Not IsPostBack Then
            ' In email-login mode the login comes from the email field, so the login box and its
            ' validator are switched off.
            txtlogin.Enabled = Not AppSettings.EmailLogin

#Region "Portal ID"
            ' The portal id arrives encrypted and is decrypted with Encryption.DecNumber; setting
            ' PortalID also shows the portal name.
            If Not String.IsNullOrEmpty(Request("portalid")) Then
                PortalID = Encryption.DecNumber(Request("portalid"))
            End If
#End Region
            ' The change-password checkbox stays hidden for a new user and is shown only when an
            ' existing user is edited.
            chkPWD.Visible = False
#Region "User Id"
            ' "id" wins over "CloneId" when both are present.
            If Not String.IsNullOrEmpty(Request("id")) Then
                UserId = Encryption.DecNumber(Request("id"))
                RestoreValues()
                chkPWD.Visible = True
            ElseIf Not String.IsNullOrEmpty(Request("CloneId")) Then
                CloneUserId = Encryption.DecNumber(Request("CloneId"))
                ' The checkbox is checked after RestoreValues because RestoreValues unchecks it. A
                ' clone therefore opens with the password fields shown.
                RestoreValues()
                chkPWD.Checked = True
                updPWD()
            End If
#End Region
            TrataRegionalization()
            ' This only binds the list if RestoreValues did not already bind it.
            LoadLocations()
            ' The second image area appears only when the setting is on; it defaults to False.
            image2area.Visible = Library.Settings.GetSetting(Of Boolean)("ValdaRex.Users.UserImage2", False)
            vlLogin.Enabled = Not AppSettings.EmailLogin

        End If
        ' Profile controls are created in code, so they are rebuilt on every request, postbacks
        ' included, for their posted values to reach SaveProfileValues.
        If System.Web.Profile.ProfileBase.Properties.Count > 0 Then
            LoadProfileFields()
        End If

        'WF-2998
        Page.Title = String.Format(Glossary.GetText("edition"), Glossary.GetText("user").ToLower)
    End Sub

    ''' <summary>
    ''' Profile values are filled here, after Load has created the controls, and only on the first
    ''' request, so edits made by the user survive postbacks.
    ''' </summary>
    Private Sub UserEdit_LoadComplete(ByVal sender As Object, ByVal e As EventArgs) Handles Me.LoadComplete

        If System.Web.Profile.ProfileBase.Properties.Count > 0 And Not Me.IsPostBack Then LoadProfileValues()

    End Sub

    ''' <summary>
    ''' Hook for derived pages to fill their own fields; it receives the loaded user, which is the
    ''' clone source when cloning.
    ''' </summary>
    Protected Overridable Sub RestoreValuesOverride(ByVal wfUser As Interfaces.IUserInfo)
    End Sub
    ''' <summary>
    ''' Loads the edited or clone-source user into the form and records the visible roles and groups
    ''' in view state. It does nothing when the user is not found.
    ''' </summary>
    Private Sub RestoreValues()
        ' Locations are bound first so the saved location below can be found and selected.
        LoadLocations()

        Dim currentUser As Interfaces.IUserInfo = Nothing
        If Not CloneUserId = 0 Then
            currentUser = UserInfoManager.GetUser(CloneUserId)
        Else
            currentUser = UserInfoManager.GetUser(UserId)
        End If



        ' A record with Id 0 counts as not found, the same as Nothing.
        If Not currentUser Is Nothing AndAlso currentUser.Id <> 0 Then
            With currentUser
                ' Personal fields, login and images are copied only when editing, never when
                ' cloning.
                If CloneUserId = 0 Then
                    Me.txtname.Text = .FullName
                    Me.txtemail.Text = .Email
                    If .BirthDate.HasValue Then Me.txtbirthdate.Text = Library.DateTime.ToShortDate(.BirthDate.Value)
                    'help the user fix format if needed
                    Me.txtlogin.Text = Library.User.ReplaceNumericLogin(.Login)
                    Me.txtwinlogon.Text = Library.User.ReplaceNumericLogin(.WinLogon)
                    ' In email-login mode the login box shows the email, matching what AddUser and
                    ' UpdateUser store as login.
                    If AppSettings.EmailLogin Then
                        txtlogin.Text = txtemail.Text
                    End If

                    ' The image file is read from the user's folder (users path + UserId + stored
                    ' file name) and embedded in the page as a base64 data URL with an image/png
                    ' type.
                    If Not .Image1 = "" Then
                        imgPhoto.ImageUrl = String.Format("data:image/png;base64,{0}", Convert.ToBase64String(System.IO.File.ReadAllBytes(Server.MapPath(AppSettings.Paths.Users & UserId & "/" & .Image1))))
                        imgPhoto.Visible = True
                        btnRemoveImage1.Visible = True
                    End If

                    If Not .Image2 = "" Then
                        lnkimage2.NavigateUrl = String.Format("data:image/png;base64,{0}", Convert.ToBase64String(System.IO.File.ReadAllBytes(Server.MapPath(AppSettings.Paths.Users & UserId & "/" & .Image2))))
                        btnRemoveImage2.Visible = True
                        lnkimage2.Visible = True
                    End If
                End If

                Me.txtcompany.Text = .Company
                ' Selection changes only when the stored location is in the list; otherwise the
                ' list's current selection stays.
                If lstlocation.Items.FindByValue(.Location) IsNot Nothing Then
                    lstlocation.ClearSelection()
                    lstlocation.Items.FindByValue(.Location).Selected = True
                End If

                Me.SystemUser = .SystemUser
                RestoreValuesOverride(currentUser)

            End With
            ' Built in the format the access control and AddAccess use: role ids as they are and
            ' group ids prefixed with "p", each ending in ";". For example, roles 12 and 15 with
            ' group 3 give "12;15;p3;".
            Dim RolegroupRoles As String = ""
            Dim _userroles As New ArrayList

            ' Tells UserBaseManager.GetUser which related properties to load, so Roles and
            ' RoleGroups are filled below.
            Dim PropList As New List(Of String)
            PropList.Add("Roles(0).Id")
            PropList.Add("RoleGroups(0).Id")


            Dim currentMemberUser As Interfaces.IUserBase
            If Not CloneUserId = 0 Then
                currentMemberUser = UserBaseManager.GetUser(CStr(CloneUserId), PropList)
            Else
                currentMemberUser = UserBaseManager.GetUser(CStr(UserId), PropList)
            End If


            ' A role is listed only if the editor is a site administrator, is in role -5, or holds
            ' that role. Roles left out are neither shown nor recorded in UserRoles, so AddAccess
            ' never removes them.
            For x As Int16 = 0 To currentMemberUser.Roles.Count - 1
                If PortalCore.Security.User.IsSiteAdministrator Or
                    AccessManagement.Security.IsInRoles(CStr(-5)) Or
                    PortalCore.Security.User.IsInRoles(currentMemberUser.Roles(x).Id, True, False) Then
                    RolegroupRoles &= currentMemberUser.Roles(x).Id & ";"
                    _userroles.Add(currentMemberUser.Roles(x).Id)
                End If
            Next
            UserRoles = _userroles


            Dim _usergroups As New ArrayList
            ' Only groups that the signed-in editor belongs to are listed and recorded; the match
            ' uses the list's Contains on the group objects.
            Dim _userRoleGroups As IList(Of Interfaces.IRoleGroup) = AccessManagement.RoleManager.RoleGroupManagement.ListUserRoleGroups(Management.Settings.CurrentUser.Id)
            For x As Int16 = 0 To currentMemberUser.RoleGroups.Count - 1
                If _userRoleGroups.Contains(currentMemberUser.RoleGroups(x)) Then
                    RolegroupRoles &= "p" & currentMemberUser.RoleGroups(x).Id & ";"
                    _usergroups.Add(currentMemberUser.RoleGroups(x).Id)
                End If
            Next
            UserRoleGroups = _usergroups

            ' Preselects the visible roles and groups in the access control.
            useraccess.SelectedValues = RolegroupRoles

            'Get Login
            If CloneUserId = 0 Then

                ' With Windows authentication the account is named by WinLogon, otherwise by
                ' Login. AddUser names new accounts by the same rule.
                If Management.Settings.Request.IsWindowsAuthentication Then
                    UserName = currentMemberUser.WinLogon
                Else
                    UserName = currentMemberUser.Login
                End If

                LoadMembership()
            End If

            ' When the provider does not allow password reset, the password boxes are disabled.
            If Not Membership.EnablePasswordReset Then
                txtpwd.Enabled = False
                txtpwdconf.Enabled = False
            End If
            ' Unchecked on every restore, including after a failed image upload on save; Page_Load
            ' checks it again when cloning.
            chkPWD.Checked = False
            updPWD()
        End If
    End Sub

    ''' <summary>
    ''' Sets every caption and validator message from Glossary or MngGlossary. Tabs 0, 1 and 2 are
    ''' the registration, membership and profile tabs that LoadMembership and LoadProfileFields
    ''' enable.
    ''' </summary>
    Protected Overridable Sub TrataRegionalization()
        tabusers.Tabs(0).Text = MngGlossary.GetText("registration")
        tabusers.Tabs(1).Text = MngGlossary.GetText("membership")
        tabusers.Tabs(2).Text = MngGlossary.GetText("profile")

        Me.lblname.Text = Glossary.GetText("name")
        Me.lblemail.Text = Glossary.GetText("email")
        Me.lblcompany.Text = MngGlossary.GetText("company")
        Me.lblbirthdate.Text = Glossary.GetText("birthdate")

        ' A configured LoginText takes precedence over the glossary caption.
        If AppSettings.LoginText.Trim <> "" Then
            Me.lbllogin.Text = AppSettings.LoginText.Trim
        Else
            Me.lbllogin.Text = Glossary.GetText("login")
        End If

        Me.lblwinlogon.Text = Glossary.GetText("winlogin")
        Me.lblpwd.Text = Glossary.GetText("password")
        Me.lblpwdconf.Text = Glossary.GetText("newpwdconf")
        Me.lbllocation.Text = MngGlossary.GetText("location")
        Me.lblimage1.Text = Glossary.GetText("photo")
        Me.lblimage2.Text = Glossary.GetText("image") + " #2"
        Me.lblportaltitle.Text = Glossary.GetText("subportal")
        Me.btnRemoveImage1.AlternateText = Glossary.GetText("remove")
        Me.btnRemoveImage2.AlternateText = Glossary.GetText("remove")
        Me.btnok.Text = Glossary.GetText("ok")
        Me.reqname.ErrorMessage = Glossary.GetText("required")
        Me.reqemail.ErrorMessage = Glossary.GetText("required")
        Me.vlpwdconf.ErrorMessage = Glossary.GetText("errpwdconf")
        Me.vlpwdconf2.ErrorMessage = Glossary.GetText("errpwdconfrequired")
        lnkimage2.Text = Glossary.GetText("image") + " #2"


        'membership
        Me.lblaccess.Text = Glossary.GetText("accesscontrol")
        Me.chkapproved.Text = Glossary.GetText("enabledm")
        Me.chklocked.Text = Glossary.GetText("locked")
        Me.lblcreatedtit.Text = MngGlossary.GetText("createdate")
        Me.chkonline.Text = MngGlossary.GetText("online")
        Me.lbllastlogintit.Text = MngGlossary.GetText("lastlogin")
        Me.lbllastactivitytit.Text = MngGlossary.GetText("lastactivity")
        Me.lbllastlockedouttit.Text = MngGlossary.GetText("lastlocked")
        Me.lbllastpwdchangetit.Text = MngGlossary.GetText("lastpwd")

        ' Formatting with an empty argument and trimming removes the placeholder and the space
        ' around it.
        Me.btnunlock.Text = String.Format(Glossary.GetText("unlock"), "").Trim

        Me.vlemail.Text = String.Format(Glossary.GetText("errformat"), Glossary.GetText("email"))
        Me.vlLogin.ErrorMessage = MngGlossary.GetText("errinvalid")
        Me.vlwinlogon.ErrorMessage = MngGlossary.GetText("errinvalid")

        Me.chkPWD.Text = MngGlossary.GetText("chgpwd")

    End Sub

    ''' <summary>
    ''' Binds every location, sorted by Name ascending, only while the list is empty, so repeated
    ''' calls in one request do not bind it again.
    ''' </summary>
    Private Sub LoadLocations()
        If lstlocation.Items.Count <= 0 Then
            lstlocation.DataTextField = "Name"
            lstlocation.DataValueField = "Id"
            lstlocation.DataSource = LocationManager.ListLocations(DataMapper.Sort.CreateSortList("Name", True), Nothing, 0, 0)
            lstlocation.DataBind()
        End If
    End Sub

#Region "Membership"

    ''' <summary>
    ''' Shows the membership account's status. It stops with the approve and unlock buttons hidden
    ''' when there is no name or no such account, and in that case the membership tab is not enabled
    ''' here.
    ''' </summary>
    Private Sub LoadMembership()

        If UserName = "" Then
            btnapprove.Visible = False
            btnunlock.Visible = False
            Exit Sub
        End If

        Dim member As MembershipUser = Membership.GetUser(UserName)

        If member Is Nothing Then
            btnapprove.Visible = False
            btnunlock.Visible = False
            Exit Sub
        End If

        With member
            Me.chkapproved.Checked = .IsApproved
            If .IsApproved Then
                ' The button offers the opposite of the current state: "disable" for an approved
                ' account, "enable" otherwise.
                btnapprove.Text = String.Format(Glossary.GetText("disable"), "").Trim
            Else
                btnapprove.Text = String.Format(Glossary.GetText("enable"), "").Trim
            End If
            Me.chklocked.Checked = .IsLockedOut
            ' Unlock is offered only while the account is locked out.
            If Not .IsLockedOut Then btnunlock.Visible = False
            Me.chkonline.Checked = .IsOnline
            Me.lblcreated.Text = .CreationDate.ToString
            ' Date.MinValue means the event never happened and is shown as "N/A".
            Me.lbllastlogin.Text = IIf(.LastLoginDate <> Date.MinValue, .LastLoginDate.ToString, "N/A")
            Me.lbllastactivity.Text = .LastActivityDate.ToString
            Me.lbllastlockedout.Text = IIf(.LastLockoutDate <> Date.MinValue, .LastLockoutDate.ToString, "N/A")
            Me.lbllastpwdchange.Text = .LastPasswordChangedDate.ToString

        End With

        ' System users cannot be enabled or disabled from this page.
        If SystemUser Then btnapprove.Visible = False

        ' The membership tab is enabled only when an account was found.
        tabusers.Tabs(1).Enabled = True
    End Sub

    ''' <summary>
    ''' Relies on UserName naming an existing account; LoadMembership shows this button only for a
    ''' locked-out account.
    ''' </summary>
    Protected Sub btnlock_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnunlock.Click
        Dim member As MembershipUser = Membership.GetUser(UserName)
        member.UnlockUser()
        Membership.UpdateUser(member)
        ' The checkbox is refreshed from the member object after the update.
        Me.chklocked.Checked = member.IsLockedOut
    End Sub

    ''' <summary>
    ''' Switches the account between approved and not approved, saves it and updates the checkbox
    ''' and button caption. A MaxUsersReached error shows its own alert; any other error is raised
    ''' as a monitoring event and shown as a generic alert.
    ''' </summary>
    Protected Sub btnapprove_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnapprove.Click
        Try
            Dim member As MembershipUser = Membership.GetUser(UserName)
            member.IsApproved = Not member.IsApproved
            Membership.UpdateUser(member)
            Me.chkapproved.Checked = member.IsApproved
            ' Clears the cache entries under this user's ISPAGEREADER_ and ISPAGEEDITOR_ keys, so
            ' earlier cached page results for the user are not reused after the change.
            CacheManagement.ClearAllCache("ISPAGEREADER_" & member.UserName & "_")
            CacheManagement.ClearAllCache("ISPAGEEDITOR_" & member.UserName & "_")

            If member.IsApproved Then
                btnapprove.Text = String.Format(Glossary.GetText("disable"), "").Trim
            Else
                btnapprove.Text = String.Format(Glossary.GetText("enable"), "").Trim
            End If

        Catch exReach As MaxUsersReached
            Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & MngGlossary.GetText("maxreached") & "');", True)

        Catch ex As Exception
            Monitoring.Events.Raise(EventTypes.Error, "Approve user", ex.ToString, EventCodes.Registration)
            Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & String.Format(Glossary.GetText("errupdatem"), Glossary.GetText("user")) & "');", True)
        End Try
    End Sub

#End Region
#Region " Buttons "

    ''' <summary>
    ''' Hook for derived pages, called only after a save has fully succeeded, just before the dialog
    ''' is closed.
    ''' </summary>
    Protected Overridable Sub SaveUserOverride(ByVal wfUser As Interfaces.IUserInfo)
    End Sub
    ''' <summary>
    ''' UserId decides the path: 0 (new or clone) adds, any other value updates.
    ''' </summary>
    Protected Sub btnok_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnok.Click
        If UserId <> 0 Then
            UpdateUser()
        Else
            AddUser()
        End If
    End Sub

    ''' <summary>
    ''' Validates the form, inserts the user record and then the membership account, and deletes the
    ''' record again if the account fails. After that it saves images, access and profile and closes
    ''' the dialog. Each failed check shows an alert and returns before anything is written.
    ''' </summary>
    Private Sub AddUser()
        Try

            'Figure out login.
            'Trim
            Dim login As String = Library.User.ParseNumericLogin(txtlogin.Text.Trim)
            Dim winlogon As String = Library.User.ParseNumericLogin(txtwinlogon.Text.Trim)


            ' The length is measured on the untrimmed name; fewer than 3 characters is rejected.
            If txtname.Text.Length < 3 Then
                Me.Page.ClientScript.RegisterStartupScript(
                    Me.Page.GetType(),
                    "Error",
                    "alert('" & String.Format(MngGlossary.GetText("min3chars"), Glossary.GetText("user").ToLower) & "');",
                    True)
                Exit Sub
            End If

            If AppSettings.EmailLogin Then
                'ignore login from form
                login = txtemail.Text
            End If

            'at least one login must exist
            If String.IsNullOrEmpty(login) AndAlso String.IsNullOrEmpty(winlogon) Then
                Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & MngGlossary.GetText("errloginmissing") & "');", True)
                Exit Sub
            End If

            'Check for Existing Login
            If Not AppSettings.EmailLogin AndAlso Not String.IsNullOrEmpty(login) Then
                Dim usercheck As Interfaces.IUserInfo = UserInfoManager.FindUser("Login", login)
                If Not usercheck Is Nothing AndAlso usercheck.Id <> 0 Then
                    Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & MngGlossary.GetText("errloginduplicated") & "');", True)
                    Exit Sub
                End If
            End If
            'Check for Existing WinLogin
            If Not String.IsNullOrWhiteSpace(winlogon) Then
                Dim usercheck As Interfaces.IUserInfo = UserInfoManager.FindUser("WinLogon", winlogon)
                If Not usercheck Is Nothing AndAlso usercheck.Id <> 0 Then
                    Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & MngGlossary.GetText("errwinlogonduplicated") & "');", True)
                    Exit Sub
                End If
            End If

            'Check for Existing Email
            If Membership.Provider.RequiresUniqueEmail Then
                Dim usercheck As Interfaces.IUserInfo = UserInfoManager.FindUser("Email", txtemail.Text)
                If Not usercheck Is Nothing AndAlso usercheck.Id <> 0 Then
                    Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & MngGlossary.GetText("erremailduplicated") & "');", True)
                    Exit Sub
                End If
            End If


            'Check password strenght. 
            If Not PortalCore.Security.Authentication.IsPasswordValid(txtpwd.Text) Then
                Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & MngGlossary.GetText("errpwdsec") & "');", True)
                Exit Sub
            End If
            If Not CheckDateFormat() Then Exit Sub

            'Create user
            Dim userToSave As Interfaces.IUserInfo = UserInfoManager.GetUserObject
            ' A new user is always added as a normal, non-Windows user owned by the current
            ' PortalID.
            With userToSave
                If Me.txtbirthdate.SelectedDate.HasValue Then .BirthDate = Me.txtbirthdate.SelectedDate.Value
                .Company = Me.txtcompany.Text
                .Email = Me.txtemail.Text
                .FullName = Me.txtname.Text
                .Location = Me.lstlocation.SelectedValue
                If AppSettings.EmailLogin Then
                    .Login = .Email
                Else
                    .Login = login
                End If
                .Owner = PortalID
                .SystemUser = False
                .WinLogon = winlogon
                .WinUser = False
            End With

            ' The new record's id becomes UserId. The image folder, access calls and membership
            ' key below all depend on it.
            UserId = UserInfoManager.AddUser(userToSave)

            ' Picks the membership account name. When both logins exist the authentication mode
            ' decides, otherwise the one present is used. For example, login "abc" with an empty
            ' Windows logon gives "abc".
            If Not userToSave.Login = "" And Not userToSave.WinLogon = "" Then
                'if both exists, decide according to config
                If Management.Settings.Request.IsWindowsAuthentication Then
                    UserName = userToSave.WinLogon
                Else
                    UserName = userToSave.Login
                End If
            ElseIf Not userToSave.Login = "" Then
                UserName = userToSave.Login
            Else
                UserName = userToSave.WinLogon
            End If

            ' Id 0 means the insert failed; the exception reaches the generic error alert at the
            ' end.
            If UserId = 0 Then
                Throw New Exception
            End If

            'Add to membership.
            Dim _status As System.Web.Security.MembershipCreateStatus
            'Generated password when none was given
            If txtpwd.Text = "" Then
                ' At least 16 characters, or the provider minimum if that is larger. For example,
                ' a minimum of 7 gives 16 and a minimum of 20 gives 20.
                txtpwd.Text = Membership.GeneratePassword(Math.Max(Membership.MinRequiredPasswordLength, 16), Membership.MinRequiredNonAlphanumericCharacters)
            End If


            ' The account is created approved, with the record's UserId as provider user key to
            ' link the two. It uses a fixed question and the password as answer.
            Membership.CreateUser(UserName, txtpwd.Text, txtemail.Text, "NOQUESTIONSET", txtpwd.Text, True, UserId, _status)

            'Check if user was created on membership provider, otherwise delete user object.
            If _status <> 0 Then
                UserInfoManager.DeleteUser(UserId)
                UserId = 0
            End If

            ' Each failure status shows a matching alert and returns before images, access or
            ' profile are saved.
            Select Case _status
                Case MembershipCreateStatus.DuplicateEmail
                    Me.Page.ClientScript.RegisterStartupScript(
                        Me.Page.GetType(),
                        "Error",
                        "alert('" & MngGlossary.GetText("erremailduplicated") & "');",
                        True)
                    Exit Sub
                Case MembershipCreateStatus.DuplicateUserName, MembershipCreateStatus.DuplicateProviderUserKey
                    Me.Page.ClientScript.RegisterStartupScript(
                        Me.Page.GetType(),
                        "Error",
                        "alert('" & MngGlossary.GetText("errloginduplicated") & "');",
                        True)
                    Exit Sub
                Case MembershipCreateStatus.InvalidPassword
                    Me.Page.ClientScript.RegisterStartupScript(
                        Me.Page.GetType(),
                        "Error",
                        "alert('" & MngGlossary.GetText("errpwdsec") & "');",
                        True)
                    Exit Sub
                Case MembershipCreateStatus.InvalidUserName, MembershipCreateStatus.InvalidQuestion,
                    MembershipCreateStatus.InvalidAnswer, MembershipCreateStatus.InvalidEmail,
                    MembershipCreateStatus.UserRejected, MembershipCreateStatus.InvalidProviderUserKey, MembershipCreateStatus.ProviderError
                    Me.Page.ClientScript.RegisterStartupScript(
                        Me.Page.GetType(),
                        "Error",
                        "alert('" & MngGlossary.GetText("errwrite") & "');",
                        True)
                    Exit Sub
            End Select

            ' Images are saved only now, after the account exists, into the folder named by the
            ' new UserId.
            Dim isok As Boolean = UploadImages()
            AddAccess()

            'profile fields
            SaveProfileValues()

            ' With an image error the dialog stays open and the form is reloaded. UserId is
            ' already set, so the next OK updates this user.
            If Not isok Then
                'errors while uploading images
                RestoreValues()
                Exit Sub
            Else
                AddAccess()
                SaveProfileValues()
                SaveUserOverride(userToSave)
                ' Registers the client call that closes the dialog and refreshes the list.
                Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Close", "CloseAndRebind();", True)
            End If


        Catch exReach As MaxUsersReached
            Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & MngGlossary.GetText("maxreached") & "');", True)

        Catch ex As Exception
            Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & String.Format(Glossary.GetText("errupdatem"), Glossary.GetText("user")) & "');", True)
        End Try

    End Sub

    ''' <summary>
    ''' Attaches DateError to the picker's format error event, clears the flag and then reads the
    ''' picker. It returns False when DateError has set the flag after the clear, and DateError has
    ''' then already shown an alert.
    ''' </summary>
    Private Function CheckDateFormat() As Boolean
        AddHandler txtbirthdate.DateFormatError, New DatePicker.DateFormatErrorEventHandler(AddressOf Me.DateError)
        _dateErrorRaised = False

        If Me.txtbirthdate.SelectedDate.HasValue Then
            Dim testDate As String = txtbirthdate.Text
        End If

        Return Not _dateErrorRaised


    End Function

    ''' <summary>
    ''' Marks the date as invalid, shows the format alert and puts the rejected text back into the
    ''' picker so the user can correct it.
    ''' </summary>
    Private Sub DateError(ByVal wrongDate As String)
        _dateErrorRaised = True

        Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", $"alert('{MngGlossary.GetText("errdateformat")}');", True)
        Me.txtbirthdate.Text = wrongDate

        Return

    End Sub

    ''' <summary>
    ''' Validates the form against the stored record, updates the record, saves images, access and
    ''' profile and then changes the password if one was entered. Failures show an alert and return;
    ''' unexpected exceptions end in the generic update alert.
    ''' </summary>
    Private Sub UpdateUser()
        Try

            'Figure out login.
            'Trim
            Dim login As String = Library.User.ParseNumericLogin(txtlogin.Text.Trim)
            Dim winlogon As String = Library.User.ParseNumericLogin(txtwinlogon.Text.Trim)

            If txtname.Text.Length < 3 Then
                Me.Page.ClientScript.RegisterStartupScript(
                    Me.Page.GetType(),
                    "Error",
                    "alert('" & String.Format(MngGlossary.GetText("min3chars"), Glossary.GetText("user").ToLower) & "');",
                    True)
                Exit Sub
            End If

            If AppSettings.EmailLogin Then
                'ignore login from form
                login = txtemail.Text
            End If

            'at least one login must exist
            If login = "" And winlogon = "" Then
                Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & MngGlossary.GetText("errloginmissing") & "');", True)
                Exit Sub

            End If

            'Get current user
            Dim userToSave As Interfaces.IUserInfo = UserInfoManager.GetUser(UserId)

            ' A record with Id 0 means the user is gone; the update stops with the generic alert.
            If userToSave IsNot Nothing AndAlso userToSave.Id = 0 Then
                Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & String.Format(Glossary.GetText("errupdatem"), Glossary.GetText("user")) & "');", True)
                Exit Sub
            End If

            'check for duplicated login
            If Not AppSettings.EmailLogin And
               Not login = "" And
               Not login.ToLower.Trim = userToSave.Login.ToLower.Trim Then

                Dim usercheck As Interfaces.IUserInfo = UserInfoManager.FindUser("Login", login)
                If Not usercheck Is Nothing AndAlso usercheck.Id <> 0 AndAlso usercheck.Id <> UserId Then
                    Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & MngGlossary.GetText("errloginduplicated") & "');", True)
                    Exit Sub
                End If
            End If

            'check for duplicated winlogon
            If Not winlogon = "" And Not winlogon = userToSave.WinLogon.ToLower.Trim Then
                Dim usercheck As Interfaces.IUserInfo = UserInfoManager.FindUser("WinLogon", winlogon)
                If Not usercheck Is Nothing AndAlso usercheck.Id <> 0 AndAlso usercheck.Id <> UserId Then
                    Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & MngGlossary.GetText("errwinlogonduplicated") & "');", True)
                    Exit Sub
                End If
            End If

            'Check for Existing Email
            If txtemail.Text.Trim <> userToSave.Email Then
                'check only if value changed
                If Membership.Provider.RequiresUniqueEmail Then
                    Dim usercheck As Interfaces.IUserInfo = UserInfoManager.FindUser("Email", txtemail.Text)
                    If Not usercheck Is Nothing AndAlso usercheck.Id <> 0 AndAlso usercheck.Id <> UserId Then
                        Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & MngGlossary.GetText("erremailduplicated") & "');", True)
                        Exit Sub
                    End If
                End If
            End If

            If Not CheckDateFormat() Then Exit Sub

            'Check password strenght, before the user is changed.
            If Not String.IsNullOrWhiteSpace(txtpwd.Text) AndAlso Not PortalCore.Security.Authentication.IsPasswordValid(txtpwd.Text) Then
                Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & MngGlossary.GetText("errpwdsec") & "');", True)
                Exit Sub
            End If

            With userToSave
                ' The text is converted with CDate under the current culture; blank text clears
                ' the stored birth date.
                If Not txtbirthdate.Text.Trim = "" Then
                    .BirthDate = CDate(txtbirthdate.Text)
                Else
                    .BirthDate = Nothing
                End If
                .Company = txtcompany.Text
                .Email = txtemail.Text
                .FullName = txtname.Text
                .Location = lstlocation.SelectedValue
                If AppSettings.EmailLogin Then
                    .Login = .Email
                Else
                    .Login = login
                End If
                .WinLogon = winlogon

            End With

            ' A False result from UpdateUser goes to the generic error alert.
            If Not UserInfoManager.UpdateUser(userToSave) Then Throw New Exception


            ' Images, access and profile are saved before the password step, so a failed password
            ' change returns after these are already written.
            Dim isok As Boolean = UploadImages()
            AddAccess()

            'save profile fields
            SaveProfileValues()

            ' ChangePassword needs the current password. It is read back when the provider allows
            ' retrieval; otherwise ResetPassword first replaces it with a generated one and
            ' returns it.
            If Not String.IsNullOrWhiteSpace(txtpwd.Text) Then
                Dim user As MembershipUser = Membership.GetUser(UserName)
                Dim sOldPass As String

                If Membership.EnablePasswordRetrieval Then
                    'Uses the original password
                    sOldPass = user.GetPassword
                Else
                    'Generates a system assigned password
                    sOldPass = user.ResetPassword
                End If

                Try

                    If Not user.ChangePassword(sOldPass, txtpwd.Text) Then
                        Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & MngGlossary.GetText("errpwd") & "');", True)
                        Exit Sub
                    End If

                Catch exProvider As System.Configuration.Provider.ProviderException
                    Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "ErrChangePWD", "alert('" & MngGlossary.GetText("errpwdsec") & "');", True)
                    Exit Sub
                Catch exx As Exception
                    Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & MngGlossary.GetText("errpwd") & "');", True)
                    Exit Sub
                End Try

            End If

            ' With an image error the form is reloaded and the dialog stays open; otherwise the
            ' hook runs and the dialog closes.
            If Not isok Then
                'errors while uploading images
                RestoreValues()
                Exit Sub

            Else

                SaveUserOverride(userToSave)
                Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Close", "CloseAndRebind();", True)

            End If

        Catch ex As Exception
            Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & String.Format(Glossary.GetText("errupdatem"), Glossary.GetText("user")) & "');", True)
        End Try

    End Sub

#End Region
#Region " Images "

    ''' <summary>
    ''' Clears only the stored file name and hides the controls; the file in the user's folder is
    ''' not touched here.
    ''' </summary>
    Private Sub btnRemoveImage1_Click(sender As Object, e As ImageClickEventArgs) Handles btnRemoveImage1.Click
        Dim currentUser As Interfaces.IUserInfo = UserInfoManager.GetUser(UserId)
        currentUser.Image1 = ""
        UserInfoManager.UpdateUser(currentUser)
        imgPhoto.Visible = False
        btnRemoveImage1.Visible = False
    End Sub
    Private Sub btnRemoveImage2_Click(sender As Object, e As ImageClickEventArgs) Handles btnRemoveImage2.Click
        Dim currentUser As Interfaces.IUserInfo = UserInfoManager.GetUser(UserId)
        currentUser.Image2 = ""
        UserInfoManager.UpdateUser(currentUser)
        lnkimage2.Visible = False
        btnRemoveImage2.Visible = False
    End Sub

    ''' <summary>
    ''' Saves the uploaded photo and second image under the user's folder while impersonating the
    ''' configured credentials, then stores the new file names on the record. It returns False and
    ''' shows an alert when an upload has a disallowed extension, even if the other image was saved.
    ''' </summary>
    Private Function UploadImages() As Boolean
        Dim _photoname As String = ""
        Dim _imagename As String = ""
        Dim errupload As String = String.Empty

        ' The impersonation context is ended in Finally whenever it is non-empty, including when a
        ' save throws.
        Dim impersonationContext As String = Impersonation.StartImpersonation(Library.Settings.GetSetting(Of String)("WFFramework.Security.Credentials", ""))
        Try
            ' Only .gif, .jpg and .png are accepted, compared in lower case.
            If ImageUpload1.FileName <> "" Then
                'JPG Or GIF Or PNG
                If ImageUpload1.FileName.ToLower.EndsWith(".gif") OrElse
                    ImageUpload1.FileName.ToLower.EndsWith(".jpg") OrElse
                    ImageUpload1.FileName.ToLower.EndsWith(".png") Then
                    ImageUpload1.SaveAsFileName = "Image1"
                    ImageUpload1.DestinationPath = AppSettings.Paths.Users & UserId
                    ImageUpload1.Save()

                    ' The stored name keeps the original extension and its case: "Photo.PNG" gives
                    ' "Image1.PNG".
                    _photoname = "Image1" & ImageUpload1.FileName.Substring(ImageUpload1.FileName.LastIndexOf("."))
                Else
                    errupload = String.Format(MngGlossary.GetText("errimgfiletype"), Glossary.GetText("image") + " #1")
                    _photoname = String.Empty
                End If
            End If


            If ImageUpload2.FileName <> "" Then
                If ImageUpload2.FileName.ToLower.EndsWith(".gif") OrElse
                    ImageUpload2.FileName.ToLower.EndsWith(".jpg") OrElse
                    ImageUpload2.FileName.ToLower.EndsWith(".png") Then
                    ImageUpload2.SaveAsFileName = "Image2"
                    ImageUpload2.DestinationPath = AppSettings.Paths.Users & UserId
                    ImageUpload2.Save()
                    _imagename = "Image2" & ImageUpload2.FileName.Substring(ImageUpload2.FileName.LastIndexOf("."))
                Else
                    ' In VB "\n" is a backslash and an n, which the alert's JavaScript string
                    ' literal turns into a line break between the two messages.
                    If Not String.IsNullOrEmpty(errupload) Then errupload &= "\n"
                    errupload &= String.Format(MngGlossary.GetText("errimgfiletype"), Glossary.GetText("image") + " #2")
                    _imagename = String.Empty
                End If
            End If
        Finally
            If impersonationContext <> "" Then Impersonation.EndImpersonation(impersonationContext)
        End Try


        ' The record is read again and updated only when at least one image was saved.
        If Not String.IsNullOrEmpty(_photoname) OrElse Not String.IsNullOrEmpty(_imagename) Then
            Dim userToSave As Interfaces.IUserInfo = UserInfoManager.GetUser(UserId)
            If Not String.IsNullOrEmpty(_photoname) Then userToSave.Image1 = _photoname
            If Not String.IsNullOrEmpty(_imagename) Then userToSave.Image2 = _imagename
            UserInfoManager.UpdateUser(userToSave)
        End If


        If Not String.IsNullOrEmpty(errupload) Then
            Me.Page.ClientScript.RegisterStartupScript(GetType(String), "ERRUPLOAD", $"alert('{errupload}');", True)
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Compares the access control's selection with the UserRoles and UserRoleGroups records. It
    ''' adds new roles and groups and removes those that were recorded but are no longer selected.
    ''' Example: recorded roles {4,7} and group {2} with selection "4;9;p5;" add role 9 and group 5
    ''' and remove role 7 and group 2.
    ''' </summary>
    Sub AddAccess()
        Dim _idrolesadd As New List(Of Integer)
        Dim _idrolegroupsadd As New List(Of Integer)
        Dim _roleGroups As ArrayList = UserRoleGroups
        Dim _roles As ArrayList = UserRoles
        ' The final ";" leaves an empty last entry, which the check below skips.
        Dim roles As String() = useraccess.SelectedValues.Split(";")
        Dim x As Int16
        For x = 0 To UBound(roles)
            If roles(x) <> "" Then
                If roles(x).StartsWith("p") Then
                    ' "p" entries are group ids and the rest are role ids. Text that is not a
                    ' number makes CType throw, and the caller's Try catches it.
                    If _roleGroups.Contains(CType(roles(x).Replace("p", ""), Integer)) Then
                        _roleGroups.Remove(CType(roles(x).Replace("p", ""), Integer))
                    Else
                        _idrolegroupsadd.Add(CType(roles(x).Replace("p", ""), Integer))
                    End If

                Else
                    If _roles.Contains(CType(roles(x), Integer)) Then
                        _roles.Remove(CType(roles(x), Integer))
                    Else
                        _idrolesadd.Add(CType(roles(x), Integer))
                    End If
                End If
            End If
        Next

        ' Whatever is still in the recorded lists was not selected again, so it is removed.
        Dim _idrolesremove As New List(Of Integer)
        Dim _idrolegroupsremove As New List(Of Integer)
        For x = 0 To _roles.Count - 1
            _idrolesremove.Add(CType(_roles(x), Integer))
        Next
        For x = 0 To _roleGroups.Count - 1
            _idrolegroupsremove.Add(CType(_roleGroups(x), Integer))
        Next




        ' These lists are created with New and are never Nothing, so all four calls run, possibly
        ' with empty lists.
        If _idrolesadd IsNot Nothing Then RoleManagement.AppendRolestoUser(UserId, _idrolesadd)
        If _idrolegroupsadd IsNot Nothing Then RoleGroupManagement.AppendRoleGroupstoUser(UserId, _idrolegroupsadd)

        If _idrolesremove IsNot Nothing Then RoleManagement.RemoveRolesFromUser(UserId, _idrolesremove)
        If _idrolegroupsremove IsNot Nothing Then RoleGroupManagement.RemoveRoleGroupsFromUser(UserId, _idrolegroupsremove)

    End Sub

#End Region
#Region "Profile"
    ''' <summary>
    ''' Builds a div with ID "ProfileTable" that holds one label element per profile property. Each
    ''' input control has the property's name as its ID, which getObject relies on. Types not
    ''' handled below get only a caption. The profile tab is enabled here.
    ''' </summary>
    Private Sub LoadProfileFields()
        Dim userTable As New HtmlGenericControl("div")
        userTable.Attributes.Add("class", "fields")
        userTable.ID = "ProfileTable"

        For Each prop As System.Configuration.SettingsProperty In System.Web.Profile.ProfileBase.Properties
            Dim newRow As New HtmlGenericControl("label")

            Dim labelObj As New Label
            labelObj.Text = prop.Name
            newRow.Controls.Add(labelObj)

            Select Case prop.PropertyType.FullName
                Case "System.DateTime"
                    Dim datepickerobj As New DatePicker
                    datepickerobj.ID = prop.Name
                    newRow.Controls.Add(datepickerobj)
                    Dim regexp As New RegularExpressionValidator
                    regexp.ErrorMessage = String.Format(Glossary.GetText("errdateformat"), Glossary.GetText("dateformat").ToUpper)
                    regexp.ID = "val" & prop.Name
                    regexp.Display = ValidatorDisplay.Dynamic
                    regexp.ControlToValidate = datepickerobj.ID
                    ' RegularExpressionValidator needs the whole value to match: two digits,
                    ' slash, two digits, slash, four digits.
                    regexp.ValidationExpression = "(\d{2})(\/)(\d{2})(\/)(\d{4})"
                    newRow.Controls.Add(regexp)
                Case "System.Integer", "System.Int32", "System.Int16", "System.Long", "System.Short"
                    Dim textobj As New TextBox
                    textobj.ID = prop.Name
                    newRow.Controls.Add(textobj)

                    Dim regexp As New RegularExpressionValidator
                    regexp.ErrorMessage = Glossary.GetText("errnumber")
                    regexp.ID = "val" & prop.Name
                    regexp.Display = ValidatorDisplay.Dynamic
                    regexp.ControlToValidate = textobj.ID
                    ' An optional leading minus and then digits, so "-12" passes and "1.5" fails.
                    regexp.ValidationExpression = "-[0-9]+|[0-9]+"
                    newRow.Controls.Add(regexp)
                Case "System.Boolean"
                    ' Booleans use the checkbox's own text as caption, so the separate label is
                    ' hidden.
                    labelObj.Visible = False
                    Dim checkboxObj As New CheckBox
                    checkboxObj.Text = prop.Name
                    checkboxObj.ID = prop.Name
                    newRow.Controls.Add(checkboxObj)
                ' These types get a plain text box with no validator.
                Case "System.Double", "System.Decimal", "System.String", "System.Single"
                    Dim textobj As New TextBox
                    textobj.ID = prop.Name
                    newRow.Controls.Add(textobj)
            End Select

            userTable.Controls.Add(newRow)
        Next

        tabusers.Tabs(2).Enabled = True
        phprofile.Controls.Add(userTable)

    End Sub

    ''' <summary>
    ''' Writes the profile controls' values to the profile of UserName. It runs only when the
    ''' profile tab is enabled, properties exist and an account name is known. Empty text leaves a
    ''' property unchanged, so a value cannot be cleared from here.
    ''' </summary>
    Private Sub SaveProfileValues()

        If tabusers.Tabs(2).Enabled AndAlso
           System.Web.Profile.ProfileBase.Properties.Count <> 0 AndAlso
           Me.UserName <> "" Then

            Dim profile As System.Web.Profile.ProfileBase = System.Web.Profile.ProfileBase.Create(UserName, True)

            Dim userTable As HtmlGenericControl = TryCast(Me.phprofile.FindControl("ProfileTable"), HtmlGenericControl)

            For Each prop As System.Configuration.SettingsProperty In System.Web.Profile.ProfileBase.Properties

                Dim _obj As Object = Me.getObject(userTable, prop.Name)
                If _obj IsNot Nothing Then
                    ' The control kind is found from its type name; Checked and Text are read
                    ' through late binding.
                    If _obj.GetType.FullName.ToLower.IndexOf("checkbox") <> -1 Then
                        profile.SetPropertyValue(prop.Name, _obj.Checked)
                    Else
                        If prop.PropertyType.FullName = "System.String" Then
                            If _obj.Text <> "" Then profile.SetPropertyValue(prop.Name, _obj.Text)
                        Else
                            If _obj.Text <> "" Then
                                ' For non-string types an instance is created by reflection and
                                ' its Parse is called on the text, so text that does not parse
                                ' throws to the caller's Try.
                                Dim o As Object = prop.PropertyType.InvokeMember("", System.Reflection.BindingFlags.CreateInstance, Type.DefaultBinder, prop.PropertyType, Nothing)
                                o = o.Parse(_obj.Text)
                                profile.SetPropertyValue(prop.Name, o)
                            End If
                        End If
                    End If
                End If
            Next

            ' Nothing is persisted until Save runs.
            profile.Save()
        End If
    End Sub

    ''' <summary>
    ''' Fills the profile controls from the stored profile of UserName.
    ''' </summary>
    Private Sub LoadProfileValues()
        If Me.UserName <> "" Then
            Dim profile As System.Web.Profile.ProfileBase = System.Web.Profile.ProfileBase.Create(UserName, True)

            Dim userTable As HtmlGenericControl = DirectCast(Me.phprofile.FindControl("ProfileTable"), HtmlGenericControl)

            For Each prop As System.Configuration.SettingsProperty In System.Web.Profile.ProfileBase.Properties

                Dim _obj As Object = Me.getObject(userTable, prop.Name)
                If _obj IsNot Nothing Then
                    If _obj.GetType.FullName.ToLower.IndexOf("checkbox") <> -1 Then
                        _obj.Checked = profile.GetPropertyValue(prop.Name)

                    Else
                        If _obj.GetType.FullName.ToLower.IndexOf("datepicker") <> -1 Then
                            ' A date equal to DateTime.MinValue counts as unset and leaves the
                            ' picker empty.
                            If Not profile.GetPropertyValue(prop.Name) Is Nothing AndAlso profile.GetPropertyValue(prop.Name) <> System.DateTime.MinValue Then
                                _obj.Text = profile.GetPropertyValue(prop.Name)
                            End If
                        Else
                            _obj.Text = profile.GetPropertyValue(prop.Name)
                        End If

                    End If

                End If

            Next
        End If

    End Sub

    ''' <summary>
    ''' Searches each row of the profile div for a control with the given ID. It returns the first
    ''' match, or Nothing when none is found; callers use the result late-bound.
    ''' </summary>
    Private Function getObject(ByVal MyTable As HtmlGenericControl, ByVal ObjectId As String) As Object
        For Each row As Control In MyTable.Controls
            If row.FindControl(ObjectId) IsNot Nothing Then
                Return row.FindControl(ObjectId)
            End If
        Next
        Return Nothing
    End Function
#End Region

    Private Sub chkPWD_CheckedChanged(sender As Object, e As EventArgs) Handles chkPWD.CheckedChanged
        updPWD()
    End Sub

    ''' <summary>
    ''' The password panel is shown exactly when the change-password box is checked.
    ''' </summary>
    Private Sub updPWD()
        Me.phPWD.Visible = Me.chkPWD.Checked
    End Sub
End Class
