' The OLEDb provider turns the library's generic DACommand into an OleDbCommand, keeps one opened
' OleDbConnection on the shared DAConfiguration, and copies output parameter values back after
' execution. GetNativeCommand delegates to GetCommand. GetCommand copies the command settings, the
' transaction held in config.trManager and each parameter, and maps each DATypes value through
' ConvertDbTypeToOleDbType. PrepareOutput reads the native parameters back by index, so it depends
' on GetCommand adding them in the same order as the generic collection. GetDAType goes the other
' way, from a native type name to DATypes, and accepts both OleDbType names and CLR-style names.
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Data
Imports System.Security
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports System.Data.OleDb

Namespace Providers
    '''<summary>
    ''' The OLEDb DataAccess provider.
    ''' </summary>
    Public Class OLEDb
        Inherits DrataVia.DataAccess.Provider.DAProvider

        '''<summary>
        ''' Returns a native OLEDb command for the generic command, built by GetCommand.
        ''' </summary>
        ''' <param name="command"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function GetNativeCommand(ByRef command As DrataVia.DataAccess.Controls.DACommand, ByRef config As DrataVia.DataAccess.Controls.DAConfiguration) As IDbCommand

            ' Each call builds a new OleDbCommand through GetCommand; nothing is cached between
            ' calls.
            Return GetCommand(command, config)

        End Function

        '''<summary>
        ''' Creates a OLEDB command object, assigns parameters and returns it.
        ''' </summary>
        ''' <param name="command"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function GetCommand(ByRef command As DrataVia.DataAccess.Controls.DACommand, ByRef config As DrataVia.DataAccess.Controls.DAConfiguration) As IDbCommand
            Dim cmd As New OleDbCommand
            Dim param As OleDbParameter = Nothing

            'Pass in the the generic Command
            cmd.CommandText = command.CommandText

            ' The timeout is passed through unchanged, so a value of 0 means the OleDb command
            ' waits with no time limit.
            cmd.CommandTimeout = command.CommandTimeout
            'Provide Type for command
            cmd.CommandType = command.CommandType

            'If a transaction is in progress, attach it.
            If config.trManager IsNot Nothing Then
                ' Setting the transaction ties the command to the transaction already started on
                ' the configuration. An OleDb command run on a connection with a pending local
                ' transaction but without its Transaction set fails when it executes.
                cmd.Transaction = config.trManager
            End If

            'Add parameters
            For i As Integer = 0 To command.Parameters.Count - 1

                'add the parameter
                param = New OleDbParameter
                ' Only one leading "@" is removed, so "@CustomerId" becomes "CustomerId" and "@@x"
                ' becomes "@x". Parameters are added in the generic collection's order. That order
                ' matters because OleDb binds text-command parameters by position, and
                ' PrepareOutput matches them by index.
                If command.Parameters(i).ParameterName.StartsWith("@") Then
                    param.ParameterName = command.Parameters(i).ParameterName.Substring(1)
                Else
                    param.ParameterName = command.Parameters(i).ParameterName
                End If
                param.Direction = command.Parameters(i).Direction
                param.Precision = command.Parameters(i).Precision
                param.Scale = command.Parameters(i).Scale
                param.Size = command.Parameters(i).Size
                param.SourceColumn = command.Parameters(i).SourceColumn
                param.SourceVersion = command.Parameters(i).SourceVersion
                ' A type that ConvertDbTypeToOleDbType cannot map throws at this point, and the
                ' whole command build is abandoned partway through the loop.
                param.OleDbType = ConvertDbTypeToOleDbType(command.Parameters(i).DbType)

                'Assign the value, or DBNull if there is none.
                If command.Parameters(i).Value IsNot Nothing Then
                    param.Value = command.Parameters(i).Value
                Else
                    param.Value = DBNull.Value
                End If

                cmd.Parameters.Add(param)

            Next


            Return cmd

        End Function

        '''<summary>
        ''' Validates to see if OleDbConnection object has been initiated. 
        ''' If Not, initiates it and assigns it to the collection.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function GetConnection(ByRef config As DrataVia.DataAccess.Controls.DAConfiguration) As System.Data.IDbConnection
            ' The connection is created and opened only on the first call for a given
            ' configuration. Later calls return the same object, so every command built from that
            ' configuration shares one connection.
            If config.connManager Is Nothing Then
                Dim conn As New OleDbConnection(config.strConnectingString)
                ' config.connManager is set only after Open succeeds, so if Open throws it stays
                ' Nothing and a later call tries again.
                If conn.State <> ConnectionState.Open Then conn.Open()
                config.connManager = conn
                If config.connManager Is Nothing Then Throw New Exception("Failed to get Connection object.")
            End If
            ' The cached connection is returned without its State being checked again, so a
            ' connection closed elsewhere comes back closed.
            Return config.connManager
        End Function

        '''<summary>
        ''' Creates and returns an OleDbDataAdapter.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Function GetDataAdapter() As IDbDataAdapter
            ' Each call returns a new adapter with no commands or connection attached, so the
            ' caller must assign its SelectCommand or other commands before using it.
            Return New OleDbDataAdapter
        End Function

        ''' <summary>
        ''' This should run after the native command has executed. For every parameter whose
        ''' direction is Output, InputOutput or ReturnValue, it copies the value from the native
        ''' parameter at the same index into the generic parameter. It then publishes the generic
        ''' command through configuration.cmdOutput, even when there are no output parameters.
        ''' </summary>
        Public Overrides Sub PrepareOutput(ByVal dbCommand As IDbCommand, ByVal command As DataAccess.Controls.DACommand, ByRef configuration As DataAccess.Controls.DAConfiguration)

            'pass in command objects that contain output values
            For i As Integer = 0 To command.Parameters.Count - 1
                If command.Parameters(i).Direction <> ParameterDirection.Input Then
                    command.Parameters(i).Value = CType(dbCommand.Parameters(i), IDataParameter).Value
                End If
            Next

            'Pass in refrence for callers access
            configuration.cmdOutput = command

        End Sub

        '''<summary>
        ''' Translates from DATypes to OleDbType
        ''' </summary>
        ''' <param name="type">DATypes type</param>
        ''' <remarks></remarks>
        Shared Function ConvertDbTypeToOleDbType(ByVal type As DataAccess.Controls.DATypes) As OleDbType
            ' Each DATypes value maps to a single OleDbType; for example, Int32 gives Integer,
            ' Text gives LongVarChar, and Date gives DBDate. Timestamp and Cursor throw with a
            ' message naming OLEDb, and any other unlisted value throws the generic message.
            Select Case type
                Case DataAccess.Controls.DATypes.Boolean
                    Return OleDbType.Boolean
                Case DataAccess.Controls.DATypes.Byte
                    Return OleDbType.UnsignedTinyInt
                Case DataAccess.Controls.DATypes.Binary
                    Return OleDbType.VarBinary
                Case DataAccess.Controls.DATypes.Char
                    Return OleDbType.Char
                Case DataAccess.Controls.DATypes.DateTime
                    Return OleDbType.DBTimeStamp
                Case DataAccess.Controls.DATypes.Decimal
                    Return OleDbType.Decimal
                Case DataAccess.Controls.DATypes.Double
                    Return OleDbType.Double
                Case DataAccess.Controls.DATypes.Single
                    Return OleDbType.Single
                Case DataAccess.Controls.DATypes.Guid
                    Return OleDbType.Guid
                Case DataAccess.Controls.DATypes.Int16
                    Return OleDbType.SmallInt
                Case DataAccess.Controls.DATypes.Int32
                    Return OleDbType.Integer
                Case DataAccess.Controls.DATypes.Int64
                    Return OleDbType.BigInt
                Case DataAccess.Controls.DATypes.Object
                    Return OleDbType.Variant
                Case DataAccess.Controls.DATypes.NVarchar
                    Return OleDbType.VarWChar
                Case DataAccess.Controls.DATypes.Time
                    Return OleDbType.DBTime
                Case DataAccess.Controls.DATypes.UInt16
                    Return OleDbType.UnsignedSmallInt
                Case DataAccess.Controls.DATypes.UInt32
                    Return OleDbType.UnsignedInt
                Case DataAccess.Controls.DATypes.UInt64
                    Return OleDbType.UnsignedBigInt
                Case DataAccess.Controls.DATypes.Varchar
                    Return OleDbType.VarChar
                Case DataAccess.Controls.DATypes.Currency
                    Return OleDbType.Currency
                Case DataAccess.Controls.DATypes.Date
                    Return OleDbType.DBDate
                Case DataAccess.Controls.DATypes.SByte
                    Return OleDbType.TinyInt
                Case DataAccess.Controls.DATypes.NChar
                    Return OleDbType.WChar
                Case DataAccess.Controls.DATypes.VarNumeric
                    Return OleDbType.VarNumeric
                Case DataAccess.Controls.DATypes.Text
                    Return OleDbType.LongVarChar
                Case DataAccess.Controls.DATypes.NText
                    Return OleDbType.LongVarWChar
                Case DataAccess.Controls.DATypes.Timestamp
                    Throw New SystemException("Value is of unknown data type to OLEDb.")
                Case DataAccess.Controls.DATypes.Cursor
                    Throw New SystemException("Value is of unknown data type to OLEDb.")
                Case Else
                    Throw New SystemException("Value is of unknown data type")
            End Select
        End Function 'ConvertDbTypeToOleDbType

        ''' <summary>
        ''' Translates from the backend datatype to a DATypes type.
        ''' </summary>
        ''' <param name="NativeDBType">NativeDBType.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function GetDAType(ByVal NativeDBType As String) As DrataVia.DataAccess.Controls.DATypes
            'trim off anthing before '.'
            If NativeDBType.Contains(".") = True Then
                ' Only the part after the last dot is kept, so "System.Int32" becomes "Int32" and
                ' "System.Data.OleDb.OleDbType.VarWChar" becomes "VarWChar".
                NativeDBType = NativeDBType.Substring(NativeDBType.LastIndexOf(".") + 1)
            End If

            ' Matching is case-insensitive because the name is lowered first. For example, "Int32"
            ' becomes "int32" and returns DATypes.Int32. Each case lists the OleDbType spelling
            ' beside a CLR or SQL-style alias where one exists, such as "varwchar" and "nvarchar".
            Select Case NativeDBType.ToLower
                Case "boolean"
                    Return DrataVia.DataAccess.Controls.DATypes.Boolean
                Case "unsignedtinyint", "byte"
                    Return DrataVia.DataAccess.Controls.DATypes.Byte
                Case "varbinary", "binary"
                    Return DrataVia.DataAccess.Controls.DATypes.Binary
                Case "char"
                    Return DrataVia.DataAccess.Controls.DATypes.Char
                Case "dbtimestamp", "datetime"
                    Return DrataVia.DataAccess.Controls.DATypes.DateTime
                Case "decimal"
                    Return DrataVia.DataAccess.Controls.DATypes.Decimal
                Case "double"
                    Return DrataVia.DataAccess.Controls.DATypes.Double
                Case "single"
                    Return DrataVia.DataAccess.Controls.DATypes.Single
                Case "guid"
                    Return DrataVia.DataAccess.Controls.DATypes.Guid
                Case "smallint", "int16"
                    Return DrataVia.DataAccess.Controls.DATypes.Int16
                Case "integer", "int32"
                    Return DrataVia.DataAccess.Controls.DATypes.Int32
                Case "bigint", "int64"
                    Return DrataVia.DataAccess.Controls.DATypes.Int64
                Case "variant", "object"
                    Return DrataVia.DataAccess.Controls.DATypes.Object
                Case "varwchar", "nvarchar"
                    Return DrataVia.DataAccess.Controls.DATypes.NVarchar
                Case "dbtime", "time"
                    Return DrataVia.DataAccess.Controls.DATypes.Time
                Case "unsignedsmallint", "uint16"
                    Return DrataVia.DataAccess.Controls.DATypes.UInt16
                Case "unsignedint", "uint32"
                    Return DrataVia.DataAccess.Controls.DATypes.UInt32
                Case "unsignedbigint", "uint64"
                    Return DrataVia.DataAccess.Controls.DATypes.UInt64
                Case "varchar"
                    Return DrataVia.DataAccess.Controls.DATypes.Varchar
                Case "currency"
                    Return DrataVia.DataAccess.Controls.DATypes.Currency
                Case "dbdate", "date"
                    Return DrataVia.DataAccess.Controls.DATypes.Date
                Case "tinyint", "sbyte"
                    Return DrataVia.DataAccess.Controls.DATypes.SByte
                Case "wchar", "nchar"
                    Return DrataVia.DataAccess.Controls.DATypes.NChar
                Case "varnumeric"
                    Return DrataVia.DataAccess.Controls.DATypes.VarNumeric
                Case Else
                    ' Any name not listed, including an empty string, ends here with a
                    ' SystemException rather than a default type. A Nothing argument fails
                    ' earlier, at the Contains call.
                    Throw New SystemException("Value is of unknown data type")
            End Select
        End Function 'GetDAType

    End Class

End Namespace
