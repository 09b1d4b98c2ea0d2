' Declares a session-based data access contract: StartSession turns a connection string alias into
' a session id, and every other member takes that id to run DACommand objects, return results in
' several shapes, bracket work in a transaction, or end the session with Close.
Imports DrataVia.DataAccess.Controls

''' <summary>
''' Every call takes the session id returned by StartSession, which ties commands, transactions
''' and Close to one session.
''' </summary>
Public Interface IDataAccess
    Function ExecuteNonQuery(ByRef command As DACommand, ByVal sessionId As String) As Integer
    Function ExecuteScalar(ByRef command As DACommand, ByVal sessionId As String) As Object
    Function ExecuteDataTable(ByRef command As DACommand, ByVal sessionId As String) As System.Data.DataTable
    Function ExecuteReader(ByRef command As DACommand, ByVal sessionId As String) As System.Data.IDataReader
    Function ExecuteDataTable(ByRef command As DACommand, ByVal sessionId As String, ByVal tableIndex As Int16) As System.Data.DataTable
    Function ExecuteDataSet(ByRef command As DACommand, ByVal sessionId As String) As System.Data.DataSet
    ''' <summary>
    ''' Transaction calls take only the session id, so a transaction belongs to the session, not to
    ''' any one command.
    ''' </summary>
    Sub BeginTransaction(ByVal sessionId As String)
    Sub CommitTransaction(ByVal sessionId As String)
    Sub RollbackTransaction(ByVal sessionId As String)
    Sub Close(ByVal sessionId As String)
    Function GetCommand(ByVal sessionId As String) As DACommand
    Function StartSession(ByVal ConnectionStringAlias As String) As String
    Function StartSession(ByVal ConnectionStringAlias As String, ByVal SessionPrefix As String) As String
    ''' <summary>
    ''' The session id lets the native-to-DATypes mapping depend on which connection the session
    ''' uses.
    ''' </summary>
    Function GetDAType(ByVal NativeDBType As String, ByVal SessionId As String) As DATypes
End Interface
