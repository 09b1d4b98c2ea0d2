' Runs one form that either registers a new account for an anonymous visitor or edits the profile
' of the signed-in user. Page_Load fills labels and the location list on the first request only,
' preloads the current user's data, and hides the control or redirects when self-registration is
' off. btnok_Click checks the optional tax IDs, then calls AddNewUser or UpdateUser, which both
' return an ExecReturn, and reports the outcome through the two events. Both paths end in
' UploadImages and UpdateComplemento, which need the user record's Id and so run after that record
' is saved. A newly created user is signed in through AuthenticateUser and SetAuthCookie.
Imports System.Linq
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Collections.Generic
Imports System.Threading
Imports System.IO

Imports DrataVia.AccessManagement
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.Objects
Imports DrataVia.Objects.Interfaces
Imports DrataVia.DataMapper
Imports DrataVia.Library
Imports DrataVia.Library.Utils
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.ValdaRex.PortalCore.Security
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Globalization
Imports DrataVia.ValdaRex.Controls
Imports DrataVia.Monitoring
Imports Membership = System.Web.Security.Membership

Public Partial Class Registration
    Inherits UserControl
    Implements ValdaRex.Controls.Content.IRegistrationEvents

    ''' <summary>
    ''' userId is 0 when the ID checks fail before any record is touched, and isNewUser is True when
    ''' nobody was signed in at submit time.
    ''' </summary>
    Public Event UserRegistrationCompleted(userId As Integer, isError As Boolean, message As String, isNewUser As Boolean) Implements ValdaRex.Controls.Content.IRegistrationEvents.UserRegistrationCompleted
    ''' <summary>
    ''' Carries the text the host page should show after a submit, with isError telling success from
    ''' failure.
    ''' </summary>
    Public Event SendRegistrationCompletedMessage(isError As Boolean, message As String) Implements ValdaRex.Controls.Content.IRegistrationEvents.SendRegistrationCompletedMessage

    ''' <summary>
    ''' Stored as the Owner of every user created here; -1 unless the host sets it.
    ''' </summary>
    Public Property PortalId As Integer = -1
    ''' <summary>
    ''' When False, btnok_Click skips the CNPJ and CPF format checks entirely.
    ''' </summary>
    Public Property ValidateIds As Boolean = True
    ''' <summary>
    ''' Passed as the isApproved argument of Membership.CreateUser, so the host decides whether new
    ''' accounts start approved.
    ''' </summary>
    Public Property IsApproved As Boolean = True

    ''' <summary>
    ''' Result of AddNewUser and UpdateUser; IsNewUser is not set by either constructor but by
    ''' btnok_Click after the call returns.
    ''' </summary>
    Public Class ExecReturn
        Public Property Success As Boolean
        Public Property Message As String
        Public Property UserId As Integer
        Public Property IsNewUser As Boolean

        ''' <summary>
        ''' Used for failures found before a user Id is known, so UserId is 0.
        ''' </summary>
        Public Sub New(execOk As Boolean, msg As String)
            Success = execOk
            Message = msg
            UserId = 0
        End Sub

        Public Sub New(execOk As Boolean, msg As String, usrId As Integer)
            Success = execOk
            Message = msg
            UserId = usrId
        End Sub
    End Class

    ''' <summary>
    ''' Set by UploadImages to the record reloaded after image names were stored.
    ''' </summary>
    Private Property IUserInfo As IUserInfo
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Postbacks keep the posted field values, so nothing is reloaded over them before
        ' btnok_Click reads them.
        If IsPostBack Then Return


        TrataRegionalization()
        LoadLocations()

        ' A signed-in user always gets the edit form, whatever the self-registration setting.
        If Management.Settings.CurrentUser IsNot Nothing AndAlso Management.Settings.CurrentUser.Id > 0 Then

            LoadSettings()
            Return
        End If

        ' With self-registration off, an anonymous visitor sees nothing where the control is
        ' embedded, and is sent to AccessDenied.htm on the registration page itself; the URL test
        ' is case-insensitive.
        If Not Management.Settings.AppSettings.EnableSelfRegistering Then
            If Not Request.Url.ToString.ToLower.Contains("registration.aspx") Then
                Me.Visible = False
            Else
                Response.Redirect(Management.Settings.AppSettings.Paths.Root & "AccessDenied.htm")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Fills every caption from the two glossaries and sets which input groups show: the password
    ''' group hides under Windows authentication and the login group follows CanChangeLogin.
    ''' </summary>
    Private Sub TrataRegionalization()
        lblpwd.Text = Glossary.GetText("newpwd", Nothing)
        lblpwdconf.Text = Glossary.GetText("newpwdconf", Nothing)

        vlpwdconf.ErrorMessage = MngGlossary.GetText("errpwfdiff")
        vlpwdconf2.ErrorMessage = MngGlossary.GetText("errpwfdiff")

        lblname.Text = Glossary.GetText("name", Nothing)
        lblemail.Text = Glossary.GetText("email", Nothing)
        lblcompany.Text = MngGlossary.GetText("company")
        lblbirthdate.Text = Glossary.GetText("birthdate", Nothing)

        ' A configured login caption wins over the glossary text when it is not blank after
        ' trimming.
        If Not Management.Settings.AppSettings.LoginText.Trim = "" Then
            lbllogin.Text = Management.Settings.AppSettings.LoginText.Trim
        Else
            lbllogin.Text = Glossary.GetText("login", Nothing)
        End If
        lbllocation.Text = MngGlossary.GetText("location")


        lblimage1.Text = Glossary.GetText("image", Nothing)
        lblimage2.Text = Glossary.GetText("image", Nothing) & " #2"

        btnok.Text = Glossary.GetText("ok", Nothing)

        reqname.ErrorMessage = Glossary.GetText("required", Nothing)
        reqemail.ErrorMessage = Glossary.GetText("required", Nothing)
        vlemail.Text = String.Format(Glossary.GetText("errformat", Nothing), Glossary.GetText("email", Nothing))
        lblarea.Text = Glossary.GetText("area", Nothing)
        lblphonehome.Text = MngGlossary.GetText("phonehome")
        lblphonewk.Text = MngGlossary.GetText("phonewk")
        lblphonemobile.Text = MngGlossary.GetText("phonemobile")
        lblext.Text = MngGlossary.GetText("extension")
        lblcontact.Text = MngGlossary.GetText("contact")
        lbladdress.Text = MngGlossary.GetText("address")
        lblneighbour.Text = MngGlossary.GetText("neighbour")
        lblcity.Text = MngGlossary.GetText("city")
        lblstate.Text = MngGlossary.GetText("state")
        lblzip.Text = MngGlossary.GetText("zip")
        lblcpf.Text = MngGlossary.GetText("cpf")
        lblcnpj.Text = MngGlossary.GetText("cnpj")
        reqlogin.ErrorMessage = Glossary.GetText("required", Nothing)

        phPassword.Visible = Not Library.Settings.IsWindowsAuthentication

        phlogin.Visible = CanChangeLogin()
        ' The required check on the login follows the group's visibility, so a hidden login box
        ' never blocks the submit.
        reqlogin.Enabled = phlogin.Visible
        lblcurrent.Text = MngGlossary.GetText("curpwd")

    End Sub

    ''' <summary>
    ''' Declared without a return type, so it returns a boxed Boolean: False only under Windows
    ''' authentication.
    ''' </summary>
    Public Function HasPassword()
        If Library.Settings.IsWindowsAuthentication Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' True whenever UserInfoManager reports a current user.
    ''' </summary>
    Public Function CanChangePassword()
        If UserInfoManager.CurrentUser IsNot Nothing Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' The login is editable only for an anonymous visitor when logins are not e-mail addresses and
    ''' Windows authentication is off; for example a signed-in user gets False even with EmailLogin
    ''' off.
    ''' </summary>
    Public Function CanChangeLogin()
        If UserInfoManager.CurrentUser IsNot Nothing Then
            Return False
        End If

        If Management.Settings.AppSettings.EmailLogin Then
            Return False
        End If

        If Library.Settings.IsWindowsAuthentication Then
            Return False
        Else
            Return True
        End If


    End Function

    Private Sub LoadLocations()

        ' Binds once; the list keeps its items across postbacks, so the selected value survives to
        ' btnok_Click.
        If lstlocation.Items.Count = 0 Then
            lstlocation.DataTextField = "Name"
            lstlocation.DataValueField = "Id"
            ' Items are sorted by Name ascending, shown by Name and keyed by Id, which AddNewUser
            ' and UpdateUser read back with CInt.
            lstlocation.DataSource = LocationManager.ListLocations(Sort.CreateSortList("Name", True), Nothing, 0, 0)
            lstlocation.DataBind()
        End If

    End Sub

    ''' <summary>
    ''' Fills the extra contact fields only when a complement record exists, so a user without one
    ''' sees them empty, then fills the base fields.
    ''' </summary>
    Private Sub LoadSettings()

        Dim UsrComplement As ValueObjects.UserComplement = Management.UserComplement.GetInfo(Management.Settings.CurrentUser.Id)

        If UsrComplement IsNot Nothing Then

            txtarea.Text = UsrComplement.Area
            txtphonehome.Text = UsrComplement.PhoneHome
            txtphonewk.Text = UsrComplement.PhoneWork
            txtphonemobile.Text = UsrComplement.PhoneMobile
            txtext.Text = UsrComplement.Extention
            txtcontact.Text = UsrComplement.Contact
            txtaddress.Text = UsrComplement.Address
            txtneighbour.Text = UsrComplement.Neighborhood
            txtcity.Text = UsrComplement.City
            txtstate.Text = UsrComplement.State
            txtzip.Text = UsrComplement.Zip
            txtcpf.Text = UsrComplement.CPF
            txtcnpj.Text = UsrComplement.CNPJ

        End If

        LoadBaseSettings(Management.Settings.CurrentUser)

    End Sub

    Private Sub LoadBaseSettings(ByVal UserInfo As Objects.Interfaces.IUserInfo)

        txtname.Text = UserInfo.FullName
        txtemail.Text = UserInfo.Email
        txtcompany.Text = UserInfo.Company
        ' The login is shown through ReplaceNumericLogin; AddNewUser and UpdateUser pass the typed
        ' text through ParseNumericLogin on the way back.
        txtlogin.Text = DrataVia.Library.User.ReplaceNumericLogin(UserInfo.Login)

        If UserInfo.BirthDate.HasValue() Then
            ' The date is turned into text with the current culture, and CDate reads it back the
            ' same way when the form is saved.
            txtbirthdate.Text = UserInfo.BirthDate.Value
        Else
            txtbirthdate.Text = ""
        End If

        ' The stored location is selected only if the list has that value; otherwise the list's
        ' default selection stays.
        If lstlocation.Items.FindByValue(UserInfo.Location) Is Nothing = False Then

            lstlocation.ClearSelection()

            lstlocation.Items.FindByValue(UserInfo.Location).Selected = True

        End If



        If UserInfo.Image1 <> "" Then
            ' Reads the whole file from the user's folder, Paths.Users followed by the user Id,
            ' and embeds it inline as a base64 data URI labelled PNG, so no separate image URL is
            ' served.
            Me.imgPhoto.ImageUrl = String.Format("data:image/png;base64,{0}", Convert.ToBase64String(File.ReadAllBytes(Server.MapPath(Management.Settings.AppSettings.Paths.Users & UserInfo.Id & "/" & UserInfo.Image1))))
            Me.imgPhoto.Visible = True
        Else
            imgPhoto.Visible = False
        End If

        If UserInfo.Image2 <> "" Then
            ' The link text is the stored file name and its target is the file itself as a data
            ' URI, opened in a new window.
            lnkimage2.Text = UserInfo.Image2
            lnkimage2.Target = "_blank"
            lnkimage2.NavigateUrl = String.Format("data:image/png;base64,{0}", Convert.ToBase64String(File.ReadAllBytes(Server.MapPath(Management.Settings.AppSettings.Paths.Users & UserInfo.Id & "/" & UserInfo.Image2))))
        Else
            ' Only the link is hidden here; the image preview above is handled separately.
            lnkimage2.Visible = False
        End If

    End Sub
    Public Sub HideControls(controlNames As IEnumerable(Of String)) Implements ValdaRex.Controls.Content.IRegistrationEvents.HideControls
        ' Null or empty lists, blank names and IDs that FindControl cannot resolve from this
        ' control are all skipped, so a host may pass names that exist only in some layouts.
        If controlNames IsNot Nothing AndAlso controlNames.Any() Then
            For Each ctlName In controlNames
                If (Not String.IsNullOrWhiteSpace(ctlName)) AndAlso Me.FindControl(ctlName) IsNot Nothing Then
                    Me.FindControl(ctlName).Visible = False
                End If
            Next
        End If
    End Sub
    Protected Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click

        ' Each tax ID is checked only when filled in; the first failure raises the completion
        ' event with userId 0 and isError True and stops the submit.
        If ValidateIds Then

            If Me.txtcnpj.Text <> "" Then
                If Not Validation.ValidateCNPJ(Me.txtcnpj.Text) Then
                    RaiseEvent UserRegistrationCompleted(0, True, MngGlossary.GetText("errcgc"), (Management.Settings.CurrentUser Is Nothing))
                    Exit Sub
                End If
            End If


            If Me.txtcpf.Text <> "" Then
                If Not Validation.ValidateCPF(Me.txtcpf.Text) Then
                    RaiseEvent UserRegistrationCompleted(0, True, MngGlossary.GetText("errcpf"), (Management.Settings.CurrentUser Is Nothing))
                    Exit Sub
                End If
            End If
        End If

        Dim retExec As ExecReturn
        ' No current user means a registration; IsNewUser is stamped on the result here so the
        ' code below can branch on it.
        If Management.Settings.CurrentUser Is Nothing Then

            retExec = AddNewUser()
            retExec.IsNewUser = True
        Else
            retExec = UpdateUser()
            retExec.IsNewUser = False
        End If

        If retExec.Success Then

            ' On success the completion event always carries isError False, and it fires before
            ' any sign-in or redirect.
            RaiseEvent UserRegistrationCompleted(retExec.UserId, Not retExec.Success, retExec.Message, retExec.IsNewUser)

            If retExec.IsNewUser Then

                ' Uses the login text box; under EmailLogin AddNewUser has already copied the
                ' e-mail into it, so it matches the stored login.
                AuthenticateUser(Me.txtlogin.Text, Me.txtpwd.Text)

            End If

            ' When Path is Nothing the Contains call yields Nothing, which is not True, so the
            ' redirect branch runs; only paths containing WFAdmin stay on the page and get the
            ' success message.
            If Me.Page.Request.Path?.Contains("WFAdmin") <> True Then
                Response.Redirect(Management.Settings.AppSettings.Paths.Root)
            Else
                RaiseEvent SendRegistrationCompletedMessage(False, MngGlossary.GetText("msgregsuccess"))
            End If
        Else
            ' On failure only the message event fires; UserRegistrationCompleted is not raised.
            RaiseEvent SendRegistrationCompletedMessage(True, retExec.Message)
        End If

    End Sub

    ''' <summary>
    ''' Runs every uniqueness and password check before writing anything, then creates the portal
    ''' record, then the membership account keyed by that record's Id. newUserid stays 0 until the
    ''' record exists, which tells the Catch whether there is a record to delete.
    ''' </summary>
    Private Function AddNewUser() As ExecReturn
        Dim newUserid As Integer = 0
        Try

            If Management.Settings.AppSettings.EmailLogin Then
                ' Copies the e-mail into the login box so the parsing below and the later sign-in
                ' see the same value.
                txtlogin.Text = txtemail.Text
            End If

            Dim Login As String = DrataVia.Library.User.ParseNumericLogin(txtlogin.Text.Trim())
            ' A login that is blank after parsing is rejected before any lookup.
            If String.IsNullOrWhiteSpace(Login) Then
                Return New ExecReturn(False, MngGlossary.GetText("errloginmissing"))
            End If
            Dim UInfo As IUserInfo
            ' Duplicate logins are looked up only when logins are not e-mail addresses; a match
            ' whose Id is 0 counts as no match.
            If Not Management.Settings.AppSettings.EmailLogin And Login <> "" Then
                UInfo = DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.FindUser("Login", Login)
                If UInfo IsNot Nothing Then
                    If UInfo.Id <> 0 Then
                        Return New ExecReturn(False, MngGlossary.GetText("errloginduplicated"))
                    End If
                End If
            End If

            ' E-mail uniqueness is checked here only when the membership provider demands it.
            If Membership.Provider.RequiresUniqueEmail Then

                UInfo = DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.FindUser("Email", txtemail.Text)

                If UInfo IsNot Nothing Then
                    If UInfo.Id <> 0 Then
                        Return New ExecReturn(False, MngGlossary.GetText("erremailduplicated"))
                    End If
                End If
            End If

            If Not DrataVia.ValdaRex.PortalCore.Security.Authentication.IsPasswordValid(txtpwd.Text) Then
                Return New ExecReturn(False, MngGlossary.GetText("errpwdsec"))
            End If

            ' Starts from a blank user object; a birth date is set only when typed, and text that
            ' CDate cannot parse throws into the Catch below, which returns errwrite.
            UInfo = DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.GetUserObject()

            With UInfo
                If txtbirthdate.Text.Trim <> "" Then
                    .BirthDate = CDate(txtbirthdate.Text)
                End If

                .Company = txtcompany.Text
                .Email = txtemail.Text
                .FullName = txtname.Text
                .Location = CInt(lstlocation.SelectedValue)
                If Management.Settings.AppSettings.EmailLogin Then
                    .Login = .Email
                Else
                    .Login = Login
                End If
                ' PortalId becomes the owner; with the default this is -1.
                .Owner = PortalId
                .SystemUser = False
                .WinLogon = ""
                .WinUser = False
            End With

            UInfo.Id = DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.AddUser(UInfo)
            ' AddUser reports failure as Id 0; throwing sends control to the Catch while newUserid
            ' is still 0, so nothing is deleted.
            If UInfo.Id = 0 Then
                Throw New Exception
            Else
                newUserid = UInfo.Id
            End If

            Dim createStatus As MembershipCreateStatus

            ' The portal record's Id is the provider user key, linking the membership account to
            ' it; a fixed question and answer are supplied.
            Membership.CreateUser(Login, txtpwd.Text, txtemail.Text, "NOQUESTIONSET", "ZURIV9", IsApproved, UInfo.Id, createStatus)

            If createStatus <> MembershipCreateStatus.Success Then
                ' Any non-success status removes the portal record first, and the Select below
                ' only picks the message to return.
                DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.DeleteUser(newUserid)
            End If

            Select Case createStatus
                Case MembershipCreateStatus.DuplicateEmail
                    Return New ExecReturn(False, MngGlossary.GetText("erremailduplicated"))
                Case MembershipCreateStatus.DuplicateUserName, MembershipCreateStatus.DuplicateProviderUserKey
                    Return New ExecReturn(False, MngGlossary.GetText("errloginduplicated"))
                Case MembershipCreateStatus.InvalidPassword
                    Return New ExecReturn(False, MngGlossary.GetText("errpwd"))
                Case MembershipCreateStatus.InvalidUserName, _
                        MembershipCreateStatus.InvalidQuestion, _
                        MembershipCreateStatus.InvalidAnswer, _
                        MembershipCreateStatus.InvalidEmail, _
                        MembershipCreateStatus.UserRejected, _
                        MembershipCreateStatus.InvalidProviderUserKey, _
                        MembershipCreateStatus.ProviderError
                    Return New ExecReturn(False, Glossary.GetText("errwrite", Nothing))
                ' Reached on Success and on any status not listed above; images go first, and
                ' upload errors are only logged inside UploadImages, so they never change this
                ' result.
                Case Else

                    UploadImages(UInfo.Id)
                    If Not UpdateComplemento(UInfo) Then
                        Return New ExecReturn(False, Glossary.GetText("errwrite", Nothing))
                    End If

                    Return New ExecReturn(True, String.Empty, newUserid)

            End Select


        Catch ex As Exception

            ' Deletes the portal record only if AddUser had already given it an Id.
            If newUserid > 0 Then
                DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.DeleteUser(newUserid)
            End If

            Return New ExecReturn(False, Glossary.GetText("errwrite", Nothing))
        End Try
    End Function

    ''' <summary>
    ''' Validates the credentials against membership; failures are slowed down by a counter cached
    ''' under the login, and success clears that counter and issues the forms cookie. For login ana
    ''' the key is WFLogin.Fail.ana.
    ''' </summary>
    Private Sub AuthenticateUser(ByVal userLogin As String, ByVal userPassword As String)
        Dim loginErrorCount As Integer
        userLogin = DrataVia.Library.User.ParseNumericLogin(userLogin)
        ' The key uses the parsed login, the same form stored by AddNewUser.
        Dim usrLoginErrorCount As String = "WFLogin.Fail." & userLogin

        If Not Membership.ValidateUser(userLogin, userPassword) Then
            ' With no cached counter the first delay starts at 1.
            If Not CacheManagement.GetFromCache(usrLoginErrorCount) Is Nothing Then
                loginErrorCount = CInt(CacheManagement.GetFromCache(usrLoginErrorCount))
            Else
                loginErrorCount = 1
            End If

            ' Each failed sign-in waits for the cached count in seconds and then doubles it. The
            ' first failure waits 1 s and stores 2, the next waits 2 s and stores 4, then 4 s and
            ' stores 8. The count and the delay stay at 8 after that.
            System.Threading.Thread.Sleep(1000 * Math.Min(loginErrorCount, 8))

            loginErrorCount = Math.Min(loginErrorCount * 2, 8)
            CacheManagement.SaveToCache(usrLoginErrorCount, loginErrorCount)
            Return
        Else

            CacheManagement.RemoveFromCache(usrLoginErrorCount)
            ' Clearing the counter means a later failure starts again at one second; the cookie is
            ' never persistent from this path.
            SetAuthCookie(userLogin, False)
        End If

    End Sub

    ''' <summary>
    ''' Builds the standard forms authentication cookie; when the whitelist setting is on, the
    ''' ticket is rebuilt with the same version, name, dates and persistence but with its user data
    ''' replaced.
    ''' </summary>
    Private Shared Sub SetAuthCookie(ByVal userLogin As String, ByVal persistAuthentication As Boolean)

        Dim authCookie As HttpCookie = System.Web.Security.FormsAuthentication.GetAuthCookie(userLogin, False)

        ' The Boolean setting is converted to text and parsed back; the default is False, which
        ' skips the ticket rewrite.
        If Boolean.Parse(Library.Settings.GetSetting(Of Boolean)("WFFramework.Security.UseWhitelist", False)) Then

            'Make piece of unencrypted info within cookie unique to this user-machine
            Dim oldTicket As FormsAuthenticationTicket = FormsAuthentication.Decrypt(authCookie.Value)

            Dim uniqueSessionInfo As String = HttpContext.Current.Session.SessionID & "_" & HttpContext.Current.Request.ServerVariables("REMOTE_ADDR")
            ' The user data becomes the encrypted session ID joined to the client address with an
            ' underscore, so the ticket carries values tied to that session and machine.
            Dim newTicket As New FormsAuthenticationTicket(oldTicket.Version, oldTicket.Name, oldTicket.IssueDate, oldTicket.Expiration, oldTicket.IsPersistent, Encryption.Encrypt(uniqueSessionInfo, True))
            authCookie.Value = FormsAuthentication.Encrypt(newTicket)

        End If

        ' Without persistence no Expires is set, so the browser keeps the cookie only for the
        ' session.
        If persistAuthentication Then
            authCookie.Expires = Now.AddYears(1)
        End If

        ' The Secure flag follows the scheme of the current request.
        authCookie.Secure = HttpContext.Current.Request.IsSecureConnection
        HttpContext.Current.Response.Cookies.Add(authCookie)
    End Sub

    ''' <summary>
    ''' Loads the signed-in user's record, rejects a login or e-mail that another user already has,
    ''' saves the record, then optionally changes the password and finally writes images and the
    ''' complement. The record is already saved when a later password or complement step returns an
    ''' error.
    ''' </summary>
    Private Function UpdateUser() As ExecReturn

        Try

            Dim Login As String = DrataVia.Library.User.ParseNumericLogin(txtlogin.Text.Trim())
            Dim UserInf As IUserInfo = DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.GetUser(Management.Settings.CurrentUser.Id)
            If UserInf.Id = 0 Then
                ' An Id of 0 means the current user's record was not found, and the message names
                ' the user entity.
                Return New ExecReturn(False, String.Format(Glossary.GetText("errupdatem", Nothing), Glossary.GetText("user", Nothing)))
            End If

            Dim userInfMatch As IUserInfo
            ' The login check runs only for non-e-mail logins that are filled in and differ from
            ' the stored one, so an unchanged login never matches its own record.
            If Not Management.Settings.AppSettings.EmailLogin And Login <> "" And Login <> UserInf.Login Then
                userInfMatch = DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.FindUser("Login", Login)
                If userInfMatch IsNot Nothing Then
                    If userInfMatch.Id <> 0 Then
                        Return New ExecReturn(False, MngGlossary.GetText("errloginduplicated"), UserInf.Id)
                    End If
                End If

            End If
            ' Likewise the e-mail lookup runs only when the trimmed input differs from the stored
            ' address.
            If txtemail.Text.Trim <> UserInf.Email Then
                userInfMatch = DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.FindUser("Email", txtemail.Text)

                If userInfMatch IsNot Nothing Then
                    If userInfMatch.Id <> 0 Then
                        Return New ExecReturn(False, MngGlossary.GetText("erremailduplicated"), UserInf.Id)
                    End If
                End If

            End If
            With UserInf
                If txtbirthdate.Text.Trim <> "" Then
                    .BirthDate = CDate(txtbirthdate.Text)
                End If
                .Company = txtcompany.Text
                .Email = txtemail.Text
                .FullName = txtname.Text
                ' Under EmailLogin the login is rewritten from the new e-mail, so changing the
                ' address also changes the login.
                .Location = CInt(lstlocation.SelectedValue)
                If Management.Settings.AppSettings.EmailLogin Then
                    .Login = .Email
                Else
                    .Login = Login
                End If

            End With

            If Not DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.UpdateUser(UserInf) Then
                ' A failed save throws into the outer Catch, which returns errwrite with UserId 0.
                Throw New Exception
            End If

            ' A blank new password leaves the current one in place and skips all password checks.
            If Not String.IsNullOrWhiteSpace(txtpwd.Text) Then

                If Not DrataVia.ValdaRex.PortalCore.Security.Authentication.IsPasswordValid(txtpwd.Text) Then
                    Return New ExecReturn(False, MngGlossary.GetText("errpwdsec"), UserInf.Id)
                End If

                ' The current password must be typed and must validate before any change is
                ' attempted.
                If Not Membership.ValidateUser(UserInf.Login, txtcurr.Text) Then
                    Return New ExecReturn(False, MngGlossary.GetText("errpwd"), UserInf.Id)
                End If
                Dim msUser = Membership.GetUser(UserInf.Id.ToString)
                Dim passwordKey As String
                ' ChangePassword needs the current stored password. It is either read back or
                ' taken from the current password already validated above.
                If Membership.EnablePasswordRetrieval Then
                    passwordKey = msUser.GetPassword()
                Else
                    passwordKey = txtcurr.Text

                End If
                Try

                    ' A False result and most exceptions map to errpwd, while a ProviderException
                    ' maps to errpwdsec.
                    If Not msUser.ChangePassword(passwordKey, txtpwd.Text) Then
                        Return New ExecReturn(False, MngGlossary.GetText("errpwd"), UserInf.Id)
                    End If


                Catch ex As System.Configuration.Provider.ProviderException
                    Return New ExecReturn(False, MngGlossary.GetText("errpwdsec"), UserInf.Id)
                Catch ex As Exception
                    Return New ExecReturn(False, MngGlossary.GetText("errpwd"), UserInf.Id)
                End Try


            End If

            ' Images and the complement are written only after the profile and any password change
            ' succeed.
            UploadImages(UserInf.Id)

            If Not UpdateComplemento(UserInf) Then
                Return New ExecReturn(False, Glossary.GetText("errwrite", Nothing), UserInf.Id)
            End If

            Return New ExecReturn(True, String.Empty, UserInf.Id)

        Catch ex As Exception
            Return New ExecReturn(False, Glossary.GetText("errwrite", Nothing))
        End Try

    End Function

    ''' <summary>
    ''' Saves up to two uploaded files into the user's folder, Paths.Users followed by the Id, as
    ''' Image1 and Image2, then stores the resulting names on the user record. Errors are logged and
    ''' not rethrown, so callers go on as if the upload worked.
    ''' </summary>
    Private Sub UploadImages(ByVal UserId As Integer)

        Dim impersonationContext As String = ""
        Try

            Dim FileName1 As String = ""
            Dim FileName2 As String = ""
            ' An empty string means no impersonation was started; the setting supplies the
            ' credentials used while writing the files.
            impersonationContext = Impersonation.StartImpersonation(Library.Settings.GetSetting(Of String)("WFFramework.Security.Credentials", ""))

            '
            ' Imagem 1
            '
            If imgImage1.FileName <> "" Then
                imgImage1.SaveAsFileName = "Image1"
                imgImage1.DestinationPath = Management.Settings.AppSettings.Paths.Users & UserId
                imgImage1.Save()
                ' The stored name keeps the original extension from the last dot: uploading
                ' me.photo.JPG gives Image1.JPG, and a name with no dot gives just Image1.
                FileName1 = "Image1" & If(imgImage1.FileName.Contains("."), imgImage1.FileName.Substring(imgImage1.FileName.LastIndexOf(".")), "")
            End If

            '
            ' Imagem 2
            '
            If imgimage2.FileName <> "" Then
                imgimage2.SaveAsFileName = "Image2"
                imgimage2.DestinationPath = Management.Settings.AppSettings.Paths.Users & UserId
                imgimage2.Save()
                FileName2 = "Image2" & If(imgimage2.FileName.Contains("."), imgimage2.FileName.Substring(imgimage2.FileName.LastIndexOf(".")), "")
            End If

            If impersonationContext <> "" Then
                ' Impersonation ends as soon as the files are written, so the database update
                ' below runs without it; resetting the variable stops the Finally from ending it a
                ' second time.
                Impersonation.EndImpersonation(impersonationContext)
                impersonationContext = ""
            End If

            ' The record is reloaded and updated only when at least one file was saved; a slot
            ' with no upload keeps its earlier name.
            If FileName1 <> "" Or FileName2 <> "" Then
                Dim UI As IUserInfo = DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.GetUser(UserId)
                If FileName1 <> "" Then UI.Image1 = FileName1
                If FileName2 <> "" Then UI.Image2 = FileName2

                DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.UpdateUser(UI)

                Me.IUserInfo = UI
            End If

        Catch ex As Exception
            ' The full exception text goes to the monitoring log with this fixed source name and
            ' code.
            Monitoring.Events.Raise(EventTypes.Error, "Registration.UploadImages", ex.ToString(), EventCodes.ValdaRexImportGoogleCalError, Nothing)
        Finally
            If impersonationContext <> "" Then
                Impersonation.EndImpersonation(impersonationContext)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Loads the user's complement record, or starts a new one when none exists or its UserId is 0,
    ''' then copies every contact field from the form. Blank boxes overwrite stored values with
    ''' empty text.
    ''' </summary>
    Private Function UpdateComplemento(ByVal UserInfo As Objects.Interfaces.IUserInfo) As Boolean

        Dim UComplement As ValueObjects.UserComplement = Management.UserComplement.GetInfo(UserInfo.Id)
        Dim NewComp As Boolean = False

        If UComplement Is Nothing OrElse UComplement.UserId = 0 Then
            UComplement = New ValueObjects.UserComplement()
            UComplement.UserId = UserInfo.Id
            NewComp = True
        End If

        With UComplement
            .Address = txtaddress.Text
            .Area = txtarea.Text
            .CNPJ = txtcnpj.Text
            .City = txtcity.Text
            .Contact = txtcontact.Text
            .CPF = txtcpf.Text
            .Neighborhood = txtneighbour.Text
            .PhoneHome = txtphonehome.Text
            .PhoneMobile = txtphonemobile.Text
            .PhoneWork = txtphonewk.Text
            .Extention = txtext.Text
            .State = txtstate.Text
            .Zip = txtzip.Text
        End With

        If NewComp Then
            ' Creation counts as success only when the returned value is above 0, while Update
            ' reports success directly.
            Return (Management.UserComplement.Create(UComplement) > 0)
        Else
            Return Management.UserComplement.Update(UComplement)
        End If

    End Function

End Class
