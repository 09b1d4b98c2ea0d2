Imports System.Configuration.Provider

''' <summary>
''' Base for providers that resolve connection strings by alias; the three read-only properties
''' are the only way to get a result back.
''' </summary>
Public MustInherit Class ConnectionStringProvider
    Inherits ProviderBase

    Public MustOverride ReadOnly Property ConnectionString As String
    Public MustOverride ReadOnly Property [Alias] As String
    Public MustOverride ReadOnly Property ProviderType As ProviderTypes

    ''' <summary>
    ''' This is a Sub and returns nothing, so read the properties only after calling it.
    ''' </summary>
    Public MustOverride Sub GetConnectionString(ConnectionAlias As String)
    Public MustOverride Function ListConnectionStringAlias() As ArrayList

    ''' <summary>
    ''' Undefined is -1, so a zero (default) Short means SQLServer, not undefined.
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
    End Enum
End Class
