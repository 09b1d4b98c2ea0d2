' Picks the query parameter prefix for a named connection from its provider type, so callers can
' build statements for SQL Server or Oracle clients.
Imports DrataVia.ConnectionString

Public Class Constants

    Public Shared ReadOnly Property QRYPref(Optional ConnectionAlias As String = "") As String
        Get
            ' An empty alias falls back to the "SelbeRa" connection.
            If ConnectionAlias = "" Then ConnectionAlias = "SelbeRa"
            ' A new Connection is created on every read, so nothing is cached, and any provider
            ' outside the two listed pairs throws.
            Select Case New Connection(ConnectionAlias).ProviderType
                Case DrataVia.Providers.ConnectionStringProvider.ProviderTypes.SqlClient, DrataVia.Providers.ConnectionStringProvider.ProviderTypes.SqlClientEF6
                    Return "@"
                Case DrataVia.Providers.ConnectionStringProvider.ProviderTypes.OracleClient, DrataVia.Providers.ConnectionStringProvider.ProviderTypes.OracleManagedClient
                    Return "CF_"
                Case Else
                    Throw New Exception("Not implemented")
            End Select
        End Get
    End Property

End Class
