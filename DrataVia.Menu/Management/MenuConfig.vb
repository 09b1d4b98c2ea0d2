' Reads and writes menus through DBContext and reports each write as an information event. GetInfo
' and GetInfobyAlias load a menu with its Items through the same preload path. Add, Update and
' Delete clear the cache only after their database calls succeed. Delete first lists the menu's
' items through MenuItem.List and deletes them one by one, then deletes the menu itself.
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.Library.CacheManagement
Imports DrataVia.Monitoring

Namespace Management

    ''' <summary>
    ''' Menus (WFMEN_MENU). A menu is read with its items and without the shared cache, because
    ''' the renderers filter and translate the items of the object they get. Writes clear the
    ''' menu cache. Failures are logged under code 101000 and give Nothing, -1 or False.
    ''' </summary>
    Public Class MenuConfig

        ''' <summary>
        ''' The property path "Items(0).Name" makes the Items collection load along with the menu. A
        ''' new list is built on each call, so no caller shares it with another.
        ''' </summary>
        Private Shared Function ItemsPreload() As List(Of String)
            Return New List(Of String) From {"Items(0).Name"}
        End Function

        Public Shared Function GetInfo(ByVal Id As Integer) As Objects.Menu
            Try
                Return DBContext.GetItem(Of Objects.Menu)(Id, Nothing, ItemsPreload(), CacheType.NoCache)
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Menu.Management.MenuConfig.GetInfo", ex.ToString, EventCodes.Framework, ex)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' The alias is matched ignoring case. Nothing when no menu has it.
        ''' </summary>
        Public Shared Function GetInfobyAlias(ByVal MenuAlias As String) As Objects.Menu
            ' A blank alias returns Nothing without a query. ImportFromFile takes Nothing to mean
            ' the alias is free.
            If String.IsNullOrWhiteSpace(MenuAlias) Then Return Nothing
            Try
                Dim found As IEnumerable(Of Objects.Menu) = DBContext.ListItems(Of Objects.Menu)(Nothing, Filter.CreateFilter(Expressions.CreateFilter("MenuAlias", IListFilter.CompareType.Equals, MenuAlias, True)), Nothing, 0, 0, ItemsPreload(), True, CacheType.NoCache)
                If found Is Nothing Then Return Nothing
                ' No sort is given, so if more than one menu matches, which one comes first is not
                ' fixed.
                Return found.FirstOrDefault()
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Menu.Management.MenuConfig.GetInfobyAlias", ex.ToString, EventCodes.Framework, ex)
                Return Nothing
            End Try
        End Function

        Public Shared Function List(Optional ByVal SortFields As List(Of ISortCriteria) = Nothing, Optional ByVal ListFilter As FilterItem = Nothing, Optional ByVal MaximumRows As Integer = 0, Optional ByVal StartRowIndex As Integer = 0, Optional ByVal PreloadProperties As List(Of String) = Nothing) As IEnumerable(Of Objects.Menu)
            Try
                Dim result As IEnumerable(Of Objects.Menu) = DBContext.ListItems(Of Objects.Menu)(SortFields, ListFilter, Nothing, MaximumRows, StartRowIndex, PreloadProperties)
                ' Never returns Nothing: a null result and an error both give an empty list, so
                ' callers can enumerate it directly.
                Return If(result, New List(Of Objects.Menu))
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Menu.Management.MenuConfig.List", ex.ToString, EventCodes.Framework, ex)
                Return New List(Of Objects.Menu)
            End Try
        End Function

        ''' <summary>
        ''' Returns the new Id, which is also set on MenuInfo.
        ''' </summary>
        Public Shared Function Add(ByVal MenuInfo As Objects.Menu) As Integer
            Try
                DBContext.AddItem(MenuInfo)
                ' If AddItem throws, this is skipped and the cache is left as it was.
                Cache.ClearAllCache()
                Events.Raise(EventTypes.Information, "Menu.Management.MenuConfig.Add", "Menu : " & MenuInfo.MenuAlias & " Id : " & MenuInfo.Id, EventCodes.Framework)
                ' On failure the result is -1; ImportFromFile treats any value below 1 as failure.
                Return MenuInfo.Id
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Menu.Management.MenuConfig.Add", ex.ToString, EventCodes.Framework, ex)
                Return -1
            End Try
        End Function

        Public Shared Function Update(ByVal MenuInfo As Objects.Menu) As Boolean
            Try
                DBContext.UpdateItem(MenuInfo)
                Cache.ClearAllCache()
                Events.Raise(EventTypes.Information, "Menu.Management.MenuConfig.Update", "Menu : " & MenuInfo.MenuAlias & " Id : " & MenuInfo.Id, EventCodes.Framework)
                Return True
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Menu.Management.MenuConfig.Update", ex.ToString, EventCodes.Framework, ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The menu's items are deleted before the menu. A missing menu counts as deleted.
        ''' </summary>
        Public Shared Function Delete(ByVal Id As Integer) As Boolean
            Try
                ' The items are selected by the menu's Id through ParentMenu.Id.
                Dim items As IEnumerable(Of Objects.MenuItem) = MenuItem.List(Nothing, Filter.CreateFilter(Expressions.CreateFilter("ParentMenu.Id", IListFilter.CompareType.Equals, Id, True)), 0, 0, Nothing)
                ' ToArray reads the whole list before the first delete, so deleting does not
                ' change the sequence being enumerated.
                For Each item As Objects.MenuItem In items.ToArray()
                    DBContext.DeleteItem(item)
                Next
                ' If an item delete above throws, the items already deleted stay deleted, the menu
                ' remains and the result is False.
                DBContext.DeleteItem(Of Objects.Menu)(CStr(Id), Nothing, False)
                Cache.ClearAllCache()
                Events.Raise(EventTypes.Information, "Menu.Management.MenuConfig.Delete", "Id : " & Id, EventCodes.Framework)
                Return True
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Menu.Management.MenuConfig.Delete", ex.ToString, EventCodes.Framework, ex)
                Return False
            End Try
        End Function

    End Class

End Namespace
