' Builds Oracle managed-driver commands, connections and adapters from the provider-neutral
' DACommand and DAConfiguration, and maps types in both directions. GetNativeCommand and
' GetCommand both pass through SetCommandProperties, which copies each parameter, strips a leading
' "@", swaps "" for " " on character types and, for stored procedures with ReturnCursor set,
' appends an output ref cursor named "Cur". After execution, PrepareOutput copies non-input values
' back by position, unwrapping Oracle types through UnBoxOracleType and turning " " back into "".
' GetConnection creates and opens one connection and caches it on the configuration.
' ConvertDbTypeToOracleDbType and GetDAType translate between DATypes and Oracle type names.
Imports System.Data
Imports System.Configuration
Imports DrataVia.Providers.DAControls
Imports System.Data.SqlClient
Imports Oracle.ManagedDataAccess.Types
Imports Oracle.ManagedDataAccess.Client


<Obsolete("This class is obsolete.Use DataMapper instead.")> Public Class ODPProvider
    Inherits DrataVia.Providers.DataAccessProvider

    ''' <summary>
    ''' Forces ReturnCursor on the caller's DACommand, so every stored-procedure command built here
    ''' gets the trailing "Cur" output parameter. BindByName makes the driver match parameters by
    ''' name rather than position, so the appended cursor and the "@"-stripped names are bound by
    ''' their names.
    ''' </summary>
    <Obsolete("This method is obsolete.Use DataMapper instead.")> Public Overrides Function GetNativeCommand(ByRef Command As DrataVia.Providers.DAControls.DACommand, ByRef Config As DrataVia.Providers.DAControls.DAConfiguration) As System.Data.IDbCommand
        'set up cursor output to handle return types if possible
        Command.ReturnCursor = True
        Dim RetCommand As Oracle.ManagedDataAccess.Client.OracleCommand = New Oracle.ManagedDataAccess.Client.OracleCommand
        RetCommand.BindByName = True
        Return SetCommandProperties(RetCommand, Command, Config)
    End Function
    ''' <summary>
    ''' Does not touch ReturnCursor, so the "Cur" cursor is added only if the caller already set it
    ''' and the command is a stored procedure.
    ''' </summary>
    <Obsolete("This method is obsolete.Use DataMapper instead.")> Public Overrides Function GetCommand(ByRef Command As DrataVia.Providers.DAControls.DACommand, ByRef Config As DrataVia.Providers.DAControls.DAConfiguration) As System.Data.IDbCommand
        Dim RetCommand As DBOracleODPCommand = New DBOracleODPCommand
        Return SetCommandProperties(RetCommand, Command, Config)
    End Function

    ''' <summary>
    ''' Typed as IDbCommand so that both command kinds share this code; parameters are added through
    ''' the interface. An empty parameter collection yields a command with no parameters apart from
    ''' the optional cursor.
    ''' </summary>
    Private Function SetCommandProperties(ByVal RetCommand As System.Data.IDbCommand, ByRef Command As DrataVia.Providers.DAControls.DACommand, ByRef Config As DrataVia.Providers.DAControls.DAConfiguration) As System.Data.IDbCommand
        Dim NewParam As Oracle.ManagedDataAccess.Client.OracleParameter = Nothing

        RetCommand.CommandText = Command.CommandText
        RetCommand.CommandTimeout = Command.CommandTimeout
        RetCommand.CommandType = Command.CommandType
        For CountParameters As Integer = 0 To Command.Parameters.Count - 1

            NewParam = New Oracle.ManagedDataAccess.Client.OracleParameter

            ' Only one leading "@" is removed, so "@Id" becomes "Id" and "@@Id" becomes "@Id".
            If Command.Parameters.Item(CountParameters).ParameterName.StartsWith("@") Then  'This allows using the sql server-ee "@" parameters.
                NewParam.ParameterName = Command.Parameters.Item(CountParameters).ParameterName.Substring(1)
            Else
                NewParam.ParameterName = Command.Parameters.Item(CountParameters).ParameterName
            End If

            ' Direction, precision, scale, size and source mapping are copied unchanged; only the
            ' name, type and value are adjusted.
            NewParam.Direction = Command.Parameters.Item(CountParameters).Direction
            NewParam.Precision = Command.Parameters.Item(CountParameters).Precision
            NewParam.Scale = Command.Parameters.Item(CountParameters).Scale
            NewParam.Size = Command.Parameters.Item(CountParameters).Size
            NewParam.SourceColumn = Command.Parameters.Item(CountParameters).SourceColumn
            NewParam.SourceVersion = Command.Parameters.Item(CountParameters).SourceVersion

            'Convert text datatypes to " " if they are set to "", oracle treats "" as null. this is a patch, not perpetual.
            If Command.Parameters.Item(CountParameters).DbType = DATypes.balVarChar OrElse Command.Parameters.Item(CountParameters).DbType = DATypes.balChar OrElse Command.Parameters.Item(CountParameters).DbType = DATypes.balNativeOracleChar OrElse Command.Parameters.Item(CountParameters).DbType = DATypes.balNativeOracleNChar Then
                If "".Equals(Command.Parameters.Item(CountParameters).Value) Then
                    ' Only a real "" string is swapped; Nothing and DBNull are sent as null. The
                    ' value is written back into the caller's DACommand, which keeps " " afterwards.
                    Command.Parameters.Item(CountParameters).Value = " "
                End If
            End If

            ' An unlisted DATypes value throws here, abandoning the whole build; RetCommand is
            ' then never returned.
            NewParam.OracleDbType = ConvertDbTypeToOracleDbType(Command.Parameters.Item(CountParameters).DbType)

            ' Blob and Clob parameters that are not input are sent as DBNull, whatever value the
            ' caller set. So are parameters whose value is Nothing.
            If Not Command.Parameters.Item(CountParameters).Value Is Nothing AndAlso (NewParam.Direction = ParameterDirection.Input OrElse (NewParam.OracleDbType <> Oracle.ManagedDataAccess.Client.OracleDbType.Blob AndAlso NewParam.OracleDbType <> OracleDbType.Clob)) Then
                ' Reached for every input parameter with a value, and for output or return
                ' parameters whose type is neither Blob nor Clob, so those carry their initial
                ' value into the call.
                NewParam.Value = Command.Parameters.Item(CountParameters).Value
                ' A character parameter with no positive size takes the length of its value; for
                ' example a Varchar2 holding "abc" with Size 0 gets Size 3, and a swapped " " gets
                ' Size 1. A DBNull value gives a string of length 0, leaving Size at 0.
                If (NewParam.OracleDbType = OracleDbType.Char Or NewParam.OracleDbType = OracleDbType.NChar Or NewParam.OracleDbType = OracleDbType.Varchar2 Or NewParam.OracleDbType = OracleDbType.NVarchar2) AndAlso NewParam.Size < 1 Then
                    NewParam.Size = NewParam.Value.ToString.Length
                End If
            Else
                ' DBNull.Value rather than Nothing, so the driver sends SQL NULL.
                NewParam.Value = DBNull.Value
            End If

            ' Parameters are added in the caller's order, so index idx here matches index idx in
            ' Command.Parameters; PrepareOutput relies on that alignment.
            RetCommand.Parameters.Add(NewParam)
        Next

        'add cursor param if necessary
        If Command.ReturnCursor = True AndAlso Command.CommandType = CommandType.StoredProcedure Then
            ' Appended after every caller parameter, so it never shifts the indices PrepareOutput
            ' reads, and it is bound under the name "Cur".
            RetCommand.Parameters.Add(New Oracle.ManagedDataAccess.Client.OracleParameter("Cur", OracleDbType.RefCursor))
            RetCommand.Parameters.Item("Cur").Direction = ParameterDirection.Output
        End If

        Return RetCommand

    End Function


    ''' <summary>
    ''' The connection is created and opened only when connManager is empty; later calls return the
    ''' cached object without checking its state. If Open throws, connManager already holds the
    ''' unopened connection, and later calls return it as is.
    ''' </summary>
    <Obsolete("This method is obsolete.Use DataMapper instead.")> Public Overrides Function GetConnection(ByRef Config As DrataVia.Providers.DAControls.DAConfiguration) As System.Data.IDbConnection
        If Config.connManager Is Nothing Then
            Config.connManager = New Oracle.ManagedDataAccess.Client.OracleConnection(Config.strConnectingString)
            ' A freshly constructed connection starts closed, so this branch opens it on the first
            ' call.
            If Config.connManager.State <> ConnectionState.Open Then
                Config.connManager.Open()                                                            'open the connection 
            End If
            If Config.connManager Is Nothing Then
                Throw New System.Exception("Failed to get Connection object.")
            End If
        End If
        'Return DB Connection
        Return Config.connManager
    End Function
    ''' <summary>
    ''' Returns a new adapter with no commands attached on each call; the caller must assign them.
    ''' </summary>
    <Obsolete("This method is obsolete.Use DataMapper instead.")> Public Overrides Function GetDataAdapter() As System.Data.IDbDataAdapter

        Dim Adapter As New Oracle.ManagedDataAccess.Client.OracleDataAdapter
        Return Adapter

    End Function
    ''' <summary>
    ''' Expects DBCommand to have been built by SetCommandProperties from this same Command and then
    ''' executed, so that positions line up. The loop runs over the caller's count, so the trailing
    ''' "Cur" parameter is never visited.
    ''' </summary>
    <Obsolete("This method is obsolete.Use DataMapper instead.")> Public Overrides Sub PrepareOutput(ByVal DBCommand As IDbCommand, ByVal Command As DrataVia.Providers.DAControls.DACommand, ByRef Configuration As DrataVia.Providers.DAControls.DAConfiguration)
        Dim idx As Integer = 0

        For idx = 0 To Command.Parameters.Count - 1
            If Command.Parameters(idx).Direction <> ParameterDirection.Input Then
                ' The unwrapped value is also written back into the driver parameter, so later
                ' readers of DBCommand see plain CLR values.
                DBCommand.Parameters.Item(idx).Value = UnBoxOracleType(DBCommand.Parameters.Item(idx).Value)
                Select Case Command.Parameters(idx).DbType
                    Case DATypes.balChar, DATypes.balVarChar, DATypes.balNativeOracleChar, DATypes.balNativeOracleNChar
                        ' Reverses the input swap: an output of " " comes back as "", so a genuine
                        ' single-space result is also returned as "". The IsDBNull test comes
                        ' first so that a DBNull value never reaches the string comparison.
                        If Not IsDBNull(DBCommand.Parameters.Item(idx).Value) AndAlso DBCommand.Parameters.Item(idx).Value = " " Then
                            Command.Parameters(idx).Value = ""
                        Else
                            Command.Parameters(idx).Value = DBCommand.Parameters.Item(idx).Value
                        End If
                    Case Else
                        Command.Parameters(idx).Value = DBCommand.Parameters.Item(idx).Value
                End Select

            End If
        Next
        ' Stored even when no parameter was output, giving callers one place to read results.
        Configuration.cmdOutput = Command
    End Sub

    ''' <summary>
    ''' Matches on the runtime type's full name. A null Oracle value becomes Nothing, not DBNull.
    ''' Types not listed, including OracleClob and values that are already CLR types, are returned
    ''' unchanged.
    ''' </summary>
    Private Function UnBoxOracleType(ByVal oracleType As Object) As Object

        If oracleType Is Nothing Then
            Return Nothing
        End If
        Select Case oracleType.GetType.ToString
            Case GetType(Oracle.ManagedDataAccess.Types.OracleString).ToString
                If DirectCast(oracleType, Oracle.ManagedDataAccess.Types.OracleString).IsNull Then
                    Return Nothing
                Else
                    Return CType(oracleType, Oracle.ManagedDataAccess.Types.OracleString).Value
                End If
            Case GetType(Oracle.ManagedDataAccess.Types.OracleDecimal).ToString
                If DirectCast(oracleType, Oracle.ManagedDataAccess.Types.OracleDecimal).IsNull Then
                    Return Nothing
                Else
                    Return CType(oracleType, Oracle.ManagedDataAccess.Types.OracleDecimal).Value
                End If
            Case GetType(Oracle.ManagedDataAccess.Types.OracleBinary).ToString
                If DirectCast(oracleType, Oracle.ManagedDataAccess.Types.OracleBinary).IsNull Then
                    Return Nothing
                Else
                    Return CType(oracleType, Oracle.ManagedDataAccess.Types.OracleBinary).Value
                End If
            Case GetType(Oracle.ManagedDataAccess.Types.OracleBlob).ToString
                ' Blob is tested with IsEmpty rather than IsNull, so a zero-length LOB also comes
                ' back as Nothing.
                If DirectCast(oracleType, Oracle.ManagedDataAccess.Types.OracleBlob).IsEmpty Then
                    Return Nothing
                Else
                    ' Value returns the whole LOB content as a byte array.
                    Return CType(oracleType, Oracle.ManagedDataAccess.Types.OracleBlob).Value
                End If
            Case GetType(Oracle.ManagedDataAccess.Types.OracleDate).ToString
                If DirectCast(oracleType, Oracle.ManagedDataAccess.Types.OracleDate).IsNull Then
                    Return Nothing
                Else
                    Return DirectCast(oracleType, Oracle.ManagedDataAccess.Types.OracleDate).Value
                End If
            Case GetType(Oracle.ManagedDataAccess.Types.OracleTimeStamp).ToString
                If DirectCast(oracleType, Oracle.ManagedDataAccess.Types.OracleTimeStamp).IsNull Then
                    Return Nothing
                Else
                    Return DirectCast(oracleType, Oracle.ManagedDataAccess.Types.OracleTimeStamp).Value
                End If
            Case Else
                Return oracleType
        End Select


    End Function

    ''' <summary>
    ''' Shared so that other code can map types without an instance. The mapping is many-to-one:
    ''' balChar, balNVarChar and balVarChar become Varchar2; balDate, balSmallDate and balDateTime
    ''' become Date; balText and balNText become Clob; balMoney and balReal become Double. Any other
    ''' value throws.
    ''' </summary>
    <Obsolete("This method is obsolete.Use DataMapper instead.")> Public Shared Function ConvertDbTypeToOracleDbType(ByVal type As DATypes) As Oracle.ManagedDataAccess.Client.OracleDbType

        Select Case type
            Case DATypes.balBigInt
                Return OracleDbType.Int64
            Case DATypes.balBinary
                Return OracleDbType.Byte
            Case DATypes.balVarBinary
                Return OracleDbType.Raw
            Case DATypes.balNativeOracleChar
                Return OracleDbType.Char
            Case DATypes.balDate
                Return OracleDbType.Date
            Case DATypes.balNumeric
                Return OracleDbType.Decimal
            Case DATypes.balDouble
                Return OracleDbType.Double
            Case DATypes.balFloat
                Return OracleDbType.Single
            Case DATypes.balNVarChar
                Return OracleDbType.Varchar2
            Case DATypes.balNum16
                Return OracleDbType.Int16
            Case DATypes.balNum32
                Return OracleDbType.Int32
            Case DATypes.balNumMax
                Return OracleDbType.Int64
            Case DATypes.balImage
                Return OracleDbType.Blob
            Case DATypes.balChar
                Return OracleDbType.Varchar2
            Case DATypes.balSmallDate
                Return OracleDbType.Date
            Case DATypes.balNative16
                Return OracleDbType.Int16
            Case DATypes.balNative32
                Return OracleDbType.Int32
            Case DATypes.balNative
                Return OracleDbType.Int64
            Case DATypes.balVarChar
                Return OracleDbType.Varchar2
            Case DATypes.balMoney
                Return OracleDbType.Double
            Case DATypes.balDateTime
                Return OracleDbType.Date
            Case DATypes.balTinyInt
                Return OracleDbType.Byte
            Case DATypes.balNativeOracleNChar
                Return OracleDbType.NChar
            Case DATypes.balReal
                Return OracleDbType.Double
            Case DATypes.balText
                Return OracleDbType.Clob
            Case DATypes.balNText
                Return OracleDbType.Clob
            Case DATypes.balTimeStamp
                Return OracleDbType.TimeStamp
            Case DATypes.balReader
                Return OracleDbType.RefCursor
            Case Else
                Throw New System.SystemException("ConvertDbTypeToOracleType - Value is of unknown data type")
        End Select

    End Function

    ''' <summary>
    ''' Maps a native type name back to DATypes, but not as an exact inverse of
    ''' ConvertDbTypeToOracleDbType. For example "char" gives balNativeOracleChar and then Char,
    ''' while "datetime" gives balDate and then Date.
    ''' </summary>
    <Obsolete("This method is obsolete.Use DataMapper instead.")> Public Overrides Function GetDAType(ByVal NativeDBType As String) As DATypes
        ' Returns the DACONTROLS data type, based on the database data type.

        If NativeDBType.Contains(".") = True Then
            'The dbtype grabbed from the procedure.... may include more info. example scott.emprow.Need to strip out scott.
            NativeDBType = NativeDBType.Substring(NativeDBType.LastIndexOf(".") + 1)
        End If

        ' Lower-casing makes the match case-insensitive, so "VARCHAR2" and "varchar2" both give
        ' balVarChar. "[sbyte]" matches only that literal text, brackets included. After
        ' stripping, "scott.emprow" becomes "emprow", which is not listed and reaches the
        ' exception below.
        Select Case NativeDBType.ToLower
            Case "byte"
                Return DATypes.balBinary
            Case "raw"
                Return DATypes.balVarBinary
            Case "char"
                Return DATypes.balNativeOracleChar
            Case "datetime"
                Return DATypes.balDate
            Case "number"
                Return DATypes.balNumeric
            Case "double"
                Return DATypes.balDouble
            Case "float"
                Return DATypes.balFloat
            Case "varchar"
                Return DATypes.balVarChar
            Case "varchar2"
                Return DATypes.balVarChar

            Case "int16"
                Return DATypes.balNum16
            Case "int32"
                Return DATypes.balNum32
            Case "int"
                Return DATypes.balNum32
            Case "integer"
                Return DATypes.balNum32

            Case "blob"
                Return DATypes.balImage    '!!!!!!!!!!!!! balImage may not really work here. 
            Case "uint16"
                Return DATypes.balNative16
            Case "uint32"
                Return DATypes.balNative32
            Case "[sbyte]"
                Return DATypes.balTinyInt
            Case "nchar"
                Return DATypes.balNativeOracleNChar
            Case "clob"
                Return DATypes.balText    '!!!!!!!!!!!!! balText may not really work here. 
            Case "cursor"
                Return DATypes.balReader
            Case "ref cursor"
                Return DATypes.balReader

            ' The message carries the name after any prefix has been stripped, not the value
            ' originally passed in.
            Case Else
                Throw New System.SystemException("Value is of unknown data type [" & NativeDBType & "]")
        End Select

    End Function
End Class
