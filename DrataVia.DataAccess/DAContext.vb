Imports System.Data
Imports System.Data.SqlClient
Imports DrataVia.DataAccess.Controls
Imports DrataVia.Monitoring
Imports System.Linq
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Collections.Generic
Imports System.Configuration

''' <summary>
''' Provides a set DataAccess helper methods.
''' </summary>
Public Class DAContext

#Region "Private Fields"
	Private Shared _DataAccess As DataAccessProxy
	Private Shared ReadOnly _DataAccessLock As New Object
#End Region

#Region "Private Properties"
	Private Shared ReadOnly Property Instance As DataAccessProxy
		Get
			SyncLock _DataAccessLock
				If _DataAccess Is Nothing Then
					Dim rc As New Remoting.Config("DrataVia/Remoting")

					rc.ConfigRemotingClient(GetType(DataAccessProxy))

					_DataAccess = New DataAccessProxy()

				End If

				Return _DataAccess
			End SyncLock
		End Get
	End Property

#End Region

#Region "Execute"
	''' <summary>
	''' Opens a new connection or use a provided valid session with the database to execute a non query DACommand and return its result. Controls any opened session.
	''' </summary>
	''' <param name="connectionstringAlias">The connectionstring alias or ID.</param>
	''' <param name="command">The DACommand to be executed.</param>
	''' <param name="sessionId">An optional session Id to use it.</param>
	''' <returns>Return the DAContext non query result.</returns>
	Public Shared Function ExecuteNonQuery(connectionstringAlias As String, ByRef command As DACommand, Optional sessionId As String = "") As Integer
		Dim result As Integer
		Dim _sessionID = String.Empty

		Try
			If String.IsNullOrWhiteSpace(sessionId) Then
				_sessionID = Instance.StartSession(connectionstringAlias)
			Else
				_sessionID = sessionId
			End If

			Dim daResult As DARemotingResult = Instance.ExecuteRemoteNonQuery(command, _sessionID)

			'copy out para's retun value and update sent parameters
			daResult.UpdateParameters(command.Parameters)
			result = daResult.NonQueryResult
		Finally
			If String.IsNullOrWhiteSpace(sessionId) Then
				Instance.Close(_sessionID)
			End If
		End Try

		Return result
	End Function

	''' <summary>
	''' Opens a new connection or use a provided valid session with the database to execute a scalar DACommand and return its result. Controls any opened session.
	''' </summary>
	''' <param name="connectionstringAlias">The connectionstring alias or ID.</param>
	''' <param name="command">The DACommand to be executed.</param>
	''' <param name="sessionId">An optional session Id to use it.</param>
	''' <returns>Return the DAContext scalar result.</returns>
	Public Shared Function ExecuteScalar(connectionstringAlias As String, ByRef command As DACommand, Optional sessionId As String = "") As Object
		Dim result As Object = Nothing
		Dim _sessionID = String.Empty

		Try
			If String.IsNullOrWhiteSpace(sessionId) Then
				_sessionID = Instance.StartSession(connectionstringAlias)
			Else
				_sessionID = sessionId
			End If

			Dim daResult As DARemotingResult = Instance.ExecuteRemoteScalar(command, _sessionID)

			'copy out para's retun value and update sent parameters
			daResult.UpdateParameters(command.Parameters)
			result = daResult.ObjectResult
		Finally
			If String.IsNullOrWhiteSpace(sessionId) Then
				Instance.Close(_sessionID)
			End If
		End Try

		Return result
	End Function

	''' <summary>
	''' Opens a new connection or use a provided valid session with the database to execute a datatable DACommand and return its result. Controls any opened session.
	''' </summary>
	''' <param name="connectionstringAlias">The connectionstring alias or ID.</param>
	''' <param name="command">The DACommand to be executed.</param>
	''' <param name="sessionId">An optional session Id to use it.</param>
	''' <returns>Return the DAContext DataTable result.</returns>
	Public Shared Function ExecuteDataTable(connectionstringAlias As String, ByRef command As DACommand, Optional sessionId As String = "") As DataTable
		Dim result As DataTable = Nothing
		Dim _sessionID = String.Empty
		Try

			If String.IsNullOrWhiteSpace(sessionId) Then
				_sessionID = Instance.StartSession(connectionstringAlias)
			Else
				_sessionID = sessionId
			End If

			Dim daResult As DARemotingResult = Instance.ExecuteRemoteDataTable(command, _sessionID)

			'copy out para's retun value and update sent parameters
			daResult.UpdateParameters(command.Parameters)
			result = daResult.DataTableResult

		Finally
			If String.IsNullOrWhiteSpace(sessionId) Then
				Instance.Close(_sessionID)
			End If
		End Try
		Return result
	End Function

	''' <summary>
	''' Opens a new connection or use a provided valid session with the database to execute a datatable DACommand and return its result. Controls any opened session.
	''' </summary>
	''' <param name="connectionstringAlias">The connectionstring alias or ID.</param>
	''' <param name="command">The DACommand to be executed.</param>
	''' <param name="sessionId">An optional session Id to use it.</param>
	''' <param name="tableIndex">The index of the table to be returned when executed a dataset.</param>
	''' <returns>Return the DAContext DataTable result.</returns>
	Public Shared Function ExecuteDataTable(connectionstringAlias As String, ByRef command As DACommand, tableIndex As Short, Optional sessionId As String = "") As DataTable
		Dim result As DataTable = Nothing
		Dim _sessionID = String.Empty
		Try

			If String.IsNullOrWhiteSpace(sessionId) Then
				_sessionID = Instance.StartSession(connectionstringAlias)
			Else
				_sessionID = sessionId
			End If

			Dim daResult As DARemotingResult = Instance.ExecuteRemoteDataSet(command, _sessionID)

			'copy out para's retun value and update sent parameters
			daResult.UpdateParameters(command.Parameters)
			' As the proxy's ExecuteDataTable: fewer than tableIndex + 1 tables give an empty DataTable.
			If daResult.DataSetResult IsNot Nothing AndAlso daResult.DataSetResult.Tables.Count > tableIndex Then
				result = daResult.DataSetResult.Tables(tableIndex)
			Else
				result = New DataTable
			End If

		Finally
			If String.IsNullOrWhiteSpace(sessionId) Then
				Instance.Close(_sessionID)
			End If
		End Try
		Return result
	End Function

	''' <summary>
	''' Opens a new connection or use a provided valid session with the database to execute a dataset DACommand and return its result. Controls any opened session.
	''' </summary>
	''' <param name="connectionstringAlias">The connectionstring alias or ID.</param>
	''' <param name="command">The DACommand to be executed.</param>
	''' <param name="sessionId">An optional session Id to use it.</param>
	''' <returns>Return the DAContext DataSet result.</returns>
	Public Shared Function ExecuteDataSet(connectionstringAlias As String, ByRef command As DACommand, Optional sessionId As String = "") As DataSet
		Dim result As DataSet = Nothing
		Dim _sessionID = String.Empty
		Try
			If String.IsNullOrWhiteSpace(sessionId) Then
				_sessionID = Instance.StartSession(connectionstringAlias)
			Else
				_sessionID = sessionId
			End If

			Dim daResult As DARemotingResult = Instance.ExecuteRemoteDataSet(command, _sessionID)

			'copy out para's retun value and update sent parameters
			daResult.UpdateParameters(command.Parameters)
			result = daResult.DataSetResult

		Finally
			If String.IsNullOrWhiteSpace(sessionId) Then
				Instance.Close(_sessionID)
			End If
		End Try

		Return result
	End Function

#End Region

#Region "DA helper methods"

	''' <summary>
	''' Gets the <see cref="DATypes">DAType</see> for the given db native dablueprints. All DA commands should use datypes to be appropriately
	''' translated to db native dablueprints using DAContext method.
	''' </summary>
	''' <remarks>Current implementation only works for mssql and oracle11g dablueprints.</remarks>
	''' <param name="nativeDBType">Native name of the data types</param>
	''' <returns>DAType representation</returns>
	Public Shared Function GetDAType(connectionstringAlias As String, nativeDBType As String) As DATypes
		Dim result As DATypes = DATypes.Boolean
		Dim _sessionId As String = String.Empty

		Try
			_sessionId = Instance.StartSession(connectionstringAlias)
			result = Instance.GetDAType(nativeDBType, _sessionId)
		Finally
			Instance.Close(_sessionId)
		End Try

		Return result
	End Function

	''' <summary>
	''' Gets the table structure as an xml schema
	''' </summary>
	''' <param name="connectionAlias">Alias of the database connection string</param>
	''' <param name="tableName">Name of the existing table</param>
	''' <returns>Table schema string encoded as XML</returns>
	Public Shared Function GetXMLSchema(connectionAlias As String, tableName As String) As String
		Try
			Dim dt As DataTable = GetTableSchema(connectionAlias, tableName)
			If dt Is Nothing Then Return Nothing

			Dim sw As New System.IO.StringWriter

			dt.WriteXml(sw)

			Return sw.ToString()
		Catch ex As Exception
			Events.Raise(EventTypes.Error, "DataAccess.GetSchemaInfo", ex.ToString, EventCodes.E_DataAccessFacade, Nothing)
			Return Nothing

		End Try
	End Function

	''' <summary>
	'''  Gets the table structure as a collection of DataField
	''' </summary>
	''' <param name="connectionAlias">Alias of the database connection string</param>
	''' <param name="tableName">Name of the existing table</param>
	''' <returns>Table schema as a collection of DataField</returns>
	Public Shared Function GetSchemaInfo(connectionAlias As String, tableName As String) As IEnumerable(Of DataField)
		Try
			Dim result As New List(Of DataField)

			Dim dt As DataTable = GetTableSchema(connectionAlias, tableName)

			If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return Nothing

			For Each schemRow As DataRow In dt.Rows
				result.Add(GetDataFieldInfo(schemRow))
			Next

			Return result
		Catch ex As Exception
			Events.Raise(EventTypes.Error, "DataAccess.GetSchemaInfo", ex.ToString, EventCodes.E_DataAccessFacade, Nothing)

			Return Nothing

		End Try
	End Function

	''' <summary>
	''' Reads the <see cref="DataField">DataField</see> info
	''' </summary>
	''' <param name="schemaRow">The DataTable row which contains a field structure</param>
	''' <returns><see cref="DataField">DataField</see> structure</returns>
	Private Shared Function GetDataFieldInfo(schemaRow As DataRow) As DataField
		Dim result As New DataField

		result.ColumnName = CStr(schemaRow("ColumnName"))
		result.ColumnSize = CInt(schemaRow("ColumnSize"))
		result.ColumnType = CType(schemaRow("DataType"), Type)
		result.Nullable = CBool(schemaRow("AllowDBNull"))
		result.ReadOnly = CBool(schemaRow("IsReadOnly"))

		Return result
	End Function

	''' <summary>
	''' Checks if a table exists in the database
	''' </summary>
	''' <param name="connectionAlias">Alias of the database connection string</param>
	''' <param name="tableName">Name of the table to check if its existing</param>
	''' <returns>True when table exists</returns>
	Public Shared Function TableExists(connectionAlias As String, tableName As String) As Boolean
		Try
			'it tries to get the table structure whether a table exists or not
			Return Not GetTableSchema(connectionAlias, tableName) Is Nothing
		Catch ex As Exception
			Events.Raise(EventTypes.Error, "DataAccess.TableExists", ex.ToString, EventCodes.E_DataAccessFacade, Nothing)

			Return False

		End Try
	End Function

	''' <summary>
	''' Checks if a table has content
	''' </summary>
	''' <param name="connectionAlias">Alias of the database connection string</param>
	''' <param name="tableName">Name of the existing table</param>
	''' <returns>True when table hasContent</returns>
	Public Shared Function TableHasContent(connectionAlias As String, tableName As String) As Boolean
		Dim _sessionId As String = Nothing
		Try
			_sessionId = Instance.StartSession(connectionAlias)
			Dim cmd As New DACommand
			cmd.CommandType = CommandType.Text

			If Not IsValidTableName(tableName) Then Throw New ArgumentException("Invalid table name.", "tableName")
			cmd.CommandText = String.Format("SELECT COUNT(*) FROM {0}", tableName)

			' get records count
			Dim rowCount As Object = Instance.ExecuteScalar(cmd, _sessionId)

			If IsDBNull(rowCount) Then
				Return False
			ElseIf CInt(rowCount) > 0 Then
				Return True
			Else
				Return False
			End If
		Catch

			Return False
		Finally
			If Not String.IsNullOrWhiteSpace(_sessionId) Then Instance.Close(_sessionId)
		End Try
	End Function

	''' <summary>
	''' Reads a Table Schema Info
	''' </summary>
	''' <param name="connectionAlias">Alias of the database connection string</param>
	''' <param name="tableName">Name of the existing table</param>
	''' <returns>Schema table</returns>
	Private Shared Function GetTableSchema(connectionAlias As String, tableName As String) As DataTable
		Dim _sessionId As String = Nothing

		Try
			_sessionId = Instance.StartSession(connectionAlias)
			Dim cmd As New DACommand
			'Create the command for selecting all
			cmd.CommandType = CommandType.Text

			If Not IsValidTableName(tableName) Then Throw New ArgumentException("Invalid table name.", "tableName")
			cmd.CommandText = String.Format("SELECT * FROM {0} WHERE 1 = 0", tableName)
			Using dr As IDataReader = Instance.ExecuteReader(cmd, _sessionId)
				Return dr.GetSchemaTable
			End Using
		Catch
			Return Nothing
		Finally
			If Not String.IsNullOrWhiteSpace(_sessionId) Then Instance.Close(_sessionId)
		End Try

	End Function

	Private Shared Function IsValidTableName(tableName As String) As Boolean
		Return Not String.IsNullOrWhiteSpace(tableName) AndAlso Regex.IsMatch(tableName, "^[\w\.\[\]""#$]+$")
	End Function

#End Region

#Region "Stored Procedure Access"
	Public Structure DataField
		Public ColumnName As String
		Public ColumnType As Type
		Public ColumnSize As Integer
		Public Nullable As Boolean
		Public [ReadOnly] As Boolean
	End Structure

	''' <summary>
	''' Gets all procedure params, returning a name, type and default value for each param.
	''' </summary>
	''' <param name="connectionstringAlias">Connectionstring alias.</param>
	''' <param name="ProcedureName">Database procedure name.</param>
	''' <returns>List of ProcedureParams.</returns>
	Public Shared Function GetProcedureParams(connectionstringAlias As String, ProcedureName As String) As List(Of ProcedureParams)
		Dim _sessionID As String = Nothing
		Dim result As New List(Of ProcedureParams)

		Try
			_sessionID = Instance.StartSession(connectionstringAlias)

			Dim paramCmd As New DACommand
			Dim sourceCmd As New DACommand
			Dim existsCmd As New DACommand
			Dim paramRegexPatter As String = GetProcedureParamsCommands(connectionstringAlias, ProcedureName, paramCmd, sourceCmd, existsCmd)

			If Not String.IsNullOrWhiteSpace(existsCmd.CommandText) Then
				Using dt As DataTable = Instance.ExecuteDataTable(existsCmd, _sessionID)
					If dt Is Nothing OrElse dt.Rows.Count = 0 Then
						Throw New Exception(String.Format("Procedure {0} not found is database!", ProcedureName))
					End If
				End Using
			End If

			If Not String.IsNullOrEmpty(paramRegexPatter) Then
				' Get params
				' in oracle will try first with USER_ARGUMENTS info then will check
				' with ALL_ARGUMENTS info to get all params including those of packages
				ReadProcedureParams(_sessionID, paramCmd, result)

				If Not result.Any() Then
					RetryGetProcedureParamsCommands(connectionstringAlias, ProcedureName, paramCmd, sourceCmd)
					ReadProcedureParams(_sessionID, paramCmd, result)
				End If

				If result.Any() Then
					Dim backendSource As String = Nothing

					' Get source for backend procedure
					' in oracle will try first with USER_SOURCE info then will check
					' with ALL_SOURCE info to get all params including those of packages
					Using dr As IDataReader = Instance.ExecuteReader(sourceCmd, _sessionID)
						backendSource = GetProcedureSource(dr)
					End Using

					' Look for params default values
					If Not String.IsNullOrEmpty(backendSource) Then
						For Each p As ProcedureParams In result
							' replace all {name} occurrences with actual p name
							Dim paramMatch As Match = Regex.Match(backendSource, paramRegexPatter.Replace("{name}", p.ParamName).Replace("{type}", p.ParamType.ToString))
							If paramMatch.Success Then
								p.DefaultValue = paramMatch.Groups("d").Value
							End If
						Next
					End If
				End If
			Else
				result.Add(New ProcedureParams With {.ParamName = "UNDEFINED"})
			End If
		Catch ex As Exception
			DrataVia.Monitoring.Events.Raise(EventTypes.System, "DataAccess.DAContext.GetProcedureParams", ex.ToString, DrataVia.Monitoring.EventCodes.E_DataAccessFacade, Nothing)
			Throw
		Finally
			If Not String.IsNullOrWhiteSpace(_sessionID) Then Instance.Close(_sessionID)
		End Try

		Return result
	End Function

	' <summary>
	' Reads procedure params
	' </summary>
	' <param name="sessionId">Session identifier</param>
	' <param name="paramCmd">DACommand to get procedure params</param>
	' <param name="result">Params list to read</param>
	Private Shared Sub ReadProcedureParams(sessionId As String, ByRef paramCmd As DACommand, ByRef result As List(Of ProcedureParams))
		Using dr As IDataReader = Instance.ExecuteReader(paramCmd, sessionId)
			If dr IsNot Nothing Then
				Dim ParamNameIndex As Integer = dr.GetOrdinal("param_name")
				Dim ParamTypeIndex As Integer = dr.GetOrdinal("param_type")
				While dr.Read()
					If Not dr.IsDBNull(ParamNameIndex) AndAlso Not dr.IsDBNull(ParamTypeIndex) AndAlso (Instance.GetDAType(dr.GetString(ParamTypeIndex), sessionId) <> DATypes.Cursor) Then
						result.Add(New ProcedureParams With {.ParamName = dr.GetString(ParamNameIndex), .ParamType = Instance.GetDAType(dr.GetString(ParamTypeIndex), sessionId), .DefaultValue = String.Empty})
					End If
				End While
			End If
		End Using
	End Sub

	' <summary>
	' Gets procedure source. Called twice for those provider which supports packages
	' </summary>
	' <param name="dr">The datareader containing procedure definition</param>
	' <returns>Provider procedure definition source text</returns>
	Private Shared Function GetProcedureSource(dr As IDataReader) As String
		' Get source for backend procedure
		Dim backendSource As New StringBuilder
		If dr IsNot Nothing Then
			While dr.Read()
				If Not dr.IsDBNull(0) Then backendSource.AppendLine(dr.GetString(0))
			End While
		End If
		Return backendSource.ToString
	End Function

	''' <summary>
	''' Gets commands to be use to get info about parameters in a stored procedures
	''' </summary>
	''' <param name="connectionAlias">The connectionstring alias or ID.</param>
	''' <param name="ProcedureName">The database procedure name.</param>
	''' <param name="paramCmd">The DACommand to get a procedure params.</param>
	''' <param name="sourceCmd">The DACommand to get a procedure source.</param>
	''' <param name="existsCmd">The Command to check if a procedure exists.</param>
	''' <returns>The params regex pattern used to get procedure params default values.</returns>
	Private Shared Function GetProcedureParamsCommands(connectionAlias As String, ProcedureName As String, ByRef paramCmd As DACommand, ByRef sourceCmd As DACommand, ByRef existsCmd As DACommand) As String
		Dim paramRegexPatter As String = Nothing
		Try
			paramCmd = If(paramCmd, New DACommand)
			sourceCmd = If(sourceCmd, New DACommand)

			If Not paramCmd Is Nothing AndAlso Not sourceCmd Is Nothing Then
				'parse dastring if a connection must be open
				Dim dastring As New ConnectionString.Connection
				dastring.GetConnectionString(connectionAlias)

				If dastring.ProviderType = DrataVia.Providers.ConnectionStringProvider.ProviderTypes.MSSQL Or dastring.ProviderType = DrataVia.Providers.ConnectionStringProvider.ProviderTypes.MSSQL_Azure Then
					paramCmd.Parameters.Add(New DAParameter("@PROCNAME", DATypes.Varchar) With {.Value = ProcedureName})
					sourceCmd.Parameters.Add(New DAParameter("@PROCNAME", DATypes.Varchar) With {.Value = ProcedureName})
					existsCmd.Parameters.Add(New DAParameter("@PROCNAME", DATypes.Varchar) With {.Value = ProcedureName})
					If Library.Settings.GetSetting(Of Boolean)("Lorvavex.Procedures.ReadInfoUsingProcs", False) Then
						paramCmd.CommandText = "wfr_GetProcedureParams"
						paramCmd.CommandType = CommandType.StoredProcedure
						sourceCmd.CommandText = "wfr_GetProcedureSource"
						sourceCmd.CommandType = CommandType.StoredProcedure
						existsCmd.CommandText = "wfr_CheckProcedureExists"
						existsCmd.CommandType = CommandType.StoredProcedure
					Else
						paramCmd.CommandText = "SELECT name param_name, TYPE_NAME(xtype) param_type FROM syscolumns WHERE id = OBJECT_ID(@PROCNAME)"
						paramCmd.CommandType = CommandType.Text
						sourceCmd.CommandText = "SELECT text proc_source FROM syscomments WHERE id = OBJECT_ID(@PROCNAME) ORDER BY colid"
						sourceCmd.CommandType = CommandType.Text
						existsCmd.CommandText = "SELECT * FROM sys.objects WHERE type = 'P' AND name = @PROCNAME"
						existsCmd.CommandType = CommandType.Text
					End If

					paramRegexPatter = "(?is){name}\s+(as\s+){0,1}{type}[^@]*?=\s*(?<d>(\w+|('.*?'))).*?(,|\)|AS)"
				ElseIf dastring.ProviderType = DrataVia.Providers.ConnectionStringProvider.ProviderTypes.Oracle OrElse dastring.ProviderType = DrataVia.Providers.ConnectionStringProvider.ProviderTypes.Odbc Then
					paramCmd.CommandText =
						String.Format("SELECT ARGUMENT_NAME AS PARAM_NAME, DATA_TYPE AS PARAM_TYPE FROM USER_ARGUMENTS WHERE UPPER(OBJECT_NAME) = '{0}'", ProcedureName.ToUpper.Replace("'", "''"))
					sourceCmd.CommandText =
						String.Format("SELECT TEXT PROC_SOURCE FROM USER_SOURCE WHERE UPPER(NAME) = '{0}' ORDER BY LINE", ProcedureName.ToUpper.Replace("'", "''"))

					' Oracle connections will ckeck first with user info
					paramRegexPatter = "(?is){name}\s+[^,]*?{type}[^,]*?(default|:=)\s*(?<d>(\w+|('.*?'))).*?(,|\)|AS)"
				ElseIf dastring.ProviderType = DrataVia.Providers.ConnectionStringProvider.ProviderTypes.MySQL Then
					paramCmd.Parameters.Add(New DAParameter("@PROCNAME", DATypes.Varchar) With {.Value = ProcedureName})
					sourceCmd.Parameters.Add(New DAParameter("@PROCNAME", DATypes.Varchar) With {.Value = ProcedureName})
					existsCmd.Parameters.Add(New DAParameter("@PROCNAME", DATypes.Varchar) With {.Value = ProcedureName})
					paramCmd.CommandText = "SELECT PARAMETER_NAME param_name, DATA_TYPE param_type FROM information_schema.PARAMETERS WHERE SPECIFIC_SCHEMA = DATABASE() AND SPECIFIC_NAME = @PROCNAME AND PARAMETER_NAME IS NOT NULL ORDER BY ORDINAL_POSITION"
					sourceCmd.CommandText = "SELECT ROUTINE_DEFINITION proc_source FROM information_schema.ROUTINES WHERE ROUTINE_SCHEMA = DATABASE() AND ROUTINE_NAME = @PROCNAME"
					existsCmd.CommandText = "SELECT ROUTINE_NAME FROM information_schema.ROUTINES WHERE ROUTINE_SCHEMA = DATABASE() AND ROUTINE_TYPE = 'PROCEDURE' AND ROUTINE_NAME = @PROCNAME"
					' MariaDB procedure parameters have no default values: the pattern matches nothing.
					paramRegexPatter = "(?!)"
				End If
			End If
		Catch ex As Exception
			Events.Raise(EventTypes.SecurityFailure, "GetProcedureParamsCommands", ex.ToString, EventCodes.S_NotAuthorized, Nothing)
			Return Nothing
		End Try
		Return paramRegexPatter
	End Function


	''' <summary>
	''' Try retrieve procedure params commands using struct required to access all oracle params including those of packages
	''' </summary>
	''' <param name="connectionAlias">The connectionstring alias or ID.</param>
	''' <param name="ProcedureName">The database procedure name.</param>
	''' <param name="paramCmd">The DACommand to get a procedure params.</param>
	''' <param name="sourceCmd">The DACommand to get a procedure source.</param>
	Private Shared Sub RetryGetProcedureParamsCommands(connectionAlias As String, ProcedureName As String, ByRef paramCmd As DACommand, ByRef sourceCmd As DACommand)
		Try
			paramCmd = If(paramCmd, New DACommand)
			sourceCmd = If(sourceCmd, New DACommand)

			If paramCmd IsNot Nothing AndAlso sourceCmd IsNot Nothing AndAlso
				ConfigurationManager.ConnectionStrings(connectionAlias).ProviderName.ToUpperInvariant.Contains("ORACLE") Then
				paramCmd.CommandType = CommandType.Text
				sourceCmd.CommandType = CommandType.Text

				paramCmd.CommandText =
					String.Format("SELECT ARGUMENT_NAME AS PARAM_NAME, DATA_TYPE AS PARAM_TYPE FROM ALL_ARGUMENTS WHERE UPPER(OBJECT_NAME) = '{0}'", ProcedureName.ToUpper.Replace("'", "''"))
				sourceCmd.CommandText =
					String.Format("SELECT TEXT PROC_SOURCE FROM ALL_SOURCE WHERE UPPER(NAME) = '{0}' ORDER BY LINE", ProcedureName.ToUpper.Replace("'", "''"))
			End If

		Catch ex As Exception
			Events.Raise(EventTypes.SecurityFailure, "RetryGetProcedureParamsCommands", ex.ToString, EventCodes.S_NotAuthorized, Nothing)
		End Try
	End Sub

#End Region

#Region "Control Transaction"

	Public Class ControlTransaction
		Public Shared Function StartSession(connectionstringAlias As String) As String
			Return Instance.StartSession(connectionstringAlias)
		End Function

		Public Shared Function StartSession(connectionStringAlias As String, sessionPrefix As String) As String
			Return Instance.StartSession(connectionStringAlias, sessionPrefix)
		End Function

		Public Shared Sub DestroySession(sessionId As String)
			Instance.Close(sessionId)
		End Sub

		Public Shared Function GetCommand(sessionId As String) As DACommand
			Return Instance.GetCommand(sessionId)
		End Function


		Public Shared Function GetDAType(nativeDBType As String, sessionId As String) As DATypes
			Return Instance.GetDAType(nativeDBType, sessionId)
		End Function

		Public Shared Function ExecuteReader(ByRef command As DACommand, sessionId As String) As IDataReader
			Return Instance.ExecuteReader(command, sessionId)
		End Function

		Public Shared Function ExecuteNonQuery(ByRef command As DACommand, sessionId As String) As Integer
			Dim daResult As DARemotingResult = Instance.ExecuteRemoteNonQuery(command, sessionId)

			'copy out para's retun value and update sent parameters
			daResult.UpdateParameters(command.Parameters)

			Return daResult.NonQueryResult
		End Function

		Public Shared Function ExecuteScalar(ByRef command As DACommand, sessionId As String) As Object
			Dim daResult As DARemotingResult = Instance.ExecuteRemoteScalar(command, sessionId)

			'copy out para's retun value and update sent parameters
			daResult.UpdateParameters(command.Parameters)

			Return daResult.ObjectResult
		End Function

		Public Shared Function ExecuteDataTable(ByRef command As DACommand, sessionId As String) As DataTable
			Dim daResult As DARemotingResult = Instance.ExecuteRemoteDataTable(command, sessionId)

			'copy out para's retun value and update sent parameters
			daResult.UpdateParameters(command.Parameters)

			Return daResult.DataTableResult
		End Function

		Public Shared Function ExecuteDataTable(ByRef command As DACommand, sessionId As String, tableIndex As Short) As DataTable
			Dim daResult As DARemotingResult = Instance.ExecuteRemoteDataSet(command, sessionId)

			'copy out para's retun value and update sent parameters
			daResult.UpdateParameters(command.Parameters)

			If daResult.DataSetResult Is Nothing OrElse daResult.DataSetResult.Tables.Count <= tableIndex Then Return New DataTable
			Return daResult.DataSetResult.Tables(tableIndex)
		End Function

		Public Shared Function ExecuteDataSet(ByRef command As DACommand, sessionId As String) As DataSet
			Dim daResult As DARemotingResult = Instance.ExecuteRemoteDataSet(command, sessionId)

			'copy out para's retun value and update sent parameters
			daResult.UpdateParameters(command.Parameters)

			Return daResult.DataSetResult
		End Function

		Public Shared Sub BeginTransaction(sessionId As String)
			Instance.BeginTransaction(sessionId)
		End Sub

		Public Shared Sub CommitTransaction(sessionId As String)
			Instance.CommitTransaction(sessionId)
		End Sub

		Public Shared Sub RollbackTransaction(sessionId As String)
			Instance.RollbackTransaction(sessionId)
		End Sub
	End Class

#End Region

End Class
