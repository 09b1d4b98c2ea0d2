' Turns the provider-neutral DACommand and DAConfiguration into OleDb objects, and maps DATypes to
' OleDbType and back. GetCommand builds an OleDbCommand from a DACommand, converting each
' parameter in order. GetConnection opens one OleDbConnection and caches it in Config.connManager.
' After execution, PrepareOutput copies output values back by position, so it depends on
' GetCommand having added the parameters in the same order. ConvertDbTypeToOleDbType and GetDAType
' are the two directions of one type table.
Imports DrataVia.Providers
Imports System.Data.OleDb

Public Class OLEDb : Inherits DrataVia.Providers.DataAccessProvider

    ''' <summary>
    ''' Returns the same command that GetCommand builds.
    ''' </summary>
    Public Overrides Function GetNativeCommand(ByRef Command As DrataVia.Providers.DAControls.DACommand, ByRef Config As DrataVia.Providers.DAControls.DAConfiguration) As System.Data.IDbCommand
        Return GetCommand(Command, Config)
    End Function

    ''' <summary>
    ''' Copies text, timeout and type, attaches any transaction held in Config, and then converts
    ''' each DACommand parameter into an OleDbParameter.
    ''' </summary>
    Public Overrides Function GetCommand(ByRef Command As DrataVia.Providers.DAControls.DACommand, ByRef Config As DrataVia.Providers.DAControls.DAConfiguration) As System.Data.IDbCommand
        Dim DBCommand As New OleDbCommand
        Dim DbParam As OleDbParameter = Nothing
        Dim Counter As Integer

        DBCommand.CommandText = Command.CommandText
        DBCommand.CommandTimeout = Command.CommandTimeout
        DBCommand.CommandType = Command.CommandType

        If Config.trManager Is Nothing = False Then
            ' DirectCast throws InvalidCastException if the configured transaction is not an
            ' OleDbTransaction.
            DBCommand.Transaction = DirectCast(Config.trManager, OleDbTransaction)
        End If

        ' Parameters are added in the same order as Command.Parameters, and PrepareOutput relies
        ' on that index match. An empty collection leaves the loop body unrun.
        For Counter = 0 To Command.Parameters.Count - 1
            DbParam = New OleDbParameter
            ' Only one leading "@" is removed, so "@Id" becomes "Id", "@@x" becomes "@x", and "Id"
            ' is kept as is.
            If Command.Parameters.Item(Counter).ParameterName.StartsWith("@") Then
                DbParam.ParameterName = Command.Parameters.Item(Counter).ParameterName.Substring(1)
            Else
                DbParam.ParameterName = Command.Parameters.Item(Counter).ParameterName
            End If
            DbParam.Direction = Command.Parameters.Item(Counter).Direction
            DbParam.Precision = Command.Parameters.Item(Counter).Precision
            DbParam.Scale = Command.Parameters.Item(Counter).Scale
            DbParam.Size = Command.Parameters.Item(Counter).Size
            DbParam.SourceColumn = Command.Parameters.Item(Counter).SourceColumn
            DbParam.SourceVersion = Command.Parameters.Item(Counter).SourceVersion
            ' The DAType passes through ConvertDbTypeToOleDbType, which throws for DAImage,
            ' DAVariant and unlisted types, so GetCommand fails as a whole for such a parameter.
            DbParam.OleDbType = CType(OLEDb.ConvertDbTypeToOleDbType( _
              (Command.Parameters.Item(Counter).DbType)), System.Data.OleDb.OleDbType)

            ' A Nothing value is replaced by DBNull.Value, so the parameter is sent as a database
            ' NULL.
            If Command.Parameters.Item(Counter).Value IsNot Nothing Then
                DbParam.Value = Command.Parameters.Item(Counter).Value
            Else
                DbParam.Value = DBNull.Value
            End If
            DBCommand.Parameters.Add(DbParam)
        Next

        Return DBCommand
    End Function

    ''' <summary>
    ''' Creates the connection only while Config.connManager is Nothing. Later calls return the
    ''' cached object without checking whether it is still open.
    ''' </summary>
    Public Overrides Function GetConnection(ByRef Config As DrataVia.Providers.DAControls.DAConfiguration) As System.Data.IDbConnection
        If Config.connManager Is Nothing = True Then
            Dim conn As New OleDbConnection(Config.strConnectingString)
            ' connManager is set only after Open succeeds, so if Open throws it stays Nothing
            ' and a later call tries again.
            If conn.State <> ConnectionState.Open Then conn.Open()
            Config.connManager = conn
            If Config.connManager Is Nothing = True Then
                Throw New Exception("Failed to get Connection object.")
            End If
        End If

        Return Config.connManager
    End Function

    Public Overrides Function GetDataAdapter() As System.Data.IDbDataAdapter
        ' Each call returns a new adapter with no command or connection attached.
        Return New System.Data.OleDb.OleDbDataAdapter
    End Function

    ''' <summary>
    ''' Copies the values of Output, InputOutput and ReturnValue parameters from the executed
    ''' DBCommand into the matching DACommand parameter, and then publishes Command through
    ''' Configuration.cmdOutput. Item(Counter) on both collections assumes DBCommand came from
    ''' GetCommand with the same parameter order.
    ''' </summary>
    Public Overrides Sub PrepareOutput(ByVal DBCommand As System.Data.IDbCommand, ByVal Command As DrataVia.Providers.DAControls.DACommand, ByRef Configuration As DrataVia.Providers.DAControls.DAConfiguration)
        Dim Counter As Integer = 0

        For Counter = 0 To Command.Parameters.Count - 1
            ' Any direction other than Input is treated as carrying a value back from the
            ' database.
            If Command.Parameters.Item(Counter).Direction <> ParameterDirection.Input Then
                Command.Parameters.Item(Counter).Value = DBCommand.Parameters.Item(Counter).Value
            End If
        Next

        Configuration.cmdOutput = Command
    End Sub

    ''' <summary>
    ''' DAXml and DAText are sent as LongVarWChar. DAImage, DAVariant and any DAType without a case
    ''' throw.
    ''' </summary>
    Public Shared Function ConvertDbTypeToOleDbType(ByVal type As DrataVia.Providers.DAControls.DATypes) As System.Data.SqlDbType
        ' The declared return type is SqlDbType, so the OleDbType value travels as its underlying
        ' number and GetCommand casts it back to OleDbType. For example, DAString returns
        ' VarWChar.
        Select Case type
            Case DAControls.DATypes.DABoolean
                Return OleDbType.Boolean
            Case DAControls.DATypes.DAByte
                Return OleDbType.UnsignedTinyInt
            Case DAControls.DATypes.DABytes
                Return OleDbType.VarBinary
            Case DAControls.DATypes.DACharacter
                Return OleDbType.Char
            Case DAControls.DATypes.DADateTime
                ' DADateTime, DADate and DATimeSpan go to DBTimeStamp, DBDate and DBTime, which
                ' keeps date-only and time-only values distinct from full timestamps.
                Return OleDbType.DBTimeStamp
            Case DAControls.DATypes.DADecimal
                Return OleDbType.Decimal
            Case DAControls.DATypes.DADouble
                Return OleDbType.Double
            Case DAControls.DATypes.DAFloat
                Return OleDbType.Single
            Case DAControls.DATypes.DAGUID
                Return OleDbType.Guid
            Case DAControls.DATypes.DAInt16
                Return OleDbType.SmallInt
            Case DAControls.DATypes.DAInt32
                Return OleDbType.Integer
            Case DAControls.DATypes.DAInt64
                Return OleDbType.BigInt
            Case DAControls.DATypes.DAObject
                Return OleDbType.Variant
            Case DAControls.DATypes.DAString
                Return OleDbType.VarWChar
            Case DAControls.DATypes.DATimeSpan
                Return OleDbType.DBTime
            Case DAControls.DATypes.DAUInt16
                Return OleDbType.UnsignedSmallInt
            Case DAControls.DATypes.DAUInt32
                Return OleDbType.UnsignedInt
            Case DAControls.DATypes.DAUInt64
                Return OleDbType.UnsignedBigInt
            Case DAControls.DATypes.DAVarChar
                Return OleDbType.VarChar
            Case DAControls.DATypes.DACurrency
                Return OleDbType.Currency
            Case Providers.DAControls.DATypes.DADate
                Return OleDbType.DBDate
            Case Providers.DAControls.DATypes.DASByte
                Return OleDbType.TinyInt
            Case Providers.DAControls.DATypes.DAWChar
                Return OleDbType.WChar
            Case Providers.DAControls.DATypes.DAVarNumeric
                Return OleDbType.VarNumeric
            Case DAControls.DATypes.DAXml
                Return OleDbType.LongVarWChar 'sent as long Unicode text.
            Case DAControls.DATypes.DAText
                Return OleDbType.LongVarWChar 'sent as long Unicode text.
            Case DAControls.DATypes.DAImage
                Throw New SystemException("Value is of unknown data type to OLEDb.")       'this seems restrictive
            Case DAControls.DATypes.DAVariant
                Throw New SystemException("Value is of unknown data type to OLEDb.")       'this seems restrictive
            Case Else
                Throw New SystemException("Value is of unknown data type")
        End Select
    End Function

    ''' <summary>
    ''' Maps an OleDbType name back to a DAType by its final dotted segment, case-insensitively. For
    ''' example, "OleDbType.Integer" becomes "integer" and then DAInt32.
    ''' </summary>
    Public Overrides Function GetDAType(ByVal NativeDBType As String) As DAControls.DATypes
        'OLEDb types are returned like 'system.String' or 'system.Byte'. we've got a DAType of 'DAString'
        'or 'DAByte', so we have to convert
        If NativeDBType.Contains(".") Then
            ' LastIndexOf keeps only the last segment, so "a.b.VarChar" becomes "VarChar".
            NativeDBType = NativeDBType.Substring(NativeDBType.LastIndexOf(".") + 1)
        End If
        Dim retVal As DAControls.DATypes
        ' Each OleDbType returned by ConvertDbTypeToOleDbType, except LongVarWChar, has a case
        ' here giving back the same DAType, and LongVarWChar falls to Case Else.
        Select Case NativeDBType.ToLower
            Case "boolean"
                retVal = DAControls.DATypes.DABoolean
            Case "unsignedtinyint"
                retVal = DAControls.DATypes.DAByte
            Case "varbinary"
                retVal = DAControls.DATypes.DABytes
            Case "char"
                retVal = DAControls.DATypes.DACharacter
            Case "dbtimestamp"
                retVal = DAControls.DATypes.DADateTime
            Case "decimal"
                retVal = DAControls.DATypes.DADecimal
            Case "double"
                retVal = DAControls.DATypes.DADouble
            Case "single"
                retVal = DAControls.DATypes.DAFloat
            Case "guid"
                retVal = DAControls.DATypes.DAGUID
            Case "smallint"
                retVal = DAControls.DATypes.DAInt16
            Case "integer"
                retVal = DAControls.DATypes.DAInt32
            Case "bigint"
                retVal = DAControls.DATypes.DAInt64
            Case "variant"
                retVal = DAControls.DATypes.DAObject
            Case "varwchar"
                retVal = DAControls.DATypes.DAString
            Case "dbtime"
                retVal = DAControls.DATypes.DATimeSpan
            Case "unsignedsmallint"
                retVal = DAControls.DATypes.DAUInt16
            Case "unsignedint"
                retVal = DAControls.DATypes.DAUInt32
            Case "unsignedbigint"
                retVal = DAControls.DATypes.DAUInt64
            Case "varchar"
                retVal = DAControls.DATypes.DAVarChar
            Case "currency"
                retVal = DAControls.DATypes.DACurrency
            Case "dbdate"
                retVal = DAControls.DATypes.DADate
            Case "tinyint"
                retVal = DAControls.DATypes.DASByte
            Case "wchar"
                retVal = DAControls.DATypes.DAWChar
            Case "varnumeric"
                retVal = DAControls.DATypes.DAVarNumeric
            ' Both "binary" and "varbinary" map to DABytes, so DABytes converts back to
            ' VarBinary.
            Case "binary" 'I am assuming here, but no evidence yet.
                retVal = DAControls.DATypes.DABytes
            ' Unlisted names, including an empty string, throw rather than returning a default
            ' DAType.
            Case Else
                Throw New SystemException("Value is of unknown data type")
        End Select
        Return retVal
    End Function
End Class
