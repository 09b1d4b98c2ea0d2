' Checks how Connection turns an alias from app.config's connectionStrings into a provider type
' and a connection string. The provider type comes from the entry's providerName, or from a
' provider-type key inside the string, which is then removed. An encrypted value is decrypted, and
' an unknown alias falls back to the entry named "ConnectionString". The expected strings are the
' literal values of the test configuration.
Imports DrataVia.ConnectionString
Imports DrataVia.Providers
Imports Xunit

' Connection keeps one provider for the whole process, and tests that resolve aliases (all that
' reach a database) run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Namespace Data

    ''' <summary>
    ''' Connection (DrataVia.ConnectionString) resolving aliases of app.config's connectionStrings through the configured
    ''' ConnectionStringProvider.
    ''' </summary>
    Public Class ConnectionStringTests

        <Fact>
        Public Sub ProviderTypeComesFromProviderName()
            Dim connection As New Connection("DVTestMySql")

            Assert.Equal(ConnectionStringProvider.ProviderTypes.MySQL, connection.ProviderType)
            Assert.Equal("Server=127.0.0.1;Database=dvtest;User ID=dv;Password=pw", connection.ConnectionString)
        End Sub

        <Fact>
        Public Sub EachConnectionKeepsItsOwnAlias()
            Dim mysql As New Connection("DVTestMySql")
            ' Two connections built one after the other each resolve their own alias, so the
            ' second does not change what the first reports.
            Dim typed As New Connection("DVTestTyped")

            Assert.Equal("DVTestMySql", mysql.ConnectionStringAlias)
            Assert.Equal(ConnectionStringProvider.ProviderTypes.MySQL, mysql.ProviderType)
            Assert.Equal("Server=127.0.0.1;Database=dvtest;User ID=dv;Password=pw", mysql.ConnectionString)
            Assert.Equal("Data Source=orcl;User Id=dv", typed.ConnectionString)
        End Sub

        <Fact>
        Public Sub UnknownAliasFallsBackToConnectionString()
            Dim connection As New Connection("DVTestNoSuchAlias")

            ' The fallback shows in the alias itself, not only in the resolved string.
            Assert.Equal("ConnectionString", connection.ConnectionStringAlias)
            ' The expected value comes from a direct lookup, so the test does not depend on the
            ' fallback entry's content. The next check stops two empty strings from passing as
            ' equal.
            Assert.Equal(New Connection("ConnectionString").ConnectionString, connection.ConnectionString)
            Assert.False(String.IsNullOrEmpty(connection.ConnectionString))
        End Sub

        <Fact>
        Public Sub EncryptedValueIsDecrypted()
            ' The value in app.config is "@" followed by Encryption.EncQueryStr of the string below.
            Dim connection As New Connection("DVTestEncrypted")

            Assert.Equal("Server=127.0.0.1;Database=secretdb;User ID=dv;Password=pw", connection.ConnectionString)
            ' The decrypted entry still takes its provider type from the configuration.
            Assert.Equal(ConnectionStringProvider.ProviderTypes.SQLServer, connection.ProviderType)
        End Sub

        <Fact>
        Public Sub ProviderTypeKeyIsReadAndStrippedWhenProviderNameSaysNothing()
            Dim connection As New Connection("DVTestTyped")

            Assert.Equal(ConnectionStringProvider.ProviderTypes.Oracle, connection.ProviderType)
            ' The resolved string no longer carries the provider-type key that produced Oracle.
            Assert.Equal("Data Source=orcl;User Id=dv", connection.ConnectionString)
        End Sub

    End Class

End Namespace
