''' <summary>
''' Keeps a process-wide map from generated string keys to NHibernate sessions, so callers hold only
''' a key and every later operation looks the session up by it. Add registers a session and returns
''' its key. The other members flush the session, start, commit or roll back its transaction, hand
''' it out, or close and remove it. Every member locks the same dictionary, so lookups and changes
''' are serialized across threads. StartTransaction has to run before CommitTransaction or
''' RollBackTransaction, since those act on the session's current transaction.
''' </summary>
Public Module CreatedSessions

    ''' <summary>
    ''' A collection of NHibernate sessions
    ''' </summary>
    Private _sessionInfo As New Generic.Dictionary(Of String, NHibernate.ISession)
    ''' <summary>
    ''' Used only to append a numeric suffix to keys that are generated again after a collision.
    ''' </summary>
    Private ReadOnly m_Rnd As New System.Random

    ''' <summary>
    ''' Add an ISession to the Sessions of SessionInfo
    ''' </summary>
    Public Function Add(configInfo As NHibernate.ISession) As String

        Dim retVal As String
        ' Every member of this module locks this same dictionary, so generating the key and
        ' inserting it happen as one step with respect to other threads.
        SyncLock (_sessionInfo)
            Dim key As Guid = Guid.NewGuid()
            Dim sessionID As String = key.ToString()
            ' Up to 250 checks. The first candidate is a bare GUID string. After a collision, each
            ' new candidate is a fresh GUID string with a number from 1 to 9999 appended, such as
            ' the GUID text followed by "4821".
            For loopCtr = 0 To 249
                If _sessionInfo.ContainsKey(sessionID) Then
                    key = Guid.NewGuid()
                    sessionID = key.ToString() & m_Rnd.Next(1, 10000).ToString()
                    ' From the 202nd check on (loopCtr 201 and above), each further retry waits
                    ' one second while the lock is still held, so other callers of this module
                    ' wait too.
                    If loopCtr > 200 Then
                        Threading.Thread.Sleep(1000)
                    End If
                Else
                    Exit For
                End If
            Next
            _sessionInfo.Add(sessionID, configInfo)
            retVal = sessionID
        End SyncLock

        Return retVal
    End Function
    ''' <summary>
    ''' Flushes pending changes of the session to the database without committing. A blank or
    ''' unknown key does nothing.
    ''' </summary>
    Public Sub RefreshSession(sessionId As String)
        ' Null, empty and whitespace-only keys are treated as absent, the same guard used by every
        ' member here.
        If Not String.IsNullOrEmpty(sessionId) AndAlso sessionId.Trim() <> String.Empty Then
            SyncLock (_sessionInfo)
                If _sessionInfo.ContainsKey(sessionId) Then
                    _sessionInfo.Item(sessionId).Flush()
                End If
            End SyncLock

        End If
    End Sub
    ''' <summary>
    ''' The nested Finally blocks remove the entry even if Flush or Close throws. The exception
    ''' still propagates after the removal.
    ''' </summary>
    Public Sub DestroySession(ByVal sessionID As String)

        If Not String.IsNullOrEmpty(sessionID) AndAlso sessionID.Trim() <> String.Empty Then
            SyncLock (_sessionInfo)
                If _sessionInfo.ContainsKey(sessionID) Then
                    Try
                        _sessionInfo.Item(sessionID).Flush()
                    Finally
                        Try
                            _sessionInfo.Item(sessionID).Close()
                            _sessionInfo.Item(sessionID).Dispose()
                        Finally
                            ' Remove it from the collection
                            _sessionInfo.Remove(sessionID)
                        End Try
                    End Try
                Else
                    ' An unknown key raises a warning event instead of throwing.
                    Monitoring.Events.Raise(Monitoring.EventTypes.Warning, _
                                        "ORMDestroySession", _
                                        "Session not found " & sessionID)
                End If

            End SyncLock
        End If

    End Sub

    Public Sub StartTransaction(sessionId As String)
        If Not String.IsNullOrEmpty(sessionId) AndAlso sessionId.Trim() <> String.Empty Then
            SyncLock (_sessionInfo)
                If _sessionInfo.ContainsKey(sessionId) Then
                    ' With FlushMode.Commit, NHibernate writes changes to the database when the
                    ' transaction commits rather than before queries.
                    _sessionInfo.Item(sessionId).FlushMode = NHibernate.FlushMode.Commit
                    _sessionInfo.Item(sessionId).BeginTransaction()
                End If

            End SyncLock
        End If

    End Sub
    Public Sub RollBackTransaction(sessionId As String)
        If Not String.IsNullOrEmpty(sessionId) AndAlso sessionId.Trim() <> String.Empty Then
            SyncLock (_sessionInfo)
                If _sessionInfo.ContainsKey(sessionId) Then
                    ' Needs a transaction begun through StartTransaction. Clear then evicts every
                    ' entity from the session, so objects changed in the rolled-back work are not
                    ' flushed later.
                    _sessionInfo.Item(sessionId).Transaction.Rollback()
                    _sessionInfo.Item(sessionId).Clear()
                End If
            End SyncLock
        End If

    End Sub
    Public Sub CommitTransaction(sessionId As String)
        If Not String.IsNullOrEmpty(sessionId) AndAlso sessionId.Trim() <> String.Empty Then
            SyncLock (_sessionInfo)
                If _sessionInfo.ContainsKey(sessionId) Then
                    ' Unlike the rollback path, the session is not cleared, so its loaded entities
                    ' stay attached after the commit.
                    _sessionInfo.Item(sessionId).Transaction.Commit()
                End If
            End SyncLock
        End If

    End Sub
    ''' <summary>
    ''' Read an ISession from SessionInfo based on its identifier
    ''' </summary>
    Public Function GetSession(ByVal sessionId As String) As NHibernate.ISession

        ' Returns Nothing for blank or unknown keys, so callers must check the result before use.
        If String.IsNullOrEmpty(sessionId) OrElse sessionId.Trim() = String.Empty Then
            Return Nothing
        Else
            SyncLock (_sessionInfo)
                If _sessionInfo.ContainsKey(sessionId) Then
                    Return _sessionInfo.Item(sessionId)
                Else
                    Return Nothing
                End If
            End SyncLock
        End If

    End Function
End Module
