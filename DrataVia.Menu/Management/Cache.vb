Imports DrataVia.Library

Namespace Management

    ''' <summary>
    ''' Every cached menu entry shares the prefix "WFCache.DrataVia.Objects.Menu": the DataMapper
    ''' items and lists of menus, menu items and translations, and the markup of Render.Tags.
    ''' </summary>
    Public Class Cache

        Public Shared Sub ClearAllCache()
            CacheManagement.ClearAllCache("WFCache." & GetType(Objects.Menu).FullName)
        End Sub

    End Class

End Namespace
