' Resolves a DAProvider for a ConnectionStringProvider.ProviderTypes value from a shared
' collection that is filled once, on the first request, from the DrataVia/DAProviders
' configuration section. GetProvider always calls LoadProviders first. LoadProviders uses
' double-checked locking on a shared lock object, so concurrent first calls build the collection
' only once. Providers are looked up by fixed names, so configuration entries must use those names
' for a lookup to succeed.
Imports System.Configuration
Imports System.Web.Configuration
Imports DrataVia.Providers

Namespace Provider
    Public Class DAProviderManagement
        Private Shared _providers As DAProviderCollection = Nothing
        Private Shared _Lock As New Object

        ''' <summary>
        ''' Default shares the SQLServer entry. A type with no Case, or a name missing from the
        ''' collection, leaves the result Nothing, so callers must check it.
        ''' </summary>
        Public Shared Function GetProvider(ByVal ProviderType As ConnectionStringProvider.ProviderTypes) As DAProvider
            LoadProviders()
            Dim NativeProvider As DAProvider = Nothing
            Select Case ProviderType
                Case ConnectionStringProvider.ProviderTypes.OleDb
                    NativeProvider = _providers.Item("OleDb")
                Case ConnectionStringProvider.ProviderTypes.Oracle
                    NativeProvider = _providers.Item("Oracle")
                Case ConnectionStringProvider.ProviderTypes.OracleODP
                    NativeProvider = _providers.Item("OracleODP")
                Case ConnectionStringProvider.ProviderTypes.MySQL
                    NativeProvider = _providers.Item("MySQL")
                Case ConnectionStringProvider.ProviderTypes.SQLServer, ConnectionStringProvider.ProviderTypes.Default
                    NativeProvider = _providers.Item("SQLServer")
            End Select
            Return NativeProvider
        End Function

        ''' <summary>
        ''' Loads the providers.
        ''' </summary>
        Private Shared Sub LoadProviders()
            ' Avoid claiming lock if providers are already loaded
            If _providers Is Nothing Then
                SyncLock _Lock
                    ' Do this again to make sure _provider is still null
                    If _providers Is Nothing Then
                        ' Get a reference to the <DAProviders> section
                        Dim section As DAProviderSection = _
                           CType(WebConfigurationManager.GetSection("DrataVia/DAProviders"), DAProviderSection)

                        ' Load registered providers
                        Dim loaded As New DAProviderCollection()
                        ' If the DrataVia/DAProviders section is missing, a single SQLServer
                        ' provider is registered in code, so SQLServer and Default still resolve.
                        If section Is Nothing Then
                            section = New DAProviderSection
                            Dim provider As New System.Configuration.ProviderSettings
                            provider.Name = "SQLServer"
                            ' Type uses the "type, assembly" form, which InstantiateProviders
                            ' resolves when it creates the instance.
                            provider.Type = "DrataVia.DataAccess.Providers.SQLServer,DrataVia.DataAccess"
                            section.Providers.Add(provider)
                        End If
                        ' Creates one instance per settings entry, requires each to derive from
                        ' DAProvider, and adds it to loaded. DAProviderCollection.Add also rejects
                        ' anything that is not a DAProvider.
                        ProvidersHelper.InstantiateProviders _
                            (section.Providers, loaded, _
                           GetType(DAProvider))
                        ' The collection is published only after it is fully filled, so threads
                        ' that skip the lock never see a partial set.
                        _providers = loaded
                    End If
                End SyncLock
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Configuration section whose providers element lists the name and type of each provider to
    ''' load.
    ''' </summary>
    Public Class DAProviderSection
        Inherits ConfigurationSection

        <ConfigurationProperty("providers")> _
        Public ReadOnly Property Providers() _
          As  _
          ProviderSettingsCollection
            Get
                Return CType(MyBase.Item("providers"), ProviderSettingsCollection)
            End Get
        End Property

    End Class
End Namespace
