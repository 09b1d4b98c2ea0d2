' Adapts the provider-neutral data access layer to SQL Server through SqlClient. GetConnection
' returns an open SqlConnection and caches it in the DAConfiguration passed by reference.
' GetCommand builds a SqlCommand, copying text, timeout, type, transaction and parameters from the
' DACommand. After the command has run, PrepareOutput copies non-input parameter values back into
' the DACommand by position and stores it in the configuration. GetDAType and
' ConvertDbTypeToSqlDbType translate between native type names, DATypes and SqlDbType.
Imports System.Data.SqlClient

Namespace Providers
    ''' <summary>
    ''' This provider communicates with a SQL Server database.
    ''' </summary>
    Public Class SQLServer
        Inherits Provider.DAProvider

        ''' <summary>
        ''' Initializes a new instance of the <see cref="SQLServer"/> class.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Sets the native command.
        ''' </summary>
        ''' <param name="command">The Framework command object that will be translated into a Native command object by this method.</param>
        ''' <param name="config">The Framework configuration object.</param>
        ''' <returns></returns>
        Public Overrides Function GetNativeCommand(ByRef command As Controls.DACommand, ByRef config As Controls.DAConfiguration) As System.Data.IDbCommand
            ' SetCommandProperties fills this fresh command and returns the same instance, typed
            ' as IDbCommand.
            Dim cmd As New SqlCommand()
            Return SetCommandProperties(cmd, command, config)
        End Function

        ''' <summary>
        ''' Gets the command.
        ''' </summary>
        ''' <param name="command">The Framework command object that will be translated into a Native command object by this method.</param>
        ''' <param name="config">The Framework configuration object.</param>
        ''' <returns></returns>
        Public Overrides Function GetCommand(ByRef command As Controls.DACommand, ByRef config As Controls.DAConfiguration) As System.Data.IDbCommand
            ' Both entry points produce identical commands for this provider.
            Return GetNativeCommand(command, config)
        End Function
        ''' <summary>
        ''' Sets the command properties.
        ''' </summary>
        ''' <param name="retCommand">The ret command.</param>
        ''' <param name="command">The command.</param>
        ''' <param name="config">The configuration.</param>
        ''' <returns></returns>
        Private Function SetCommandProperties(ByVal retCommand As System.Data.IDbCommand, ByRef command As Controls.DACommand, ByRef config As Controls.DAConfiguration) As System.Data.IDbCommand

            Dim DParam As SqlParameter = Nothing

            retCommand.CommandText = command.CommandText
            retCommand.CommandTimeout = command.CommandTimeout
            retCommand.CommandType = command.CommandType
            ' The transaction is attached only when the configuration holds one. CType requires it
            ' to be a SqlTransaction, so a transaction from another provider raises
            ' InvalidCastException.
            If (config.trManager IsNot Nothing) Then
                retCommand.Transaction = CType(config.trManager, SqlTransaction)
            End If

            Dim Index As Integer
            ' Parameters are added in source order, so index N of the native command matches index
            ' N of command.Parameters, and PrepareOutput depends on this. An empty collection runs
            ' no iterations, because the range is 0 To -1.
            For Index = 0 To command.Parameters.Count - 1
                DParam = New SqlParameter
                ' SQL Server parameter names carry an @ prefix: "Id" becomes "@Id", while "@Id" is
                ' kept unchanged.
                If (command.Parameters.Item(Index).ParameterName.StartsWith("@")) Then
                    DParam.ParameterName = command.Parameters.Item(Index).ParameterName
                Else
                    DParam.ParameterName = "@" & command.Parameters.Item(Index).ParameterName
                End If

                DParam.Direction = command.Parameters.Item(Index).Direction

                DParam.Precision = command.Parameters.Item(Index).Precision
                DParam.Scale = command.Parameters.Item(Index).Scale
                DParam.Size = command.Parameters.Item(Index).Size
                DParam.SourceColumn = command.Parameters.Item(Index).SourceColumn
                DParam.SourceVersion = command.Parameters.Item(Index).SourceVersion
                ' The parameter's DbType goes through ConvertDbTypeToSqlDbType, so an unsupported
                ' type throws here and stops the command from being built.
                DParam.SqlDbType = ConvertDbTypeToSqlDbType(command.Parameters.Item(Index).DbType)
                ' A Nothing value is replaced with DBNull.Value, so the parameter is sent as SQL
                ' NULL rather than treated as missing.
                If (command.Parameters.Item(Index).Value IsNot Nothing) Then
                    DParam.Value = command.Parameters.Item(Index).Value
                Else
                    DParam.Value = DBNull.Value
                End If

                retCommand.Parameters.Add(DParam)
            Next

            Return retCommand
        End Function

        ''' <summary>
        ''' Gets the connection.
        ''' </summary>
        ''' <param name="config">The configuration.</param>
        ''' <returns></returns>
        Public Overrides Function GetConnection(ByRef config As Controls.DAConfiguration) As System.Data.IDbConnection
            ' The connection is created and opened only once per configuration. Because
            ' DAConfiguration is a structure passed ByRef, storing the connection in connManager
            ' updates the caller's copy, and later calls with that configuration return the cached
            ' connection.
            If (config.connManager Is Nothing) Then
                Dim conn As New SqlConnection(config.strConnectingString)
                ' A newly constructed SqlConnection is closed, so Open runs here. If Open throws,
                ' connManager stays Nothing and the next call tries again.
                If (conn.State <> ConnectionState.Open) Then conn.Open()
                config.connManager = conn
                If (config.connManager Is Nothing) Then
                    Throw New Exception("Failed to get Connection object.")
                End If
            End If

            Return config.connManager
        End Function
        ''' <summary>
        ''' Gets the data adapter.
        ''' </summary>
        ''' <returns></returns>
        Public Overrides Function GetDataAdapter() As System.Data.IDbDataAdapter
            ' Each call returns a new adapter with no commands or connection attached.
            Return (New SqlDataAdapter)
        End Function
        ''' <summary>
        ''' Prepares the output.
        ''' </summary>
        ''' <param name="dbCommand">The DB command.</param>
        ''' <param name="command">The command.</param>
        ''' <param name="configuration">The configuration.</param>
        Public Overrides Sub PrepareOutput(ByVal dbCommand As System.Data.IDbCommand, ByVal command As Controls.DACommand, ByRef configuration As Controls.DAConfiguration)
            ' Output, InputOutput and ReturnValue values are read back by position from dbCommand.
            ' It must be the command built from this same DACommand so the indexes line up. Input
            ' parameters keep their original values.
            Dim Index As Integer = 0
            For Index = 0 To command.Parameters.Count - 1
                If (command.Parameters.Item(Index).Direction <> ParameterDirection.Input) Then
                    command.Parameters.Item(Index).Value = DirectCast(dbCommand.Parameters(Index), System.Data.IDataParameter).Value
                End If
            Next Index
            ' Since configuration is passed ByRef, the caller's DAConfiguration receives the
            ' updated command in cmdOutput.
            configuration.cmdOutput = command
        End Sub

        ''' <summary>
        ''' Gets the DA data type.
        ''' </summary>
        ''' <param name="NativeDBType">Native type name of the DB.</param>
        ''' <returns></returns>
        Public Overrides Function GetDAType(ByVal NativeDBType As String) As Controls.DATypes
            ' Qualified names are cut after the last dot. For example, "System.Int32" becomes
            ' "Int32", which lowercases to "int32" and maps to Int32. A Nothing argument throws
            ' NullReferenceException here.
            If (NativeDBType.Contains(".")) Then
                NativeDBType = NativeDBType.Substring(NativeDBType.LastIndexOf(".") + 1)
            End If
            ' Matching is case-insensitive and accepts both SQL Server type names and .NET type
            ' names. Any other name throws SystemException.
            Select Case NativeDBType.ToLower()
                Case "bit", "boolean"
                    Return Controls.DATypes.Boolean
                Case "tinyint", "byte"
                    Return Controls.DATypes.Byte
                Case "binary"
                    Return Controls.DATypes.Binary
                Case "char"
                    Return Controls.DATypes.Char
                Case "datetime"
                    Return Controls.DATypes.DateTime
                Case "decimal"
                    Return Controls.DATypes.Decimal
                Case "float", "double"
                    Return Controls.DATypes.Double
                Case "real", "single"
                    Return Controls.DATypes.Single
                Case "uniqueidentifier", "guid"
                    Return Controls.DATypes.Guid
                Case "smallint", "int16"
                    Return Controls.DATypes.Int16
                Case "int", "int32"
                    Return Controls.DATypes.Int32
                Case "bigint", "int64"
                    Return Controls.DATypes.Int64
                Case "variant", "object"
                    Return Controls.DATypes.Object
                Case "nvarchar"
                    Return Controls.DATypes.NVarchar
                Case "varchar"
                    Return Controls.DATypes.Varchar
                Case "money", "currency"
                    Return Controls.DATypes.Currency
                Case "date"
                    Return Controls.DATypes.Date
                Case "nchar"
                    Return Controls.DATypes.NChar
                Case "text"
                    Return Controls.DATypes.Text
                Case "ntext"
                    Return Controls.DATypes.NText
                Case "timestamp"
                    Return Controls.DATypes.Timestamp
                Case Else
                    Throw New SystemException("Value is of unknown data type")
            End Select
        End Function

        ''' <summary>
        ''' Converts the type of the db.
        ''' </summary>
        ''' <param name="type">The type.</param>
        ''' <returns></returns>
        Public Shared Function ConvertDbTypeToSqlDbType(ByVal type As Controls.DATypes) As SqlDbType
            ' Several mappings are not one-to-one: Double goes to Float, Single to Real, Object to
            ' Variant and Currency to Money. Date goes to DateTime, the same SqlDbType used for
            ' DateTime.
            Select Case type
                Case Controls.DATypes.Boolean
                    Return SqlDbType.Bit
                Case Controls.DATypes.Byte
                    Return SqlDbType.TinyInt
                Case Controls.DATypes.Binary
                    Return SqlDbType.Binary
                Case Controls.DATypes.Char
                    Return SqlDbType.Char
                Case Controls.DATypes.DateTime
                    Return SqlDbType.DateTime
                Case Controls.DATypes.Decimal
                    Return SqlDbType.Decimal
                Case Controls.DATypes.Double
                    Return SqlDbType.Float
                Case Controls.DATypes.Single
                    Return SqlDbType.Real
                Case Controls.DATypes.Guid
                    Return SqlDbType.UniqueIdentifier
                Case Controls.DATypes.Int16
                    Return SqlDbType.SmallInt
                Case Controls.DATypes.Int32
                    Return SqlDbType.Int
                Case Controls.DATypes.Int64
                    Return SqlDbType.BigInt
                Case Controls.DATypes.Object
                    Return SqlDbType.Variant
                Case Controls.DATypes.NVarchar
                    Return SqlDbType.NVarChar
                ' Time, the unsigned integer types, SByte, VarNumeric and Cursor have no SqlDbType
                ' counterpart here, so each throws SystemException.
                Case Controls.DATypes.Time
                    Throw New SystemException("Value is of unknown data type to SQL Server.")
                Case Controls.DATypes.UInt16
                    Throw New SystemException("Value is of unknown data type to SQL Server.")
                Case Controls.DATypes.UInt32
                    Throw New SystemException("Value is of unknown data type to SQL Server.")
                Case Controls.DATypes.UInt64
                    Throw New SystemException("Value is of unknown data type to SQL Server.")
                Case Controls.DATypes.Varchar
                    Return SqlDbType.VarChar
                Case Controls.DATypes.Currency
                    Return SqlDbType.Money
                Case Controls.DATypes.Date
                    Return SqlDbType.DateTime
                Case Controls.DATypes.SByte
                    Throw New SystemException("Value is of unknown data type to SQL Server.")
                Case Controls.DATypes.NChar
                    Return SqlDbType.NChar
                Case Controls.DATypes.VarNumeric
                    Throw New SystemException("Value is of unknown data type to SQL Server.")
                Case Controls.DATypes.Text
                    Return SqlDbType.Text
                Case Controls.DATypes.NText
                    Return SqlDbType.NText
                Case Controls.DATypes.Timestamp
                    Return SqlDbType.Timestamp
                Case Controls.DATypes.Cursor
                    Throw New SystemException("Value is of unknown data type to SQL Server.")
                ' Any DATypes value not listed above also throws, with the more general message.
                Case Else
                    Throw New SystemException("Value is of unknown data type")
            End Select


        End Function
    End Class

    ''' <summary>
    ''' Adds no members beyond a parameterless constructor, so it behaves exactly like SQLServer.
    ''' </summary>
    Public Class SQLServer2005

        Inherits SQLServer


        ''' <summary>
        ''' A public parameterless constructor is needed for creation from a configured type name,
        ''' which is how InstantiateProviders builds providers.
        ''' </summary>
        Public Sub New()

            MyBase.New()

        End Sub

    End Class

End Namespace
