' Wraps NHibernate sessions behind string session ids and offers save, load, update, delete,
' single-object lookup and filtered, paged listing for persistent objects. Each data method takes
' a session id: when it is empty or blank, a session is opened just for that call and closed
' before returning. Otherwise the session registered in CreatedSessions under that id is used and
' left open for the caller, who drives StartTransaction, CommitTransaction, RollBackTransaction
' and DestroySession. Each public data method delegates to a private retry variant that runs
' itself again, with a linear back-off, when an ADOException's text mentions a deadlock. Errors
' are logged through Events and swallowed unless the instance was built with ThrowExceptions set,
' and list queries are assembled from filter and sort objects by the AddCriteria family of
' helpers.
Option Explicit On

Imports NHibernate
Imports Type = System.Type
Imports NHibernate.Criterion
Imports NHibernate.Transform
Imports System.Reflection
Imports System.Text
Imports DrataVia.Data.DAOAttributes
Imports DrataVia.Library
Imports DrataVia.Monitoring

Namespace ORMEngine


''' <summary>
''' Inheriting MarshalByRefObject lets callers in another application domain use an instance by
''' reference. The only per-instance state is the exception flag; the primary key cache is Shared,
''' so every instance sees the same entries.
''' </summary>
<Serializable()>
Public Class ORMProxy
    Inherits MarshalByRefObject

    ' Defines if we want ORM proxy to throw unhandled exceptions coming from
    ' Hibernate code down the road
    Private _ThrowExceptions As Boolean

    'Primary Key instance Cache
    Private Shared _PrimaryKeys As Dictionary(Of String, String) = New Dictionary(Of String, String)

    ''' <summary>
    ''' With the default constructor every failure is logged and swallowed, so callers get Nothing
    ''' from list methods, or an unchanged ByRef object, rather than an exception.
    ''' </summary>
    Public Sub New()
        _ThrowExceptions = False
    End Sub


    ''' <summary>
    ''' With ThrowExceptions True, failures are still logged first and then rethrown, including the
    ''' final deadlock failure once the retries are used up.
    ''' </summary>
    Public Sub New(ByVal ThrowExceptions As Boolean)
        _ThrowExceptions = ThrowExceptions
    End Sub

    Public Sub AddConnStringMapping(ByVal ClassName As String, ByVal ConnectionStringAlias As String)
        HibernateAdapter.AddConnStringMapping(ClassName, ConnectionStringAlias)
    End Sub
    Public Sub RemoveConnStringMapping(ByVal ClassName As String)
        HibernateAdapter.RemoveConnStringMapping(ClassName)
    End Sub

    ''' <summary>
    ''' This overload opens no session: it passes the class list to
    ''' HibernateAdapter.CreateSessionFactory and returns nothing, so no id is registered.
    ''' </summary>
    Public Sub CreateSession(ByVal PersistentClasses As Generic.List(Of Type))
        HibernateAdapter.CreateSessionFactory(PersistentClasses)
    End Sub

    ''' <summary>
    ''' Opens a session for the class and registers it in CreatedSessions, returning the id that Add
    ''' gives back; that id is what the transaction methods and the SessionId parameters expect. On
    ''' any failure the error is logged and an empty string is returned, whatever ThrowExceptions
    ''' says, and the data methods read an empty id as a request for a private session per call.
    ''' </summary>
    Public Function CreateSession(ByVal PersistentClass As Type) As String
        Dim Session As String = ""

        Try
            Session = CreatedSessions.Add(GetSession(PersistentClass))
        Catch exADO As NHibernate.ADOException
            LogError(String.Format("CreateSession ({0})", PersistentClass.ToString()), exADO)
            Session = ""
        Catch ex As Exception
            Events.Raise(EventTypes.ApplicationError, "CreateSession (" & PersistentClass.ToString() & ")", ex.Message, EventCodes.ApplicationError, ex)
            Session = ""
        End Try

        Return Session
    End Function

    ''' <summary>
    ''' These methods only forward the id to CreatedSessions. Apart from FindItem's own temporary
    ''' sessions, nothing here destroys a session registered by CreateSession, so a caller that
    ''' creates one should end it with DestroySession.
    ''' </summary>
    Public Sub RefreshSession(ByVal SessionId As String)
        CreatedSessions.RefreshSession(SessionId)
    End Sub

    Public Sub DestroySession(ByVal SessionID As String)
        CreatedSessions.DestroySession(SessionID)
    End Sub

    Public Sub StartTransaction(ByVal SessionId As String)
        CreatedSessions.StartTransaction(SessionId)
    End Sub

    Public Sub RollBackTransaction(ByVal SessionId As String)
        CreatedSessions.RollBackTransaction(SessionId)
    End Sub


    Public Sub CommitTransaction(ByVal SessionId As String)
        CreatedSessions.CommitTransaction(SessionId)
    End Sub

    ''' <summary>
    ''' Opens a new session from the factory HibernateAdapter supplies for the class; whoever calls
    ''' this owns the session and has to close it.
    ''' </summary>
    Private Function GetSession(ByVal PersistentClass As Type) As NHibernate.ISession
        Return HibernateAdapter.GetSessionFactory(PersistentClass, True).OpenSession()
    End Function

    ''' <summary>
    ''' Resolves the session for a data call: an empty or blank id gives a new private session, and
    ''' any other id gives the registered one. An id that is not found raises a warning and falls
    ''' back to a new session.
    ''' </summary>
    Private Function GetSession(ByVal PersistentClass As Type, ByVal SessionId As String) As NHibernate.ISession

        ' IsNullOrEmpty is checked first so Trim is never called on Nothing; an id made only of
        ' whitespace counts as empty.
        If String.IsNullOrEmpty(SessionId) OrElse SessionId.Trim = String.Empty Then
            Return GetSession(PersistentClass)
        End If

        Dim HibernateSession As NHibernate.ISession = CreatedSessions.GetSession(SessionId)
        If HibernateSession Is Nothing Then
            Events.Raise(EventTypes.Warning, "ORMGetSession", "Session not found " & SessionId, EventCodes.ApplicationError, Nothing)
            Return GetSession(PersistentClass)
        Else
            Return HibernateSession
        End If

    End Function

    ''' <summary>
    ''' Inserts a new object; the counter starts at 1, so the deadlock back-off waits 300 ms after
    ''' the first failure.
    ''' </summary>
    Public Overloads Sub AddItem(ByRef PersistentObject As Object, Optional ByVal SessionId As String = "")
        AddItemRetry(PersistentObject, SessionId, 1)
    End Sub

    ''' <summary>
    ''' Every retry variant follows this pattern: on an ADOException whose text contains "deadlock"
    ''' in any case, while the counter is below 20, it sleeps counter × 300 ms and calls itself with
    ''' counter + 1. That gives at most 20 attempts, with waits of 300, 600, … 5700 ms, 57 seconds
    ''' in all. The 20th failure is logged and, if enabled, rethrown, and with a blank id each
    ''' attempt opens and closes its own session.
    ''' </summary>
    Private Sub AddItemRetry(ByRef PersistentObject As Object, ByVal SessionId As String, ByVal retryCounter As Integer)
        Dim HibernateSession As NHibernate.ISession = Nothing

        Try
            HibernateSession = GetSession(PersistentObject.GetType(), SessionId)
            HibernateSession.Save(PersistentObject)

            ' Unlike Update and Delete, the add path flushes whenever the session has pending
            ' changes, even a caller's registered session, so the INSERT reaches the database
            ' before this method returns and its errors can be retried here.
            If HibernateSession.IsDirty() Then
                HibernateSession.Flush()
            End If
        Catch exADO As NHibernate.ADOException
            ' The match uses the whole exception text, which includes the inner exceptions, so a
            ' deadlock that only an inner exception reports still triggers a retry.
            If exADO.ToString().ToLower().IndexOf("deadlock") <> -1 And retryCounter < 20 Then
                System.Threading.Thread.Sleep(retryCounter * 300)
                AddItemRetry(PersistentObject, SessionId, retryCounter + 1)
            Else
                LogError(String.Format("AddItem ({0})", PersistentObject.GetType().ToString()), exADO)

                If _ThrowExceptions Then
                    Throw
                End If
            End If

        Catch ex As Exception
            Events.Raise(EventTypes.ApplicationError, "AddItem (" & PersistentObject.GetType().ToString() & ")", ex.Message, EventCodes.ApplicationError, ex)
            If _ThrowExceptions Then
                Throw
            End If
        Finally
            ' A session is closed only when this call opened it, which means the id was blank; a
            ' caller's registered session stays open for further work and for its transaction.
            If Not HibernateSession Is Nothing AndAlso SessionId.Trim = "" Then
                HibernateSession.Close()
                HibernateSession.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Loads by primary key into the ByRef argument. The passed instance only supplies the type,
    ''' and it is replaced by the loaded object, or by Nothing when no row has that key.
    ''' </summary>
    Public Overloads Sub GetItem(ByRef PersistentObject As Object, ByVal PrimaryKey As Object, Optional ByVal SessionId As String = "", Optional ByVal FullLoad As Boolean = False, Optional ByVal KeepBaseTypes As Boolean = False)
        GetItemRetry(PersistentObject, PrimaryKey, SessionId, FullLoad, KeepBaseTypes, 1)
    End Sub

    Private Sub GetItemRetry(ByRef PersistentObject As Object, ByVal PrimaryKey As Object, ByVal SessionId As String, ByVal FullLoad As Boolean, ByVal KeepBaseTypes As Boolean, ByVal retryCounter As Integer)
        Dim HibernateSession As NHibernate.ISession = Nothing

        Try
            HibernateSession = GetSession(PersistentObject.GetType(), SessionId)
            Dim BaseObject As Object = Nothing

            ' The fresh instance is built from the caller's object before Get overwrites the ByRef
            ' reference, so it has the type the caller asked for.
            If FullLoad Or KeepBaseTypes Then
                BaseObject = Library.Objects.GetObjectFromType(PersistentObject.GetType())
            End If

            PersistentObject = HibernateSession.Get(PersistentObject.GetType(), PrimaryKey)

            ' With FullLoad, the loaded entity and the fresh instance go to CloneObject while the
            ' session is still open, so lazily loaded members read during the copy can still be
            ' fetched. With KeepBaseTypes set as well, the caller receives the fresh instance
            ' instead of the session-bound entity.
            If Not PersistentObject Is Nothing And FullLoad Then
                DrataVia.Library.[Object].CloneObject(BaseObject, PersistentObject, 0)

                If KeepBaseTypes Then
                    PersistentObject = BaseObject
                End If
            End If
        Catch exAdo As NHibernate.ADOException
            If exAdo.ToString().ToLower().IndexOf("deadlock") <> -1 And retryCounter < 20 Then
                System.Threading.Thread.Sleep(retryCounter * 300)
                GetItemRetry(PersistentObject, PrimaryKey, SessionId, FullLoad, KeepBaseTypes, retryCounter + 1)
            Else
                LogError(String.Format("GetItem ({0})", PersistentObject.GetType().ToString()), exAdo)
                If _ThrowExceptions Then
                    Throw
                End If
            End If

        Catch ex As Exception
            Events.Raise(EventTypes.ApplicationError, "GetItem (" & PersistentObject.GetType().ToString() & ")", ex.Message, EventCodes.ApplicationError, ex)
            If _ThrowExceptions Then
                Throw
            End If
        Finally
            If Not HibernateSession Is Nothing AndAlso SessionId.Trim = "" Then
                HibernateSession.Close()
                HibernateSession.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the given object. In a private session the delete is flushed at once; in a caller's
    ''' session it is only queued and reaches the database at that session's next flush.
    ''' </summary>
    Public Overloads Sub DeleteItem(ByVal PersistentObject As Object, Optional ByVal SessionId As String = "")
        DeleteItemRetry(PersistentObject, SessionId, 1)
    End Sub

    Private Sub DeleteItemRetry(ByVal PersistentObject As Object, ByVal SessionId As String, ByVal retryCounter As Integer)
        Dim HibernateSession As NHibernate.ISession = Nothing

        Try
            HibernateSession = GetSession(PersistentObject.GetType(), SessionId)

            HibernateSession.Delete(PersistentObject)

            If SessionId.Trim = "" Then
                HibernateSession.Flush()
            End If
        Catch exADO As NHibernate.ADOException
            If exADO.ToString().ToLower().IndexOf("deadlock") <> -1 And retryCounter < 20 Then
                System.Threading.Thread.Sleep(retryCounter * 300)
                DeleteItemRetry(PersistentObject, SessionId, retryCounter + 1)
            Else
                LogError(String.Format("DeleteItem ({0})", PersistentObject.GetType().ToString()), exADO)

                If _ThrowExceptions Then
                    Throw
                End If
            End If

        Catch ex As Exception
            Events.Raise(EventTypes.ApplicationError, "DeleteItem (" & PersistentObject.GetType().ToString() & ")", ex.Message, EventCodes.ApplicationError, ex)

            If _ThrowExceptions Then
                Throw ex
            End If
        Finally
            If Not HibernateSession Is Nothing AndAlso SessionId.Trim = "" Then
                HibernateSession.Close()
                HibernateSession.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Deletes by key without the caller loading the object first; the key arrives as a string and
    ''' is converted to the mapped identifier type.
    ''' </summary>
    Public Overloads Sub DeleteItem(ByVal PersistentClass As Type, ByVal PrimaryKeyValue As String, ByVal SessionId As String)
        DeleteItemRetry(PersistentClass, PrimaryKeyValue, SessionId, 1)
    End Sub

    Private Sub DeleteItemRetry(ByVal PersistentClass As Type, ByVal PrimaryKeyValue As String, ByVal SessionId As String, ByVal retryCounter As Integer)
        Dim HibernateSession As NHibernate.ISession = Nothing

        Try
            HibernateSession = GetSession(PersistentClass, SessionId)
            Dim daoClassAttribute As DAOClass = Attribute.GetCustomAttribute(PersistentClass, GetType(DAOClass))
            ' Builds an HQL query of the form "from Full.Class.Name where Column = ?" from the
            ' column name GetPrimaryKey returns, and ISession.Delete with a query deletes every
            ' object that query returns. If GetPrimaryKey returns an empty string, nothing stands
            ' before "=", the query fails and the catch blocks handle the error.
            Dim deleteStatement As String = "from " & PersistentClass.FullName & " where " & GetPrimaryKey(PersistentClass) & " = ?"
            Dim idType As NHibernate.Type.IType = HibernateSession.SessionFactory.GetClassMetadata(PersistentClass).IdentifierType
            Dim idValue As Object = PrimaryKeyValue

            ' Identifier types that can parse strings convert the key, so "42" for an Int32
            ' identifier becomes the integer 42; for other types the raw string is bound as it is.
            If TypeOf idType Is NHibernate.Type.IIdentifierType Then
                idValue = DirectCast(idType, NHibernate.Type.IIdentifierType).StringToObject(PrimaryKeyValue)
            End If

            ' The value is bound with the identifier's own IType so the parameter gets the
            ' matching database type.
            HibernateSession.[Delete](deleteStatement, idValue, idType)

            If SessionId.Trim = "" Then
                HibernateSession.Flush()
            End If
        Catch exAdo As ADOException
            If exAdo.ToString().ToLower().IndexOf("deadlock") <> -1 And retryCounter < 20 Then
                System.Threading.Thread.Sleep(retryCounter * 300)
                DeleteItemRetry(PersistentClass, PrimaryKeyValue, SessionId, retryCounter + 1)
            Else
                LogError(String.Format("DeleteItem ({0})", PersistentClass.ToString()), exAdo)

                If _ThrowExceptions Then
                    Throw
                End If
            End If

        Catch ex As Exception
            Events.Raise(EventTypes.ApplicationError, "DeleteItem (" & PersistentClass.ToString & ")", ex.Message, EventCodes.ApplicationError, ex)
            If _ThrowExceptions Then
                Throw ex
            End If
        Finally
            If Not HibernateSession Is Nothing AndAlso SessionId.Trim = "" Then
                HibernateSession.Close()
                HibernateSession.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Returns the Column of the property whose DAOProperty attribute has IdField set, caching the
    ''' answer per class FullName in the shared dictionary. The SyncLock makes the check-then-add
    ''' step atomic across threads and instances. A class with no such property returns an empty
    ''' string and is not cached, so it is scanned again on every call.
    ''' </summary>
    Public Function GetPrimaryKey(ByVal PersistentClass As Type) As String
        SyncLock _PrimaryKeys
            If _PrimaryKeys.ContainsKey(PersistentClass.FullName) Then
                Return _PrimaryKeys(PersistentClass.FullName)
            End If

            Dim pk As String = ""
            Dim mi As MemberInfo
            Dim daoProperty As DAOProperty

            ' GetMembers with no arguments returns public members only, so an id property has to
            ' be public to be found.
            For Each mi In PersistentClass.GetMembers()
                If mi.MemberType = MemberTypes.Property Then
                    daoProperty = Attribute.GetCustomAttribute(mi, GetType(DAOProperty))
                    If Not daoProperty Is Nothing AndAlso daoProperty.IdField Then
                        _PrimaryKeys.Add(PersistentClass.FullName, daoProperty.Column)
                        pk = daoProperty.Column
                    End If
                End If
            Next

            Return pk
        End SyncLock
    End Function

    ''' <summary>
    ''' Attaches a detached object and schedules an UPDATE; as in DeleteItem, the flush is forced
    ''' only in a private session.
    ''' </summary>
    Public Overloads Sub UpdateItem(ByRef PersistentObject As Object, Optional ByVal SessionId As String = "")
        UpdateItemRetry(PersistentObject, SessionId, 1)
    End Sub

    Private Sub UpdateItemRetry(ByRef PersistentObject As Object, ByVal SessionId As String, ByVal retryCounter As Integer)
        Dim HibernateSession As NHibernate.ISession = Nothing

        Try
            HibernateSession = GetSession(PersistentObject.GetType(), SessionId)

            HibernateSession.Update(PersistentObject)

            If SessionId.Trim = "" Then
                HibernateSession.Flush()
            End If
        Catch exADO As NHibernate.ADOException
            If exADO.ToString().ToLower().IndexOf("deadlock") <> -1 And retryCounter < 20 Then
                System.Threading.Thread.Sleep(retryCounter * 300)
                UpdateItemRetry(PersistentObject, SessionId, retryCounter + 1)
            Else
                LogError(String.Format("UpdateItem ({0})", PersistentObject.GetType().ToString()), exADO)
                If _ThrowExceptions Then
                    Throw
                End If
            End If

        Catch ex As Exception
            Events.Raise(EventTypes.ApplicationError, "UpdateItem (" & PersistentObject.GetType().ToString() & ")", ex.Message, EventCodes.ApplicationError, ex)
            If _ThrowExceptions Then
                Throw ex
            End If
        Finally
            If Not HibernateSession Is Nothing AndAlso SessionId.Trim = "" Then
                HibernateSession.Close()
                HibernateSession.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Works like the other UpdateItem, except that ObjectId is handed to Update as the identifier
    ''' instead of being read from the object.
    ''' </summary>
    Public Overloads Sub UpdateItem(ByRef PersistentObject As Object, ByVal ObjectId As Object, ByVal SessionId As String)
        UpdateItemRetry(PersistentObject, ObjectId, SessionId, 1)
    End Sub

    Private Sub UpdateItemRetry(ByRef PersistentObject As Object, ByVal ObjectId As Object, ByVal SessionId As String, ByVal retryCounter As Integer)
        Dim HibernateSession As NHibernate.ISession = Nothing

        Try
            HibernateSession = GetSession(PersistentObject.GetType(), SessionId)

            HibernateSession.Update(PersistentObject, ObjectId)

            If SessionId.Trim = "" Then
                HibernateSession.Flush()
            End If
        Catch exADO As NHibernate.ADOException
            If exADO.ToString().ToLower().IndexOf("deadlock") <> -1 And retryCounter < 20 Then
                System.Threading.Thread.Sleep(retryCounter * 300)
                UpdateItemRetry(PersistentObject, ObjectId, SessionId, retryCounter + 1)
            Else
                LogError(String.Format("UpdateItem ({0})", PersistentObject.GetType().ToString()), exADO)
                If _ThrowExceptions Then
                    Throw
                End If
            End If

        Catch ex As Exception
            Events.Raise(EventTypes.ApplicationError, "UpdateItem (" & PersistentObject.GetType().ToString() & ")", ex.Message, EventCodes.ApplicationError, ex)
            If _ThrowExceptions Then
                Throw ex
            End If
        Finally
            If Not HibernateSession Is Nothing AndAlso SessionId.Trim = "" Then
                HibernateSession.Close()
                HibernateSession.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Finds the first object whose property matches a value and returns it through the ByRef
    ''' argument. With no match the argument is left as passed in, unlike GetItem, which sets it to
    ''' Nothing.
    ''' </summary>
    Public Overloads Sub FindItem(ByRef PersistentObject As Object, ByVal PropertyValue As Object, ByVal PropertyName As String, Optional ByVal SessionId As String = "", Optional ByVal FullLoad As Boolean = False, Optional ByVal KeepBaseTypes As Boolean = False)
        FindItemRetry(PersistentObject, PropertyValue, PropertyName, SessionId, FullLoad, KeepBaseTypes, 1)
    End Sub

    ''' <summary>
    ''' Instead of GetSession, this path registers a temporary session through CreateSession and
    ''' passes its id to ListItems, so ListItems leaves it open for the FullLoad copy; every exit
    ''' path then ends it with DestroySession. If CreateSession fails, it returns an empty id, and
    ''' ListItems opens and closes a session of its own.
    ''' </summary>
    Private Sub FindItemRetry(ByRef PersistentObject As Object, ByVal PropertyValue As Object, ByVal PropertyName As String, ByVal SessionId As String, ByVal FullLoad As Boolean, ByVal KeepBaseTypes As Boolean, ByVal retryCounter As Integer)
        Dim GeneratedSession As String = SessionId

        Try
            Dim FilterList As Generic.List(Of IFilter)
            Dim objList As IList
            Dim ClonedObject As Object

            ' A null or empty property name exits before any session is created, leaving the
            ' argument untouched and logging nothing.
            If String.IsNullOrEmpty(PropertyName) Then
                Exit Sub
            End If

            If SessionId.Trim = "" Then
                GeneratedSession = CreateSession(PersistentObject.GetType())
            End If

            FilterList = New Generic.List(Of IFilter)

            ' The equality filter is built with ignore-case on. For a string value,
            ' AddQueryExpression turns Equal into a LIKE, so the match is case-insensitive and any
            ' wildcard characters in the value take effect.
            FilterList.Add(DataMapping.Expressions.CreateFilter(PropertyName, IListFilter.CompareType.Equal, PropertyValue, True))

            ' MaximumRows 1 and StartRowIndex 0 ask for the first row only; with no sort fields,
            ' the database decides which row comes first when several match.
            objList = ListItems(PersistentObject.GetType(), GeneratedSession, False, Nothing, FilterList, Nothing, 1, 0)

            If objList Is Nothing OrElse objList.Count = 0 Then
                If SessionId.Trim = "" Then
                    DestroySession(GeneratedSession)
                End If

                Exit Sub
            End If

            PersistentObject = objList(0)

            If Not PersistentObject Is Nothing And FullLoad Then
                ClonedObject = Library.Objects.GetObjectFromType(PersistentObject.GetType())
                DrataVia.Library.[Object].CloneObject(ClonedObject, PersistentObject, 0)

                If KeepBaseTypes Then
                    PersistentObject = ClonedObject
                End If
            End If


            If SessionId.Trim = "" Then
                DestroySession(GeneratedSession)
            End If
        Catch exADO As NHibernate.ADOException
            ' The temporary session is destroyed before retrying because the retry, given the
            ' caller's blank id again, creates a new one.
            If SessionId.Trim = "" Then
                DestroySession(GeneratedSession)
            End If

            If exADO.ToString().ToLower().IndexOf("deadlock") <> -1 And retryCounter < 20 Then
                System.Threading.Thread.Sleep(retryCounter * 300)
                FindItemRetry(PersistentObject, PropertyValue, PropertyName, SessionId, FullLoad, KeepBaseTypes, retryCounter + 1)
            Else
                LogError(String.Format("FindItem ({0})", PersistentObject.GetType().ToString()), exADO)

                If _ThrowExceptions Then
                    Throw
                End If
            End If

        Catch ex As Exception
            If SessionId.Trim = "" Then
                DestroySession(GeneratedSession)
            End If

            ' The event text carries the inputs, both the caller's and the generated session id,
            ' and the full exception, so the failing lookup can be traced.
            Dim sb As New StringBuilder

            sb.AppendFormat("PropertyName : {0}", PropertyName)
            sb.AppendFormat("PropertyValue : {0}", PropertyValue)
            sb.AppendFormat("SessionId : {0}", SessionId)
            sb.AppendFormat("SessionId * : {0}", GeneratedSession)
            sb.AppendLine()
            sb.AppendLine(ex.ToString())

            Events.Raise(EventTypes.ApplicationError, String.Format("FindItem ({0})", PersistentObject.GetType().ToString()), sb.ToString(), EventCodes.ApplicationError, ex)

            If _ThrowExceptions Then
                Throw ex
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Matches on several properties at once; each dictionary entry becomes one Equal filter, and
    ''' the filters are combined with AND.
    ''' </summary>
    Public Overloads Sub FindItem(ByRef PersistentObject As Object, ByVal Properties As Generic.Dictionary(Of String, String), Optional ByVal SessionId As String = "", Optional ByVal FullLoad As Boolean = False, Optional ByVal KeepBaseTypes As Boolean = False)
        FindItemRetry(PersistentObject, Properties, SessionId, FullLoad, KeepBaseTypes, 1)
    End Sub

    ''' <summary>
    ''' Follows the same flow as the single-property FindItemRetry. All values are strings, so every
    ''' filter goes through the LIKE branch of AddQueryExpression and is case-insensitive. An empty
    ''' dictionary adds no filter and returns the first row of the class's table.
    ''' </summary>
    Public Sub FindItemRetry(ByRef PersistentObject As Object, ByVal Properties As Generic.Dictionary(Of String, String), ByVal SessionId As String, ByVal FullLoad As Boolean, ByVal KeepBaseTypes As Boolean, ByVal retryCounter As Integer)
        Dim GeneratedSession As String = SessionId

        Try

            If SessionId.Trim = "" Then
                GeneratedSession = CreateSession(PersistentObject.GetType())
            End If

            Dim FilterList As Generic.List(Of IFilter) = New Generic.List(Of IFilter)

            For Each filterProperty As String In Properties.Keys
                FilterList.Add(DataMapping.Expressions.CreateFilter(filterProperty, IListFilter.CompareType.Equal, Properties(filterProperty), True))
            Next


            Dim objList As IList = ListItems(PersistentObject.GetType(), GeneratedSession, False, Nothing, FilterList, Nothing, 1, 0)

            If objList Is Nothing OrElse objList.Count = 0 Then
                If SessionId.Trim = "" Then
                    DestroySession(GeneratedSession)
                End If

                Exit Sub
            End If

            PersistentObject = objList(0)

            If Not PersistentObject Is Nothing And FullLoad Then
                Dim ClonedObject As Object = Library.Objects.GetObjectFromType(PersistentObject.GetType())
                DrataVia.Library.[Object].CloneObject(ClonedObject, PersistentObject, 0)

                If KeepBaseTypes Then
                    PersistentObject = ClonedObject
                End If
            End If


            If SessionId.Trim = "" Then
                DestroySession(GeneratedSession)
            End If
        Catch DbEx As NHibernate.ADOException
            If SessionId.Trim = "" Then
                DestroySession(GeneratedSession)
            End If

            If DbEx.ToString().ToLower().IndexOf("deadlock") <> -1 And retryCounter < 20 Then
                System.Threading.Thread.Sleep(retryCounter * 300)
                FindItemRetry(PersistentObject, Properties, SessionId, FullLoad, KeepBaseTypes, retryCounter + 1)
            Else
                LogError(String.Format("FindItem ({0})", PersistentObject.GetType().ToString()), DbEx)

                If _ThrowExceptions Then
                    Throw
                End If
            End If

        Catch ex As Exception
            If SessionId.Trim = "" Then
                DestroySession(GeneratedSession)
            End If

            Events.Raise(EventTypes.ApplicationError, "FindItem (" & PersistentObject.GetType().ToString() & ")", ex.Message, EventCodes.ApplicationError, ex)
            If _ThrowExceptions Then
                Throw ex
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Lists every object of the class, with optional caching, one sort property and paging; zero,
    ''' the default, for MaximumRows or StartRowIndex means no limit and no offset. On failure
    ''' without ThrowExceptions the result is Nothing rather than an empty list, so callers must
    ''' check for it.
    ''' </summary>
    Public Function ListAllItems(ByVal PersistentClass As Type, Optional ByVal SessionId As String = "", Optional ByVal CacheResults As Boolean = False, Optional ByVal SortProperty As ISortCriteria = Nothing, Optional ByVal MaximumRows As Integer = 0, Optional ByVal StartRowIndex As Integer = 0) As System.Collections.IList
        Return ListAllItems(PersistentClass, SessionId, CacheResults, SortProperty, MaximumRows, StartRowIndex, 1)
    End Function

    Private Function ListAllItems(ByVal PersistentClass As Type, ByVal SessionId As String, ByVal CacheResults As Boolean, ByVal SortProperty As ISortCriteria, ByVal MaximumRows As Integer, ByVal StartRowIndex As Integer, ByVal retryCounter As Integer) As System.Collections.IList
        Dim HibernateSession As NHibernate.ISession = Nothing

        Try
            HibernateSession = GetSession(PersistentClass, SessionId)
            Dim ListCriteria As ICriteria = HibernateSession.CreateCriteria(PersistentClass)
            Dim resultList As IList

            ' SetCacheable only takes effect when the NHibernate query cache is enabled in the
            ' session factory's configuration.
            ListCriteria.SetCacheable(CacheResults)

            If Not SortProperty Is Nothing Then
                ListCriteria.AddOrder(New Order(SortProperty.PropertyName, SortProperty.Ascending))
            End If

            ' Any non-zero value is passed on here, so StartRowIndex 20 with MaximumRows 10
            ' returns rows 21 to 30 of the sorted result; ListItems ignores negative values
            ' instead.
            If StartRowIndex <> 0 Then
                ListCriteria.SetFirstResult(StartRowIndex)
            End If

            If MaximumRows <> 0 Then
                ListCriteria.SetMaxResults(MaximumRows)
            End If

            resultList = ListCriteria.List()

            ' The list is built before the Finally closes a private session, so its entities are
            ' detached once returned, and lazy members not already loaded can't be fetched
            ' afterwards.
            Return resultList
        Catch exAdo As NHibernate.ADOException
            If exAdo.ToString().ToLower().IndexOf("deadlock") <> -1 And retryCounter < 20 Then
                System.Threading.Thread.Sleep(retryCounter * 300)
                Return ListAllItems(PersistentClass, SessionId, CacheResults, SortProperty, MaximumRows, StartRowIndex, retryCounter + 1)
            Else
                LogError(String.Format("ListAllItems ({0})", PersistentClass.ToString()), exAdo)

                If _ThrowExceptions Then
                    Throw exAdo
                Else
                    Return Nothing
                End If
            End If

        Catch ex As Exception
            Events.Raise(EventTypes.ApplicationError, "ListAllItems (" & PersistentClass.ToString & ")", ex.Message, EventCodes.ApplicationError, ex)
            If _ThrowExceptions Then
                Throw ex
            Else
                Return Nothing
            End If
        Finally
            If Not HibernateSession Is Nothing AndAlso SessionId.Trim = "" Then
                HibernateSession.Close()
                HibernateSession.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Lists the objects that match all filters, with sub-filters on associated collections,
    ''' several sort fields and paging; both FindItem overloads build their lookups on this method.
    ''' </summary>
    Public Function ListItems(ByVal PersistentClass As Type, ByVal SessionId As String, ByVal CacheResults As Boolean, ByVal SortFields As Generic.List(Of ISortCriteria), ByVal ListFilters As Generic.List(Of IFilter), ByVal SubFilters As Generic.List(Of ISubFilter), ByVal MaximumRows As Integer, ByVal StartRowIndex As Integer) As IList
        Return ListItems(PersistentClass, SessionId, CacheResults, SortFields, ListFilters, SubFilters, MaximumRows, StartRowIndex, 1)
    End Function

    Private Function ListItems(ByVal PersistentClass As Type, ByVal SessionId As String, ByVal CacheResults As Boolean, ByVal SortFields As Generic.List(Of ISortCriteria), ByVal ListFilters As Generic.List(Of IFilter), ByVal SubFilters As Generic.List(Of ISubFilter), ByVal MaximumRows As Integer, ByVal StartRowIndex As Integer, ByVal retryCounter As Integer) As IList
        Dim HibernateSession As NHibernate.ISession = Nothing

        Try
            HibernateSession = GetSession(PersistentClass, SessionId)
            Dim ListCriteria As ICriteria = HibernateSession.CreateCriteria(PersistentClass)
            Dim resultList As IList

            Dim i As Short
            Dim j As Short
            Dim mySubQuery As ISubFilter
            Dim subCriteria As ICriteria

            ListCriteria.SetCacheable(CacheResults)

            If Not SortFields Is Nothing Then
                ' Orders are added in list order, so the first sort field is the primary ordering
                ' and later fields only break ties.
                For i = 0 To SortFields.Count - 1
                    AddOrderExpression(ListCriteria, SortFields(i))
                Next
            End If

            ' Filters added to the same criteria are combined with AND.
            AddCriteria(ListCriteria, ListFilters)

            If Not SubFilters Is Nothing Then
                For j = 0 To SubFilters.Count - 1
                    mySubQuery = SubFilters.Item(j)
                    ' CreateCriteria on a collection name joins that association, and the
                    ' sub-filter's restrictions apply to the joined entity. A root object matches
                    ' when any of its joined rows passes them, and one root with several passing
                    ' rows comes back several times, which is why duplicates appear.
                    subCriteria = ListCriteria.CreateCriteria(mySubQuery.CollectionName)
                    AddCriteria(subCriteria, mySubQuery.ListFilters)
                Next j
            End If

            ' Alters the behavior of the criteria query to prevent duplicate results
            ' and to return distinct results from the database.
            ' Although the criteria query may have the "distinct" keyword, NHibernate
            ' may still return duplicate results. When this is the case, the criteria
            ' query property should be set to a "DistinctRootEntityResultTransformer".
            ' This is important to keep in mind when using the criteria query with eager
            ' fetching and pagination.
            ListCriteria.SetResultTransformer(New DistinctRootEntityResultTransformer())

            ' Paging runs in SQL over joined rows, while the distinct transformer works afterwards
            ' in memory, so with sub-filters a page can hold fewer objects than requested:
            ' MaximumRows 2 over two joined rows of one parent yields one object.
            If StartRowIndex > 0 Then
                ListCriteria.SetFirstResult(StartRowIndex)
            End If

            If MaximumRows > 0 Then
                ListCriteria.SetMaxResults(MaximumRows)
            End If

            resultList = ListCriteria.List()

            Return resultList
        Catch exAdo As NHibernate.ADOException
            If exAdo.ToString().ToLower().IndexOf("deadlock") <> -1 And retryCounter < 20 Then
                System.Threading.Thread.Sleep(retryCounter * 300)
                Return ListItems(PersistentClass, SessionId, CacheResults, SortFields, ListFilters, SubFilters, MaximumRows, StartRowIndex, retryCounter + 1)
            Else
                LogError(String.Format("ListItems ({0})", PersistentClass.ToString()), exAdo)

                If _ThrowExceptions Then
                    Throw exAdo
                Else
                    Return Nothing
                End If
            End If

        Catch ex As Exception
            Events.Raise(EventTypes.ApplicationError, "ListItems (" & PersistentClass.ToString & ")", ex.Message, EventCodes.ApplicationError, ex)
            If _ThrowExceptions Then
                Throw ex
            Else
                Return Nothing
            End If
        Finally
            If Not HibernateSession Is Nothing AndAlso SessionId.Trim = "" Then
                HibernateSession.Close()
                HibernateSession.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Sends each filter to its builder by testing which interface its runtime type implements, in
    ''' the order IListFilter, IListRangeFilter, IListCompareFilter, IListInFilter. The first match
    ''' wins, a filter that implements none of them is skipped without notice, and a null list adds
    ''' nothing.
    ''' </summary>
    Private Sub AddCriteria(ByRef ListCriteria As ICriteria, ByVal ListFilters As Generic.List(Of IFilter))
        Dim filterObject As Object
        Dim idx As Short

        If Not ListFilters Is Nothing Then
            For idx = 0 To ListFilters.Count - 1
                filterObject = ListFilters.Item(idx)

                If filterObject.GetType().GetInterface("IListFilter") IsNot Nothing Then
                    AddQueryExpression(ListCriteria, ListFilters(idx))

                ElseIf filterObject.GetType().GetInterface("IListRangeFilter") IsNot Nothing Then
                    AddRangeExpression(ListCriteria, ListFilters(idx))

                ElseIf filterObject.GetType().GetInterface("IListCompareFilter") IsNot Nothing Then
                    AddCompareExpression(ListCriteria, ListFilters(idx))

                ElseIf filterObject.GetType().GetInterface("IListInFilter") IsNot Nothing Then
                    AddInExpression(ListCriteria, ListFilters(idx))
                End If
            Next idx
        End If
    End Sub

    ''' <summary>
    ''' A null sort entry is skipped, so the remaining entries still apply.
    ''' </summary>
    Private Sub AddOrderExpression(ByRef ListCriteria As ICriteria, ByVal OrderItem As ISortCriteria)
        If OrderItem Is Nothing Then
            Exit Sub
        End If

        ListCriteria.AddOrder(New Order(OrderItem.PropertyName, OrderItem.Ascending))

    End Sub

    ''' <summary>
    ''' Turns one value filter into a restriction; a comparison type not listed in the Select adds
    ''' nothing.
    ''' </summary>
    Private Sub AddQueryExpression(ByRef ListCriteria As ICriteria, ByVal FilterItem As IListFilter)
        If FilterItem Is Nothing Then
            Exit Sub
        End If

        Select Case FilterItem.Type
            Case IListFilter.CompareType.Equal
                ' Equal needs a non-null Value because of the GetType call. A string value becomes
                ' a LIKE that honours IgnoreCase and any other type a plain equality, so Value 5
                ' gives prop = 5 while "ab" gives prop like "ab".
                If FilterItem.Value.GetType().ToString() = "System.String" Then
                    ListCriteria.Add(New NHibernate.Criterion.LikeExpression(FilterItem.PropertyName, FilterItem.Value, Nothing, FilterItem.IgnoreCase))
                Else
                    ListCriteria.Add(Restrictions.Eq(FilterItem.PropertyName, FilterItem.Value))
                End If


            Case IListFilter.CompareType.Greater
                ListCriteria.Add(Restrictions.Gt(FilterItem.PropertyName, FilterItem.Value))

            Case IListFilter.CompareType.GreaterEqual
                ListCriteria.Add(Restrictions.Ge(FilterItem.PropertyName, FilterItem.Value))

            Case IListFilter.CompareType.Less
                ListCriteria.Add(Restrictions.Lt(FilterItem.PropertyName, FilterItem.Value))

            Case IListFilter.CompareType.LessEqual
                ListCriteria.Add(Restrictions.Le(FilterItem.PropertyName, FilterItem.Value))

            Case IListFilter.CompareType.NotEqual
                ' NotEqual is always a negated LIKE, whatever the value's type, so it honours
                ' IgnoreCase too. Rows where the property is NULL don't match, because NOT applied
                ' to an unknown comparison is not true.
                ListCriteria.Add(Restrictions.Not(New NHibernate.Criterion.LikeExpression(FilterItem.PropertyName, FilterItem.Value, Nothing, FilterItem.IgnoreCase)))

            Case IListFilter.CompareType.NotNull
                ListCriteria.Add(Restrictions.IsNotNull(FilterItem.PropertyName))

            Case IListFilter.CompareType.Null
                ListCriteria.Add(Restrictions.IsNull(FilterItem.PropertyName))

            Case IListFilter.CompareType.StringLike
                ListCriteria.Add(New NHibernate.Criterion.LikeExpression(FilterItem.PropertyName, FilterItem.Value, Nothing, FilterItem.IgnoreCase))

            Case IListFilter.CompareType.NotStringLike
                ListCriteria.Add(New NHibernate.Criterion.NotExpression(New NHibernate.Criterion.LikeExpression(FilterItem.PropertyName, FilterItem.Value, Nothing, FilterItem.IgnoreCase)))

        End Select
    End Sub

    ''' <summary>
    ''' BETWEEN includes both bounds, so LowValue 1 and HighValue 5 also match 1 and 5.
    ''' </summary>
    Private Sub AddRangeExpression(ByRef ListCriteria As ICriteria, ByVal FilterItem As IListRangeFilter)
        If FilterItem Is Nothing Then
            Exit Sub
        End If

        ListCriteria.Add(New NHibernate.Criterion.BetweenExpression(FilterItem.PropertyName, FilterItem.LowValue, FilterItem.HighValue))

    End Sub

    ''' <summary>
    ''' Compares two properties of the same row rather than a property with a value.
    ''' </summary>
    Private Sub AddCompareExpression(ByRef ListCriteria As ICriteria, ByVal FilterItem As IListCompareFilter)
        If FilterItem Is Nothing Then
            Exit Sub
        End If

        Select Case FilterItem.Type
            Case IListCompareFilter.CompareType.Equal
                ListCriteria.Add(New NHibernate.Criterion.EqPropertyExpression(FilterItem.PropertyName, FilterItem.CompareToPropertyName))

            ' Written as a negation, a row where either property is NULL still fails, because NOT
            ' of an unknown result is not true, so the outcome matches a plain greater-than.
            Case IListCompareFilter.CompareType.Greater
                ' "Greater" is expressed as the negation of "LessEqual"
                ListCriteria.Add(New NHibernate.Criterion.NotExpression(New NHibernate.Criterion.LePropertyExpression(FilterItem.PropertyName, FilterItem.CompareToPropertyName)))

            Case IListCompareFilter.CompareType.GreaterEqual
                ' "GreaterEqual" is expressed as the negation of "Less"
                ListCriteria.Add(New NHibernate.Criterion.NotExpression(New NHibernate.Criterion.LtPropertyExpression(FilterItem.PropertyName, FilterItem.CompareToPropertyName)))

            Case IListCompareFilter.CompareType.Less
                ListCriteria.Add(New NHibernate.Criterion.LtPropertyExpression(FilterItem.PropertyName, FilterItem.CompareToPropertyName))

            Case IListCompareFilter.CompareType.LessEqual
                ListCriteria.Add(New NHibernate.Criterion.LePropertyExpression(FilterItem.PropertyName, FilterItem.CompareToPropertyName))

            Case IListCompareFilter.CompareType.NotEqual
                ListCriteria.Add(New NHibernate.Criterion.NotExpression(New NHibernate.Criterion.EqPropertyExpression(FilterItem.PropertyName, FilterItem.CompareToPropertyName)))

        End Select
    End Sub

    ''' <summary>
    ''' Builds IN or NOT IN over FilterItem.Values, copying them into an object array for
    ''' InExpression. A null filter or an empty value list adds no restriction at all, so it matches
    ''' everything rather than nothing. For example, values 1 and 2 with NotIn give not (prop in (1,
    ''' 2)).
    ''' </summary>
    Private Sub AddInExpression(ByRef ListCriteria As ICriteria, ByVal FilterItem As IListInFilter)
        Dim Values As Generic.List(Of Object)

        If FilterItem Is Nothing OrElse FilterItem.Values.Count = 0 Then
            Exit Sub
        End If

        Values = New Generic.List(Of Object)

        ' The counter is a Short, so a list of 32768 or more values overflows it on the final
        ' increment.
        For idx As Short = 0 To FilterItem.Values.Count - 1
            Values.Add(FilterItem.Values.Item(idx))
        Next idx


        If FilterItem.NotIn Then
            ListCriteria.Add(New NHibernate.Criterion.NotExpression(New NHibernate.Criterion.InExpression(FilterItem.PropertyName, Values.ToArray)))
        Else
            ListCriteria.Add(New NHibernate.Criterion.InExpression(FilterItem.PropertyName, Values.ToArray))
        End If

    End Sub

    ''' <summary>
    ''' Raises the inner exception's text under the given description and, when the outer text
    ''' differs from it, a second event tagged " [CMP]" with the outer text. An exception's text
    ''' normally includes its inner exception, so both events are usually raised; without an inner
    ''' exception, one event carries the outer text.
    ''' </summary>
    Private Sub LogError(ByVal description As String, ex As NHibernate.ADOException)
        If Not ex.InnerException Is Nothing Then
            Events.Raise(EventTypes.ApplicationError, description, ex.InnerException.ToString(), EventCodes.ApplicationError, ex)

            If ex.InnerException.ToString() <> ex.ToString() Then
                Events.Raise(EventTypes.ApplicationError, description & " [CMP]", ex.ToString(), EventCodes.ApplicationError, ex)
            End If
        Else
            Events.Raise(EventTypes.ApplicationError, description, ex.ToString, EventCodes.ApplicationError, ex)
        End If
    End Sub

End Class

End Namespace
