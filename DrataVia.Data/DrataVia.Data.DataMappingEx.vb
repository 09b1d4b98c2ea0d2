' Provides the same shared ORM entry points as DataMapping, each forwarding to a lazily created
' ORMProxy of its own, but that proxy is constructed with the argument True. The first call to any
' operation enters Initialize, which configures the remoting client from "DrataVia/Remoting" and
' creates the proxy, and every later call reuses it. Guarded reads raise their Error events under
' DataMappingEx's name, and item operations write start and end Warning events through WriteLog.
' There are no expression factories here, so criteria for the listing calls come from elsewhere,
' such as DataMapping.Expressions.
Imports System.Collections.Generic
Imports DrataVia.Data.ORMEngine
Imports System.Collections
Imports DrataVia.Monitoring

''' <summary>
''' Shared fields belong to this class alone. Using both DataMapping and DataMappingEx in one
''' process therefore creates two separate proxies, each set up on its own first use.
''' </summary>
Public Class DataMappingEx
    Private Shared _ORMProxy As ORMProxy
    ''' <summary>
    ''' A lock separate from DataMapping's, so initialization of the two classes does not wait on
    ''' each other.
    ''' </summary>
    Private Shared ReadOnly _InitLock As New Object()

    ''' <summary>
    ''' Locks on every call and rechecks for Nothing inside the lock, so only one thread ever
    ''' configures the client and builds the proxy.
    ''' </summary>
    Private Shared Sub Initialize()
        SyncLock _InitLock
            If _ORMProxy Is Nothing Then
                Dim cfg As New DrataVia.Remoting.Config("DrataVia/Remoting")
                ' Keep the configuration above the constructor so the new proxy is built only
                ' after the section's remoting settings are applied.
                cfg.ConfigRemotingClient(GetType(ORMProxy)) '<-- if DAL was centralized remove this line
                ' The True argument is where this proxy differs from DataMapping's, and the rest
                ' of this setup matches it line for line.
                _ORMProxy = New ORMProxy(True)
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
    ''' Forwards a whole list of types in one call and gives nothing back.
    ''' </summary>
    <Obsolete("This method is deprecated, use DrataVia.DataMapper instead.")>
    Public Shared Sub CreateSession(PersistentClasses As Generic.List(Of Type))
        Initialize()
        _ORMProxy.CreateSession(PersistentClasses)
    End Sub

    ''' <summary>
    ''' Returns the proxy's string for a session created for one type.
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
    ''' Transaction calls keep no local record of what is open. Starting, committing and rolling
    ''' back must be paired by the caller using the same session id.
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
        ' A Nothing object throws at this GetType call, because this method has no guard.
        WriteLog("ORM AddItem Start" & PersistentObject.GetType.FullName)
        _ORMProxy.AddItem(PersistentObject, SessionId)
        WriteLog("ORM AddItem End" & PersistentObject.GetType.FullName)
    End Sub

    <Obsolete("This method is deprecated, use DrataVia.DataMapper instead.")>
    Public Shared Sub GetItem(ByRef PersistentObject As Object, ByVal PrimaryKey As Object, Optional ByVal SessionId As String = "", Optional ByVal FullLoad As Boolean = False, Optional ByVal KeepBaseTypes As Boolean = False)
        'Checks if a persistent object was initialized, if not, raise an error.
        If PersistentObject Is Nothing Then
            ' The guard reports a Nothing object as an Error event and returns before Initialize,
            ' so no proxy is created or used on this path.
            Events.Raise(EventTypes.Error, GetType(DataMappingEx).FullName, "PersitentObject not initialized. Create a new instance of the object", EventCodes.ObjectNotInitialized)
            Exit Sub
        End If

        Initialize()
        Dim ClassName As String = PersistentObject.GetType.FullName
        WriteLog("ORM GetItem Start" & ClassName)
        _ORMProxy.GetItem(PersistentObject, PrimaryKey, SessionId, FullLoad, KeepBaseTypes)
        WriteLog("ORM GetItem End" & ClassName)
    End Sub

    <Obsolete("This method is deprecated, use DrataVia.DataMapper instead.")>
    Public Shared Sub FindItem(ByRef PersistentObject As Object, ByVal PropertyValue As Object, ByVal PropertyName As String, Optional ByVal SessionId As String = "", Optional ByVal FullLoad As Boolean = False, Optional ByVal KeepBaseTypes As Boolean = False)
        'Checks if a persistent object was initialized, if not, raise an error.
        If PersistentObject Is Nothing Then
            Events.Raise(EventTypes.Error, GetType(DataMappingEx).FullName, "PersitentObject not initialized. Create a new instance of the object", EventCodes.ObjectNotInitialized)
            Exit Sub
        End If

        Initialize()
        Dim ClassName As String = PersistentObject.GetType.FullName
        ' These log entries read as GetItem, so event text alone does not show that a property
        ' lookup ran.
        WriteLog("ORM GetItem Start" & ClassName)
        _ORMProxy.FindItem(PersistentObject, PropertyValue, PropertyName, SessionId, FullLoad, KeepBaseTypes)
        WriteLog("ORM GetItem End" & ClassName)
    End Sub

    ''' <summary>
    ''' Criteria arrive as a dictionary of strings, so non-string property values must be turned
    ''' into text by the caller.
    ''' </summary>
    <Obsolete("This method is deprecated, use DrataVia.DataMapper instead.")>
    Public Shared Sub FindItem(ByRef PersistentObject As Object, ByVal Properties As Dictionary(Of String, String), Optional ByVal SessionId As String = "", Optional ByVal FullLoad As Boolean = False, Optional ByVal KeepBaseTypes As Boolean = False)
        'Checks if a persistent object was initialized, if not, raise an error.
        If PersistentObject Is Nothing Then
            Events.Raise(EventTypes.Error, GetType(DataMappingEx).FullName, "PersitentObject not initialized. Create a new instance of the object", EventCodes.ObjectNotInitialized)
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
        ' There is no guard here either, so a Nothing object fails at GetType before the proxy is
        ' called.
        Dim ClassName As String = PersistentObject.GetType.FullName
        WriteLog("ORM DeleteItem Start" & ClassName)
        _ORMProxy.DeleteItem(PersistentObject, SessionId)
        WriteLog("ORM DeleteItem End" & ClassName)
    End Sub

    ''' <summary>
    ''' SessionId has no default in this key-based overload, so every caller must supply one.
    ''' </summary>
    <Obsolete("This method is deprecated, use DrataVia.DataMapper instead.")>
    Public Shared Sub DeleteItem(ByVal PersistentClass As Type, ByVal PrimaryKeyValue As String, ByVal SessionId As String)
        Initialize()
        WriteLog("ORM DeleteItembyKey Start" & PersistentClass.FullName)
        _ORMProxy.DeleteItem(PersistentClass, PrimaryKeyValue, SessionId)
        WriteLog("ORM DeleteItembyKey End " & PersistentClass.FullName)
    End Sub

    ''' <summary>
    ''' The only item-level query here that writes no start or end event.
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
    ''' Takes an explicit ObjectId and a required SessionId, and the type name is read from the
    ''' object before and after the call.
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
        ' The proxy's result is returned at once, so only the start event is logged. Row limits of
        ' 0 are passed on unchanged.
        WriteLog("ORM ListAllItems Start " & PersistentClass.FullName)
        Return _ORMProxy.ListAllItems(PersistentClass, SessionId, CacheResults, SortProperty, MaximumRows, StartRowIndex)
    End Function

    <Obsolete("This method is deprecated, use DrataVia.DataMapper instead.")>
    Public Shared Function ListItems(ByVal PersistentClass As Type, Optional ByVal SessionId As String = "", Optional ByVal CacheResults As Boolean = False, Optional ByVal SortFields As List(Of ISortCriteria) = Nothing, Optional ByVal ListFilters As List(Of IFilter) = Nothing, Optional ByVal SubFilters As List(Of ISubFilter) = Nothing, Optional ByVal MaximumRows As Integer = 0, Optional ByVal StartRowIndex As Integer = 0) As IList
        ' Lists items, given sort fields and list filters
        Initialize()
        ' Sort, filter and sub-filter lists may each be Nothing and are handed to the proxy
        ' exactly as received.
        WriteLog("ORM ListItems Start " & PersistentClass.FullName)
        Return _ORMProxy.ListItems(PersistentClass, SessionId, CacheResults, SortFields, ListFilters, SubFilters, MaximumRows, StartRowIndex)
    End Function


    ''' <summary>
    ''' Uses the same "ORM Performance" source as DataMapping, so entries from the two classes
    ''' cannot be separated by source.
    ''' </summary>
    Private Shared Sub WriteLog(ByVal Message As String)
        Events.Raise(EventTypes.Warning, "ORM Performance", Message, EventCodes.ObjectNotInitialized)
    End Sub

End Class
