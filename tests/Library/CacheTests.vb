Imports DrataVia.Library
Imports DrataVia.Library.CacheManagement
Imports Xunit

Namespace Library

    Public Class CacheTests

        <Fact>
        Public Sub SavedValueIsReadBackAndGoneAfterRemoval()
            CacheManagement.SaveToCache("Tests.Cache.Order-5", "order five", CacheType.Standard)
            Assert.Equal("order five", CacheManagement.GetFromCache("Tests.Cache.Order-5"))
            Assert.True(CacheManagement.CacheContains("Tests.Cache.Order-5"))

            CacheManagement.RemoveFromCache("Tests.Cache.Order-5")
            Assert.Null(CacheManagement.GetFromCache("Tests.Cache.Order-5"))
            Assert.False(CacheManagement.CacheContains("Tests.Cache.Order-5"))
        End Sub

        <Fact>
        Public Sub NoCacheAndZeroSecondsSaveNothing()
            CacheManagement.SaveToCache("Tests.Cache.None", "x", CacheType.None)
            CacheManagement.SaveToCache("Tests.Cache.Zero", "x", 0)
            Assert.False(CacheManagement.CacheContains("Tests.Cache.None"))
            Assert.False(CacheManagement.CacheContains("Tests.Cache.Zero"))
        End Sub

        <Fact>
        Public Sub ClearAllCacheRemovesOnlyKeysWithThePrefix()
            CacheManagement.SaveToCache("Tests.Clear.A.1", 1, CacheType.Application)
            CacheManagement.SaveToCache("Tests.Clear.A.2", 2, 60)
            CacheManagement.SaveToCache("Tests.Clear.B.1", 3, CacheType.OneHour)

            CacheManagement.ClearAllCache("Tests.Clear.A.")

            Assert.False(CacheManagement.CacheContains("Tests.Clear.A.1"))
            Assert.False(CacheManagement.CacheContains("Tests.Clear.A.2"))
            Assert.Equal(3, CacheManagement.GetFromCache("Tests.Clear.B.1"))
        End Sub

        <Fact>
        Public Sub EntryGoesWhenItsDependencyIsCleared()
            ' The dependency is a list prefix with no entry of its own, as DataMapper passes it.
            CacheManagement.SaveToCache("Tests.Dep.Order.Item.Id-5", "order", CacheType.Standard, "Tests.Dep.Line.List")
            Assert.Equal("order", CacheManagement.GetFromCache("Tests.Dep.Order.Item.Id-5"))

            CacheManagement.ClearAllCache("Tests.Dep.Line.List")
            Assert.Null(CacheManagement.GetFromCache("Tests.Dep.Order.Item.Id-5"))
        End Sub

    End Class

End Namespace
