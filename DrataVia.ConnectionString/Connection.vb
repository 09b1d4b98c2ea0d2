' Resolves a connection string by alias through one provider that all instances share and that the
' first constructor creates. The constructors load that provider. GetConnectionString then asks it
' to resolve an alias and copies its provider type, string and alias into this instance's fields,
' which the read-only properties return. The provider type comes from the web application's config
' section, or from a built-in type name when that section is absent.
Imports DrataVia.Interfaces
Imports DrataVia.ConfigurationElements
Imports DrataVia.Providers

Imports System.Data.SqlClient

Imports System.Web
Imports System.Web.Configuration
Imports System.Configuration
Imports DrataVia.Monitoring

Public Class Connection

#Region " Properties "

    Public ReadOnly Property ProviderType() As ConnectionStringProvider.ProviderTypes
        Get
            Return _ProviderType
        End Get
    End Property

    Public ReadOnly Property ConnectionString() As String
        Get
            Return _ConnectionString
        End Get
    End Property

    Public ReadOnly Property ConnectionStringAlias() As String
        Get
            Return _Alias
        End Get
    End Property

#End Region


#Region " Constructors "
    Public Sub New(ByVal ConnectionAlias As String)
        LoadProviders()
        GetConnectionString(ConnectionAlias)
    End Sub

    ''' <summary>
    ''' These properties stay unset until GetConnectionString is called.
    ''' </summary>
    Public Sub New()

        LoadProviders()
    End Sub
#End Region

#Region "  Public Method's  "


    Public Sub GetConnectionString(ByVal ConnectionAlias As String)
        ' The shared provider leaves its result in its own properties, so the lock keeps another
        ' thread's lookup from running between this call and the reads below.
        SyncLock (_lock)
            _provider.GetConnectionString(ConnectionAlias)
            _ProviderType = _provider.ProviderType
            _ConnectionString = _provider.ConnectionString
            _Alias = _provider.Alias
        End SyncLock
    End Sub

    ''' <summary>
    ''' The alias of the default connection, the one the provider falls back to.
    ''' </summary>
    Public Shared Function GetDefaultCnString() As String
        Return "ConnectionString"
    End Function

    Public Function ListAliases() As ArrayList
        Return _provider.ListConnectionStringAlias
    End Function
#End Region

#Region " Private Members "
    ''' <summary>
    ''' Shared, so every Connection uses the same provider. Each instance keeps its own copy of
    ''' what the provider resolved for it, so the properties of one instance never change when
    ''' another resolves an alias.
    ''' </summary>
    Private Shared _provider As ConnectionStringProvider = Nothing
    Private Shared _lock As New Object
    Private _ProviderType As ConnectionStringProvider.ProviderTypes
    Private _ConnectionString As String
    Private _Alias As String


    Private Sub LoadProviders()
        ' The outer check skips the lock once the provider exists. The inner check stops two
        ' threads that both saw Nothing from each creating a provider.
        If _provider Is Nothing Then
            SyncLock (_lock)
                If _provider Is Nothing Then

                    Dim section As ConnectionStringProviderSection = WebConfigurationManager.GetWebApplicationSection("DrataVia/ConnectionStringProvider")
                    ' This type is used only when the config section is missing.
                    Dim ProviderTypeName As String = "DrataVia.BaseProviders.WFConnectionStringProvider, DrataVia.BaseProviders"

                    If Not section Is Nothing Then
                        ProviderTypeName = section.Provider
                    End If

                    _provider = CType(System.Web.Configuration.ProvidersHelper.InstantiateProvider(New ProviderSettings("CONNString", ProviderTypeName), GetType(ConnectionStringProvider)), ConnectionStringProvider)

                    ' If no provider comes back, an error event is raised and _provider stays
                    ' Nothing, so the next construction tries again.
                    If _provider Is Nothing Then
                        Events.Raise(DrataVia.Monitoring.EventTypes.Error, "ConnectionString", "ConnectionStringProvider not found", EventCodes.Error_Security_Configuration_More_Info, _provider)
                    End If

                End If
            End SyncLock
        End If

    End Sub
#End Region

End Class
