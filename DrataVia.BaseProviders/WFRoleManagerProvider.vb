' Stores roles and role groups, and the links between them and users, by passing each request to
' the inherited DBContext for persistence and to UserBaseManager for user lookups and some user
' saves. Add and update first call CheckUniqueName, which looks for another item of the same kind
' with the same Name and Owner but a different Id. The membership methods load one owning entity
' with a single preload path, add or remove items in its in-memory collection, and then save that
' owner once; AppendUsersToRole instead saves each changed user in turn. Every public member
' except the two object factories wraps its work in a Try block that reports the exception through
' Events.Raise with the type name and a method label and then rethrows it unchanged.
Imports DrataVia.Globalization
Imports DrataVia.Providers
Imports DrataVia.Library
Imports DrataVia.DataMapper
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.DataMapper.Interfaces
Imports DrataVia.Monitoring
Imports DrataVia.Objects
Imports DrataVia.Library.CacheManagement
Imports DrataVia.Objects.Interfaces

''' <summary>
''' Adds no fields of its own; the state it uses is the inherited DBContext, UserBaseManager and
''' Events, so each call depends only on its arguments and what those members return.
''' </summary>
Public Class WFRoleManagerProvider
    Inherits RoleManagerProvider

    ''' <summary>
    ''' Returns a new, unsaved Role that callers can fill in and pass to AddRole; nothing is written
    ''' until AddRole or UpdateRole runs.
    ''' </summary>
    Public Overrides Function GetRoleObject() As IRole
        Return New Role
    End Function
    ''' <summary>
    ''' Same as GetRoleObject but for groups: a new, unsaved RoleGroup meant for AddRoleGroup.
    ''' </summary>
    Public Overrides Function GetRoleGroupObject() As IRoleGroup
        Return New RoleGroup
    End Function

    ''' <summary>
    ''' Validates the name, stores the role, and returns RoleInfo.Id as read after AddItem, so any
    ''' Id that AddItem assigns to the object is what the caller gets back.
    ''' </summary>
    Public Overrides Function AddRole(ByVal RoleInfo As IRole) As Integer
        Try
            ' The "ROLE" tag makes CheckUniqueName query only Role items, so a role and a role
            ' group may share a name under the same Owner.
            If Not CheckUniqueName(RoleInfo.Id, RoleInfo.Name, RoleInfo.Owner, "ROLE") Then
                Throw New Exception(String.Format("Role name must be unique for each subportal. {0} is in use !", RoleInfo.Name))
            End If

            DBContext.AddItem(RoleInfo)
            Return RoleInfo.Id

        Catch ex As Exception
            ' The catch also receives the uniqueness exception thrown above, so a name clash is
            ' logged as an error before the caller sees it; the bare Throw keeps the original
            ' stack trace.
            Events.Raise(EventTypes.Error, Me.GetType().FullName & ".AddRole", ex.ToString())
            Throw
        End Try
    End Function

    Public Overrides Function AddRoleGroup(ByVal RoleGroupInfo As IRoleGroup) As Integer
        Try
            ' Same check as AddRole but with the "ROLEGROUP" tag, so only existing role groups are
            ' compared against.
            If Not CheckUniqueName(RoleGroupInfo.Id, RoleGroupInfo.Name, RoleGroupInfo.Owner, "ROLEGROUP") Then
                Throw New Exception(String.Format("RoleGroup name must be unique for each subportal. {0} is in use !", RoleGroupInfo.Name))
            End If

            DBContext.AddItem(RoleGroupInfo)
            Return RoleGroupInfo.Id

        Catch ex As Exception
            Events.Raise(EventTypes.Error, Me.GetType().FullName & ".AddRoleGroup", ex.ToString())
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Either returns True or throws; it never returns False, so callers must catch the exception
    ''' to detect a failed delete.
    ''' </summary>
    Public Overrides Function DeleteRole(ByVal RoleId As Integer) As Boolean
        Try
            ' The Id is passed in text form, and the empty string is passed through as the second
            ' argument.
            DBContext.DeleteItem(Of Role)(RoleId.ToString, String.Empty)
            Return True

        Catch ex As Exception
            Events.Raise(EventTypes.Error, Me.GetType().FullName & ".DeleteRole", ex.ToString())
            Throw
        End Try
    End Function

    Public Overrides Function DeleteRoleGroup(ByVal Id As Integer) As Boolean
        Try
            DBContext.DeleteItem(Of RoleGroup)(Id.ToString, String.Empty)
            Return True

        Catch ex As Exception
            Events.Raise(EventTypes.Error, Me.GetType().FullName & ".DeleteRoleGroup", ex.ToString())
            Throw
        End Try
    End Function

    ''' <summary>
    ''' PropertyValue is converted with ToString before the lookup, so a Nothing value raises
    ''' NullReferenceException here, which is logged and rethrown like any other failure.
    ''' </summary>
    Public Overrides Function FindRole(PropertyName As String, PropertyValue As Object, PreloadProperties As List(Of String)) As IRole
        Try
            Return DBContext.FindItem(Of Role)(PropertyName, PropertyValue.ToString, String.Empty, PreloadProperties)

        Catch ex As Exception
            Events.Raise(EventTypes.Error, Me.GetType().FullName & ".FindRole", ex.ToString())
            Throw
        End Try
    End Function

    Public Overrides Function FindRoleGroup(PropertyName As String, PropertyValue As Object, PreloadProperties As List(Of String)) As IRoleGroup
        Try
            Return DBContext.FindItem(Of RoleGroup)(PropertyName, PropertyValue.ToString, String.Empty, PreloadProperties)

        Catch ex As Exception
            Events.Raise(EventTypes.Error, Me.GetType().FullName & ".FindRoleGroup", ex.ToString())
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads the role by Id and asks for the named PreloadProperties; the result is returned as is,
    ''' so the caller gets whatever GetItem returns for an unknown Id.
    ''' </summary>
    Public Overrides Function GetRole(ByVal Id As Integer, PreloadProperties As List(Of String)) As IRole
        Try
            Return DBContext.GetItem(Of Role)(Id, String.Empty, PreloadProperties)

        Catch ex As Exception
            Events.Raise(EventTypes.Error, Me.GetType().FullName & ".GetRole", ex.ToString())
            Throw
        End Try
    End Function

    Public Overrides Function GetRoleGroup(ByVal Id As Integer, PreloadProperties As List(Of String)) As IRoleGroup
        Try
            Return DBContext.GetItem(Of RoleGroup)(Id, String.Empty, PreloadProperties)

        Catch ex As Exception
            Events.Raise(EventTypes.Error, Me.GetType().FullName & ".GetRoleGroup", ex.ToString())
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Runs the same uniqueness check as AddRole before saving, and it returns True or throws.
    ''' </summary>
    Public Overrides Function UpdateRole(ByVal RoleInfo As IRole) As Boolean
        Try

            ' Because CheckUniqueName excludes the item's own Id, saving a role with its unchanged
            ' name passes; renaming it to another role's name under the same Owner fails.
            If Not CheckUniqueName(RoleInfo.Id, RoleInfo.Name, RoleInfo.Owner, "ROLE") Then
                Throw New Exception(String.Format("Role name must be unique for each subportal. {0} is in use !", RoleInfo.Name))
            End If
            DBContext.UpdateItem(RoleInfo)
            Return True

        Catch ex As Exception
            Events.Raise(EventTypes.Error, Me.GetType().FullName & ".UpdateRole", ex.ToString())
            Throw
        End Try
    End Function

    Public Overrides Function UpdateRoleGroup(ByVal RoleGroupInfo As IRoleGroup) As Boolean
        Try

            If Not CheckUniqueName(RoleGroupInfo.Id, RoleGroupInfo.Name, RoleGroupInfo.Owner, "ROLEGROUP") Then
                Throw New Exception(String.Format("RoleGroup name must be unique for each subportal. {0} is in use !", RoleGroupInfo.Name))
            End If

            DBContext.UpdateItem(RoleGroupInfo)
            Return True

        Catch ex As Exception
            Events.Raise(EventTypes.Error, Me.GetType().FullName & ".UpdateRoleGroup", ex.ToString())
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds each listed group to the user's RoleGroups and saves the user once; returns False only
    ''' when the user is not found.
    ''' </summary>
    Public Overrides Function AppendRoleGroupstoUser(UserId As Integer, RoleGroupIds As List(Of Integer)) As Boolean
        Try

            Dim propertyList As New List(Of String)
            ' The only preload path requested is the RoleGroups one, which is the collection this
            ' method edits before saving the user.
            propertyList.Add("RoleGroups(0).Name")
            Dim foundUser As IUserBase = UserBaseManager.GetUser(UserId.ToString, propertyList)

            ' Returns before any write, so an unknown UserId leaves storage unchanged.
            If foundUser Is Nothing Then Return False
            ' A user with no loaded groups gets an empty list, so the Add calls below have a
            ' collection to work on.
            If foundUser.RoleGroups Is Nothing Then
                foundUser.RoleGroups = New List(Of IRoleGroup)
            End If

            Dim addeditem As RoleGroup
            ' Ids that do not resolve to a group are skipped silently. For example, with Ids {3,
            ' 99, 3} where 99 does not exist, group 3 is added once and 99 is ignored.
            For i As Integer = 0 To RoleGroupIds.Count - 1
                addeditem = DBContext.GetItem(Of RoleGroup)(RoleGroupIds(i))
                If (addeditem IsNot Nothing) Then
                    ' List.Contains compares with RoleGroup's Equals, so whether a freshly loaded
                    ' group counts as already present depends on how that type defines equality.
                    If Not foundUser.RoleGroups.Contains(addeditem) Then
                        foundUser.RoleGroups.Add(addeditem)
                    End If
                End If
            Next
            ' The user is saved once after the loop, even when no group was added.
            DBContext.UpdateItem(foundUser)
            Return True
        Catch ex As Exception
            Events.Raise(EventTypes.Error, Me.GetType().FullName & ".AppendRoleGroupstoUser", ex.ToString())
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Same add-and-save pattern as AppendRoleGroupstoUser, but the owner is the RoleGroup and the
    ''' collection is its Roles.
    ''' </summary>
    Public Overrides Function AppendRolesToRoleGroup(RoleGroupId As Integer, RoleIds As List(Of Integer)) As Boolean
        Try

            Dim propertyList As New List(Of String)()
            propertyList.Add("Roles(0).Name")
            ' Nothing is passed where other calls pass String.Empty, together with a preload list
            ' that names only the Roles path.
            Dim foundRoleGroup As RoleGroup = DBContext.GetItem(Of RoleGroup)(RoleGroupId, Nothing, propertyList)

            ' A missing group returns False with nothing written.
            If foundRoleGroup Is Nothing Then Return False
            If foundRoleGroup.Roles Is Nothing Then
                foundRoleGroup.Roles = New List(Of IRole)
            End If
            Dim addeditem As Role
            For i As Integer = 0 To RoleIds.Count - 1
                addeditem = DBContext.GetItem(Of Role)(RoleIds(i))
                If (addeditem IsNot Nothing) Then
                    ' Duplicates in RoleIds and roles already in the group are skipped through
                    ' Contains, which relies on Role's equality.
                    If Not foundRoleGroup.Roles.Contains(addeditem) Then
                        foundRoleGroup.Roles.Add(addeditem)
                    End If
                End If
            Next
            ' The group is saved once after all additions.
            DBContext.UpdateItem(foundRoleGroup)
            Return True
        Catch ex As Exception
            Events.Raise(EventTypes.Error, Me.GetType().FullName & ".AppendRolesToRoleGroup", ex.ToString())
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Appends the roles to user.
    ''' </summary>
    ''' <param name="UserId">target user</param>
    ''' <param name="RoleIds">list of Role Ids</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function AppendRolestoUser(UserId As Integer, RoleIds As List(Of Integer)) As Boolean
        ' Same flow as AppendRoleGroupstoUser, applied to the user's Roles collection.
        Try

            Dim propertyList As New List(Of String)
            propertyList.Add("Roles(0).Name")
            Dim foundUser As IUserBase = UserBaseManager.GetUser(UserId.ToString, propertyList)

            ' The user found above is dereferenced here directly, with no Nothing check before
            ' this line.
            If foundUser.Roles Is Nothing Then
                foundUser.Roles = New List(Of IRole)
            End If

            Dim addeditem As Role
            For i As Integer = 0 To RoleIds.Count - 1
                addeditem = DBContext.GetItem(Of Role)(RoleIds(i))
                If (addeditem IsNot Nothing) Then
                    ' A role the user already has, or a repeated Id, is not added a second time.
                    If Not foundUser.Roles.Contains(addeditem) Then
                        foundUser.Roles.Add(addeditem)
                    End If
                End If
            Next
            ' The user is saved once through DBContext after the loop.
            DBContext.UpdateItem(foundUser)
            Return True
        Catch ex As Exception
            Events.Raise(EventTypes.Error, Me.GetType().FullName & ".AppendRolestoUser", ex.ToString())
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Appends the users to role.
    ''' </summary>
    ''' <param name="RoleId">related role Id</param>
    ''' <param name="UserIds">list of user ids</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function AppendUsersToRole(RoleId As Integer, UserIds As List(Of Integer)) As Boolean
        ' The link is written from the user's side: each user gets the role added to their Roles
        ' and is saved on their own.
        Try
            ' A Nothing list returns False before any lookup is made.
            If UserIds Is Nothing Then
                Return False
            End If
            'Save a shared reference to the role
            Dim LinkedRole As Role = DBContext.GetItem(Of Role)(RoleId)
            ' An unknown role returns False, and no user is loaded or changed.
            If LinkedRole Is Nothing Then Return False

            Dim foundUser As IUserBase
            Dim propertyList As New List(Of String)
            propertyList.Add("Roles(0).Name")
            ' Each user is loaded with only the Roles preload path, so that the Contains check and
            ' the Add below work on that user's role list.
            For i As Integer = 0 To UserIds.Count - 1
                foundUser = UserBaseManager.GetUser(UserIds(i).ToString, propertyList)
                If foundUser IsNot Nothing Then
                    If foundUser.Roles Is Nothing Then foundUser.Roles = New List(Of IRole)
                    ' The same LinkedRole object is added to every user, and users who already
                    ' have it are left alone.
                    If Not foundUser.Roles.Contains(LinkedRole) Then
                        foundUser.Roles.Add(LinkedRole)
                        ' The save happens inside the loop and only for users that changed, so
                        ' users handled before a failing one stay saved when the exception
                        ' propagates. For example, with {4, 7, 9} where 7 already has the role,
                        ' only users 4 and 9 are written.
                        UserBaseManager.UpdateUser(foundUser)
                    End If
                End If
            Next
            ' Returns True even when no listed user was found or none changed.
            Return True
        Catch ex As Exception
            Events.Raise(EventTypes.Error, Me.GetType().FullName & ".AppendUsersToRole", ex.ToString())
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Appends the users to role group.
    ''' </summary>
    ''' <param name="RoleGroupId">related role group id</param>
    ''' <param name="UserIds">list of user ids</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function AppendUsersToRoleGroup(RoleGroupId As Integer, UserIds As List(Of Integer)) As Boolean
        ' The link is written from the group's side: users are added to the group's Users list,
        ' and the group is saved once.
        Try
            'Save a shared reference to the role group
            Dim propertyList As New List(Of String)
            propertyList.Add("Users(0).Login")
            ' The preload path names the Users collection and its Login, which is the list edited
            ' below.
            Dim LinkedRoleGroup As RoleGroup = DBContext.GetItem(Of RoleGroup)(RoleGroupId, Nothing, propertyList)

            If LinkedRoleGroup Is Nothing Then Return False
            If LinkedRoleGroup.Users Is Nothing Then
                LinkedRoleGroup.Users = New List(Of IUserBase)
            End If

            Dim addeditem As IUserBase
            For i As Integer = 0 To UserIds.Count - 1
                ' Users are loaded without a preload list, because only their identity is needed
                ' to add them to the collection.
                addeditem = UserBaseManager.GetUser(UserIds(i).ToString)
                If (addeditem IsNot Nothing) Then
                    ' Unknown users were filtered out above; users already in the group are
                    ' skipped through Contains, which uses the equality of the loaded user type.
                    If Not LinkedRoleGroup.Users.Contains(addeditem) Then
                        LinkedRoleGroup.Users.Add(addeditem)
                    End If
                End If
            Next
            ' One save of the group carries all the additions.
            DBContext.UpdateItem(LinkedRoleGroup)
            Return True
        Catch ex As Exception
            Events.Raise(EventTypes.Error, Me.GetType().FullName & ".AppendUsersToRoleGroup", ex.ToString())
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Removes the role groups from user.
    ''' </summary>
    ''' <param name="UserId">parent user</param>
    ''' <param name="RoleGroupIds">list of group ids</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function RemoveRoleGroupsFromUser(UserId As Integer, RoleGroupIds As List(Of Integer)) As Boolean
        ' The removal counterpart of AppendRoleGroupstoUser: it loads the user's RoleGroups, drops
        ' the listed groups, and saves the user.
        Try

            Dim propertyList As New List(Of String)
            propertyList.Add("RoleGroups(0).Name")
            Dim foundUser As IUserBase = UserBaseManager.GetUser(UserId.ToString, propertyList)

            ' With no groups loaded there is nothing to remove, so it returns True without saving.
            If foundUser.RoleGroups Is Nothing Then
                Return True
            End If

            Dim addeditem As RoleGroup
            For i As Integer = 0 To RoleGroupIds.Count - 1
                addeditem = DBContext.GetItem(Of RoleGroup)(RoleGroupIds(i))
                If (addeditem IsNot Nothing) Then
                    ' Remove deletes only the first matching entry, and Contains and Remove both
                    ' rely on RoleGroup's Equals to match the freshly loaded object.
                    If foundUser.RoleGroups.Contains(addeditem) Then
                        foundUser.RoleGroups.Remove(addeditem)
                    End If
                End If
            Next
            ' The user is saved even when none of the Ids matched a group it had.
            DBContext.UpdateItem(foundUser)
            Return True
        Catch ex As Exception
            Events.Raise(EventTypes.Error, Me.GetType().FullName & ".RemoveRoleGroupsFromUser", ex.ToString())
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Removes the roles from role group.
    ''' </summary>
    ''' <param name="RoleGroupId">related role group id</param>
    ''' <param name="RoleIds">list of role ids</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function RemoveRolesFromRoleGroup(RoleGroupId As Integer, RoleIds As List(Of Integer)) As Boolean
        ' Removes the listed roles from a group's Roles collection and saves the group once.
        Try
            Dim propertyList As New List(Of String)
            propertyList.Add("Roles(0).Name")
            Dim foundRoleGroup As RoleGroup = DBContext.GetItem(Of RoleGroup)(RoleGroupId, Nothing, propertyList)

            ' The group returned by GetItem is dereferenced here directly; a group with no roles
            ' returns True with no write.
            If foundRoleGroup.Roles Is Nothing Then
                Return True
            End If

            Dim addeditem As Role
            For i As Integer = 0 To RoleIds.Count - 1
                addeditem = DBContext.GetItem(Of Role)(RoleIds(i))
                If (addeditem IsNot Nothing) Then
                    ' Ids that do not resolve, or that name a role the group lacks, leave the
                    ' collection unchanged.
                    If foundRoleGroup.Roles.Contains(addeditem) Then
                        foundRoleGroup.Roles.Remove(addeditem)
                    End If
                End If
            Next
            DBContext.UpdateItem(foundRoleGroup)
            Return True
        Catch ex As Exception
            Events.Raise(EventTypes.Error, Me.GetType().FullName & ".RemoveRolesFromRoleGroup", ex.ToString())
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Removes the roles from user.
    ''' </summary>
    ''' <param name="UserId">target user</param>
    ''' <param name="RoleIds">list of role ids</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function RemoveRolesFromUser(UserId As Integer, RoleIds As List(Of Integer)) As Boolean
        ' Same removal flow as RemoveRoleGroupsFromUser, applied to the user's Roles.
        Try
            Dim propertyList As New List(Of String)
            propertyList.Add("Roles(0).Name")
            Dim foundUser As IUserBase = UserBaseManager.GetUser(UserId.ToString, propertyList)

            ' No loaded roles means True is returned at once and nothing is saved.
            If foundUser.Roles Is Nothing Then
                Return True
            End If

            Dim addeditem As Role
            For i As Integer = 0 To RoleIds.Count - 1
                addeditem = DBContext.GetItem(Of Role)(RoleIds(i))
                If (addeditem IsNot Nothing) Then
                    If foundUser.Roles.Contains(addeditem) Then
                        foundUser.Roles.Remove(addeditem)
                    End If
                End If
            Next
            DBContext.UpdateItem(foundUser)
            Return True
        Catch ex As Exception
            Events.Raise(EventTypes.Error, Me.GetType().FullName & ".RemoveRolesFromUser", ex.ToString())
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Removes the users from role.
    ''' </summary>
    ''' <param name="RoleId">targeted role</param>
    ''' <param name="UserIds">list of user ids</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function RemoveUsersFromRole(RoleId As Integer, UserIds As List(Of Integer)) As Boolean
        ' Works from the role's side: it loads the role's Users, removes the listed users, and
        ' saves the role.
        Try
            Dim propertyList As New List(Of String)
            propertyList.Add("Users(0).Login")
            Dim foundRole As Role = DBContext.GetItem(Of Role)(RoleId, Nothing, propertyList)

            If (foundRole Is Nothing) Then Return False
            ' A role that exists but has no users returns True without loading any user or writing
            ' anything; only a missing role returns False.
            If foundRole.Users Is Nothing OrElse foundRole.Users.Count = 0 Then Return True
            Dim addeditem As IUserBase

            For i As Integer = 0 To UserIds.Count - 1
                ' This result is not checked for Nothing; a user that is not found gives a Nothing
                ' that Contains does not find among the loaded users, so nothing is removed for
                ' that Id.
                addeditem = UserBaseManager.GetUser(UserIds(i).ToString)
                ' Matching relies on the equality of the user type, because each user here is a
                ' separate load from the one in foundRole.Users.
                If foundRole.Users.Contains(addeditem) Then
                    foundRole.Users.Remove(addeditem)
                End If
            Next
            DBContext.UpdateItem(foundRole)
            Return True
        Catch ex As Exception
            Events.Raise(EventTypes.Error, Me.GetType().FullName & ".RemoveUsersFromRole", ex.ToString())
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Removes the users from role group.
    ''' </summary>
    ''' <param name="RoleGroupId">targeted group id</param>
    ''' <param name="UserIds">list of user ids</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function RemoveUsersFromRoleGroup(RoleGroupId As Integer, UserIds As List(Of Integer)) As Boolean
        ' Same flow as RemoveUsersFromRole, applied to a role group's Users collection.
        Try
            Dim propertyList As New List(Of String)
            propertyList.Add("Users(0).Login")
            Dim foundRoleGroup As RoleGroup = DBContext.GetItem(Of RoleGroup)(RoleGroupId, Nothing, propertyList)

            If foundRoleGroup Is Nothing Then Return False
            ' Returns False only when the group is missing; an empty or unloaded Users list
            ' returns True with no write.
            If foundRoleGroup.Users Is Nothing OrElse foundRoleGroup.Users.Count = 0 Then Return True

            Dim addeditem As IUserBase

            For i As Integer = 0 To UserIds.Count - 1
                addeditem = UserBaseManager.GetUser(UserIds(i).ToString)
                ' Users that are not found, or that are not members, leave the list unchanged; the
                ' group is then saved once below.
                If foundRoleGroup.Users.Contains(addeditem) Then
                    foundRoleGroup.Users.Remove(addeditem)
                End If
            Next
            DBContext.UpdateItem(foundRoleGroup)
            Return True
        Catch ex As Exception
            Events.Raise(EventTypes.Error, Me.GetType().FullName & ".RemoveUsersFromRoleGroup", ex.ToString())
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Paging and sorting are passed straight through: MaximumRows and StartRowIndex go to
    ''' ListItems along with the sort and filter lists, with String.Empty and True as the fixed
    ''' extra arguments.
    ''' </summary>
    Public Overrides Function ListRoleGroups(ByVal SortFields As List(Of ISortCriteria), ByVal ListFilter As FilterItem, ByVal MaximumRows As Integer, ByVal StartRowIndex As Integer, ByVal PreloadProperties As List(Of String)) As IEnumerable(Of IRoleGroup)
        Try
            Return DBContext.ListItems(Of RoleGroup)(SortFields, ListFilter, String.Empty, MaximumRows, StartRowIndex, PreloadProperties, True)

        Catch ex As Exception
            Events.Raise(EventTypes.Error, Me.GetType().FullName & ".ListRoleGroups", ex.ToString())
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Counts with the same FilterItem shape that ListRoleGroups takes, so a pager can pair this
    ''' total with a page from that call.
    ''' </summary>
    Public Overrides Function CountRoleGroups(ListFilter As FilterItem) As Integer
        Try
            Return DBContext.CountItems(Of RoleGroup)(ListFilter)

        Catch ex As Exception
            Events.Raise(EventTypes.Error, Me.GetType().FullName & ".ListRoleGroups", ex.ToString())
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The Role counterpart of ListRoleGroups, with the same argument order and the same fixed
    ''' String.Empty and True values.
    ''' </summary>
    Public Overrides Function ListRoles(ByVal SortFields As List(Of ISortCriteria), ByVal ListFilter As FilterItem, ByVal MaximumRows As Integer, ByVal StartRowIndex As Integer, ByVal PreloadProperties As List(Of String)) As IEnumerable(Of IRole)
        Try
            Return DBContext.ListItems(Of Role)(SortFields, ListFilter, String.Empty, MaximumRows, StartRowIndex, PreloadProperties, True)

        Catch ex As Exception
            Events.Raise(EventTypes.Error, Me.GetType().FullName & ".ListRoles", ex.ToString())
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Counts roles matching ListFilter through CountItems; failures are logged under the
    ''' CountRoles label and rethrown.
    ''' </summary>
    Public Overrides Function CountRoles(ListFilter As FilterItem) As Integer
        Try
            Return DBContext.CountItems(Of Role)(ListFilter)
        Catch ex As Exception
            Events.Raise(EventTypes.Error, Me.GetType().FullName & ".CountRoles", ex.ToString())
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the group's own Roles collection object rather than a copy, so it can be Nothing
    ''' both for a missing group and for a group whose Roles were not filled in.
    ''' </summary>
    Public Overrides Function ListRolesinGroup(ByVal RoleGroupId As Integer) As IEnumerable(Of IRole)
        Try
            Dim propertyList As New List(Of String)
            propertyList.Add("Roles(0).Name")
            Dim foundRoleGroup As RoleGroup = DBContext.GetItem(Of RoleGroup)(RoleGroupId, Nothing, propertyList)

            ' A missing group yields Nothing rather than an empty sequence, so callers must check
            ' for Nothing before enumerating.
            If foundRoleGroup Is Nothing Then Return Nothing
            Return foundRoleGroup.Roles

        Catch ex As Exception
            Events.Raise(EventTypes.Error, Me.GetType().FullName & ".ListRolesinGroup", ex.ToString())
            Throw
        End Try
    End Function

    ''' <summary>
    ''' List the groups a user belongs to
    ''' </summary>
    ''' <param name="UserId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ListUserRoleGroups(ByVal UserId As Integer) As IEnumerable(Of IRoleGroup)
        ' Loads the user with only the RoleGroups path and hands back that collection as it is.
        Try
            Dim propertyList As New List(Of String)
            propertyList.Add("RoleGroups(0).Name")
            Dim foundUser As IUserBase = UserBaseManager.GetUser(UserId.ToString, propertyList)

            ' An unknown user and a user with no loaded groups can both come back as Nothing.
            If foundUser Is Nothing Then Return Nothing
            Return foundUser.RoleGroups

        Catch ex As Exception
            Events.Raise(EventTypes.Error, Me.GetType().FullName & ".ListUserRoleGroups", ex.ToString())
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Get the list of roles associated with a user. 
    ''' </summary>
    ''' <param name="UserName"></param>
    ''' <param name="IncludeRoleGroupMembers">Indicates whether to include the roles of the groups the user belongs to</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ListUserRoles(ByVal UserName As String, ByVal IncludeRoleGroupMembers As Boolean) As IEnumerable(Of IRole)
        ' The user is looked up by name, not by Id; when IncludeRoleGroupMembers is True, each
        ' group's roles are merged into the result without duplicates.
        Try
            Dim propertyList As New List(Of String)()
            propertyList.Add("Roles(0).Name")
            ' The second preload path reaches through RoleGroups into each group's Roles, which
            ' the merge loop below reads.
            If IncludeRoleGroupMembers Then
                propertyList.Add("RoleGroups(0).Roles(0).Name")
            End If

            Dim foundUser As IUserBase = UserBaseManager.GetUser(UserName, propertyList)
            If foundUser Is Nothing Then Return Nothing

            ' Group roles are appended to the list object returned by foundUser.Roles, or to a
            ' new list when it is Nothing.
            Dim combinedRoles As IList(Of IRole) = foundUser.Roles
            ' And evaluates both operands, which is harmless here because neither side has side
            ' effects; the merge runs only when the flag is set and groups were loaded.
            If IncludeRoleGroupMembers And foundUser.RoleGroups IsNot Nothing Then
                If combinedRoles Is Nothing Then combinedRoles = New List(Of IRole)
                ' Worked example: own roles {A}, group 1 with {A, B}, group 2 with {C}. A is
                ' skipped as already present, B and then C are appended, and the result is {A, B,
                ' C} in that order.
                For i As Integer = 0 To foundUser.RoleGroups.Count - 1
                    For j As Integer = 0 To foundUser.RoleGroups(i).Roles.Count - 1
                        ' Deduplication uses Contains on the combined list, so a role that appears
                        ' in several groups is added only once, as long as Role's equality matches
                        ' the separate loads.
                        If Not combinedRoles.Contains(foundUser.RoleGroups(i).Roles(j)) Then
                            combinedRoles.Add(foundUser.RoleGroups(i).Roles(j))
                        End If
                    Next
                Next
            End If

            ' Without the flag this is foundUser.Roles as loaded, which can be Nothing.
            Return combinedRoles

        Catch ex As Exception
            Events.Raise(EventTypes.Error, Me.GetType().FullName & ".ListUserRoles", ex.ToString())
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns True when no other item of the requested kind has this Name and Owner. Passing the
    ''' item's own Id lets an update keep its current name.
    ''' </summary>
    Private Function CheckUniqueName(ByVal roleId As Integer, ByVal roleName As String, ByVal roleOwner As Integer, ByVal roleType As String) As Boolean
        ' The filter is Name = roleName AND Owner = roleOwner AND Id <> roleId. For example,
        ' adding "Editors" under Owner 5 fails if any other role has that name and Owner 5, while
        ' the same name under Owner 6 passes.
        Dim dr As FilterItem = Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("Name", IListFilter.CompareType.eq, roleName, True))
        dr.AndFilter.Add(Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("Owner", IListFilter.CompareType.eq, roleOwner, True)))
        ' When an existing role 12 is updated, the "Id <> 12" clause removes the role itself from
        ' the results, so only a different role with the same name is counted as a clash.
        dr.AndFilter.Add(Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("Id", IListFilter.CompareType.ne, roleId, True)))

        ' The type tag is compared against the exact strings "ROLE" and "ROLEGROUP"; any other
        ' value skips both queries and falls through to True.
        If roleType = "ROLE" Then
            Dim listRoleTest As IEnumerable(Of Role) = DBContext.ListItems(Of Role)(Nothing, dr)
            If listRoleTest IsNot Nothing Then
                If listRoleTest.Count > 0 Then Return False
            End If
        ElseIf roleType = "ROLEGROUP" Then
            ' Same query, run against RoleGroup items, so groups are checked only against other
            ' groups.
            Dim listRoleTest As IEnumerable(Of RoleGroup) = DBContext.ListItems(Of RoleGroup)(Nothing, dr)
            If listRoleTest IsNot Nothing Then
                If listRoleTest.Count > 0 Then Return False
            End If
        End If
        ' Reached when the list is Nothing or empty, or when the tag matched neither branch; every
        ' one of these cases counts the name as unique.
        Return True
    End Function
End Class
