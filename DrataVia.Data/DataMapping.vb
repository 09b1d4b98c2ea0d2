' Exposes the ORM operations as shared methods, each forwarding to one ORMProxy that is created
' lazily: connection-string mappings, sessions, transactions, item create/read/update/delete and
' listing. Every operation except the Expressions factories calls Initialize before using the
' proxy. Initialize configures the remoting client from the "DrataVia/Remoting" section and
' constructs the proxy once, and later calls reuse that instance. Item operations surround the
' proxy call with start and end events from WriteLog, each naming the class of the object or type
' involved. The nested Expressions class builds the sort, filter and sub-filter objects that
' ListAllItems and ListItems accept.
Imports DrataVia.Monitoring
Imports DrataVia.Data.ORMEngine
Imports System.Runtime.ConstrainedExecution
Imports System.Collections.Generic
Imports System.Collections

''' <summary>
''' All state is shared, so every caller in the process works through the single proxy held in
''' _ORMProxy.
''' </summary>
Public Class DataMapping

    ''' <summary>
    ''' Nothing until the first Initialize. Once set, it is never cleared or replaced, so the
    ''' configuration section is read only on the first call.
    ''' </summary>
    Private Shared _ORMProxy As ORMProxy
    ''' <summary>
    ''' ReadOnly, so the monitor object that Initialize locks on cannot be swapped while threads
    ''' wait on it.
    ''' </summary>
    Private Shared ReadOnly _InitLock As New Object()

    ''' <summary>
    ''' Takes the lock on every call, not only the first, so concurrent first calls cannot both
    ''' configure the client or build two proxies. The Is Nothing check inside the lock makes every
    ''' later call a no-op.
    ''' </summary>
    Private Shared Sub Initialize()
        SyncLock _InitLock
            If _ORMProxy Is Nothing Then
                Dim cfg As New DrataVia.Remoting.Config("DrataVia/Remoting")
                ' Configuration for the ORMProxy type is applied before the constructor runs. Keep
                ' this order so the instance is built only after the section's settings are in
                ' place.
                cfg.ConfigRemotingClient(GetType(ORMProxy)) '<-- if DAL was centralized remove this line
                _ORMProxy = New ORMProxy()
            End If
        End SyncLock
    End Sub

    <Obsolete("This method is deprecated, use DrataVia.DataMapper instead.")>
    Public Shared Sub AddConnStringMapping(ClassName As String, ConnectionStringAlias As String)
        Initialize()
        _ORMProxy.AddConnStringMapping(ClassName, ConnectionStringAlias)
    End Sub

    <Obsolete("This method is deprecated, use DrataVia.DataMapper instead.")>
    Public Shared Sub RemoveConnStringMapping(ClassName As String)
        Initialize()
        _ORMProxy.RemoveConnStringMapping(ClassName)
    End Sub

    ''' <summary>
    ''' Registers a list of types and returns nothing, unlike the single-type overload below.
    ''' </summary>
    <Obsolete("This method is deprecated, use DrataVia.DataMapper instead.")>
    Public Shared Sub CreateSession(PersistentClasses As Generic.List(Of Type))
        Initialize()
        _ORMProxy.CreateSession(PersistentClasses)
    End Sub

    ''' <summary>
    ''' Single-type overload that returns the string the proxy produces for the new session.
    ''' </summary>
    <Obsolete("This method is deprecated, use DrataVia.DataMapper instead.")>
    Public Shared Function CreateSession(PersistentClass As Type) As String
        Initialize()
        Return _ORMProxy.CreateSession(PersistentClass)
    End Function

    <Obsolete("This method is deprecated, use DrataVia.DataMapper instead.")>
    Public Shared Sub RefreshSession(SessionId As String)
        Initialize()
        _ORMProxy.RefreshSession(SessionId)
    End Sub

    <Obsolete("This method is deprecated, use DrataVia.DataMapper instead.")>
    Public Shared Sub DestroySession(SessionID As String)
        Initialize()
        _ORMProxy.DestroySession(SessionID)
    End Sub

    ''' <summary>
    ''' StartTransaction, RollBackTransaction and CommitTransaction only forward a session id. No
    ''' local state records an open transaction, so pairing a start with a commit or rollback is
    ''' left to the caller and the proxy.
    ''' </summary>
    <Obsolete("This method is deprecated, use DrataVia.DataMapper instead.")>
    Public Shared Sub StartTransaction(SessionId As String)
        Initialize()
        _ORMProxy.StartTransaction(SessionId)
    End Sub

    <Obsolete("This method is deprecated, use DrataVia.DataMapper instead.")>
    Public Shared Sub RollBackTransaction(SessionId As String)
        Initialize()
        _ORMProxy.RollBackTransaction(SessionId)
    End Sub

    <Obsolete("This method is deprecated, use DrataVia.DataMapper instead.")>
    Public Shared Sub CommitTransaction(SessionId As String)
        Initialize()
        _ORMProxy.CommitTransaction(SessionId)
    End Sub

    <Obsolete("This method is deprecated, use DrataVia.DataMapper instead.")>
    Public Shared Sub AddItem(ByRef PersistentObject As Object, Optional ByVal SessionId As String = "")
        Initialize()
        ' There is no Nothing check before this line, so a Nothing object throws here from
        ' GetType. Initialize has already run, but the proxy is never reached.
        WriteLog("ORM AddItem Start" & PersistentObject.GetType.FullName)
        _ORMProxy.AddItem(PersistentObject, SessionId)
        ' The end event is written only when the proxy call returns normally. If the call throws,
        ' the start event stands alone.
        WriteLog("ORM AddItem End" & PersistentObject.GetType.FullName)
    End Sub

    <Obsolete("This method is deprecated, use DrataVia.DataMapper instead.")>
    Public Shared Sub GetItem(ByRef PersistentObject As Object, ByVal PrimaryKey As Object, Optional ByVal SessionId As String = "", Optional ByVal FullLoad As Boolean = False, Optional ByVal KeepBaseTypes As Boolean = False)
        'Checks if a persistent object was initialized, if not, raise an error.
        If PersistentObject Is Nothing Then
            ' A Nothing object is reported as an Error event under this class's full name, and the
            ' method returns without raising an exception. Initialize is skipped as well, so no
            ' configuration is read on this path.
            Events.Raise(EventTypes.Error, GetType(DataMapping).FullName, "PersitentObject not initialized. Create a new instance of the object", EventCodes.ObjectNotInitialized)
            Exit Sub
        End If

        Initialize()
        ' The name is captured once, so both events name the type the caller passed in. AddItem,
        ' by contrast, calls GetType again after the proxy call.
        Dim ClassName As String = PersistentObject.GetType.FullName
        WriteLog("ORM GetItem Start" & ClassName)
        _ORMProxy.GetItem(PersistentObject, PrimaryKey, SessionId, FullLoad, KeepBaseTypes)
        WriteLog("ORM GetItem End" & ClassName)
    End Sub
    ''' <summary>
    ''' Looks an object up by one property name and value instead of by key. It has the same Nothing
    ''' guard as GetItem, and its events reuse the GetItem start and end text.
    ''' </summary>
    <Obsolete("This method is deprecated, use DrataVia.DataMapper instead.")>
    Public Shared Sub FindItem(ByRef PersistentObject As Object, ByVal PropertyValue As Object, ByVal PropertyName As String, Optional ByVal SessionId As String = "", Optional ByVal FullLoad As Boolean = False, Optional ByVal KeepBaseTypes As Boolean = False)
        'Checks if a persistent object was initialized, if not, raise an error.
        If PersistentObject Is Nothing Then
            Events.Raise(EventTypes.Error, GetType(DataMapping).FullName, "PersitentObject not initialized. Create a new instance of the object", EventCodes.ObjectNotInitialized)
            Exit Sub
        End If

        Initialize()
        Dim ClassName As String = PersistentObject.GetType.FullName
        WriteLog("ORM GetItem Start" & ClassName)
        _ORMProxy.FindItem(PersistentObject, PropertyValue, PropertyName, SessionId, FullLoad, KeepBaseTypes)
        WriteLog("ORM GetItem End" & ClassName)
    End Sub

    ''' <summary>
    ''' Takes the criteria as a string-to-string dictionary, so every value arrives as a string
    ''' whatever the property's type.
    ''' </summary>
    <Obsolete("This method is deprecated, use DrataVia.DataMapper instead.")>
    Public Shared Sub FindItem(ByRef PersistentObject As Object, ByVal Properties As Dictionary(Of String, String), Optional ByVal SessionId As String = "", Optional ByVal FullLoad As Boolean = False, Optional ByVal KeepBaseTypes As Boolean = False)
        'Checks if a persistent object was initialized, if not, raise an error.
        If PersistentObject Is Nothing Then
            Events.Raise(EventTypes.Error, GetType(DataMapping).FullName, "PersitentObject not initialized. Create a new instance of the object", EventCodes.ObjectNotInitialized)
            Exit Sub
        End If

        Initialize()
        Dim ClassName As String = PersistentObject.GetType.FullName
        WriteLog("ORM GetItem Start" & ClassName)
        _ORMProxy.FindItem(PersistentObject, Properties, SessionId, FullLoad, KeepBaseTypes)
        WriteLog("ORM GetItem End" & ClassName)
    End Sub

    <Obsolete("This method is deprecated, use DrataVia.DataMapper instead.")>
    Public Shared Sub DeleteItem(ByVal PersistentObject As Object, Optional ByVal SessionId As String = "")
        Initialize()
        ' Like AddItem, this overload has no guard, so a Nothing object fails at GetType before
        ' the proxy is called.
        Dim ClassName As String = PersistentObject.GetType.FullName
        WriteLog("ORM DeleteItem Start" & ClassName)
        _ORMProxy.DeleteItem(PersistentObject, SessionId)
        WriteLog("ORM DeleteItem End" & ClassName)
    End Sub

    ''' <summary>
    ''' Deletes by type and key string, without needing an instance. SessionId has no default here,
    ''' so every caller must pass one.
    ''' </summary>
    <Obsolete("This method is deprecated, use DrataVia.DataMapper instead.")>
    Public Shared Sub DeleteItem(ByVal PersistentClass As Type, ByVal PrimaryKeyValue As String, ByVal SessionId As String)
        Initialize()
        WriteLog("ORM DeleteItembyKey Start" & PersistentClass.FullName)
        _ORMProxy.DeleteItem(PersistentClass, PrimaryKeyValue, SessionId)
        WriteLog("ORM DeleteItembyKey End " & PersistentClass.FullName)
    End Sub

    ''' <summary>
    ''' Writes no events and returns the proxy's string for the type unchanged.
    ''' </summary>
    <Obsolete("This method is deprecated, use DrataVia.DataMapper instead.")>
    Public Shared Function GetPrimaryKey(ByVal PersistentClass As Type) As String
        Initialize()
        Return _ORMProxy.GetPrimaryKey(PersistentClass)
    End Function

    <Obsolete("This method is deprecated, use DrataVia.DataMapper instead.")>
    Public Shared Sub UpdateItem(ByRef PersistentObject As Object, Optional ByVal SessionId As String = "")
        Initialize()
        Dim ClassName As String = PersistentObject.GetType.FullName
        WriteLog("ORM UpdateItem Start " & ClassName)
        _ORMProxy.UpdateItem(PersistentObject, SessionId)
        WriteLog("ORM UpdateItem End " & ClassName)
    End Sub

    ''' <summary>
    ''' Passes an explicit ObjectId alongside the object. Unlike the overload above, SessionId is
    ''' required.
    ''' </summary>
    <Obsolete("This method is deprecated, use DrataVia.DataMapper instead.")>
    Public Shared Sub UpdateItem(ByRef PersistentObject As Object, ByVal ObjectId As Object, ByVal SessionId As String)
        Initialize()
        WriteLog("ORM UpdateItembyId Start " & PersistentObject.GetType.FullName)

        _ORMProxy.UpdateItem(PersistentObject, ObjectId, SessionId)
        WriteLog("ORM UpdateItembyId End " & PersistentObject.GetType.FullName)
    End Sub

    <Obsolete("This method is deprecated, use DrataVia.DataMapper instead.")>
    Public Shared Function ListAllItems(ByVal PersistentClass As Type, Optional ByVal SessionId As String = "", Optional ByVal CacheResults As Boolean = False, Optional ByVal SortProperty As ISortCriteria = Nothing, Optional ByVal MaximumRows As Integer = 0, Optional ByVal StartRowIndex As Integer = 0) As IList
        ' Returns the list of all items
        Initialize()
        ' Only a start event is written, because the proxy's list is returned directly.
        ' MaximumRows and StartRowIndex default to 0 and are passed on as given.
        WriteLog("ORM ListAllItems Start " & PersistentClass.FullName)
        Return _ORMProxy.ListAllItems(PersistentClass, SessionId, CacheResults, SortProperty, MaximumRows, StartRowIndex)
    End Function

    <Obsolete("This method is deprecated, use DrataVia.DataMapper instead.")>
    Public Shared Function ListItems(ByVal PersistentClass As Type, Optional ByVal SessionId As String = "", Optional ByVal CacheResults As Boolean = False, Optional ByVal SortFields As List(Of ISortCriteria) = Nothing, Optional ByVal ListFilters As List(Of IFilter) = Nothing, Optional ByVal SubFilters As List(Of ISubFilter) = Nothing, Optional ByVal MaximumRows As Integer = 0, Optional ByVal StartRowIndex As Integer = 0) As IList
        ' Lists items, given sort fields and list filters
        Initialize()
        ' Any of the three lists may be Nothing. The Expressions factories return Nothing for a
        ' blank name, so a list built from their results can contain Nothing entries that reach
        ' the proxy.
        WriteLog("ORM ListItems Start " & PersistentClass.FullName)
        Return _ORMProxy.ListItems(PersistentClass, SessionId, CacheResults, SortFields, ListFilters, SubFilters, MaximumRows, StartRowIndex)
    End Function

    ''' <summary>
    ''' Every message goes out as a Warning event under the fixed source "ORM Performance",
    ''' whichever operation wrote it. The start and end entries of one call can be paired only by
    ''' their message text.
    ''' </summary>
    Private Shared Sub WriteLog(ByVal Message As String)
        Events.Raise(EventTypes.Warning, "ORM Performance", Message, EventCodes.ObjectNotInitialized)
    End Sub

    ''' <summary>
    ''' Each factory checks its required names with =, which in Visual Basic treats Nothing as equal
    ''' to "". A Nothing name and an empty name therefore both return Nothing instead of a criteria
    ''' object.
    ''' </summary>
    <Serializable()>
    Public Class Expressions

        ''' <summary>
        ''' Ascending is passed straight through. For example, CreateSortCriteria("Name", False)
        ''' gives a descending criterion on Name.
        ''' </summary>
        Public Shared Function CreateSortCriteria(ByVal PropertyName As String, ByVal Ascending As Boolean) As DrataVia.Data.ISortCriteria
            If PropertyName = "" Then Return Nothing
            Return New SortCriteria(PropertyName, Ascending)
        End Function

        ''' <summary>
        ''' The bounds are neither checked nor ordered here, so Nothing bounds, or a low value above
        ''' the high value, reach RangeFilter as given.
        ''' </summary>
        Public Shared Function CreateRangeFilter(ByVal PropertyName As String, ByVal LowValue As Object, ByVal HighValue As Object) As DrataVia.Data.IListRangeFilter
            If PropertyName = "" Then Return Nothing
            Return New RangeFilter(PropertyName, LowValue, HighValue)
        End Function

        ''' <summary>
        ''' Takes a second property name in place of a value, and both names are required. Or
        ''' evaluates both comparisons, which has no side effect here.
        ''' </summary>
        Public Shared Function CreateCompare(ByVal PropertyName As String, ByVal CompareToPropertyName As String, ByVal Type As IListCompareFilter.CompareType) As DrataVia.Data.IListCompareFilter
            If PropertyName = "" Or CompareToPropertyName = "" Then Return Nothing
            Return New CompareFilter(PropertyName, CompareToPropertyName, Type)
        End Function

        ''' <summary>
        ''' The constructor takes IgnoreCase before Value, the reverse of this method's parameter
        ''' order. IgnoreCase defaults to True.
        ''' </summary>
        Public Shared Function CreateFilter(ByVal PropertyName As String, ByVal Type As IListFilter.CompareType, ByVal Value As Object, Optional ByVal IgnoreCase As Boolean = True) As DrataVia.Data.IListFilter
            If PropertyName = "" Then Return Nothing
            Return New ListFilter(PropertyName, Type, IgnoreCase, Value)
        End Function

        ''' <summary>
        ''' Only PropertyName is checked, so Values passes through even when it is Nothing or empty.
        ''' </summary>
        Public Shared Function CreateInFilter(ByVal PropertyName As String, ByVal Values As System.Collections.ArrayList, Optional ByVal NotIn As Boolean = False) As DrataVia.Data.IListInFilter
            If PropertyName = "" Then Return Nothing
            Return New InFilter(PropertyName, Values, NotIn)
        End Function

        Public Shared Function CreateInFilter(ByVal PropertyName As String, ByVal ValuesString As String, Optional ByVal Delimiter As String = ";", Optional ByVal NotIn As Boolean = False) As DrataVia.Data.IListInFilter
            ' A blank name, value string or delimiter returns Nothing. For example, "3;5;8" with
            ' ";" gives an ArrayList of the strings "3", "5" and "8", which stay strings rather
            ' than numbers. "3;;8" also yields an empty-string entry between them.
            If PropertyName = "" Or ValuesString = "" Or Delimiter = "" Then Return Nothing
            Dim Values As New System.Collections.ArrayList
            Dim ValuesAsString() = ValuesString.Split(Delimiter)
            ' The Short counter limits how many pieces this loop can walk. A split near or past
            ' 32767 pieces overflows it.
            For i As Short = 0 To UBound(ValuesAsString)
                Values.Add(ValuesAsString(i))
            Next i
            Return New InFilter(PropertyName, Values, NotIn)
        End Function

        Public Shared Function CreateSubFilter(ByVal CollectionName As String) As DrataVia.Data.ORMEngine.SubFilter
            If CollectionName = "" Then Return Nothing
            ' Returns the concrete SubFilter type rather than an interface, setting the result
            ' through the function name. A blank collection name yields Nothing.
            CreateSubFilter = New SubFilter(CollectionName)
        End Function
    End Class

End Class
