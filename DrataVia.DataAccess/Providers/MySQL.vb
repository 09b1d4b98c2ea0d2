' Turns the framework's generic DACommand into a MySqlConnector command and maps type names
' between MySQL, .NET and DATypes. GetCommand hands off to GetNativeCommand, and
' SetCommandProperties copies the text, timeout, type, transaction and parameters from the
' DACommand. For a stored procedure it also queries information_schema through GetConnection, so
' building such a command opens the session connection if it is not open yet. After execution,
' PrepareOutput copies output values back by index, which works because the native parameters
' start in the same order as the DACommand's. The calls share state through config.connManager,
' config.trManager and config.cmdOutput.
Imports MySqlConnector

Namespace Providers
    ''' <summary>
    ''' This provider communicates with a MySQL or MariaDB database (registered as "MySQL" in the
    ''' DrataVia/DAProviders section), through the MySqlConnector client.
    ''' </summary>
    Public Class MySQL
        Inherits Provider.DAProvider

        Public Sub New()
        End Sub

        ''' <summary>
        ''' A new MySqlCommand on every call, with no Connection set; the caller attaches it.
        ''' </summary>
        Public Overrides Function GetNativeCommand(ByRef command As Controls.DACommand, ByRef config As Controls.DAConfiguration) As System.Data.IDbCommand
            Dim cmd As New MySqlCommand()
            Return SetCommandProperties(cmd, command, config)
        End Function

        ''' <summary>
        ''' Gives the same result as GetNativeCommand, a fresh MySqlCommand on each call, so changes
        ''' to one returned command never affect another.
        ''' </summary>
        Public Overrides Function GetCommand(ByRef command As Controls.DACommand, ByRef config As Controls.DAConfiguration) As System.Data.IDbCommand
            Return GetNativeCommand(command, config)
        End Function

        ''' <summary>
        ''' Parameters are added in the order of command.Parameters, which PrepareOutput relies on.
        ''' Names get a leading "@" unless they have one. A parameter of type None keeps no
        ''' MySqlDbType, so the client infers it from the value.
        ''' </summary>
        Private Function SetCommandProperties(ByVal retCommand As MySqlCommand, ByRef command As Controls.DACommand, ByRef config As Controls.DAConfiguration) As System.Data.IDbCommand
            retCommand.CommandText = command.CommandText
            ' A procedure named in SQL Server's brackets ([name]) is called by its name, as the DataMapper does.
            If command.CommandType = CommandType.StoredProcedure Then retCommand.CommandText = System.Text.RegularExpressions.Regex.Replace(command.CommandText, "^\[(.*)\]$", "$1")
            retCommand.CommandTimeout = command.CommandTimeout
            retCommand.CommandType = command.CommandType
            ' MySqlConnector requires a command run inside a transaction to carry it.
            If (config.trManager IsNot Nothing) Then
                ' CType throws InvalidCastException if trManager holds anything other than a
                ' MySqlTransaction, which ends the build before any parameter is added.
                retCommand.Transaction = CType(config.trManager, MySqlTransaction)
            End If

            ' The native parameters are added at indexes 0 to Count-1 in the same order as the
            ' DACommand's, so PrepareOutput can match them by position. For example, "Id" becomes
            ' "@Id", and "@Id" is kept as it is.
            For Index As Integer = 0 To command.Parameters.Count - 1
                Dim source As Controls.DAParameter = command.Parameters.Item(Index)
                Dim param As New MySqlParameter
                If source.ParameterName.StartsWith("@") Then
                    param.ParameterName = source.ParameterName
                Else
                    param.ParameterName = "@" & source.ParameterName
                End If
                param.Direction = source.Direction
                param.Precision = source.Precision
                param.Scale = source.Scale
                param.Size = source.Size
                param.SourceColumn = source.SourceColumn
                param.SourceVersion = source.SourceVersion
                ' Object and Cursor throw in ConvertDbTypeToMySqlDbType, so one such parameter
                ' stops the whole command from being built. None is skipped here because it would
                ' also throw there.
                If source.DbType <> Controls.DATypes.None Then
                    param.MySqlDbType = ConvertDbTypeToMySqlDbType(source.DbType)
                End If
                ' A missing value is sent as SQL NULL rather than leaving the parameter with no
                ' value.
                If source.Value IsNot Nothing Then
                    param.Value = source.Value
                Else
                    param.Value = DBNull.Value
                End If
                retCommand.Parameters.Add(param)
            Next

            ' MariaDB procedures have no parameter defaults: a declared parameter that the command
            ' leaves out is passed as NULL, as the SQL Server procedures' defaults do.
            If retCommand.CommandType = CommandType.StoredProcedure Then
                ' The lookup runs on the session connection and inside the same transaction,
                ' because MySqlConnector rejects a command on a connection with an active
                ' transaction unless it carries that transaction. The filter on DATABASE() means
                ' only procedures in the connection's current schema are found. A name qualified
                ' as "db.proc" matches no SPECIFIC_NAME, so nothing is added for it. The IS NOT
                ' NULL filter drops the unnamed return-value row that stored functions have.
                Using lookup As New MySqlCommand("SELECT PARAMETER_NAME, PARAMETER_MODE FROM information_schema.PARAMETERS WHERE SPECIFIC_SCHEMA = DATABASE() AND SPECIFIC_NAME = @NAME AND PARAMETER_NAME IS NOT NULL", CType(GetConnection(config), MySqlConnection), retCommand.Transaction)
                    lookup.Parameters.AddWithValue("@NAME", retCommand.CommandText)
                    ' The reader is closed when this Using ends, before the outer command can run.
                    ' A MySQL connection allows only one open reader at a time.
                    Using reader As MySqlDataReader = lookup.ExecuteReader()
                        While reader.Read()
                            ' Missing parameters are appended after the caller's, so the caller's
                            ' positions stay unchanged. For example, if a procedure declares (IN
                            ' a, OUT b, IN c) and the command supplies only @a, then @b is added
                            ' as Output and @c as Input, both NULL. PrepareOutput reads only index
                            ' 0.
                            If Not retCommand.Parameters.Contains("@" & reader.GetString(0)) Then
                                Dim missing As MySqlParameter = retCommand.Parameters.AddWithValue("@" & reader.GetString(0), DBNull.Value)
                                ' IN parameters keep the default Input direction; only OUT and
                                ' INOUT change it.
                                If reader.GetString(1) = "OUT" Then missing.Direction = ParameterDirection.Output
                                If reader.GetString(1) = "INOUT" Then missing.Direction = ParameterDirection.InputOutput
                            End If
                        End While
                    End Using
                End Using
            End If

            Return retCommand
        End Function

        ''' <summary>
        ''' Creates and opens the session's connection on first use; later calls return it as is.
        ''' </summary>
        Public Overrides Function GetConnection(ByRef config As Controls.DAConfiguration) As System.Data.IDbConnection
            If (config.connManager Is Nothing) Then
                Dim conn As New MySqlConnection(config.strConnectingString)
                ' A newly constructed connection is closed, so Open always runs here. If Open
                ' throws, connManager stays Nothing and the next call tries again.
                If (conn.State <> ConnectionState.Open) Then conn.Open()
                config.connManager = conn
            End If
            ' Later calls return this object in whatever state it is then, even if it has since
            ' been closed.
            Return config.connManager
        End Function

        Public Overrides Function GetDataAdapter() As System.Data.IDbDataAdapter
            ' The adapter comes back with no commands or connection; the caller assigns them.
            Return New MySqlDataAdapter
        End Function

        ''' <summary>
        ''' Copies back, by position, every parameter that is not Input.
        ''' </summary>
        Public Overrides Sub PrepareOutput(ByVal dbCommand As System.Data.IDbCommand, ByVal command As Controls.DACommand, ByRef configuration As Controls.DAConfiguration)
            ' Values are read from the native command, so this must run after execution.
            ' Parameters that SetCommandProperties appended beyond command.Parameters.Count are
            ' never copied back.
            For Index As Integer = 0 To command.Parameters.Count - 1
                If (command.Parameters.Item(Index).Direction <> ParameterDirection.Input) Then
                    command.Parameters.Item(Index).Value = DirectCast(dbCommand.Parameters(Index), System.Data.IDataParameter).Value
                End If
            Next
            ' The same DACommand instance, now holding the output values, is exposed to the
            ' caller.
            configuration.cmdOutput = command
        End Sub

        ''' <summary>
        ''' Maps MySQL/MariaDB type names (as information_schema gives them) and .NET type names to
        ''' DATypes; anything after the last dot is used, matching ignores case, unknown names throw.
        ''' </summary>
        Public Overrides Function GetDAType(ByVal NativeDBType As String) As Controls.DATypes
            ' For example "System.Int32" becomes "Int32", which maps to Int32 below.
            If (NativeDBType.Contains(".")) Then
                NativeDBType = NativeDBType.Substring(NativeDBType.LastIndexOf(".") + 1)
            End If
            ' "tinyint" and "byte" both give Byte, which ConvertDbTypeToMySqlDbType turns into
            ' UByte. "bit", "bool" and "boolean" all give Boolean.
            Select Case NativeDBType.ToLower()
                Case "bit", "bool", "boolean"
                    Return Controls.DATypes.Boolean
                Case "tinyint", "byte"
                    Return Controls.DATypes.Byte
                Case "sbyte"
                    Return Controls.DATypes.SByte
                Case "binary", "varbinary", "tinyblob", "blob", "mediumblob", "longblob"
                    Return Controls.DATypes.Binary
                Case "char"
                    Return Controls.DATypes.Char
                Case "datetime"
                    Return Controls.DATypes.DateTime
                Case "date"
                    Return Controls.DATypes.Date
                Case "time"
                    Return Controls.DATypes.Time
                Case "timestamp"
                    Return Controls.DATypes.Timestamp
                Case "decimal", "numeric"
                    Return Controls.DATypes.Decimal
                Case "double", "real"
                    Return Controls.DATypes.Double
                Case "float", "single"
                    Return Controls.DATypes.Single
                Case "guid"
                    Return Controls.DATypes.Guid
                Case "smallint", "int16"
                    Return Controls.DATypes.Int16
                Case "mediumint", "int", "integer", "int32"
                    Return Controls.DATypes.Int32
                Case "bigint", "int64"
                    Return Controls.DATypes.Int64
                Case "uint16"
                    Return Controls.DATypes.UInt16
                Case "uint32"
                    Return Controls.DATypes.UInt32
                Case "uint64"
                    Return Controls.DATypes.UInt64
                Case "varchar", "string"
                    Return Controls.DATypes.Varchar
                Case "tinytext", "text"
                    Return Controls.DATypes.Text
                Case "mediumtext", "longtext"
                    Return Controls.DATypes.NText
                Case "object"
                    Return Controls.DATypes.Object
                Case Else
                    ' A DATypes name (ProcedureParams.ParamType as text, e.g. "DAVarChar") maps to itself.
                    Dim named As Controls.DATypes
                    ' Matching ignores case, so "nvarchar", which has no entry above, parses to
                    ' DATypes.NVarchar. Enum.TryParse also accepts a numeric string, such as "5",
                    ' even if it is not a defined member.
                    If [Enum].TryParse(NativeDBType, True, named) Then Return named
                    ' Any name that matches neither the list nor a DATypes member ends up here.
                    Throw New SystemException("Value is of unknown data type")
            End Select
        End Function

        ''' <summary>
        ''' MySQL has no variant or cursor parameters; Object and Cursor throw.
        ''' </summary>
        Public Shared Function ConvertDbTypeToMySqlDbType(ByVal type As Controls.DATypes) As MySqlDbType
            ' MySqlDbType.Byte is signed, so DATypes.Byte goes to UByte and SByte goes to Byte.
            ' The N string types share their non-N targets, and Decimal, Currency and VarNumeric
            ' all become NewDecimal. None reaches Case Else and throws, which is why
            ' SetCommandProperties checks for it first.
            Select Case type
                Case Controls.DATypes.Boolean
                    Return MySqlDbType.Bool
                Case Controls.DATypes.Byte
                    Return MySqlDbType.UByte
                Case Controls.DATypes.SByte
                    Return MySqlDbType.Byte
                Case Controls.DATypes.Binary
                    Return MySqlDbType.VarBinary
                Case Controls.DATypes.Char, Controls.DATypes.NChar
                    Return MySqlDbType.String
                Case Controls.DATypes.DateTime
                    Return MySqlDbType.DateTime
                Case Controls.DATypes.Date
                    Return MySqlDbType.Date
                Case Controls.DATypes.Time
                    Return MySqlDbType.Time
                Case Controls.DATypes.Timestamp
                    Return MySqlDbType.Timestamp
                Case Controls.DATypes.Decimal, Controls.DATypes.Currency, Controls.DATypes.VarNumeric
                    Return MySqlDbType.NewDecimal
                Case Controls.DATypes.Double
                    Return MySqlDbType.Double
                Case Controls.DATypes.Single
                    Return MySqlDbType.Float
                Case Controls.DATypes.Guid
                    Return MySqlDbType.Guid
                Case Controls.DATypes.Int16
                    Return MySqlDbType.Int16
                Case Controls.DATypes.Int32
                    Return MySqlDbType.Int32
                Case Controls.DATypes.Int64
                    Return MySqlDbType.Int64
                Case Controls.DATypes.UInt16
                    Return MySqlDbType.UInt16
                Case Controls.DATypes.UInt32
                    Return MySqlDbType.UInt32
                Case Controls.DATypes.UInt64
                    Return MySqlDbType.UInt64
                Case Controls.DATypes.Varchar, Controls.DATypes.NVarchar
                    Return MySqlDbType.VarChar
                Case Controls.DATypes.Text
                    Return MySqlDbType.Text
                Case Controls.DATypes.NText
                    Return MySqlDbType.LongText
                ' Object and Cursor get their own message, so the error tells them apart from
                ' values outside the listed cases.
                Case Controls.DATypes.Object, Controls.DATypes.Cursor
                    Throw New SystemException("Value is of unknown data type to MySQL.")
                Case Else
                    Throw New SystemException("Value is of unknown data type")
            End Select
        End Function
    End Class

End Namespace
