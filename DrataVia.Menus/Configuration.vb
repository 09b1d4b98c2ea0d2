''' <summary>
''' Configuration gives static access to menu, menu item and import/export operations, and every
''' call goes to one shared MenuManager. MenuManager stores menus and items through Data.DataMapping
''' and reports through Monitoring.Events. Most failures come back as -1, False, 0, Nothing or an
''' empty string rather than as exceptions. Menus read by id or alias pass through a shared
''' Hashtable cached under "WFMENU", and alias-to-id lookups are cached under "WFMEN_" keys. Fully
''' loaded items sit in the HTTP cache under "FULLMENUIT_" keys, and each write drops the entries it
''' affects so the next read reloads. Export turns a full menu into a binary string, and import
''' rebuilds it as a new menu with new items.
''' </summary>
Public Class Configuration
    ''' <summary>
    ''' One instance, built when Configuration is first used, serves the Configuration, Item and
    ''' Management calls, so all of them share its cache handling.
    ''' </summary>
    Private Shared _MenuConfig As New MenuManager
#Region "Menu Configuration"

    Public Shared Function AddMenuConfig(MenuConfigInfo As ValueObjects.Menu) As Integer
        Return _MenuConfig.AddMenuConfig(MenuConfigInfo)
    End Function

    Public Shared Function DeleteMenuConfig(MenuConfigId As Integer) As Boolean
        Return _MenuConfig.DeleteMenuConfig(MenuConfigId)
    End Function

    ''' <summary>
    ''' StyleId defaults to 0, and MenuManager then returns the menu without a style applied.
    ''' </summary>
    Public Shared Function GetMenuConfig(Id As Integer, Optional StyleId As Integer = Nothing) As ValueObjects.Menu
        Return _MenuConfig.GetMenuConfig(Id, StyleId)
    End Function

    Public Shared Function GetMenuConfigbyAlias(MenuAlias As String, Optional StyleAlias As String = "", Optional UseCache As Boolean = True) As ValueObjects.Menu
        Return _MenuConfig.GetMenuConfigbyAlias(MenuAlias, StyleAlias, UseCache)
    End Function

    Public Shared Sub ClearMenuCache()
        _MenuConfig.ClearMenuCache()
    End Sub

    Public Shared Function UpdateMenuConfig(MenuConfigInfo As ValueObjects.Menu) As Boolean
        Return _MenuConfig.UpdateMenuConfig(MenuConfigInfo)
    End Function

    ''' <summary>
    ''' PageSize and PageIndex default to 0. MenuManager turns them into an offset of PageSize *
    ''' PageIndex.
    ''' </summary>
    Public Shared Function ListMenuConfig(Optional SortFields As IList = Nothing, Optional ListFilters As IList = Nothing, Optional SubFilters As IList = Nothing, Optional PageSize As Integer = Nothing, Optional PageIndex As Integer = Nothing) As ArrayList
        Return _MenuConfig.ListMenuConfig(SortFields, ListFilters, SubFilters, PageSize, PageIndex)
    End Function

#End Region

    ''' <summary>
    ''' The nested class can reach the private shared _MenuConfig, so item calls use the same
    ''' manager as menu calls.
    ''' </summary>
    Public Class Item


#Region "Menu Item Configuration"

        Public Shared Function AddMenuItem(MenuItemInfo As ValueObjects.MenuItem) As Integer
            Return _MenuConfig.AddMenuItem(MenuItemInfo)
        End Function

        Public Shared Function DeleteMenuItem(MenuItemId As Integer) As Boolean
            Return _MenuConfig.DeleteMenuItem(MenuItemId)
        End Function

        Public Shared Function GetMenuItem(Id As Integer, Optional FullRetrieve As Boolean = False) As ValueObjects.MenuItem
            Return _MenuConfig.GetMenuItem(Id, FullRetrieve)
        End Function

        Public Shared Function UpdateMenuItem(MenuItemInfo As ValueObjects.MenuItem) As Boolean
            Return _MenuConfig.UpdateMenuItem(MenuItemInfo)
        End Function

        Public Shared Function ListMenuItem(Optional SortFields As IList = Nothing, Optional ListFilters As IList = Nothing, Optional SubFilters As IList = Nothing, Optional PageSize As Integer = Nothing, Optional PageIndex As Integer = Nothing) As ArrayList
            Return _MenuConfig.ListMenuItem(SortFields, ListFilters, SubFilters, PageSize, PageIndex)
        End Function

#End Region


    End Class

    ''' <summary>
    ''' Export and import are grouped here. They also go through the shared manager.
    ''' </summary>
    Public Class Management


        Public Shared Function ExportMenutoFile(MenuAlias As String, Filename As String) As Boolean
            Return _MenuConfig.ExportMenutoFile(MenuAlias, Filename)
        End Function

        Public Shared Function ExportMenutoMemory(MenuAlias As String) As String
            Return _MenuConfig.ExportMenutoMemory(MenuAlias)
        End Function

        Public Shared Function ImportMenuFromFile(Filename As String, Optional NewAlias As String = "", Optional OwnerId As Integer = Nothing) As Integer
            Return _MenuConfig.ImportMenuFromFile(Filename, NewAlias, OwnerId)
        End Function

        Public Shared Function ImportMenufromMemory(MenuInfo As String, Optional NewAlias As String = "", Optional OwnerId As Integer = Nothing) As Integer
            Return _MenuConfig.ImportMenufromMemory(MenuInfo, NewAlias, OwnerId)
        End Function
    End Class


    Private Class MenuManager
        Sub New()
            ' When the setting is empty, no connection mapping is added for either type.
            Dim ConnAlias As String = Library.Settings.GetSetting("WFFramework.ConnectionAlias", "")
            If ConnAlias <> "" Then
                Data.DataMapping.AddConnStringMapping(GetType(ValueObjects.Menu).FullName, ConnAlias)
                Data.DataMapping.AddConnStringMapping(GetType(ValueObjects.MenuItem).FullName, ConnAlias)
            End If
        End Sub

#Region "Menu Items"

        ''' <summary>
        ''' ParentMenu must be set, because its Id picks the cached menu to drop. Without that step,
        ''' cached menus would still show the old item list.
        ''' </summary>
        Public Function AddMenuItem(MenuItemInfo As ValueObjects.MenuItem) As Integer
            Try
                Data.DataMapping.AddItem(MenuItemInfo)
                RemoveMenuFromCache(MenuItemInfo.ParentMenu.Id)
                Monitoring.Events.Raise(Monitoring.EventTypes.Information, "AddMenuItem", "Name : " & MenuItemInfo.Name, Monitoring.EventCodes.WFCollateral)
                ' This is the Id held by MenuItemInfo after AddItem. -1 marks any failure.
                Return MenuItemInfo.Id

            Catch ex As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "MenuItem Management", "AddMenuItem Error : " & ex.Message, Monitoring.EventCodes.WFCollateral, ex)
                Return -1
            End Try
        End Function

        Public Function DeleteMenuItem(MenuItemId As Integer) As Boolean
            Try
                ' The FULLMENUIT_ entry is dropped before the item is loaded, so a later full read
                ' reloads from the database.
                ClearCache(MenuItemId)
                Dim Input As ValueObjects.MenuItem = GetMenuItem(MenuItemId)
                Data.DataMapping.DeleteItem(Input)
                RemoveMenuFromCache(Input.ParentMenu.Id)
                Monitoring.Events.Raise(Monitoring.EventTypes.Information, "DeleteMenuItem", "Id : " & MenuItemId, Monitoring.EventCodes.WFCollateral)
                Return True

            Catch ex As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "MenuItem Management", "DeleteMenuItem Error : " & ex.Message, Monitoring.EventCodes.WFCollateral, ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Only full retrievals are cached. A plain read always goes to DataMapping and does not
        ''' touch HttpContext, because AndAlso and the If stop before the cache is used.
        ''' </summary>
        Public Function GetMenuItem(Id As Integer, Optional FullRetrieve As Boolean = False) As ValueObjects.MenuItem
            Dim CacheKey As String = "FULLMENUIT_" & Id
            Try
                If FullRetrieve AndAlso Web.HttpContext.Current.Cache(CacheKey) IsNot Nothing Then Return Web.HttpContext.Current.Cache(CacheKey)
                Dim Retval As New ValueObjects.MenuItem
                Data.DataMapping.GetItem(Retval, Id, , FullRetrieve)
                ' Expiry is absolute: the setting gives minutes, default 5. TimeSpan.Zero turns
                ' off sliding expiry. Cache.Add leaves any entry that already exists under the key
                ' in place.
                If FullRetrieve Then Web.HttpContext.Current.Cache.Add(CacheKey, Retval, Nothing, Now.AddMinutes(Library.Settings.GetSetting(Of Integer)("WFFramework.Cache.Static", 5)), TimeSpan.Zero, Web.Caching.CacheItemPriority.Normal, Nothing)
                Return Retval
            Catch ex As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "MenuItem Management", "GetMenuItem Error : " & ex.Message, Monitoring.EventCodes.WFCollateral, ex)
                Return Nothing
            End Try
        End Function

        Public Function UpdateMenuItem(MenuItemInfo As ValueObjects.MenuItem) As Boolean
            Try
                ClearCache(MenuItemInfo.Id)
                Data.DataMapping.UpdateItem(MenuItemInfo)
                RemoveMenuFromCache(MenuItemInfo.ParentMenu.Id)
                Monitoring.Events.Raise(Monitoring.EventTypes.Information, "UpdateMenuItem", "Name : " & MenuItemInfo.Name, Monitoring.EventCodes.WFCollateral)
                Return True

            Catch ex As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "MenuItem Management", "UpdateMenuItem Error : " & ex.Message, Monitoring.EventCodes.WFCollateral, ex)
                Return False
            End Try
        End Function

        Public Function ListMenuItem(Optional SortFields As IList = Nothing, Optional ListFilters As IList = Nothing, Optional SubFilters As IList = Nothing, Optional PageSize As Integer = Nothing, Optional PageIndex As Integer = Nothing) As ArrayList
            Try
                ' The offset is PageSize * PageIndex, e.g. page size 20 and index 2 start at row
                ' 40. With the defaults both are 0.
                Return Data.DataMapping.ListItems(GetType(ValueObjects.MenuItem),,, SortFields, ListFilters, SubFilters, PageSize, PageSize * PageIndex)
            Catch ex As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "MenuItem Management", "ListMenuItem Error : " & ex.Message, Monitoring.EventCodes.WFCollateral, ex)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' This removes the "FULLMENUIT_" entry for the id it is given. It is a different overload
        ''' from the parameterless ClearCache, which clears menus.
        ''' </summary>
        Private Shared Sub ClearCache(MenuId As Integer)
            Web.HttpContext.Current.Cache.Remove("FULLMENUIT_" & MenuId)
        End Sub

#End Region

#Region "Menu Config"


        ''' <summary>
        ''' Nothing is removed from the cache. GetIdfromAlias stores only ids above 0, so an alias
        ''' that was missing before has no cached entry.
        ''' </summary>
        Public Function AddMenuConfig(MenuConfigInfo As ValueObjects.Menu) As Integer
            Try
                Data.DataMapping.AddItem(MenuConfigInfo)
                Monitoring.Events.Raise(Monitoring.EventTypes.Information, "AddMenuConfig", "Name " & MenuConfigInfo.MenuAlias, Monitoring.EventCodes.WFCollateral)
                Return MenuConfigInfo.Id

            Catch ex As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "Menu Management", "AddMenuConfig Error : " & ex.Message, Monitoring.EventCodes.WFCollateral, ex)
                Return -1
            End Try
        End Function

        ''' <summary>
        ''' The menu is loaded first to get its alias for the cache cleanup. An unknown id deletes
        ''' nothing and still returns True.
        ''' </summary>
        Public Function DeleteMenuConfig(MenuConfigId As Integer) As Boolean
            Try
                Dim Input As New ValueObjects.Menu
                Data.DataMapping.GetItem(Input, MenuConfigId)
                If Input IsNot Nothing AndAlso Input.Id > 0 Then
                    Data.DataMapping.DeleteItem(Input)
                    ' Passing the alias also drops its WFMEN_ alias-to-id entry.
                    RemoveMenuFromCache(MenuConfigId, Input.MenuAlias)
                    Monitoring.Events.Raise(Monitoring.EventTypes.Information, "DeleteMenuConfig", "Id " & MenuConfigId, Monitoring.EventCodes.WFCollateral)
                End If
                Return True

            Catch ex As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "Menu Management", "DeleteMenuItem Error : " & ex.Message, Monitoring.EventCodes.WFCollateral, ex)
                Return False
            End Try
        End Function

        Public Function GetMenuConfig(Id As Integer, Optional StyleId As Integer = Nothing) As ValueObjects.Menu
            ' StyleId 0 reads the unstyled cache entry "M" plus the id.
            If StyleId = 0 Then Return GetMenuFromCache(Id, "")
            ' The style is found by its id, and the menu is then read through the cache under its alias.
            Dim Style As ValueObjects.MenuStyle = Menus.Style.GetMenuStyle(StyleId)
            If Style IsNot Nothing AndAlso Style.Id > 0 Then Return GetMenuFromCache(Id, Style.StyleAlias)
            Monitoring.Events.Raise(Monitoring.EventTypes.Warning,
                                    "Menu Management",
                                    $"Style {StyleId} not found for menu {Id}",
                                    Monitoring.EventCodes.WFCollateral)
            ' When the style id is unknown, the warning is raised and the unstyled menu is
            ' returned.
            Return GetMenuFromCache(Id, "")
        End Function

        ''' <summary>
        ''' An unknown alias gives Id 0. That menu is never cached, so it ends in a database read
        ''' that returns a menu with Id 0.
        ''' </summary>
        Public Function GetMenuConfigbyAlias(MenuAlias As String, Optional StyleAlias As String = "", Optional UseCache As Boolean = True) As ValueObjects.Menu
            Dim Id As Integer = GetIdfromAlias(MenuAlias)
            ' UseCache False skips only the menu Hashtable. The alias is still resolved through
            ' the WFMEN_ cache.
            If UseCache Then
                Dim Retval As ValueObjects.Menu = GetMenuFromCache(Id, StyleAlias)
                ' On a cache miss or a failed read, the menu is read again from the database. That
                ' result is not stored in the cache.
                If Retval IsNot Nothing AndAlso Retval.Id > 0 Then Return Retval Else Return GetMenuFromDatabase(Id, StyleAlias)
            Else
                Return GetMenuFromDatabase(Id, StyleAlias)
            End If

        End Function

        ''' <summary>
        ''' This drops every cached menu and the MNURDR_ HTTP cache entries. WFMEN_ alias entries
        ''' stay.
        ''' </summary>
        Public Sub ClearMenuCache()
            ClearCache()
        End Sub

        Public Function UpdateMenuConfig(MenuConfigInfo As ValueObjects.Menu) As Boolean
            Try
                Data.DataMapping.UpdateItem(MenuConfigInfo)
                ' Removal uses the id and the alias held by MenuConfigInfo. Every styled variant
                ' of this menu id is dropped.
                RemoveMenuFromCache(MenuConfigInfo.Id, MenuConfigInfo.MenuAlias)
                Monitoring.Events.Raise(Monitoring.EventTypes.Information, "UpdateMenuConfig", "Name : " & MenuConfigInfo.MenuAlias, Monitoring.EventCodes.WFCollateral)
                Return True

            Catch ex As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "Menu Management", "UpdateMenuConfig Error : " & ex.Message, Monitoring.EventCodes.WFCollateral, ex)
                Return False
            End Try
        End Function

        Public Function ListMenuConfig(Optional SortFields As IList = Nothing, Optional ListFilters As IList = Nothing, Optional SubFilters As IList = Nothing, Optional PageSize As Integer = Nothing, Optional PageIndex As Integer = Nothing) As ArrayList
            Try
                ' The offset is computed as in ListMenuItem.
                Return Data.DataMapping.ListItems(GetType(ValueObjects.Menu),,, SortFields, ListFilters, SubFilters, PageSize, PageSize * PageIndex)
            Catch ex As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "Menu Management", "LisListMenuConfigtMenuPattern Error : " & ex.Message, Monitoring.EventCodes.WFCollateral, ex)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' The alias is upper-cased for the cache key, so cache hits ignore case. A null alias
        ''' throws here, and this method does not catch it.
        ''' </summary>
        Public Function GetIdfromAlias(MenuAlias As String) As Integer
            ' A missing entry converts to 0 and falls through to the database lookup.
            Dim Retval As Integer = Library.CacheManagement.GetFromCache("WFMEN_" & MenuAlias.ToUpper)
            If Retval > 0 Then Return Retval
            Dim Menu As New ValueObjects.Menu
            ' FindItem fills Menu from the row whose "MenuAlias" column matches the alias.
            Data.DataMapping.FindItem(Menu, MenuAlias, "MenuAlias")
            ' Only found ids are cached, so an alias added later is seen on its next lookup.
            If Menu.Id > 0 Then
                Library.CacheManagement.SaveToCache("WFMEN_" & MenuAlias.ToUpper, Menu.Id)
                Return Menu.Id
            End If
            Return 0
        End Function


        ''' <summary>
        ''' This loads the full menu, as GetMenuFromCache does, but never writes to the cache.
        ''' Callers that pass UseCache False or miss the cache get this copy.
        ''' </summary>
        Private Function GetMenuFromDatabase(MenuId As Integer, StyleAlias As String) As ValueObjects.Menu
            Try
                Dim Menu As New ValueObjects.Menu
                Data.DataMapping.GetItem(Menu, MenuId, , True)
                ' Id is used as a Boolean here, so any nonzero Id applies the style.
                If Menu IsNot Nothing AndAlso Menu.Id Then
                    If StyleAlias <> "" Then
                        Dim Style As ValueObjects.MenuStyle = Menus.Style.GetMenuStylebyAlias(StyleAlias, False)
                        ' An unknown style alias leaves the stored DefaultStyle in place and only
                        ' raises a warning.
                        If Style.Id > 0 Then
                            Menu.DefaultStyle = Style
                        Else
                            Monitoring.Events.Raise(Monitoring.EventTypes.Warning,
                                                    "Menu Management",
                                                    $"Style {StyleAlias} not found found menu {Menu.MenuAlias}",
                                                    Monitoring.EventCodes.WFCollateral)
                        End If
                    End If
                End If
                Return Menu
            Catch ex As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "Menu Management", "GetMenuFromDatabase Error : " & ex.Message, Monitoring.EventCodes.WFCollateral, ex)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' All menus share one Hashtable. It is read from the cache, extended, and saved back
        ''' whole.
        ''' </summary>
        Private Function GetMenuFromCache(MenuId As Integer, StyleAlias As String) As ValueObjects.Menu
            Dim Cache As Hashtable = Library.CacheManagement.GetFromCache("WFMENU")
            If Cache Is Nothing Then Cache = New Hashtable
            Try
                ' Keys are "M" plus the id, plus "S" and the upper-cased style alias when one is
                ' given. For example, menu 12 with style "blue" is "M12SBLUE" and menu 12 unstyled
                ' is "M12".
                Dim CacheKey As String = "M" & MenuId.ToString
                If StyleAlias <> "" Then CacheKey &= "S" & StyleAlias.ToUpper
                If Cache.ContainsKey(CacheKey) Then Return Cache.Item(CacheKey)
                Dim Retval As New ValueObjects.Menu
                Data.DataMapping.GetItem(Retval, MenuId, , True)
                ' Only menus with a nonzero Id are stored, so a failed lookup is retried on the
                ' next call.
                If Retval IsNot Nothing AndAlso Retval.Id Then
                    If StyleAlias <> "" Then
                        Dim Style As ValueObjects.MenuStyle = Menus.Style.GetMenuStylebyAlias(StyleAlias, False)
                        If Style.Id > 0 Then
                            Retval.DefaultStyle = Style
                        Else
                            Monitoring.Events.Raise(Monitoring.EventTypes.Warning,
                                                    "Menu Management",
                                                    $"Style {StyleAlias} not found found menu {Retval.MenuAlias}",
                                                    Monitoring.EventCodes.WFCollateral)
                        End If
                    End If
                    ' Hashtable.Add throws on a duplicate key, and this check avoids that.
                    If Not Cache.ContainsKey(CacheKey) Then Cache.Add(CacheKey, Retval)
                    Library.CacheManagement.SaveToCache("WFMENU", Cache)
                End If
                Return Retval
            Catch ex As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "Menu Management", "GetMenuFromCache Error : " & ex.Message, Monitoring.EventCodes.WFCollateral, ex)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' This removes every styled and unstyled entry of one menu. The alias entry is removed
        ''' only when a WFMENU table is cached.
        ''' </summary>
        Private Sub RemoveMenuFromCache(MenuId As Integer, Optional MenuAlias As String = "")
            Dim Cache As Hashtable = Library.CacheManagement.GetFromCache("WFMENU")
            If Cache IsNot Nothing Then
                Dim Keyname As String
                Dim ToRemove As New ArrayList
                ' Keys are collected first because removing from a Hashtable while enumerating its
                ' Keys throws.
                For Each Keyname In Cache.Keys
                    ' This is a prefix test, so id 1 also removes entries for ids such as 12 or
                    ' 105. Those are reloaded on their next read.
                    If Keyname.StartsWith("M" & MenuId.ToString) Then ToRemove.Add(Keyname)
                Next
                For i As Int16 = 0 To ToRemove.Count - 1
                    Cache.Remove(ToRemove(i))
                Next
                ' An emptied table is removed rather than saved.
                If Cache.Keys.Count > 0 Then
                    Library.CacheManagement.SaveToCache("WFMENU", Cache)
                Else
                    Library.CacheManagement.RemoveFromCache("WFMENU")
                End If
                If MenuAlias <> "" Then Library.CacheManagement.RemoveFromCache("WFMEN_" & MenuAlias.ToUpper)
            End If
        End Sub

        ''' <summary>
        ''' This empties the whole menu cache. It then sweeps the HTTP cache for keys starting with
        ''' "MNURDR_" or "MNURDRULLI_".
        ''' </summary>
        Private Sub ClearCache()
            Library.CacheManagement.RemoveFromCache("WFMENU")
            ' The context check lets this run when there is no HTTP request.
            If Web.HttpContext.Current IsNot Nothing AndAlso Web.HttpContext.Current.Cache IsNot Nothing Then
                Dim Item As String = ""
                Dim cacheEnum As IDictionaryEnumerator = Web.HttpContext.Current.Cache.GetEnumerator()
                Do While cacheEnum.MoveNext
                    Item = cacheEnum.Key.ToString
                    If Item.StartsWith("MNURDR_") Or Item.StartsWith("MNURDRULLI_") Then
                        If Web.HttpContext.Current.Cache(Item) IsNot Nothing Then Web.HttpContext.Current.Cache.Remove(Item)
                    End If
                Loop
            End If
        End Sub

#End Region

        Public Function ExportMenutoFile(MenuAlias As String, Filename As String) As Boolean
            Try
                ' Empty arguments return False without touching the file system.
                If String.IsNullOrEmpty(MenuAlias) Then Return False
                If String.IsNullOrEmpty(Filename) Then Return False
                Dim Content As String = ExportMenutoMemory(MenuAlias)
                ' An empty string from ExportMenutoMemory means the alias was unknown or the
                ' export failed.
                If Content = "" Then Return False
                Library.Files.WriteFile(Filename, Content)
                Return True
            Catch ex As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "Menu Export", ex.ToString, Monitoring.EventCodes.WFCollateral, ex)
                Return False
            End Try
        End Function

        Public Function ExportMenutoMemory(MenuAlias As String) As String
            Try
                If String.IsNullOrEmpty(MenuAlias) Then Return ""
                Dim ExportMenu As New ValueObjects.Menu
                ' The alias is resolved to an id first. An unknown alias loads id 0, which the
                ' next line rejects.
                Data.DataMapping.GetItem(ExportMenu, GetIdfromAlias(MenuAlias), , True, True)
                If ExportMenu.Id < 1 Then Return ""
                ' The whole menu object is turned into a string with binary serialization.
                ' ImportMenufromMemory reads it back with the same mode.
                Return Library.Objects.ConvertObjectToString(ExportMenu, System.Configuration.SettingsSerializeAs.Binary)
            Catch ex As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "Menu Export", ex.ToString, Monitoring.EventCodes.WFCollateral, ex)
                Return ""
            End Try
        End Function

        Public Function ImportMenuFromFile(Filename As String, Optional NewAlias As String = "", Optional OwnerId As Integer = Nothing) As Integer
            Try
                ' Exit Try skips to the Return 0 after the block, so an empty filename returns 0
                ' with no event raised.
                If String.IsNullOrEmpty(Filename) Then Exit Try
                Dim Content As String = Library.Files.ReadFile(Filename)
                Return ImportMenufromMemory(Content, NewAlias, OwnerId)
            Catch ex As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "Menu Import", ex.ToString, Monitoring.EventCodes.WFCollateral, ex)
                Return 0
            End Try
            Return 0
        End Function

        Public Function ImportMenufromMemory(MenuInfo As String, Optional NewAlias As String = "", Optional OwnerId As Integer = Nothing) As Integer
            Try
                ' The content must be a binary-serialized Menu. A string that cannot be read
                ' throws and is caught below, returning 0.
                Dim Menu As ValueObjects.Menu = Library.Objects.GetObjectFromString(GetType(ValueObjects.Menu), System.Configuration.SettingsSerializeAs.Binary, MenuInfo)
                If Menu Is Nothing Then Return 0
                If Menu.MenuAlias = "" Then Return 0
                'Import Menu Style
                Dim importmenuStyleReturn As Integer = Style.Management.ImportMenuStylefromMemory(Style.Management.ExportMenuStyletoMemory(Menu.DefaultStyle))
                Data.DataMapping.GetItem(Menu.DefaultStyle, importmenuStyleReturn)
                'Set optional new menu alias
                If NewAlias <> "" Then Menu.MenuAlias = NewAlias
                'Set optional new owner
                If OwnerId <> Nothing And OwnerId <> Menu.Owner.Id Then
                    Dim Owner As New ValueObjects.Owner
                    Data.DataMapping.GetItem(Owner, OwnerId)
                    If Owner.Id = 0 Then
                        Monitoring.Events.Raise(Monitoring.EventTypes.Error, "ImportMenu", "Provided Owner Id not found : " & OwnerId, Monitoring.EventCodes.WFCollateral)
                        ' This stops before the menu is added, but the style import above has
                        ' already run.
                        Return 0
                    End If
                    Menu.Owner = Owner
                End If

                'Check if Menu exists

                Dim ExMenu As ValueObjects.Menu = Configuration.GetMenuConfigbyAlias(Menu.MenuAlias)
                ' A clashing alias gets the first free name of the form "Imported <alias> # n" for
                ' n from 1 to 50. For example, when "Main" and "Imported Main # 1" exist, the
                ' result is "Imported Main # 2".
                If ExMenu IsNot Nothing AndAlso ExMenu.Id > 0 Then
                    Dim newMenuName As String = String.Format("Imported {0} # {1}", ExMenu.MenuAlias, 0)
                    Dim counter As Int16 = 0
                    While counter < 50
                        counter += 1
                        newMenuName = String.Format("Imported {0} # {1}", Menu.MenuAlias, counter)
                        ExMenu = Configuration.GetMenuConfigbyAlias(newMenuName)
                        If ExMenu Is Nothing OrElse ExMenu.Id < 1 Then Exit While
                    End While
                    ' If all 50 names are taken, the last one tried ("# 50") is kept.
                    Menu.MenuAlias = newMenuName
                End If
                'Add basic Menu
                Dim NewMenu As New ValueObjects.Menu
                NewMenu.DefaultStyle = Menu.DefaultStyle
                NewMenu.Editors = Menu.Editors
                NewMenu.Languages = Menu.Languages
                NewMenu.MenuAlias = Menu.MenuAlias
                NewMenu.Owner = Menu.Owner
                NewMenu.Readers = Menu.Readers
                Data.DataMapping.AddItem(NewMenu)
                'Add Menu Items - Warning, Circular reference on parents not implemented
                For Each Item As ValueObjects.MenuItem In Menu.Items
                    ' Each item gets Id 0 and is pointed at NewMenu before AddItem. This ties the
                    ' items to the new menu, not to the exported one.
                    Item.Id = 0
                    Item.ParentMenu = NewMenu
                    Data.DataMapping.AddItem(Item)
                Next
                ' 0 is returned on any failure. Steps that already ran, such as the style import
                ' or the menu insert, are not undone.
                Return NewMenu.Id
            Catch ex As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "Menu Style Import", ex.ToString, Monitoring.EventCodes.WFCollateral, ex)
                Return 0
            End Try
        End Function
    End Class
End Class
