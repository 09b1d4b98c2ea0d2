Imports System.Web
Imports System.Web.Security
Imports SELVILOR.License
Imports DrataVia.Monitoring
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.Library

Namespace Security

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Permite validar los accesos a contenidos por parte de los usuarios del portal.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Class User

#Region "Propiedades"

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Valida si se es administrador del sitio
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Public Shared ReadOnly Property IsSiteAdministrator() As Boolean
            Get
                ' Reading this property can write to the role store. A user who passes the
                ' SuperUser check but lacks the AccessControl role gets that role appended here.
                ' ByPassSuperUser is True, so this is a plain membership test against the
                ' SuperUser role id, not the superuser shortcut.
                If IsInRoles(CInt(Constants.SpecialRoles.SuperUser).ToString, True) Then
                    'Si el usuario actual tiene permisos sobre el sitio, es claro que tiene acceso a la lista de accesos
                    'Primero que todo validamos si el usurio esta incluido en el rol de lista de accesos
                    'Lo verificamos dentro de los roles incluidos en el objeto current user, de lo contrario lo incluimos en la base de datos

                    If AccessManagement.Security.IsInRoles(CInt(Constants.SpecialRoles.AccessControl).ToString) = False Then
                        Dim RoleError As New Generic.List(Of Integer)

                        RoleError.Add(CInt(Constants.SpecialRoles.AccessControl))

                        AccessManagement.RoleManager.RoleManagement.AppendRolestoUser(Management.Settings.CurrentUser.Id, RoleError)

                    End If

                    Return True
                Else
                    Return False
                End If

            End Get
        End Property

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Permite determinar se se tiene acceso al administrador de portal
        ''' </summary>
        ''' <value></value>
        ''' <remarks>
        ''' Retorna True cuando el usuario es administrador de sitio o area o portal 
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Public Shared ReadOnly Property HasAdminAccess() As Boolean
            Get
                ' Checks run in this order: identity, then license and the licensed admin feature,
                ' then the special admin roles, then the readers of the admin menu. An invalid
                ' license denies even superusers. Any exception is logged and denies access.
                Try

                    If (System.Web.HttpContext.Current.User Is Nothing) Then
                        Return False
                    End If
                    If (System.Web.HttpContext.Current.User.Identity.IsAuthenticated = False) Then
                        Return False
                    End If

                    ' Debe Tener Licencia
                    If Manager.GetLicenseInfo().Status <> Constantes.LicenseStatusValues.Valid Then
                        Return False
                    End If

                    ' Debe estar licenciada la seccion Administrador
                    If Manager.IsFeatureLicensed("94FE5D41-99B9-44b1-B4C0-3EFE7205913B") = False Then
                        Return False
                    End If

                    ' IsSiteAdministrator may append the AccessControl role as a side effect, so
                    ' every superuser who reaches this point goes through that role sync.
                    If IsSiteAdministrator Then
                        Return True
                    End If

                    If IsInRoles(CInt(Constants.SpecialRoles.SubPortalAdministrator).ToString, True) Then
                        Return True
                    End If

                    If IsInRoles(CInt(Constants.SpecialRoles.AreaAdministrator).ToString, True) Then
                        Return True
                    End If

                    If IsInRoles(CInt(Constants.SpecialRoles.ContentAdministrator).ToString, True) Then
                        Return True
                    End If

                    'Validaciones sobre Admin
                    If CacheManagement.GetFromCache("ISSITEADM_" & System.Web.HttpContext.Current.User.Identity.Name) Is Nothing Then
                        ' Both outcomes are cached under the user name, so the admin menu is read
                        ' once per name while the entry lasts. Later changes to its Readers are
                        ' not seen until the entry leaves the cache. An empty Readers value counts
                        ' as a match in IsInRoles.
                        Dim configMenuItem = Menu.Management.MenuConfig.GetInfobyAlias("admin")
                        If IsInRoles(configMenuItem.Readers, True) Then
                            CacheManagement.SaveToCache("ISSITEADM_" & System.Web.HttpContext.Current.User.Identity.Name, True)
                        Else
                            CacheManagement.SaveToCache("ISSITEADM_" & System.Web.HttpContext.Current.User.Identity.Name, False)
                        End If
                    End If

                    ' If the entry is already gone, CBool(Nothing) gives False.
                    Return CBool(CacheManagement.GetFromCache("ISSITEADM_" & System.Web.HttpContext.Current.User.Identity.Name))
                Catch ex As Exception
                    Events.Raise(EventTypes.ErrorEvent, "PortalCore.Security.HasAdminAccess", ex.ToString, EventCodes.PortalCore_FileAccess_CheckFailed, ex)
                    Return False
                End Try
            End Get
        End Property

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Redirige a la página de acceso denegado si el usuario no tiene acceso al elemento de administración
        ''' </summary>
        ''' <param name="ItemPath"></param>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Public Shared Sub CheckAdminItemAccess(ItemPath As String)

            'Obtener el path del menú de administración
            Dim admMenuPath As String = DrataVia.Library.Settings.GetSetting(Of String)("WFFramework.AdmMenuPath", String.Empty)
            ' When an admin menu path is configured, item paths not already under it are rooted
            ' there, as Configuration2.AjustaMenuAdm roots the stored menu URLs. With an empty
            ' setting, ItemPath is used as given. Example: "/admin/" joined with "/pages/edit"
            ' gives "/admin//pages/edit", and the slash at the join is dropped: "/admin/pages/edit".
            ' The folder segment is compared whole, so "/administration.aspx" is rooted too.
            ' ItemPath must not be Nothing while the setting is set, or StartsWith throws, and
            ' nothing here catches it.
            If Not String.IsNullOrWhiteSpace(admMenuPath) AndAlso
               Not ItemPath.StartsWith(admMenuPath.TrimEnd("/"c) & "/") Then
                ItemPath = admMenuPath & ItemPath
                If admMenuPath.EndsWith("/") AndAlso ItemPath.Length > admMenuPath.Length AndAlso ItemPath(admMenuPath.Length) = "/"c Then ItemPath = ItemPath.Remove(admMenuPath.Length - 1, 1)
            End If

            If Not HasAdminItemAccess(ItemPath) Then
                ' Response.Redirect with one argument ends the response, so the caller's code
                ' after a denied check does not run.
                System.Web.HttpContext.Current.Response.Redirect(Management.Settings.AppSettings.Paths.Root & "AccessDenied.htm")
            End If

        End Sub

        ''' <summary>
        ''' Returns True when any "admin" menu item listed for ItemPath has the user among its
        ''' readers. No matching items gives False. Errors are logged and deny.
        ''' </summary>
        Public Shared ReadOnly Property HasAdminItemAccess(ItemPath As String) As Boolean
            Get
                Try
                    For Each func In DrataVia.Menu.Management.MenuItem.List("admin", ItemPath)
                        If IsInRoles(func.Readers, True) Then
                            Return True
                        End If
                    Next
                    Return False

                Catch ex As Exception
                    Events.Raise(EventTypes.ErrorEvent, "PortalCore.Security.HasAdminAccess", ex.ToString, EventCodes.PortalCore_FileAccess_CheckFailed, ex)
                    Return False
                End Try
            End Get
        End Property

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Valida si se es administrador de área
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Public Shared ReadOnly Property IsAreaAdministrator() As Boolean
            Get
                ' True when the user is in the admin role of at least one area. The result is
                ' cached per user name, not per area, so changes to area admins count only after
                ' the entry leaves the cache.
                Try
                    If CacheManagement.GetFromCache("ISAREAADM_" & System.Web.HttpContext.Current.User.Identity.Name) Is Nothing Then
                        Dim Areas As ArrayList = Management.Area.List(Nothing, Nothing, 0)
                        ' False is stored before the scan, so a failure partway through leaves a
                        ' cached False and later calls skip the scan.
                        CacheManagement.SaveToCache("ISAREAADM_" & System.Web.HttpContext.Current.User.Identity.Name, False)
                        ' The Int16 counter limits the scan: more than 32,767 areas overflow the
                        ' loop limit, and the catch returns False.
                        For j As Int16 = 0 To (Areas.Count - 1)
                            ' DiscardSpecial True stops IsInRoles from checking special roles,
                            ' which would call back into this property. ByPassSuperUser False lets
                            ' a superuser count as an area administrator as soon as one area
                            ' exists.
                            If Security.User.IsInRoles(CType(Areas.Item(j), ValueObjects.Area).AdminId.ToString, False, True) Then
                                CacheManagement.SaveToCache("ISAREAADM_" & System.Web.HttpContext.Current.User.Identity.Name, True)
                                Exit For
                            End If
                        Next
                    End If

                    Return CBool(CacheManagement.GetFromCache("ISAREAADM_" & System.Web.HttpContext.Current.User.Identity.Name))

                Catch ex As Exception
                    Events.Raise(EventTypes.ErrorEvent, "PortalCore.Security.IsAreaAdministrator", ex.ToString, EventCodes.PortalCore_FileAccess_CheckFailed, ex)
                    Return False
                End Try
            End Get
        End Property

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Valida si el usuario actual es administrador de algún subportal
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Public Shared ReadOnly Property IsSubPortalAdministrator() As Boolean
            Get
                ' This follows the same pattern as IsAreaAdministrator, applied to the
                ' sub-portals, under its own per-name cache key.
                Try
                    If CacheManagement.GetFromCache("ISSPADM_" & System.Web.HttpContext.Current.User.Identity.Name) Is Nothing Then
                        Dim Portals As ArrayList = Management.Portal.List(Nothing, Nothing)
                        ' False goes in first, so a failure partway through leaves a cached False.
                        CacheManagement.SaveToCache("ISSPADM_" & System.Web.HttpContext.Current.User.Identity.Name, False)
                        For j As Int16 = 0 To (Portals.Count - 1)
                            ' DiscardSpecial True avoids calling back here from IsInRoles. A
                            ' superuser passes on the first portal.
                            If Security.User.IsInRoles(CType(Portals.Item(j), DrataVia.ValdaRex.ValueObjects.Portal).AdminId.ToString, False, True) Then
                                CacheManagement.SaveToCache("ISSPADM_" & System.Web.HttpContext.Current.User.Identity.Name, True)
                                Exit For
                            End If
                        Next
                    End If

                    Return CBool(CacheManagement.GetFromCache("ISSPADM_" & System.Web.HttpContext.Current.User.Identity.Name))

                Catch ex As Exception
                    Events.Raise(EventTypes.ErrorEvent, "PortalCore.Security.IsAreaAdministrator", ex.ToString, EventCodes.PortalCore_FileAccess_CheckFailed, ex)
                    Return False
                End Try
            End Get
        End Property

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Retorna true si el usuario tiene permisos de edición sobre el bloque de contenido
        ''' </summary>
        ''' <remarks>
        ''' Se da prioridad a la definición de editores a nivel de bloque
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Public Shared ReadOnly Property IsContentEditor(ByVal ContentId As Integer) As Boolean
            Get
                ' A non-empty editor list on the content block decides on its own. Only an empty
                ' or Nothing list falls back to the editors of the block's page. Nothing is cached
                ' here, and any exception ends in False.
                Try
                    Dim objContent As ContentConfig = Management.Content.Config.GetInfo(ContentId)
                    If Not (objContent.Editors Is Nothing OrElse objContent.Editors = "") Then
                        Return IsInRoles(objContent.Editors, True)
                    Else
                        Dim objPage = Management.PortalPage.GetInfo(objContent.ContentInfo.PageId)
                        Return IsInRoles(objPage.Editors, True)
                    End If
                Catch ex As Exception
                    Events.Raise(EventTypes.ErrorEvent, "PortalCore.Security.IsContentEditor", ex.ToString, EventCodes.PortalCore_FileAccess_CheckFailed, ex)
                    Return False
                End Try
            End Get
        End Property

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Retorna si el usuario actual es editor de la página actual
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Public Shared ReadOnly Property IsPageEditor() As Boolean
            Get
                ' Without a current user or a current page the answer is False and nothing is
                ' cached.
                Try
                    If Management.Settings.CurrentUser Is Nothing Then
                        Return False
                    ElseIf Management.Settings.Request.CurrentPage Is Nothing Then
                        Return False
                    Else
                        ' The key joins the user name and the page id, giving each user one entry
                        ' per page.
                        Dim strKey As String = "ISPAGEEDITOR_" & System.Web.HttpContext.Current.User.Identity.Name & "_" & Management.Settings.Request.CurrentPage.Id
                        If CacheManagement.GetFromCache(strKey) Is Nothing Then
                            'Validamos si el usuario es editor de la página actual
                            Dim IsEditor As Boolean = False
                            If IsInRoles(Management.Settings.Request.CurrentPage.Editors, True) Then
                                IsEditor = True
                            Else
                                'Validamos si el usuario es editor de alguno de los contenidos en la página actual
                                Dim contnets As List(Of ContentConfig) = Management.Content.Config.List(Management.Settings.Request.CurrentPage.Id, "")
                                ' Blocks with an empty editor list are skipped, because IsInRoles
                                ' treats an empty list as a match and would make every user an
                                ' editor of any page holding such a block. The Int16 counter
                                ' limits this loop to 32,767 blocks.
                                For j As Int16 = 0 To (contnets.Count - 1)
                                    If contnets.Item(j).Editors <> "" Then
                                        If IsInRoles(contnets.Item(j).Editors, True) Then
                                            IsEditor = True
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
                            CacheManagement.SaveToCache(strKey, IsEditor)
                            Return IsEditor
                        End If
                        Return CBool(CacheManagement.GetFromCache(strKey))
                    End If
                Catch ex As Exception
                    Events.Raise(EventTypes.ErrorEvent, "PortalCore.Security.IsPageEditor", ex.ToString, EventCodes.PortalCore_FileAccess_CheckFailed, ex)
                    Return False
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Retorna si el usuario actual es editor de la página actual
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        Public Shared ReadOnly Property IsPagePublisher() As Boolean
            Get
                ' Only the page's own editors count here. There is no content-block fallback and
                ' no cache.
                Try
                    If Management.Settings.CurrentUser Is Nothing Then
                        Return False
                    ElseIf Management.Settings.Request.CurrentPage Is Nothing Then
                        Return False
                    Else
                        ' When the user is not an editor, the getter falls off the end and returns
                        ' the Boolean default, False.
                        If IsInRoles(Management.Settings.Request.CurrentPage.Editors, True) Then
                            Return True
                        End If
                    End If
                Catch ex As Exception
                    Events.Raise(EventTypes.ErrorEvent, "PortalCore.Security.IsPagePublisher", ex.ToString, EventCodes.PortalCore_FileAccess_CheckFailed, ex)
                    Return False
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Retorna si el usuario actual es lector de la página actual
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        Public Shared ReadOnly Property IsPageReader() As Boolean
            Get
                ' Without a current page there is nothing to restrict, so access is granted.
                Try
                    If Management.Settings.Request.CurrentPage Is Nothing Then
                        Return True
                    End If

                    Dim strkey As String = Nothing

                    If Not System.Web.HttpContext.Current.User Is Nothing Then
                        If Not String.IsNullOrEmpty(System.Web.HttpContext.Current.User.Identity.Name) Then
                            ' Only named users get a cache key. Anonymous requests are evaluated
                            ' every time and never cached.
                            strkey = "ISPAGEREADER_" & System.Web.HttpContext.Current.User.Identity.Name & "_" & Management.Settings.Request.CurrentPage.Id
                            If Not CacheManagement.GetFromCache(strkey) Is Nothing Then
                                ' A cached answer is returned before the membership checks below,
                                ' so a later lockout or unapproval counts only after the entry
                                ' leaves the cache.
                                Return CBool(CacheManagement.GetFromCache(strkey))
                            End If
                        End If
                    End If

                    Dim IsReader As Boolean = False
                    Dim IsDefaultReader As Boolean = False

                    'Validamos si el usuario es editor de la página actual
                    If IsPageEditor Then
                        IsReader = True
                    End If

                    'Verificamos la precedencia entre el usuario logueado anónimo, autenticado o inexistente 
                    If Not System.Web.HttpContext.Current.User Is Nothing Then
                        ' A user with an empty name is treated as a default reader and denied.
                        If System.Web.HttpContext.Current.User.Identity.Name Is Nothing OrElse System.Web.HttpContext.Current.User.Identity.Name = "" Then
                            IsReader = False
                            IsDefaultReader = True
                        Else
                            Dim strUser As MembershipUser = System.Web.Security.Membership.GetUser(System.Web.HttpContext.Current.User.Identity.Name)
                            ' A missing, locked-out or unapproved account is denied like an
                            ' anonymous visitor, and the reader lists are not consulted.
                            If strUser Is Nothing OrElse strUser.UserName Is Nothing OrElse strUser.UserName = "" OrElse strUser.IsLockedOut OrElse Not strUser.IsApproved Then
                                IsReader = False
                                IsDefaultReader = True

                                If strUser IsNot Nothing AndAlso Not strUser.IsApproved Then
                                    ' SignOut removes the forms ticket, so an unapproved user is
                                    ' also unauthenticated on later requests. A locked-out user
                                    ' stays signed in.
                                    FormsAuthentication.SignOut()
                                End If
                            End If
                        End If
                    End If

                    'Validamos si el usuario es lector de la página actual
                    If Not IsDefaultReader AndAlso Not IsReader Then
                        ' Reader lists are inherited downward. The page list wins if not blank,
                        ' otherwise the area list, otherwise the portal list, and all three blank
                        ' means open to everyone. No level may hold Nothing, since Trim on Nothing
                        ' throws and the catch returns False.
                        If Management.Settings.Request.CurrentPage.Readers.Trim = "" Then
                            If Management.Settings.Request.CurrentPage.Area.Readers.Trim = "" Then
                                If Management.Settings.Request.CurrentPage.Area.Portal.Readers.Trim = "" Then
                                    IsReader = True
                                Else
                                    IsReader = IsInRoles(Management.Settings.Request.CurrentPage.Area.Portal.Readers, True)
                                End If
                            Else
                                IsReader = IsInRoles(Management.Settings.Request.CurrentPage.Area.Readers, True)
                            End If
                        Else
                            IsReader = IsInRoles(Management.Settings.Request.CurrentPage.Readers, True)
                        End If
                    End If

                    ' Exceptions skip this line, so failures are never cached.
                    If Not String.IsNullOrEmpty(strkey) Then CacheManagement.SaveToCache(strkey, IsReader)
                    Return IsReader

                Catch ex As Exception
                    Events.Raise(EventTypes.ErrorEvent, "PortalCore.Security.IsPageReader", ex.ToString, EventCodes.PortalCore_FileAccess_CheckFailed, ex)

                    Return False
                End Try
            End Get
        End Property

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Permite determinar si el usuario se encuentra incluido en alguno de los
        ''' roles indicados
        ''' </summary>
        ''' <param name="Roles">Lista de Roles separados por punto y coma</param>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Public Shared ReadOnly Property IsInRoles(ByVal Roles As String, Optional ByVal ByPassSuperUser As Boolean = True, Optional ByVal DiscardSpecial As Boolean = False) As Boolean
            Get
                ' Roles is a semicolon-separated list of role ids. An empty or Nothing list
                ' returns True before any identity or license check. A Nothing HttpContext user
                ' throws at the authentication check below, which the catch turns into False.
                Try
                    'Si el rol es vacio retorna True
                    If Roles = Nothing OrElse Roles = "" Then Return True

                    ' The Anonymous role admits callers with no user or no authentication. During
                    ' login, logout, password, verification and registration requests it admits
                    ' everyone. DiscardSpecial True skips this.
                    If (Not DiscardSpecial And CheckSpecialRoles(Roles, Constants.SpecialRoles.Anonymous)) Then

                        If (HttpContext.Current.User Is Nothing) Then
                            Return True
                        End If
                        If HttpContext.Current.User IsNot Nothing AndAlso HttpContext.Current.User.Identity.IsAuthenticated = False Then
                            Return True
                        End If

                        ' Security by Pass
                        Select Case Management.Settings.Request.Action
                            Case RequestSettings.RequestAction.Login, RequestSettings.RequestAction.Logout, RequestSettings.RequestAction.LoginSSL, RequestSettings.RequestAction.ForgotPassword, RequestSettings.RequestAction.ChangePassword, RequestSettings.RequestAction.VerificationCode, RequestSettings.RequestAction.Register
                                Return True
                        End Select
                    End If

                    ' Debe estar seteado el usuario actual
                    If (Management.Settings.CurrentUser Is Nothing) Then
                        Return False
                    End If

                    ' Debe estar Identificado el cliente
                    If HttpContext.Current.User.Identity.IsAuthenticated = False Then
                        Return False
                    End If

                    ' Debe Tener Licencia
                    If Manager.GetLicenseInfo().Status <> Constantes.LicenseStatusValues.Valid Then
                        Return False
                    End If

                    ' El usuario es superusuario
                    If Not ByPassSuperUser And (AccessManagement.Security.IsInRoles(CInt(Constants.SpecialRoles.SuperUser).ToString)) Then
                        ' Superusers are let through only when ByPassSuperUser is False. Under the
                        ' default True they must match the list like anyone else.
                        Return True
                    End If


                    If AccessManagement.Security.IsInRoles(Roles) Then
                        Return True
                    End If

                    ' DiscardSpecial True skips these checks. IsAreaAdministrator and
                    ' IsSubPortalAdministrator pass it so they are not called back from here.
                    If Not DiscardSpecial Then
                        ' Authentication was already required above, so a list naming the
                        ' Authenticated role admits every signed-in, licensed user.
                        If CheckSpecialRoles(Roles, Constants.SpecialRoles.Authenticated) AndAlso Not HttpContext.Current.User Is Nothing AndAlso HttpContext.Current.User.Identity.IsAuthenticated Then
                            Return True
                        End If

                        ' And does not short-circuit, so IsAreaAdministrator runs, and may scan
                        ' every area, even when the list lacks the AreaAdministrator role. The
                        ' same holds for the sub-portal check below.
                        If CheckSpecialRoles(Roles, Constants.SpecialRoles.AreaAdministrator) = True And IsAreaAdministrator() = True Then
                            Return True
                        End If

                        If CheckSpecialRoles(Roles, Constants.SpecialRoles.SubPortalAdministrator) = True And IsSubPortalAdministrator() = True Then
                            Return True
                        End If
                    End If

                    Return False

                Catch ex As Exception
                    Events.Raise(EventTypes.ErrorEvent, "PortalCore.Security.User.IsInRoles", ex.ToString, EventCodes.PortalCore_FileAccess_CheckFailed, ex)
                    Return False
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Brings the stored Authenticated, AreaAdministrator and SubPortalAdministrator roles in
        ''' line with the computed state. The WFUserOK cookie holds a protected ticket for the user name, so this runs once
        ''' per browser session per user, and again when a different user signs in.
        ''' </summary>
        Public Shared Sub CreateUserSpecialRoles()
            If Not System.Web.HttpContext.Current.User Is Nothing Then

                If Not System.Web.HttpContext.Current.User.Identity.IsAuthenticated Then
                    Return
                End If

                'Algun administrador cookie -------------------------------------
                If Not HasUserSyncCookie() Then

                    ' The role names passed to Roles are the special role ids as text.
                    Dim AddRoles As String() = Nothing
                    Dim DelRoles As String() = Nothing

                    'Validamos si el usuario es autenticado ----------------------------------
                    If Not AccessManagement.Security.IsInRoles(CInt(Constants.SpecialRoles.Authenticated).ToString) Then
                        AddItem(CInt(Constants.SpecialRoles.Authenticated).ToString, AddRoles)
                    End If

                    'Validamos si el usuario es area admin -----------------------------------
                    If IsAreaAdministrator() Then
                        If Not AccessManagement.Security.IsInRoles(CInt(Constants.SpecialRoles.AreaAdministrator).ToString) Then
                            AddItem(CInt(Constants.SpecialRoles.AreaAdministrator).ToString, AddRoles)
                        End If
                    Else
                        'El usuario no esta agregado a la lista, pero aun conserva el rol en la BD
                        'Por tanto se debe proceder a eliminarlo de la BD -----------------------
                        If AccessManagement.Security.IsInRoles(CInt(Constants.SpecialRoles.AreaAdministrator).ToString) Then
                            AddItem(CInt(Constants.SpecialRoles.AreaAdministrator).ToString, DelRoles)
                        End If
                    End If

                    'Validamos si el usuario es administrador de subportal -------------------
                    If IsSubPortalAdministrator() Then
                        If Not AccessManagement.Security.IsInRoles(CInt(Constants.SpecialRoles.SubPortalAdministrator).ToString) Then
                            AddItem(CInt(Constants.SpecialRoles.SubPortalAdministrator).ToString, AddRoles)
                        End If
                    Else
                        'El usuario no esta agregado a la lista, pero aun conserva el rol en la BD
                        'Por tanto se debe proceder a eliminarlo de la BD -----------------------
                        If AccessManagement.Security.IsInRoles(CInt(Constants.SpecialRoles.SubPortalAdministrator).ToString) Then
                            AddItem(CInt(Constants.SpecialRoles.SubPortalAdministrator).ToString, DelRoles)
                        End If
                    End If

                    ' Each role is added only when missing and removed only when held. If either
                    ' call throws, the cookie below is not written and the sync runs again on the
                    ' next request.
                    If Not AddRoles Is Nothing Then Roles.AddUserToRoles(System.Web.HttpContext.Current.User.Identity.Name, AddRoles)
                    If Not DelRoles Is Nothing Then Roles.RemoveUserFromRoles(System.Web.HttpContext.Current.User.Identity.Name, DelRoles)

                    ' Se agrega la cookie de validacion
                    System.Web.HttpContext.Current.Response.Cookies.Add(New System.Web.HttpCookie("WFUserOK", FormsAuthentication.Encrypt(New FormsAuthenticationTicket(1, System.Web.HttpContext.Current.User.Identity.Name, Date.Now, Date.Now.Add(FormsAuthentication.Timeout), False, "WFUserOK"))) With {.HttpOnly = True, .Secure = System.Web.HttpContext.Current.Request.IsSecureConnection})
                    '-----------------------------------------------------------------------

                End If

            End If
        End Sub

        ''' <summary>
        ''' Appends Value, growing the array by one. Nothing becomes a one-element array, and two
        ''' calls give {first, second}. ByRef is required because ReDim replaces the array, and the
        ''' caller must see the new one.
        ''' </summary>
        Private Shared Sub AddItem(ByVal Value As String, Optional ByRef MyArray As String() = Nothing)

            If MyArray Is Nothing Then
                ReDim MyArray(0)
            Else
                'Se asigna el rubro elegido al final del arreglo.
                'Tiene un rubro mas de lo que el array tiene guardado
                ReDim Preserve MyArray((UBound(MyArray) + 1))
            End If

            MyArray(UBound(MyArray)) = Value

        End Sub

        ''' <summary>
        ''' Returns True when the WFUserOK cookie holds a valid protected ticket for the current user.
        ''' </summary>
        Private Shared Function HasUserSyncCookie() As Boolean
            Dim cookie As HttpCookie = System.Web.HttpContext.Current.Request.Cookies("WFUserOK")
            If cookie Is Nothing OrElse String.IsNullOrEmpty(cookie.Value) Then Return False
            Try
                Dim ticket As FormsAuthenticationTicket = FormsAuthentication.Decrypt(cookie.Value)
                Return ticket IsNot Nothing AndAlso ticket.UserData = "WFUserOK" AndAlso ticket.Name = System.Web.HttpContext.Current.User.Identity.Name
            Catch ex As Exception
                Return False
            End Try
        End Function

#End Region

#Region "Métodos internos"
        ''' <summary>
        ''' Roles must not be Nothing, because the IndexOf calls throw on it. Callers rule out empty
        ''' lists first. The role id is compared as its integer value in decimal text. Or evaluates
        ''' all four tests.
        ''' </summary>
        Friend Shared Function CheckSpecialRoles(ByVal Roles As String, ByVal RoleId As DrataVia.ValdaRex.ValueObjects.Constants.SpecialRoles) As Boolean
            Dim SpecialRole As String = CStr(Int32.Parse(CStr(CInt(RoleId))))
            If Roles = SpecialRole Or Roles.StartsWith(SpecialRole & ";") Or Roles.IndexOf(";" & SpecialRole & ";") > -1 Or Right(Roles, SpecialRole.Length + 1) = ";" & SpecialRole Then
                Return True
            Else
                Return False
            End If

        End Function
#End Region

    End Class

End Namespace
