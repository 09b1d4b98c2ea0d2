' Wraps the ASP.NET application cache for the news module. Keys are lower-cased and entries expire
' on an absolute or sliding time read from settings. Entries can depend on other cache keys. A
' fixed marker entry ties output-cached responses to news changes: AddCacheDependency makes sure
' the marker exists and links the current response to it, and ExpirePublicCache replaces the
' marker so those responses are invalidated. Helpers also build the virtual and physical folder
' paths for a news item.
Imports System.Web
Imports System.Web.Caching


Imports DrataVia.ValdaRex.Management
Imports DrataVia.Library


Namespace CentralNoticias

Public Module Tools

    Public Sub SaveToCache(cacheKey As String, itemValue As Object, dependencyKey As String, useStaticCache As Boolean)

        If String.IsNullOrEmpty(cacheKey) OrElse itemValue Is Nothing OrElse HttpContext.Current Is Nothing Then
            Exit Sub
        End If

        Dim cacheDurationInMinutes As Integer = 0
        If useStaticCache Then
            ' Durations are in minutes and default to 30. A setting of 0 turns caching off for
            ' that mode.
            cacheDurationInMinutes = Library.Settings.GetSetting("WFFramework.Cache.Static", 30)
        Else
            cacheDurationInMinutes = Library.Settings.GetSetting("WFFramework.Cache.TimeSpan", 30)
        End If

        If cacheDurationInMinutes = 0 Then
            Exit Sub
        End If

        ' GetFromCache and RemoveFromCache lower-case keys too, so all three methods address the
        ' same entry whatever the caller's casing.
        cacheKey = cacheKey.ToLower()

        Dim cacheDependency As CacheDependency = Nothing
        If Not String.IsNullOrEmpty(dependencyKey) Then
            ' dependencyKey is a semicolon-separated list of other cache keys, lower-cased to
            ' match stored keys. The entry is evicted when any of those keys changes or is
            ' removed.
            Dim dependencies() As String = dependencyKey.ToLower().Split(";"c)
            cacheDependency = New CacheDependency(Nothing, dependencies)
        End If


        ' The static branch uses an absolute expiry. An existing entry is replaced only when its
        ' value differs by Equals, so storing an equal value keeps the original expiry time.
        If useStaticCache Then

            If HttpContext.Current.Cache(cacheKey) IsNot Nothing Then
                If Not HttpContext.Current.Cache(cacheKey).Equals(itemValue) Then
                    HttpContext.Current.Cache.Insert(cacheKey, itemValue, cacheDependency, Now.AddMinutes(cacheDurationInMinutes), TimeSpan.Zero, CacheItemPriority.Normal, Nothing)
                End If
            Else
                HttpContext.Current.Cache.Add(cacheKey, itemValue, cacheDependency, Now.AddMinutes(cacheDurationInMinutes), TimeSpan.Zero, CacheItemPriority.Normal, Nothing)
            End If

        Else
            ' The non-static branch uses a sliding expiry. Cache.Add does not overwrite an
            ' existing key, so any old entry is removed first.
            If HttpContext.Current.Cache(cacheKey) IsNot Nothing Then
                HttpContext.Current.Cache.Remove(cacheKey)
            End If
            HttpContext.Current.Cache.Add(cacheKey, itemValue, cacheDependency, Date.MaxValue, TimeSpan.FromMinutes(cacheDurationInMinutes), CacheItemPriority.Normal, Nothing)
        End If
    End Sub


    Public Function GetFromCache(cacheKey As String) As Object
        cacheKey = cacheKey.ToLower()
        If String.IsNullOrEmpty(cacheKey) Then
            Return Nothing
        End If

        If HttpContext.Current Is Nothing Then
            Return Nothing
        End If

        Return HttpContext.Current.Cache(cacheKey)
    End Function

    Public Sub RemoveFromCache(cacheKey As String)

        If HttpContext.Current Is Nothing Then
            Exit Sub
        End If

        cacheKey = cacheKey.ToLower()
        If String.IsNullOrEmpty(cacheKey) Then
            Exit Sub
        End If

        HttpContext.Current.Cache.Remove(cacheKey)

    End Sub

    Public Sub AddCacheDependency()
        ' The value of the marker does not matter, only its replacement does. NotRemovable stops
        ' memory pressure from evicting it and silently invalidating cached pages.
        Dim cacheKey = "WFCENTRAL.NEWS.OUTPUTCACHE"

        If HttpContext.Current.Cache(cacheKey) Is Nothing Then
            HttpContext.Current.Cache.Insert(cacheKey, Now.ToString(System.DateTime.Now.ToString("yyyyMMddHHmm")), Nothing, Date.MaxValue, TimeSpan.Zero, CacheItemPriority.NotRemovable, Nothing)
        End If

        ' Makes the current response's output cache depend on the marker, so ExpirePublicCache
        ' drops this page from the output cache.
        HttpContext.Current.Response.AddCacheItemDependency(cacheKey)
    End Sub


    Public Sub ExpirePublicCache()
        Dim cacheKey = "WFCENTRAL.NEWS.OUTPUTCACHE"
        ' Insert overwrites the marker even if it exists, which invalidates all dependent output.
        ' Mono's cache cannot replace a NotRemovable entry in place, so the old marker is removed first.
        HttpContext.Current.Cache.Remove(cacheKey)
        HttpContext.Current.Cache.Insert(cacheKey, Now.ToString(System.DateTime.Now.ToString("yyyyMMddHHmm")), Nothing, Date.MaxValue, TimeSpan.Zero, CacheItemPriority.NotRemovable, Nothing)
    End Sub

    Public Function NewsPath(newsInfoId As Integer) As String
        ' The "000" format pads ids to at least three digits, e.g. 7 becomes ITEM_007 and 1234
        ' stays ITEM_1234. This version builds a virtual path with forward slashes.
        Return ValdaRex.Management.Settings.AppSettings.Paths.AppData & "CentralNoticias/ITEM_" & newsInfoId.ToString("000") & "/"
    End Function


    Public Function NewsPathPhysical(newsInfoId As Integer) As String
        ' Same folder as NewsPath but built on the physical AppData root with backslashes.
        Return ValdaRex.Management.Settings.AppSettings.Paths.AppDataPhysical & "CentralNoticias\ITEM_" & newsInfoId.ToString("000") & "\"
    End Function

End Module

End Namespace
