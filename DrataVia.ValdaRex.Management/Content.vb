' Manages page contents through DBContext, in three parts. Content handles content records and
' lets the owning module clean up through IPortalModule before a record is deleted. Its nested
' Config class handles per-content configuration, which GetMetaValues reads in edit mode and which
' carries a DeleteNextPublish flag. Its nested Published class handles the published copies that
' GetMetaValues reads otherwise, caching page lists under PBCTT_<PageId>_<Area> and items under
' PBCTTITEM_<ContentId>; its write methods clear those keys first. MarkDeleteAll, UnMarkDeleteAll
' and DeleteAllMarked share a per-page PAGE<PageId>.BKP file and are meant to be used in that
' order, with one of the last two following the first. Most methods log failures through
' Events.Raise and report them as False, 0, Nothing or an empty list instead of throwing.
#Region " Namespaces "

Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.ValueObjects.RequestSettings
Imports DrataVia.ValdaRex.ValueObjects.Modules
Imports DrataVia.ValdaRex.Management.Settings

Imports DrataVia.Monitoring
Imports DrataVia.Logs
Imports DrataVia.Library
Imports DrataVia.Library.CacheManagement
Imports DrataVia.Library.GeneralFunctions
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports System.ComponentModel
Imports DMP = DrataVia.Library

#End Region

Public Class Content

#Region " Delete "

    ''' <summary><para>
    ''' Remove a Content from the database.
    ''' </para></summary>
    ''' <param name="ContentId">Integer. Id of content to be deleted.</param>
    ''' <returns>Boolean. True if content deletion is successful.</returns>
    Public Shared Function Delete(ByVal ContentId As Integer) As Boolean
        Dim oPage As System.Web.UI.Page
        Dim oPortalModule As PortalModule
        Dim confirm As Object
        Try
            ' The record is read first so that its ModuleId is known and DeleteItem below gets the
            ' full entity to remove.
            Dim oContent As ValueObjects.Content = DBContext.GetItem(Of ValueObjects.Content)(ContentId, Nothing, Nothing, CacheType.TemporaryCache)
            ' A missing record, or one with Id below 1, counts as already deleted, so ids that no
            ' longer exist (for example those passed by Config.RemoveDeleted) still give True.
            If oContent Is Nothing OrElse oContent.Id < 1 Then Return True

            ' The module definition supplies the Component path of the user control that owns this
            ' content's data. If the lookup yields Nothing, the next member access throws, and the
            ' method logs the error and returns False without deleting the row.
            oPortalModule = Modules.GetInfo(oContent.ModuleId)

            oPage = New System.Web.UI.Page()

            ' A new Page is created only to host LoadControl. The loaded control is never added to
            ' a page; it is used just to reach the module's own delete logic.
            confirm = oPage.LoadControl(AppSettings.Paths.Modules & oPortalModule.Component)

            ' The interface is matched by name. Modules whose control does not implement
            ' IPortalModule skip their own clean-up, and only the content row is deleted.
            If Not confirm.[GetType]().GetInterface("IPortalModule") Is Nothing Then
                DirectCast(confirm, IPortalModule).DeleteContent(ContentId)
            End If


            ' Delete the Content Physically on the Database

            DBContext.DeleteItem(Of ValueObjects.Content)(oContent, Nothing, False)

            ' The event is raised only after DeleteItem has returned, and it names both the
            ' content Id and the module.
            Events.Raise(EventTypes.Information, "Management.Content.Delete", "Id : " & oContent.Id & " Module : " & oPortalModule.Name, EventCodes.ValdaRex, Nothing)
            Return True
        Catch ex As Exception
            ' A failure in the module clean-up or in the row delete ends here and gives False. A
            ' failure in the module clean-up also means the row is left in the database.
            Events.Raise(EventTypes.ApplicationError, "Management.Content.Delete", ex.ToString(), EventCodes.ValdaRex, ex)
            Return False

        End Try

    End Function

#End Region

#Region " List "

    ''' <summary><para>
    ''' Gets a collection of all Contents for the specified page
    ''' </para></summary>
    ''' <param name="PageId">Page's Id on which Contents search will be based.</param>
    ''' <returns>List(of Content) or empty list(of Content) on error.</returns>
    Public Shared Function List(ByVal PageId As Integer) As List(Of ValueObjects.Content)
        Try
            Dim ContentList As IEnumerable(Of ValueObjects.Content)

            ' PageId is the only condition, so every content of the page is returned whatever its
            ' publication state.
            ContentList = DBContext.ListItems(Of ValueObjects.Content)(Nothing, Filter.CreateFilter(Expressions.CreateFilter("PageId", IListFilter.CompareType.Like, PageId, True)), Nothing, 0, 0, Nothing, True, CacheType.TemporaryCache)

            Dim returnList As New List(Of ValueObjects.Content)

            ' Put comming results on return variable
            For i As Int16 = 0 To CType(ContentList.Count - 1, Int16)
                returnList.Add(ContentList(i))
            Next

            Return returnList

        Catch ex As Exception
            Events.Raise(EventTypes.ApplicationError, "Management.Content.List", ex.ToString(), EventCodes.ValdaRex, ex)
            ' Unlike ListModules, a failure gives an empty list rather than Nothing, so callers
            ' can loop over the result without a check.
            Return New List(Of ValueObjects.Content)()
        End Try

    End Function

#End Region

#Region " ListModules "

    ''' <summary><para>
    ''' Gets a collection of all Module for a specific PortalModule
    ''' </para></summary>
    ''' <param name="moduleGuid">Object Guid used as a parameter to get the portal module info</param>
    ''' <param name="publishedOnly">Boolean to identify if the query must return only published contents.</param>
    ''' <returns>List(of Content) or Nothing on error.</returns>
    Public Shared Function ListModules(ByVal moduleGuid As String, Optional publishedOnly As Boolean = True) As List(Of ValueObjects.Content)
        Try
            Dim oPortalModule As PortalModule = Modules.GetByGuid(moduleGuid)
            ' An unknown guid gives Nothing, the same result as an error, so callers cannot tell
            ' the two apart from the return value alone.
            If oPortalModule Is Nothing Then Return Nothing

            Dim ModuleFilter As FilterItem
            ModuleFilter = Global.DrataVia.DataMapper.Filter.CreateFilter(Expressions.CreateFilter("ModuleId", IListFilter.CompareType.Like, oPortalModule.Id, True))
            ' With publishedOnly True (the default), Published = True is ANDed with the ModuleId
            ' condition. Passing False returns every content of that module.
            If publishedOnly Then
                ModuleFilter.AndFilter.Add(Global.DrataVia.DataMapper.Filter.CreateFilter(Expressions.CreateFilter("Published", IListFilter.CompareType.Like, True, True)))
            End If

            Dim ContentList As IEnumerable(Of ValueObjects.Content)

            ContentList = DBContext.ListItems(Of ValueObjects.Content)(Nothing, ModuleFilter, Nothing, 0, 0, Nothing, True, CacheType.TemporaryCache)

            Dim returnList As New List(Of ValueObjects.Content)

            ' Put comming results on return variable
            For i As Int16 = 0 To CType(ContentList.Count - 1, Int16)
                returnList.Add(ContentList(i))
            Next

            Return returnList

        Catch ex As Exception
            Events.Raise(EventTypes.ApplicationError, "Management.Content.ListModules", ex.ToString(), EventCodes.ValdaRex, ex)
            Return Nothing
        End Try

    End Function

#End Region

#Region " GetInfo "

    ''' <summary><para>
    ''' Gets information of a specific Content.
    ''' </para></summary>
    ''' <param name="Id">Integer. Id of Content on which search will be based.</param>
    ''' <returns>Content or nothing on error.</returns>
    Public Shared Function GetInfo(ByVal Id As Integer) As ValueObjects.Content

        Try
            Dim oContent As ValueObjects.Content
            ' The result of GetItem is passed on unchanged. Nothing is also returned when the
            ' lookup throws, after the error is logged.
            oContent = DBContext.GetItem(Of ValueObjects.Content)(Id, Nothing, Nothing, CacheType.TemporaryCache)

            Return oContent

        Catch ex As Exception
            Events.Raise(EventTypes.ApplicationError, "Management.Content.GetInfo", ex.ToString(), EventCodes.ValdaRex, ex)
            Return Nothing
        End Try

    End Function

#End Region

#Region " Create "

    ''' <summary><para>
    ''' Adds a new Content to the WebApp.
    ''' </para></summary>
    ''' <param name="ContentInfo">Content. Contains Info about New Content.</param>
    ''' <returns>Integer. Return a new Content Id.</returns>
    Public Shared Function Create(ByRef ContentInfo As ValueObjects.Content) As Integer
        Try
            ' The new key is read back from ContentInfo after AddItem, so AddItem must set it on
            ' the passed object.
            DBContext.AddItem(Of ValueObjects.Content)(ContentInfo, Nothing)

            ' An Id still at 0 is raised as an exception so that it is logged like any other
            ' failure; the caller then receives 0.
            If ContentInfo.Id = 0 Then Throw New Exception("Error on saving content info")

            Return ContentInfo.Id

        Catch ex As Exception
            Events.Raise(EventTypes.ApplicationError, "Management.Content.Create", ex.ToString(), EventCodes.ValdaRex, ex)
            Return 0
        End Try
    End Function

#End Region

#Region " Update "

    ''' <summary><para>
    ''' Updates Content information.
    ''' </para></summary>
    ''' <param name="ContentInfo">Content. Contains content information to be updated.</param>
    ''' <returns>Boolean. True when content info is successfully updated.</returns>
    Public Shared Function Update(ByRef ContentInfo As ValueObjects.Content) As Boolean
        Try
            DBContext.UpdateItem(Of ValueObjects.Content)(ContentInfo, Nothing)
            ' True means only that UpdateItem returned without throwing.
            Return True
        Catch ex As Exception
            Events.Raise(EventTypes.ApplicationError, "Management.Content.Update", ex.ToString(), EventCodes.ValdaRex, ex)
            Return False

        End Try
    End Function

#End Region

#Region " GetMetaValues "

#End Region

#Region " Configuration "

    ''' <summary>
    ''' In edit mode, on the ContentSettings action or on the Edit action, meta values come from the
    ''' configuration record. In all other requests they come from the published copy, so normal
    ''' viewing reads what was last published.
    ''' </summary>
    Public Shared Function GetMetaValues(ByVal ContentId As Integer) As Hashtable

        If (DrataVia.ValdaRex.Management.Settings.Request.IsEditMode OrElse DrataVia.ValdaRex.Management.Settings.Request.Action = RequestAction.ContentSettings) OrElse DrataVia.ValdaRex.Management.Settings.Request.Action = RequestAction.Edit Then
            ' Get Info for Content
            Dim oContentInfo As ContentConfig = Config.GetInfo(ContentId)

            ' Check
            If oContentInfo Is Nothing Then
                ' A missing record or an empty MetaValues string gives a new empty Hashtable
                ' instead of Nothing.
                Return New Hashtable()
            ElseIf oContentInfo.MetaValues = "" Then
                Return New Hashtable()
            Else
                ' MetaValues holds a Hashtable serialized as a string in binary mode. It is
                ' restored with the same SettingsSerializeAs.Binary mode that MarkDeleteAll uses
                ' when it writes its backup.
                Return DirectCast(DMP.Objects.GetObjectFromString(GetType(Hashtable), System.Configuration.SettingsSerializeAs.Binary, oContentInfo.MetaValues), Hashtable)
            End If

        Else

            ' Get Published Contents
            Dim oContentInfo As PublishedContent = Global.DrataVia.ValdaRex.Management.Content.Published.GetInfo(ContentId)

            ' Check
            If oContentInfo Is Nothing Then
                Return New Hashtable()
            ElseIf oContentInfo.MetaValues = "" Then
                Return New Hashtable()
            Else
                Return DirectCast(DMP.Objects.GetObjectFromString(GetType(Hashtable), System.Configuration.SettingsSerializeAs.Binary, oContentInfo.MetaValues), Hashtable)
            End If

        End If

    End Function

    ''' <summary>
    ''' Manages ContentConfig rows. In this file they are looked up by ContentId, and their
    ''' DeleteNextPublish flag is excluded by List and acted on by RemoveDeleted.
    ''' </summary>
    Public Class Config

#Region " List "

        Public Shared Function List(ByVal PageId As Integer, Optional ByVal Area As String = "") As List(Of ContentConfig)
            Try
                Dim ContentList As IEnumerable(Of ContentConfig)

                ' DeleteNextPublish = False is always a condition. Contents flagged for removal
                ' therefore drop out of this list while they remain in the database until
                ' RemoveDeleted runs.
                Dim oFilter As FilterItem = Global.DrataVia.DataMapper.Filter.CreateFilter(Expressions.CreateFilter("DeleteNextPublish", IListFilter.CompareType.Like, False, True))
                If Area.Trim() <> "" Then
                    oFilter.AndFilter.Add(Global.DrataVia.DataMapper.Filter.CreateFilter(Expressions.CreateFilter("ContentArea", IListFilter.CompareType.Like, Area, True)))
                End If
                ' The page is reached through the related ContentInfo, so the filter uses the
                ' dotted path ContentInfo.PageId.
                oFilter.AndFilter.Add(Global.DrataVia.DataMapper.Filter.CreateFilter(Expressions.CreateFilter("ContentInfo.PageId", IListFilter.CompareType.Like, PageId, True)))

                ' The result is sorted by Order so that it follows the configured placement of
                ' contents on the page.
                ContentList = DBContext.ListItems(Of ContentConfig)(Sort.CreateSortList("Order", True), oFilter, Nothing, 0, 0, Nothing, True, CacheType.TemporaryCache)

                Dim returnList As New List(Of ContentConfig)

                ' Put comming results on return variable
                For i As Int16 = 0 To CType(ContentList.Count - 1, Int16)
                    returnList.Add(ContentList(i))
                Next

                Return returnList

            Catch ex As Exception
                Events.Raise(EventTypes.ApplicationError, "Management.Content.Config.List", ex.ToString(), EventCodes.ValdaRex, ex)
                Return New List(Of ContentConfig)()
            End Try

        End Function

#End Region

#Region " RemoveDeleted "

        Public Shared Function RemoveDeleted(ByVal PageId As Integer) As Boolean
            Try
                Dim ContentList As IEnumerable(Of ContentConfig)

                ' This filter is the reverse of the one in List: only rows flagged
                ' DeleteNextPublish, limited to this page.
                Dim oFilter As FilterItem = Global.DrataVia.DataMapper.Filter.CreateFilter(Expressions.CreateFilter("DeleteNextPublish", IListFilter.CompareType.Like, True, True))
                oFilter.AndFilter.Add(Global.DrataVia.DataMapper.Filter.CreateFilter(Expressions.CreateFilter("ContentInfo.PageId", IListFilter.CompareType.Like, PageId, True)))

                ContentList = DBContext.ListItems(Of ContentConfig)(Nothing, oFilter, Nothing, 0, 0, Nothing, True, CacheType.TemporaryCache)

                If Not ContentList Is Nothing Then
                    For i As Int16 = 0 To CType(ContentList.Count - 1, Int16)
                        ' Content.Delete removes the Content row and lets the module clean up. Its
                        ' result is not checked, so this method returns True even when some of
                        ' those deletes fail.
                        Content.Delete(ContentList(i).ContentId)
                    Next i
                End If

                Return True
            Catch ex As Exception
                Events.Raise(EventTypes.ApplicationError, "Management.Content.Config.RemoveDeleted", ex.ToString(), EventCodes.ValdaRex, ex)
                Return False
            End Try

        End Function

#End Region

#Region " Delete "

        Public Shared Function Delete(ByVal ContentId As Integer) As Boolean
            Try
                ' The configuration is fetched by ContentId and handed to DeleteItem. The Content
                ' row itself is left in place.
                DBContext.DeleteItem(Of ContentConfig)(Content.Config.GetInfo(ContentId), Nothing, False)
                Return True

            Catch ex As Exception
                Events.Raise(EventTypes.ApplicationError, "Management.ContentConfig.Delete", ex.ToString(), EventCodes.ValdaRex, ex)
                Return False

            End Try

        End Function
#End Region

#Region " GetInfo "
        Public Shared Function GetInfo(ByVal Id As Integer) As ContentConfig
            Try
                ' Callers in this file pass a ContentId as Id, which matches Create returning
                ' ContentInfo.ContentId.
                Return DBContext.GetItem(Of ContentConfig)(Id, Nothing, Nothing, CacheType.TemporaryCache)
            Catch ex As Exception
                Events.Raise(EventTypes.ApplicationError, "Management.Modules.Config.GetInfo", ex.ToString(), EventCodes.ValdaRex, ex)
                Return Nothing
            End Try

        End Function
#End Region

#Region " Create "

        Public Shared Function Create(ByRef ContentInfo As ContentConfig) As Integer
            Try
                DBContext.AddItem(Of ContentConfig)(ContentInfo, Nothing)
                ' The value returned is the ContentId already set on the passed object, not a key
                ' produced by AddItem.
                Return ContentInfo.ContentId
            Catch ex As Exception
                Events.Raise(EventTypes.ApplicationError, "Management.Content.Config.Create", ex.ToString(), EventCodes.ValdaRex, ex)
                Return 0
            End Try

        End Function

#End Region

#Region " Update "

        Public Shared Function Update(ByRef ContentInfo As ContentConfig) As Boolean
            Try
                DBContext.UpdateItem(Of ContentConfig)(ContentInfo, Nothing)
                Return True

            Catch ex As Exception
                Events.Raise(EventTypes.ApplicationError, "Management.Content.Config.Update", ex.ToString(), EventCodes.ValdaRex, ex)
                Return False
            End Try

        End Function

#End Region

    End Class

#End Region

#Region " Published "

    ''' <summary>
    ''' Manages PublishedContent rows, the copies GetMetaValues reads outside edit mode. Page lists
    ''' and single items are kept in CacheManagement.
    ''' </summary>
    Public Class Published

#Region " List "

        ''' <summary><para>
        ''' Gets a collection of all Published Contents in a selected Area
        ''' </para></summary>
        ''' <param name="PageId">Page's Id on which Contents search will be based.</param>
        ''' <param name="UseCache">Indicate if a Cache will be used.</param>
        ''' <param name="Area">Default = "". Area's name on which Contents search will be based.</param>
        ''' <returns>List(of PublishedContent) or empty list(of PublishedContent) on error.</returns>
        Public Shared Function List(ByVal PageId As Integer, ByVal UseCache As Boolean, Optional ByVal Area As String = "") As List(Of PublishedContent)
            Try
                Dim CacheKey As String = String.Empty

                If UseCache Then

                    ' For example, PageId 12 with Area "Left" gives PBCTT_12_Left. With Area "" it
                    ' gives PBCTT_12_, the page-wide key that every write method also clears.
                    CacheKey = "PBCTT_" & PageId & "_" & Area

                    Dim oContents As List(Of PublishedContent) = DirectCast(CacheManagement.GetFromCache(CacheKey), List(Of PublishedContent))

                    If Not oContents Is Nothing Then
                        ' A cache hit skips the database query entirely.
                        Return oContents
                    End If

                End If


                Dim ContentList As IEnumerable(Of PublishedContent)

                Dim returnList As New List(Of PublishedContent)

                ' Unlike Config.List, PageId is matched directly here and there is no
                ' DeleteNextPublish condition.
                Dim oFilter As FilterItem = Global.DrataVia.DataMapper.Filter.CreateFilter(Expressions.CreateFilter("PageId", IListFilter.CompareType.Like, PageId, True))
                If Area.Trim() <> "" Then
                    oFilter.AndFilter.Add(Global.DrataVia.DataMapper.Filter.CreateFilter(Expressions.CreateFilter("ContentArea", IListFilter.CompareType.Like, Area, True)))
                End If

                ContentList = DBContext.ListItems(Of PublishedContent)(Global.DrataVia.DataMapper.Sort.CreateSortList("Order", True), oFilter, Nothing, 0, 0, Nothing, True, CacheType.TemporaryCache)

                ' Put comming results on return variable
                For i As Int16 = 0 To CType(ContentList.Count - 1, Int16)
                    returnList.Add(ContentList(i))
                Next

                If UseCache Then
                    ' The list is cached even when it is empty, so a page with no published
                    ' content is not queried again until a write or ClearCache removes the key.
                    CacheManagement.SaveToCache(CacheKey, returnList)
                End If

                Return returnList

            Catch ex As Exception
                Events.Raise(EventTypes.ApplicationError, "Management.Content.Config.List", ex.ToString(), EventCodes.ValdaRex, ex)
                Return New List(Of PublishedContent)()
            End Try

        End Function

#End Region

        ''' <summary>
        ''' Takes a snapshot and then deletes. The published list is read straight from the database
        ''' (UseCache False) and written, binary-serialized, to PAGE&lt;PageID&gt;.BKP under
        ''' AppDataPhysical; then every published row of the page is deleted.
        ''' </summary>
        Public Shared Sub MarkDeleteAll(ByVal PageID As Integer)
            Dim IDList As List(Of PublishedContent) = List(PageID, False)

            Dim Icontent As String = Library.Objects.ConvertObjectToString(IDList, System.Configuration.SettingsSerializeAs.Binary)
            ' The old backup is removed first because AppendtoFile adds to an existing file;
            ' without this step the file would hold two serialized lists one after the other.
            Library.Files.DeleteFile(AppSettings.Paths.AppDataPhysical & "PAGE" & PageID & ".BKP", Nothing)
            Library.Files.AppendtoFile(AppSettings.Paths.AppDataPhysical & "PAGE" & PageID & ".BKP", Icontent, Nothing)
            For i As Int16 = 0 To CType(IDList.Count - 1, Int16)
                ' Published.Delete also clears this page's list keys and the item key of each row.
                Delete(IDList(i))
            Next i
        End Sub


        Public Shared Sub UnMarkDeleteAll(ByVal PageID As Integer)

            ' The current rows are read again, so anything published since MarkDeleteAll is
            ' removed before the backup is written back.
            Dim IDList As List(Of PublishedContent) = List(PageID, False)

            Dim text As String
            text = Library.Files.ReadFile(AppSettings.Paths.AppDataPhysical & "PAGE" & PageID & ".BKP", Nothing, Nothing)
            ' The backup is deserialized with the type of the current list, List(Of
            ' PublishedContent), which matches what MarkDeleteAll serialized.
            Dim BackupList As List(Of PublishedContent) = DirectCast(Library.Objects.GetObjectFromString(IDList.GetType(), System.Configuration.SettingsSerializeAs.Binary, text), List(Of PublishedContent))
            For i As Int16 = 0 To CType(IDList.Count - 1, Int16)
                Delete(IDList(i))
            Next i
            IDList = BackupList
            For i As Int16 = 0 To CType(IDList.Count - 1, Int16)
                ' Each backed-up row is re-added through Create, which clears the page's list
                ' cache keys. The backup file is kept.
                Create(IDList(i))
            Next i
        End Sub

        Public Shared Sub DeleteAllMarked(ByVal PageID As Integer)
            ' Only the backup file is removed. The published rows were already deleted by
            ' MarkDeleteAll, so after this call UnMarkDeleteAll has nothing left to restore.
            Library.Files.DeleteFile(AppSettings.Paths.AppDataPhysical & "PAGE" & PageID & ".BKP", Nothing)
        End Sub

#Region " Delete "

        Public Shared Function Delete(ByVal ContentInfo As PublishedContent) As Boolean
            Try
                ' Clear Cache of Content List
                CacheManagement.RemoveFromCache("PBCTT_" & ContentInfo.PageId & "_" & ContentInfo.ContentArea)
                ' Both keys are cleared because List with Area "" caches every area of the page
                ' under PBCTT_<PageId>_. For example, a row on page 5 in area "Main" removes
                ' PBCTT_5_Main and PBCTT_5_.
                CacheManagement.RemoveFromCache("PBCTT_" & ContentInfo.PageId & "_")
                ' The item key is removed as well, so no cached copy of the deleted row remains.
                CacheManagement.RemoveFromCache("PBCTTITEM_" & ContentInfo.ContentId)

                ' Delete the PulishedContent Physically on the Database
                DBContext.DeleteItem(Of PublishedContent)(ContentInfo, Nothing, False)
                Return True

            Catch ex As Exception
                Events.Raise(EventTypes.ApplicationError, "Management.ContentPublished.Delete", ex.ToString(), EventCodes.ValdaRex, ex)
                Return False

            End Try

        End Function

#End Region

#Region " GetInfo "
        Public Shared Function GetInfo(ByVal Id As Integer) As PublishedContent
            Try
                Dim cachekey As String = "PBCTTITEM_" & Id
                Dim oGetFromCache As PublishedContent = DirectCast(CacheManagement.GetFromCache(cachekey), PublishedContent)

                oGetFromCache = New PublishedContent()

                ' Each call reads through DBContext. On a hit it refreshes the PBCTTITEM_<Id>
                ' entry, the same key that Delete removes.
                oGetFromCache = DBContext.GetItem(Of PublishedContent)(Id, Nothing, Nothing, CacheType.TemporaryCache)

                If Not oGetFromCache Is Nothing Then
                    CacheManagement.SaveToCache(cachekey, oGetFromCache)
                End If

                Return oGetFromCache

            Catch ex As Exception
                Events.Raise(EventTypes.ApplicationError, "Management.Modules.Config.GetInfo", ex.ToString(), EventCodes.ValdaRex, ex)
                Return Nothing
            End Try

        End Function
#End Region

#Region " Create "

        Public Shared Function Create(ByRef ContentInfo As PublishedContent) As Integer
            Try

                ' Clear Cache of Content List
                CacheManagement.RemoveFromCache("PBCTT_" & ContentInfo.PageId & "_" & ContentInfo.ContentArea)
                ' The list keys are cleared before AddItem, so the next List call queries the
                ' database again.
                CacheManagement.RemoveFromCache("PBCTT_" & ContentInfo.PageId & "_")
                DBContext.AddItem(Of PublishedContent)(ContentInfo, Nothing)
                ' The value returned is the ContentId already set on the passed object.
                Return ContentInfo.ContentId

            Catch ex As Exception
                Events.Raise(EventTypes.ApplicationError, "Management.Content.Config.Create", ex.ToString(), EventCodes.ValdaRex, ex)
                Return 0

            End Try

        End Function

#End Region

#Region " Update "

        Public Shared Function Update(ByRef ContentInfo As PublishedContent) As Boolean
            Try
                ' Clear Cache of Content List
                CacheManagement.RemoveFromCache("PBCTT_" & ContentInfo.PageId & "_" & ContentInfo.ContentArea)
                ' Only the page's list keys are cleared here; the PBCTTITEM_ entry is refreshed on
                ' the next GetInfo call.
                CacheManagement.RemoveFromCache("PBCTT_" & ContentInfo.PageId & "_")
                DBContext.UpdateItem(Of PublishedContent)(ContentInfo, Nothing)
                Return True

            Catch ex As Exception
                Events.Raise(EventTypes.ApplicationError, "Management.Content.Config.Update", ex.ToString(), EventCodes.ValdaRex, ex)
                Return False

            End Try

        End Function

#End Region

#Region " ClearCache "

        ''' <summary>
        ''' When Area is omitted, both calls remove the same key, PBCTT_&lt;PageId&gt;_. Passing an
        ''' Area also drops the cached list for that area.
        ''' </summary>
        Public Shared Sub ClearCache(ByVal PageId As Integer, Optional ByVal Area As String = "")

            ' Remove all items for this PageID
            CacheManagement.RemoveFromCache("PBCTT_" & PageId & "_")

            ' Remove Specific item from cache
            CacheManagement.RemoveFromCache("PBCTT_" & PageId & "_" & Area)

        End Sub

#End Region

    End Class

#End Region

End Class
