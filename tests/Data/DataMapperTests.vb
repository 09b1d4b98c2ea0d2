' Exercises DBContext, the data mapper over NHibernate, on Location, Owner, User, Membership and
' UserInfo rows. It covers adding, reading, filtered and sorted listing, counting, updating and
' deleting, both one item at a time and in bulk. Each test makes its names unique with NewName and
' deletes what it adds. Reads that must see the table pass CacheType.NoCache. Reads left on the
' default cache check that writes and deletes leave no stale cached entries behind.
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.Library.CacheManagement
Imports DrataVia.Objects
Imports Xunit

Namespace Data

    ''' <summary>
    ''' DBContext (DrataVia.DataMapper) over NHibernate against the WFFramework database (MariaDB), with the
    ''' entities of DrataVia.Objects as their DMP attributes map them.
    ''' </summary>
    Public Class DataMapperTests

        ''' <summary>
        ''' Returns the prefix plus the first 10 hex digits of a new GUID, so "loc" gives a
        ''' 13-character name that rows from other runs do not match.
        ''' </summary>
        Private Shared Function NewName(prefix As String) As String
            Return prefix & Guid.NewGuid().ToString("N").Substring(0, 10)
        End Function

        ''' <summary>
        ''' Builds a single condition, Name = name. Callers attach AND and OR branches through its
        ''' AndFilter and OrFilter lists.
        ''' </summary>
        Private Shared Function NameIs(name As String) As FilterItem
            Return Filter.CreateFilter(Expressions.CreateFilter("Name", IListFilter.CompareType.Equal, name))
        End Function

        <Fact>
        Public Sub LocationIsAddedReadListedUpdatedAndDeleted()
            Dim name As String = NewName("loc")
            Dim location As New Location With {.Name = name, .TimeZone = 3}

            DBContext.AddItem(location)
            ' AddItem writes the generated key back into the object.
            Assert.True(location.Id > 0)

            Dim read As Location = DBContext.GetItem(Of Location)(location.Id)
            Assert.Equal(name, read.Name)
            Assert.Equal(3, read.TimeZone)

            Dim listed As List(Of Location) = DBContext.ListItems(Of Location)(Nothing, NameIs(name)).ToList()
            Assert.Equal(location.Id, Assert.Single(listed).Id)

            read.TimeZone = -2
            DBContext.UpdateItem(read)
            ' NoCache forces a database read, so the new zone proves that UpdateItem reached the
            ' table.
            Assert.Equal(-2, DBContext.GetItem(Of Location)(location.Id, Cache:=CacheType.NoCache).TimeZone)

            DBContext.DeleteItem(read)
            ' This read stays on the default cache, so a deleted item must not still be served
            ' from the cache.
            Assert.Null(DBContext.GetItem(Of Location)(location.Id))
            Assert.Empty(DBContext.ListItems(Of Location)(Nothing, NameIs(name), Cache:=CacheType.NoCache))
        End Sub

        <Fact>
        Public Sub FiltersCombineAndOrLikeSortAndCount()
            Dim prefix As String = NewName("flt")
            For zone As Integer = 1 To 3
                DBContext.AddItem(New Location With {.Name = prefix & zone, .TimeZone = zone})
            Next

            ' Name like prefix% and TimeZone >= 2, sorted by TimeZone descending: zones 3 and 2.
            Dim wanted As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("Name", IListFilter.CompareType.Like, prefix & "%"))
            wanted.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("TimeZone", IListFilter.CompareType.GreaterThanEqual, 2)))
            ' False sorts descending, so zone 3 comes before zone 2. The True sort further down is
            ' ascending.
            Dim zones = DBContext.ListItems(Of Location)(Sort.CreateSortList("TimeZone", False), wanted, Cache:=CacheType.NoCache).Select(Function(l) l.TimeZone)
            Assert.Equal({3, 2}, zones)
            ' CountItems takes the same filter object as ListItems and agrees with the two listed
            ' rows.
            Assert.Equal(2, DBContext.CountItems(Of Location)(wanted, Cache:=CacheType.NoCache))

            ' (Name = prefix1 and TimeZone = 1) or Name = prefix3: zones 1 and 3.
            Dim either As FilterItem = NameIs(prefix & "1")
            either.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("TimeZone", IListFilter.CompareType.Equal, 1)))
            ' prefix1 with zone 1 matches the AND pair, and prefix3 matches the OR branch. prefix2
            ' matches neither.
            either.OrFilter.Add(NameIs(prefix & "3"))
            Dim found = DBContext.ListItems(Of Location)(Sort.CreateSortList("TimeZone", True), either, Cache:=CacheType.NoCache).Select(Function(l) l.TimeZone)
            Assert.Equal({1, 3}, found)

            ' Deleted by class and key, as pages that know the class only at run time do.
            For Each item As Location In DBContext.ListItems(Of Location)(Nothing, Filter.CreateFilter(Expressions.CreateFilter("Name", IListFilter.CompareType.Like, prefix & "%")), Cache:=CacheType.NoCache)
                ' The empty third argument is passed as it is. The class and the integer key pick
                ' the row.
                DBContext.DeleteItem(GetType(Location), item.Id, "")
            Next
            ' Reuses the earlier filter: with all three rows gone, its count drops from 2 to 0.
            Assert.Equal(0, DBContext.CountItems(Of Location)(wanted, Cache:=CacheType.NoCache))
        End Sub

        <Fact>
        Public Sub BulkUpdatedAndDeletedLocationIsNotReadFromTheCache()
            Dim name As String = NewName("blk")
            Dim location As New Location With {.Name = name, .TimeZone = 1}
            DBContext.AddItem(location)
            ' Read once, so the cache holds it.
            Assert.Equal(1, DBContext.GetItem(Of Location)(location.Id).TimeZone)

            ' The new zone is carried by a fresh Location built from the id and name, not by the
            ' cached instance.
            DBContext.BulkUpdate({New Location(location.Id, name) With {.TimeZone = 4}})
            ' This read uses the default cache, so the value 4 shows that the bulk update
            ' refreshed or dropped the copy cached above.
            Assert.Equal(4, DBContext.GetItem(Of Location)(location.Id).TimeZone)

            ' The item to delete is read with NoCache. After the delete, the default-cache read
            ' must return Nothing.
            DBContext.BulkDelete({DBContext.GetItem(Of Location)(location.Id, Cache:=CacheType.NoCache)})
            Assert.Null(DBContext.GetItem(Of Location)(location.Id))
        End Sub

        <Fact>
        Public Sub BulkUpdateLeavesTheSharedSessionFactoryOpen()
            Dim name As String = NewName("bsf")
            Dim location As New Location With {.Name = name, .TimeZone = 1}
            DBContext.AddItem(location)

            DBContext.BulkUpdate({New Location(location.Id, name) With {.TimeZone = 2}})
            ' Session factories are shared per mapped type, so BulkUpdate must leave Location's
            ' factory open for later work.
            Assert.False(Adapter.NHibernateAdapter.GetSessionFactory(GetType(Location)).IsClosed)

            DBContext.DeleteItem(location)
        End Sub

        <Fact>
        Public Sub BulkVariantsOnAnOrdinarySessionReachTheDatabase()
            ' The variants DBContext falls back to under remoting.
            Dim proxy As New Adapter.NHibernateProxy()
            Dim name As String = NewName("bsr")
            Dim location As New Location With {.Name = name, .TimeZone = 1}
            DBContext.AddItem(location)

            ' The R variants are called directly on a proxy in this process, so they run on an
            ' ordinary session, not through remoting.
            proxy.BulkUpdateR({New Location(location.Id, name) With {.TimeZone = 5}})
            Assert.Equal(5, DBContext.GetItem(Of Location)(location.Id, Cache:=CacheType.NoCache).TimeZone)

            proxy.BulkDeleteR({DBContext.GetItem(Of Location)(location.Id, Cache:=CacheType.NoCache)})
            Assert.Null(DBContext.GetItem(Of Location)(location.Id, Cache:=CacheType.NoCache))

            Dim ownerId As Integer = New Random().Next(100000000, Integer.MaxValue)
            ' Owner is inserted with an explicit random key from the upper integer range. The
            ' second argument, False, is passed as it is.
            proxy.BulkInsertR({New Owner(ownerId, name)}, False)
            Dim owner As Owner = DBContext.GetItem(Of Owner)(ownerId, Cache:=CacheType.NoCache)
            Assert.NotNull(owner)
            DBContext.DeleteItem(owner)
        End Sub

        <Fact>
        Public Sub UserKeepsItsMembershipColumnsInTheJoinedTable()
            Dim login As String = NewName("dmu")
            Dim user As New User With {.Login = login, .FullName = "Data Mapper", .Password = "pwd-" & login, .IsApproved = True}

            DBContext.AddItem(user)

            ' FindItem looks the user up by property name and value, here the login.
            Dim read As User = DBContext.FindItem(Of User)("Login", login, Cache:=CacheType.NoCache)
            Assert.Equal(user.Id, read.Id)
            Assert.Equal("pwd-" & login, read.Password)
            Assert.True(read.IsApproved)
            ' The membership row carries the user's key.
            Dim membership As Membership = DBContext.GetItem(Of Membership)(user.Id, Cache:=CacheType.NoCache)
            Assert.Equal("pwd-" & login, membership.Password)

            ' A second user with the same login is refused before it reaches the database.
            Dim twin As New User With {.Login = login, .FullName = "Twin"}
            Dim refused As UniqueException = Assert.Throws(Of UniqueException)(Sub() DBContext.AddItem(twin))
            ' The refusal names the property whose value clashed.
            Assert.Equal("Login", refused.PropertyName)

            DBContext.DeleteItem(read)
            Assert.Null(DBContext.FindItem(Of User)("Login", login, Cache:=CacheType.NoCache))
        End Sub

        <Fact>
        Public Sub UserWithoutMembershipRowIsFound()
            Dim login As String = NewName("dmw")
            ' UserInfo is saved without a membership row, so this user has only its main row.
            Dim info As New UserInfo With {.Login = login, .FullName = "No Membership"}
            DBContext.AddItem(info)

            Dim read As User = DBContext.GetItem(Of User)(info.Id, Cache:=CacheType.NoCache)
            Assert.Equal(login, read.Login)
            ' With no membership row, the joined columns are empty and IsApproved reads False.
            Assert.False(read.IsApproved)

            ' Deletes through the generic overload, which takes the key as a string.
            DBContext.DeleteItem(Of UserInfo)(info.Id.ToString())
        End Sub

    End Class

End Namespace
