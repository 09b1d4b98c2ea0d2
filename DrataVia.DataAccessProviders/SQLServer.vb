' Acts as the SQL Server data access provider: it turns a provider-neutral DACommand into a
' SqlCommand, opens and caches a SqlConnection on the DAConfiguration, copies output parameter
' values back after execution, and maps between the DATypes enum and SQL Server type names.
' GetCommand and GetNativeCommand both build the command through SetCommandProperties, which also
' enlists any transaction held in Config.trManager. Parameters are added in the same order they
' have in Command.Parameters, and PrepareOutput depends on that order to match them by index. The
' DAConfiguration object carries the shared connection, transaction and output command from call
' to call.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlDbType
Imports DrataVia.Providers.DAControls


Public Class SQLServer : Inherits DrataVia.Providers.DataAccessProvider

	' This method concentrates on returning a command object with property values
	' from the DACommand object.  It's up to the outside method to set the command
	' in the configuration object.
	Public Overrides Function GetNativeCommand(ByRef Command As DrataVia.Providers.DAControls.DACommand, ByRef Config As DrataVia.Providers.DAControls.DAConfiguration) As IDbCommand
		Dim RetCommand As New SqlClient.SqlCommand
		Return SetCommandProperties(RetCommand, Command, Config)
	End Function
	''' <summary>
	''' Delegates to GetNativeCommand, so both entry points return a new SqlCommand whose Connection
	''' is not set; attaching a connection is left to the caller.
	''' </summary>
	Public Overrides Function GetCommand(ByRef Command As DrataVia.Providers.DAControls.DACommand, ByRef Config As DrataVia.Providers.DAControls.DAConfiguration) As IDbCommand
		Return GetNativeCommand(Command, Config)
	End Function
	''' <summary>
	''' Fills RetCommand in place and returns the same object.
	''' </summary>
	Private Function SetCommandProperties(ByVal RetCommand As IDbCommand, ByRef Command As DrataVia.Providers.DAControls.DACommand, ByRef Config As DrataVia.Providers.DAControls.DAConfiguration) As IDbCommand
		Dim y As Integer
		Dim TempParam As SqlClient.SqlParameter = Nothing
		RetCommand.CommandText = Command.CommandText
		RetCommand.CommandTimeout = Command.CommandTimeout
		RetCommand.CommandType = Command.CommandType
		' The stored transaction must be a SqlTransaction; any other transaction type makes the
		' CType throw an InvalidCastException.
		If Not Config.trManager Is Nothing Then RetCommand.Transaction = CType(Config.trManager, SqlClient.SqlTransaction)
		' Parameters are copied in their original order so that index y here is the same index
		' PrepareOutput reads later; an empty collection adds no parameters.
		For y = 0 To Command.Parameters.Count - 1
			TempParam = New SqlClient.SqlParameter()
			' allow for some laziness on the part of the developer.... FOR NOW only.
			If Command.Parameters(y).ParameterName.StartsWith("@") Then
				TempParam.ParameterName = Command.Parameters(y).ParameterName
			Else
				' For example "CustomerId" is sent as "@CustomerId", while "@CustomerId" is kept
				' unchanged.
				TempParam.ParameterName = "@" & Command.Parameters(y).ParameterName
			End If
			TempParam.Direction = Command.Parameters(y).Direction
			TempParam.Precision = Command.Parameters(y).Precision
			TempParam.Scale = Command.Parameters(y).Scale
			TempParam.Size = Command.Parameters(y).Size
			TempParam.SourceColumn = Command.Parameters(y).SourceColumn
			TempParam.SourceVersion = Command.Parameters(y).SourceVersion
			' Unsupported types such as DATypeUInt32 throw here, so the command is never returned
			' half built.
			TempParam.SqlDbType = SQLServer.ConvertDbTypeToSqlDbType(Command.Parameters(y).DbType)

			If Command.Parameters(y).Value Is Nothing = False Then     ' careful to assign Nothing objects.
				TempParam.Value = Command.Parameters(y).Value
			Else
				' A parameter whose Value is Nothing is sent as DBNull.Value, so the server
				' receives NULL for it.
				TempParam.Value = DBNull.Value
			End If
			RetCommand.Parameters.Add(TempParam)
		Next
		Return RetCommand
	End Function
	Public Overrides Function GetConnection(ByRef Config As DrataVia.Providers.DAControls.DAConfiguration) As IDbConnection
		' The connection is created and opened only on the first call for a given Config; later
		' calls return the cached object without checking its state.
		If Config.connManager Is Nothing Then
			Config.connManager = New SqlClient.SqlConnection(Config.strConnectingString)
			' A newly constructed SqlConnection starts closed, so this opens it; any exception
			' from Open, such as an unreachable server, propagates to the caller.
			If Config.connManager.State <> ConnectionState.Open Then Config.connManager.Open()
			If Config.connManager Is Nothing Then Throw New Exception("Failed to get Connection object.")
		End If
		Return Config.connManager
	End Function
	''' <summary>
	''' Returns an adapter with no commands set; the caller has to assign its SelectCommand and any
	''' other commands.
	''' </summary>
	Public Overrides Function GetDataAdapter() As IDbDataAdapter
		Return New SqlClient.SqlDataAdapter()
	End Function
	''' <summary>
	''' Copies back the values of every non-Input parameter (Output, InputOutput and ReturnValue)
	''' from the executed command into the DACommand, then publishes that command through
	''' Configuration.cmdOutput.
	''' </summary>
	Public Overrides Sub PrepareOutput(ByVal DBCommand As IDbCommand, ByVal Command As DrataVia.Providers.DAControls.DACommand, ByRef Configuration As DrataVia.Providers.DAControls.DAConfiguration)
		Dim i As Integer = 0
		For i = 0 To Command.Parameters.Count - 1
			If Command.Parameters(i).Direction <> ParameterDirection.Input Then
				' Matching is by position, so DBCommand must hold the parameters
				' SetCommandProperties built from this same Command, in the same order.
				Command.Parameters(i).Value = DBCommand.Parameters(i).Value
			End If
		Next
		Configuration.cmdOutput = Command
	End Sub
	''' <summary>
	''' DATypeDouble maps to Float (8 bytes) and DATypeFloat maps to Real (4 bytes). DATypeDate and
	''' DATypeDateTime both map to DateTime. The unsigned and SByte types, DateTimeOffset,
	''' VarNumeric and Unknown throw, and any value not listed reaches Case Else.
	''' </summary>
	Public Shared Function ConvertDbTypeToSqlDbType(ByVal type As DrataVia.Providers.DAControls.DATypes) As SqlDbType
		Select Case type
			Case DATypes.DATypeBit
				Return SqlDbType.Bit
			Case DATypes.DATypeByte
				Return SqlDbType.TinyInt
			Case DATypes.DATypeBytes
				Return SqlDbType.Binary
			Case DATypes.DATypeChar
				Return SqlDbType.Char
			Case DATypes.DATypeDate
				Return SqlDbType.DateTime
			Case DATypes.DATypeDecimal
				Return SqlDbType.Decimal
			Case DATypes.DATypeDouble
				Return SqlDbType.Float
			Case DATypes.DATypeFloat
				Return SqlDbType.Real
			Case DATypes.DATypeGUID
				Return SqlDbType.UniqueIdentifier
			Case DATypes.DATypeInt16
				Return SqlDbType.SmallInt
			Case DATypes.DATypeInt32
				Return SqlDbType.Int
			Case DATypes.DATypeInt64
				Return SqlDbType.BigInt
			Case DATypes.DATypeObject
				Return SqlDbType.Variant
			Case DATypes.DATypeString
				Return SqlDbType.NVarChar
			Case DATypes.DATypeUInt16
				Throw New SystemException("Value is of unknown data type to SQL Server.")
			Case DATypes.DATypeUInt32
				Throw New SystemException("Value is of unknown data type to SQL Server.")
			Case DATypes.DATypeUInt64
				Throw New SystemException("Value is of unknown data type to SQL Server.")
			Case DATypes.DATypeVarNumeric
				Throw New SystemException("Value is of unknown data type to SQL Server.")
			Case DATypes.DATypeAnsiString
				Return SqlDbType.VarChar
			Case DATypes.DATypeCurrency
				Return SqlDbType.Money
			Case DATypes.DATypeDateTime
				Return SqlDbType.DateTime
			Case DATypes.DATypeDateTimeOffset
				Throw New SystemException("Value is of unknown data type to SQL Server.")
			Case DATypes.DATypeNChar
				Return SqlDbType.NChar
			Case DATypes.DATypeSByte
				Throw New SystemException("Value is of unknown data type to SQL Server.")
			Case DATypes.DATypeText
				Return SqlDbType.Text
			Case DATypes.DATypeNText
				Return SqlDbType.NText
			Case DATypes.DATypeTimestamp
				Return SqlDbType.Timestamp
			Case DATypes.DATypeUnknown
				Throw New SystemException("Value is of unknown data type to SQL Server.")
			Case Else
				Throw New SystemException("Value is of unknown data type")
		End Select
	End Function
	''' <summary>
	''' Any prefix up to the last dot is removed and the match ignores case. For example
	''' "SqlDbType.NVarChar" becomes "nvarchar" and returns DATypeString. The mapping is not a full
	''' inverse of ConvertDbTypeToSqlDbType: "datetime" always gives DATypeDate and never
	''' DATypeDateTime, and names not listed, such as "varbinary", throw.
	''' </summary>
	Public Overrides Function GetDAType(ByVal NativeDBType As String) As DATypes
		Dim RetType As DATypes
		If NativeDBType.Contains(".") Then
			NativeDBType = NativeDBType.Substring(NativeDBType.LastIndexOf(".") + 1)
		End If
		Select Case NativeDBType.ToLower
			Case "bit"
				RetType = DATypes.DATypeBit
			Case "tinyint"
				RetType = DATypes.DATypeByte
			Case "binary"
				RetType = DATypes.DATypeBytes
			Case "char"
				RetType = DATypes.DATypeChar
			Case "datetime"
				RetType = DATypes.DATypeDate
			Case "decimal"
				RetType = DATypes.DATypeDecimal
			Case "float"
				RetType = DATypes.DATypeDouble
			Case "real"
				RetType = DATypes.DATypeFloat
			Case "uniqueidentifier"
				RetType = DATypes.DATypeGUID
			Case "smallint"
				RetType = DATypes.DATypeInt16
			Case "int"
				RetType = DATypes.DATypeInt32
			Case "bigint"
				RetType = DATypes.DATypeInt64
			Case "variant"
				RetType = DATypes.DATypeObject
			Case "nvarchar"
				RetType = DATypes.DATypeString
			Case "varchar"
				RetType = DATypes.DATypeAnsiString
			Case "money"
				RetType = DATypes.DATypeCurrency
			Case "nchar"
				RetType = DATypes.DATypeNChar
			Case "text"
				RetType = DATypes.DATypeText
			Case "ntext"
				RetType = DATypes.DATypeNText
			Case "timestamp"
				RetType = DATypes.DATypeTimestamp
			Case Else
				Throw New SystemException("Value is of unknown data type")
		End Select
		Return RetType
	End Function
End Class
