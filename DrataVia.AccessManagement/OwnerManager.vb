' Wraps the DBContext create, read, update, delete and list calls for Owner records, logging each
' failure through Events.Raise under a source name specific to the method and then rethrowing it.
' Deleting an owner first removes the roles and role groups whose Owner field equals the owner id,
' through RoleManagement and RoleGroupManagement. Only after that is the owner record itself
' deleted.
Imports DrataVia.Objects
Imports DrataVia.Objects.Interfaces
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.Monitoring
Imports DrataVia.Library.CacheManagement

Public Module OwnerManager
    Public Function GetOwner(ByVal OwnerId As Integer) As Objects.Owner
        Try
            Return DBContext.GetItem(Of Owner)(OwnerId)
        Catch ex As Exception
            Events.Raise(EventTypes.ExceptionError, "AccessManagement.Owner.GetOwner", ex.ToString)
            Throw
        End Try
    End Function

    Public Function AddOwner(ByVal OwnerInfo As Objects.Owner) As Integer
        Try
            DBContext.AddItem(Of Owner)(OwnerInfo)
            ' As in LocationManager, the id is read from the passed object after AddItem returns.
            Return OwnerInfo.Id
        Catch ex As Exception
            Events.Raise(EventTypes.ExceptionError, "AccessManagement.Owner.AddOwner", ex.ToString)
            Throw
        End Try
    End Function

    Public Function UpdateOwner(ByVal OwnerInfo As Objects.Owner) As Boolean
        Try
            DBContext.UpdateItem(Of Owner)(OwnerInfo)
            Return True
        Catch ex As Exception
            Events.Raise(EventTypes.ExceptionError, "AccessManagement.Owner.UpdateOwner", ex.ToString)
            Throw
        End Try
    End Function

    Public Function DeleteOwner(ByVal OwnerId As Integer) As Boolean
        ' Attempt to delete any roles assigned to this owner
        Try
            ' One filter, Owner equals OwnerId, is built once and reused for both the role lookup
            ' and the role group lookup. An owner with neither gives empty lists, so both loops do
            ' nothing.
            Dim f As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("Owner", IListFilter.CompareType.Equals, OwnerId))
            Dim RoleList As IEnumerable(Of IRole) = RoleManagement.ListRoles(, f)
            For Each role As IRole In RoleList
                RoleManagement.DeleteRole(role.Id)
            Next
            ' Role groups are removed after roles, and both are removed before the owner, so the
            ' owner row is deleted last.
            Dim RoleGroupList As IEnumerable(Of IRoleGroup) = RoleGroupManagement.ListRoleGroups(, f)
            For Each rolegroup As IRoleGroup In RoleGroupList
                RoleGroupManagement.DeleteRoleGroup(rolegroup.Id)
            Next
            ' Anything deleted before a failing step stays deleted, because the exception is
            ' logged and rethrown without undoing earlier calls. Unlike DeleteLocation, failures
            ' here reach the caller.
            DBContext.DeleteItem(Of Objects.Owner)(OwnerId.ToString)
            Return True
        Catch ex As Exception
            Events.Raise(EventTypes.ExceptionError, "AccessManagement.Owner.DeleteOwner", ex.ToString)
            Throw
        End Try
    End Function

    Public Function ListOwners(Optional ByVal SortFields As List(Of Interfaces.ISortCriteria) = Nothing, Optional ByVal ListFilter As FilterItem = Nothing, Optional ByVal MaximumRows As Integer = 0, Optional ByVal StartRowIndex As Integer = 0) As IEnumerable(Of Owner)
        Try
            Return DBContext.ListItems(Of Owner)(SortFields, ListFilter, , MaximumRows, StartRowIndex)
        Catch ex As Exception
            Events.Raise(EventTypes.ExceptionError, "AccessManagement.Owner.ListOwners", ex.ToString)
            Throw
        End Try
    End Function
End Module
