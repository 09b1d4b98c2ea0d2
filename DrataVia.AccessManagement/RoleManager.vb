Imports DrataVia.Objects.Interfaces
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.Providers


''' <summary>
''' RoleManager module - Provides access to the configured  Role Management Provider
''' </summary>
Public Module RoleManager
    ''' <summary>
    ''' Guards only the first creation of the provider; reads after that do not take the lock.
    ''' </summary>
    Private _lock As New Object
    Private _provider As RoleManagerProvider = Nothing

    Private ReadOnly Property Provider() As RoleManagerProvider
        Get
            ' Fast path without locking once the provider exists. The field is never reset
            ' here, so the provider type is read from configuration only once per application
            ' domain.
            If _provider IsNot Nothing Then
                Return _provider
            End If

            ' The field is tested again inside the lock because another thread may have
            ' created the provider between the unlocked check and taking the lock. Without the
            ' second test two instances could be created and one would replace the other.
            SyncLock _lock
                If _provider Is Nothing Then
                    ' When the configuration section is absent, settings is Nothing and the
                    ' built-in default type string below is used.
                    Dim settings As RoleManagerProviderSection = DirectCast(System.Web.Configuration.WebConfigurationManager.GetWebApplicationSection("DrataVia/RoleManagerProvider"), RoleManagerProviderSection)
                    Dim providerType = "DrataVia.BaseProviders.WFRoleManagerProvider,DrataVia.BaseProviders"
                    If settings IsNot Nothing Then
                        providerType = settings.Provider
                    End If
                    Dim providerName = providerType
                    ' The provider name is the type name without its assembly part:
                    ' "A.B.Provider,A.B" gives "A.B.Provider". A value with no comma, or one
                    ' starting with a comma, is used whole as the name.
                    If providerName.IndexOf(",") > 0 Then
                        providerName = providerName.Substring(0, providerName.IndexOf(","))
                    End If
                    ' The field is assigned before the check below. If instantiation yields
                    ' Nothing the field stays Nothing, so the next access tries to load the
                    ' provider again.
                    _provider = DirectCast(System.Web.Configuration.ProvidersHelper.InstantiateProvider(New System.Configuration.ProviderSettings(providerName, providerType), GetType(RoleManagerProvider)), RoleManagerProvider)
                    ' Throwing inside SyncLock releases the lock, so waiting threads go on and
                    ' retry the load themselves.
                    If _provider Is Nothing Then
                        Throw New Exception(String.Format("Failed to load RoleManager provider [{0}]", providerType))
                    End If
                End If
            End SyncLock
            Return _provider
        End Get
    End Property


    ''' <summary>
    ''' Management of access control within Obnobex is accomplished at the level of Role and RoleGroup. RoleGroups, which are optional, consist of one or more Roles. Users are
    ''' assigned to one or more Roles, or RoleGroups, which contain one or more Roles. Access is granted to pages within Obnobex by configuring a page's access control list
    ''' to incorporate one or more entries; each entry being the name of a Role or a RoleGroup.
    ''' </summary>
    <CLSCompliant(True)>
    Public Class RoleManagement


        ''' <summary>
        ''' Returns a new empty Role Object
        ''' </summary>
        Public Shared Function GetObject() As IRole
            Return Provider.GetRoleObject()
        End Function

        ''' <summary>
        ''' Adds a new role
        ''' </summary>
        ''' <param name="RoleInfo">Role to add</param>
        ''' <returns>The Role Id of the role created, or Zero on Failure</returns>
        Public Shared Function AddRole(RoleInfo As IRole) As Integer
            ' Raised before the provider stores the role, so the Id logged is whatever the
            ' object carries before the add, not the Id returned. A Nothing RoleInfo fails
            ' here before the provider is reached.
            RaiseSecurityEvent("RoleManagement.AddRole", String.Format("{0}-{1}", RoleInfo.Id, RoleInfo.Name))
            Return Provider.AddRole(RoleInfo)
        End Function

        ''' <summary>
        ''' Appends one or more Roles to a User
        ''' </summary>
        ''' <param name="UserId">Id value of the user to which the role will be added</param>
        ''' <param name="RoleIds">A list of one or more Role Ids to add to the user</param>
        ''' <returns>True on Success, False on Failure</returns>
        Public Shared Function AppendRolestoUser(UserId As Integer, RoleIds As List(Of Integer)) As Boolean
            ' The Try covers only the security events. Any exception while looking up the user
            ' or roles, or while raising events, is discarded and the provider call below
            ' still runs. The only early exit is a non-empty list with an unknown user, which
            ' returns False without changing anything.
            Try
                If RoleIds IsNot Nothing AndAlso RoleIds.Any = True Then
                    Dim u = AdvancedManagement.UserInfoManager.GetUser(UserId)
                    If u Is Nothing Then
                        Return False
                    Else
                        ' One event per role that resolves. Role ids that do not resolve are
                        ' not logged but are still passed to the provider, and a repeated id
                        ' produces a repeated event.
                        For Each id As Integer In RoleIds
                            Dim role = GetRole(id)
                            If role IsNot Nothing Then
                                RaiseSecurityEvent("RoleManagement.AppendRolestoUser", String.Format("USER:{0}-{1} ADDED TO: {2}-{3}", u.Id, u.FullName, role.Id, role.Name))
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
            End Try
            ' Also reached with a Nothing or empty list. No events are raised for those, and
            ' the provider alone decides the result.
            Return Provider.AppendRolestoUser(UserId, RoleIds)
        End Function

        ''' <summary>
        ''' Appends one or more Users to a Role
        ''' </summary>
        ''' <param name="RoleId">Id value of the Role to which Users will be added</param>
        ''' <param name="UserIds">A list of user Id values that will be added to the Role</param>
        ''' <returns>True on Success, False on Failure</returns>
        Public Shared Function AppendUsersToRole(RoleId As Integer, UserIds As List(Of Integer)) As Boolean
            ' Same rules as AppendRolestoUser with the lookups swapped: an unknown role with a
            ' non-empty list returns False. Unknown users are left out of the log but still
            ' passed on, and errors while logging are discarded.
            Try
                If UserIds IsNot Nothing AndAlso UserIds.Any = True Then
                    Dim role = GetRole(RoleId)
                    If role Is Nothing Then
                        Return False
                    Else
                        For Each id As Integer In UserIds
                            Dim u = AdvancedManagement.UserInfoManager.GetUser(id)
                            If u IsNot Nothing Then
                                RaiseSecurityEvent("RoleManagement.AppendUsersToRole", String.Format("USER:{0}-{1} ADDED TO: {2}-{3}", u.Id, u.FullName, role.Id, role.Name))
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
            End Try
            Return Provider.AppendUsersToRole(RoleId, UserIds)
        End Function

        ''' <summary>
        ''' Delete a Role
        ''' </summary>
        ''' <param name="RoleId">The Role Id value of the Role to delete</param>
        ''' <returns>True on Success, False on Failure</returns>
        Public Shared Function DeleteRole(RoleId As Integer) As Boolean
            ' The role is looked up first so its name can go into the event. An unknown id
            ' returns False and the provider delete is never called.
            Dim role = GetRole(RoleId)
            If role Is Nothing Then Return False
            ' Raised before the delete, so the event is recorded even when the provider then
            ' fails.
            RaiseSecurityEvent("RoleManagement.DeleteRole", String.Format("{0}-{1}", role.Id, role.Name))
            Return Provider.DeleteRole(RoleId)
        End Function

        ''' <summary>
        ''' Retrieve a role based on its Id value
        ''' </summary>
        ''' <param name="Id">The Role Id value of the role</param>
        ''' <returns>IRole to reflect the requested Role, or Nothing on Error or role not found.</returns>
        Public Shared Function GetRole(Id As Integer) As IRole
            Return Provider.GetRole(Id, Nothing)
        End Function


        ''' <summary>
        ''' Retrieve a role based on its Id value
        ''' </summary>
        ''' <param name="Id">The Role Id value of the role</param>
        ''' <param name="PreloadProperties">A list of property names to pre-load on the returned object. Pre-loading may be used to optimize performance</param>
        ''' <returns>IRole to reflect the requested Role, or Nothing on Error or role not found.</returns>
        Public Shared Function GetRole(Id As Integer, PreloadProperties As List(Of String)) As IRole
            Return Provider.GetRole(Id, PreloadProperties)
        End Function

        ''' <summary>
        ''' Retrieve a role based on its Guid string value
        ''' </summary>
        ''' <param name="Guid">The Guid value of the Role</param>
        ''' <returns>IRole to reflect the requested Role, or Nothing on Error or role not found.</returns>
        Public Shared Function GetRolebyGuid(Guid As String) As IRole
            ' Goes through the same lookup by property name as FindRole, with the name "Guid".
            Return Provider.FindRole("Guid", Guid, Nothing)
        End Function

        ''' <summary>
        ''' Retrieve a role based on its Guid string value
        ''' </summary>
        ''' <param name="Guid">The Guid value of the Role</param>
        ''' <param name="PreloadProperties">A list of property names to pre-load on the returned object. Pre-loading may be used to optimize performance</param>
        ''' <returns>IRole to reflect the requested Role, or Nothing on Error or role not found.</returns>
        Public Shared Function GetRolebyGuid(Guid As String, PreloadProperties As List(Of String)) As IRole
            Return Provider.FindRole("Guid", Guid, PreloadProperties)
        End Function

        ''' <summary>
        ''' Retrieve a role based on its Name
        ''' </summary>
        ''' <param name="Name">The Name of the Role</param>
        ''' <returns>IRole to reflect the requested Role, or Nothing on Error or role not found.</returns>
        Public Shared Function GetRolebyName(Name As String) As IRole
            ' Goes through the same lookup by property name as FindRole, with the name "Name".
            Return Provider.FindRole("Name", Name, Nothing)
        End Function

        ''' <summary>
        ''' Retrieve a role based on its Name
        ''' </summary>
        ''' <param name="Name">The Name of the Role</param>
        ''' <param name="PreloadProperties">A list of property names to pre-load on the returned object. Pre-loading may be used to optimize performance</param>
        ''' <returns>IRole to reflect the requested Role, or Nothing on Error or role not found.</returns>
        Public Shared Function GetRolebyName(Name As String, PreloadProperties As List(Of String)) As IRole
            Return Provider.FindRole("Name", Name, PreloadProperties)
        End Function

        ''' <summary>
        ''' Retrieve a role based on a lookup of a spectific Property Name. This method allows lookup of custom property names
        ''' </summary>
        ''' <returns>IRole to reflect the requested Role, or Nothing on Error or role not found.</returns>
        Public Shared Function FindRole(PropertyName As String, PropertyValue As Object) As IRole
            Return Provider.FindRole(PropertyName, PropertyValue, Nothing)
        End Function


        ''' <summary>
        ''' Retrieve a role based on a lookup of a spectific Property Name. This method allows lookup of custom property names
        ''' </summary>
        ''' <param name="PreloadProperties">A list of property names to pre-load on the returned object. Pre-loading may be used to optimize performance</param>
        ''' <returns>IRole to reflect the requested Role, or Nothing on Error or role not found.</returns>
        Public Shared Function FindRole(PropertyName As String, PropertyValue As Object, PreloadProperties As List(Of String)) As IRole
            Return Provider.FindRole(PropertyName, PropertyValue, PreloadProperties)
        End Function

        ''' <summary>
        ''' Returns a list of roles to which the named user belongs.
        ''' </summary>
        ''' <param name="UserName">The UserName for the list of roles is to be retrieved</param>
        ''' <returns>A list of Role objects representing roles to which the named user belongs</returns>
        Public Shared Function ListUserRoles(UserName As String, Optional ByVal IncludeRoleGroupMembers As Boolean = False) As IEnumerable(Of IRole)
            Return Provider.ListUserRoles(UserName, IncludeRoleGroupMembers)
        End Function

        ''' <summary>
        ''' Remove one or more Roles from a User
        ''' </summary>
        ''' <param name="UserId">Id valiue of the user from which the specified roles will be removed</param>
        ''' <param name="RoleIds">A list of one or more Role Ids to be removed from the user</param>
        ''' <returns>True on Success, False on Failure</returns>
        Public Shared Function RemoveRolesFromUser(UserId As Integer, RoleIds As List(Of Integer)) As Boolean
            ' Same rules as AppendRolestoUser: an unknown user with a non-empty list returns
            ' False. Errors while logging are discarded and the removal still runs.
            Try
                If RoleIds IsNot Nothing AndAlso RoleIds.Any = True Then
                    Dim u = AdvancedManagement.UserInfoManager.GetUser(UserId)
                    If u Is Nothing Then
                        Return False
                    Else
                        For Each id As Integer In RoleIds
                            Dim role = GetRole(id)
                            If role IsNot Nothing Then
                                RaiseSecurityEvent("RoleManagement.RemoveRolesFromUser", String.Format("USER:{0}-{1} REMOVED FROM: {2}-{3}", u.Id, u.FullName, role.Id, role.Name))
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
            End Try
            Return Provider.RemoveRolesFromUser(UserId, RoleIds)
        End Function

        ''' <summary>
        ''' Remove one or more named Users from the named Role
        ''' </summary>
        ''' <param name="RoleId">The Id valiue of the Role from which one or more Users are to be removed</param>
        ''' <param name="UserIds">A list of one or more User Id values to be removed from the named Role</param>
        ''' <returns>True on Success, False on Failure</returns>
        Public Shared Function RemoveUsersFromRole(RoleId As Integer, UserIds As List(Of Integer)) As Boolean
            ' An unknown role with a non-empty list returns False. User ids that do not
            ' resolve are not logged but are still passed to the provider.
            Try
                If UserIds IsNot Nothing AndAlso UserIds.Any = True Then
                    Dim role = GetRole(RoleId)
                    If role Is Nothing Then
                        Return False
                    Else
                        For Each id As Integer In UserIds
                            Dim u = AdvancedManagement.UserInfoManager.GetUser(id)
                            If u IsNot Nothing Then
                                RaiseSecurityEvent("RoleManagement.RemoveUsersFromRole", String.Format("USER:{0}-{1} REMOVED FROM: {2}-{3}", u.Id, u.FullName, role.Id, role.Name))
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
            End Try
            Return Provider.RemoveUsersFromRole(RoleId, UserIds)
        End Function

        ''' <summary>
        ''' Update Role properties
        ''' </summary>
        ''' <param name="RoleInfo">A Role object containing the updated properties</param>
        ''' <returns>True on Success, False on Failure</returns>
        Public Shared Function UpdateRole(RoleInfo As IRole) As Boolean
            ' Logs the Id and Name from the supplied object, so a rename shows the new name.
            ' The event is recorded whether or not the update then succeeds.
            RaiseSecurityEvent("RoleManagement.UpdateRole", String.Format("{0}-{1}", RoleInfo.Id, RoleInfo.Name))
            Return Provider.UpdateRole(RoleInfo)
        End Function

        ''' <summary>
        ''' This method returns a list of roles.
        ''' </summary>
        Public Shared Function ListRoles(Optional ByVal SortFields As List(Of ISortCriteria) = Nothing,
                                          Optional ByVal ListFilter As FilterItem = Nothing,
                                          Optional ByVal MaximumRows As Integer = 0,
                                          Optional ByVal StartRowIndex As Integer = 0,
                                          Optional ByVal PreloadProperties As List(Of String) = Nothing) As IEnumerable(Of IRole)
            Return Provider.ListRoles(SortFields, ListFilter, MaximumRows, StartRowIndex, PreloadProperties)
        End Function

        ''' <summary>
        ''' Return the number of Roles matching the supplied Filter.s
        ''' </summary>
        ''' <param name="ListFilter">Optional FilterItem. When provided, only roles meeting the criteria specified by the FilterItem will be included in the count.</param>
        ''' <returns>The number of roles is returned on success; -1 on failure.</returns>
        Public Shared Function CountRoles(Optional ListFilter As FilterItem = Nothing) As Integer
            Return Provider.CountRoles(ListFilter)
        End Function
    End Class

    ''' <summary>
    ''' Management of RoleGroups
    ''' </summary>
    <CLSCompliant(True)>
    Public Class RoleGroupManagement

        ''' <summary>
        ''' Returns a new empty RoleGroupObject
        ''' </summary>
        Public Shared Function GetObject() As IRoleGroup
            Return Provider.GetRoleGroupObject()
        End Function

        ''' <summary>
        ''' Add a new RoleGroup into the system. A RoleGroup is a group of one or more Roles.
        ''' </summary>
        ''' <param name="RoleGroupInfo">A RoleGroup object containing information for the Group to be created</param>
        ''' <returns>The Id of the RoleGroup that was created, or Zero on Failure</returns>
        Public Shared Function AddRoleGroup(RoleGroupInfo As IRoleGroup) As Integer
            ' As with AddRole, the event is raised before the add, so the Id logged is the one
            ' on the object passed in. A Nothing argument fails here before the provider is
            ' reached.
            RaiseSecurityEvent("RoleGroupManagement.AddRoleGroup", String.Format("{0}-{1}", RoleGroupInfo.Id, RoleGroupInfo.Name))
            Return Provider.AddRoleGroup(RoleGroupInfo)
        End Function

        ''' <summary>
        ''' Appends one or more RoleGroups to the named User
        ''' </summary>
        ''' <param name="UserId">Id value of the User to whom the named roles will be added</param>
        ''' <param name="RoleGroupIds">A list containing one or more RoleGroup Id Values to be added to the User</param>
        ''' <returns>True on Success, False on Failure</returns>
        Public Shared Function AppendRoleGroupstoUser(UserId As Integer, RoleGroupIds As List(Of Integer)) As Boolean
            ' Same rules as AppendRolestoUser: an unknown user with a non-empty list returns
            ' False. Group ids that do not resolve are not logged but are still passed on.
            Try
                If RoleGroupIds IsNot Nothing AndAlso RoleGroupIds.Any = True Then
                    Dim u = AdvancedManagement.UserInfoManager.GetUser(UserId)
                    If u Is Nothing Then
                        Return False
                    Else
                        For Each id As Integer In RoleGroupIds
                            Dim rg = GetRoleGroup(id)
                            If rg IsNot Nothing Then
                                RaiseSecurityEvent("RoleGroupManagement.AppendRoleGroupstoUser", String.Format("USER:{0}-{1} ADDED TO ROLEGROUP: {2}-{3}", u.Id, u.FullName, rg.Id, rg.Name))
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
            End Try
            Return Provider.AppendRoleGroupstoUser(UserId, RoleGroupIds)
        End Function


        ''' <summary>
        ''' Appends one or more Roless to the named RoleGroup
        ''' </summary>
        ''' <param name="RoleGroupId">Id value of the RoleGroup to which the named roles will be added</param>
        ''' <param name="RoleIds">A list containing one or more Roles to be added to the named RoleGroup</param>
        ''' <returns>True on Success, False on Failure</returns>
        Public Shared Function AppendRolesToRoleGroup(RoleGroupId As Integer, RoleIds As List(Of Integer)) As Boolean
            ' An unknown group with a non-empty list returns False without changing anything.
            ' Errors while logging are discarded and the provider call still runs.
            Try
                If RoleIds IsNot Nothing AndAlso RoleIds.Any = True Then
                    Dim rg = GetRoleGroup(RoleGroupId)
                    If rg Is Nothing Then
                        Return False
                    Else
                        For Each id As Integer In RoleIds
                            ' Qualified because RoleGroupManagement has no GetRole of its own.
                            ' Role ids that do not resolve are left out of the log but still
                            ' passed to the provider.
                            Dim role = RoleManager.RoleManagement.GetRole(id)
                            If role IsNot Nothing Then
                                RaiseSecurityEvent("RoleGroupManagement.AppendRolesToRoleGroup", String.Format("ROLE: {0}-{1} ADDED TO ROLEGROUP:{2}-{3}", role.Id, role.Name, rg.Id, rg.Name))
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
            End Try
            Return Provider.AppendRolesToRoleGroup(RoleGroupId, RoleIds)
        End Function


        ''' <summary>
        ''' Appends one or more Users to the named RoleGroup
        ''' </summary>
        ''' <param name="RoleGroupId">Id value of the RoleGroup to which the named users will be added</param>
        ''' <param name="UserIds">A list containing one or more User Ids to be added to the named RoleGroup</param>
        ''' <returns>True on Success, False on Failure</returns>
        Public Shared Function AppendUsersToRoleGroup(RoleGroupId As Integer, UserIds As List(Of Integer)) As Boolean
            ' An unknown group with a non-empty list returns False. Users that do not resolve
            ' are not logged but are still passed to the provider.
            Try
                If UserIds IsNot Nothing AndAlso UserIds.Any = True Then
                    Dim rg = GetRoleGroup(RoleGroupId)
                    If rg Is Nothing Then
                        Return False
                    Else
                        For Each id As Integer In UserIds
                            Dim u = AdvancedManagement.UserInfoManager.GetUser(id)
                            If u IsNot Nothing Then
                                RaiseSecurityEvent("RoleGroupManagement.AppendUsersToRoleGroup", String.Format("USER:{0}-{1} ADDED TO ROLEGROUP: {2}-{3}", u.Id, u.FullName, rg.Id, rg.Name))
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
            End Try
            Return Provider.AppendUsersToRoleGroup(RoleGroupId, UserIds)
        End Function

        ''' <summary>
        ''' Delete a RoleGroup
        ''' </summary>
        ''' <param name="Id">Id of the RoleGroup to be deleted</param>
        ''' <returns>True on Success, False on Failure</returns>
        Public Shared Function DeleteRoleGroup(Id As Integer) As Boolean
            ' The group is looked up first so its name can be logged. An unknown id returns
            ' False and the provider delete is never called.
            Dim rg = GetRoleGroup(Id)
            If rg Is Nothing Then Return False
            ' Raised before the delete, so the event is recorded even if the provider then
            ' fails.
            RaiseSecurityEvent("RoleGroupManagement.DeleteRoleGroup", String.Format("{0}-{1}", rg.Id, rg.Name))
            Return Provider.DeleteRoleGroup(Id)
        End Function

        ''' <summary>
        ''' Returns a list of Roles currently in the named RoleGroup
        ''' </summary>
        ''' <param name="RoleGroupId">The Id of the RoleGroup for which the list of roles is returned</param>
        ''' <returns>A list of Role objects representing Roles in the RoleGroup</returns>
        Public Shared Function ListRolesinGroup(RoleGroupId As Integer) As IEnumerable(Of IRole)
            Return Provider.ListRolesinGroup(RoleGroupId)
        End Function


        ''' <summary>
        ''' Returns a list of RoleGroups to which the identified User belongs.
        ''' </summary>
        ''' <param name="UserId">The User Id for which the list of Role Groups is returned.</param>
        ''' <returns>A list of RoleGroup objects representing RoleGroups to which the user belongs</returns>
        Public Shared Function ListUserRoleGroups(UserId As Integer) As IEnumerable(Of IRoleGroup)
            Return Provider.ListUserRoleGroups(UserId)
        End Function

        ''' <summary>
        ''' Remove one or more RoleGroups from the specified User
        ''' </summary>
        ''' <param name="UserId">Id value for the user from which the specified RoleGroups will be removed</param>
        ''' <param name="RoleGroupIds">A list containing one or more RoleGroup Ids to be removed from the User</param>
        ''' <returns>True on Success, False on Failure</returns>
        Public Shared Function RemoveRoleGroupsFromUser(UserId As Integer, RoleGroupIds As List(Of Integer)) As Boolean
            ' Same rules as AppendRoleGroupstoUser: an unknown user with a non-empty list
            ' returns False. Errors while logging are discarded.
            Try
                If RoleGroupIds IsNot Nothing AndAlso RoleGroupIds.Any = True Then
                    Dim u = AdvancedManagement.UserInfoManager.GetUser(UserId)
                    If u Is Nothing Then
                        Return False
                    Else
                        For Each id As Integer In RoleGroupIds
                            Dim rg = GetRoleGroup(id)
                            If rg IsNot Nothing Then
                                RaiseSecurityEvent("RoleGroupManagement.RemoveRoleGroupsFromUser", String.Format("USER:{0}-{1} REMOVED FROM ROLEGROUP: {2}-{3}", u.Id, u.FullName, rg.Id, rg.Name))
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
            End Try
            Return Provider.RemoveRoleGroupsFromUser(UserId, RoleGroupIds)
        End Function

        ''' <summary>
        ''' Remove one or more Roles from the named RoleGroup
        ''' </summary>
        ''' <param name="RoleGroupId">Id value of the RoleGroup from which the specified Roles will be removed</param>
        ''' <param name="RoleIds">A List containing one or more Role Ids to be removed from the RoleGroup</param>
        ''' <returns>True on Success, False on Failure</returns>
        Public Shared Function RemoveRolesFromRoleGroup(RoleGroupId As Integer, RoleIds As List(Of Integer)) As Boolean
            ' An unknown group with a non-empty list returns False. Role ids that do not
            ' resolve are skipped in the log but still removed through the provider.
            Try
                If RoleIds IsNot Nothing AndAlso RoleIds.Any = True Then
                    Dim rg = GetRoleGroup(RoleGroupId)
                    If rg Is Nothing Then
                        Return False
                    Else
                        For Each id As Integer In RoleIds
                            Dim role = RoleManager.RoleManagement.GetRole(id)
                            If role IsNot Nothing Then
                                RaiseSecurityEvent("RoleGroupManagement.RemoveRolesFromRoleGroup", String.Format("ROLE: {0}-{1} REMOVED FROM ROLEGROUP:{2}-{3}", role.Id, role.Name, rg.Id, rg.Name))
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
            End Try
            Return Provider.RemoveRolesFromRoleGroup(RoleGroupId, RoleIds)
        End Function

        ''' <summary>
        ''' Remove one or more Users from the named RoleGroup
        ''' </summary>
        ''' <param name="RoleGroupId">Id of the RoleGroup from which the specified Users will be removed</param>
        ''' <param name="UserIds">A list containing one or more User Ids to be removed from the RoleGroup</param>
        ''' <returns>True on Success, False on Failure</returns>
        Public Shared Function RemoveUsersFromRoleGroup(RoleGroupId As Integer, UserIds As List(Of Integer)) As Boolean
            ' An unknown group with a non-empty list returns False. Users that do not resolve
            ' are not logged but are still passed to the provider.
            Try
                If UserIds IsNot Nothing AndAlso UserIds.Any = True Then
                    Dim rg = GetRoleGroup(RoleGroupId)
                    If rg Is Nothing Then
                        Return False
                    Else
                        For Each id As Integer In UserIds
                            Dim u = AdvancedManagement.UserInfoManager.GetUser(id)
                            If u IsNot Nothing Then
                                RaiseSecurityEvent("RoleGroupManagement.RemoveUsersFromRoleGroup", String.Format("USER:{0}-{1} REMOVED FROM ROLEGROUP: {2}-{3}", u.Id, u.FullName, rg.Id, rg.Name))
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
            End Try
            Return Provider.RemoveUsersFromRoleGroup(RoleGroupId, UserIds)
        End Function

        ''' <summary>
        ''' Updates a RoleGroup
        ''' </summary>
        ''' <param name="RoleGroupInfo">RoleGroup object containing the updated RoleGroup Information</param>
        ''' <returns>True on Success, False on Failure</returns>
        Public Shared Function UpdateRoleGroup(RoleGroupInfo As IRoleGroup) As Boolean
            ' Logs the values on the supplied object, not the stored ones. The event is
            ' recorded whether or not the update succeeds.
            RaiseSecurityEvent("RoleGroupManagement.UpdateRoleGroup", String.Format("{0}-{1}", RoleGroupInfo.Id, RoleGroupInfo.Name))
            Return Provider.UpdateRoleGroup(RoleGroupInfo)
        End Function


        ''' <summary>
        ''' Retrieve a RoleGroup based on its Id value
        ''' </summary>
        ''' <param name="Id">The Id value of the RoleGroup</param>
        ''' <returns>IRoleGroup to reflect the requested RoleGroup, or Nothing on Error or role not found.</returns>
        Public Shared Function GetRoleGroup(Id As Integer) As IRoleGroup
            Return Provider.GetRoleGroup(Id, Nothing)
        End Function


        ''' <summary>
        ''' Retrieve a RoleGroup based on its Id value
        ''' </summary>
        ''' <param name="Id">The Id valiue of the RoleGroup</param>
        ''' <param name="PreloadProperties">A list of property names to pre-load on the returned object. Pre-loading may be used to optimize performance</param>
        ''' <returns>IRoleGroup to reflect the requested RoleGroup, or Nothing on Error or RoleGroup not found.</returns>
        Public Shared Function GetRoleGroup(Id As Integer, PreloadProperties As List(Of String)) As IRoleGroup
            Return Provider.GetRoleGroup(Id, PreloadProperties)
        End Function

        ''' <summary>
        ''' Retrieve a RoleGroup based on a lookup of a spectific Property Name. This method allows lookup of custom property names
        ''' </summary>
        ''' <returns>IRoleGroup to reflect the requested RoleGroup, or Nothing on Error or role not found.</returns>
        <CLSCompliant(False)>
        Public Shared Function FindRoleGroup(PropertyName As String, PropertyValue As Object) As IRoleGroup
            Return Provider.FindRoleGroup(PropertyName, PropertyValue, Nothing)
        End Function


        ''' <summary>
        ''' Retrieve a RoleGroup based on a lookup of a spectific Property Name. This method allows lookup of custom property names
        ''' </summary>
        ''' <param name="PreloadProperties">A list of property names to pre-load on the returned object. Pre-loading may be used to optimize performance</param>
        ''' <returns>IRoleGroup to reflect the requested RoleGroup, or Nothing on Error or RoleGroup not found.</returns>
        <CLSCompliant(False)>
        Public Shared Function FindRoleGroup(PropertyName As String, PropertyValue As Object, PreloadProperties As List(Of String)) As IRoleGroup
            Return Provider.FindRoleGroup(PropertyName, PropertyValue, PreloadProperties)
        End Function

        ''' <summary>
        ''' Lists role groups. All arguments are passed to the provider unchanged, as in
        ''' RoleManagement.ListRoles.
        ''' </summary>
        Public Shared Function ListRoleGroups(Optional ByVal SortFields As List(Of ISortCriteria) = Nothing,
                                          Optional ByVal ListFilter As FilterItem = Nothing,
                                          Optional ByVal MaximumRows As Integer = 0,
                                          Optional ByVal StartRowIndex As Integer = 0,
                                          Optional ByVal PreloadProperties As List(Of String) = Nothing) As IEnumerable(Of IRoleGroup)
            Return Provider.ListRoleGroups(SortFields, ListFilter, MaximumRows, StartRowIndex, PreloadProperties)
        End Function

        ''' <summary>
        ''' Counts role groups matching the filter. Pass the same filter as ListRoleGroups to
        ''' get a total for paging.
        ''' </summary>
        Public Shared Function CountRoleGroups(Optional ListFilter As FilterItem = Nothing) As Integer
            Return Provider.CountRoleGroups(ListFilter)
        End Function

    End Class

End Module
