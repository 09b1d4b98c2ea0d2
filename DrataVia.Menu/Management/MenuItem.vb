' Reads and writes menu items through static wrappers around DBContext, each catching its own
' exception and logging it instead of rethrowing. The alias-and-Url lookup resolves the menu
' through MenuConfig, builds a two-condition filter and hands it to the general List, which turns
' a null result into an empty list. Add, Update and Delete clear the cache only after the
' DBContext write returns, then log the item's name or Id. Tools.LoadMenuInfo calls Update to
' store the Hierarchy codes it renumbers for duplicates.
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.Library.CacheManagement
Imports DrataVia.Monitoring

Namespace Management

    ''' <summary>
    ''' Items of the menus (WFMEI_MENUITEM). Writes clear the menu cache. Failures are logged under
    ''' code 101000 and give Nothing, an empty list, -1 or False.
    ''' </summary>
    Public Class MenuItem

        ''' <summary>
        ''' PreloadProperties names the related values to load with the item, such as
        ''' "ParentMenu.MenuAlias".
        ''' </summary>
        Public Shared Function GetInfo(ByVal Id As Integer, Optional ByVal PreloadProperties As List(Of String) = Nothing) As Objects.MenuItem
            Try
                ' PreloadProperties passes straight through to DBContext. Nothing is also the
                ' result of any caught exception.
                Return DBContext.GetItem(Of Objects.MenuItem)(Id, Nothing, PreloadProperties)
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Menu.Management.MenuItem.GetInfo", ex.ToString, EventCodes.Framework, ex)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' The items of the menu with this alias whose Url is Url, both matched ignoring case. An
        ''' unknown menu gives an empty list.
        ''' </summary>
        Public Shared Function List(ByVal MenuAlias As String, ByVal Url As String) As IEnumerable(Of Objects.MenuItem)
            ' This lookup sits outside any Try, so an exception from MenuConfig reaches the caller
            ' instead of being logged.
            Dim menuInfo As Objects.Menu = MenuConfig.GetInfobyAlias(MenuAlias)
            ' An Id below 1 is treated like a missing menu, so no query runs.
            If menuInfo Is Nothing OrElse menuInfo.Id < 1 Then Return New List(Of Objects.MenuItem)
            Dim itemFilter As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("ParentMenu.Id", IListFilter.CompareType.Equals, menuInfo.Id, True))
            ' Adding to AndFilter makes both conditions required, so an item must belong to this
            ' menu and carry this Url.
            itemFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Url", IListFilter.CompareType.Equals, Url, True)))
            ' Delegates to the general overload with no sort, zero paging values and no preloads,
            ' so its empty-list-on-failure rule applies here too.
            Return List(Nothing, itemFilter, 0, 0, Nothing)
        End Function

        Public Shared Function List(Optional ByVal SortFields As List(Of ISortCriteria) = Nothing, Optional ByVal ListFilter As FilterItem = Nothing, Optional ByVal MaximumRows As Integer = 0, Optional ByVal StartRowIndex As Integer = 0, Optional ByVal PreloadProperties As List(Of String) = Nothing) As IEnumerable(Of Objects.MenuItem)
            Try
                Dim result As IEnumerable(Of Objects.MenuItem) = DBContext.ListItems(Of Objects.MenuItem)(SortFields, ListFilter, Nothing, MaximumRows, StartRowIndex, PreloadProperties)
                ' A null from ListItems becomes an empty list, so callers can enumerate the result
                ' without a null check.
                Return If(result, New List(Of Objects.MenuItem))
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Menu.Management.MenuItem.List", ex.ToString, EventCodes.Framework, ex)
                Return New List(Of Objects.MenuItem)
            End Try
        End Function

        ''' <summary>
        ''' Returns the new Id, which is also set on ItemInfo. ItemInfo.ParentMenu names the menu.
        ''' </summary>
        Public Shared Function Add(ByVal ItemInfo As Objects.MenuItem) As Integer
            Try
                DBContext.AddItem(ItemInfo)
                ' Runs only after AddItem returns. If the cache clear or the log call throws, -1
                ' is returned although the row is already stored.
                Cache.ClearAllCache()
                Events.Raise(EventTypes.Information, "Menu.Management.MenuItem.Add", "Name : " & ItemInfo.Name & " Id : " & ItemInfo.Id, EventCodes.Framework)
                Return ItemInfo.Id
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Menu.Management.MenuItem.Add", ex.ToString, EventCodes.Framework, ex)
                Return -1
            End Try
        End Function

        Public Shared Function Update(ByVal ItemInfo As Objects.MenuItem) As Boolean
            Try
                DBContext.UpdateItem(ItemInfo)
                Cache.ClearAllCache()
                Events.Raise(EventTypes.Information, "Menu.Management.MenuItem.Update", "Name : " & ItemInfo.Name & " Id : " & ItemInfo.Id, EventCodes.Framework)
                Return True
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Menu.Management.MenuItem.Update", ex.ToString, EventCodes.Framework, ex)
                Return False
            End Try
        End Function

        Public Shared Function Delete(ByVal Id As Integer) As Boolean
            Try
                ' DeleteItem takes the key as text, so Id 12 is passed as "12".
                DBContext.DeleteItem(Of Objects.MenuItem)(CStr(Id), Nothing, False)
                Cache.ClearAllCache()
                Events.Raise(EventTypes.Information, "Menu.Management.MenuItem.Delete", "Id : " & Id, EventCodes.Framework)
                Return True
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Menu.Management.MenuItem.Delete", ex.ToString, EventCodes.Framework, ex)
                Return False
            End Try
        End Function

    End Class

End Namespace
