Imports System.ComponentModel
Imports DrataVia.Library.Text
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.Management.Settings
Imports System.Web
Imports DrataVia.Monitoring

Namespace Content
#Region "Content Controls"
    ''' <summary>
    ''' Configures a login template that can stay hidden from signed-in users, and passes the return
    ''' URL on as its only parameter.
    ''' </summary>
    Public Class Login
        Inherits LoadControlFactory

        Public Overrides ReadOnly Property ComponentPath() As String
            Get
                Return DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.Templates
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentFile() As String
            Get
                Return "Login.ascx"
            End Get
        End Property
        ''' <summary>
        ''' Both fields start with defaults, so an unconfigured control always renders and passes an
        ''' empty return URL rather than Nothing.
        ''' </summary>
        Private _HideAuthenticated As Boolean = False
        Private _ReturnURL As String = ""
        Public Property HideAuthenticated() As Boolean
            Get
                Return _HideAuthenticated
            End Get
            Set(ByVal Value As Boolean)
                _HideAuthenticated = Value
            End Set
        End Property
        Public Property ReturnURL() As String
            Get
                Return _ReturnURL
            End Get
            Set(ByVal Value As String)
                _ReturnURL = Value
            End Set
        End Property
        ''' <summary>
        ''' The return URL is the whole parameter string, passed through unchanged; empty if never
        ''' set.
        ''' </summary>
        Public Overrides ReadOnly Property Parameters() As String
            Get
                Return _ReturnURL
            End Get
        End Property
        Public Overrides ReadOnly Property RenderComponent() As Boolean
            Get
                ' Hides the login only when HideAuthenticated is set and the current request has
                ' an authenticated user. AndAlso stops before reading Identity when User is
                ' Nothing, so anonymous requests always render.
                If HideAuthenticated AndAlso HttpContext.Current.User IsNot Nothing AndAlso HttpContext.Current.User.Identity.IsAuthenticated Then
                    Return False
                Else
                    Return True
                End If
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Loads the page banner template and, after its children exist, makes sure the page's Manager
    ''' has initialised its controls.
    ''' </summary>
    Public Class PageBanner
        Inherits LoadControlFactory

        Public Overrides ReadOnly Property ComponentPath() As String
            Get
                Return DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.Templates
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentFile() As String
            Get
                Return "PageBanner.ascx"
            End Get
        End Property

        Public Overrides ReadOnly Property Parameters() As String
            Get
                Return ""
            End Get
        End Property
        Public Overrides ReadOnly Property RenderComponent() As Boolean
            Get
                Return True
            End Get
        End Property
        ''' <summary>
        ''' Children are created first by the base call, then the Manager is located. The first
        ''' banner or toolbar in a request stores the Manager it finds in HttpContext.Items under
        ''' "WFManagerObject", and later controls in the same request reuse it instead of searching
        ''' the form again.
        ''' </summary>
        Protected Overrides Sub CreateChildControls()
            MyBase.CreateChildControls()
            Dim objManager As Manager
            If HttpContext.Current.Items("WFManagerObject") Is Nothing Then
                ' The new Manager is only used to get the type name for the search; it is replaced
                ' by the found instance or by Nothing.
                objManager = New Manager
                ' Searches from the parent control for objects of the Manager type; only the first
                ' match is used and cached.
                Dim objMangers = Library.Objects.ListFormObjectsByType(Me.Parent, objManager.GetType().ToString)
                If objMangers.Count <> 0 Then
                    objManager = objMangers(0)
                    HttpContext.Current.Items.Add("WFManagerObject", objMangers(0))
                Else
                    ' When no Manager exists nothing is cached, so the next control in the same
                    ' request repeats the search.
                    objManager = Nothing
                End If
            Else
                objManager = CType(HttpContext.Current.Items("WFManagerObject"), Manager)
            End If
            If objManager IsNot Nothing Then
                objManager.InitControls()
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Loads the toolbar from the WFControls folder under the site root, and only in edit mode or
    ''' for a Manage request.
    ''' </summary>
    Public Class PageToolBar : Inherits LoadControlFactory
        Public Overrides ReadOnly Property ComponentPath() As String
            Get
                Return AppSettings.Paths.Root + "WFControls/"
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentFile() As String
            Get
                Return "PageToolBar.ascx"
            End Get
        End Property

        Public Overrides ReadOnly Property RenderComponent() As Boolean
            Get
                ' Non-short-circuit Or evaluates both request checks; either one being true is
                ' enough to show the toolbar.
                Return If(Request.IsEditMode Or Request.Action = RequestSettings.RequestAction.Manage, True, False)
            End Get
        End Property

        Protected Overrides Sub CreateChildControls()
            MyBase.CreateChildControls()
            ' The Manager lookup and InitControls run only when the toolbar renders, so ordinary
            ' page views skip the search.
            If RenderComponent Then
                Dim objManager As Manager
                If HttpContext.Current.Items("WFManagerObject") Is Nothing Then
                    objManager = New Manager
                    Dim objMangers = Library.Objects.ListFormObjectsByType(Me.Parent, objManager.GetType().ToString)
                    If objMangers.Count <> 0 Then
                        objManager = objMangers(0)
                        HttpContext.Current.Items.Add("WFManagerObject", objMangers(0))
                    Else
                        objManager = Nothing
                        ' Unlike the banner, the toolbar raises a warning event when no Manager is
                        ' found, because in edit or manage mode one is expected.
                        Monitoring.Events.Raise(EventTypes.Warning, "PageManager", "Page Manager missing", EventCodes.ExceptionInfo, Nothing)
                    End If
                Else
                    objManager = CType(HttpContext.Current.Items("WFManagerObject"), Manager)
                End If
                If objManager IsNot Nothing Then
                    objManager.InitControls()
                End If
            End If
        End Sub
        Public Overrides ReadOnly Property Parameters() As String
            Get
                Return ""
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Wraps the registration form. It hides optional fields on request, assigns roles and role
    ''' groups to new users, and can create a personal subportal with a menu link for them. It also
    ''' relays result messages to the host page through SendRegistrationReturnMessage.
    ''' </summary>
    Public Class Registration
        Inherits LoadControlFactory

        Public Overrides ReadOnly Property ComponentPath() As String
            Get
                Return DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.Root + "WFControls/"
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentFile() As String
            Get
                Return "Registration.ascx"
            End Get
        End Property

        Public Overrides ReadOnly Property RenderComponent() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing, not an empty string as the other controls do.
        ''' </summary>
        Public Overrides ReadOnly Property Parameters() As String
            Get
                Return Nothing
            End Get
        End Property
        ''' <summary>
        ''' Semicolon-separated entries; a leading "p" or "P" marks a role group id, otherwise the
        ''' entry is a role id.
        ''' </summary>
        Private _AccessList As String
        Public Property AccessList() As String
            Get
                Return _AccessList
            End Get
            Set(ByVal Value As String)
                _AccessList = Value
            End Set
        End Property
        Private _HideOptional As Boolean
        Public Property HideOptional() As Boolean
            Get
                Return _HideOptional
            End Get
            Set(ByVal Value As Boolean)
                _HideOptional = Value
            End Set
        End Property

        ''' <summary>
        ''' Semicolon-separated placeholder ids that stay visible even when optional fields are
        ''' hidden; matching is case-sensitive against the list in CreateChildControls.
        ''' </summary>
        Private _ShowControls As String
        Public Property ShowControls() As String
            Get
                Return _ShowControls
            End Get
            Set(ByVal Value As String)
                _ShowControls = Value
            End Set
        End Property
        Private _CreateUserSubportal As Boolean
        Public Property CreateUserSubportal() As Boolean
            Get
                Return _CreateUserSubportal
            End Get
            Set(ByVal Value As Boolean)
                _CreateUserSubportal = Value
            End Set
        End Property
        Private _CreateUserSubportalMenu As Boolean
        Public Property CreateUserSubportalMenu() As Boolean
            Get
                Return _CreateUserSubportalMenu
            End Get
            Set(ByVal Value As Boolean)
                _CreateUserSubportalMenu = Value
            End Set
        End Property

        ''' <summary>
        ''' Hooks the loaded form's events and applies field hiding. Both handlers are attached
        ''' every time child controls are built, so RegistrationCompleted and
        ''' SendRegistrationMessage only fire after this runs.
        ''' </summary>
        Protected Overrides Sub CreateChildControls()
            MyBase.CreateChildControls()
            ' The inner form is looked up by the id "CT" plus this control's ID; if it is not
            ' found, nothing is wired or hidden.
            Dim objRegistration = CType(Me.FindControl("CT" & ID), IRegistrationEvents)
            If objRegistration IsNot Nothing Then
                AddHandler objRegistration.UserRegistrationCompleted, AddressOf RegistrationCompleted
                AddHandler objRegistration.SendRegistrationCompletedMessage, AddressOf SendRegistrationMessage
                ' Hiding applies when HideOptional is set or a ShowControls list is given. With
                ' only ShowControls, every optional field not named there is still hidden.
                If HideOptional OrElse Not String.IsNullOrWhiteSpace(ShowControls) Then
                    ' All 18 optional placeholders start out hidden. For example, ShowControls
                    ' "phcity;phzip" removes two entries, leaving 16 to hide; unknown or blank
                    ' names are ignored.
                    Dim HideControls As New List(Of String) From {"phPhoto", "phcompany", "pharea", "phbdate", "phlocation", "phimage2", "phphonehome", "phphonewk", "phphonemobile", "phlext", "phcontact", "phaddress", "phneighbour", "phcity", "phstate", "phzip", "phcpf", "phcnpj"}
                    If Not String.IsNullOrWhiteSpace(ShowControls) Then
                        Dim ShowArray = ShowControls.Split(";"c)
                        For Each show In ShowArray
                            If Not String.IsNullOrWhiteSpace(show) AndAlso HideControls.Contains(show) Then
                                HideControls.Remove(show)
                            End If
                        Next
                    End If
                    ' When ShowControls names every placeholder the list is empty and HideControls
                    ' is not called.
                    If HideControls.Any() Then
                        objRegistration.HideControls(HideControls)
                    End If
                End If
            End If
        End Sub
        ''' <summary>
        ''' A successful new registration grants access first and then creates the subportal. A
        ''' failure is forwarded to the page, and a successful update of an existing user raises
        ''' nothing here.
        ''' </summary>
        Private Sub RegistrationCompleted(ByVal userId As Integer, ByVal execFailed As Boolean, ByVal execMessage As String, ByVal IsNewUser As Boolean)
            If IsNewUser AndAlso Not execFailed Then
                CheckCreateAccess(userId)
                CheckCreateSubportal(userId)
            ElseIf execFailed Then
                RaiseEvent SendRegistrationReturnMessage(execFailed, execMessage)
            End If
        End Sub

        Private Sub SendRegistrationMessage(execFailed As Boolean, execMessage As String)
            RaiseEvent SendRegistrationReturnMessage(execFailed, execMessage)
        End Sub
        ''' <summary>
        ''' Creates a portal named after the local part of the user's email, readable only by that
        ''' user, and can add a top-level menu link to it.
        ''' </summary>
        Private Sub CheckCreateSubportal(userId As Integer)
            If CreateUserSubportal Then
                'Create User Portal
                Dim objUser = AccessManagement.UserManager.GetUser(CStr(userId), False)
                If objUser IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(objUser.Email) Then
                    ' For example, "john.doe@host" gives "john.doe", which GetUserPortalName turns
                    ' into "P_John_Doe".
                    Dim PortalName = GetUserPortalName(objUser.Email.Split("@"c)(0))
                    Dim seed = 1
                    Dim checkName = PortalName
                    ' Availability is checked on the cleaned alias, and the readable name gets a
                    ' counter suffix. "P_John_Doe" taken gives "P_John_Doe (1)", then "(2)", and
                    ' so on.
                    While ValdaRex.Management.Portal.GetPortalbyAlias(Library.Text.ClearString(PortalName)) IsNot Nothing
                        PortalName = $"{checkName} ({seed})"
                        seed += 1
                        ' The counter stops when it passes 100, so at most 100 suffixed names are
                        ' tried. The user is then left without a portal and only a warning is
                        ' raised.
                        If (seed > 100) Then
                            Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Warning, "Registration.CreatePortal", $"Cannot create more then {seed} subportals with name {checkName}!", DrataVia.Monitoring.EventCodes.ExceptionInfo, Nothing)
                            Exit Sub
                        End If
                    End While
                    checkName = PortalName

                    'Create
                    Dim objPortal As New ValdaRex.ValueObjects.Portal With {
                        .Folder = Library.Text.ClearString(PortalName),
                        .Alias = Library.Text.ClearString(PortalName),
                        .Name = PortalName,
                        .Readers = $"u{userId}"
                        }
                    ' The menu link is added only when portal creation returns True and
                    ' CreateUserSubportalMenu is set.
                    If ValdaRex.Management.Portal.Create(objPortal, True, String.Empty, False, userId) AndAlso CreateUserSubportalMenu Then
                        'Get base Menu
                        Dim objMenu = Menu.Management.MenuConfig.GetInfo(ValdaRex.Management.Area.GetInfo(1).MenuId)
                        Dim seq = 1
                        If objMenu.Items?.Any Then
                            Dim items = objMenu.Items
                            ' Takes the highest three-digit top-level code among existing items
                            ' and adds one. For example, codes "001" and "004" give 5, stored as
                            ' "005". The zero padding makes the string maximum match the numeric
                            ' one.
                            seq = items.Select(Function(m) m.Hierarchy.Substring(0, 3)).Distinct.Max
                            seq += 1
                        End If
                        'Add Portal Link
                        Dim objUserItem As New Objects.MenuItem
                        ' Drops the first two characters, the "P_" prefix added by
                        ' GetUserPortalName, and shows underscores as spaces. "P_John_Doe" becomes
                        ' "Portal John Doe".
                        objUserItem.Name = $"Portal {objPortal.Name.Substring(2).Replace("_", " ")}"
                        objUserItem.Hierarchy = seq.ToString("000")
                        objUserItem.ParentMenu = objMenu
                        objUserItem.Readers = objPortal.AdminId.ToString()
                        objUserItem.Target = "_self"
                        objUserItem.Language = String.Empty
                        objUserItem.Icon = "<svg width=""24"" height=""24"" viewBox=""0 0 24 24"" fill=""none"" stroke-width=""2"" stroke-linecap=""round"" stroke-linejoin=""round"">" &
        "<path d=""M20 21v-2a4 4 0 0 0-4-4H8a4 4 0 0 0-4 4v2""></path>" &
        "<circle cx=""12"" cy=""7"" r=""4""></circle>" &
    "</svg>"
                        objUserItem.Url = $"/{objPortal.Alias}/default.ashx"
                        objUserItem.Readers = CType(objPortal.AdminId, String)
                        Menu.Management.MenuItem.Add(objUserItem)

                        ' The menu caches are cleared so the new link appears without waiting for
                        ' expiry.
                        Menu.Management.Cache.ClearAllCache()
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Builds a portal name from free text. It adds a "P_" prefix, turns spaces and dots into
        ''' underscores, strips accents and every character except ASCII letters, digits, "/" and
        ''' "_", then upper-cases the first letter of each underscore-separated part. Blank input is
        ''' returned unchanged.
        ''' </summary>
        Public Function GetUserPortalName(baseName As String) As String
            If String.IsNullOrWhiteSpace(baseName) Then Return baseName
            baseName = $"P_{baseName}"
            baseName = baseName.Replace(" ", "_").Replace(".", "_")
            baseName = Text.RegularExpressions.Regex.Replace(RemoveAccents(baseName), "[^A-Za-z0-9/_]", String.Empty)
            ' Runs once only, so three underscores in a row become two. The empty segment this
            ' leaves still gets a separator in the loop below.
            baseName = baseName.Replace("__", "_")
            Dim newName As New System.Text.StringBuilder
            For Each item In baseName.Split("_"c)
                If newName.Length > 0 Then newName.Append("_")
                If Not String.IsNullOrWhiteSpace(item) Then
                    If item.Length > 1 Then
                        newName.Append($"{item.Substring(0, 1).ToUpper()}{item.Substring(1)}")
                    Else
                        newName.Append(item.ToUpper())
                    End If
                End If
            Next
            Return newName.ToString
        End Function
        Public Function Capitalize(name As String) As String
            If name.Length > 1 Then Return name.Substring(0, 1).ToUpper + name.Substring(1)
            Return name.ToUpper
        End Function
        ''' <summary>
        ''' Parses AccessList into distinct role ids and role group ids and appends each set to the
        ''' user. For example, "3;p7;3;x" grants role 3 and role group 7; "x" is skipped because it
        ''' is not numeric.
        ''' </summary>
        Private Sub CheckCreateAccess(userId As Integer)
            If Not String.IsNullOrWhiteSpace(AccessList) Then

                Dim Access = AccessList.Split(";"c)
                Dim rolesList As New List(Of Integer)
                Dim rolegroupList As New List(Of Integer)
                For Each item In Access
                    If Not String.IsNullOrWhiteSpace(item) Then
                        If item.ToLower.StartsWith("p") Then
                            ' Only the first character is removed, so "p" followed by a non-number
                            ' is skipped by the IsNumeric check below.
                            item = item.Substring(1)
                            If IsNumeric(item) AndAlso Not rolegroupList.Contains(CInt(item)) Then
                                rolegroupList.Add(CType(item, Integer))
                            End If
                        Else
                            If IsNumeric(item) AndAlso Not rolesList.Contains(CInt(item)) Then
                                rolesList.Add(CType(item, Integer))
                            End If
                        End If
                    End If
                Next
                ' Each append call is made only when its list has entries, so an AccessList with
                ' no valid ids changes nothing.
                If rolesList.Any Then
                    AccessManagement.RoleManager.RoleManagement.AppendRolestoUser(userId, rolesList)
                End If
                If rolegroupList.Any Then
                    AccessManagement.RoleManager.RoleGroupManagement.AppendRoleGroupstoUser(userId, rolegroupList)
                End If
            End If
        End Sub
        ''' <summary>
        ''' Raised with failure messages from RegistrationCompleted and with any message passed on
        ''' from the inner form.
        ''' </summary>
        Public Event SendRegistrationReturnMessage(ByVal Failed As Boolean, ByVal CompleteMessage As String)
    End Class
#End Region


    ''' <summary>
    ''' Loads the search engine module and passes its two settings as one delimited parameter
    ''' string.
    ''' </summary>
    Public Class Search
        Inherits LoadControlFactory

        Public Overrides ReadOnly Property ComponentPath() As String
            Get
                Return DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.Modules
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentFile() As String
            Get
                Return "Search/SearchEngine.ascx"
            End Get
        End Property
        Public Overrides ReadOnly Property RenderComponent() As Boolean
            Get
                Return True
            End Get
        End Property
        Private _LocalOnly As Boolean
        Public Property LocalOnly() As Boolean
            Get
                Return _LocalOnly
            End Get
            Set(ByVal Value As Boolean)
                _LocalOnly = Value
            End Set
        End Property

        Private _SearchPage As String
        Public Property SearchPage() As String
            Get
                Return _SearchPage
            End Get
            Set(ByVal Value As String)
                _SearchPage = Value
            End Set
        End Property

        Public Overrides ReadOnly Property Parameters() As String
            Get
                ' Joins the two settings with the "þ" character. For example, LocalOnly True and
                ' SearchPage "/search" give "Trueþ/search"; an unset SearchPage leaves nothing
                ' after the separator.
                Return String.Format("{0}þ{1}", LocalOnly.ToString, SearchPage)
            End Get
        End Property

    End Class

End Namespace
