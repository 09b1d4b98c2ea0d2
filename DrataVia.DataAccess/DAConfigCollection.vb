Imports DrataVia.DataAccess.Controls

''' <summary>
''' Holds the DAConfiguration of every open session, keyed by the session id that Add returns.
''' Shared by all callers in the AppDomain (with remoting, by the server side); every access to
''' _sessionInfo is made under SyncLock on that dictionary.
''' </summary>
Public Module DAConfigCollection

    Private _sessionInfo As New Generic.Dictionary(Of String, DAConfiguration)

    ''' <summary>
    ''' Stores the configuration under a new id made of the prefix and a GUID, and returns it.
    ''' </summary>
    Public Function Add(ByVal sessionPrefix As String, ByVal config As DAConfiguration) As String
        Dim sessionId As String
        SyncLock (_sessionInfo)
            Do
                sessionId = sessionPrefix & Guid.NewGuid().ToString()
            Loop While _sessionInfo.ContainsKey(sessionId)
            _sessionInfo.Add(sessionId, config)
        End SyncLock
        Return sessionId
    End Function

    ''' <summary>
    ''' An unknown or blank id gives an empty configuration (no connection string), which the
    ''' callers read as a session that does not exist.
    ''' </summary>
    Public Function GetConfig(ByVal sessionId As String) As DAConfiguration
        If Not String.IsNullOrEmpty(sessionId) Then
            SyncLock (_sessionInfo)
                If _sessionInfo.ContainsKey(sessionId) Then
                    Return _sessionInfo.Item(sessionId)
                End If
            End SyncLock
        End If
        Return New DAConfiguration
    End Function

    ''' <summary>
    ''' DAConfiguration is a Structure, so changes made on a copy reach the session only here.
    ''' An id that is not (or no longer) held is ignored.
    ''' </summary>
    Public Sub Update(ByVal sessionId As String, ByVal config As DAConfiguration)
        If Not String.IsNullOrEmpty(sessionId) Then
            SyncLock (_sessionInfo)
                If _sessionInfo.ContainsKey(sessionId) Then
                    _sessionInfo.Item(sessionId) = config
                End If
            End SyncLock
        End If
    End Sub

    Public Sub RemoveItem(ByVal sessionId As String)
        If Not String.IsNullOrEmpty(sessionId) Then
            SyncLock (_sessionInfo)
                _sessionInfo.Remove(sessionId)
            End SyncLock
        End If
    End Sub

End Module
