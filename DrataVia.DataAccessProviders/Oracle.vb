' Compiled only for .NET Framework builds, this code adapts the DataAccessProvider base to the
' System.Data.OracleClient driver. Oracle turns a provider-neutral DACommand into an Oracle
' command. GetCommand wraps the result in DBOracleCommand, while GetNativeCommand returns a bare
' OracleCommand and forces a trailing cursor output parameter; both share SetCommandProperties for
' parameter mapping. DBOracleCommand forwards the IDbCommand members to an inner OracleCommand,
' but before each execute it turns non-null input CLOB parameters into temporary LOBs. After
' execution PrepareOutput copies output values back to the DACommand by position and undoes the
' empty-string-to-space substitution made while binding.
#If NETFRAMEWORK = 1 Then
Imports System.Reflection.Emit
Imports System.Data.OracleClient
Imports DrataVia.Providers.DAControls
''' <summary>
''' Each IDbCommand member forwards to one inner OracleCommand, so a caller holding only IDbCommand
''' still gets the LOB preparation done in PrepareParameters.
''' </summary>
Public Class DBOracleCommand
    Implements IDbCommand
    ''' <summary>
    ''' Created with the wrapper and owned by it; every property below reads and writes this object
    ''' directly, so state set through either view is the same state.
    ''' </summary>
    Private _OracleCommand As OracleCommand = New OracleCommand
    Sub Cancel() Implements IDbCommand.Cancel
        _OracleCommand.Cancel()
    End Sub
    Public Property CommandText() As String Implements IDbCommand.CommandText
        Get
            Return _OracleCommand.CommandText
        End Get
        Set(ByVal Value As String)
            _OracleCommand.CommandText = Value
        End Set
    End Property
    Public Property CommandTimeout() As Integer Implements IDbCommand.CommandTimeout
        Get
            Return 0
        End Get
        Set(ByVal Value As Integer)
        End Set
    End Property
    Property CommandType() As CommandType Implements IDbCommand.CommandType
        Get
            Return _OracleCommand.CommandType
        End Get
        Set(ByVal Value As CommandType)
            _OracleCommand.CommandType = Value
        End Set
    End Property
    Property Connection() As IDbConnection Implements IDbCommand.Connection
        Get
            Return _OracleCommand.Connection
        End Get
        Set(ByVal Value As IDbConnection)
            ' A connection that is not an OracleConnection fails this cast, so the wrapper needs a
            ' connection like the one GetConnection creates.
            _OracleCommand.Connection = CType(Value, OracleConnection)
        End Set
    End Property
    Function CreateParameter() As IDbDataParameter Implements IDbCommand.CreateParameter
        Return (_OracleCommand.CreateParameter())
    End Function
    ReadOnly Property Parameters() As IDataParameterCollection Implements IDbCommand.Parameters
        Get
            Return _OracleCommand.Parameters
        End Get
    End Property
    Sub Prepare() Implements IDbCommand.Prepare
        _OracleCommand.Prepare()
    End Sub
    Property Transaction() As IDbTransaction Implements IDbCommand.Transaction
        Get
            Return _OracleCommand.Transaction
        End Get
        Set(ByVal Value As IDbTransaction)
            _OracleCommand.Transaction = Value
        End Set
    End Property
    Property UpdatedRowSource() As UpdateRowSource Implements IDbCommand.UpdatedRowSource
        Get
            Return _OracleCommand.UpdatedRowSource
        End Get
        Set(ByVal Value As UpdateRowSource)
            _OracleCommand.UpdatedRowSource = Value
        End Set
    End Property

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        _OracleCommand.Dispose()
    End Sub

    Public Overloads Sub Dispose() Implements IDbCommand.Dispose
        _OracleCommand.Dispose()
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' All four execute paths call PrepareParameters first, so CLOB inputs are already LOBs when
    ''' the driver binds them.
    ''' </summary>
    Function ExecuteNonQuery() As Integer Implements IDbCommand.ExecuteNonQuery
        PrepareParameters()
        Return _OracleCommand.ExecuteNonQuery()
    End Function

    Private Sub PrepareParameters()
        Dim i As Integer

        Dim Buffer() As Byte = Nothing
        Dim eTemp As System.Text.Encoding = System.Text.Encoding.Unicode
        Dim cmd As OracleCommand = Nothing
        Dim txn As OracleTransaction = Nothing

        ' Runs before every execute, so every input parameter whose type compares equal to Clob is
        ' replaced by a freshly written temporary LOB on this connection; a DBNull one stays null.
        For i = 0 To Parameters.Count - 1
            ' Parameters(i) is typed Object here, so OracleType and Direction are resolved by late
            ' binding against the OracleParameter that SetCommandProperties added.
            If Parameters(i).OracleType = OracleType.Clob AndAlso Parameters(i).Direction = ParameterDirection.Input AndAlso Not IsDBNull(Parameters(i).Value) Then
                ' The temporary LOB is created and filled inside the command's transaction when it
                ' has one; else inside its own transaction on the command's connection, and that
                ' transaction is committed once the write ends.
                txn = CType(Transaction, OracleTransaction)
                If txn Is Nothing Then txn = CType(Connection.BeginTransaction(), OracleTransaction)
                cmd = New OracleCommand
                cmd.Connection = txn.Connection
                cmd.Transaction = txn
                ' The anonymous PL/SQL block creates an empty temporary CLOB on the server and
                ' hands its locator back through the :tempblob output bind, which the client then
                ' writes into.
                cmd.CommandText = "declare tmp clob; begin dbms_lob.createtemporary(tmp, false, 0); :tempblob := tmp; end;"
                cmd.Parameters.Add(New OracleParameter("tempblob", OracleType.Clob)).Direction = ParameterDirection.Output
                cmd.ExecuteNonQuery()

                ' Nothing passes the DBNull test above, so it is turned into a single space to
                ' give GetBytes a string.
                If Parameters(i).Value Is Nothing Then
                    Parameters(i).Value = " "
                End If
                cmd.Dispose()

                ' Encoding.Unicode gives two bytes per character, so a value of "abc" becomes 6
                ' bytes, written below starting at offset 0.
                Buffer = eTemp.GetBytes(Parameters(i).Value.ToString)

                Dim l As OracleLob = CType(cmd.Parameters(0).Value, OracleLob)
                l.Position = 0
                ' The single write is wrapped in BeginBatch and EndBatch, so the LOB is opened for
                ' read-write once for the whole buffer.
                l.BeginBatch(OracleLobOpenMode.ReadWrite)
                l.Write(Buffer, 0, Buffer.Length)
                l.EndBatch()
                If txn IsNot Transaction Then txn.Commit()

                ' The parameter now holds the LOB locator instead of the string, so the main
                ' command binds a CLOB rather than the text itself.
                Parameters(i).Value = l

                txn = Nothing
                cmd = Nothing
                l = Nothing
            End If
        Next

    End Sub

    Function ExecuteReader() As IDataReader Implements IDbCommand.ExecuteReader
        PrepareParameters()
        Return (_OracleCommand.ExecuteReader())
    End Function
    Function ExecuteReader(ByVal behavior As CommandBehavior) As IDataReader Implements IDbCommand.ExecuteReader
        PrepareParameters()
        Return (_OracleCommand.ExecuteReader(behavior))
    End Function
    ''' <summary>
    ''' Fills a DataTable through an adapter instead of calling the inner command's ExecuteScalar,
    ''' then returns the first column of the first row, or Nothing when no row comes back.
    ''' </summary>
    Function ExecuteScalar() As Object Implements IDbCommand.ExecuteScalar
        PrepareParameters()
        Dim oda As OracleDataAdapter = New OracleDataAdapter
        Dim dt As DataTable = New DataTable
        Dim result As Object = Nothing
        oda.SelectCommand = _OracleCommand
        oda.Fill(dt)
        ' A row whose first cell is null yields DBNull.Value, not Nothing, so callers can tell an
        ' empty result from a null value.
        If dt.Rows.Count > 0 Then result = dt.Rows(0).ItemArray(0)
        Return result
    End Function
End Class

Public Class Oracle
    Inherits DrataVia.Providers.DataAccessProvider
#Region " Base Data Access Provider Implementation "
    ''' <summary>
    ''' Sets ReturnCursor on the caller's DACommand before mapping, so a stored procedure always
    ''' gets the trailing "Cur" parameter, and the flag stays set on the DACommand afterwards.
    ''' </summary>
    Overrides Function GetNativeCommand(ByRef Command As DACommand, ByRef Config As DAConfiguration) As IDbCommand
        Command.ReturnCursor = True
        Dim RetCommand As New OracleCommand
        GetNativeCommand = SetCommandProperties(RetCommand, Command, Config)
    End Function
    ''' <summary>
    ''' Unlike GetNativeCommand, leaves ReturnCursor as the caller set it and returns the wrapper,
    ''' so CLOB inputs get LOB preparation at execute time.
    ''' </summary>
    Overrides Function GetCommand(ByRef Command As DACommand, ByRef Config As DAConfiguration) As IDbCommand
        Dim RetCommand As New DBOracleCommand
        GetCommand = SetCommandProperties(RetCommand, Command, Config)
    End Function
    ''' <summary>
    ''' RetCommand is typed IDbCommand so the same mapping fills both an OracleCommand and a
    ''' DBOracleCommand; one OracleParameter is added per DACommand parameter in the same order,
    ''' which PrepareOutput relies on when it matches values by index.
    ''' </summary>
    Private Function SetCommandProperties(ByVal RetCommand As IDbCommand, ByRef Command As DACommand, ByRef Config As DAConfiguration) As IDbCommand
        Dim NewData As OracleParameter = Nothing

        Dim i As Integer
        RetCommand.CommandText = Command.CommandText
        RetCommand.CommandTimeout = Command.CommandTimeout
        RetCommand.CommandType = Command.CommandType

        ' The open transaction kept in the configuration is attached, so the command joins it; it
        ' must be an OracleTransaction for the cast to succeed.
        If (Config.trManager) IsNot Nothing Then
            RetCommand.Transaction = CType(Config.trManager, OracleTransaction)
        End If


        For i = 0 To Command.Parameters.Count - 1
            NewData = New OracleParameter
            ' Only one leading "@" is dropped, so "@id" is bound as "id"; names without it pass
            ' unchanged.
            If Command.Parameters(i).ParameterName.StartsWith("@") Then
                NewData.ParameterName = Command.Parameters(i).ParameterName.Substring(1)
            Else
                NewData.ParameterName = Command.Parameters(i).ParameterName
            End If

            NewData.Direction = Command.Parameters(i).Direction
            NewData.Precision = Command.Parameters(i).Precision
            NewData.Scale = Command.Parameters(i).Scale
            NewData.Size = Command.Parameters(i).Size
            NewData.SourceColumn = Command.Parameters(i).SourceColumn
            NewData.SourceVersion = Command.Parameters(i).SourceVersion

            If Command.Parameters(i).DbType = DATypes.Varchar OrElse Command.Parameters(i).DbType = DATypes.String OrElse _
                     Command.Parameters(i).DbType = DATypes.Char OrElse Command.Parameters(i).DbType = DATypes.NChar Then
                ' Oracle treats an empty string as NULL, so an empty string becomes a single
                ' space; Nothing and DBNull stay null. This also rewrites the caller's parameter
                ' value. PrepareOutput turns " " back into "".
                If "".Equals(Command.Parameters(i).Value) Then Command.Parameters(i).Value = " "
            End If

            ' The Oracle type is chosen before the value is set because the Blob and Clob test
            ' below depends on it; an unmapped DATypes throws here, before anything is added for
            ' this parameter.
            NewData.OracleType = ConvertDbTypeToOracleDbType(Command.Parameters(i).DbType)

            ' Blob and Clob parameters that are not input are bound as DBNull here, as are null
            ' values, and never take the caller's value.
            If Command.Parameters(i).Value IsNot Nothing AndAlso (NewData.Direction = ParameterDirection.Input OrElse _
             (NewData.OracleType <> OracleType.Blob AndAlso NewData.OracleType <> OracleType.Clob)) Then
                NewData.Value = Command.Parameters(i).Value
            Else
                NewData.Value = DBNull.Value
            End If

            RetCommand.Parameters.Add(NewData)
        Next

        ' The cursor goes after every caller parameter, so their indexes stay aligned for
        ' PrepareOutput; it is added only for stored procedures with ReturnCursor set.
        If Command.ReturnCursor AndAlso Command.CommandType = CommandType.StoredProcedure Then
            RetCommand.Parameters.Add(New OracleParameter("Cur", OracleType.Cursor))
            RetCommand.Parameters("Cur").Direction = ParameterDirection.Output
        End If

        Return RetCommand
    End Function
    Overrides Function GetConnection(ByRef Config As DAConfiguration) As IDbConnection
        ' The connection is created and opened only on the first call; later calls return the
        ' cached object from the configuration as is, whatever its state.
        If Config.connManager Is Nothing Then
            Config.connManager = New OracleConnection(Config.strConnectingString)

            If (Config.connManager.State <> ConnectionState.Open) Then
                Config.connManager.Open()
            End If

            If Config.connManager Is Nothing Then
                Throw New Exception("Failed to get Connection object.")
            End If
        End If
        Return Config.connManager
    End Function
    Overrides Function GetDataAdapter() As IDbDataAdapter
        Return New OracleDataAdapter
    End Function
#End Region

    Public Sub New()

    End Sub
    ''' <summary>
    ''' Only parameters that are not pure input are copied, and DBCommand.Parameters(i) is taken as
    ''' the counterpart of Command.Parameters(i) by position; the extra "Cur" cursor, being last, is
    ''' never read here.
    ''' </summary>
    Overrides Sub PrepareOutput(ByVal DBCommand As IDbCommand, ByVal Command As DACommand, ByRef Configuration As DAConfiguration)
        Dim i As Integer = 0

        For i = 0 To Command.Parameters.Count - 1
            If Command.Parameters(i).Direction <> ParameterDirection.Input Then
                Select Case Command.Parameters(i).DbType
                    Case DATypes.String, DATypes.Varchar, DATypes.Char, DATypes.NChar
                        ' The DBNull test runs first so the string comparison only sees real
                        ' values; any output of exactly " " comes back as "", so a genuine
                        ' single-space result is also returned as "".
                        If Not IsDBNull(DBCommand.Parameters(i).Value) AndAlso DBCommand.Parameters(i).Value = " " Then
                            Command.Parameters(i).Value = ""
                        Else
                            Command.Parameters(i).Value = DBCommand.Parameters(i).Value
                        End If
                    Case Else
                        Command.Parameters(i).Value = DBCommand.Parameters(i).Value
                End Select
            End If
        Next

        ' The updated DACommand is stored in the configuration as cmdOutput, where output values
        ' can be read after the call.
        Configuration.cmdOutput = Command

    End Sub

    ''' <summary>
    ''' Several DATypes collapse onto one Oracle type: Decimal, Int64, UInt64, VarNumeric and
    ''' SingleFloat all become Number, and LongVarchar and LongText2 both become Clob, which
    ''' triggers the temporary-LOB path in DBOracleCommand. LongText3 and any unlisted member throw
    ''' SystemException.
    ''' </summary>
    Public Shared Function ConvertDbTypeToOracleDbType(ByVal type As DATypes) As SqlDbType
        Dim x As SqlDbType
        Select Case type
            Case DATypes.Boolean : x = OracleType.Byte
            Case DATypes.Byte : x = OracleType.Byte
            Case DATypes.ByteArray : x = OracleType.Raw
            Case DATypes.Char : x = OracleType.Char
            Case DATypes.DateTime : x = OracleType.DateTime
            Case DATypes.Decimal : x = OracleType.Number
            Case DATypes.Double : x = OracleType.Double
            Case DATypes.Float : x = OracleType.Float
            Case DATypes.Html : x = OracleType.VarChar
            Case DATypes.Int16 : x = OracleType.Int16
            Case DATypes.Int32 : x = OracleType.Int32
            Case DATypes.Int64 : x = OracleType.Number

            Case DATypes.LargeBinaryObject : x = OracleType.Blob
            Case DATypes.String : x = OracleType.VarChar
            Case DATypes.Time : x = OracleType.DateTime
            Case DATypes.UInt16 : x = OracleType.UInt16
            Case DATypes.UInt32 : x = OracleType.UInt32
            Case DATypes.UInt64 : x = OracleType.Number
            Case DATypes.Varchar : x = OracleType.VarChar
            Case DATypes.VarNumeric : x = OracleType.Number
            Case DATypes.Variant : x = OracleType.DateTime
            Case DATypes.SignedByte : x = OracleType.SByte
            Case DATypes.NChar : x = OracleType.NChar
            Case DATypes.SingleFloat : x = OracleType.Number
            Case DATypes.LongVarchar : x = OracleType.Clob
            Case DATypes.LongText2 : x = OracleType.Clob
            Case DATypes.LongText3 : Throw New SystemException("ConvertDbTypeToOracleType - Value is of unknown data type to Oracle.")
            Case DATypes.REF_CURSOR : x = OracleType.Cursor
            Case Else
                Throw New SystemException("ConvertDbTypeToOracleType - Value is of unknown data type")
        End Select
        Return x
    End Function

    ''' <summary>
    ''' Keeps only the text after the last dot and matches it case-insensitively, so
    ''' "OracleType.Clob" becomes "clob" and returns LongVarchar. This is not an exact inverse of
    ''' ConvertDbTypeToOracleDbType: "number" always comes back as Decimal, and unknown names throw
    ''' with the name in the message.
    ''' </summary>
    Overrides Function GetDAType(ByVal NativeDBType As String) As DATypes
        If NativeDBType.Contains(".") Then NativeDBType = NativeDBType.Substring(NativeDBType.LastIndexOf(".") + 1)
        Select Case NativeDBType.ToLower
            Case "byte" : Return DATypes.Byte
            Case "raw" : Return DATypes.ByteArray
            Case "char" : Return DATypes.Char
            Case "datetime" : Return DATypes.DateTime
            Case "number" : Return DATypes.Decimal
            Case "double" : Return DATypes.Double
            Case "float" : Return DATypes.Float
            Case "varchar" : Return DATypes.Varchar
            Case "varchar2" : Return DATypes.Varchar
            Case "int16" : Return DATypes.Int16
            Case "int32", "int", "integer" : Return DATypes.Int32
            Case "blob" : Return DATypes.LargeBinaryObject
            Case "uint16" : Return DATypes.UInt16
            Case "uint32" : Return DATypes.UInt32
            ' This case matches only input that still carries the square brackets.
            Case "[sbyte]" : Return DATypes.SignedByte
            Case "nchar" : Return DATypes.NChar
            Case "clob" : Return DATypes.LongVarchar
            Case "cursor" : Return DATypes.REF_CURSOR
        End Select
        Throw New SystemException("Value is of unknown data type [" & NativeDBType & "]")
    End Function

End Class
#End If
