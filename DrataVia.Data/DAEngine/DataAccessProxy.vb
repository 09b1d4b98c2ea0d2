' Exposes the IDataAccess operations over plain ADO.NET, keyed by a session ID string rather than
' by live connection objects. StartSession resolves a connection-string alias into a configuration
' holding provider type and connection string, and stores it in DAConfigCollection under the
' returned ID. Every other member fetches that configuration by ID, gets a provider from
' DAProviderManagement to build connections and commands, and writes the changed configuration
' back with Update. Callers start a session, optionally begin a transaction, execute commands,
' commit or roll back, then Close. Every execute method retries after a deadlock, up to 20
' attempts.
Imports DrataVia.Monitoring
Imports DrataVia.Providers
Imports DrataVia.Library
Imports DrataVia.DataAccess
Imports DrataVia.DataAccess.Provider
Imports DAControls = DrataVia.DataAccess.Controls

Namespace DAEngine
    ''' <summary>
    ''' Keeps no state of its own. Everything per session lives in DAConfigCollection, and
    ''' MarshalByRefObject lets the object be called across application domain boundaries.
    ''' </summary>
    <Serializable()> Public Class DataAccessProxy
        Inherits MarshalByRefObject
        Implements IDataAccess

#Region "IDisposable Implementation"
        ''' <summary>
        ''' Standard dispose pattern. There is nothing to release, and SuppressFinalize only skips
        ''' finalization.
        ''' </summary>
        Public Sub Dispose()
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
        Private Sub Dispose(ByVal disposing As Boolean)
            'no disposable resources on proxy side
        End Sub
#End Region

        ''' <summary>
        ''' Brackets each execution with Start and End performance events that carry the command
        ''' text.
        ''' </summary>
        Private Sub WriteLog(Message As String)
            Events.Raise(EventTypes.Performance, "DataAccess Performance", Message, EventCodes.Application)
        End Sub

#Region "Session Management"
        ''' <summary>
        ''' Returns the cmdOutput stored for the session. Of the methods below, only ExecuteNonQuery
        ''' sets it, after PrepareOutput has run on the command.
        ''' </summary>
        Public Function GetCommand(SessionId As String) As DAControls.DACommand Implements IDataAccess.GetCommand
            Return DAConfigCollection.GetConfig(SessionId).cmdOutput
        End Function

        Public Function StartSession(ConnectionStringAlias As String) As String Implements IDataAccess.StartSession
            ' An empty prefix is passed through unchanged to DAConfigCollection.Add.
            Return StartSession(ConnectionStringAlias, "")
        End Function
        Public Function StartSession(ConnectionStringAlias As String, SessionPrefix As String) As String Implements IDataAccess.StartSession
            Dim cnObj As New ConnectionString.Connection(ConnectionStringAlias)
            If cnObj.ProviderType = ConnectionStringProvider.ProviderTypes.undefined Then
                ' An undefined provider raises a fatal event, but execution continues and the
                ' session is still created.
                Events.Raise(EventTypes.FatalError, "DataAccessStart", "Cannot retrieve Provider Type from " & ConnectionStringAlias, EventCodes.Application, cnObj)
            End If
            Dim config As DAControls.DAConfiguration
            ' Assigning Nothing and then setting fields only works if DAConfiguration is a
            ' structure. GetConfig therefore hands out copies, which is why every change below is
            ' written back with Update.
            config = Nothing
            config.provider = cnObj.ProviderType
            config.strConnectingString = cnObj.ConnectionString

            Return DAConfigCollection.Add(SessionPrefix, config)
        End Function

        Public Sub Close(SessionId As String) Implements IDataAccess.Close
            Dim config As DAControls.DAConfiguration = DAConfigCollection.GetConfig(SessionId)
            ' An unknown session yields an empty connection string, so Close then does nothing and
            ' raises no event.
            If Not String.IsNullOrEmpty(config.strConnectingString) Then
                Dim cnObj As System.Data.IDbConnection = config.connManager
                Dim trObj As IDbTransaction = config.trManager
                If Not IsNothing(trObj) Then
                    ' A transaction that has already been committed or rolled back reports no
                    ' Connection, so only a still-open transaction is rolled back here.
                    If Not IsNothing(trObj.Connection) Then
                        trObj.Rollback()
                    End If
                End If
                If Not IsNothing(cnObj) Then
                    cnObj.Close()
                    cnObj.Dispose()
                End If
                ' The entry is removed only after the transaction and the connection have been
                ' dealt with. If either call throws, the session stays registered.
                DAConfigCollection.RemoveItem(SessionId)
            End If
        End Sub

        Public Sub BeginTransaction(SessionId As String) Implements IDataAccess.BeginTransaction
            Dim config As DAControls.DAConfiguration = DAConfigCollection.GetConfig(SessionId)
            If Not String.IsNullOrEmpty(config.strConnectingString) Then
                Dim provider As DAProvider = DAProviderManagement.GetProvider(config.provider)
                ' The transaction and its connection are both stored, so Close can roll back and
                ' close them even if the caller never commits.
                config.trManager = provider.GetConnection(config).BeginTransaction()
                config.connManager = config.trManager.Connection
                DAConfigCollection.Update(SessionId, config)
            End If
        End Sub
        Public Sub CommitTransaction(SessionId As String) Implements IDataAccess.CommitTransaction
            Dim config As DAControls.DAConfiguration = DAConfigCollection.GetConfig(SessionId)
            If Not String.IsNullOrEmpty(config.strConnectingString) Then
                Dim trObj As IDbTransaction = config.trManager
                If Not IsNothing(trObj) Then
                    trObj.Commit()
                    ' The transaction is cleared but connManager is kept, so the connection stays
                    ' in the configuration until Close.
                    config.trManager.Dispose()
                    config.trManager = Nothing
                    DAConfigCollection.Update(SessionId, config)
                End If
            End If
        End Sub
        Public Sub RollbackTransaction(SessionId As String) Implements IDataAccess.RollbackTransaction
            Dim config As DAControls.DAConfiguration = DAConfigCollection.GetConfig(SessionId)
            If Not String.IsNullOrEmpty(config.strConnectingString) Then
                Dim trObj As IDbTransaction = config.trManager
                If Not IsNothing(trObj) Then
                    ' Mirrors CommitTransaction: after the rollback the transaction is disposed
                    ' and cleared while the connection remains.
                    trObj.Rollback()
                    config.trManager.Dispose()
                    config.trManager = Nothing
                    DAConfigCollection.Update(SessionId, config)
                End If
            End If

        End Sub
#End Region

#Region "DataType Management"
        Public Function GetDAType(NativeDBType As String, SessionId As String) As DAControls.DATypes Implements IDataAccess.GetDAType
            Dim config As DAControls.DAConfiguration = DAConfigCollection.GetConfig(SessionId)
            ' An empty connection string means no configuration exists for this session ID.
            If String.IsNullOrEmpty(config.strConnectingString) Then
                Events.Raise(EventTypes.FatalError, "WFDataAccess Session", "Configuration not found for " & SessionId)
                Return DAControls.DATypes.None
            Else
                Dim provider As DAProvider = DAProviderManagement.GetProvider(config.provider)
                Return provider.GetDAType(NativeDBType)
            End If
        End Function
#End Region

#Region "Execute No Query"
        Public Function ExecuteNonQuery(ByRef command As DAControls.DACommand, SessionId As String) As Integer Implements IDataAccess.ExecuteNonQuery
            ' Public entry points start the attempt count at 1.
            Return ExecuteNonQuery(command, SessionId, 1)
        End Function
        Private Function ExecuteNonQuery(ByRef command As DAControls.DACommand, SessionId As String, retryCounter As Integer) As Integer
            ' The 21st attempt returns -1 without executing. The waits before each retry are
            ' retryCounter × 300 ms, that is 300, 600 and so on up to 6000 ms, so up to 63 seconds
            ' in total pass before giving up.
            If retryCounter > 20 Then
                Return -1
            End If
            Dim config As DAControls.DAConfiguration = DAConfigCollection.GetConfig(SessionId)
            If String.IsNullOrEmpty(config.strConnectingString) Then
                Events.Raise(EventTypes.FatalError, command.CommandText, "Configuration not found for " & SessionId)
                Return -1
            End If
            WriteLog("ENQStart " & command.CommandText)
            Dim counter As Integer
            counter = 0
            Try
                Dim provider As DAProvider = DAProviderManagement.GetProvider(config.provider)
                Dim providerCommand As IDbCommand = provider.GetCommand(command, config)
                providerCommand.Connection = provider.GetConnection(config)
                ' The timeout setting is read as text with a default of "0", and only a positive
                ' value overrides the provider default. A non-numeric value makes CInt throw
                ' inside the Try, so it is reported as a fatal error.
                If CInt(Settings.GetSetting("WFFramework.DBExecute.Timeout", "0")) > 0 Then
                    providerCommand.CommandTimeout = CInt(Settings.GetSetting("WFFramework.DBExecute.Timeout", "0"))
                End If
                counter = providerCommand.ExecuteNonQuery()
                ' ADO.NET returns -1 for statements that report no affected rows. Mapping that to
                ' 0 keeps -1 meaning failure only.
                If counter = -1 Then
                    counter = 0
                End If
                ' PrepareOutput receives the executed provider command and the caller's DACommand,
                ' which is passed ByRef. The result is kept as cmdOutput for GetCommand.
                provider.PrepareOutput(providerCommand, command, config)
                config.cmdOutput = command
                providerCommand.Dispose()
            Catch ex As Exception
                ' The full exception text, including inner exceptions and the stack trace, is
                ' lower-cased, so any mention of "deadlock" anywhere counts as one.
                Dim sEx As String = ex.ToString().ToLower()
                If sEx.IndexOf("deadlock") <> -1 Then
                    Threading.Thread.Sleep(retryCounter * 300)
                    ' The retry starts before this attempt's Finally runs, so the nested call's
                    ' Update happens first.
                    Return ExecuteNonQuery(command, SessionId, retryCounter + 1)
                Else
                    Events.Raise(EventTypes.FatalError, command.CommandText, ex.Message, EventCodes.Application, ex)
                    counter = -1
                End If
            Finally
                ' Runs on success, on failure and on retry alike, so the configuration copy is
                ' always written back.
                DAConfigCollection.Update(SessionId, config)
            End Try
            WriteLog("ENQEnd " & command.CommandText)
            Return counter
        End Function
#End Region

#Region "Execute Reader"
        Public Function ExecuteReader(ByRef command As DAControls.DACommand, SessionId As String) As System.Data.IDataReader Implements IDataAccess.ExecuteReader
            Return ExecuteReader(command, SessionId, 1)
        End Function
        ''' <summary>
        ''' Same flow as ExecuteNonQuery, but a failure other than a deadlock returns Nothing, and
        ''' so does exhausting the retries or an unknown session.
        ''' </summary>
        Private Function ExecuteReader(ByRef command As DAControls.DACommand, SessionId As String, retryCounter As Integer) As System.Data.IDataReader
            If retryCounter > 20 Then
                Return Nothing
            End If
            Dim config As DAControls.DAConfiguration = DAConfigCollection.GetConfig(SessionId)
            If String.IsNullOrEmpty(config.strConnectingString) Then
                Events.Raise(EventTypes.FatalError, command.CommandText, "Configuration not found for " & SessionId)
                Return Nothing
            End If
            WriteLog("ESCStart " & command.CommandText)
            Dim output As Object = Nothing
            Try
                Dim provider As DAProvider = DAProviderManagement.GetProvider(config.provider)
                ' ReturnCursor stays True only when no parameter has Output direction. For
                ' example, parameters (Input, Output) give False. Provider.GetCommand receives the
                ' flag through the command.
                command.ReturnCursor = True
                For counter = 0 To command.Parameters.Count - 1
                    If command.Parameters.Item(counter).Direction = ParameterDirection.Output Then
                        command.ReturnCursor = False
                        Exit For
                    End If
                Next
                Dim providerCommand As IDbCommand = provider.GetCommand(command, config)
                providerCommand.Connection = provider.GetConnection(config)
                If CInt(Settings.GetSetting("WFFramework.DBExecute.Timeout", "0")) > 0 Then
                    providerCommand.CommandTimeout = CInt(Settings.GetSetting("WFFramework.DBExecute.Timeout", "0"))
                End If
                ' The returned reader is the caller's to read and close. The command object itself
                ' is disposed straight away.
                output = providerCommand.ExecuteReader()
                providerCommand.Dispose()
            Catch ex As Exception
                Dim sEx As String = ex.ToString().ToLower()
                If sEx.IndexOf("deadlock") <> -1 Then
                    Threading.Thread.Sleep(retryCounter * 300)
                    Return ExecuteReader(command, SessionId, retryCounter + 1)
                Else
                    Events.Raise(EventTypes.FatalError, command.CommandText, ex.Message, EventCodes.Application, ex)
                End If
            Finally
                DAConfigCollection.Update(SessionId, config)
            End Try
            WriteLog("ESCEnd " & command.CommandText)
            Return output
        End Function
#End Region

#Region "Execute Scalar"
        Public Function ExecuteScalar(ByRef command As DAControls.DACommand, SessionId As String) As Object Implements IDataAccess.ExecuteScalar
            Return ExecuteScalar(command, SessionId, 1)
        End Function
        ''' <summary>
        ''' Same setup as ExecuteReader, including the ReturnCursor rule, and it also runs
        ''' PrepareOutput on the command. The result is not stored as cmdOutput, and its log events
        ''' reuse the ESC tags.
        ''' </summary>
        Private Function ExecuteScalar(ByRef command As DAControls.DACommand, SessionId As String, retryCounter As Integer) As Object
            If retryCounter > 20 Then
                Return Nothing
            End If
            Dim config As DAControls.DAConfiguration = DAConfigCollection.GetConfig(SessionId)
            If String.IsNullOrEmpty(config.strConnectingString) Then
                Events.Raise(EventTypes.FatalError, command.CommandText, "Configuration not found for " & SessionId)
                Return Nothing
            End If
            WriteLog("ESCStart " & command.CommandText)
            Dim output As Object = Nothing
            Try
                Dim provider As DAProvider = DAProviderManagement.GetProvider(config.provider)
                command.ReturnCursor = True
                For counter = 0 To command.Parameters.Count - 1
                    If command.Parameters.Item(counter).Direction = ParameterDirection.Output Then
                        command.ReturnCursor = False
                        Exit For
                    End If
                Next
                Dim providerCommand As IDbCommand = provider.GetCommand(command, config)
                providerCommand.Connection = provider.GetConnection(config)
                If CInt(Settings.GetSetting("WFFramework.DBExecute.Timeout", "0")) > 0 Then
                    providerCommand.CommandTimeout = CInt(Settings.GetSetting("WFFramework.DBExecute.Timeout", "0"))
                End If
                ' ADO.NET returns the first column of the first row, or Nothing when there are no
                ' rows.
                output = providerCommand.ExecuteScalar()
                provider.PrepareOutput(providerCommand, command, config)
                providerCommand.Dispose()
            Catch ex As Exception
                Dim sEx As String = ex.ToString().ToLower()
                If sEx.IndexOf("deadlock") <> -1 Then
                    Threading.Thread.Sleep(retryCounter * 300)
                    Return ExecuteScalar(command, SessionId, retryCounter + 1)
                Else
                    Events.Raise(EventTypes.FatalError, command.CommandText, ex.Message, EventCodes.Application, ex)
                End If
            Finally
                DAConfigCollection.Update(SessionId, config)
            End Try
            WriteLog("ESCEnd " & command.CommandText)
            Return output
        End Function
#End Region

#Region "Execute Table"
        Public Function ExecuteDataTable(ByRef command As DAControls.DACommand, SessionId As String) As System.Data.DataTable Implements IDataAccess.ExecuteDataTable
            Return ExecuteDataTable(command, SessionId, 0, 1)
        End Function
        Public Function ExecuteDataTable(ByRef command As DAControls.DACommand, SessionId As String, TableIndex As Short) As System.Data.DataTable Implements IDataAccess.ExecuteDataTable
            Return ExecuteDataTable(command, SessionId, TableIndex, 1)
        End Function
        ''' <summary>
        ''' Builds the command through GetNativeCommand rather than GetCommand and fills a DataSet
        ''' through the provider's adapter. Exhausted retries return an empty DataTable; an unknown
        ''' session or a failure other than a deadlock returns Nothing.
        ''' </summary>
        Private Function ExecuteDataTable(ByRef command As DAControls.DACommand, SessionId As String, TableIndex As Short, retryCounter As Integer) As System.Data.DataTable
            If retryCounter > 20 Then
                Return New DataTable
            End If
            Dim config As DAControls.DAConfiguration = DAConfigCollection.GetConfig(SessionId)
            If String.IsNullOrEmpty(config.strConnectingString) Then
                Events.Raise(EventTypes.FatalError, command.CommandText, "Configuration not found for " & SessionId)
                Return Nothing
            End If
            WriteLog("EDTStart " & command.CommandText)
            Dim output As New DataTable
            Try
                Dim provider As DAProvider = DAProviderManagement.GetProvider(config.provider)
                Dim adapter As System.Data.IDbDataAdapter = provider.GetDataAdapter()
                Dim data As New DataSet
                Dim providerCommand As IDbCommand = provider.GetNativeCommand(command, config)
                providerCommand.Connection = provider.GetConnection(config)
                If CInt(Settings.GetSetting("WFFramework.DBExecute.Timeout", "0")) > 0 Then
                    providerCommand.CommandTimeout = CInt(Settings.GetSetting("WFFramework.DBExecute.Timeout", "0"))
                End If
                adapter.SelectCommand = providerCommand
                adapter.Fill(data)
                If Not IsNothing(data) Then
                    ' An index past the last table leaves the empty table created above. For
                    ' example, TableIndex 2 with two result tables returns an empty DataTable.
                    If data.Tables.Count > TableIndex Then
                        output = data.Tables(TableIndex)
                    End If
                End If
                ' For the two Oracle provider types, every string cell is normalized: a single
                ' space becomes "" and other values are trimmed, so "  ABC " becomes "ABC". A
                ' DBNull cell fails the first test, and Convert.ToString turns it into "".
                If config.provider = Providers.ConnectionStringProvider.ProviderTypes.Oraclenative Or config.provider = Providers.ConnectionStringProvider.ProviderTypes.OracleODP Then
                    For row As Integer = 0 To output.Rows.Count - 1
                        For col As Integer = 0 To output.Columns.Count - 1
                            If output.Columns(col).DataType Is GetType(String) Then
                                If Not IsDBNull(output.Rows(row)(col)) AndAlso Convert.ToString(output.Rows(row)(col)) = " " Then
                                    output.Rows(row)(col) = ""
                                Else
                                    output.Rows(row)(col) = Convert.ToString(output.Rows(row)(col)).Trim()
                                End If
                            End If
                        Next
                    Next
                    ' Accepting the edits leaves the rows Unchanged, so the normalization does not
                    ' show up as pending modifications.
                    output.AcceptChanges()
                End If
                data.Dispose()
                providerCommand.Dispose()
            Catch ex As Exception
                Dim sEx As String = ex.ToString().ToLower()
                If sEx.IndexOf("deadlock") <> -1 Then
                    Threading.Thread.Sleep(retryCounter * 300)
                    Return ExecuteDataTable(command, SessionId, TableIndex, retryCounter + 1)
                Else
                    Events.Raise(EventTypes.FatalError, command.CommandText, ex.Message, EventCodes.Application, ex)
                    output = Nothing
                End If
            Finally
                DAConfigCollection.Update(SessionId, config)
            End Try
            WriteLog("EDTEnd " & command.CommandText)
            Return output
        End Function
#End Region

#Region "Execute Set"
        Public Function ExecuteDataSet(ByRef command As DAControls.DACommand, SessionId As String) As System.Data.DataSet Implements IDataAccess.ExecuteDataSet
            Return ExecuteDataSet(command, SessionId, 1)
        End Function
        ''' <summary>
        ''' Returns every result table. Exhausted retries return an empty DataSet and an unknown
        ''' session returns Nothing.
        ''' </summary>
        Private Function ExecuteDataSet(ByRef command As DAControls.DACommand, SessionId As String, retryCounter As Integer) As System.Data.DataSet
            If retryCounter > 20 Then
                Return New DataSet
            End If
            Dim config As DAControls.DAConfiguration = DAConfigCollection.GetConfig(SessionId)
            If String.IsNullOrEmpty(config.strConnectingString) Then
                Events.Raise(EventTypes.FatalError, command.CommandText, "Configuration not found for " & SessionId)
                Return Nothing
            End If
            WriteLog("EDSStart " & command.CommandText)
            Dim output As New DataSet
            Try
                Dim provider As DAProvider = DAProviderManagement.GetProvider(config.provider)
                Dim adapter As System.Data.IDbDataAdapter = provider.GetDataAdapter()
                Dim providerCommand As IDbCommand = provider.GetNativeCommand(command, config)
                providerCommand.Connection = provider.GetConnection(config)
                If CInt(Settings.GetSetting("WFFramework.DBExecute.Timeout", "0")) > 0 Then
                    providerCommand.CommandTimeout = CInt(Settings.GetSetting("WFFramework.DBExecute.Timeout", "0"))
                End If
                adapter.SelectCommand = providerCommand
                adapter.Fill(output)

                ' The same Oracle string normalization as ExecuteDataTable, applied to every table
                ' in the set.
                If config.provider = Providers.ConnectionStringProvider.ProviderTypes.Oraclenative Or config.provider = Providers.ConnectionStringProvider.ProviderTypes.OracleODP Then
                    For tbls As Integer = 0 To output.Tables.Count - 1
                        For row As Integer = 0 To output.Tables(tbls).Rows.Count - 1
                            For col As Integer = 0 To output.Tables(tbls).Columns.Count - 1
                                If output.Tables(tbls).Columns(col).DataType Is GetType(String) Then
                                    If Not IsDBNull(output.Tables(tbls).Rows(row)(col)) AndAlso Convert.ToString(output.Tables(tbls).Rows(row)(col)) = " " Then
                                        output.Tables(tbls).Rows(row)(col) = ""
                                    Else
                                        output.Tables(tbls).Rows(row)(col) = Convert.ToString(output.Tables(tbls).Rows(row)(col)).Trim()
                                    End If
                                End If
                            Next
                        Next
                        ' Run per table, so each table's rows are left Unchanged after
                        ' normalization.
                        output.Tables(tbls).AcceptChanges()
                    Next
                End If
                providerCommand.Dispose()
            Catch ex As Exception
                Dim sEx As String = ex.ToString().ToLower()
                If sEx.IndexOf("deadlock") <> -1 Then
                    Threading.Thread.Sleep(retryCounter * 300)
                    Return ExecuteDataSet(command, SessionId, retryCounter + 1)
                Else
                    Events.Raise(EventTypes.FatalError, command.CommandText, ex.Message, EventCodes.Application, ex)
                    ' Any error other than a deadlock returns an empty DataSet, not what Fill loaded.
                    output = New DataSet
                End If
            Finally
                ' Written back on every path, as in the other execute methods.
                DAConfigCollection.Update(SessionId, config)
            End Try
            WriteLog("EDSEnd " & command.CommandText)
            Return output
        End Function
#End Region

    End Class
End Namespace
