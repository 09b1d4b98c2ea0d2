' Abstract connection-string provider on the configuration provider model. Its state is read
' through the read-only ConnectionString, Alias and ProviderType properties. GetConnectionString
' takes an alias and returns nothing, and ListConnectionStringAlias returns an untyped ArrayList.
Imports System.Configuration.Provider

Public MustInherit Class ConnectionStringProvider
    Inherits ProviderBase

    Public MustOverride ReadOnly Property ConnectionString As String
    Public MustOverride ReadOnly Property [Alias] As String
    Public MustOverride ReadOnly Property ProviderType As ProviderTypes

    Public MustOverride Sub GetConnectionString(ConnectionAlias As String)
    Public MustOverride Function ListConnectionStringAlias() As ArrayList

    ''' <summary>
    ''' Stored as Short, the distinct engine kinds run from -1 (Undefined) to 11. Every later member
    ''' is an alias sharing one of those values, so Enum.Parse of an alias name yields the shared
    ''' value.
    ''' </summary>
    Public Enum ProviderTypes As Short
        Undefined = -1
        SQLServer = 0
        Oracle = 1
        Informix = 2
        OleDb = 3
        MySQL = 4
        OracleODP = 5
        SQLServer2005 = 6
        Sybase = 7
        Access = 8
        DB2 = 9
        SQLCompact = 10
        XmlFast = 11

        ' The names callers use for the kinds above. Where callers name two kinds of one engine
        ' side by side, the second stands for the engine's other member (SQLServer2005, OracleODP).
        None = Undefined
        Undefined_v1 = Undefined
        [ERROR] = Undefined
        setOnDemand = Undefined
        ''' <summary>
        ''' Because several names share each value, ToString on a value may return any one of its
        ''' names, so compare values rather than names; for example SqlClient and MSSQL both equal
        ''' 0.
        ''' </summary>
        [Default] = SQLServer
        SqlClient = SQLServer
        MSSqlServer = SQLServer
        MSSQL = SQLServer
        SqlServer_v2000 = SQLServer
        SqlServer_v1 = SQLServer2005
        SqlClientEF6 = SQLServer2005
        SQL_ODBC = SQLServer2005
        AzureMSSQLServer = SQLServer2005
        MSSQL_Azure = SQLServer2005
        MSSQL2012 = SQLServer2005
        MSSqlCompatibility = SQLServer2005
        MssqlNative = SQLServer2005
        OracleClient = Oracle
        OracleNative = Oracle
        OracleOLEDB = Oracle
        Oracle_v1 = Oracle
        Oracle_MS = Oracle
        Oracle_OLE_DB = Oracle
        OracleManaged = Oracle
        OracleDataAccess = Oracle
        Oracle_v2 = OracleODP
        Oracle_NET = OracleODP
        Oracle_ODBC = OracleODP
        OracleOdbc = OracleODP
        OracleNetManaged = OracleODP
        OracleManagedClient = OracleODP
        ManagedDataAccessOracle = OracleODP
        Informix_v1 = Informix
        InformixSqlNet = Informix
        ''' <summary>
        ''' Odbc carries the OleDb value, so once parsed the two cannot be told apart.
        ''' </summary>
        Odbc = OleDb
        OleDb_v1 = OleDb
        MySQL_v1 = MySQL
        SybaseClient = Sybase
        Sybase_v1 = Sybase
    End Enum
End Class
