' Runs database commands against per-session configurations kept in DAConfigCollection. A caller
' first gets a session id from StartSession, which turns a connection alias into a
' DAConfiguration. Each later call looks that config up and gets a DAProvider for its provider
' type. The provider supplies the native command and connection, the command runs, and Update
' writes the config back under the same id. BeginTransaction, CommitTransaction and
' RollbackTransaction keep the transaction on that config. Close rolls back any transaction still
' open, closes the connection and drops the session. Every Execute path retries after a growing
' pause when the exception text mentions a deadlock; the Remote variants wrap results together
' with the command's parameters in DARemotingResult.
Imports System.Web
Imports System.Data
Imports System.Data.Common
Imports DrataVia.Library
Imports DrataVia.Providers
Imports DrataVia.DataAccess.DAConfigCollection
Imports DrataVia.DataAccess.Controls
Imports DrataVia.ConnectionString
Imports DrataVia.DataAccess.Provider
Imports System.Web.HttpContext

Imports DrataVia.Monitoring.Events
Imports DrataVia.Monitoring


<Serializable()> _
Public Class DataAccessProxy
    Inherits MarshalByRefObject
    Implements IDataAccess

    ''' <summary>
    ''' Only suppresses finalization, because Dispose(Boolean) does nothing; connections and
    ''' transactions are released through Close, not here.
    ''' </summary>
    Public Sub Dispose()
        Me.Dispose(True)
        'This object will be cleaned up by the Dispose method. 
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub Dispose(ByVal disposing As Boolean)
        '' Since this should not have anything that uses 
        '' IDisposable, just return
        Return
    End Sub

    ''' <summary>
    ''' Raises a performance-counter event; the Execute methods call it with a short prefix plus the
    ''' command text at start and end, so a failed call logs a start with no matching end.
    ''' </summary>
    Private Sub WriteLog(ByVal Message As String)
        Raise(EventTypes.PerformanceCounter, "DataAccess Performance", Message, EventCodes.DataAccess_Performance, Nothing)
    End Sub
    ''' <summary>
    ''' Returns the command stored as cmdOutput for the session; of the methods here only
    ''' ExecuteNonQueryRetry stores it, so it reflects the last successful non-query on that
    ''' session.
    ''' </summary>
    Function GetCommand(ByVal sessionId As String) As DrataVia.DataAccess.Controls.DACommand Implements IDataAccess.GetCommand
        ' return command from proxy session config
        Return DAConfigCollection.GetConfig(sessionId).cmdOutput
    End Function
    '---------------------Open/Close sessions------------------------'

    Function StartSession(ByVal connectionStringAlias As String) As String Implements IDataAccess.StartSession
        ' An empty prefix is handed straight to DAConfigCollection.Add.
        Return StartSession(connectionStringAlias, String.Empty)
    End Function
    Function StartSession(ByVal connectionStringAlias As String, ByVal sessionPrefix As String) As String Implements IDataAccess.StartSession
        Dim activeConnection As New Connection(connectionStringAlias)
        ' setOnDemand means the alias gave no concrete provider type; after raising the error no
        ' return follows, so the config is still built and added with that type.
        If activeConnection.ProviderType = DrataVia.Providers.ConnectionStringProvider.ProviderTypes.setOnDemand Then
            Raise(EventTypes.Error, "DataAccessStart", "Cannot retrieve Provider Type from " + connectionStringAlias, EventCodes.DataAccess_Performance, activeConnection)
        End If

        Dim tmpConfig As DAConfiguration
        tmpConfig = New DAConfiguration
        tmpConfig.provider = activeConnection.ProviderType
        tmpConfig.strConnectingString = activeConnection.ConnectionString

        ' add the config to the collection and return the sessionId
        Return DAConfigCollection.Add(sessionPrefix, tmpConfig)

    End Function
    ''' <summary>
    ''' Whitespace or empty ids are ignored; otherwise the session is looked up, cleaned up and
    ''' removed, in that order.
    ''' </summary>
    Sub Close(ByVal sessionId As String) Implements IDataAccess.Close
        'Trivial Check
        If String.IsNullOrWhiteSpace(sessionId) Then Exit Sub

        'Get the configuration if not close and dispose DB connection
        Dim myConfig As DAConfiguration = GetConfig(sessionId)
        Dim con As IDbConnection = myConfig.connManager
        Dim t As IDbTransaction = myConfig.trManager
        ' Rolls back only a transaction still tied to a connection; after Commit or Rollback here
        ' trManager is Nothing, so a finished transaction is not touched again.
        If (Not IsNothing(t)) AndAlso (Not IsNothing(t.Connection)) Then
            t.Rollback()
        End If
        ' The connection is closed and disposed before the session entry is removed, so the config
        ' is no longer reachable afterwards.
        If Not IsNothing(con) Then
            con.Close()
            con.Dispose()
        End If

        ' Remove config for sessionId from the collection
        RemoveItem(sessionId)
    End Sub
    '---------------------Transaction management---------------------'

    Sub BeginTransaction(ByVal sessionId As String) Implements IDataAccess.BeginTransaction
        Dim myConfig As DAConfiguration = GetConfig(sessionId)
        ' The transaction is begun on the connection the provider returns for this config, and
        ' that transaction's connection is kept as connManager so Close can later close it.
        Dim myProvider As DAProvider = DAProviderManagement.GetProvider(myConfig.provider)

        ' setup a transaction manager at the session
        myConfig.trManager = myProvider.GetConnection(myConfig).BeginTransaction()
        myConfig.connManager = myConfig.trManager.Connection

        ' Re save proxy config with some updates
        DAConfigCollection.Update(sessionId, myConfig)
    End Sub
    Sub CommitTransaction(ByVal sessionId As String) Implements IDataAccess.CommitTransaction
        Dim myConfig As DAConfiguration = GetConfig(sessionId)
        Dim myTransaction As IDbTransaction = myConfig.trManager
        'Get Current transaction and Commit
        If Not IsNothing(myTransaction) Then
            ' Commit, then dispose and clear trManager so Close will not roll it back; connManager
            ' stays set, leaving the connection for Close. With no open transaction nothing
            ' happens.
            myTransaction.Commit()
            myConfig.trManager.Dispose()
            myConfig.trManager = Nothing
            ' Save current proxy config
            DAConfigCollection.Update(sessionId, myConfig)
        End If

    End Sub

    Sub RollbackTransaction(ByVal sessionId As String) Implements IDataAccess.RollbackTransaction
        Dim myConfig As DAConfiguration = GetConfig(sessionId)
        Dim myTransaction As IDbTransaction = myConfig.trManager

        'Get Current transaction and Rollback
        If Not IsNothing(myTransaction) Then
            ' Same as commit but rolling back; with no transaction this is a no-op rather than an
            ' error.
            myTransaction.Rollback()
            myConfig.trManager.Dispose()
            myConfig.trManager = Nothing
            ' Save current proxy config
            DAConfigCollection.Update(sessionId, myConfig)
        End If

    End Sub

    ''' <summary>
    ''' Maps a native type name through the session's provider. Any failure is reported as an error
    ''' event and answered with DATypes.Boolean instead of an exception. For example, an empty
    ''' SessionId yields a message starting "SessionId is Nothing" followed by the exception text.
    ''' </summary>
    Function GetDAType(ByVal NativeDBType As String, ByVal SessionId As String) As DATypes Implements IDataAccess.GetDAType

        ' Starts as a new instance, so the IsNothing check below is true only when GetConfig
        ' itself returned Nothing.
        Dim MyDAConfig As New DAConfiguration
        Dim MyProvider As DAProvider = Nothing
        Try
            MyDAConfig = GetConfig(SessionId)
            MyProvider = DAProviderManagement.GetProvider(MyDAConfig.provider)
            Return MyProvider.GetDAType(NativeDBType)
        Catch ex As Exception
            'something went wrong create a diagnosis string

            Dim diagnosisStr As String = String.Empty
            If String.IsNullOrWhiteSpace(SessionId) Then diagnosisStr &= "SessionId is Nothing" & Environment.NewLine
            If String.IsNullOrWhiteSpace(NativeDBType) Then diagnosisStr &= "NativeDBType is Nothing" & Environment.NewLine
            If IsNothing(MyDAConfig) Then
                diagnosisStr &= "DAConfiguration is Nothing" & Environment.NewLine
            ElseIf String.IsNullOrWhiteSpace(MyDAConfig.strConnectingString) Then
                diagnosisStr &= "DAConfiguration.strConnectingString is Nothing" & Environment.NewLine
            End If

            If MyProvider Is Nothing Then diagnosisStr &= "MyProvider is Nothing" & Environment.NewLine
            diagnosisStr &= ex.ToString

            Raise(EventTypes.Error, "DataAccessProxy.GetDAType()", diagnosisStr, EventCodes.DataAccess_Performance, Nothing)

            'just hope that we get something semi-useful back as a return type.

            Return DATypes.Boolean
        End Try

    End Function

    '---------------------Data Methods-------------------------------'

    Function ExecuteRemoteNonQuery(ByRef command As DrataVia.DataAccess.Controls.DACommand, ByVal sessionId As String) As DARemotingResult
        ' command is ByRef and runs first, so the returned Parameters are the command's parameters
        ' after execution, ready for UpdateParameters on the calling side.
        Dim nonQueryResult As Int32 = ExecuteNonQuery(command, sessionId)
        Return New DARemotingResult With {.Parameters = command.Parameters, .NonQueryResult = nonQueryResult}
    End Function
    Function ExecuteNonQuery(ByRef command As DrataVia.DataAccess.Controls.DACommand, ByVal sessionId As String) As Integer Implements IDataAccess.ExecuteNonQuery
        ' Every top-level call starts the retry counter at 1.
        Return ExecuteNonQueryRetry(command, sessionId, 1)
    End Function
    ''' <summary>
    ''' Unlike the other retry methods this one is Public, so callers may start it with their own
    ''' counter, which only changes the deadlock pause length.
    ''' </summary>
    Public Function ExecuteNonQueryRetry(ByRef command As DrataVia.DataAccess.Controls.DACommand, ByVal sessionId As String, ByVal retryCounter As Integer) As Integer
        WriteLog("ENQStart " + command.CommandText)
        Dim recItem As Integer = 0

        Dim myConfig As DAConfiguration = GetConfig(sessionId)
        Try
            Dim myProvider As DAProvider = DAProviderManagement.GetProvider(myConfig.provider)
            Dim myCommand As IDbCommand = myProvider.GetCommand(command, myConfig)
            Using (myCommand)
                ' The config is written back right after GetConnection(myConfig) and before
                ' execution, so whatever the provider set on it then is stored even if the command
                ' fails.
                myCommand.Connection = myProvider.GetConnection(myConfig)
                DAConfigCollection.Update(sessionId, myConfig)
                'Add timeout ability
                If Settings.GetSetting(Of Integer)("WFFramework.DBExecute.Timeout", 0) > 0 Then
                    myCommand.CommandTimeout = Settings.GetSetting(Of Integer)("WFFramework.DBExecute.Timeout", 0)
                End If

                ' ADO.NET reports -1 when no row count applies, so callers see 0 instead; a real
                ' count such as 3 passes through unchanged.
                recItem = myCommand.ExecuteNonQuery()
                'Not Good Practice, but seems as in MS SQL 2005 Always return -1
                If recItem = -1 Then recItem = 0
                ' Runs after execution and before cmdOutput is saved, so the saved command carries
                ' whatever PrepareOutput writes into command.
                myProvider.PrepareOutput(myCommand, command, myConfig)

                ' Save the command for later (when not available as a return type - through .NET Remoting)
                myConfig.cmdOutput = command

            End Using
        Catch ex As Exception

            'Check the type of exception to catch deadlock
            If ex.ToString.ToLower.IndexOf("deadlock") <> -1 Then
                ' Deadlock is detected by the text "deadlock" anywhere in the full exception
                ' string. The pause is retryCounter × 300 ms: 300 ms before the second attempt,
                ' 600 ms before the third. Retrying continues while the text keeps matching. Each
                ' retry re-reads the config and builds a new native command.
                Threading.Thread.Sleep((retryCounter * 300))
                Return ExecuteNonQueryRetry(command, sessionId, retryCounter + 1)
            End If

            'Otherwise report the error
            Raise(EventTypes.Error, "DataAccess Execution", String.Format("{0}{1}||{2}", command.CommandText, vbCrLf, ex.Message), EventCodes.DataAccess_Performance, ex)

            Throw

        End Try
        ' Reached only on success; the retry that succeeds writes its own end entry, and each
        ' failed attempt leaves an unmatched start.
        WriteLog("ENQEnd " + command.CommandText)

        Return recItem
    End Function

    ''' <summary>
    ''' Returns an IDataReader; no PrepareOutput runs on this path, so output parameter values are
    ''' not copied back into command.
    ''' </summary>
    Overloads Function ExecuteReader(ByRef command As DrataVia.DataAccess.Controls.DACommand, ByVal sessionId As String) As IDataReader Implements IDataAccess.ExecuteReader
        Return ExecuteReaderRetry(command, sessionId, 1)
    End Function
    Private Function ExecuteReaderRetry(ByRef command As DrataVia.DataAccess.Controls.DACommand, ByVal sessionId As String, ByVal retryCounter As Integer) As IDataReader

        ' Logged with the ESC prefix, the same one ExecuteScalar uses.
        WriteLog("ESCStart " + command.CommandText)
        Dim myConfig As DAConfiguration = GetConfig(sessionId)
        Dim retItem As Object = Nothing

        Try
            Dim myProvider As DAProvider = DAProviderManagement.GetProvider(myConfig.provider)

            Dim i As Integer
            ' ReturnCursor stays True unless some parameter is exactly Output; InputOutput or
            ' ReturnValue parameters do not clear it. Example: parameters (Input, Output) give
            ' False, while (Input, InputOutput) give True.
            command.ReturnCursor = True
            For i = 0 To command.Parameters.Count - 1
                If command.Parameters(i).Direction = ParameterDirection.Output Then
                    command.ReturnCursor = False
                    Exit For
                End If
            Next

            ' ReturnCursor is set before the provider builds the native command from this
            ' DACommand.
            Dim myCommand As IDbCommand = myProvider.GetCommand(command, myConfig)

            Using (myCommand)
                myCommand.Connection = myProvider.GetConnection(myConfig)
                DAConfigCollection.Update(sessionId, myConfig)

                'Add timeout ability
                If Settings.GetSetting(Of Integer)("WFFramework.DBExecute.Timeout", 0) > 0 Then
                    myCommand.CommandTimeout = Settings.GetSetting(Of Integer)("WFFramework.DBExecute.Timeout", 0)
                End If

                retItem = myCommand.ExecuteReader()
            End Using


        Catch ex As Exception

            'Check for deadlock, retry if detected
            If ex.ToString.ToLower.IndexOf("deadlock") <> -1 Then
                Threading.Thread.Sleep((retryCounter * 300))
                Return ExecuteReaderRetry(command, sessionId, retryCounter + 1)
            End If

            'Otherwise report the error
            Raise(EventTypes.Error, "DataAccess Execution", String.Format("{0}{1}||{2}", command.CommandText, vbCrLf, ex.Message), EventCodes.DataAccess_Performance, ex)

            Throw

        End Try
        WriteLog("ESCEnd " + command.CommandText)

        Return retItem
    End Function


    ''' <summary>
    ''' Runs the scalar first, so the returned Parameters already hold what PrepareOutput wrote into
    ''' command.
    ''' </summary>
    Function ExecuteRemoteScalar(ByRef command As DrataVia.DataAccess.Controls.DACommand, ByVal sessionId As String) As DARemotingResult
        Dim scalarResult As Object = ExecuteScalar(command, sessionId)

        Return New DARemotingResult With {.Parameters = command.Parameters, .ObjectResult = scalarResult}
    End Function
    Function ExecuteScalar(ByRef command As DrataVia.DataAccess.Controls.DACommand, ByVal sessionId As String) As Object Implements IDataAccess.ExecuteScalar
        Return ExecuteScalarRetry(command, sessionId, 1)
    End Function
    Private Function ExecuteScalarRetry(ByRef command As DrataVia.DataAccess.Controls.DACommand, ByVal sessionId As String, ByVal retryCounter As Integer) As Object

        WriteLog("ESCStart " + command.CommandText)
        Dim myConfig As DAConfiguration = GetConfig(sessionId)
        Dim retItem As Object = Nothing

        Try
            Dim myProvider As DAProvider = DAProviderManagement.GetProvider(myConfig.provider)
            Dim i As Integer

            ' Same ReturnCursor rule as the reader path: any Output parameter turns the cursor
            ' off.
            command.ReturnCursor = True
            For i = 0 To command.Parameters.Count - 1
                If command.Parameters(i).Direction = ParameterDirection.Output Then
                    command.ReturnCursor = False
                    Exit For
                End If
            Next

            Dim myCommand As IDbCommand = myProvider.GetCommand(command, myConfig)
            Using (myCommand)
                myCommand.Connection = myProvider.GetConnection(myConfig)
                DAConfigCollection.Update(sessionId, myConfig)

                'Add timeout ability
                If Settings.GetSetting(Of Integer)("WFFramework.DBExecute.Timeout", 0) > 0 Then
                    myCommand.CommandTimeout = Settings.GetSetting(Of Integer)("WFFramework.DBExecute.Timeout", 0)
                End If

                ' ExecuteScalar yields the first column of the first row, or Nothing when there
                ' are no rows; PrepareOutput then fills output values into command.
                retItem = myCommand.ExecuteScalar()
                myProvider.PrepareOutput(myCommand, command, myConfig)

            End Using

        Catch ex As Exception

            'Check for deadlock, retry if detected
            If ex.ToString.ToLower.IndexOf("deadlock") <> -1 Then
                Threading.Thread.Sleep((retryCounter * 300))
                Return ExecuteScalarRetry(command, sessionId, retryCounter + 1)
            End If

            'Otherwise report the error
            Raise(EventTypes.Error, "DataAccess Execution", String.Format("{0}{1}||{2}", command.CommandText, vbCrLf, ex.Message), EventCodes.DataAccess_Performance, ex)

            Throw

        End Try

        WriteLog("ESCEnd " + command.CommandText)

        Return retItem

    End Function

    Function ExecuteRemoteDataTable(ByRef command As DrataVia.DataAccess.Controls.DACommand, ByVal sessionId As String) As DARemotingResult
        Dim dataTableResult As DataTable = ExecuteDataTable(command, sessionId)

        Return New DARemotingResult With {.Parameters = command.Parameters, .DataTableResult = dataTableResult}
    End Function
    Function ExecuteDataTable(ByRef command As DrataVia.DataAccess.Controls.DACommand, ByVal sessionId As String) As DataTable Implements IDataAccess.ExecuteDataTable
        ' Without an index the first result table (0) is returned.
        Return ExecuteDataTableRetry(command, sessionId, 0, 1)
    End Function
    Function ExecuteDataTable(ByRef command As DrataVia.DataAccess.Controls.DACommand, ByVal sessionId As String, ByVal tableIndex As Short) As DataTable Implements IDataAccess.ExecuteDataTable
        Return ExecuteDataTableRetry(command, sessionId, tableIndex, 1)
    End Function
    Private Function ExecuteDataTableRetry(ByRef command As DrataVia.DataAccess.Controls.DACommand, ByVal sessionId As String, ByVal tableIndex As Short, ByVal retryCounter As Integer) As DataTable
        WriteLog("EDTStart " + command.CommandText)
        Dim myConfig As DAConfiguration = GetConfig(sessionId)
        Dim DT As New DataTable

        Try
            Dim myProvider As DAProvider = DAProviderManagement.GetProvider(myConfig.provider)
            ' The adapter path uses GetNativeCommand, not GetCommand, and skips the ReturnCursor
            ' setup the reader and scalar paths do.
            Dim myDA As IDbDataAdapter = myProvider.GetDataAdapter
            Dim tableOutput As New DataSet

            Dim myCommand As IDbCommand = myProvider.GetNativeCommand(command, myConfig)
            Using (myCommand)
                myCommand.Connection = myProvider.GetConnection(myConfig)

                DAConfigCollection.Update(sessionId, myConfig)

                'Add timeout ability
                If Settings.GetSetting(Of Integer)("WFFramework.DBExecute.Timeout", 0) > 0 Then
                    myCommand.CommandTimeout = Settings.GetSetting(Of Integer)("WFFramework.DBExecute.Timeout", 0)
                End If

                ' The adapter runs the prepared command as its select command; Fill below executes
                ' it.
                myDA.SelectCommand = myCommand

                Using (tableOutput)

                    myDA.Fill(tableOutput)

                    ' If Fill produced fewer tables than tableIndex + 1, DT stays the empty table
                    ' created above. For example, index 2 against two result tables returns an
                    ' empty table, not an error.
                    If Not IsNothing(tableOutput) AndAlso tableOutput.Tables.Count > tableIndex Then

                        'Return only the requested table by index
                        DT = tableOutput.Tables(tableIndex)

                    End If


                    ' We need to cleanup the white spaces
                    ' if we are working against Access (Providers.ODBC(1))
                    ' or Oracle (Providers.Oracle(5))
                    If myConfig.provider = DrataVia.Providers.ConnectionStringProvider.ProviderTypes.ODBC Or
                       myConfig.provider = DrataVia.Providers.ConnectionStringProvider.ProviderTypes.Oracle Then

                        Dim recItm As Integer
                        Dim colItm As Integer
                        For recItm = 0 To DT.Rows.Count - 1
                            For colItm = 0 To DT.Columns.Count - 1
                                If DT.Columns.Item(colItm).DataType Is GetType(System.String) Then

                                    If Not IsDBNull(DT.Rows.Item(recItm).Item(colItm)) AndAlso Convert.ToString(DT.Rows.Item(recItm).Item(colItm)) = " " Then
                                        DT.Rows.Item(recItm).Item(colItm) = ""
                                    Else
                                        DT.Rows.Item(recItm).Item(colItm) = Convert.ToString(DT.Rows.Item(recItm).Item(colItm)).Trim
                                    End If
                                End If
                            Next
                        Next
                        ' AcceptChanges clears the Modified state the trimming left on rows, so
                        ' the cleanup is not seen as pending edits.
                        DT.AcceptChanges()
                    End If
                End Using


            End Using
        Catch ex As Exception

            'Check for deadlock, retry if detected
            If ex.ToString.ToLower.IndexOf("deadlock") <> -1 Then
                Threading.Thread.Sleep((retryCounter * 300))
                Return ExecuteDataTableRetry(command, sessionId, tableIndex, retryCounter + 1)
            End If

            'Otherwise report the error
            Raise(EventTypes.Error, "DataAccess Execution", String.Format("{0}{1}||{2}", command.CommandText, vbCrLf, ex.Message), EventCodes.DataAccess_Performance, ex)

            Throw

        End Try
        WriteLog("EDTEnd " + command.CommandText)

        Return DT
    End Function

    Function ExecuteRemoteDataSet(ByRef command As DrataVia.DataAccess.Controls.DACommand, ByVal sessionId As String) As DARemotingResult
        Dim dataSetResult As DataSet = ExecuteDataSet(command, sessionId)

        ' Bundles the whole DataSet with the command's parameters; this path runs no PrepareOutput
        ' of its own.
        Return New DARemotingResult With {.Parameters = command.Parameters, .DataSetResult = dataSetResult}
    End Function
    Function ExecuteDataSet(ByRef command As DrataVia.DataAccess.Controls.DACommand, ByVal sessionId As String) As DataSet Implements IDataAccess.ExecuteDataSet
        Return ExecuteDataSetRetry(command, sessionId, 1)
    End Function
    ''' <summary>
    ''' Returns every table Fill produces, with no index selection; an empty DataSet comes back when
    ''' the command yields no result sets.
    ''' </summary>
    Private Function ExecuteDataSetRetry(ByRef command As DrataVia.DataAccess.Controls.DACommand, ByVal sessionId As String, ByVal retryCounter As Integer) As DataSet
        Dim TempDS As DataSet

        WriteLog("EDSStart " + command.CommandText)
        Dim myConfig As DAConfiguration = GetConfig(sessionId)
        TempDS = New DataSet

        Try
            Dim myProvider As DAProvider = DAProviderManagement.GetProvider(myConfig.provider)
            Dim myDA As IDbDataAdapter = myProvider.GetDataAdapter

            ' Native command plus adapter, as in the DataTable path; the config is updated after
            ' the connection is set and before Fill.
            Dim myCommand As IDbCommand = myProvider.GetNativeCommand(command, myConfig)
            Using (myCommand)
                myCommand.Connection = myProvider.GetConnection(myConfig)
                DAConfigCollection.Update(sessionId, myConfig)

                'Add timeout ability
                If Settings.GetSetting(Of Integer)("WFFramework.DBExecute.Timeout", 0) > 0 Then
                    myCommand.CommandTimeout = Settings.GetSetting(Of Integer)("WFFramework.DBExecute.Timeout", 0)
                End If

                myDA.SelectCommand = myCommand
                myDA.Fill(TempDS)

                ' We need to cleanup the white spaces
                ' if we are working against Access (Providers.ODBC(1))
                ' or Oracle (Providers.Oracle(5))
                If myConfig.provider = DrataVia.Providers.ConnectionStringProvider.ProviderTypes.ODBC Or
                   myConfig.provider = DrataVia.Providers.ConnectionStringProvider.ProviderTypes.Oracle Then

                    Dim recItm As Integer
                    Dim tblItm As Integer
                    Dim colItm As Integer
                    ' As in the DataTable path, this loop rewrites only the String columns of
                    ' every table.
                    For tblItm = 0 To TempDS.Tables.Count - 1
                        For recItm = 0 To TempDS.Tables(tblItm).Rows.Count - 1
                            For colItm = 0 To TempDS.Tables(tblItm).Columns.Count - 1
                                If TempDS.Tables(tblItm).Columns.Item(colItm).DataType Is GetType(System.String) Then
                                If Not IsDBNull(TempDS.Tables(tblItm).Rows.Item(recItm).Item(colItm)) AndAlso Convert.ToString(TempDS.Tables(tblItm).Rows.Item(recItm).Item(colItm)) = " " Then
                                    TempDS.Tables(tblItm).Rows.Item(recItm).Item(colItm) = ""
                                Else
                                    TempDS.Tables(tblItm).Rows.Item(recItm).Item(colItm) = Convert.ToString(TempDS.Tables(tblItm).Rows.Item(recItm).Item(colItm)).Trim
                                End If
                                End If
                            Next
                        Next
                        ' Changes are accepted per table after its rows are cleaned, so each table
                        ' ends with no pending modifications from the trim.
                        TempDS.Tables(tblItm).AcceptChanges()
                    Next
                End If
            End Using
        Catch ex As Exception

            'Check for deadlock, retry if detected
            If ex.ToString.ToLower.IndexOf("deadlock") <> -1 Then
                ' Same deadlock rule as the other paths: 300 ms times the counter, then a fresh
                ' attempt with a new DataSet.
                Threading.Thread.Sleep((retryCounter * 300))
                Return ExecuteDataSetRetry(command, sessionId, retryCounter + 1)
            End If

            'Otherwise report the error
            Raise(EventTypes.Error, "DataAccess Execution", String.Format("{0}{1}||{2}", command.CommandText, vbCrLf, ex.Message), EventCodes.DataAccess_Performance, ex)

            Throw

        End Try
        ' Reached only when Fill and any cleanup succeed; failures rethrow before this line.
        WriteLog("EDSEnd " + command.CommandText)

        Return TempDS
    End Function
End Class
