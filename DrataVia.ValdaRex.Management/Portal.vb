' Manages portal records together with what belongs to them: an owner entry, an optional Admin
' role, subportal and app-data folders, and a Home area that becomes the root area. Reads by id or
' alias go through the cache first and fall back to DBContext. Create builds the parts in a fixed
' order and calls Delete to undo them if a later step fails. Delete removes areas, folders, owner
' and record in turn. When the Trial constant is nonzero, Create, Update and Delete return without
' changing anything.
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.DataMapper
Imports DrataVia.Monitoring
Imports DrataVia.Library.Miscellaneous
Imports DrataVia.DataMapper.Expressions
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.AccessManagement

''' <summary>
''' Portal records are cached under two keys, "VALDAREX" &amp; Id and "PORALIAS_" &amp; Alias. Code
''' that changes or removes a portal has to drop the matching entries so stale copies are not
''' served.
''' </summary>
Public Class Portal

#Region " Public methods "

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets portal path by id (virtual)
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetPath(ByVal PortalId As Integer) As String

        Dim _path As String
        Dim _portal As ValueObjects.Portal = GetInfo(PortalId)

        _path = Settings.AppSettings.Paths.SubPortal & _portal.Folder
        ' The trailing slash is added before double slashes are collapsed, so a SubPortal ending
        ' in / joined with a Folder starting with / still gets one separator. For example,
        ' /Portals/ plus /shop gives /Portals//shop/, which becomes /Portals/shop/.
        If Not _path.EndsWith("/") Then
            _path &= "/"
        End If
        _path = _path.Replace("//", "/")
        Return _path

    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets phisycal path to Subportal folder
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetPhysicalPath(ByVal PortalId As Integer) As String

        Dim _path As String

        ' Maps the virtual path from GetPath, and the folder is then created on every call before
        ' the path is returned.
        _path = Library.Folders.GetPhysicalPath(GetPath(PortalId))

        ' Fix for folder permissions defined into config file
        Library.Folders.Create(_path)

        Return _path

    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets a portal info
    ''' </summary>
    ''' <param name="Id">PortalId</param>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetInfo(ByVal Id As Integer) As ValueObjects.Portal

        Dim _portal As ValueObjects.Portal

        Try

            ' A cached entry whose Id is 0 is treated as a miss and reloaded from the database.
            _portal = CType(Library.CacheManagement.GetFromCache("VALDAREX" & Id), ValueObjects.Portal)
            If _portal Is Nothing OrElse _portal.Id = 0 Then
                _portal = DBContext.GetItem(Of ValueObjects.Portal)(Id)
                If _portal Is Nothing Then
                    ' An unknown id yields an empty Portal instead of Nothing, so callers such as
                    ' GetPath and GetURL can still read its fields.
                    _portal = New ValueObjects.Portal
                End If
                ' The Integer Id converts to Boolean, true for any nonzero value, so only portals
                ' actually found are cached. Unknown ids query the database on every call.
                If _portal.Id Then
                    Library.CacheManagement.SaveToCache("VALDAREX" & Id, _portal)
                End If
            End If
            Return _portal

        Catch ex As Exception
            Events.Raise(DrataVia.Monitoring.EventTypes.EventError, "Management.Portal.GetInfo", ex.ToString, EventCodes.PortalManagement_GenericError, ex)
            ' Nothing comes back only after an exception, which is distinct from the empty Portal
            ' returned for an unknown id.
            Return Nothing
        End Try

    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Deletes a portal
    ''' </summary>
    ''' <param name="Id">PortalId</param>
    ''' -----------------------------------------------------------------------------
    Public Shared Function Delete(ByVal Id As Integer) As Boolean
#If Trial = 0 Then
        ' The steps run in a fixed order and are not undone on failure. If an exception occurs
        ' after the area loop, those areas stay deleted while the portal record remains, and False
        ' is returned.
        Try
            Dim _portal As ValueObjects.Portal
            Dim _Idx As Int16

            ' Gets portal info
            _portal = DBContext.GetItem(Of ValueObjects.Portal)(Id, Nothing, New List(Of String)(New String() {"Areas(0).Name"}))

            ' Remove Portal alias from Cache 
            Library.CacheManagement.RemoveFromCache("PORALIAS_" & _portal.Alias)

            'Delete pages
            For _Idx = 0 To _portal.Areas.Count - 1
                ' One Area.Delete call per item of the loaded Areas collection, all done before
                ' the folders, owner and record are removed.
                Area.Delete(_portal.Areas.Item(_Idx).Id)
            Next

            ' Delete folders
            If Find("Folder", _portal.Folder).Count < 2 Then
                ' Find still sees this portal, because its record is deleted only later. A count
                ' below 2 therefore means no other portal uses the same Folder, and two portals
                ' sharing shop/ give 2 and keep both folders. A failed Find returns an empty list,
                ' which also passes this test.
                Library.Folders.Delete(Library.Folders.GetPhysicalPath(Settings.AppSettings.Paths.SubPortal & _portal.Folder))
                Library.Folders.Delete(Library.Folders.GetPhysicalPath(Settings.AppSettings.Paths.AppData & _portal.Folder))
            End If

            ' Remove Portal item as Owner
            OwnerManager.DeleteOwner(_portal.Id)

            ' Remove Portal Info from DB
            DBContext.DeleteItem(Of ValueObjects.Portal)(_portal)

            ' Remove Portal Item from Cache 
            Library.CacheManagement.RemoveFromCache("VALDAREX" & Id)

            Events.Raise(DrataVia.Monitoring.EventTypes.Event_Audit, "Management.Portal.Delete", "Portal : " & _portal.Name & " Id : " & _portal.Id, EventCodes.PortalManagement_GenericError)
            Return True

        Catch ex As Exception
            Events.Raise(DrataVia.Monitoring.EventTypes.EventError, "Management.Portal.Delete", ex.ToString, EventCodes.PortalManagement_GenericError, ex)
            Return False
        End Try
#Else
        ' With Trial nonzero nothing is removed, yet True is returned.
        Return True
#End If

    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Find
    ''' </summary>
    ''' <param name="PropertyName">The name of the property to be searched</param>
    ''' <param name="PropertyValue">The value of the property to be searched</param>
    ''' -----------------------------------------------------------------------------
    Public Shared Function Find(ByVal PropertyName As String, ByVal PropertyValue As Object) As ArrayList

        Try
            ' Exact-equality search on the given property name, sorted by Name. A query error is
            ' logged and yields an empty list with Count 0.
            Return New ArrayList(DBContext.ListItems(Of ValueObjects.Portal)( _
                    Sort.CreateSortList("Name", True), _
                    Filter.CreateFilter(Expressions.CreateFilter(PropertyName, IListFilter.CompareType.Equal, PropertyValue))))

        Catch ex As Exception
            Events.Raise(DrataVia.Monitoring.EventTypes.EventError, "Management.Portal.Find", ex.ToString, EventCodes.PortalManagement_GenericError, ex)
            Return New ArrayList
        End Try

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Retrieve a list of portals
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Shared Function List(Optional ByVal SortFields As IList = Nothing, Optional ByVal ListFilters As IList = Nothing) As ArrayList

        Try
            Dim _Filter As FilterItem = Nothing
            If Not ListFilters Is Nothing Then
                ' As in Modules.List, the first FilterItem takes every later one into its
                ' AndFilter. An empty non-null list throws at Item(0) and ends as an empty result.
                _Filter = CType(ListFilters.Item(0), FilterItem)
                For _item As Integer = 1 To ListFilters.Count - 1
                    _Filter.AndFilter.Add(CType(ListFilters.Item(_item), FilterItem))
                Next
            End If
            Return New ArrayList(DBContext.ListItems(Of ValueObjects.Portal)(SortFields, _Filter))
        Catch ex As Exception
            Events.Raise(DrataVia.Monitoring.EventTypes.EventError, "Management.Portal.List", ex.ToString, EventCodes.PortalManagement_GenericError, ex)
            Return New ArrayList
        End Try

    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Creates a new portal
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Shared Function Create(ByRef PortalInfo As ValueObjects.Portal, ByVal CreateAdminRole As Boolean, Optional ByVal TemplateFile As String = "", Optional ByRef DuplicateItem As Boolean = False, Optional ByVal AdminUserId As Integer = 0) As Integer

#If Trial = 0 Then
        Dim _Users As List(Of Integer)
        Dim _AdminRole As Integer
        Dim _area As ValueObjects.Area
        Dim _NewId As Integer = 0

        Try

            ' A duplicate alias is reported through DuplicateItem, with 0 returned and nothing
            ' stored or logged. GetPortalbyAlias has no Catch, so a lookup error falls to the
            ' Catch below.
            If Not GetPortalbyAlias(PortalInfo.Alias) Is Nothing Then
                DuplicateItem = True
                Return 0
            End If

            ' Stored folders end in /, so shop becomes shop/. The folder paths below and in Delete
            ' are built by plain concatenation.
            If Not PortalInfo.Folder.EndsWith("/") Then
                PortalInfo.Folder &= "/"
            End If

            ' Create the portal as owner
            DBContext.AddItem(PortalInfo)

            ' AddItem is relied on to fill the new Id. The Id is copied to _NewId right away so
            ' the Catch can roll back even after PortalInfo is replaced later.
            If PortalInfo.Id = 0 Then
                Throw New Exception("Error on saving Portal Info.")
            End If
            _NewId = PortalInfo.Id

            ' The portal's own id serves as the owner id, which the Admin role uses as its Owner
            ' and which Delete later removes.
            OwnerManager.AddOwner(New Objects.Owner With {.Id = PortalInfo.Id, .Name = PortalInfo.Name})

            ' CreateAdminRole
            If CreateAdminRole Then
                ' Create a role and add the user as a member
                Dim _role As Objects.Interfaces.IRole = AccessManagement.RoleManager.RoleManagement.GetObject
                _role.Enabled = True
                _role.Name = "Admin"
                _role.Owner = PortalInfo.Id
                _role.SystemRole = True
                _role.WinRole = False
                ' AddRole returns the new role id. A result of 0 means failure and leads to the
                ' rollback in the Catch.
                _AdminRole = AccessManagement.RoleManager.RoleManagement.AddRole(_role)
                If _AdminRole = 0 Then
                    Throw New Exception("Error on creating role")
                End If
                ' Add the user to the role
                _Users = New List(Of Integer)
                ' An explicit AdminUserId wins; with 0, the current user becomes the role's only
                ' member.
                If AdminUserId <> 0 Then
                    _Users.Add(AdminUserId)
                Else
                    _Users.Add(Settings.CurrentUser.Id)
                End If
                AccessManagement.RoleManager.RoleManagement.AppendUsersToRole(_AdminRole, _Users)

                ' Sets admin Role
                PortalInfo.AdminId = _AdminRole

                ' Update item
                DBContext.UpdateItem(PortalInfo)
            End If

            ' Creates the same SubPortal and AppData folder pair that Delete removes.
            Library.Folders.Create(Library.Folders.GetPhysicalPath(Settings.AppSettings.Paths.SubPortal & PortalInfo.Folder))
            Library.Folders.Create(Library.Folders.GetPhysicalPath(Settings.AppSettings.Paths.AppData & PortalInfo.Folder))

            ' Create Home area (page)
            _area = New ValueObjects.Area
            With _area

                ' The Home area copies the portal's AdminId and Readers. When CreateAdminRole is
                ' False, AdminId is whatever the caller set.
                .AdminId = PortalInfo.AdminId
                .Folder = "" ' Home has no folder
                .HomePageId = 0 ' Home has no homepage
                .Name = "Home"
                .Alias = "Home"
                .Portal = PortalInfo
                .Readers = PortalInfo.Readers
                .SystemArea = True
                .TemplateFile = TemplateFile

                ' Area.Create returns 0 on failure; otherwise _area.Id is read below as the
                ' portal's RootAreaId.
                If Area.Create(_area) = 0 Then
                    Throw New Exception("Error creating Home Area")
                End If

                ' Updates root area
                PortalInfo = DBContext.GetItem(Of ValueObjects.Portal)(PortalInfo.Id)
                ' PortalInfo is reloaded before RootAreaId is set. Because it is ByRef, the
                ' caller's variable ends up holding this reloaded object.
                PortalInfo.RootAreaId = _area.Id
                DBContext.UpdateItem(PortalInfo)

            End With

            Events.Raise(DrataVia.Monitoring.EventTypes.Event_Audit, "Management.Portal.Create", "Portal : " & PortalInfo.Name & " Id : " & PortalInfo.Id, EventCodes.PortalManagement_GenericError)

            Return PortalInfo.Id

        Catch ex As Exception
            Events.Raise(DrataVia.Monitoring.EventTypes.EventError, "Management.Portal.Create", ex.ToString, EventCodes.PortalManagement_GenericError, ex)
            ' Remove what was stored before the failure so the alias can be used again.
            If _NewId <> 0 Then
                Delete(_NewId)
            End If
            ' Nothing converts to 0, the same value as a duplicate alias, so only DuplicateItem
            ' tells the two apart.
            Return Nothing
        End Try
#Else
        ' With Trial nonzero no portal is created and 0 is returned.
        Return Nothing
#End If
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets a portal by its access path
    ''' </summary>
    ''' <returns>Portal retrieved or nothing if the portal does not exists</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetPortalbyAlias(ByVal PortalAlias As String) As ValueObjects.Portal

        ' There is no Try here, so database errors reach the caller.
        Dim _PortalKey As String = "PORALIAS_" & PortalAlias
        Dim _portal As ValueObjects.Portal
        Dim _PortalList As IEnumerable(Of ValueObjects.Portal)

        ' A cache hit returns the stored object itself. Misses are not cached, so an unknown alias
        ' queries the database every time.
        _portal = CType(Library.CacheManagement.GetFromCache(_PortalKey), ValueObjects.Portal)
        If Not _portal Is Nothing Then
            Return _portal
        Else
            _PortalList = DBContext.ListItems(Of ValueObjects.Portal)( _
                    Nothing, _
                    Filter.CreateFilter(Expressions.CreateFilter("Alias", IListFilter.CompareType.Equal, PortalAlias)))
            If _PortalList.Count = 0 Then
                Return Nothing
            Else
                ' If several portals share an alias, only the first returned is cached and used.
                _portal = _PortalList.ElementAtOrDefault(0)
                Library.CacheManagement.SaveToCache(_PortalKey, _portal)
                Return _portal
            End If
        End If

    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Updates a portal
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Shared Function Update(ByRef PortalInfo As ValueObjects.Portal, Optional ByRef DuplicateItem As Boolean = False) As Boolean

#If Trial = 0 Then
        Dim _OrigPortal As ValueObjects.Portal

        Try
            ' get original portal
            _OrigPortal = DBContext.GetItem(Of ValueObjects.Portal)(PortalInfo.Id)
            

            ' Checks if the alias has been changed

            If _OrigPortal.Alias <> PortalInfo.Alias Then
                ' if the alias has been changed, check if not exists another portal with the alias set
                Library.CacheManagement.RemoveFromCache("PORALIAS_" & _OrigPortal.Alias)
                ' On a clash, DuplicateItem is set and False returned before anything is saved.
                ' The old alias entry has already left the cache and is simply reloaded on next
                ' use.
                If Not GetPortalbyAlias(PortalInfo.Alias) Is Nothing Then
                    DuplicateItem = True
                    Return False
                End If
            End If

            ' Checks if admin and readers changed
            If _OrigPortal.Readers <> PortalInfo.Readers OrElse _OrigPortal.AdminId <> PortalInfo.AdminId Then
                ' Update the home area
                Dim _area As ValueObjects.Area = Area.GetInfo(_OrigPortal.RootAreaId)
                ' Only the root Home area takes the new Readers and AdminId; this method touches
                ' no other area.
                _area.Readers = PortalInfo.Readers
                _area.AdminId = PortalInfo.AdminId
                Area.Update(_area)
            End If

            ' Folder and RootAreaId always come from the stored record, so Update cannot move a
            ' portal's folders or change its Home area, whatever the caller passes.
            PortalInfo.Folder = _OrigPortal.Folder
            PortalInfo.RootAreaId = _OrigPortal.RootAreaId

            DBContext.UpdateItem(PortalInfo)

            ' Sync portal cache
            Library.CacheManagement.RemoveFromCache("VALDAREX" & PortalInfo.Id)
            Library.CacheManagement.RemoveFromCache("PORALIAS_" & PortalInfo.Alias)

            ' Both the id and the current alias cache keys are cleared here. The old alias key was
            ' dropped above when the alias changed.
            Events.Raise(DrataVia.Monitoring.EventTypes.Event_Audit, "Management.Portal.Update", "Portal : " & PortalInfo.Name & " Id : " & PortalInfo.Id, EventCodes.PortalManagement_GenericError)

            Return True

        Catch ex As Exception
            Events.Raise(DrataVia.Monitoring.EventTypes.EventError, "Management.Portal.Update", ex.ToString, EventCodes.PortalManagement_GenericError, ex)
            Return False
        End Try
#Else
        ' With Trial nonzero nothing is saved, yet True is returned.
        Return True
#End If

    End Function

#End Region

#Region " Extended methods "

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets portal URL
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetURL(ByVal PortalId As Integer) As String

        Dim _Portal As ValueObjects.Portal = GetInfo(PortalId)
        ' SiteURL is joined to the alias without adding a separator, so alias shop gives SiteURL
        ' followed by shop/default.ashx. For an unknown id, the empty Portal from GetInfo supplies
        ' the alias.
        Return Settings.Request.SiteURL & _Portal.Alias & "/default.ashx"

    End Function
#End Region

End Class
