' Manages portal pages through shared functions over DBContext: it loads pages, turns a request
' URL into a page by portal, area and page aliases, builds the public ".ashx" URL, picks the
' template file, and creates, updates, deletes, lists and copies pages. URL lookups are cached
' under "PAGEMAP" keys, and Delete removes those keys while the page record still exists. Create
' and Update check for an alias clash in the same area through GetPagebyAlias and report it
' through the ByRef DuplicateItem flag rather than by throwing. CopyPage clones each published
' content and its configuration, lets the module's control copy its own data, and then renames
' content areas from the relations the controls return.
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.Monitoring
Imports DrataVia.DataMapper
Imports DrataVia.Library
Imports DrataVia.DataMapper.DMPAttributes
Imports System.Web

''' <summary>
''' Class that handle the pages
''' </summary>
Public Class PortalPage
    ''' <summary>
    ''' Returns Nothing unless page export is enabled, the id is positive and the page record loads.
    ''' Otherwise it returns the pages physical folder, then "PAGE", the id padded to at least three
    ''' digits, and ".aspx". For example, id 7 gives "PAGE007.aspx" and id 1234 gives
    ''' "PAGE1234.aspx".
    ''' </summary>
    Public Shared Function GetExportedPhysicalPath(pageId As Integer) As String
        Dim filepath As String = Nothing
        If Settings.AppSettings.EnablePageExport AndAlso pageId > 0 Then
            If GetInfo(pageId) IsNot Nothing Then filepath = Settings.AppSettings.Paths.PagesPhysical & "PAGE" & pageId.ToString("000") & ".aspx"
        End If
        Return filepath
    End Function

    ''' <summary>
    ''' Return the URL of the input page
    ''' </summary>
    ''' <param name="PageId">Page Id</param>
    ''' <returns>String containing the public URL of the page</returns>
    Public Shared Function GetURL(ByVal PageId As Integer) As String
        Dim currentPage As ValueObjects.PortalPage
        'Verifies the input
        If PageId = 0 Then
            Return String.Empty
        End If
        currentPage = GetInfo(PageId)
        'If exist return the url, eles returns empty
        If Not currentPage Is Nothing AndAlso currentPage.Id <> 0 Then
            ' The URL has the same shape that GetPageFromURL parses back: portal alias "main",
            ' area "news" and page "today" give SiteURL & "main/news/today.ashx". The page's Area
            ' and Area.Portal must be loaded on the record.
            Return Settings.Request.SiteURL & currentPage.Area.Portal.Alias & "/" & currentPage.Area.Alias & "/" & currentPage.Alias & ".ashx"
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Reads one page by id through DBContext with the default cache type. GetURL,
    ''' GetExportedPhysicalPath and Update all depend on this lookup.
    ''' </summary>
    Public Shared Function GetInfo(ByVal PageId As Integer) As ValueObjects.PortalPage
        Return DBContext.GetItem(Of ValueObjects.PortalPage)(PageId, Nothing, Nothing, CacheManagement.CacheType.Default)
    End Function

    Public Shared Function IsHeaderFooter(ByVal PageInfo As ValueObjects.PortalPage) As Boolean
        ' A page counts as a header/footer only if it is a system page, its alias starts with
        ' "WFHF" and a header/footer record exists under the rest of the alias. For example, alias
        ' "WFHF_Main" looks up "Main". Both conditions are evaluated because `And` does not
        ' short-circuit.
        If PageInfo.Alias.StartsWith("WFHF") And PageInfo.SystemPage = True Then
            Dim HFInfo As ValueObjects.HeaderFooter
            HFInfo = HeaderFooter.GetbyAlias(PageInfo.Alias.Replace("WFHF_", ""))
            If Not HFInfo Is Nothing AndAlso HFInfo.Id <> 0 Then
                Return True
            End If
        End If
        'If not return false
        Return False
    End Function

    ''' <summary>
    ''' Header/footer pages use the fixed HeaderFooter.aspx. Other pages take the area's own
    ''' template, then the portal root area's template, then the default template, and the templates
    ''' path is put in front. For example, an area with no template under a root area with
    ''' "Site.aspx" gives Templates &amp; "Site.aspx".
    ''' </summary>
    Public Shared Function GetPageTemplateFile(ByVal PageInfo As ValueObjects.PortalPage) As String
        If IsHeaderFooter(PageInfo) Then Return Settings.AppSettings.Paths.Templates & "HeaderFooter.aspx"
        Dim templatefile As String = ""
        If PageInfo.Area.TemplateFile <> "" Then
            templatefile = PageInfo.Area.TemplateFile
        ElseIf PageInfo.Area.Portal.RootAreaId <> PageInfo.Area.Id Then
            Dim RootArea As ValueObjects.Area = Area.GetInfo(PageInfo.Area.Portal.RootAreaId)
            If RootArea.TemplateFile <> "" Then templatefile = RootArea.TemplateFile
        End If
        ' The Trim check also sends a template name made only of spaces, from either area, to the
        ' default.
        If templatefile.Trim = "" Then templatefile = Settings.AppSettings.DefaultTemplate
        Return Settings.AppSettings.Paths.Templates & templatefile
    End Function

    ''' <summary>
    ''' Return the Page Id with the AreaId and PageAlias
    ''' </summary>
    ''' <param name="AreaId">Area Id</param>
    ''' <param name="PageAlias">Page Alias</param>
    ''' <returns>PortalPage</returns>
    Public Shared Function GetPagebyAlias(ByVal AreaId As Integer, ByVal PageAlias As String) As ValueObjects.PortalPage
        'Verifies if it is homepage
        If PageAlias.ToLower = "default" Then
            ' The alias "default", in any letter case, is never looked up as an alias; it maps to
            ' the area's home page id.
            Return GetInfo(Area.GetInfo(AreaId).HomePageId)
        Else
            'reads database
            Dim Filters As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("Alias", DMPAttributes.Interfaces.IListFilter.CompareType.Equals, PageAlias, True))
            ' Alias and area id are joined with AND, so the same alias can exist in different
            ' areas. The first match is returned, or Nothing when there is none.
            Filters.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Area.Id", DMPAttributes.Interfaces.IListFilter.CompareType.Equals, AreaId, True)))
            Return DBContext.ListItems(Of ValueObjects.PortalPage)(Nothing, Filters, Nothing, 0, 0, Nothing, True, CacheManagement.CacheType.Default).FirstOrDefault()
        End If
    End Function

    ''' <summary>
    ''' Turns a request URL into a page by reading it from right to left: page alias, then area
    ''' alias, then portal alias. Found pages are cached, so repeated requests skip the database.
    ''' </summary>
    Public Shared Function GetPageFromURL(ByVal URL As String) As ValueObjects.PortalPage
        'Validates if is homepage
        If URL = String.Format("{0}default.aspx", Settings.AppSettings.Paths.Root) Then Return GetInfo(Settings.AppSettings.HomePageId)
        'Validates the page ending
        If Not (URL.ToLower.EndsWith("ashx") OrElse URL.ToLower.Contains(".ashx")) Then Return Nothing
        ' Cuts off anything after the first ".ashx", such as a query string or extra path; adding
        ' 5 keeps the extension. For example, "a/b/c.ashx?x=1" becomes "a/b/c.ashx".
        If Not URL.ToLower.EndsWith(".ashx") Then URL = URL.Substring(0, URL.IndexOf(".ashx", StringComparison.OrdinalIgnoreCase) + 5)
        ' The key is built before the site URL is stripped, so an absolute and a relative form of
        ' the same page get different keys. This is why Delete removes two keys.
        Dim cachekey As String = "PAGEMAP" & URL.Replace("/", "_")
        If CacheManagement.GetFromCache(cachekey) IsNot Nothing Then Return DirectCast(CacheManagement.GetFromCache(cachekey), ValueObjects.PortalPage)
        Dim pageinfo As ValueObjects.PortalPage
        'Clear the site url
        URL = Settings.ClearSiteUrl(URL, Settings.Request.SiteURL)
        If URL.IndexOf("/") = -1 Or URL.IndexOf(".") = -1 Then Return Nothing
        Dim PageAlias As String
        'gets the page alias
        PageAlias = URL.Substring(URL.LastIndexOf("/") + 1)
        ' The alias stops at the first dot, so "news.v2.ashx" gives the alias "news".
        PageAlias = PageAlias.Substring(0, PageAlias.IndexOf("."))
        URL = URL.Substring(0, URL.LastIndexOf("/"))
        ' A "default" alias with only one path segment left maps to the configured home page.
        If PageAlias.ToLower = "default" And URL.IndexOf("/") = -1 Then
            pageinfo = GetInfo(Settings.AppSettings.HomePageId)
            ' Only pages that are found are cached, so unknown URLs repeat the full lookup on
            ' every request.
            If pageinfo IsNot Nothing Then CacheManagement.SaveToCache(cachekey, pageinfo)
            Return pageinfo
        End If

        ' With no second "/" there is no area segment, so non-default pages need at least
        ' portal/area/page.
        If URL.IndexOf("/") = -1 Then Return Nothing
        Dim strAreas As String = URL.Substring(URL.LastIndexOf("/") + 1)
        URL = URL.Substring(0, URL.LastIndexOf("/"))
        Dim strArea As String
        If URL.IndexOf("/") = -1 Then
            strArea = URL
        Else
            strArea = URL.Substring(URL.LastIndexOf("/") + 1)
        End If
        ' A leading "/" with one segment, as in "/main/today.ashx", leaves strArea empty. That
        ' segment is then taken as the portal alias and the area defaults to "Home".
        If strArea = "" Then
            strArea = strAreas
            strAreas = "Home"
        End If
        Dim portalinfo As ValueObjects.Portal = Portal.GetPortalbyAlias(strArea)
        If portalinfo Is Nothing Then Return Nothing
        Dim areainfo As ValueObjects.Area = Area.GetAreabyAlias(portalinfo.Id, strAreas)
        If areainfo Is Nothing Then Return Nothing
        pageinfo = GetPagebyAlias(areainfo.Id, PageAlias)
        If pageinfo IsNot Nothing Then CacheManagement.SaveToCache(cachekey, pageinfo)
        Return pageinfo
    End Function

    ''' <summary>
    ''' Deletes the page and content (except Content Metadata)
    ''' </summary>
    ''' <param name="PageId">Page Id</param>
    ''' <returns>Boolean</returns>
    Public Shared Function Delete(ByVal PageId As Integer) As Boolean
        Try
            ' The cache entries are removed before anything is deleted because GetURL needs the page
            ' record to build the keys. After the delete it would return an empty string. The keys
            ' are the page URL with the site URL and, as a page request stores it, its path alone,
            ' with "/" replaced by "_".
            CacheManagement.RemoveFromCache("PAGEMAP" & GetURL(PageId).Replace("/", "_"))
            CacheManagement.RemoveFromCache("PAGEMAP" & GetURL(PageId).Replace(Settings.Request.SiteURL, Settings.AppSettings.Paths.Root).Replace("/", "_"))
            ' Contents are deleted one by one before the page. The first failure returns False and
            ' leaves the page and the remaining contents in place; contents already deleted stay
            ' deleted.
            Dim lstcontent As List(Of ValueObjects.Content) = Content.List(PageId)
            For i As Integer = 0 To lstcontent.Count - 1
                If Not Content.Delete(lstcontent(i).Id) Then Return False
            Next
            ' The page record is deleted only after all of its contents are gone. Any exception in
            ' these steps is logged and makes the function return False.
            DBContext.DeleteItem(Of ValueObjects.PortalPage)(CStr(PageId), "", False)
            Events.Raise(EventTypes.Information, "Management.PortalPage.Delete", " Id : " & PageId, EventCodes.ContentManagement, Nothing)
            Return True
        Catch ex As Exception
            Events.Raise(EventTypes.MajorError, "Management.PortalPage.Delete", ex.ToString, EventCodes.ContentManagement, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds one filter tree. The AreaId filter becomes the root when it is nonzero; otherwise the
    ''' caller's first filter item becomes the root and the others are added to its AndFilter. With
    ''' neither, no filter is passed.
    ''' </summary>
    Public Shared Function List(Optional ByVal SortFields As System.Collections.IList = Nothing, Optional ByVal ListFilters As System.Collections.IList = Nothing, Optional ByVal AreaId As Integer = 0) As System.Collections.ArrayList
        Try
            Dim pageFilter As FilterItem = Nothing
            Dim initIndex As Integer = 0
            If AreaId <> 0 Then
                pageFilter = Filter.CreateFilter(Expressions.CreateFilter("Area.Id", DMPAttributes.Interfaces.IListFilter.CompareType.Equals, AreaId, True))
            End If
            If Not ListFilters Is Nothing Then
                If pageFilter Is Nothing Then
                    ' If ListFilters is empty and AreaId is 0, reading item 0 throws, and the
                    ' catch returns an empty list.
                    pageFilter = ListFilters(0)
                    initIndex = 1
                End If
                For i As Integer = initIndex To ListFilters.Count - 1
                    pageFilter.AndFilter.Add(ListFilters(i))
                Next
            End If
            Return New ArrayList(DBContext.ListItems(Of ValueObjects.PortalPage)(Nothing, pageFilter, Nothing, 0, 0, Nothing, True, CacheManagement.CacheType.Default))
        Catch ex As Exception
            Events.Raise(EventTypes.MajorError, "Management.PortalPage.List", ex.ToString, EventCodes.ContentManagement, ex)
            Return New ArrayList
        End Try
    End Function

    ''' <summary>
    ''' Returns the new id, or 0 on a duplicate or an error. DuplicateItem is only ever set to True
    ''' and never reset.
    ''' </summary>
    Public Shared Function Create(ByRef PageInfo As ValueObjects.PortalPage, Optional ByRef DuplicateItem As Boolean = False) As Integer
        Try
            'Verifies if page has an assigned area
            If PageInfo.Area Is Nothing Then
                ' The missing-area exception is caught below, logged as a MajorError, and makes
                ' the function return 0.
                Throw New Exception("The parent area must be binded to the page.")
            ElseIf GetPagebyAlias(PageInfo.Area.Id, PageInfo.Alias) IsNot Nothing Then
                DuplicateItem = True
                Return 0
            Else
                DBContext.AddItem(PageInfo, Nothing)
                ' AddItem is expected to fill in the Id. If it stays 0, the exception sends the
                ' failure through the same logging path.
                If PageInfo.Id = 0 Then Throw New Exception("Error on saving page info")
                Events.Raise(EventTypes.Information, "Management.PortalPage.Create", "Page : " & PageInfo.Alias & " Id : " & PageInfo.Id, EventCodes.ContentManagement, Nothing)
                Return PageInfo.Id
            End If
        Catch ex As Exception
            Events.Raise(EventTypes.MajorError, "Management.PortalPage.Create", ex.ToString, EventCodes.ContentManagement, ex)
            Return 0
        End Try
    End Function

    Public Shared Function Update(ByRef PageInfo As ValueObjects.PortalPage, Optional ByRef DuplicateItem As Boolean = False) As Boolean
        Try
            ' The alias clash check runs only when the alias differs from the stored record, so
            ' saving a page under its own alias is not a duplicate. If the stored page cannot be
            ' loaded, the resulting exception is logged and False is returned.
            If GetInfo(PageInfo.Id).Alias <> PageInfo.Alias AndAlso GetPagebyAlias(PageInfo.Area.Id, PageInfo.Alias) IsNot Nothing Then
                DuplicateItem = True
                Return False
            Else
                DBContext.UpdateItem(PageInfo, Nothing)
                Events.Raise(EventTypes.Information, "Management.PortalPage.Update", "Page : " & PageInfo.Alias & " Id : " & PageInfo.Id, EventCodes.ContentManagement, Nothing)
                Return True
            End If
        Catch ex As Exception
            Events.Raise(EventTypes.MajorError, "Management.PortalPage.Update", ex.ToString, EventCodes.ContentManagement, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the source page structure to the destination page
    ''' </summary>
    ''' <param name="SourcePageId">PageID of the source page</param>
    ''' <param name="DestinationPageId">PageID of the destination page</param>
    ''' <remarks>Just Like the copy structure of the page tab it copies the values of the configured module but not delete the existing content on the destination page.</remarks>
    Public Shared Sub CopyPageStructure(SourcePageId As Integer, DestinationPageId As Integer)
        CopyPage(SourcePageId, DestinationPageId, False)
    End Sub

    ''' <summary>
    ''' Copies the source page content to the destination page
    ''' </summary>
    ''' <param name="SourcePageId">PageID of the source page</param>
    ''' <param name="DestinationPageId">PageID of the destination page</param>
    ''' <remarks>Just Like the copy contents of the page tab, it copies all existing values (from the Structure and Add pages) but not delete existing content on the destination page.</remarks>
    Public Shared Sub CopyPageContent(SourcePageId As Integer, DestinationPageId As Integer)
        CopyPage(SourcePageId, DestinationPageId, True)
    End Sub

    ''' <summary>
    ''' The loop has no Try, so an exception stops the copy and leaves the contents already copied
    ''' on the destination page.
    ''' </summary>
    Private Shared Sub CopyPage(SourcePageId As Integer, DestinationPageId As Integer, includeContent As Boolean)
        Dim lstcontents As List(Of ValueObjects.Content) = Content.List(SourcePageId)
        Dim sourceContent As ValueObjects.Content
        Dim sourceContentConfig As ValueObjects.ContentConfig
        Dim destinationContent As ValueObjects.Content
        Dim destinationContentConfig As ValueObjects.ContentConfig
        ' The module is looked up once. Its contents get their component run in both copy modes,
        ' while other modules run only when includeContent is True.
        Dim pageMsgModule As ValueObjects.PortalModule = Modules.GetByGuid("0E818774-9CA7-4673-8E97-FAC8CE9D7A80")
        Dim newConfigContentArea As New List(Of ValueObjects.ContentConfig)
        Dim repositoryRelations As New Dictionary(Of String, String)
        For Each sourceContent In lstcontents
            If sourceContent Is Nothing Then Continue For
            ' Only published source contents that have a configuration not marked
            ' DeleteNextPublish are copied.
            If sourceContent.Published = False Then Continue For
            sourceContentConfig = Content.Config.GetInfo(sourceContent.Id)
            If sourceContentConfig Is Nothing OrElse sourceContentConfig.DeleteNextPublish Then
                Events.Raise(EventTypes.Warning, "Content Copy", $"Content configuration not found. Skipped {sourceContent.Id}", EventCodes.ContentManagement, Nothing)
                Continue For
            End If

            destinationContent = New ValueObjects.Content()
            Library.Objects.Clone(destinationContent, sourceContent)
            ' Resetting the Id makes Content.Create insert a new row instead of reusing the source
            ' id. The copy is left unpublished on the destination page.
            destinationContent.Id = 0
            destinationContent.PageId = DestinationPageId
            destinationContent.Published = False
            destinationContent.Id = Content.Create(destinationContent)
            ' An id below 1 means the insert failed, so this content is skipped and no
            ' configuration is created for it.
            If destinationContent.Id < 1 Then
                Events.Raise(EventTypes.Warning, "Content Copy", $"Content cannot be added to database. Skipped {sourceContent.Id} - {sourceContentConfig.Title}", EventCodes.ContentManagement, Nothing)
                Continue For
            End If

            destinationContentConfig = New ValueObjects.ContentConfig()
            Library.Objects.Clone(destinationContentConfig, sourceContentConfig)
            destinationContentConfig.ContentInfo = destinationContent
            destinationContentConfig.ContentId = destinationContent.Id
            Content.Config.Create(destinationContentConfig)
            ' New configurations are kept so that their ContentArea can be renamed after every
            ' content has reported its relations.
            newConfigContentArea.Add(destinationContentConfig)

            ' load user control to manage any other table implications (updating repository id or duplicating content)
            Dim moduleClass As String = Nothing
            If pageMsgModule IsNot Nothing AndAlso pageMsgModule.Id > 0 AndAlso pageMsgModule.Id = sourceContentConfig.ContentInfo.ModuleId Then
                ' special case - this module is a system module, just copy the configuration
                moduleClass = pageMsgModule.Component
            ElseIf includeContent Then
                ' special case - message module does not have a repository entry but has conent, so load creator if it exists for all other modules
                ' load module info
                Dim moduleInfo As ValueObjects.PortalModule = Modules.GetInfo(destinationContent.ModuleId)
                If moduleInfo IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(moduleInfo.Component) Then
                    moduleClass = moduleInfo.Component
                End If
            End If
            If Not String.IsNullOrWhiteSpace(moduleClass) Then
                Dim changedRepositoryIdsByContentArea As Dictionary(Of String, String) = DuplicateModuleContent(moduleClass, sourceContentConfig.ContentId, destinationContentConfig.ContentId)
                If changedRepositoryIdsByContentArea IsNot Nothing Then
                    For Each originalContentAreaName As String In changedRepositoryIdsByContentArea.Keys
                        If Not repositoryRelations.ContainsKey(originalContentAreaName) Then repositoryRelations.Add(originalContentAreaName, changedRepositoryIdsByContentArea(originalContentAreaName))
                    Next
                End If

            End If
        Next

        ' This runs after the loop because a relation returned for a later content can apply to
        ' configurations created earlier. For example, with {"A":"B"}, a copied configuration in
        ' area "A" is moved to "B" and saved.
        If repositoryRelations IsNot Nothing AndAlso repositoryRelations.Keys.Count > 0 Then
            For Each newConfig As ValueObjects.ContentConfig In newConfigContentArea
                If repositoryRelations.ContainsKey(newConfig.ContentArea) Then
                    newConfig.ContentArea = repositoryRelations(newConfig.ContentArea)
                    Content.Config.Update(newConfig)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Loads the module's user control into a throwaway Page and checks its interfaces by name. An
    ''' IPortalModule control copies its own data first. An IPortalRepositoryCreator control then
    ''' returns the area relations. Any other control returns Nothing, which CopyPage treats as no
    ''' renaming.
    ''' </summary>
    Private Shared Function DuplicateModuleContent(moduleFileName As String, oldContentId As Integer, newContentId As Integer) As Dictionary(Of String, String)
        Dim sysPage As New System.Web.UI.Page()
        Dim ctrl As Object = sysPage.LoadControl(Settings.AppSettings.Paths.Modules & moduleFileName)
        If ctrl.GetType().GetInterface("IPortalModule") IsNot Nothing Then
            Dim portalModule As ValueObjects.Modules.IPortalModule = DirectCast(ctrl, ValueObjects.Modules.IPortalModule)
            portalModule.DuplicateContent(oldContentId, newContentId)
        End If
        If ctrl.GetType().GetInterface("IPortalRepositoryCreator") IsNot Nothing Then
            Dim repositoryCreator As ValueObjects.Modules.IPortalRepositoryCreator = DirectCast(ctrl, ValueObjects.Modules.IPortalRepositoryCreator)
            ' update any references to the content id
            Return repositoryCreator.GetRepositoryRelations(oldContentId, newContentId)
        End If
        Return Nothing
    End Function

    Public Shared Sub ClearPageCache()
        ' Passes ClearAllCache the name "WFCache." followed by the full type name of the page
        ' value object.
        CacheManagement.ClearAllCache(String.Format("WFCache.{0}", GetType(ValueObjects.PortalPage).FullName))
    End Sub
End Class
