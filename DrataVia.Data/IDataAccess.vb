' Declares a session-based data access contract. A caller first calls StartSession with a
' connection string alias and keeps the returned id. It can then call GetCommand, pass the command
' to one of the Execute methods, and optionally bracket those calls with BeginTransaction and
' CommitTransaction or RollbackTransaction before calling Close.
Option Strict

Imports System
Imports System.Data

Imports DrataVia.DataAccess.Controls

''' <summary>
''' Every member except StartSession takes the session id that StartSession returned. Commands,
''' transactions and Close apply to that one session.
''' </summary>
Public Interface IDataAccess
    
    'Data Access Function Prototypes
    Function ExecuteNonQuery(ByRef command As DrataVia.DataAccess.Controls.DACommand, ByVal SessionId As String) As Integer
    ''' <summary>
    ''' The command is passed ByRef, so an implementation may replace the caller's command
    ''' reference.
    ''' </summary>
    Function ExecuteScalar(ByRef command As DrataVia.DataAccess.Controls.DACommand, ByVal SessionId As String) As Object
    Function ExecuteDataTable(ByRef command As DrataVia.DataAccess.Controls.DACommand, ByVal SessionId As String) As DataTable
    Function ExecuteReader(ByRef command As DrataVia.DataAccess.Controls.DACommand, ByVal SessionId As String) As IDataReader
    ''' <summary>
    ''' This overload adds a Short TableIndex, which limits the index to the range -32768 through
    ''' 32767.
    ''' </summary>
    Function ExecuteDataTable(ByRef command As DrataVia.DataAccess.Controls.DACommand, ByVal SessionId As String, ByVal TableIndex As Short) As DataTable
    Function ExecuteDataSet(ByRef command As DrataVia.DataAccess.Controls.DACommand, ByVal SessionId As String) As DataSet

    'Transactions
    Sub BeginTransaction(ByVal SessionId As String)
    Sub CommitTransaction(ByVal SessionId As String)
    ''' <summary>
    ''' Neither this method nor CommitTransaction takes a transaction handle, so each acts on
    ''' whatever BeginTransaction started for the same session id.
    ''' </summary>
    Sub RollbackTransaction(ByVal SessionId As String)

    Sub Close(ByVal SessionId As String)

    'Command
    Function GetCommand(ByVal SessionId As String) As DrataVia.DataAccess.Controls.DACommand

    Function StartSession(ByVal ConnectionStringAlias As String) As String

    ''' <summary>
    ''' This overload also takes a SessionPrefix string.
    ''' </summary>
    Function StartSession(ByVal ConnectionStringAlias As String, ByVal SessionPrefix As String) As String

    ''' <summary>
    ''' The session id is an input here, so the DATypes result for the same native type name can
    ''' differ between sessions.
    ''' </summary>
    Function GetDAType(ByVal NativeDBType As String, ByVal SessionId As String) As DrataVia.DataAccess.Controls.DATypes

End Interface
