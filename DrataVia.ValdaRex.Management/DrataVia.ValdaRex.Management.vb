' Static management helpers for portal areas and containers that load, cache, list, create, update
' and delete their records through DataMapper's DBContext. They also derive an area's web, data,
' physical and URL paths. An area is cached under two keys, "WFAREA" plus its id and "AREALIAS_"
' plus portal id and alias. Create, Update and Delete remove these keys so that later reads reload
' from the database. Every path and URL helper starts from GetInfo, which is why GetInfo loads the
' parent portal before it caches an area. The lookup, list and write methods catch exceptions,
' raise a monitoring event and return Nothing, 0, False or an empty list instead of throwing.
Imports System.Web
Imports DrataVia.DataMapper
Imports PortalCfg = DrataVia.ValdaRex.ValueObjects

Public Class Area

    ''' <summary>
    ''' Builds the web-relative folder as SubPortal root, portal folder, "/" and trimmed area
    ''' folder, then forces a trailing slash and collapses doubled slashes. For example, "/sub/" +
    ''' "p1/" + "/" + "news " gives "/sub/p1//news", then "/sub/p1//news/", then "/sub/p1/news/".
    ''' The id must resolve, because GetInfo returns Nothing for 0 or on error and the member access
    ''' would then throw.
    ''' </summary>
    Public Shared Function GetPath(AreaId As Integer) As String

        Dim auxArea As PortalCfg.Area = GetInfo(AreaId)

        Dim auxRet As String = Settings.AppSettings.Paths.SubPortal & auxArea.Portal.Folder & "/" & auxArea.Folder.Trim

        If Not auxRet.EndsWith("/") Then
            auxRet = auxRet & "/"
        End If

        auxRet = auxRet.Replace("//", "/")

        Return auxRet
    End Function

    Public Shared Function GetDataPath(AreaId As Integer) As String
        ' Each missing piece adds a message here, and a non-empty EventDetail later switches the
        ' result to the configured fallback path.
        Dim EventDetail As String = String.Empty
        Dim auxArea As PortalCfg.Area = GetInfo(AreaId)
        If IsNothing(auxArea) Then
            EventDetail &= String.Format("GetDataPath auxArea is null. Param AreaId = [{0}] -- ", AreaId)
        Else
            If IsNothing(auxArea.Portal) Then
                EventDetail &= String.Format("GetDataPath auxArea.Portal is null. Param AreaId = [{0}] -- ", AreaId)
            End If
            If (auxArea.Folder Is Nothing) Then
                EventDetail &= String.Format("GetDataPath auxArea.Folder is null. Param AreaId = [{0}] -- ", AreaId)
            End If
        End If

        ' A non-blank "WFTools.AppDataPath" setting takes precedence, and the AppData path from
        ' site settings is used only when an HTTP context with an Application object exists.
        Dim appDataPath As String = Library.Settings.GetSetting(Of String)("WFTools.AppDataPath", String.Empty)
        If String.IsNullOrWhiteSpace(appDataPath) AndAlso Not HttpContext.Current Is Nothing AndAlso Not HttpContext.Current.Application Is Nothing Then
            appDataPath = Settings.AppSettings.Paths.AppData
        End If
        ' The If operator evaluates only the chosen branch, so a missing area or portal never
        ' reaches the member accesses. If a later segment is rooted, Path.Combine drops the
        ' segments before it.
        Dim auxRet As String = If(String.IsNullOrWhiteSpace(EventDetail), System.IO.Path.Combine(appDataPath, auxArea.Portal.Folder, auxArea.Folder.Trim), String.Empty)
        If String.IsNullOrWhiteSpace(auxRet) Then
            EventDetail &= String.Format("GetDataPath auxRet-Path.Combine is null or white space. Param AreaId = [{0}] -- ", AreaId)
        Else
            ' Path.Combine produces OS separators, so these are turned into forward slashes. For
            ' example, "C:\data", "p1" and "news" become "C:/data/p1/news/".
            auxRet = auxRet.Replace("\", "/")
            If Not auxRet.EndsWith("/") Then
                auxRet &= "/"
            End If
        End If
        If Not String.IsNullOrWhiteSpace(EventDetail) Then
            ' On any problem, the result becomes the "WFTools.AppDataPortalAreaPath" setting,
            ' which can itself be empty, and one warning is raised with all collected details.
            auxRet = Library.Settings.GetSetting(Of String)("WFTools.AppDataPortalAreaPath", String.Empty)
            If String.IsNullOrWhiteSpace(auxRet) Then
                EventDetail &= "web.config appSettings section is missing tag ""WFTools.AppDataPortalAreaPath"""
            End If
            Monitoring.Events.Raise(Monitoring.EventTypes.Warning, "Monitoring Area.GetDataPath()", EventDetail, Monitoring.EventCodes.PFMgmtArea_Monitoring, Nothing)
        End If

        Return auxRet
    End Function

    Public Shared Function GetPhysicalPath(ByVal AreaId As Integer) As String
        ' Maps the virtual path from GetPath to a physical one and passes it to
        ' Library.Folders.Create before returning it, so calling this method has a side effect.
        Dim auxRet As String = Library.Folders.GetPhysicalPath(GetPath(AreaId))
        Library.Folders.Create(auxRet)

        Return auxRet
    End Function

    Public Shared Function GetDataPhysicalPath(ByVal AreaId As Integer) As String
        Dim auxRet As String = Library.Folders.GetPhysicalPath(GetDataPath(AreaId))
        Library.Folders.Create(auxRet)

        Return auxRet
    End Function

    Public Shared Function GetInfo(ByVal Id As Integer) As PortalCfg.Area
        Try
            ' Id 0 returns Nothing at once, without a cache or database lookup.
            If Id = 0 Then
                Return Nothing
            End If

            ' serch in cache
            Dim auxArea As PortalCfg.Area = DirectCast(Library.CacheManagement.GetFromCache("WFAREA" & Id), PortalCfg.Area)

            ' A cached entry with Id 0 is treated as a miss and reloaded.
            If auxArea Is Nothing OrElse auxArea.Id = 0 Then

                ' The session belongs to this call and is destroyed in the Finally block on every
                ' path, so anything read from the entity must be loaded before that point.
                Dim auxSession = DataMapper.DBContext.CreateSession(GetType(PortalCfg.Area))
                Try
                auxArea = DataMapper.DBContext.GetItem(Of PortalCfg.Area)(Id, auxSession)
                If auxArea Is Nothing Then
                    ' An unknown id returns a new empty Area rather than Nothing, and this object
                    ' is never cached, so each later call queries the database again.
                    auxArea = New PortalCfg.Area
                    Dim auxDetail As String = String.Format("GetInfo() auxArea is nothing. Params Id = [{0}] / auxSession = [{1}]", Id, auxSession)
                    Monitoring.Events.Raise(Monitoring.EventTypes.Warning, "Monitoring Area.GetInfo()", auxDetail, Monitoring.EventCodes.PFMgmtArea_Monitoring, Nothing)
                Else
                    ' Can't save auxArea to cache until auxArea.Portal is loaded. Lazy initialization are disabled, because probably the 
                    ' auxSession is distroyed. If not, it shouldn't be distroyed.
                    Dim auxParentPortal = auxArea.Portal
                    Dim auxParentPortalFolder = auxArea.Portal.Folder
                    ' Only records with a non-zero Id are cached.
                    If auxArea.Id <> 0 Then
                        Library.CacheManagement.SaveToCache("WFAREA" & Id, auxArea)
                    End If
                End If

                Finally
                    DataMapper.DBContext.DestroySession(auxSession)
                End Try
            End If

            Return auxArea
        Catch ex As Exception
            ' Any exception, including one from the cache or the session, ends here, so callers
            ' get Nothing rather than an exception.
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "Management.Area.GetInfo", ex.ToString, Monitoring.EventCodes.PFMgmtArea_GetInfo, ex)
            Return Nothing
        End Try


    End Function

    ''' <summary>
    '''  Retrieve the area information for a given an area alias from the DB.
    ''' </summary>
    ''' <param name="PortalId">Portal Id</param>
    ''' <param name="AreaAlias">Area Alias</param>
    ''' <returns>ValdaRex.Area object.</returns>
    ''' <remarks>
    '''   <list type="bullet">
    '''     <item>Ensures that the data returned contains at most 1 Area</item>
    '''    </list>
    ''' </remarks>
    Public Shared Function GetAreabyAlias(ByVal PortalId As Integer, ByVal AreaAlias As String) As PortalCfg.Area
        ' The key combines portal id and alias exactly as passed, so the same alias in different
        ' portals is cached separately.
        Dim CacheKey = "AREALIAS_" & PortalId & "_" & AreaAlias

        Dim cachedItem = DirectCast(Library.CacheManagement.GetFromCache(CacheKey), PortalCfg.Area)
        If Not cachedItem Is Nothing Then
            Return cachedItem
        Else
            Dim MyFilter = Filter.CreateFilter(Expressions.CreateFilter("Alias", DMPAttributes.Interfaces.IListFilter.CompareType.Equal_To, AreaAlias))
            MyFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Portal.Id", DMPAttributes.Interfaces.IListFilter.CompareType.Equal_To, PortalId)))

            ' Matches are sorted on Id and the first one is taken, so several rows with the same
            ' alias in a portal resolve to a single area.
            Dim filteredList = DBContext.ListItems(Of PortalCfg.Area)(Sort.CreateSortList("Id", True), MyFilter)

            If Not filteredList.Any Then
                ' An empty result is not cached, so an alias that is not found is queried again on
                ' every call.
                Return Nothing
            Else
                ' ensures uniqueness 
                cachedItem = filteredList.ElementAt(0)
                Library.CacheManagement.SaveToCache(CacheKey, cachedItem)
                Return cachedItem
            End If
        End If
    End Function

    Public Shared Function Delete(ByVal Id As Integer) As Boolean
        Try
            'load area data
            Dim auxArea As PortalCfg.Area = DataMapper.DBContext.GetItem(Of PortalCfg.Area)(Id, Nothing, New List(Of String) From {"Pages(0).Title"})
            If auxArea Is Nothing OrElse auxArea.Id = 0 Then
                ' An id that no longer exists counts as a successful delete.
                Return True
            Else
                ' The alias key is cleared before anything else, so a failure later in the method
                ' still leaves no stale alias entry.
                Library.CacheManagement.RemoveFromCache("AREALIAS_" & auxArea.Portal.Id & "_" & auxArea.Alias)

                For i As Short = 0 To auxArea.Pages.Count - 1
                    PortalPage.Delete(auxArea.Pages(i).Id)
                Next

                ' Folders are removed only when no other area in the same portal uses this
                ' folder. The count includes this area, so 1 means it is the only user.
                ' An error in FindByFolderAndPortal is rethrown, so no folder is deleted then.
                If auxArea.Folder <> "" AndAlso FindByFolderAndPortal(auxArea.Folder, auxArea.Portal.Id).Count <= 1 Then
                    ' These paths are concatenated without GetPath's normalisation, so they rely
                    ' on folder values ending in "/", which Create adds.
                    Library.Folders.Delete(Library.Folders.GetPhysicalPath(Settings.AppSettings.Paths.SubPortal & auxArea.Portal.Folder & auxArea.Folder))
                    Library.Folders.Delete(Library.Folders.GetPhysicalPath(Settings.AppSettings.Paths.AppData & auxArea.Portal.Folder & auxArea.Folder))
                End If

            End If

            ' The cache entry and the database row are removed only after the pages and folders.
            ' An exception before this point returns False, but the pages already deleted stay
            ' deleted.
            Library.CacheManagement.RemoveFromCache("WFAREA" & Id)
            DataMapper.DBContext.DeleteItem(auxArea)
            Monitoring.Events.Raise(Monitoring.EventTypes.Information, "Management.Area.Delete", "Area : " & auxArea.Name & " Id : " & auxArea.Id, Monitoring.EventCodes.PFMgmtArea_Delete, Nothing)

            Return True

        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "Management.Area.Delete", ex.ToString, Monitoring.EventCodes.PFMgmtArea_Delete, ex)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the areas of one portal whose Folder equals the given name. Unlike Find, it logs and
    ''' rethrows an error, so Delete's catch returns False before any folder is removed.
    ''' </summary>
    Private Shared Function FindByFolderAndPortal(ByVal folderName As String, ByVal portalId As Integer) As ArrayList
        Try
            Dim filterAux = Filter.CreateFilter(Expressions.CreateFilter("Folder", DMPAttributes.Interfaces.IListFilter.CompareType.Equal_To, folderName))
            filterAux.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Portal.Id", DMPAttributes.Interfaces.IListFilter.CompareType.Equal_To, portalId)))
            Dim result As ICollection = DataMapper.DBContext.ListItems(Of PortalCfg.Area)(Sort.CreateSortList("Name", True), filterAux)
            Return New ArrayList(result)

        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "Management.Area.FindByFolderAndPortal", ex.ToString, Monitoring.EventCodes.PFMgmtArea_Find, ex)

            Throw
        End Try
    End Function

    ''' <summary>
    ''' Applies one equality filter on any named property, sorted by Name. A query error returns an
    ''' empty list, which looks the same as no matches.
    ''' </summary>
    Public Shared Function Find(ByVal PropertyName As String, ByVal PropertyValue As Object) As ArrayList
        Try
            Dim filterAux = Filter.CreateFilter(Expressions.CreateFilter(PropertyName, DMPAttributes.Interfaces.IListFilter.CompareType.Equal_To, PropertyValue))
            Dim result As ICollection = DataMapper.DBContext.ListItems(Of PortalCfg.Area)(Sort.CreateSortList("Name", True), filterAux)
            Return New ArrayList(result)

        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "Management.Area.Find", ex.ToString, Monitoring.EventCodes.PFMgmtArea_Find, ex)

            Return New ArrayList
        End Try
    End Function

    Public Shared Function List(Optional ByVal SortFields As System.Collections.IList = Nothing, Optional ByVal ListFilters As System.Collections.IList = Nothing, Optional ByVal SubPortalId As Integer = 0) As ArrayList
        Try
            Dim MyListFilter As DMPAttributes.FilterItem = Nothing
            ' A non-zero SubPortalId becomes the root filter, and every item of ListFilters is
            ' then ANDed onto it.
            If SubPortalId <> 0 Then
                MyListFilter = Filter.CreateFilter(Expressions.CreateFilter("Portal.Id", DMPAttributes.Interfaces.IListFilter.CompareType.Equal_To, SubPortalId))
            End If
            If Not ListFilters Is Nothing Then
                Dim i = 0
                ' Without a portal filter, the first caller filter becomes the root and the rest
                ' are added to its AndFilter, so the caller's first filter object is changed. An
                ' empty but non-Nothing ListFilters throws on index 0 and yields an empty list.
                If MyListFilter Is Nothing Then
                    MyListFilter = DirectCast(ListFilters(0), DMPAttributes.FilterItem)
                    i = 1
                End If
                For f As Integer = i To ListFilters.Count - 1
                    MyListFilter.AndFilter.Add(DirectCast(ListFilters(f), DMPAttributes.FilterItem))
                Next f
            End If
            ' SortFields must be Nothing or a List(Of ISortCriteria). Any other IList fails the
            ' DirectCast, and the catch returns an empty list.
            Dim myList As ICollection = DataMapper.DBContext.ListItems(Of PortalCfg.Area)(DirectCast(SortFields, List(Of DataMapper.DMPAttributes.Interfaces.ISortCriteria)), MyListFilter)
            Return New ArrayList(myList)

        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "Management.Area.List", ex.ToString, Monitoring.EventCodes.PFMgmtArea_List, ex)

            Return New ArrayList
        End Try
    End Function

    Public Shared Function Create(ByRef AreaInfo As PortalCfg.Area, Optional ByRef DuplicateItem As Boolean = False) As Integer
        Try
            ' An area must have a parent portal, because both the alias check and the folder paths
            ' use it.
            If AreaInfo.Portal Is Nothing Then
                Throw New Exception("The parent subportal must be binded to the area.")
            End If
            ' Aliases are unique per portal. Note that a successful lookup here also puts the
            ' existing area into the alias cache.
            If GetAreabyAlias(AreaInfo.Portal.Id, AreaInfo.Alias) Is Nothing Then
                DataMapper.DBContext.AddItem(AreaInfo)
                ' AddItem is expected to assign the new Id, and Id 0 afterwards is treated as a
                ' failed save.
                If AreaInfo.Id = 0 Then
                    Throw New Exception("Error on saving area info")
                End If

                ' A non-blank folder gets a trailing slash so that the concatenated paths below
                ' and in Delete and Update form separate segments.
                If (Not AreaInfo.Folder.Trim = "") And Not AreaInfo.Folder.EndsWith("/") Then
                    AreaInfo.Folder &= "/"
                End If

                If Not AreaInfo.Folder = "" Then
                    Library.Folders.Create(Library.Folders.GetPhysicalPath(Settings.AppSettings.Paths.SubPortal & AreaInfo.Portal.Folder & AreaInfo.Folder))
                    Library.Folders.Create(Library.Folders.GetPhysicalPath(Settings.AppSettings.Paths.AppData & AreaInfo.Portal.Folder & AreaInfo.Folder))
                End If

                Monitoring.Events.Raise(Monitoring.EventTypes.Information, "Management.Portal.Add", "Area : " & AreaInfo.Name & " Id : " & AreaInfo.Id, Monitoring.EventCodes.PFMgmtArea_Create)

                Return AreaInfo.Id
            Else
                ' Returns 0 both for a duplicate and for an error, so callers use DuplicateItem to
                ' tell them apart. It is set only here and is never reset to False.
                DuplicateItem = True
                Return 0
            End If

        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "Management.Area.Add", ex.ToString, Monitoring.EventCodes.PFMgmtArea_Create, ex)

            Return 0
        End Try
    End Function

    Public Shared Function Update(ByRef AreaInfo As PortalCfg.Area, Optional ByRef DuplicateItem As Boolean = False) As Boolean
        Try
            ' oldInfo can come from the cache, and its Folder and Alias are the values before this
            ' update.
            Dim oldInfo As PortalCfg.Area = GetInfo(AreaInfo.Id)

            ' The duplicate check runs only when the alias changes, so keeping the same alias
            ' never conflicts with the area itself.
            If oldInfo.Alias <> AreaInfo.Alias AndAlso Not GetAreabyAlias(AreaInfo.Portal.Id, AreaInfo.Alias) Is Nothing Then
                DuplicateItem = True
                Return False
            End If

            If Not AreaInfo.Folder = oldInfo.Folder Then
                ' Both the old and new paths use the old portal's folder, so a change of portal
                ' does not move the folders to another portal.
                Dim oldFolder As String = Library.Folders.GetPhysicalPath(Settings.AppSettings.Paths.SubPortal & oldInfo.Portal.Folder & oldInfo.Folder)
                Dim newFolder As String = Library.Folders.GetPhysicalPath(Settings.AppSettings.Paths.SubPortal & oldInfo.Portal.Folder & AreaInfo.Folder)
                Library.Folders.Move(oldFolder, newFolder)
                Library.Folders.Move(Library.Folders.GetPhysicalPath(Settings.AppSettings.Paths.AppData & oldInfo.Portal.Folder & oldInfo.Folder), Library.Folders.GetPhysicalPath(Settings.AppSettings.Paths.AppData & oldInfo.Portal.Folder & AreaInfo.Folder))
                ' The database row still holds the old folder at this point, so this area counts
                ' itself, and fewer than 2 means no other area in any portal uses the folder. Only
                ' the web folder is deleted here, and the data folder is not.
                If Find("Folder", oldInfo.Folder).Count < 2 Then
                    Library.Folders.Delete(oldFolder)
                End If
            End If

            DataMapper.DBContext.UpdateItem(AreaInfo)
            Library.CacheManagement.RemoveFromCache("WFAREA" & AreaInfo.Id)
            ' The alias key is removed under the old alias. For example, renaming "news" to "info"
            ' in portal 3 clears "AREALIAS_3_news".
            Library.CacheManagement.RemoveFromCache("AREALIAS_" & AreaInfo.Portal.Id & "_" & oldInfo.Alias)

            Monitoring.Events.Raise(Monitoring.EventTypes.Information, "Management.Area.Update", "Area : " & AreaInfo.Name & " Id : " & AreaInfo.Id, Monitoring.EventCodes.PFMgmtArea_Update, Nothing)

            Return True

        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "Management.Area.Update", ex.ToString, Monitoring.EventCodes.PFMgmtArea_Update, ex)

            Return False
        End Try
    End Function

    Public Shared Function GetURL(ByVal AreaId As Integer) As String
        Dim auxArea As PortalCfg.Area = GetInfo(AreaId)

        Return Settings.Request.SiteURL & auxArea.Portal.Alias & "/" & auxArea.Alias & "/default.ashx"
    End Function
End Class

Public Class Container

    Public Shared Function GetInfo(ByVal Id As Integer) As PortalCfg.Container
        Try
            ' Unlike the area cache, any id, including 0, is looked up in the cache and the
            ' database.
            Dim CacheKey As String = "CONTINFO_" & Id
            Dim auxRow As PortalCfg.Container = DirectCast(Library.CacheManagement.GetFromCache(CacheKey), PortalCfg.Container)
            If Not auxRow Is Nothing Then
                Return auxRow
            Else
                auxRow = DataMapper.DBContext.GetItem(Of PortalCfg.Container)(Id)
                If auxRow Is Nothing Then
                    ' A missing row becomes a new empty Container that is cached too, so a later
                    ' insert with this id is not seen until Update or Delete clears the key.
                    auxRow = New PortalCfg.Container
                End If
                Library.CacheManagement.SaveToCache(CacheKey, auxRow)

                Return auxRow
            End If

        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "Management.Container.GetInfo", ex.ToString, Monitoring.EventCodes.PFMgmtContainer_GetInfo, ex)

            Return Nothing
        End Try
    End Function

    Public Shared Function Delete(ByVal Id As Integer) As Boolean
        Try

            ' The cache entry is removed first, and the row is then deleted by type and id without
            ' checking that it exists.
            Library.CacheManagement.RemoveFromCache("CONTINFO_" & Id)

            DataMapper.DBContext.DeleteItem(GetType(PortalCfg.Container), Id, "")

            Monitoring.Events.Raise(Monitoring.EventTypes.Information, "Management.Container.Delete", "Id : " & Id, Monitoring.EventCodes.PFMgmtContainer_Delete)

            Return True
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "Management.Portal.Delete", ex.ToString, Monitoring.EventCodes.PFMgmtContainer_Delete, ex)

            Return False
        End Try
    End Function

    Public Shared Function List(Optional ByVal SortFields As System.Collections.IList = Nothing, Optional ByVal ListFilters As System.Collections.IList = Nothing) As ArrayList
        Try
            Dim MyListFilter As DMPAttributes.FilterItem = Nothing
            If Not ListFilters Is Nothing Then
                ' The first filter becomes the root and the rest are ANDed onto it, which changes
                ' the caller's first filter object. A non-Nothing empty list throws and yields an
                ' empty list.
                MyListFilter = DirectCast(ListFilters(0), DMPAttributes.FilterItem)
                For f As Integer = 1 To ListFilters.Count - 1
                    MyListFilter.AndFilter.Add(DirectCast(ListFilters(f), DMPAttributes.FilterItem))
                Next
            End If

            Dim myList As ICollection = DataMapper.DBContext.ListItems(Of PortalCfg.Container)(DirectCast(SortFields, List(Of DataMapper.DMPAttributes.Interfaces.ISortCriteria)), MyListFilter)
            Return New ArrayList(myList)

        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "Management.Container.List", ex.ToString, Monitoring.EventCodes.PFMgmtContainer_List, ex)

            Return New ArrayList
        End Try
    End Function

    Public Shared Function Create(ByRef ContainerInfo As PortalCfg.Container) As Integer
        Try
            ' Creation works as an upsert keyed on Filename.
            Dim currentContainer = GetByFilename(ContainerInfo.Filename)
            If currentContainer Is Nothing Then
                DataMapper.DBContext.AddItem(ContainerInfo)
                Monitoring.Events.Raise(Monitoring.EventTypes.Information, "Management.Container.Create", "Title : " & ContainerInfo.Title & " Id : " & ContainerInfo.Id, Monitoring.EventCodes.PFMgmtContainer_Create)
            Else
                ' The existing Id is copied into the caller's object, which is passed ByRef, so
                ' Update overwrites the stored container. Update's Boolean result is ignored, so
                ' the id is returned even if that update failed.
                ContainerInfo.Id = currentContainer.Id
                Monitoring.Events.Raise(Monitoring.EventTypes.Information, "Management.Container.Create (updating existing container)", "Title : " & ContainerInfo.Title & " Id : " & ContainerInfo.Id, Monitoring.EventCodes.PFMgmtContainer_Create)
                Update(ContainerInfo)
            End If

            Return ContainerInfo.Id

        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "Management.Container.Create", ex.ToString, Monitoring.EventCodes.PFMgmtContainer_Create, ex)

            Return 0
        End Try
    End Function

    Private Shared Function GetByFilename(ByVal filename As String) As PortalCfg.Container
        Dim result As PortalCfg.Container = Nothing
        Try
            ' Matches are sorted on Id, and the first one is used when several rows share the same
            ' filename.
            Dim filteredList = DataMapper.DBContext.ListItems(Of PortalCfg.Container)(Sort.CreateSortList("Id", True), Filter.CreateFilter(Expressions.CreateFilter("Filename", DMPAttributes.Interfaces.IListFilter.CompareType.Equal_To, filename)), Nothing, 0, 0)

            If Not filteredList Is Nothing AndAlso filteredList.Count > 0 Then
                ' ensures uniqueness 
                result = filteredList.ElementAtOrDefault(0)
            End If
        Catch
        End Try

        ' Any query error is swallowed and returns Nothing, which makes Create insert a new row.
        Return result
    End Function

    Public Shared Function Update(ByRef ContainerInfo As PortalCfg.Container) As Boolean
        Try
            ' The cache key is cleared before the database write, so even a failed write forces
            ' the next GetInfo to reload.
            Library.CacheManagement.RemoveFromCache("CONTINFO_" & ContainerInfo.Id)
            DataMapper.DBContext.UpdateItem(ContainerInfo)
            Monitoring.Events.Raise(Monitoring.EventTypes.Information, "Management.Container.Update", "Title : " & ContainerInfo.Title & " Id : " & ContainerInfo.Id, Monitoring.EventCodes.PFMgmtContainer_Update)

            Return True
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "Management.Container.Update", ex.ToString, Monitoring.EventCodes.PFMgmtContainer_Update, ex)

            Return False
        End Try
    End Function

End Class
