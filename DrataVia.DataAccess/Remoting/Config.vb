Imports System.Configuration
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp

Namespace Global.DrataVia.Remoting

    ''' <summary>
    ''' The DrataVia/Remoting section. The remoting service listens on port; clients reach it at url
    ''' (for example tcp://127.0.0.1:8765). Without the section, or with enabled="false", nothing is
    ''' registered and every proxy runs in the caller's own process.
    ''' </summary>
    Public Class RemotingSection
        Inherits ConfigurationSection

        <ConfigurationProperty("enabled", DefaultValue:=True)>
        Public ReadOnly Property Enabled() As Boolean
            Get
                Return CBool(Me("enabled"))
            End Get
        End Property

        <ConfigurationProperty("url", DefaultValue:="")>
        Public ReadOnly Property Url() As String
            Get
                Return CStr(Me("url"))
            End Get
        End Property

        <ConfigurationProperty("port", DefaultValue:=0)>
        Public ReadOnly Property Port() As Integer
            Get
                Return CInt(Me("port"))
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Registers proxy types with .NET Remoting from the named section: as well-known client types
    ''' (so New gives a proxy to the remote service) or, in the service, as SingleCall service types
    ''' published under their full type name. Registration is per AppDomain and is done once per
    ''' type; channels are registered once.
    ''' </summary>
    Public Class Config
        Private Shared _Lock As New Object
        Private Shared _ServerChannel As IChannel
        Private Shared _ClientChannel As IChannel
        Private _Section As RemotingSection
        Private _IsConfigured As Boolean = False

        Public Sub New(ByVal sectionName As String)
            _Section = TryCast(ConfigurationManager.GetSection(sectionName), RemotingSection)
        End Sub

        ''' <summary>
        ''' True once a type was registered through this instance, so calls on it go through remoting.
        ''' </summary>
        Public ReadOnly Property IsConfigured() As Boolean
            Get
                Return _IsConfigured
            End Get
        End Property

        Public Sub ConfigRemotingClient(ByVal proxyType As Type)
            If _Section Is Nothing OrElse Not _Section.Enabled OrElse String.IsNullOrEmpty(_Section.Url) Then Exit Sub

            SyncLock _Lock
                If _ClientChannel Is Nothing AndAlso _ServerChannel Is Nothing Then
                    _ClientChannel = New TcpClientChannel("DrataVia.Client", New BinaryClientFormatterSinkProvider())
                    ChannelServices.RegisterChannel(_ClientChannel, False)
                End If
                If RemotingConfiguration.IsWellKnownClientType(proxyType) Is Nothing Then
                    RemotingConfiguration.RegisterWellKnownClientType(proxyType, _Section.Url.TrimEnd("/"c) & "/" & proxyType.FullName)
                End If
            End SyncLock
            _IsConfigured = True
        End Sub

        Public Sub ConfigRemotingServer(ByVal proxyType As Type)
            If _Section Is Nothing OrElse Not _Section.Enabled OrElse _Section.Port <= 0 Then Exit Sub

            SyncLock _Lock
                If _ServerChannel Is Nothing Then
                    ' Full filter level: commands travel ByRef and come back with their output values.
                    Dim provider As New BinaryServerFormatterSinkProvider()
                    provider.TypeFilterLevel = Global.System.Runtime.Serialization.Formatters.TypeFilterLevel.Full
                    _ServerChannel = New TcpServerChannel("DrataVia.Server", _Section.Port, provider)
                    ChannelServices.RegisterChannel(_ServerChannel, False)
                End If
                RemotingConfiguration.RegisterWellKnownServiceType(proxyType, proxyType.FullName, WellKnownObjectMode.SingleCall)
            End SyncLock
            _IsConfigured = True
        End Sub

    End Class

End Namespace
