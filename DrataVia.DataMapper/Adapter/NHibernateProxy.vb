' Wraps NHibernate for the data-mapping layer: it opens and tracks sessions by string id, writes
' single items with constraint checks, reads items by key, by property values or by criteria
' filters, counts, lists distinct values, runs named procedure queries and writes whole lists in
' bulk. Each operation takes the registered session from CreatedSessions when it gets a non-blank
' SessionId; otherwise it opens its own session from the class's factory and closes it in Finally.
' Writes go through GetAuditedSession, whose interceptor depends on settings, while reads use
' GetSession. Sort and filter paths are gathered by AddMappingPath and turned into criteria
' aliases by CreateMappingPaths only after every expression is added. Each Retry method calls
' itself again after a growing pause when the exception text mentions a deadlock; apart from the
' constraint exceptions, other failures raise an Error event and are rethrown.
Imports System.Linq
Imports System.Reflection
Imports System.Runtime.Remoting
Imports System.Text
Imports NHibernate.Criterion
Imports NHibernate.SqlCommand

Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.Library
Imports DrataVia.Monitoring

Namespace Adapter

    ''' <summary>
    ''' Inheriting MarshalByRefObject means a caller in another application domain gets a proxy to
    ''' this instance, so each call runs here, against the factories, settings and session registry
    ''' of this domain.
    ''' </summary>
    <Serializable()> _
    Public Class NHibernateProxy
        Inherits MarshalByRefObject

        Private Shared ReadOnly m_Rnd As New Random()

        ''' <summary>
        ''' Hands the class-name to connection-string-alias pair straight to NHibernateAdapter; this
        ''' class keeps no copy of the mapping.
        ''' </summary>
        Public Sub AddConnStringMapping(ByVal ClassName As String, ByVal ConnectionStringAlias As String)
            NHibernateAdapter.AddConnStringMapping(ClassName, ConnectionStringAlias)
        End Sub

        Public Sub RemoveConnStringMapping(ByVal ClassName As String)
            NHibernateAdapter.RemoveConnStringMapping(ClassName)
        End Sub

        ''' <summary>
        ''' Builds the session factory for the given classes without opening a session; no id is
        ''' returned, unlike the single-type overload.
        ''' </summary>
        Public Sub CreateSession(ByVal PersistentClasses As List(Of Type))
            NHibernateAdapter.CreateSessionFactory(PersistentClasses)
        End Sub

        ''' <summary>
        ''' Opens a session for the class and registers it, returning the id that later calls pass
        ''' as SessionId. On any failure it returns an empty string instead of throwing, so callers
        ''' must test for "" before using the id.
        ''' </summary>
        Public Function CreateSession(ByVal PersistentClass As Type) As String
            Try
                ' The session registered here comes from GetSession, so it carries at most the
                ' query-log interceptor and never AuditInterceptor.
                Return CreatedSessions.Add(GetSession(PersistentClass))
            Catch DbEx As NHibernate.ADOException
                ' Database exceptions go through LogError, which also records the inner exception
                ' text, while other exceptions log only their message.
                LogError(String.Format("CreateSession ({0})", PersistentClass.ToString()), DbEx)
                Return ""
            Catch ex As Exception
                Events.Raise(Monitoring.EventTypes.Error, "CreateSession (" + PersistentClass.ToString() + ")", ex.Message, Monitoring.EventCodes.ORM, ex)
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' These calls act on a session registered by CreateSession; the id must be one that Add
        ''' returned.
        ''' </summary>
        Public Sub RefreshSession(ByVal SessionId As String)
            CreatedSessions.RefreshSession(SessionId)
        End Sub

        Public Sub DestroySession(ByVal SessionID As String)
            CreatedSessions.DestroySession(SessionID)
        End Sub

        ''' <summary>
        ''' Between StartTransaction and CommitTransaction or RollBackTransaction on one id, every
        ''' operation given that id runs on the same registered session, which the operations
        ''' themselves never close.
        ''' </summary>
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
        ''' False for a lazy proxy or collection that has not been loaded yet.
        ''' </summary>
        Public Function IsInitialized(ByVal PersistentObject As Object) As Boolean
            Return NHibernate.NHibernateUtil.IsInitialized(PersistentObject)
        End Function

#Region "Private Methods"

        ''' <summary>
        ''' Chooses the interceptor for write sessions from two settings: field-level auditing takes
        ''' precedence, and query logging is applied only when that auditing is off, so the two are
        ''' never attached together.
        ''' </summary>
        Private Function GetAuditedSession(ByVal PersistentClass As Type) As NHibernate.ISession
            Dim factory As NHibernate.ISessionFactory = NHibernateAdapter.GetSessionFactory(PersistentClass, True)
            If IsDetailedAudit() Then
                Return factory.OpenSession(New AuditInterceptor())
            Else
                If Settings.GetSetting(Of Boolean)("Lorvavex.HibernateLogging", False) Then
                    Return factory.OpenSession(New QueryLogInterceptor())
                End If
                Return factory.OpenSession()
            End If

        End Function

        ''' <summary>
        ''' Read-side session: it can log SQL but never records audit events.
        ''' </summary>
        Private Function GetSession(ByVal PersistentClass As Type) As NHibernate.ISession
            Dim factory As NHibernate.ISessionFactory = NHibernateAdapter.GetSessionFactory(PersistentClass, True)
            If Settings.GetSetting(Of Boolean)("Lorvavex.HibernateLogging", False) Then
                Return factory.OpenSession(New QueryLogInterceptor())
            End If
            Return factory.OpenSession()
        End Function

        ''' <summary>
        ''' Stateless sessions skip the first-level cache and interceptors, so bulk writes through
        ''' them produce neither audit nor query-log events.
        ''' </summary>
        Public Function GetStatelessSession(ByVal PersistentClass As Type) As NHibernate.IStatelessSession
            Dim factory As NHibernate.ISessionFactory = NHibernateAdapter.GetSessionFactory(PersistentClass, True)
            Return factory.OpenStatelessSession()

        End Function

        ''' <summary>
        ''' Resolves the session for an operation: a blank or whitespace id means a fresh session
        ''' that the caller owns and must close.
        ''' </summary>
        Private Function GetSession(ByVal PersistentClass As Type, ByVal SessionId As String) As NHibernate.ISession
            If String.IsNullOrEmpty(SessionId) OrElse SessionId.Trim() = String.Empty Then
                Return GetSession(PersistentClass)
            End If
            Dim session As NHibernate.ISession = CreatedSessions.GetSession(SessionId)
            ' An unknown id does not fail the call; it raises a Failure event and falls back to a
            ' fresh session for the class.
            If session Is Nothing Then
                Events.Raise(Monitoring.EventTypes.Failure, "ORMGetSession", "Session not found " + SessionId, Monitoring.EventCodes.ORM, Nothing)
                Return GetSession(PersistentClass)
            End If
            Return session
        End Function

        ''' <summary>
        ''' Same lookup as GetSession(Type, String), but a fresh session gets the audited
        ''' interceptor choice; a registered session is returned as it was created.
        ''' </summary>
        Private Function GetAuditedSession(ByVal PersistentClass As Type, ByVal SessionId As String) As NHibernate.ISession
            If String.IsNullOrEmpty(SessionId) OrElse SessionId.Trim() = String.Empty Then
                Return GetAuditedSession(PersistentClass)
            End If
            Dim session As NHibernate.ISession = CreatedSessions.GetSession(SessionId)
            If session Is Nothing Then
                Events.Raise(Monitoring.EventTypes.Failure, "ORMGetAuditedSession", "Session not found " + SessionId, Monitoring.EventCodes.ORM, Nothing)
                Return GetAuditedSession(PersistentClass)
            End If
            Return session
        End Function

        ''' <summary>
        ''' When this setting is true, Add, Update and Delete skip their own summary event because
        ''' AuditInterceptor already reports each change.
        ''' </summary>
        Private Function IsDetailedAudit() As Boolean
            Return Settings.GetSetting(Of Boolean)("WFFramework.AddFieldAuditInfo", False)
        End Function

#End Region

#Region "Audit Session"
        ''' <summary>
        ''' Interceptor that reports every SQL statement NHibernate prepares as a Trace event under
        ''' the QueryLog code.
        ''' </summary>
        Public Class QueryLogInterceptor
            Inherits NHibernate.EmptyInterceptor

            Public Sub New()
            End Sub

            Public Overrides Function OnPrepareStatement(sql As SqlString) As SqlString

                Events.Raise(Monitoring.EventTypes.Trace, String.Empty, sql.ToString(), Monitoring.EventCodes.QueryLog, Nothing)

                ' Returning the base result leaves the SQL text unchanged; the interceptor only
                ' observes.
                Return MyBase.OnPrepareStatement(sql)
            End Function
        End Class

        ''' <summary>
        ''' Builds a readable description of each insert, update and delete and raises it as a
        ''' ForumOperation event carrying the entity.
        ''' </summary>
        Public Class AuditInterceptor
            Inherits NHibernate.EmptyInterceptor
            ''' <summary>
            ''' Runs when NHibernate schedules the delete, before the flush sends it to the
            ''' database.
            ''' </summary>
            Public Overrides Sub OnDelete(ByVal entity As Object, ByVal id As Object, ByVal state As Object(), ByVal propertyNames As String(), ByVal types As NHibernate.Type.IType())

                Dim description As New StringBuilder()
                ' Each line ends with an HTML break and a CR LF pair so the description reads both
                ' as HTML and as plain text.
                description.AppendFormat("Item deleted from class {0} with id {1}<br />" & Chr(13) & Chr(10), entity.GetType().FullName, id.ToString())

                ' The user name is added only inside a web request with an identity whose Name is
                ' not Nothing; outside a request the description has no user line.
                If System.Web.HttpContext.Current IsNot Nothing AndAlso _
                System.Web.HttpContext.Current.User IsNot Nothing AndAlso _
                System.Web.HttpContext.Current.User.Identity IsNot Nothing AndAlso _
                System.Web.HttpContext.Current.User.Identity.Name IsNot Nothing Then

                    description.AppendFormat("UserName : {0}<br />" & Chr(13) & Chr(10), System.Web.HttpContext.Current.User.Identity.Name)

                End If

                Events.Raise(Monitoring.EventTypes.ForumOperation, String.Format("Delete ({0})", entity.GetType().FullName), description.ToString(), Monitoring.EventCodes.ORM, entity)

                MyBase.OnDelete(entity, id, state, propertyNames, types)
            End Sub

            ''' <summary>
            ''' Reports which simple properties changed between the stored state and the state being
            ''' flushed; the event is raised only if at least one difference is found.
            ''' </summary>
            Public Overrides Function OnFlushDirty(ByVal entity As Object, ByVal id As Object, ByVal currentState As Object(), ByVal previousState As Object(), ByVal propertyNames As String(), ByVal types As NHibernate.Type.IType()) As Boolean

                Dim description As New StringBuilder()
                description.AppendFormat("Item updated from class {0}<br />" & Chr(13) & Chr(10), entity.GetType().FullName)

                If System.Web.HttpContext.Current IsNot Nothing AndAlso _
                System.Web.HttpContext.Current.User IsNot Nothing AndAlso _
                System.Web.HttpContext.Current.User.Identity IsNot Nothing AndAlso _
                System.Web.HttpContext.Current.User.Identity.Name IsNot Nothing Then

                    description.AppendFormat("UserName : {0}<br />" & Chr(13) & Chr(10), System.Web.HttpContext.Current.User.Identity.Name)

                End If

                ' NHibernate passes no previous state for an entity updated while detached, so the
                ' stored values are loaded from the database and placed in the same order as
                ' propertyNames.
                If previousState Is Nothing Then
                    ' Worked case for three property names: the array starts with one slot, and
                    ' after each index it is grown to idx + 2 slots, ending with four, so indices
                    ' 0 to 2 line up with the names.
                    ReDim previousState(0)
                    ' Reads the stored row through DBContext with the OnlyNew cache type so the
                    ' values come from the database and not from the entity being flushed.
                    Dim previousValues = DBContext.GetItem(entity.GetType(), id, "", Nothing, CacheManagement.CacheType.OnlyNew)

                    Dim PreviousValue As Object
                    Dim pi As Reflection.PropertyInfo
                    For idx As Integer = 0 To propertyNames.Count - 1
                        ' A name with no matching public property on the loaded object leaves that
                        ' slot Nothing.
                        pi = previousValues.GetType().GetProperty(propertyNames(idx))
                        If pi IsNot Nothing Then
                            PreviousValue = pi.GetValue(previousValues, Nothing)
                            previousState(idx) = PreviousValue
                        End If

                        ReDim Preserve previousState(idx + 1)
                    Next

                End If
                Dim DifferenceFound As Boolean = False

                For i As Integer = 0 To propertyNames.Count - 1
                    Try
                        ' Only non-null values whose type code is not Object are compared, so
                        ' collections and references to other entities are never reported, and a
                        ' property cleared to Nothing is not reported either.
                        If currentState(i) IsNot Nothing AndAlso Convert.GetTypeCode(currentState(i)) <> TypeCode.Object Then

                            ' Values are compared first by reference, then as text. Example:
                            ' previous Nothing and current "" both give "" through CStr and count
                            ' as unchanged, while 5 and 6 differ and add one "changed from 5 to 6"
                            ' line.
                            If currentState(i) IsNot previousState(i) AndAlso CStr(currentState(i)) <> CStr(previousState(i)) Then
                                DifferenceFound = True
                                description.AppendFormat("Property {0} changed from {1} to {2}<br />" & Chr(13) & Chr(10), propertyNames(i), previousState(i), currentState(i))
                            End If

                        End If

                    Catch ex As Exception
                        'Do nothing, the value is not printable
                    End Try
                Next

                If DifferenceFound Then
                    Events.Raise(Monitoring.EventTypes.ForumOperation, String.Format("Update ({0})", entity.GetType().FullName), description.ToString(), Monitoring.EventCodes.ORM, entity)
                End If

                ' The arrays are passed on unmodified in content, and the base result tells
                ' NHibernate that no state was changed by this interceptor.
                Return MyBase.OnFlushDirty(entity, id, currentState, previousState, propertyNames, types)
            End Function

            ''' <summary>
            ''' Lists every simple non-null property value of the new entity; the Create event is
            ''' raised for every save, even if no property is printable.
            ''' </summary>
            Public Overrides Function OnSave(ByVal entity As Object, ByVal id As Object, ByVal state As Object(), ByVal propertyNames As String(), ByVal types As NHibernate.Type.IType()) As Boolean

                Dim description As New StringBuilder()
                description.AppendFormat("Item created from class {0}<br />" & Chr(13) & Chr(10), entity.GetType().FullName)

                If System.Web.HttpContext.Current IsNot Nothing AndAlso _
                System.Web.HttpContext.Current.User IsNot Nothing AndAlso _
                System.Web.HttpContext.Current.User.Identity IsNot Nothing AndAlso _
                System.Web.HttpContext.Current.User.Identity.Name IsNot Nothing Then

                    description.AppendFormat("UserName : {0}<br />" & Chr(13) & Chr(10), System.Web.HttpContext.Current.User.Identity.Name)

                End If

                For i As Integer = 0 To propertyNames.Count - 1
                    Try
                        ' The same type-code rule as OnFlushDirty applies: associations and
                        ' collections are left out of the description.
                        If state(i) IsNot Nothing AndAlso Convert.GetTypeCode(state(i)) <> TypeCode.Object Then
                            description.AppendFormat("Property {0} with value {1}.<br />" & Chr(13) & Chr(10), propertyNames(i), state(i))

                        End If

                    Catch ex As Exception
                        'Do nothing, the value is not printable
                    End Try
                Next

                Events.Raise(Monitoring.EventTypes.ForumOperation, String.Format("Create ({0})", entity.GetType().FullName), description.ToString(), Monitoring.EventCodes.ORM, entity)


                Return MyBase.OnSave(entity, id, state, propertyNames, types)
            End Function

        End Class
#End Region

#Region "Add Item"

        ''' <summary>
        ''' PersistentObject is ByRef so that the instance saved, with any identifier NHibernate
        ''' assigns, is the one the caller holds afterwards.
        ''' </summary>
        Public Sub AddItem(Of T)(ByRef PersistentObject As T, ByVal SessionId As String)
            AddItemRetry(PersistentObject, SessionId)
        End Sub

        ''' <summary>
        ''' Order of steps: get the session, check constraints, save, flush when needed, then raise
        ''' the summary event; constraint failures stop before anything is sent to the database.
        ''' </summary>
        Private Sub AddItemRetry(Of T)(ByRef PersistentObject As T, ByVal SessionId As String, Optional ByVal retryCounter As Integer = 1)
            Dim session As NHibernate.ISession = Nothing

            Try
                session = GetAuditedSession(PersistentObject.GetType(), SessionId)

                ' InsertMode True skips the primary-key check, since keys of a new item may be
                ' generated by the save itself.
                TestConstraints(CObj(PersistentObject), True)

                session.Save(PersistentObject)
                ' Flushing only when the session reports pending changes avoids a needless round
                ' trip, for example when the save has already been written.
                If session.IsDirty Then
                    session.Flush()
                End If
                ' With field-level audit on, AuditInterceptor has already described the insert, so
                ' this shorter key-only event would duplicate it.
                If Not IsDetailedAudit() Then
                    Events.Raise(Monitoring.EventTypes.ForumOperation, String.Format("AddItem ({0})", PersistentObject.GetType().ToString()), GetKeysString(PersistentObject), Monitoring.EventCodes.ORM, Nothing)
                End If


            Catch uex As UniqueException
                ' Constraint exceptions are rethrown at once with no Error event and no retry,
                ' because repeating the call cannot change their outcome.
                Throw
            Catch reqEx As RequiredException
                Throw
            Catch ex As Exception
                ' ToString includes the inner exceptions and stack trace, so a deadlock reported
                ' by the database driver deep in the chain is still found.
                If ex.ToString().ToLower().IndexOf("deadlock") <> -1 AndAlso _
                retryCounter < 20 Then

                    ' The pause grows by 300 ms per attempt: 300 ms before the second call, 600 ms
                    ' before the third, up to 5700 ms at counter 19, so at most 19 retries and
                    ' about 57 seconds of waiting in all.
                    System.Threading.Thread.Sleep(retryCounter * 300)
                    AddItemRetry(PersistentObject, SessionId, retryCounter + 1)
                    ' Exit Sub inside Catch still runs Finally, so a failed self-owned session is
                    ' closed after the nested retry returns, while a registered session is reused
                    ' by the retry.
                    Exit Sub
                Else

                    Events.Raise(Monitoring.EventTypes.Error, "AddItem (" + PersistentObject.GetType().ToString() + ")", ex.Message, Monitoring.EventCodes.ORM, ex)

                    Throw
                End If

            Finally
                ' Only a session opened for this call is closed; a registered session stays open
                ' for later calls and for commit or rollback.
                If String.IsNullOrWhiteSpace(SessionId) AndAlso session IsNot Nothing Then
                    session.Close()
                    session.Dispose()
                End If
            End Try
        End Sub

#End Region

#Region "Delete Item"

        Public Sub DeleteItem(Of T)(ByVal PersistentObject As T, ByVal SessionId As String, ByVal ThrowExceptionIfNotFound As Boolean)
            DeleteItemRetry(PersistentObject, SessionId, ThrowExceptionIfNotFound)
        End Sub

        ''' <summary>
        ''' Deletes a loaded or detached instance; with ThrowExceptionIfNotFound it checks
        ''' afterwards that the session actually held an entity.
        ''' </summary>
        Private Sub DeleteItemRetry(Of T)(ByVal PersistentObject As T, ByVal SessionId As String, ByVal ThrowExceptionIfNotFound As Boolean, Optional ByVal retryCounter As Integer = 1)
            Dim session As NHibernate.ISession = Nothing
            Try
                session = GetAuditedSession(PersistentObject.GetType(), SessionId)

                session.Delete(PersistentObject)

                ' EntityCount counts every entity the session holds, so in a registered session
                ' that already holds other items this check cannot fail.
                If ThrowExceptionIfNotFound AndAlso session.Statistics.EntityCount = 0 Then
                    ' This exception is thrown inside Try, so it passes through the Catch below
                    ' and is retried once before being logged and rethrown.
                    Throw New Exception(String.Format("Item not found in database {0}", PersistentObject.GetType().FullName))
                End If
                session.Flush()
                If Not IsDetailedAudit() Then
                    Events.Raise(Monitoring.EventTypes.ForumOperation, String.Format("DeleteItem ({0})", PersistentObject.GetType().ToString()), GetKeysString(PersistentObject), Monitoring.EventCodes.ORM, Nothing)
                End If
            Catch DBException As Exception
                ' Any failure that is not a deadlock gets exactly one immediate second attempt
                ' with no pause; if the second attempt fails the same way, counter 2 skips this
                ' block and the error is logged and rethrown.
                If DBException.ToString().ToLower().IndexOf("deadlock") < 0 AndAlso _
                    retryCounter = 1 Then
                    DeleteItemRetry(PersistentObject, SessionId, ThrowExceptionIfNotFound, retryCounter + 1)
                    Exit Sub
                End If

                ' A deadlock on any attempt, including the second one above, falls into the
                ' growing-pause retries used elsewhere in this class.
                If DBException.ToString().ToLower().IndexOf("deadlock") <> -1 AndAlso retryCounter < 20 Then
                    System.Threading.Thread.Sleep(retryCounter * 300)
                    DeleteItemRetry(PersistentObject, SessionId, ThrowExceptionIfNotFound, retryCounter + 1)
                    Exit Sub
                Else

                    Events.Raise(Monitoring.EventTypes.Error, "DeleteItem (" + PersistentObject.GetType().ToString() + ")", DBException.Message, Monitoring.EventCodes.ORM, DBException)

                    Throw
                End If
            Finally
                If String.IsNullOrWhiteSpace(SessionId) AndAlso session IsNot Nothing Then
                    session.Close()
                    session.Dispose()

                End If
            End Try
        End Sub

        Public Sub DeleteItem(Of T)(ByVal PrimaryKeyValue As String, ByVal SessionId As String, ByVal ThrowExceptionIfNotFound As Boolean)
            DeleteItemRetry(Of T)(PrimaryKeyValue, SessionId, ThrowExceptionIfNotFound)
        End Sub

        ''' <summary>
        ''' Deletes by a single key value passed as text; the key property name comes from the
        ''' mapped primary keys of T.
        ''' </summary>
        Private Sub DeleteItemRetry(Of T)(ByVal PrimaryKeyValue As String, ByVal SessionId As String, ByVal ThrowExceptionIfNotFound As Boolean, Optional ByVal retryCounter As Integer = 1)
            Dim session As NHibernate.ISession = Nothing
            Dim Type As Type = GetType(T)
            Try
                session = GetAuditedSession(Type, SessionId)
                ' Types with a composite key are rejected; a type with no key at all fails when
                ' keys(0) is read, and that error goes through the retry logic like any other.
                Dim keys As List(Of String) = DBContext.GetPrimaryKeys(Type)

                If keys.Count > 1 Then
                    Throw New Exception("The item cannot be deleted with one parameter.")
                End If

                ' Example: for a type Shop.Order with key OrderId this builds the HQL "from
                ' Shop.Order where OrderId = ?", with the value bound as a string parameter.
                Dim SQL As String = String.Format("from {0} where {1} = ?", Type.FullName, keys(0))
                ' NHibernate loads each entity the query matches and schedules it for deletion, so
                ' interceptor events fire and the session then holds those entities until the
                ' flush.
                session.Delete(SQL, PrimaryKeyValue, NHibernate.NHibernateUtil.String)

                ' Nothing matched leaves the session empty, which is how a missing key is
                ' detected, unless the session already held other entities.
                If ThrowExceptionIfNotFound AndAlso session.Statistics.EntityCount = 0 Then
                    Throw New Exception(String.Format("Item not found in database {0} - {1}:{2}", Type.FullName, keys(0), PrimaryKeyValue))
                End If
                session.Flush()

                Dim KeyValues As New Dictionary(Of String, String)
                KeyValues.Add(keys(0), PrimaryKeyValue)

                If Not IsDetailedAudit() Then
                    ' The event detail is the raw key value, not the name-value list GetKeysString
                    ' builds.
                    Events.Raise(Monitoring.EventTypes.ForumOperation, String.Format("DeleteItem ({0})", Type.ToString()), PrimaryKeyValue, Monitoring.EventCodes.ORM, Nothing)
                End If

            Catch DBException As Exception
                ' Same one-time immediate retry for non-deadlock failures as the object overload.
                If DBException.ToString().ToLower().IndexOf("deadlock") < 0 AndAlso _
                    retryCounter = 1 Then
                    DeleteItemRetry(Of T)(PrimaryKeyValue, SessionId, ThrowExceptionIfNotFound, retryCounter + 1)
                    Exit Sub
                End If

                If DBException.ToString().ToLower().IndexOf("deadlock") <> -1 AndAlso retryCounter < 20 Then
                    System.Threading.Thread.Sleep(retryCounter * 300)
                    DeleteItemRetry(Of T)(PrimaryKeyValue, SessionId, ThrowExceptionIfNotFound, retryCounter + 1)
                    Exit Sub
                Else

                    Events.Raise(Monitoring.EventTypes.Error, "DeleteItem (" + Type.ToString() + ")", DBException.Message, Monitoring.EventCodes.ORM, DBException)

                    Throw
                End If
            Finally
                If String.IsNullOrWhiteSpace(SessionId) AndAlso session IsNot Nothing Then
                    session.Close()
                    session.Dispose()
                End If
            End Try
        End Sub

        Public Sub DeleteItem(Of T)(ByVal KeyValues As Dictionary(Of String, String), ByVal SessionId As String, ByVal ThrowExceptionIfNotFound As Boolean)
            DeleteItemRetry(Of T)(KeyValues, SessionId, ThrowExceptionIfNotFound)
        End Sub

        ''' <summary>
        ''' Deletes every row matching all given property values, each bound as a string.
        ''' </summary>
        Private Sub DeleteItemRetry(Of T)(ByVal KeyValues As Dictionary(Of String, String), ByVal SessionId As String, ByVal ThrowExceptionIfNotFound As Boolean, Optional ByVal retryCounter As Integer = 1)
            Dim session As NHibernate.ISession = Nothing
            Dim Type As Type = GetType(T)
            Try
                session = GetAuditedSession(Type, SessionId)
                Dim SQL As New StringBuilder("from ")
                SQL.AppendFormat("{0} where ", Type.FullName)
                Dim strAnd As String = String.Empty
                Dim values As New List(Of Object)
                Dim types As New List(Of NHibernate.Type.IType)
                ' Example: keys A and B give "from Ns.Type where A = ? and B = ?", with values and
                ' types collected in the same order as the placeholders.
                For Each key As String In KeyValues.Keys
                    SQL.AppendFormat("{0}{1} = ?", strAnd, key)
                    values.Add(KeyValues(key))
                    types.Add(NHibernate.NHibernateUtil.String)
                    strAnd = " and "
                Next

                ' The three arrays must stay aligned by position, which holds because all three
                ' are filled in one pass over the keys.
                session.Delete(SQL.ToString(), values.ToArray(), types.ToArray())

                If ThrowExceptionIfNotFound AndAlso session.Statistics.EntityCount = 0 Then
                    ' The message includes the HQL text but not the values.
                    Throw New Exception(String.Format("Item not found in database {0} - {1}", Type.FullName, SQL))
                End If
                session.Flush()
                If Not IsDetailedAudit() Then
                    Events.Raise(Monitoring.EventTypes.ForumOperation, String.Format("DeleteItem ({0})", Type.ToString()), Type.ToString(), Monitoring.EventCodes.ORM, Nothing)
                End If

            Catch DBException As Exception
                ' Unlike the other two delete overloads, only deadlocks are retried here; any
                ' other failure is logged and rethrown on the first attempt.
                If DBException.ToString().ToLower().IndexOf("deadlock") <> -1 AndAlso retryCounter < 20 Then
                    System.Threading.Thread.Sleep(retryCounter * 300)
                    DeleteItemRetry(Of T)(KeyValues, SessionId, ThrowExceptionIfNotFound, retryCounter + 1)
                    Exit Sub
                Else

                    Events.Raise(Monitoring.EventTypes.Error, "DeleteItem (" + Type.ToString() + ")", DBException.Message, Monitoring.EventCodes.ORM, DBException)

                    Throw
                End If
            Finally
                If String.IsNullOrWhiteSpace(SessionId) AndAlso session IsNot Nothing Then
                    session.Close()
                    session.Dispose()
                End If
            End Try
        End Sub

#End Region

#Region "Update Item"

        Public Sub UpdateItem(Of T)(ByVal PersistentObject As T, ByVal SessionId As String)
            UpdateItemRetry(PersistentObject, SessionId)
        End Sub

        ''' <summary>
        ''' Same flow as AddItemRetry, but the update is always flushed and constraint checks
        ''' include the primary keys.
        ''' </summary>
        Private Sub UpdateItemRetry(Of T)(ByVal PersistentObject As T, ByVal SessionId As String, Optional ByVal retryCounter As Integer = 1)
            Dim session As NHibernate.ISession = Nothing
            Try
                session = GetAuditedSession(PersistentObject.GetType(), SessionId)

                ' InsertMode False adds TestPrimaryKeys, so an update with an empty or zero key
                ' fails before touching the database.
                TestConstraints(CObj(PersistentObject), False)

                ' Update attaches a detached instance to the session; the flush then writes it,
                ' and with audit on OnFlushDirty reports the changed fields.
                session.Update(PersistentObject)
                session.Flush()
                If Not IsDetailedAudit() Then
                    Events.Raise(Monitoring.EventTypes.ForumOperation, String.Format("UpdateItem ({0})", PersistentObject.GetType().ToString()), GetKeysString(PersistentObject), Monitoring.EventCodes.ORM, Nothing)
                End If


            Catch uex As UniqueException
                Throw
            Catch reqEx As RequiredException
                Throw
            Catch ex As Exception
                If ex.ToString().ToLower().IndexOf("deadlock") <> -1 AndAlso _
                retryCounter < 20 Then

                    System.Threading.Thread.Sleep(retryCounter * 300)
                    UpdateItemRetry(PersistentObject, SessionId, retryCounter + 1)
                    Exit Sub
                Else

                    Events.Raise(Monitoring.EventTypes.Error, "UpdateItem (" + PersistentObject.GetType().ToString() + ")", ex.Message, Monitoring.EventCodes.ORM, ex)

                    Throw
                End If

            Finally
                If String.IsNullOrWhiteSpace(SessionId) AndAlso session IsNot Nothing Then
                    session.Close()
                    session.Dispose()
                End If
            End Try
        End Sub

#End Region

#Region "Get Item"

        Public Function GetItem(ByVal PersistentObjectType As System.Type, ByVal PrimaryKeyValue As Object, ByVal SessionId As String, ByVal PreloadProperties As List(Of String), ByVal Cache As CacheManagement.CacheType) As Object
            Return GetItemRetry(PersistentObjectType, PrimaryKeyValue, SessionId, PreloadProperties, Cache)
        End Function

        ''' <summary>
        ''' Loads one item by primary key, or returns Nothing when no row has that key, since
        ''' session.Get returns Nothing in that case.
        ''' </summary>
        Private Function GetItemRetry(ByVal PersistentObjectType As System.Type, ByVal PrimaryKeyValue As Object, ByVal SessionId As String, ByVal PreloadProperties As List(Of String), ByVal Cache As CacheManagement.CacheType, Optional ByVal retryCounter As Integer = 1) As Object
            Dim session As NHibernate.ISession = Nothing
            Dim result As Object
            Try
                result = Library.Objects.GetObjectFromType(PersistentObjectType)
                session = GetSession(PersistentObjectType, SessionId)
                result = session.Get(PersistentObjectType, PrimaryKeyValue)

                ' Preloading must happen here, while the session is still open; a self-owned
                ' session is closed in Finally, after which lazy properties could no longer load.
                If PreloadProperties IsNot Nothing AndAlso PreloadProperties.Count > 0 Then
                    LoadProperties(result, PreloadProperties)
                End If

            Catch ex As Exception

                If ex.ToString().ToLower().IndexOf("deadlock") <> -1 AndAlso _
                retryCounter < 20 Then

                    System.Threading.Thread.Sleep(retryCounter * 300)
                    Return GetItemRetry(PersistentObjectType, PrimaryKeyValue, SessionId, PreloadProperties, Cache, retryCounter + 1)
                Else
                    Events.Raise(Monitoring.EventTypes.Error, "GetItem (" + PersistentObjectType.ToString() + ")", ex.Message, Monitoring.EventCodes.ORM, ex)

                    Throw
                End If

            Finally
                ' Only self-owned sessions are closed; a registered session keeps the loaded item
                ' attached for later calls.
                If session IsNot Nothing AndAlso String.IsNullOrEmpty(SessionId) Then
                    session.Close()
                    session.Dispose()
                End If
            End Try
            Return result
        End Function


#End Region

#Region "Find Item"

        ''' <summary>
        ''' Both single-property overloads reject an empty name or value before building the
        ''' one-entry dictionary the general overload needs.
        ''' </summary>
        Public Function FindItem(Of T)(ByVal PropertyName As String, ByVal PropertyValue As String, ByVal SessionId As String, ByVal PreloadProperties As List(Of String), ByVal Cache As CacheManagement.CacheType) As T
            If String.IsNullOrEmpty(PropertyName) OrElse String.IsNullOrEmpty(PropertyValue) Then
                Throw New Exception("Parameters not received for query.")
            End If
            Dim Properties As New Dictionary(Of String, String)
            Properties.Add(PropertyName, PropertyValue)
            Return FindItem(Of T)(Properties, SessionId, PreloadProperties, Cache)
        End Function

        Public Function FindItem(ByVal PersistentObjectType As System.Type, ByVal PropertyName As String, ByVal PropertyValue As String, ByVal SessionId As String, ByVal PreloadProperties As List(Of String), ByVal Cache As CacheManagement.CacheType) As Object
            If String.IsNullOrEmpty(PropertyName) OrElse String.IsNullOrEmpty(PropertyValue) Then
                Throw New Exception("Parameters not received for query.")
            End If
            Dim Properties As New Dictionary(Of String, String)
            Properties.Add(PropertyName, PropertyValue)
            Return FindItem(PersistentObjectType, Properties, SessionId, PreloadProperties, Cache)

        End Function

        Public Function FindItem(Of T)(ByVal Properties As Dictionary(Of String, String), ByVal SessionId As String, ByVal PreloadProperties As List(Of String), ByVal Cache As CacheManagement.CacheType) As T
            ' The result is Nothing when no row matches, which CType passes through for reference
            ' types.
            Return CType(FindItem(GetType(T), Properties, SessionId, PreloadProperties, Cache), T)
        End Function

        Public Function FindItem(ByVal PersistentObjectType As System.Type, ByVal Properties As Dictionary(Of String, String), ByVal SessionId As String, ByVal PreloadProperties As List(Of String), ByVal Cache As CacheManagement.CacheType) As Object
            Return FindItemRetry(PersistentObjectType, Properties, SessionId, PreloadProperties, Cache)
        End Function

        ''' <summary>
        ''' Finds the first item whose listed properties all equal the given text values; more than
        ''' one match is logged as a warning, not treated as an error.
        ''' </summary>
        Private Function FindItemRetry(ByVal PersistentObjectType As System.Type, ByVal Properties As Dictionary(Of String, String), ByVal SessionId As String, ByVal PreloadProperties As List(Of String), ByVal Cache As CacheManagement.CacheType, Optional ByVal retryCounter As Integer = 1) As Object
            Dim session As NHibernate.ISession = Nothing
            Dim result As Object
            Try

                ' An empty dictionary would produce HQL ending in "where", so it is rejected up
                ' front.
                If Properties.Count = 0 Then
                    Throw New Exception("Parameters not received for query.")
                End If

                session = GetSession(PersistentObjectType, SessionId)

                Dim SQL As New StringBuilder("from " & PersistentObjectType.FullName & " where ")
                Dim strAnd As String = String.Empty
                Dim paramIndex As Integer = 0
                For Each key As String In Properties.Keys
                    ' Example: Name = "x" and Code = "y" give "from Ns.Type where Name = :p0 and
                    ' Code = :p1"; named parameters keep each value apart from the query text.
                    SQL.AppendFormat("{0}{1} = :p{2}", strAnd, key, paramIndex)
                    strAnd = " and "
                    paramIndex += 1
                Next

                Dim query As NHibernate.IQuery = session.CreateQuery(SQL.ToString())
                paramIndex = 0
                ' The second pass walks the same unchanged dictionary, so p0, p1 and so on match
                ' the order the first pass wrote them in.
                For Each key As String In Properties.Keys
                    query.SetParameter("p" & paramIndex.ToString(), Properties(key), NHibernate.NHibernateUtil.String)
                    paramIndex += 1
                Next

                Dim lst As IList = query.List()

                If lst.Count < 1 Then
                    ' Returning from inside Try still runs Finally, so a self-owned session is
                    ' closed here as well.
                    Return Nothing
                End If

                If lst.Count > 1 Then
                    Dim i As Integer = 1
                    Dim message As New StringBuilder("More then one result found form class ")
                    message.Append(PersistentObjectType.FullName)
                    message.AppendLine("using the parameters :")
                    For Each key As String In Properties.Keys
                        message.AppendFormat("Name/Value #{0} : {1}/{2}", i, key, Properties(key))
                        message.AppendLine("")
                        i += 1
                    Next
                    message.AppendLine("Used first result only !")
                    Events.Raise(Monitoring.EventTypes.Warning, "FindItem Warning", message.ToString(), Monitoring.EventCodes.ORM, Nothing)
                End If

                ' Which row counts as first depends on the database order, since the query has no
                ' ORDER BY.
                result = lst(0)

                If PreloadProperties IsNot Nothing AndAlso PreloadProperties.Count > 0 Then
                    LoadProperties(result, PreloadProperties)
                End If

            Catch ex As Exception

                If ex.ToString().ToLower().IndexOf("deadlock") <> -1 AndAlso _
                retryCounter < 20 Then

                    System.Threading.Thread.Sleep(retryCounter * 300)
                    Return FindItemRetry(PersistentObjectType, Properties, SessionId, PreloadProperties, Cache, retryCounter + 1)
                Else
                    Dim message As New StringBuilder("Find Parameters")
                    Dim i As Integer = 1
                    message.AppendLine("")
                    For Each key As String In Properties.Keys
                        message.AppendFormat("Name/Value #{0} : {1}/{2}", i, key, Properties(key))
                        message.AppendLine("")
                        i += 1
                    Next
                    message.AppendLine(ex.Message)


                    Events.Raise(Monitoring.EventTypes.Error, "FindItem (" + PersistentObjectType.ToString() + ")", message.ToString(), Monitoring.EventCodes.ORM, ex)

                    Throw
                End If

            Finally
                ' A self-owned session is flushed before closing, so any change made to loaded
                ' items during preloading is written out.
                If session IsNot Nothing AndAlso String.IsNullOrEmpty(SessionId) Then
                    session.Flush()
                    session.Close()
                    session.Dispose()
                End If
            End Try
            Return result
        End Function

#End Region

#Region "List Items"

        Public Function ListItems(Of T)(ByVal SortFields As List(Of ISortCriteria), ByVal ListFilter As FilterItem, ByVal SessionId As String, ByVal MaximumRows As Integer, ByVal StartRowIndex As Integer, ByVal PreloadProperties As List(Of String), ByVal Distinct As Boolean, ByVal Cache As CacheManagement.CacheType) As IEnumerable(Of T)
            Return ListItemsRetry(Of T)(SortFields, ListFilter, SessionId, MaximumRows, StartRowIndex, PreloadProperties, Distinct, Cache)
        End Function

        ''' <summary>
        ''' Builds one criteria query from sort fields, a filter tree, a distinct flag and paging,
        ''' fills a list typed to T and optionally preloads properties on each item.
        ''' </summary>
        Private Function ListItemsRetry(Of T)(ByVal SortFields As List(Of ISortCriteria), ByVal ListFilter As FilterItem, ByVal SessionId As String, ByVal MaximumRows As Integer, ByVal StartRowIndex As Integer, ByVal PreloadProperties As List(Of String), ByVal Distinct As Boolean, ByVal Cache As CacheManagement.CacheType, Optional ByVal retryCounter As Integer = 1) As IEnumerable(Of T)
            Dim result As IEnumerable(Of T) = Nothing
            Dim session As NHibernate.ISession = Nothing
            Dim mappingPaths As New List(Of String)
            Dim Type As Type = GetType(T)
            Try
                ' The list is created for T and then filled in place by rc.List, so its element
                ' type matches the criteria results.
                result = DirectCast(Library.Objects.CreateGenericList(Type), IEnumerable(Of T))

                session = GetSession(Type, SessionId)

                Dim rc As NHibernate.ICriteria = session.CreateCriteria(Type)

                ' Sort fields and filters are added first because both record the nested paths
                ' they use; the aliases for those paths can only be created once both are done.
                If SortFields IsNot Nothing Then
                    AddOrderExpression(rc, mappingPaths, SortFields)
                End If

                If ListFilter IsNot Nothing Then
                    AddFilterExpression(rc, mappingPaths, ListFilter)
                End If

                If Distinct Then
                    ' The distinct transformer removes duplicate root entities in memory after the
                    ' rows come back, not in the SQL.
                    rc.SetResultTransformer(New NHibernate.Transform.DistinctRootEntityResultTransformer())
                End If

                ' Zero or negative values leave paging off in that direction.
                If StartRowIndex > 0 Then
                    rc.SetFirstResult(StartRowIndex)
                End If

                If MaximumRows > 0 Then
                    rc.SetMaxResults(MaximumRows)
                End If

                ' AddMappingPath keeps each path once, so each alias is created once here.
                CreateMappingPaths(rc, mappingPaths)

                ' When T has non-lazy relationships, joins repeat the root row once per child, so
                ' database paging would count rows instead of entities; paging is reset here and
                ' applied after the duplicates are removed.
                If Distinct AndAlso NHibernateAdapter.IsNonLazyRelationship(Type.FullName) Then
                    rc.SetFirstResult(0)
                    rc.SetMaxResults(-1)
                End If

                rc.List(DirectCast(result, IList))

                If Distinct AndAlso NHibernateAdapter.IsNonLazyRelationship(Type.FullName) Then
                    If MaximumRows > 0 Then
                        'Do paging in memory
                        result = (From i In result Select i).Skip(StartRowIndex).Take(MaximumRows).ToArray()
                    Else
                        'No paging
                        result = (From i In result Select i).Skip(StartRowIndex).ToArray()
                    End If
                End If

                ' Preloading walks each item while the session is still open; the same
                ' session-lifetime rule as GetItem applies.
                If result IsNot Nothing AndAlso PreloadProperties IsNot Nothing AndAlso PreloadProperties.Count > 0 Then
                    For idx As Integer = 0 To result.Count - 1
                        Dim o As Object = result(idx)
                        LoadProperties(o, PreloadProperties)
                    Next
                End If

            Catch DbEx As Exception
                If DbEx.ToString().ToLower().IndexOf("deadlock") <> -1 AndAlso _
                retryCounter < 20 Then

                    System.Threading.Thread.Sleep(retryCounter * 300)
                    Return ListItemsRetry(Of T)(SortFields, ListFilter, SessionId, MaximumRows, StartRowIndex, PreloadProperties, Distinct, Cache, retryCounter + 1)
                Else
                    Events.Raise(Monitoring.EventTypes.Error, "ListItems (" + Type.ToString() + ")", DbEx.Message, Monitoring.EventCodes.ORM, DbEx)

                    Throw
                End If

            Finally
                If session IsNot Nothing AndAlso String.IsNullOrEmpty(SessionId) Then
                    session.Close()
                    session.Dispose()
                End If
            End Try
            Return result
        End Function

#End Region

#Region "Count Items"

        Public Function CountItems(Of T)(ByVal ListFilter As FilterItem, ByVal Distinct As Boolean, ByVal Cache As CacheManagement.CacheType) As Integer
            Return CountItemsRetry(Of T)(ListFilter, Distinct, Cache)
        End Function

        ''' <summary>
        ''' Counts the items matching a filter; it always uses its own session, since no SessionId
        ''' is accepted.
        ''' </summary>
        Private Function CountItemsRetry(Of T)(ByVal ListFilter As FilterItem, ByVal Distinct As Boolean, ByVal Cache As CacheManagement.CacheType, Optional ByVal retryCounter As Integer = 1) As Integer
            Dim Type As Type = GetType(T)
            Dim result As Integer = 0
            Dim session As NHibernate.ISession = Nothing
            Dim mappingPaths As New List(Of String)
            Try

                session = GetSession(Type, String.Empty)
                Dim rc As NHibernate.ICriteria = session.CreateCriteria(Type)

                If ListFilter IsNot Nothing Then
                    AddFilterExpression(rc, mappingPaths, ListFilter)
                End If

                ' Aliases are created after the filter so the nested paths it used can be
                ' resolved.
                CreateMappingPaths(rc, mappingPaths)

                If Distinct Then
                    rc.SetResultTransformer(New NHibernate.Transform.DistinctRootEntityResultTransformer())
                End If

                ' For a composite key the count is taken over the first key property; otherwise a
                ' plain row count is used.
                Dim KeyProperty As List(Of String) = DBContext.GetPrimaryKeys(Type)
                If KeyProperty.Count > 1 Then
                    rc.SetProjection(Projections.Count(KeyProperty(0)))
                Else
                    rc.SetProjection(Projections.RowCount())
                End If
                ' The projection yields one row holding an Integer, so the first list element is
                ' the count.
                result = DirectCast(rc.List()(0), Integer)

            Catch ex As Exception
                If ex.ToString().ToLower().IndexOf("deadlock") <> -1 AndAlso _
                retryCounter < 20 Then

                    System.Threading.Thread.Sleep(retryCounter * 300)
                    Return CountItemsRetry(Of T)(ListFilter, Distinct, Cache, retryCounter + 1)
                Else

                    Events.Raise(Monitoring.EventTypes.Error, "CountItems (" + Type.ToString() + ")", ex.Message, Monitoring.EventCodes.ORM, ex)

                    Throw
                End If

            Finally
                ' The session here is always self-owned, so it is always closed.
                If session IsNot Nothing Then
                    session.Close()
                    session.Dispose()
                End If
            End Try
            Return result
        End Function

#End Region

#Region "ListDistinctItems"

        Public Function ListDistinctValues(Of T)(ByVal PropertyName As String, Ascending As Boolean, ByVal ListFilter As FilterItem, ByVal Cache As CacheManagement.CacheType) As IEnumerable
            Return ListDistinctValuesRetry(Of T)(PropertyName, Ascending, ListFilter, Cache)
        End Function

        ''' <summary>
        ''' Returns the distinct values of one property, sorted by that property, for the items that
        ''' match the filter.
        ''' </summary>
        Private Function ListDistinctValuesRetry(Of T)(ByVal PropertyName As String, Ascending As Boolean, ByVal ListFilter As FilterItem, ByVal Cache As CacheManagement.CacheType, Optional ByVal retryCounter As Integer = 1) As IEnumerable
            Dim result As IEnumerable = Nothing
            Dim session As NHibernate.ISession = Nothing
            Dim mappingPaths As New List(Of String)
            Dim Type As Type = GetType(T)
            Try

                session = GetSession(Type, String.Empty)
                Dim rc As NHibernate.ICriteria = session.CreateCriteria(Type)

                ' The sort on the projected property is added through the same path that records
                ' aliases, so a nested property name gets its alias too.
                AddOrderExpression(rc, mappingPaths, Sort.CreateSortList(PropertyName, Ascending))

                If ListFilter IsNot Nothing Then
                    AddFilterExpression(rc, mappingPaths, ListFilter)
                End If

                CreateMappingPaths(rc, mappingPaths)

                ' The projection makes the query return raw property values rather than entities,
                ' so the result is an untyped list of those values.
                rc.SetProjection(Projections.Distinct(Projections.Property(PropertyName)))
                result = rc.List()

            Catch DbEx As Exception
                If DbEx.ToString().ToLower().IndexOf("deadlock") <> -1 AndAlso _
                retryCounter < 20 Then

                    System.Threading.Thread.Sleep(retryCounter * 300)
                    Return ListDistinctValuesRetry(Of T)(PropertyName, Ascending, ListFilter, Cache, retryCounter + 1)
                Else
                    Events.Raise(Monitoring.EventTypes.Error, "ListDistinctItems (" + Type.ToString() + ")", DbEx.Message, Monitoring.EventCodes.ORM, DbEx)

                    Throw
                End If

            Finally
                If session IsNot Nothing Then
                    session.Close()
                    session.Dispose()
                End If
            End Try
            Return result
        End Function

#End Region

#Region "ListProcedureItems"

        Public Function ListProcedure(Of T)(ByVal Parameters As Dictionary(Of String, Object), ByVal Cache As CacheManagement.CacheType) As IEnumerable(Of T)
            Return ListProcedureRetry(Of T)(Parameters, Cache)
        End Function

        ''' <summary>
        ''' Runs the named query mapped for a procedure class and fills a list of T with its rows.
        ''' </summary>
        Private Function ListProcedureRetry(Of T)(ByVal Parameters As Dictionary(Of String, Object), ByVal Cache As CacheManagement.CacheType, Optional ByVal retryCounter As Integer = 1) As IEnumerable(Of T)
            Dim Type As Type = GetType(T)
            Dim result As IEnumerable(Of T) = Nothing
            Dim session As NHibernate.ISession = Nothing
            Try
                ' T must carry the DMPProcedureClass attribute; its DataSourceName selects the
                ' named query, e.g. "Orders" selects "Orders_SP".
                Dim atrProcedure As DMPProcedureClass = CType(Attribute.GetCustomAttribute(Type, GetType(DMPProcedureClass)), DMPProcedureClass)
                If atrProcedure Is Nothing Then
                    Throw New Exception("ListProcedure must receive a procedure related class to execute.")
                End If

                result = DirectCast(Library.Objects.CreateGenericList(Type), IEnumerable(Of T))

                session = GetSession(Type, String.Empty)

                ' Correctly reference the parameter values
                Dim cmd As NHibernate.IQuery = session.GetNamedQuery(String.Format("{0}_SP", atrProcedure.DataSourceName))
                ' Parameter names may be written with a leading "@"; it is removed so
                ' "@CustomerId" binds to the named parameter CustomerId.
                If Parameters IsNot Nothing Then
                    For Each key As String In Parameters.Keys
                        cmd.SetParameter(key.Replace("@", String.Empty), Parameters(key))
                    Next
                End If

                ' Get the results
                cmd.List(DirectCast(result, IList))

            Catch DbEx As Exception
                If DbEx.ToString().ToLower().IndexOf("deadlock") <> -1 AndAlso _
                retryCounter < 20 Then

                    System.Threading.Thread.Sleep(retryCounter * 300)
                    Return ListProcedureRetry(Of T)(Parameters, Cache, retryCounter + 1)
                Else
                    Events.Raise(Monitoring.EventTypes.Error, "ListItems (" + Type.ToString() + ")", DbEx.Message, Monitoring.EventCodes.ORM, DbEx)

                    Throw
                End If

            Finally
                ' Always a self-owned session, so it is always closed.
                If session IsNot Nothing Then
                    session.Close()
                    session.Dispose()
                End If
            End Try
            Return result
        End Function

#End Region

#Region "Bulk Insert"

        ''' <summary>
        ''' Inserts every object of the list in one transaction on a stateless session, optionally
        ''' letting the objects supply their own identity values.
        ''' </summary>
        Public Sub BulkInsert(Of T)(ByVal ObjectList As IEnumerable(Of T), identityInsert As Boolean)
            ' Count on an IEnumerable may enumerate the whole sequence once before the inserts
            ' enumerate it again.
            If ObjectList.Count = 0 Then
                Exit Sub
            End If
            Dim TableName As String = String.Empty
            Using session As NHibernate.IStatelessSession = GetStatelessSession(GetType(T))
                If identityInsert Then
                    ' The table name is read only when identity insert is needed, from the
                    ' DataSourceName of the class's mapping attribute.
                    TableName = GetTableName(GetType(T))
                End If

                Using tx As NHibernate.ITransaction = session.BeginTransaction()
                    If identityInsert Then
                        ' SQL Server's IDENTITY_INSERT must be ON for the table before rows with
                        ' explicit identity values are written, and is switched OFF again after
                        ' the last insert.
                        session.CreateSQLQuery(String.Format("SET IDENTITY_INSERT {0} ON", TableName)).ExecuteUpdate()
                    End If

                    For Each o As Object In ObjectList
                        session.Insert(o)
                    Next

                    If identityInsert Then
                        session.CreateSQLQuery(String.Format("SET IDENTITY_INSERT {0} OFF", TableName)).ExecuteUpdate()
                    End If

                    ' If any insert throws, Commit is never reached and disposing the transaction
                    ' rolls it back, so no part of the list is kept.
                    tx.Commit()
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Variant using a regular session: each object is saved and all are flushed once, without
        ''' an explicit transaction and without AuditInterceptor.
        ''' </summary>
        Public Sub BulkInsertR(Of T)(ByVal ObjectList As IEnumerable(Of T), identityInsert As Boolean)
            If ObjectList.Count = 0 Then
                Exit Sub
            End If
            Dim TableName As String = String.Empty
            Using session As NHibernate.ISession = GetSession(GetType(T))
                If identityInsert Then
                    TableName = GetTableName(GetType(T))
                End If

                If identityInsert Then
                    session.CreateSQLQuery(String.Format("SET IDENTITY_INSERT {0} ON", TableName)).ExecuteUpdate()
                End If
                For Each o As Object In ObjectList
                    session.Save(o)
                Next
                ' The flush must come before IDENTITY_INSERT is switched off, since the inserts
                ' are only sent to the database at the flush.
                session.Flush()

                If identityInsert Then
                    session.CreateSQLQuery(String.Format("SET IDENTITY_INSERT {0} OFF", TableName)).ExecuteUpdate()
                End If
            End Using

        End Sub

        ''' <summary>
        ''' Reads the mapped data source name from the class attributes; the value is placed
        ''' unquoted in the IDENTITY_INSERT statements.
        ''' </summary>
        Private Function GetTableName(PersistentClass As Type) As String
            Return DirectCast(NHibernateAdapter.GetAttributeInfo(PersistentClass, NHibernateAdapter.AttributeTypes.ClassInfo), _
                              DMPAttributes.IClass).DataSourceName
        End Function

#End Region

#Region "Bulk Update"

        ''' <summary>
        ''' Updates every object in one transaction on a stateless session; no audit events are
        ''' raised and cascades are not applied.
        ''' </summary>
        Public Sub BulkUpdate(Of T)(ByVal ObjectList As IEnumerable(Of T))
            If ObjectList.Count = 0 Then
                Exit Sub
            End If
            Using session As NHibernate.IStatelessSession = GetStatelessSession(GetType(T))
                Using tx As NHibernate.ITransaction = session.BeginTransaction()

                    For Each o As Object In ObjectList
                        session.Update(o)
                    Next

                    tx.Commit()
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Regular-session variant: updates are batched and written by a single flush without an
        ''' explicit transaction.
        ''' </summary>
        Public Sub BulkUpdateR(Of T)(ByVal ObjectList As IEnumerable(Of T))
            If ObjectList.Count = 0 Then
                Exit Sub
            End If
            Using session As NHibernate.ISession = GetSession(GetType(T))
                For Each o As Object In ObjectList
                    session.Update(o)
                Next
                session.Flush()
            End Using
        End Sub

#End Region

#Region "Bulk Delete"

        ''' <summary>
        ''' Deletes every object in one transaction on a stateless session, so a failure on any
        ''' object rolls back the whole list.
        ''' </summary>
        Public Sub BulkDelete(Of T)(ByVal ObjectList As IEnumerable(Of T))
            If ObjectList.Count = 0 Then
                Exit Sub
            End If
            Using session As NHibernate.IStatelessSession = GetStatelessSession(GetType(T))
                Using tx As NHibernate.ITransaction = session.BeginTransaction()

                    For Each o As Object In ObjectList
                        session.Delete(o)
                    Next

                    tx.Commit()
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Regular-session variant: deletes are scheduled one by one and written by a single flush.
        ''' </summary>
        Public Sub BulkDeleteR(Of T)(ByVal ObjectList As IEnumerable(Of T))
            If ObjectList.Count = 0 Then
                Exit Sub
            End If
            Using session As NHibernate.ISession = GetSession(GetType(T))

                For Each o As Object In ObjectList
                    session.Delete(o)
                Next
                session.Flush()

            End Using
        End Sub

#End Region

#Region "Private Methods"

        ''' <summary>
        ''' Adds one ORDER BY per sort field, recording the nested path of each field so
        ''' CreateMappingPaths can create its alias later.
        ''' </summary>
        Private Sub AddOrderExpression(ByRef ListCriteria As NHibernate.ICriteria, ByRef MappingPaths As List(Of String), ByVal SortFields As List(Of ISortCriteria))
            For Each sortField As ISortCriteria In SortFields
                AddMappingPath(MappingPaths, sortField.PropertyName)
                If sortField IsNot Nothing Then
                    ListCriteria.AddOrder(New Order(sortField.PropertyName, sortField.Ascending))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Turns a dotted path into the alias form used by the criteria. Example:
        ''' "Order.Customer.Name" becomes "Order_Customer_Name", and the last "_" is turned back
        ''' into a dot, giving "Order_Customer.Name", which is alias Order_Customer and property
        ''' Name; a name with no dot is returned as it is.
        ''' </summary>
        Public Shared Function GetPropertyName(ByVal PropertyName As String) As String
            If PropertyName.IndexOf(".") = -1 Then
                Return PropertyName
            Else
                Dim lastDot As String = PropertyName.Replace(".", "_")
                lastDot = lastDot.Substring(0, lastDot.LastIndexOf("_")) & "." & lastDot.Substring(lastDot.LastIndexOf("_") + 1)
                Return lastDot
            End If
        End Function

        ''' <summary>
        ''' Example: paths "Order" and "Order_Customer" create alias Order for path "Order" and
        ''' alias Order_Customer for path "Order.Customer"; parents are recorded before children, so
        ''' each alias can rely on the one before it.
        ''' </summary>
        Private Sub CreateMappingPaths(ByRef ListCriteria As NHibernate.ICriteria, ByVal MappingPaths As List(Of String))
            For idx As Integer = 0 To MappingPaths.Count - 1
                ListCriteria.CreateAlias(MappingPaths(idx).Replace("_", "."), MappingPaths(idx))


            Next
        End Sub

        ''' <summary>
        ''' The whole filter tree becomes a single criterion, and its nested paths are added to
        ''' MappingPaths.
        ''' </summary>
        Private Sub AddFilterExpression(ByRef ListCriteria As NHibernate.ICriteria, ByRef MappingPaths As List(Of String), ByVal ListFilter As FilterItem)
            ListCriteria.Add(GetCriterion(ListFilter, MappingPaths))
        End Sub

        ''' <summary>
        ''' Combines a filter node with its children. Example: Filter F with AndFilter [A] and
        ''' OrFilter [O] gives O or (F and A), where each child is itself a node handled by this
        ''' same method.
        ''' </summary>
        Private Function GetCriterion(ByVal FilterInfo As FilterItem, ByRef MappingPaths As List(Of String)) As ICriterion
            ' Each node records the path of its own filter; the recursive calls below record the
            ' paths of the children.
            AddMappingPath(MappingPaths, FilterInfo.Filter.PropertyName)

            ' A node with no children is just its own filter.
            If FilterInfo.OrFilter.Count = 0 And FilterInfo.AndFilter.Count = 0 Then
                Return GetCriterion(FilterInfo.Filter)
            End If
            Dim filter As FilterItem
            Dim resultAnd As ICriterion
            resultAnd = GetCriterion(FilterInfo.Filter)

            For Each filter In FilterInfo.AndFilter
                resultAnd = Restrictions.And(resultAnd, GetCriterion(filter, MappingPaths))
            Next
            Dim resultOr As New Disjunction()
            For Each filter In FilterInfo.OrFilter
                resultOr.Add(GetCriterion(filter, MappingPaths))
            Next
            ' The disjunction is used only when or-children exist; otherwise the and-chain is
            ' returned unchanged.
            If FilterInfo.OrFilter.Count > 0 Then
                resultOr.Add(resultAnd)
                resultAnd = resultOr
            End If

            Return resultAnd
        End Function

        ''' <summary>
        ''' Chooses the expression builder from the interface the filter implements, looked up by
        ''' simple name; the checks run in this order, so a type with more than one of these
        ''' interfaces is handled by the first match, and an unknown type gives Nothing.
        ''' </summary>
        Private Function GetCriterion(ByVal ListFilter As DrataVia.DataMapper.DMPAttributes.Interfaces.IFilter) As ICriterion

            If ListFilter.GetType().GetInterface("IListFilter") IsNot Nothing Then
                Return GetQueryExpression(CType(ListFilter, DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter))
            ElseIf ListFilter.GetType().GetInterface("IListRangeFilter") IsNot Nothing Then
                Return GetRangeExpression(CType(ListFilter, DrataVia.DataMapper.DMPAttributes.Interfaces.IListRangeFilter))
            ElseIf ListFilter.GetType().GetInterface("IListCompareFilter") IsNot Nothing Then
                Return GetCompareExpression(CType(ListFilter, DrataVia.DataMapper.DMPAttributes.Interfaces.IListCompareFilter))
            ElseIf ListFilter.GetType().GetInterface("IListInFilter") IsNot Nothing Then
                Return GetInExpression(CType(ListFilter, DrataVia.DataMapper.DMPAttributes.Interfaces.IListInFilter))
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Maps the comparison kind of a single-value filter to an NHibernate criterion on the
        ''' property.
        ''' </summary>
        Private Function GetQueryExpression(ByVal FilterItem As DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter) As ICriterion

            Select Case FilterItem.Type

                Case DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal
                    ' Equality on a string becomes LIKE with no escape character, so "%" and "_"
                    ' in the value act as wildcards; other types use plain equality.
                    If FilterItem.Value.GetType().ToString() = "System.String" Then
                        Return New LikeExpression(FilterItem.PropertyName, FilterItem.Value.ToString(), Nothing, FilterItem.IgnoreCase)
                    Else
                        Return Restrictions.Eq(FilterItem.PropertyName, FilterItem.Value)
                    End If

                Case DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Greater
                    Return Restrictions.Gt(FilterItem.PropertyName, FilterItem.Value)

                Case DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.GreaterEqual
                    Return Restrictions.Ge(FilterItem.PropertyName, FilterItem.Value)

                Case DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Less

                    Return Restrictions.Lt(FilterItem.PropertyName, FilterItem.Value)


                Case DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.LessEqual

                    Return Restrictions.Le(FilterItem.PropertyName, FilterItem.Value)

                Case DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.NotLike
                    Return Restrictions.Not(New LikeExpression(FilterItem.PropertyName, FilterItem.Value.ToString(), Nothing, FilterItem.IgnoreCase))
                Case DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.IsNotNull
                    Return Restrictions.IsNotNull(FilterItem.PropertyName)
                Case DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.IsNull
                    Return Restrictions.IsNull(FilterItem.PropertyName)
                ' For Like, values other than Boolean are compared through their ToString text.
                Case DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Like
                    ' A Boolean has no text form that a bit column matches with LIKE, so it is compared as it is.
                    If TypeOf FilterItem.Value Is Boolean Then Return Restrictions.Eq(FilterItem.PropertyName, FilterItem.Value)
                    Return New LikeExpression(FilterItem.PropertyName, FilterItem.Value.ToString(), Nothing, FilterItem.IgnoreCase)
                ' NotEqual uses the text form of the value for any type, so numbers and dates are
                ' compared as their text forms through NOT LIKE.
                Case DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.NotEqual
                    ' Wish we could use NotLikeExpression..guess we have to compensate
                    Return New NotExpression(New LikeExpression(FilterItem.PropertyName, FilterItem.Value.ToString(), Nothing, FilterItem.IgnoreCase))

                Case Else

                    Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' BETWEEN includes both bounds, so LowValue and HighValue themselves match.
        ''' </summary>
        Private Function GetRangeExpression(ByVal FilterItem As DrataVia.DataMapper.DMPAttributes.Interfaces.IListRangeFilter) As ICriterion
            Return New BetweenExpression(FilterItem.PropertyName, FilterItem.LowValue, FilterItem.HighValue)
        End Function

        ''' <summary>
        ''' Compares two properties of the same row. Greater and greater-or-equal are written as the
        ''' negation of less-or-equal and less-than, e.g. a &gt; b as NOT (a &lt;= b).
        ''' </summary>
        Private Function GetCompareExpression(ByVal FilterItem As DrataVia.DataMapper.DMPAttributes.Interfaces.IListCompareFilter) As ICriterion
            Select Case FilterItem.Type
                Case DrataVia.DataMapper.DMPAttributes.Interfaces.IListCompareFilter.CompareType.EqualTo
                    Return New EqPropertyExpression(FilterItem.PropertyName, FilterItem.CompareToPropertyName)
                Case DrataVia.DataMapper.DMPAttributes.Interfaces.IListCompareFilter.CompareType.GreaterTo
                    Return New NotExpression(New LePropertyExpression(FilterItem.PropertyName, FilterItem.CompareToPropertyName))
                Case DrataVia.DataMapper.DMPAttributes.Interfaces.IListCompareFilter.CompareType.GreaterEqualTo
                    Return New NotExpression(New LtPropertyExpression(FilterItem.PropertyName, FilterItem.CompareToPropertyName))
                Case DrataVia.DataMapper.DMPAttributes.Interfaces.IListCompareFilter.CompareType.LessTo
                    Return New LtPropertyExpression(FilterItem.PropertyName, FilterItem.CompareToPropertyName)
                Case DrataVia.DataMapper.DMPAttributes.Interfaces.IListCompareFilter.CompareType.LessEqualTo
                    Return New LePropertyExpression(FilterItem.PropertyName, FilterItem.CompareToPropertyName)
                Case DrataVia.DataMapper.DMPAttributes.Interfaces.IListCompareFilter.CompareType.NotEqualTo
                    Return New NotExpression(New EqPropertyExpression(FilterItem.PropertyName, FilterItem.CompareToPropertyName))
                Case Else
                    Return Nothing
            End Select

        End Function

        ''' <summary>
        ''' Copies the values into an object array for the IN list; NotIn wraps the same list in a
        ''' NOT.
        ''' </summary>
        Private Function GetInExpression(ByVal FilterItem As DrataVia.DataMapper.DMPAttributes.Interfaces.IListInFilter) As ICriterion
            Dim ListOfValues As New List(Of Object)
            For idx As Integer = 0 To FilterItem.Values.Count - 1
                ListOfValues.Add(FilterItem.Values(idx))
            Next

            If FilterItem.NotIn Then
                Return New NotExpression(New InExpression(FilterItem.PropertyName, ListOfValues.ToArray()))
            End If
            Return New InExpression(FilterItem.PropertyName, ListOfValues.ToArray())
        End Function

        ''' <summary>
        ''' Records every parent path of a nested property. Example: "Order.Customer.Name" or
        ''' "Order_Customer_Name" adds "Order" and then "Order_Customer"; the last part is the
        ''' property itself, so it gets no alias, and paths already present are not added again.
        ''' </summary>
        Private Sub AddMappingPath(ByRef MappingPaths As List(Of String), ByVal PropertyName As String)
            Dim normalizedPath As String = PropertyName.Replace("_", ".")
            If normalizedPath.IndexOf(".") <> -1 Then
                Dim parts As New List(Of String)
                Dim basePath As String = String.Empty
                parts.AddRange(normalizedPath.Split("."c))
                For counter As Integer = 0 To parts.Count - 2
                    basePath = basePath & parts(counter)
                    If Not MappingPaths.Contains(basePath) Then
                        MappingPaths.Add(basePath)
                    End If
                    basePath = basePath & "_"
                Next
            End If
        End Sub

        ''' <summary>
        ''' Forces lazy properties to load by reading each dotted path, e.g.
        ''' "Customer.Orders(0).Product", step by step while the session is open; the values are
        ''' read only to trigger loading and are not kept.
        ''' </summary>
        Private Sub LoadProperties(ByRef LoadedObject As Object, ByVal PropertyNames As List(Of String))
            Dim o As Object
            If LoadedObject Is Nothing Then
                Exit Sub
            End If
            If PropertyNames Is Nothing OrElse PropertyNames.Count = 0 Then
                Exit Sub
            End If
            Dim params() As Object = {0}
            For counter As Integer = 0 To PropertyNames.Count - 1
                Try
                    Dim properyPath As New ArrayList()
                    properyPath.AddRange(PropertyNames(counter).Split("."c))
                    ' A Nothing value at any step ends the walk for that path without error.
                    o = GetValue(properyPath(0).ToString(), LoadedObject)
                    If o IsNot Nothing Then
                        For idx As Integer = 1 To properyPath.Count - 1
                            If properyPath(idx) IsNot Nothing AndAlso _
                            Not String.IsNullOrWhiteSpace(properyPath(idx).ToString()) AndAlso _
                            o IsNot Nothing Then
                                o = GetValue(properyPath(idx).ToString(), o)
                            End If
                        Next
                    End If
                Catch ex As Exception
                    ' Any failure while reading a path is rethrown with that path in the message,
                    ' so a wrong preload name stops the whole load.
                    Throw New Exception(String.Format("The property {0} cannot be retrieved." & ex.ToString(), PropertyNames(counter)))
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Reads one property by name; a "(0)" suffix reads a list property and returns its first
        ''' element. Example: "Lines(0)" reads Lines and returns item 0, or Nothing when the list is
        ''' Nothing or empty.
        ''' </summary>
        Private Function GetValue(ByVal PropertyName As String, ByVal BaseObject As Object) As Object
            If BaseObject Is Nothing Then
                Return Nothing
            End If
            Dim propertyValue As Object
            If PropertyName.IndexOf("(0)") = -1 Then
                propertyValue = BaseObject.[GetType]().GetProperty(PropertyName).GetValue(BaseObject, Nothing)
            Else
                propertyValue = BaseObject.[GetType]().GetProperty(PropertyName.ToString().Replace("(0)", String.Empty)).GetValue(BaseObject, Nothing)
                If propertyValue IsNot Nothing AndAlso DirectCast(propertyValue, IList).Count > 0 Then
                    propertyValue = DirectCast(propertyValue, IList).Item(0)
                Else
                    Return Nothing
                End If
            End If
            Return propertyValue
        End Function

        ''' <summary>
        ''' Builds the event detail from the primary key values, e.g. "Id : 5 ;Code : A ;"; a key
        ''' that cannot be read is left out instead of failing the write.
        ''' </summary>
        Private Function GetKeysString(ByVal PersistentObject As Object) As String
            Dim result As New StringBuilder
            Dim properties As List(Of String) = DBContext.GetPrimaryKeys(PersistentObject.GetType())
            If properties Is Nothing OrElse properties.Count = 0 Then
                Return String.Empty
            End If
            For idx As Integer = 0 To properties.Count - 1
                Try
                    result.AppendFormat("{0} : {1} ;", properties(idx), CStr(GetValue(properties(idx), PersistentObject)))
                Catch ex As Exception
                    'Do not raise the exception
                End Try
            Next
            Return result.ToString()

        End Function

        ''' <summary>
        ''' Runs the checks in a fixed order: primary keys on update only, then required properties,
        ''' then unique properties, each throwing at its first failure.
        ''' </summary>
        Private Sub TestConstraints(ByRef PersistentObject As Object, ByVal InsertMode As Boolean)
            If Not InsertMode Then
                TestPrimaryKeys(PersistentObject)
            End If
            TestRequiredKeys(PersistentObject)
            TestUniqueKeys(PersistentObject)
        End Sub

        ''' <summary>
        ''' Rejects an update whose primary key value is missing.
        ''' </summary>
        Private Sub TestPrimaryKeys(ByRef PersistentObject As Object)
            Dim properties As List(Of String) = DBContext.GetPrimaryKeys(PersistentObject.GetType())
            If properties.Count = 0 Then
                Exit Sub
            End If

            Dim o As Object
            Dim pi As Reflection.PropertyInfo
            For idx As Integer = 0 To properties.Count - 1
                pi = PersistentObject.GetType().GetProperty(properties(idx))
                o = pi.GetValue(PersistentObject, Nothing)
                ' A key counts as missing when it is Nothing, blank text, or an Integer equal to
                ' 0, so an Integer key of 0 is never accepted for an update.
                If o Is Nothing OrElse String.IsNullOrWhiteSpace(o.ToString()) _
                OrElse (pi.PropertyType Is GetType(Integer) AndAlso CInt(o) = 0) Then
                    Dim sb As New StringBuilder()
                    sb.AppendFormat("Error saving item for class {0}.", PersistentObject.GetType().FullName)
                    sb.AppendLine()
                    sb.AppendFormat("The value is required for property [{0}]", properties(idx))
                    Throw New RequiredException(sb.ToString(), properties(idx), If(o Is Nothing, String.Empty, o.ToString()))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Required properties are listed by class full name; each must be non-null and non-blank
        ''' as text.
        ''' </summary>
        Private Sub TestRequiredKeys(ByRef PersistentObject As Object)
            Dim properties As List(Of String) = DBContext.GetRequiredKeysInfo(PersistentObject.GetType().FullName)
            If properties.Count = 0 Then
                Exit Sub
            End If

            Dim o As Object
            For idx As Integer = 0 To properties.Count - 1
                o = PersistentObject.GetType().GetProperty(properties(idx)).GetValue(PersistentObject, Nothing)
                If o Is Nothing OrElse String.IsNullOrWhiteSpace(o.ToString()) Then
                    Dim sb As New StringBuilder()
                    sb.AppendFormat("Error saving item for class {0}.", PersistentObject.GetType().FullName)
                    sb.AppendLine()
                    sb.AppendFormat("The value is required for property [{0}]", properties(idx))
                    Throw New RequiredException(sb.ToString(), properties(idx), If(o Is Nothing, String.Empty, o.ToString()))

                End If
            Next

        End Sub

        ''' <summary>
        ''' For each property marked unique, looks for another stored item with the same value;
        ''' blank values are not checked.
        ''' </summary>
        Private Sub TestUniqueKeys(ByRef PersistentObject As Object)
            Dim properties As List(Of String) = DBContext.GetUniqueKeysInfo(PersistentObject.GetType().FullName)
            If properties.Count = 0 Then
                Exit Sub
            End If

            Dim o As Object
            Dim pi As System.Reflection.PropertyInfo

            For idx As Integer = 0 To properties.Count - 1

                pi = PersistentObject.GetType().GetProperty(properties(idx))
                o = pi.GetValue(PersistentObject, Nothing)
                If o IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(o.ToString()) Then
                    ' The lookup goes through DBContext with an empty session id, so it runs in
                    ' its own session and sees only what is already committed or visible outside
                    ' the caller's session.
                    Dim existingValue = DBContext.FindItem(PersistentObject.GetType(), pi.Name, o.ToString(), String.Empty, Nothing, CacheManagement.CacheType.OnlyNew)

                    ' A match that Equals the item being saved is not a conflict, so an update
                    ' that keeps its own value passes when Equals recognises the stored copy.
                    If existingValue IsNot Nothing AndAlso Not existingValue.Equals(PersistentObject) Then

                        Dim sb As New StringBuilder()
                        sb.AppendFormat("Error saving item for class {0}.", PersistentObject.GetType().FullName)
                        sb.AppendLine()
                        sb.AppendFormat("The value [{0}] is already in use for property [{1}]", o.ToString(), properties(idx))
                        Throw New UniqueException(sb.ToString(), properties(idx), o.ToString())

                    End If
                End If

            Next
        End Sub

        ''' <summary>
        ''' Logs the inner exception text as the main error and, when the outer text differs, the
        ''' outer exception as a second event tagged "[CMP]".
        ''' </summary>
        Private Sub LogError(ByVal description As String, ByVal ex As NHibernate.ADOException)
            If ex.InnerException IsNot Nothing Then
                Events.Raise(Monitoring.EventTypes.Error, description, ex.InnerException.ToString(), Monitoring.EventCodes.ORM, ex)
                If (ex.InnerException.ToString() <> ex.ToString()) Then
                    Events.Raise(Monitoring.EventTypes.Error, description + " [CMP]", ex.ToString(), Monitoring.EventCodes.ORM, ex)
                End If
            Else
                Events.Raise(Monitoring.EventTypes.Error, description, ex.ToString(), Monitoring.EventCodes.ORM, ex)
            End If
        End Sub

#End Region

    End Class
End Namespace
