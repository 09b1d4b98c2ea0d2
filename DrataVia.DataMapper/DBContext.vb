' Runs all persistence through one lazily created NHibernateProxy, adding a cache in front of
' reads and cache clearing after writes. Reads build a cache key from the type, keys, filters and
' options, return a cached hit, return Nothing when an ".EMPTY" miss marker exists, and otherwise
' ask the proxy and store either the result or a new miss marker. Writes call the proxy first,
' then remove the item's entries, the class's find-miss markers and its list entries, and rewrite
' the class's relationship marker so dependent entries expire. The proxy and the remoting flag are
' set together on the first read of NHProxy, so that property must be read before _HasRemoting is
' checked. Item entries record dependencies on related entries through SaveItemtoCache, which uses
' a per-thread key set to stop recursion.
Imports DrataVia.DataMapper.Adapter
Imports DrataVia.Library.CacheManagement
Imports DrataVia.Monitoring
Imports System.Text
Imports DrataVia.Library
Imports DrataVia.Remoting
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.Adapter.Filters
Imports System.Reflection

Public Module DBContext

    ''' <summary>
    ''' Created once, by the first read of NHProxy, and reused by every later call in the module.
    ''' </summary>
    Private _NHProxy As NHibernateProxy = Nothing
    ''' <summary>
    ''' Set only inside the NHProxy getter, so it stays False until that property has been read at
    ''' least once.
    ''' </summary>
    Private _HasRemoting As Boolean = False

    ''' <summary>
    ''' Remoting client setup for NHibernateProxy runs before the New that creates the instance, and
    ''' IsConfigured is captured in the same step for the bulk methods' fallback logic.
    ''' </summary>
    Private ReadOnly Property NHProxy As NHibernateProxy
        Get
            If (_NHProxy IsNot Nothing) Then
                Return _NHProxy
            Else
                Dim RemotingHelper As New Remoting.Config("DrataVia/Remoting")
                RemotingHelper.ConfigRemotingClient(GetType(NHibernateProxy))
                _HasRemoting = RemotingHelper.IsConfigured

                _NHProxy = New NHibernateProxy
                Return _NHProxy
            End If
        End Get
    End Property

    ''' <summary>
    ''' Mapping and session calls pass straight to the proxy and never touch the cache.
    ''' </summary>
    Public Sub AddConnStringMapping(ByVal ClassName As String, ByVal ConnectionStringAlias As String)
        NHProxy.AddConnStringMapping(ClassName, ConnectionStringAlias)
    End Sub

    Public Sub RemoveConnStringMapping(ByVal ClassName As String)
        NHProxy.RemoveConnStringMapping(ClassName)
    End Sub

    Public Sub CreateSession(ByVal PersistentClasses As List(Of Type))
        NHProxy.CreateSession(PersistentClasses)
    End Sub

    ''' <summary>
    ''' The returned id is what RefreshSession, DestroySession, the transaction methods and the
    ''' SessionId parameters of the data methods take.
    ''' </summary>
    Public Function CreateSession(ByVal PersistentClass As Type) As String
        Return NHProxy.CreateSession(PersistentClass)
    End Function

    Public Sub RefreshSession(ByVal SessionId As String)
        NHProxy.RefreshSession(SessionId)
    End Sub

    Public Sub DestroySession(ByVal SessionID As String)
        NHProxy.DestroySession(SessionID)
    End Sub

#Region " Transaction Management "

    ''' <summary>
    ''' Transaction calls do not touch the cache. Each write clears its entries as soon as the proxy
    ''' call returns, not at commit, so a rollback only leaves entries removed, and later reads
    ''' reload them.
    ''' </summary>
    Public Sub StartTransaction(ByVal SessionId As String)
        NHProxy.StartTransaction(SessionId)
    End Sub

    Public Sub RollBackTransaction(ByVal SessionId As String)
        NHProxy.RollBackTransaction(SessionId)
    End Sub

    Public Sub CommitTransaction(ByVal SessionId As String)
        NHProxy.CommitTransaction(SessionId)
    End Sub

#End Region

#Region " Data Methods "

    ''' <summary>
    ''' A Nothing object fails at the first log line, before the proxy is called.
    ''' </summary>
    Public Sub AddItem(Of T)(ByRef PersistentObject As T, Optional ByVal SessionId As String = Nothing)
        WriteLog(String.Format("DataMapper AddItem Start [{0}]", PersistentObject.GetType().FullName))
        NHProxy.AddItem(PersistentObject, SessionId)
        ' Clearing reads the primary key values from the object after the insert, so any key the
        ' proxy sets on the object is the one used to build the cache keys.
        ClearItemCache(PersistentObject)
        WriteLog(String.Format("DataMapper AddItem End [{0}]", PersistentObject.GetType().FullName))
    End Sub

    ''' <summary>
    ''' Clearing runs after the proxy call and covers the object's runtime class and each of its
    ''' base classes.
    ''' </summary>
    Public Sub DeleteItem(Of T)(ByVal PersistentObject As T, Optional ByVal SessionId As String = Nothing, Optional ByVal ThrowExceptionIfNotFound As Boolean = False)
        WriteLog(String.Format("DataMapper DeleteItem Start [{0}]", PersistentObject.GetType().FullName))

        NHProxy.DeleteItem(PersistentObject, SessionId, ThrowExceptionIfNotFound)
        ClearItemCache(PersistentObject)

        WriteLog(String.Format("DataMapper DeleteItem End [{0}]", PersistentObject.GetType().FullName))
    End Sub

    ''' <summary>
    ''' Only the first primary key is used to build the cache key. With key property Id and value
    ''' "42", the cleared prefix is "WFCache.&lt;type&gt;.Item.Id-42". Only type T's entries are
    ''' cleared here, while the object overload also walks the base classes.
    ''' </summary>
    Public Sub DeleteItem(Of T)(ByVal PrimaryKeyValue As String, Optional ByVal SessionId As String = Nothing, Optional ByVal ThrowExceptionIfNotFound As Boolean = False)
        Dim PersistentObjectType As Type = GetType(T)
        WriteLog(String.Format("DataMapper DeleteItem Start [{0}]", PersistentObjectType.FullName))

        NHProxy.DeleteItem(Of T)(PrimaryKeyValue, SessionId, ThrowExceptionIfNotFound)
        ' GetPrimaryKeys throws when no property is marked as an id field, and here that check
        ' comes after the proxy call.
        Dim PrimaryKeys As List(Of String) = GetPrimaryKeys(PersistentObjectType)

        Dim keyValues As New Dictionary(Of String, String)
        keyValues.Add(PrimaryKeys(0), PrimaryKeyValue)

        ClearItemCache(PersistentObjectType, keyValues)

        WriteLog(String.Format("DataMapper DeleteItem End [{0}]", PersistentObjectType.FullName))
    End Sub

    ''' <summary>
    ''' The same dictionary drives the delete and the cache key, so its entries must be in the order
    ''' GetPrimaryKeys gives for the key to match entries written from objects.
    ''' </summary>
    Public Sub DeleteItem(Of T)(ByVal KeyValues As Dictionary(Of String, String), ByVal SessionId As String, Optional ByVal ThrowExceptionIfNotFound As Boolean = False)
        Dim PersistentObjectType As Type = GetType(T)
        WriteLog(String.Format("DataMapper DeleteItem Start [{0}]", PersistentObjectType.FullName))

        NHProxy.DeleteItem(Of T)(KeyValues, SessionId, ThrowExceptionIfNotFound)
        ClearItemCache(PersistentObjectType, KeyValues)

        WriteLog(String.Format("DataMapper DeleteItem End [{0}]", PersistentObjectType.FullName))
    End Sub

    ''' <summary>
    ''' Deletes by primary key when the class is known only at run time. The item is read first, so
    ''' a key that is not found deletes nothing.
    ''' </summary>
    Public Sub DeleteItem(ByVal PersistentObjectType As Type, ByVal PrimaryKeyValue As Object, ByVal SessionId As String)
        ' NoCache makes the existence check depend on the database rather than on a cached copy or
        ' a miss marker. The object overload then also clears base-class entries.
        Dim PersistentObject As Object = GetItem(PersistentObjectType, PrimaryKeyValue, SessionId, Nothing, CacheType.NoCache)
        If PersistentObject IsNot Nothing Then DeleteItem(PersistentObject, SessionId)
    End Sub

    ''' <summary>
    ''' Same sequence as AddItem: the proxy call, then clearing by the object's key values for its
    ''' class and base classes.
    ''' </summary>
    Public Sub UpdateItem(Of T)(ByVal PersistentObject As T, Optional ByVal SessionId As String = Nothing)
        WriteLog(String.Format("DataMapper UpdateItem Start [{0}]", PersistentObject.GetType().FullName))
        NHProxy.UpdateItem(PersistentObject, SessionId)
        ClearItemCache(PersistentObject)
        WriteLog(String.Format("DataMapper UpdateItem End [{0}]", PersistentObject.GetType().FullName))
    End Sub

    ''' <summary>
    ''' Casts the untyped result, so a miss comes back as Nothing for a reference type T.
    ''' </summary>
    Public Function GetItem(Of T)(ByVal PrimaryKey As Object,
                                  Optional ByVal SessionId As String = Nothing,
                                  Optional ByVal PreloadProperties As List(Of String) = Nothing,
                                  Optional ByVal Cache As CacheType = CacheType.Standard) As T
        Return CType(GetItem(GetType(T), PrimaryKey, SessionId, PreloadProperties, Cache), T)
    End Function

    ''' <summary>
    ''' With Cache left at Standard, loading My.Order with key 7 and id property Id uses the key
    ''' "WFCache.My.Order.Item.Id-7" and the miss marker "WFCache.My.Order.Item.Id-7.EMPTY". Because
    ''' the marker's key extends the item key, the prefix clear in ClearItemCache removes both.
    ''' PrimaryKey.ToString runs only on the cached path, so a Nothing key fails there.
    ''' </summary>
    Friend Function GetItem(ByVal PersistentObjectType As Type,
                            ByVal PrimaryKey As Object,
                            Optional ByVal SessionId As String = Nothing,
                            Optional ByVal PreloadProperties As List(Of String) = Nothing,
                            Optional ByVal Cache As CacheType = CacheType.Standard) As Object
        Try
            WriteLog(String.Format("ORM GetItem Start [{0}]", PersistentObjectType.FullName))

            ' NoCache skips both reading and writing the cache; the cache type is still passed to
            ' the proxy.
            If (Cache = CacheType.NoCache) Then
                Return NHProxy.GetItem(PersistentObjectType, PrimaryKey, SessionId, PreloadProperties, Cache)
            Else
                'if we are caching, check for the item in the cache first...
                Dim cacheKey As String = GetItemCacheKey(PersistentObjectType, PrimaryKey.ToString, PreloadProperties)
                Dim item As Object = GetFromCache(cacheKey)

                ' An entry that another cached object depends on may hold only the cache's dependency
                ' marker (a time stamp) until the item itself is read; it counts as a miss.
                If item IsNot Nothing AndAlso PersistentObjectType.IsInstanceOfType(item) Then
                    Return item
                ElseIf GetFromCache(String.Format("{0}.EMPTY", cacheKey)) IsNot Nothing Then
                    Return Nothing
                Else
                    item = NHProxy.GetItem(PersistentObjectType, PrimaryKey, SessionId, PreloadProperties, Cache)

                    If (item Is Nothing) Then
                        ' The marker's value is only tested for Nothing; True is stored under the
                        ' same cache type as the item would have been.
                        SaveToCache(String.Format("{0}.EMPTY", cacheKey), True, Cache)
                    Else
                        ' Stored through SaveItemtoCache so the entry records dependencies on
                        ' related items, lists and relationship markers.
                        SaveItemtoCache(cacheKey, item, Cache)
                    End If

                    Return item
                End If
            End If
        Finally
            WriteLog(String.Format("ORM GetItem End [{0}]", PersistentObjectType.FullName))
        End Try
    End Function

    ''' <summary>
    ''' An empty or Nothing name or value throws before any cache or proxy work. The pair becomes a
    ''' one-entry dictionary for the shared lookup.
    ''' </summary>
    Public Function FindItem(Of T)(ByVal PropertyName As String, _
                                   ByVal PropertyValue As String, _
                                   Optional ByVal SessionId As String = Nothing, _
                                   Optional ByVal PreloadProperties As List(Of String) = Nothing, _
                                   Optional ByVal Cache As CacheType = CacheType.Standard) As T
        If String.IsNullOrEmpty(PropertyName) OrElse String.IsNullOrEmpty(PropertyValue) Then
            Throw New Exception("Parameters not received for query.")
        Else
            Dim KeyValues As New Dictionary(Of String, String)
            KeyValues.Add(PropertyName, PropertyValue)

            Return CType(FindItem(GetType(T), KeyValues, SessionId, PreloadProperties, Cache), T)
        End If
    End Function

    ''' <summary>
    ''' The dictionary is passed on unchecked. Its enumeration order becomes part of the cache key.
    ''' </summary>
    Public Function FindItem(Of T)(ByVal Properties As Dictionary(Of String, String), _
                                   Optional ByVal SessionId As String = Nothing, _
                                   Optional ByVal PreloadProperties As List(Of String) = Nothing, _
                                   Optional ByVal Cache As Library.CacheManagement.CacheType = CacheType.Standard) As T
        Return CType(FindItem(GetType(T), Properties, SessionId, PreloadProperties, Cache), T)
    End Function

    Friend Function FindItem(ByVal PersistentObjectType As Type, _
                             ByVal PropertyName As String, _
                             ByVal PropertyValue As String, _
                             Optional ByVal SessionId As String = Nothing, _
                             Optional ByVal PreloadProperties As List(Of String) = Nothing, _
                             Optional ByVal Cache As CacheType = CacheType.Standard) As Object
        If String.IsNullOrEmpty(PropertyName) OrElse String.IsNullOrEmpty(PropertyValue) Then
            Throw New Exception("Parameters not received for query.")
        Else
            Dim KeyValues As New Dictionary(Of String, String)
            KeyValues.Add(PropertyName, PropertyValue)

            Return FindItem(PersistentObjectType, KeyValues, SessionId, PreloadProperties, Cache)
        End If
    End Function

    ''' <summary>
    ''' Finding My.Order by {Code: "X1"} uses the key "WFCache.My.Order.Item.FIND.Code-X1". Unlike
    ''' GetItem, any non-Nothing cached value counts as a hit, with no type check.
    ''' </summary>
    Friend Function FindItem(ByVal PersistentObjectType As Type, _
                             ByVal Properties As Dictionary(Of String, String), _
                             ByVal SessionId As String, _
                             ByVal PreloadProperties As List(Of String), _
                             ByVal Cache As CacheType) As Object
        Try
            ' Joining the dictionary joins its KeyValuePair entries, which format as "[Code, X1]".
            WriteLog(String.Format("ORM FindItem Start [{0}/{1}]", PersistentObjectType.FullName, String.Join("|", Properties)))
            If (Cache = CacheType.NoCache) Then
                Return NHProxy.FindItem(PersistentObjectType, Properties, SessionId, PreloadProperties, Cache)
            Else
                Dim cacheKey As String = GetItemCacheKey(PersistentObjectType, Properties, True, PreloadProperties)
                Dim item As Object = GetFromCache(cacheKey)

                If item IsNot Nothing Then
                    Return item
                Else
                    ' The miss marker for the example above is
                    ' "WFCache.My.Order.Item.FIND.EMPTY.Code-X1". Every find miss marker of a
                    ' class therefore shares the prefix from GetEmptyCacheKey, so one prefix clear
                    ' after any write to that class drops them all, since a changed item may now
                    ' match a find that missed.
                    Dim emptyCacheKey As String = cacheKey.Replace(String.Format("{0}.FIND", GetCachePrefix(PersistentObjectType, False)), _
                                                                   GetEmptyCacheKey(PersistentObjectType))

                    If GetFromCache(emptyCacheKey) IsNot Nothing Then
                        Return Nothing
                    Else
                        item = NHProxy.FindItem(PersistentObjectType, Properties, SessionId, PreloadProperties, Cache)
                        If (item Is Nothing) Then
                            SaveToCache(emptyCacheKey, True, Cache)
                        Else
                            ' This is the plain item key built from the found item's own primary
                            ' keys, for example "WFCache.My.Order.Item.Id-7", with no FIND segment
                            ' and no preload segments.
                            Dim entireItemCacheKey As String = GetItemCacheKey(item)

                            ' An existing entry under that key is left in place rather than
                            ' overwritten.
                            If (Not CacheContains(entireItemCacheKey)) Then
                                SaveItemtoCache(entireItemCacheKey, item, Cache)
                            End If

                            If (entireItemCacheKey <> cacheKey) Then
                                'by adding a reference to the item using the find properties, we can later invalidate the item...
                                SaveToCache(cacheKey, item, Cache, entireItemCacheKey)
                            End If
                        End If
                        Return item
                    End If
                End If
            End If
        Finally
            WriteLog(String.Format("ORM FindItem End [{0}/{1}]", PersistentObjectType.FullName, String.Join("|", Properties)))
        End Try
    End Function

    ''' <summary>
    ''' Builds at most one sort criterion and no filter. SortAscending defaults to False, so a named
    ''' sort field sorts descending unless asked otherwise.
    ''' </summary>
    Public Function ListAllItems(Of T)(Optional ByVal SortField As String = Nothing, _
                                       Optional ByVal SortAscending As Boolean = False, _
                                       Optional ByVal SessionId As String = Nothing, _
                                       Optional ByVal MaximumRows As Integer = 0, _
                                       Optional ByVal StartRowIndex As Integer = 0, _
                                       Optional ByVal PreloadProperties As List(Of String) = Nothing, _
                                       Optional ByVal Distinct As Boolean = True, _
                                       Optional ByVal Cache As CacheType = CacheType.Standard) As IEnumerable(Of T)
        Dim SortFields As List(Of ISortCriteria) = Nothing
        If (Not String.IsNullOrEmpty(SortField)) Then
            SortFields = New List(Of ISortCriteria)
            SortFields.Add(Sort.CreateSortCriteria(SortField, SortAscending))
        End If

        Return ListItems(Of T)(SortFields, Nothing, SessionId, MaximumRows, StartRowIndex, PreloadProperties, Distinct, Cache)
    End Function

    ''' <summary>
    ''' Every option is part of the key. For no sort, no filter, Distinct True, MaximumRows 20 and
    ''' StartRowIndex 40, the key is "WFCache.My.Order.List.DISTINCT.MAX20.START40".
    ''' </summary>
    Public Function ListItems(Of T)(Optional ByVal SortFields As List(Of ISortCriteria) = Nothing, _
                                    Optional ByVal ListFilter As FilterItem = Nothing, _
                                    Optional ByVal SessionId As String = Nothing, _
                                    Optional ByVal MaximumRows As Integer = 0, _
                                    Optional ByVal StartRowIndex As Integer = 0, _
                                    Optional ByVal PreloadProperties As List(Of String) = Nothing, _
                                    Optional ByVal Distinct As Boolean = True, _
                                    Optional ByVal Cache As CacheType = CacheType.Standard) As IEnumerable(Of T)
        Dim PersistentObjectType As Type = GetType(T)

        Try
            WriteLog(String.Format("ORM ListItems Start [{0}]", PersistentObjectType.FullName))

            If (Cache = CacheType.NoCache) Then
                Return NHProxy.ListItems(Of T)(SortFields, _
                                               ListFilter, _
                                               SessionId, _
                                               MaximumRows, _
                                               StartRowIndex, _
                                               PreloadProperties, _
                                               Distinct, _
                                               Cache)
            Else
                Dim cacheKey As String = GetListCacheKey(PersistentObjectType, String.Empty, SortFields, _
                                                         ListFilter, Distinct, MaximumRows, StartRowIndex, PreloadProperties)

                Dim List As IEnumerable(Of T) = GetFromCache(cacheKey)

                If (List Is Nothing) Then
                    ' Only a Nothing result from the proxy writes a miss marker; an empty list is
                    ' cached as a normal entry.
                    If GetFromCache(String.Format("{0}.EMPTY", cacheKey)) IsNot Nothing Then
                        Return Nothing
                    Else
                        List = NHProxy.ListItems(Of T)(SortFields, _
                                                       ListFilter, _
                                                       SessionId, _
                                                       MaximumRows, _
                                                       StartRowIndex, _
                                                       PreloadProperties, _
                                                       Distinct, _
                                                       Cache)

                        If List Is Nothing Then
                            SaveToCache(String.Format("{0}.EMPTY", cacheKey), True, Cache)
                        Else
                            SaveToCache(cacheKey, List, Cache)
                        End If
                    End If
                End If

                Return List
            End If
        Finally
            WriteLog(String.Format("ORM ListItems End [{0}]", PersistentObjectType.FullName))
        End Try
    End Function

    ''' <summary>
    ''' Caches the finished XML under its own key, and the ListItems call below also caches the
    ''' list, so one call can fill two entries. With NoCache the key stays empty and the save is
    ''' skipped.
    ''' </summary>
    Public Function ListXML(Of T)(Optional ByVal SortFields As List(Of ISortCriteria) = Nothing, _
                                  Optional ByVal ListFilter As FilterItem = Nothing, _
                                  Optional ByVal SessionId As String = Nothing, _
                                  Optional ByVal MaximumRows As Integer = 0, _
                                  Optional ByVal StartRowIndex As Integer = 0, _
                                  Optional ByVal PreloadProperties As List(Of String) = Nothing, _
                                  Optional ByVal Distinct As Boolean = True, _
                                  Optional ByVal Cache As CacheType = CacheType.Standard) As String
        Dim XMLString As String = String.Empty
        Dim cacheKey As String = String.Empty
        Dim PersistentObjectType As Type = GetType(T)

        Try
            If (Cache <> CacheType.NoCache) Then
                ' The "XML" suffix follows the List prefix, as in
                ' "WFCache.My.Order.List.XML.DISTINCT", so ClearListCache removes XML entries
                ' along with plain lists.
                cacheKey = GetListCacheKey(PersistentObjectType, "XML", SortFields, _
                                                ListFilter, Distinct, MaximumRows, StartRowIndex, PreloadProperties)

                XMLString = GetFromCache(cacheKey)
                If (XMLString IsNot Nothing) Then Return XMLString
            End If

            XMLString = Library.Objects.ConvertObjectToXML(ListItems(Of T)(SortFields, ListFilter, SessionId, MaximumRows, StartRowIndex, PreloadProperties, Distinct, Cache), PersistentObjectType.Name)
            If (Not String.IsNullOrWhiteSpace(cacheKey)) Then SaveToCache(cacheKey, XMLString.ToString, Cache)
        Catch ex As Exception
            ' Failures are raised as a critical event and then rethrown unchanged.
            Events.Raise(EventTypes.Critical, "ListXML (" & PersistentObjectType.ToString & ")", ex.Message, EventCodes.UnexpectedError, ex)
            Throw
        End Try

        Return XMLString
    End Function

    ''' <summary>
    ''' Same flow as ListXML, with CSV text instead of XML.
    ''' </summary>
    Public Function ListCSV(Of T)(Optional ByVal SortFields As List(Of ISortCriteria) = Nothing, _
                                  Optional ByVal ListFilter As FilterItem = Nothing, _
                                  Optional ByVal SessionId As String = Nothing, _
                                  Optional ByVal MaximumRows As Integer = 0, _
                                  Optional ByVal StartRowIndex As Integer = 0, _
                                  Optional ByVal PreloadProperties As List(Of String) = Nothing, _
                                  Optional ByVal Distinct As Boolean = True, _
                                  Optional ByVal Cache As CacheType = CacheType.Standard, _
                                  Optional ByVal AddHeader As Boolean = True) As String
        Dim CSVString As String = String.Empty
        Dim cacheKey As String = String.Empty
        Dim PersistentObjectType As Type = GetType(T)

        Try
            If (Cache <> CacheType.NoCache) Then
                ' The header choice is part of the key, so output with and without a header never
                ' share an entry.
                cacheKey = GetListCacheKey(PersistentObjectType, If(AddHeader, "CSV", "CSV.NOHEADER"), SortFields, _
                                                ListFilter, Distinct, MaximumRows, StartRowIndex, PreloadProperties)

                CSVString = GetFromCache(cacheKey)
                If (CSVString IsNot Nothing) Then Return CSVString
            End If

            CSVString = Library.Objects.ConvertListToCSV(ListItems(Of T)(SortFields, ListFilter, SessionId, MaximumRows, StartRowIndex, PreloadProperties, Distinct, Cache), AddHeader)
            If (Not String.IsNullOrWhiteSpace(cacheKey)) Then SaveToCache(cacheKey, CSVString.ToString, Cache)
        Catch ex As Exception
            Events.Raise(EventTypes.Critical, "ListCSV (" & PersistentObjectType.ToString & ")", ex.Message, EventCodes.UnexpectedError, ex)
            Throw
        End Try

        Return CSVString
    End Function

    ''' <summary>
    ''' For no filter and Distinct True, the key is "WFCache.My.Order.List.DISTINCT.COUNT". Sort and
    ''' paging are left out because they do not change the count.
    ''' </summary>
    Public Function CountItems(Of T)(Optional ByVal ListFilter As FilterItem = Nothing, _
                                     Optional ByVal Distinct As Boolean = True, _
                                     Optional ByVal Cache As CacheType = CacheType.Standard) As Integer
        Dim PersistentObjectType As Type = GetType(T)
        Try
            WriteLog(String.Format("ORM CountItems Start [{0}]", PersistentObjectType.FullName))


            If (Cache = CacheType.NoCache) Then
                Return NHProxy.CountItems(Of T)(ListFilter, Distinct, Cache)
            Else
                Dim cacheKey As String = String.Format("{0}.COUNT", GetListCacheKey(PersistentObjectType, String.Empty, Nothing, _
                                                                             ListFilter, Distinct))

                Dim countValue = GetFromCache(cacheKey)
                ' A count is an Integer and never Nothing, so zero is cached like any other value
                ' and no miss marker is needed.
                If (countValue IsNot Nothing) Then
                    Return CInt(countValue)
                Else
                    Dim count As Integer = NHProxy.CountItems(Of T)(ListFilter, Distinct, Cache)
                    SaveToCache(cacheKey, count, Cache)
                    Return count
                End If
            End If
        Finally
            WriteLog(String.Format("ORM CountItems End [{0}]", PersistentObjectType.FullName))
        End Try
    End Function

    ''' <summary>
    ''' Returns an untyped IEnumerable and uses the same hit, miss-marker and store sequence as
    ''' ListItems.
    ''' </summary>
    Public Function ListDistinctValues(Of T)(ByVal PropertyName As String, _
                                             ByVal Ascending As Boolean, _
                                             Optional ByVal ListFilter As FilterItem = Nothing, _
                                             Optional ByVal Cache As CacheType = CacheType.Standard) As IEnumerable
        Dim PersistentObjectType As Type = GetType(T)
        Try
            WriteLog(String.Format("ORM ListDistinctItems Start [{0}]", PersistentObjectType.FullName))


            If (Cache = CacheType.NoCache) Then
                Return NHProxy.ListDistinctValues(Of T)(PropertyName, Ascending, ListFilter, Cache)
            Else
                ' Distinct is passed as False so the builder adds no ".DISTINCT" of its own.
                ' Without a filter, the key for property Status is
                ' "WFCache.My.Order.List.DISTINCT.Status.True" when ascending.
                Dim cacheKey As String = String.Format("{0}.DISTINCT.{1}.{2}", GetListCacheKey(PersistentObjectType, String.Empty, Nothing, _
                                                                             ListFilter, False), PropertyName, Ascending)

                Dim List As IEnumerable = GetFromCache(cacheKey)

                If (List Is Nothing) Then
                    If GetFromCache(String.Format("{0}.EMPTY", cacheKey)) IsNot Nothing Then
                        Return Nothing
                    Else
                        List = NHProxy.ListDistinctValues(Of T)(PropertyName, Ascending, ListFilter, Cache)

                        If List Is Nothing Then
                            SaveToCache(String.Format("{0}.EMPTY", cacheKey), True, Cache)
                        Else
                            SaveToCache(cacheKey, List, Cache)
                        End If
                    End If
                End If

                Return List
            End If
        Finally
            WriteLog(String.Format("ORM ListDistinctItems End [{0}]", PersistentObjectType.FullName))
        End Try
    End Function

    ''' <summary>
    ''' The key uses the List prefix, so ClearListCache for T also removes procedure results.
    ''' </summary>
    Public Function ListProcedure(Of T)(Optional ByVal Parameters As Dictionary(Of String, Object) = Nothing, _
                                        Optional ByVal Cache As CacheType = CacheType.Standard) As IEnumerable(Of T)
        Dim PersistentObjectType As Type = GetType(T)
        Try
            WriteLog(String.Format("ORM ListProcedure Start [{0}]", PersistentObjectType.FullName))

            If (Cache = CacheType.NoCache) Then
                Return NHProxy.ListProcedure(Of T)(Parameters, Cache)
            Else
                ' Each parameter adds ".name-value", so {"@Top", 10} gives
                ' "WFCache.My.Report.List.PROCEDURE.@Top-10". The same parameters added in another order
                ' produce another key.
                Dim cacheKey As New StringBuilder
                cacheKey.Append(GetCachePrefix(PersistentObjectType, True))
                cacheKey.Append(".PROCEDURE")

                If (Parameters IsNot Nothing) Then
                    For Each key As String In Parameters.Keys
                        cacheKey.AppendFormat(".{0}-{1}", key, Parameters(key))
                    Next
                End If

                Dim cacheKeyString As String = cacheKey.ToString
                Dim List As IEnumerable(Of T) = GetFromCache(cacheKeyString)

                ' A Nothing result is neither cached nor marked as a miss, so each call that gets
                ' Nothing goes back to the proxy.
                If (List IsNot Nothing) Then
                    Return List
                Else
                    List = NHProxy.ListProcedure(Of T)(Parameters, Cache)
                    If (List IsNot Nothing) Then SaveToCache(cacheKeyString, List, Cache)
                    Return List
                End If
            End If
        Finally
            WriteLog(String.Format("ORM ListProcedure End [{0}]", PersistentObjectType.FullName))
        End Try
    End Function

#End Region

#Region " Metadata Methods "
    Private Function GetPrimaryKeys(Of T)() As List(Of String)
        Return GetPrimaryKeys(GetType(T))
    End Function

    ''' <summary>
    ''' Results are cached under "WFPKeys.&lt;full name&gt;", outside the "WFCache." prefix, so none
    ''' of the clear methods remove them. The returned list is the cached instance.
    ''' </summary>
    Public Function GetPrimaryKeys(ByVal PersistentClass As Type) As List(Of String)
        Try
            WriteLog(String.Format("ORM GetPrimaryKeys Start [{0}]", PersistentClass.FullName))

            Dim Keys As List(Of String) = GetFromCache(String.Format("WFPKeys.{0}", PersistentClass.FullName))

            If (Keys IsNot Nothing) Then
                Return Keys
            Else
                ' GetMembers without flags returns public members only, so an id on a non-public
                ' property is not found. Key order follows the order reflection reports the
                ' members in, and other methods treat Keys(0) as the single key.
                Dim m() As MemberInfo = PersistentClass.GetMembers
                Keys = New List(Of String)

                Dim mi As MemberInfo
                Dim DMP As IProperty
                For Each mi In m
                    If mi.MemberType = MemberTypes.Property Then
                        ' A property counts as a key when its attribute info is an IProperty with
                        ' IdField set.
                        DMP = CType(NHibernateAdapter.GetAttributeInfo(mi, NHibernateAdapter.AttributeTypes.PropertyInfo), IProperty)
                        If DMP IsNot Nothing AndAlso DMP.IdField Then Keys.Add(mi.Name)
                    End If
                Next

                If Keys Is Nothing OrElse Keys.Count = 0 Then Throw New Exception("Primary key could not be detected for class.")
                ' Saved with the two-argument overload, so no cache type is passed for this entry.
                SaveToCache(String.Format("WFPKeys.{0}", PersistentClass.FullName), Keys)

                Return Keys
            End If
        Finally
            WriteLog(String.Format("ORM GetPrimaryKeys End [{0}]", PersistentClass.FullName))
        End Try
    End Function
#End Region

#Region " Bulk Methods "

    ''' <summary>
    ''' Inserts with keys generated on insert rather than taken from the objects.
    ''' </summary>
    Public Sub BulkInsert(Of T)(ByVal ObjectList As IEnumerable(Of T))
        BulkInsert(ObjectList, False)
    End Sub

    ''' <summary>
    ''' Performs a bulk insert.
    ''' </summary>
    ''' <param name="objectList">The objects to be inserted.</param>
    ''' <param name="identityInsert">If true, the ID value set with the object will be used for the 
    ''' inserted records, or the ID field will be auto-generated otherwise.</param> 
    Public Sub BulkInsert(Of T)(ByVal objectList As IEnumerable(Of T), ByVal identityInsert As Boolean)
        Dim persistentObjectType As Type = GetType(T)

        Try
            WriteLog(String.Format("DataMapper BulkInsert Start [{0}]", persistentObjectType.FullName))

            ' Nothing or an empty sequence returns before any proxy or cache work; the Finally
            ' block still writes the End log.
            If (objectList Is Nothing OrElse Not objectList.Any) Then Exit Sub

            ' NHProxy is read first, so _HasRemoting is set before it is checked, even when this
            ' is the first data call in the process.
            If (NHProxy IsNot Nothing AndAlso _HasRemoting) Then
                ' With remoting configured, a failure of the first call is retried once through
                ' BulkInsertR and the first exception is not rethrown. Without remoting, failures
                ' propagate to the caller.
                Try
                    NHProxy.BulkInsert(Of T)(objectList, identityInsert)
                Catch
                    NHProxy.BulkInsertR(Of T)(objectList, identityInsert)
                End Try
            Else
                NHProxy.BulkInsert(Of T)(objectList, identityInsert)
            End If

            ' List entries and the type's relationship marker are cleared, then every item entry
            ' of the type, including lookup and find miss markers.
            ClearListCache(persistentObjectType)
            ClearAllCache(GetCachePrefix(persistentObjectType, False))
        Finally
            WriteLog(String.Format("DataMapper BulkInsert End [{0}]", persistentObjectType.FullName))
        End Try
    End Sub

    Public Sub BulkUpdate(Of T)(ByVal ObjectList As IEnumerable(Of T))
        Dim PersistentObjectType As Type = GetType(T)

        Try
            WriteLog(String.Format("DataMapper BulkUpdate Start [{0}]", PersistentObjectType.FullName))

            If (ObjectList Is Nothing OrElse Not ObjectList.Any) Then Exit Sub
            ' Same fallback as BulkInsert: with remoting configured, a failed BulkUpdate is
            ' retried once through BulkUpdateR.
            If (NHProxy IsNot Nothing AndAlso _HasRemoting) Then
                Try
                    NHProxy.BulkUpdate(ObjectList)
                Catch
                    NHProxy.BulkUpdateR(ObjectList)
                End Try
            Else
                NHProxy.BulkUpdate(ObjectList)
            End If

            ' As in BulkInsert, list entries and the relationship marker are cleared, then every
            ' cached item entry of the type.
            ClearListCache(PersistentObjectType)
            ClearAllCache(GetCachePrefix(PersistentObjectType, False))
        Finally
            WriteLog(String.Format("DataMapper BulkUpdate End [{0}]", PersistentObjectType.FullName))
        End Try

    End Sub

    Public Sub BulkDelete(Of T)(ByVal ObjectList As IEnumerable(Of T))
        Dim PersistentObjectType As Type = GetType(T)
        Try
            WriteLog(String.Format("DataMapper BulkDelete Start [{0}]", PersistentObjectType.FullName))

            If (ObjectList Is Nothing OrElse Not ObjectList.Any) Then Exit Sub
            ' Same fallback as BulkInsert: with remoting configured, a failed BulkDelete is
            ' retried once through BulkDeleteR.
            If (NHProxy IsNot Nothing AndAlso _HasRemoting) Then
                Try
                    NHProxy.BulkDelete(ObjectList)
                Catch
                    NHProxy.BulkDeleteR(ObjectList)
                End Try
            Else
                NHProxy.BulkDelete(ObjectList)
            End If

            ' List entries and the relationship marker are cleared, then every cached item entry
            ' of the type.
            ClearListCache(PersistentObjectType)
            ClearAllCache(GetCachePrefix(PersistentObjectType, False))
        Finally
            WriteLog(String.Format("DataMapper BulkDelete End [{0}]", PersistentObjectType.FullName))
        End Try

    End Sub

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Per-class key lists, keyed by the class name string exactly as given, filled by the Save
    ''' methods below and read by the Get methods.
    ''' </summary>
    Private _UniqueKeys As New Dictionary(Of String, List(Of String))
    Private _RequiredKeys As New Dictionary(Of String, List(Of String))

    ''' <summary>
    ''' A later call for the same class replaces the earlier list.
    ''' </summary>
    Friend Sub SaveUniqueKeysInfo(ByVal ClassName As String, ByVal UniqueKeys As List(Of String))
        If _UniqueKeys.ContainsKey(ClassName) Then
            _UniqueKeys(ClassName) = UniqueKeys
        Else
            _UniqueKeys.Add(ClassName, UniqueKeys)
        End If
    End Sub

    Friend Sub SaveRequiredKeysInfo(ByVal ClassName As String, ByVal RequiredKeys As List(Of String))
        If _RequiredKeys.ContainsKey(ClassName) Then
            _RequiredKeys(ClassName) = RequiredKeys
        Else
            _RequiredKeys.Add(ClassName, RequiredKeys)
        End If
    End Sub

    ''' <summary>
    ''' An unknown class gets a new empty list that is not stored, so adding to it registers
    ''' nothing. A known class returns the stored list itself, so changes to it are seen by later
    ''' calls.
    ''' </summary>
    Public Function GetUniqueKeysInfo(ByVal ClassName As String) As List(Of String)
        Dim UniqueKeys As List(Of String)

        If Not _UniqueKeys.ContainsKey(ClassName) Then
            UniqueKeys = New List(Of String)
        Else
            UniqueKeys = _UniqueKeys(ClassName)
        End If

        Return UniqueKeys
    End Function

    Public Function GetRequiredKeysInfo(ByVal ClassName As String) As List(Of String)
        Dim RequiredKeys As List(Of String)

        If Not _RequiredKeys.ContainsKey(ClassName) Then
            RequiredKeys = New List(Of String)
        Else
            RequiredKeys = _RequiredKeys(ClassName)
        End If

        Return RequiredKeys
    End Function

    ''' <summary>
    ''' Each data call logs a Start and an End message, and each message goes to both the event
    ''' channel and the trace.
    ''' </summary>
    Private Sub WriteLog(ByVal Message As String)
        Events.Raise(EventTypes.Information, "ORM Performance", Message, EventCodes.UnexpectedError, Nothing)
        Library.Trace.Write(Message)
    End Sub

    ''' <summary>
    ''' Keys whose save is in progress on the current thread. ThreadStatic gives each thread its own
    ''' field, which starts as Nothing, so the set is created on first use.
    ''' </summary>
    <System.ThreadStatic> Private _SavingItemKeys As HashSet(Of String)

    Private Sub SaveItemtoCache(ByVal CacheKey As String, ByVal Item As Object, ByVal Cache As CacheType)
        If _SavingItemKeys Is Nothing Then _SavingItemKeys = New HashSet(Of String)
        ' A key already in progress means GetCacheDependency has recursed back to an item being
        ' saved, for example A many-to-one B and B one-to-one A. Returning here ends the cycle,
        ' and the outer call still saves the entry.
        If Not _SavingItemKeys.Add(CacheKey) Then Return
        Try
            ' Dependencies are worked out, and related items cached, before this entry is saved.
            SaveToCache(CacheKey, Item, Cache, GetCacheDependency(CacheKey, Item, Cache))
        Finally
            ' The key is removed even when the dependency work or the save throws, so later saves
            ' of that key on this thread are not skipped.
            _SavingItemKeys.Remove(CacheKey)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the dependency keys joined by ";", such as
    ''' "WFCache.My.Order.Item.Id-7;WFCache.My.Customer.Item.Id-3", or an empty string when there
    ''' are none. Related objects that are not yet cached are cached along the way.
    ''' </summary>
    Private Function GetCacheDependency(ByVal CacheKey As String, ByVal cachedObject As Object, ByVal Cache As CacheType) As String
        'adds a cache dependency based on the cache key and anything in the object.
        Dim cacheDependencies As New List(Of String)

        '1) if we are using a find cache key, add the primary key...
        Dim primaryKeyCacheKey As String = GetCachePrefix(cachedObject.GetType, False)
        ' For a preload variant such as "WFCache.My.Order.Item.Id-7.Lines", the search starts
        ' after the dot that ends the prefix and finds the dot before "Lines", giving
        ' "WFCache.My.Order.Item.Id-7". Clearing the plain item then also expires the variant. A
        ' plain key has no later dot, so it gets no dependency on itself.
        If (CacheKey.StartsWith(primaryKeyCacheKey) AndAlso (Not CacheKey.Contains(".FIND.")) AndAlso _
            CacheKey.Length > primaryKeyCacheKey.Length AndAlso CacheKey.IndexOf(".", primaryKeyCacheKey.Length + 1) > 0) Then

            primaryKeyCacheKey = CacheKey.Substring(0, CacheKey.IndexOf(".", primaryKeyCacheKey.Length + 1))
            If (Not cacheDependencies.Contains(primaryKeyCacheKey)) Then cacheDependencies.Add(primaryKeyCacheKey)
        End If

        '2) set up the other entries...
        Dim props() As PropertyInfo = cachedObject.GetType.GetProperties(BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)

        ' All instance and static properties, public or not, are checked. A getter that throws,
        ' such as an indexed property called without arguments, is skipped.
        For Each prop As PropertyInfo In props
            Dim val As Object

            Try
                val = prop.GetValue(cachedObject, Nothing)
            Catch ex As Exception
                Continue For
            End Try

            ' Only values whose type code is Object go on, so strings, numbers, dates, enums and
            ' DBNull are ignored and only related objects and collections add dependencies.
            If (val IsNot Nothing AndAlso Convert.GetTypeCode(val) = TypeCode.Object) Then
                'now we need to handle the object...
                Dim DMPAttrs As Object = Attribute.GetCustomAttribute(prop, GetType(DMPManyToMany))

                ' Many-to-many collections that are not yet initialized add no dependency.
                If (DMPAttrs IsNot Nothing) Then
                    If (NHProxy.IsInitialized(val)) Then
                        'we can only load this data if it is already initialized...
                        Dim dependencyCacheKey As String = String.Format("{0}.Relationship", GetCachePrefix(CType(DMPAttrs, DMPManyToMany).RelatedType, False))

                        ' The marker is created only if missing, so an existing marker value is
                        ' not changed here. ClearListCache on the related type rewrites it when
                        ' present.
                        If (Not CacheManagement.CacheContains(dependencyCacheKey)) Then
                            SaveToCache(dependencyCacheKey, Now.ToShortTimeString) 'the cache value is meaningless...
                        End If

                        cacheDependencies.Add(dependencyCacheKey)
                    End If
                Else
                    ' A many-to-one value depends on the related object's own item entry, so a
                    ' change to that object expires this entry.
                    DMPAttrs = Attribute.GetCustomAttribute(prop, GetType(DMPManyToOne))
                    If (DMPAttrs IsNot Nothing) Then
                        Dim dependencyCacheKey As String
                        Try
                            'the first step is to change the class to the proxy object... for a oneToOne relationship with no "other side", 
                            'the child will not have a reference to the parent, so we need to save the child AND add a dependency to the parent...
                            dependencyCacheKey = GetItemCacheKey(val)
                            ' A lazily loaded value has a generated runtime type whose name
                            ' contains "Proxy". Its full name is replaced by the mapped
                            ' RelatedType's, turning "WFCache.<proxy type>.Item.Id-3" into
                            ' "WFCache.My.Customer.Item.Id-3" so the key matches what the real
                            ' class is cached under.
                            If (dependencyCacheKey.IndexOf("Proxy") <> -1) Then dependencyCacheKey = dependencyCacheKey.Replace(val.GetType.FullName, CType(DMPAttrs, DMPManyToOne).RelatedType.FullName)
                        Catch ex As Exception
                            Continue For
                        End Try

                        ' The related object is cached first, if missing, so the dependency key
                        ' exists. This goes through SaveItemtoCache, where the recursion guard
                        ' applies.
                        If (Not CacheManagement.CacheContains(dependencyCacheKey)) Then SaveItemtoCache(dependencyCacheKey, val, Cache)
                        cacheDependencies.Add(dependencyCacheKey)
                    Else
                        DMPAttrs = Attribute.GetCustomAttribute(prop, GetType(DMPOneToMany))
                        ' An initialized one-to-many collection depends on the related type's list
                        ' prefix key, which ClearListCache clears for that type.
                        If (DMPAttrs IsNot Nothing) Then
                            'we can only load this data if it is already initialized...
                            If (NHProxy.IsInitialized(val)) Then
                                Dim relationshipCacheKey As String = GetCachePrefix(CType(DMPAttrs, DMPOneToMany).RelatedType, True)
                                cacheDependencies.Add(relationshipCacheKey)
                            End If
                        Else
                            DMPAttrs = Attribute.GetCustomAttribute(prop, GetType(DMPOneToOne))
                            If (DMPAttrs IsNot Nothing) Then
                                '3) If the relationship is one-to-one, we need to add a cache dependency that will eliminate the reference to this
                                'object if the "other side" is expired...
                                Dim dependencyCacheKey As String
                                Try
                                    dependencyCacheKey = GetItemCacheKey(val)
                                Catch ex As Exception
                                    Continue For
                                End Try

                                ' As with many-to-one, the other side is cached first if missing,
                                ' but no proxy type rename is applied.
                                If (Not CacheManagement.CacheContains(dependencyCacheKey)) Then SaveItemtoCache(dependencyCacheKey, val, Cache)
                                cacheDependencies.Add(dependencyCacheKey)
                            End If
                        End If
                    End If
                End If
            End If
        Next

        Dim DependencyString As String = String.Empty
        If (cacheDependencies.Count > 0) Then DependencyString = String.Join(";", cacheDependencies)

        Return DependencyString
    End Function

    ''' <summary>
    ''' Returns "WFCache.&lt;full name&gt;.Item" or "WFCache.&lt;full name&gt;.List". Every item and
    ''' list key begins with one of these, and the prefix clears rely on that.
    ''' </summary>
    Private Function GetCachePrefix(ByVal PersistentClass As Type, ByVal ListMode As Boolean) As String
        Dim PrimaryCacheKey As New StringBuilder("WFCache.")

        PrimaryCacheKey.Append(PersistentClass.FullName)
        If (ListMode) Then
            PrimaryCacheKey.Append(".List")
        Else
            PrimaryCacheKey.Append(".Item")
        End If

        Return PrimaryCacheKey.ToString
    End Function

    ''' <summary>
    ''' The prefix clear removes every list, XML, CSV, COUNT, DISTINCT and PROCEDURE entry of the
    ''' class.
    ''' </summary>
    Public Sub ClearListCache(ByVal PersistentClass As Type)
        Dim ListCacheKey As String = GetCachePrefix(PersistentClass, True)
        ClearAllCache(ListCacheKey)

        'now we need to programmatically expire the dependent objects...
        ListCacheKey = String.Format("{0}.Relationship", GetCachePrefix(PersistentClass, False))
        ' The marker is rewritten only if present, so none is created for a class that nothing
        ' depends on. The rewrite expires the entries that listed it as a dependency.
        If CacheContains(ListCacheKey) Then SaveToCache(ListCacheKey, Now.ToShortTimeString)
    End Sub

    ''' <summary>
    ''' The key values come from the runtime class. For Sub inheriting Base, Sub's entries are
    ''' cleared first, then Base's, using the same key values; the walk stops at Object.
    ''' </summary>
    Private Sub ClearItemCache(ByVal PersistentItem As Object)
        Dim KeyValues As Dictionary(Of String, String) = GetItemKeyValues(PersistentItem)

        ClearItemCache(PersistentItem.GetType, KeyValues)

        ' An item of a subclass is read and listed under its mapped base class too.
        Dim BaseClass As Type = PersistentItem.GetType.BaseType
        While BaseClass IsNot Nothing AndAlso BaseClass IsNot GetType(Object)
            ClearItemCache(BaseClass, KeyValues)
            BaseClass = BaseClass.BaseType
        End While
    End Sub

    ''' <summary>
    ''' The prefix clear removes the item, its preload variants and its ".EMPTY" marker. FIND
    ''' entries are not cleared here; they expire through their dependency on the item key.
    ''' </summary>
    Private Sub ClearItemCache(ByVal PersistentClass As Type, ByVal Values As Dictionary(Of String, String))
        Dim ItemCacheKey As String = GetItemCacheKey(PersistentClass, Values, False)
        ClearAllCache(ItemCacheKey)

        ' Every find-miss marker of the class is dropped, since the written item may now match a
        ' find that missed before.
        Dim EmptyCacheKey As String = GetEmptyCacheKey(PersistentClass)
        ClearAllCache(EmptyCacheKey)

        ClearListCache(PersistentClass)
    End Sub

    ''' <summary>
    ''' For (Order, "7", "Code", "X1"), this clears "WFCache.My.Order.Item.Id-7…",
    ''' "WFCache.My.Order.Item.FIND.EMPTY…", "WFCache.My.Order.Item.FIND.Code-X1…" and the class's
    ''' list entries. The find key is cleared only when both find arguments are non-blank.
    ''' </summary>
    Public Sub ClearItemCache(ByVal PersistentClass As Type, ByVal IdValue As String, Optional findProperty As String = Nothing, Optional findValue As String = Nothing)
        Dim ItemCacheKey As String = GetItemCacheKey(PersistentClass, IdValue)
        ClearAllCache(ItemCacheKey)

        Dim EmptyCacheKey As String = GetEmptyCacheKey(PersistentClass)
        ClearAllCache(EmptyCacheKey)

        'if a find property was included, clear that key as well...
        If (Not String.IsNullOrWhiteSpace(findProperty) AndAlso Not String.IsNullOrWhiteSpace(findValue)) Then
            Dim findValues As New Dictionary(Of String, String)
            findValues.Add(findProperty, findValue)
            Dim FindCacheKey As String = GetItemCacheKey(PersistentClass, findValues, True)
            ClearAllCache(FindCacheKey)
        End If

        ClearListCache(PersistentClass)
    End Sub

    ''' <summary>
    ''' Builds the plain item key from the object's own key values, without the FIND segment or
    ''' preload segments.
    ''' </summary>
    Private Function GetItemCacheKey(ByVal PersistentItem As Object) As String
        Return GetItemCacheKey(PersistentItem.GetType, GetItemKeyValues(PersistentItem), False)
    End Function

    ''' <summary>
    ''' Returns key names mapped to their values' text, in GetPrimaryKeys order. A key name with no
    ''' matching public property is left out.
    ''' </summary>
    Private Function GetItemKeyValues(ByVal PersistentItem As Object) As Dictionary(Of String, String)
        Dim Keys As List(Of String) = GetPrimaryKeys(PersistentItem.GetType)
        Dim Ident As Object
        Dim p As PropertyInfo

        Dim Values As New Dictionary(Of String, String)
        For i As Integer = 0 To Keys.Count - 1
            p = PersistentItem.GetType.GetProperty(Keys(i))
            If p IsNot Nothing Then
                Ident = p.GetValue(PersistentItem, Nothing)
                ' A key value of Nothing makes ToString throw. The callers in GetCacheDependency
                ' catch that and skip the property.
                Values.Add(Keys(i), Ident.ToString)
            End If
        Next

        Return Values
    End Function

    ''' <summary>
    ''' Returns "WFCache.&lt;full name&gt;.Item.FIND.EMPTY", the shared prefix of all find miss
    ''' markers of the class.
    ''' </summary>
    Private Function GetEmptyCacheKey(ByVal PersistentClass As Type) As String
        Return String.Format("{0}.FIND.EMPTY", GetCachePrefix(PersistentClass, False))
    End Function

    ''' <summary>
    ''' Only the first primary key is used, so "7" for a class keyed on Id gives
    ''' "WFCache.My.Order.Item.Id-7", and any later key properties are left out of the key.
    ''' </summary>
    Private Function GetItemCacheKey(ByVal PersistentClass As Type, ByVal IdValue As String, Optional ByVal PreloadProperties As List(Of String) = Nothing) As String
        Dim KeyValues As New Dictionary(Of String, String)
        Dim keys As List(Of String) = GetPrimaryKeys(PersistentClass)
        KeyValues.Add(keys(0), IdValue)

        Return GetItemCacheKey(PersistentClass, KeyValues, False, PreloadProperties)
    End Function

    ''' <summary>
    ''' Key entries appear in the dictionary's enumeration order, so the same pairs added in another
    ''' order can give another key.
    ''' </summary>
    Private Function GetItemCacheKey(ByVal PersistentClass As Type, ByVal Properties As Dictionary(Of String, String), ByVal addFindPrefix As Boolean, Optional ByVal PreloadProperties As List(Of String) = Nothing) As String
        Dim CacheKey As New StringBuilder

        CacheKey.Append(GetCachePrefix(PersistentClass, False))
        If (addFindPrefix) Then CacheKey.Append(".FIND")

        ' Values and preload names are trimmed, so {Id: " 7 "} with preload "Lines" gives
        ' "WFCache.My.Order.Item.Id-7.Lines". A Nothing value makes Trim throw.
        For Each item As String In Properties.Keys
            CacheKey.AppendFormat(".{0}-{1}", item, Properties(item).Trim)
        Next

        If (PreloadProperties IsNot Nothing) Then
            For i As Integer = 0 To PreloadProperties.Count - 1
                CacheKey.AppendFormat(".{0}", PreloadProperties(i).Trim)
            Next
        End If

        Return CacheKey.ToString
    End Function

    ''' <summary>
    ''' Segments always appear in this order: suffix, SORT, DISTINCT, FILTERS, MAX, START, preloads.
    ''' With sort Date descending and a filter, the key starts
    ''' "WFCache.My.Order.List.SORT.Date-False.DISTINCT.FILTERS".
    ''' </summary>
    Private Function GetListCacheKey(ByVal PersistentClass As Type, ByVal CacheSuffix As String, _
                                     ByVal SortFields As List(Of ISortCriteria), _
                                     ByVal ListFilter As FilterItem, ByVal Distinct As Boolean, _
                                     Optional ByVal MaximumRows As Integer = 0, _
                                     Optional ByVal StartRowIndex As Integer = 0, _
                                     Optional ByVal PreloadProperties As List(Of String) = Nothing) As String
        Dim CacheKey As New StringBuilder

        CacheKey.Append(GetCachePrefix(PersistentClass, True))
        If Not String.IsNullOrWhiteSpace(CacheSuffix) Then CacheKey.AppendFormat(".{0}", CacheSuffix)

        ' An empty sort list still adds ".SORT", so it gets a different key from Nothing.
        If SortFields IsNot Nothing Then
            CacheKey.Append(".SORT")
            For i As Integer = 0 To SortFields.Count - 1
                CacheKey.AppendFormat(".{0}-{1}", SortFields(i).PropertyName, SortFields(i).Ascending.ToString)
            Next
        End If

        If (Distinct) Then CacheKey.Append(".DISTINCT")

        If ListFilter IsNot Nothing Then
            CacheKey.Append(".FILTERS")
            CacheKey.Append(GetFilterCacheKey(ListFilter))
        End If

        ' Zero or negative values add nothing, so they share the key of the default.
        If (MaximumRows > 0) Then CacheKey.AppendFormat(".MAX{0}", MaximumRows)
        If (StartRowIndex > 0) Then CacheKey.AppendFormat(".START{0}", StartRowIndex)

        If (PreloadProperties IsNot Nothing) Then
            For i As Integer = 0 To PreloadProperties.Count - 1
                CacheKey.AppendFormat(".{0}", PreloadProperties(i))
            Next
        End If

        Return CacheKey.ToString
    End Function

    ''' <summary>
    ''' Child filters include their own leading dot, so Status EQ Open AND Total GT 100 gives
    ''' ".Status-EQ-Open.AND..Total-GT-100". The method recurses through the AND and OR lists, and
    ''' the nesting is kept in the key.
    ''' </summary>
    Private Function GetFilterCacheKey(ByVal ListFilter As FilterItem) As String
        Dim CacheKey As New StringBuilder
        CacheKey.AppendFormat(".{0}", GetFilterValue(ListFilter.Filter))
        For j As Integer = 0 To ListFilter.AndFilter.Count - 1
            CacheKey.AppendFormat(".AND.{0}", GetFilterCacheKey(ListFilter.AndFilter(j)))
        Next
        For j As Integer = 0 To ListFilter.OrFilter.Count - 1
            CacheKey.AppendFormat(".OR.{0}", GetFilterCacheKey(ListFilter.OrFilter(j)))
        Next

        Return CacheKey.ToString
    End Function

    Private Function GetFilterValue(ByVal ListFilterItem As IFilter) As String
        Dim CacheKey As String
        ' Filters are matched by exact full type name, so a subclass of one of these filters falls
        ' to Case Else. Its Nothing is then written as empty text in the key.
        Select Case CType(ListFilterItem, Object).GetType.FullName
            Case GetType(CompareFilter).FullName
                CacheKey = String.Format("{0}-{1}", CType(ListFilterItem, CompareFilter).PropertyName, CType(ListFilterItem, CompareFilter).CompareToPropertyName)
            Case GetType(InFilter).FullName
                Dim valueList As New StringBuilder
                For i As Integer = 0 To CType(ListFilterItem, InFilter).Values.Count - 1
                    ' Each value is followed by "_", so Region in [N, S] gives "Region-N_S_".
                    valueList.AppendFormat("{0}_", CType(ListFilterItem, InFilter).Values(i))
                Next
                CacheKey = String.Format("{0}-{1}", CType(ListFilterItem, InFilter).PropertyName, valueList.ToString)
            Case GetType(ListFilter).FullName
                Dim filterType As String = String.Empty
                ' A compare type not listed leaves filterType empty, giving a key such as
                ' "Status--Open".
                Select Case CType(ListFilterItem, ListFilter).Type
                    Case IListFilter.CompareType.Equals
                        filterType = "EQ"
                    Case IListFilter.CompareType.GreaterThan
                        filterType = "GT"
                    Case IListFilter.CompareType.GreaterThanEqualTo
                        filterType = "GTE"
                    Case IListFilter.CompareType.LessThan
                        filterType = "LS"
                    Case IListFilter.CompareType.LessThanEqualTo
                        filterType = "LSE"
                    Case IListFilter.CompareType.NotEquals
                        filterType = "NE"
                    Case IListFilter.CompareType.NotNull
                        filterType = "NNL"
                    Case IListFilter.CompareType.NotStartsWith
                        filterType = "NSL"
                    Case IListFilter.CompareType.Null
                        filterType = "NLL"
                    Case IListFilter.CompareType.StartsWith
                        filterType = "SL"
                End Select
                CacheKey = String.Format("{0}-{1}-{2}", CType(ListFilterItem, ListFilter).PropertyName, _
                                         filterType, CType(ListFilterItem, ListFilter).Value)
            Case GetType(RangeFilter).FullName
                CacheKey = String.Format("{0}-{1}-{2}", CType(ListFilterItem, RangeFilter).PropertyName, _
                                         CType(ListFilterItem, RangeFilter).LowValue, CType(ListFilterItem, RangeFilter).HighValue)
            Case Else
                CacheKey = Nothing
        End Select

        Return CacheKey
    End Function

#End Region

End Module
