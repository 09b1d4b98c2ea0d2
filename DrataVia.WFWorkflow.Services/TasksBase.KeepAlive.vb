' Periodic task that requests pages of the configured site so it stays loaded. It first fetches
' default.ashx and then preloadlibraries.aspx under the WFFramework.SiteURL setting. By default it
' runs from 06:00 to 22:00 every 10 minutes. It stays disabled unless Lorvavex.KeepAlive is true.
Imports DrataVia.Library.Setting.SettingsFactory
Public Class KeepAlive
    Inherits LorvavexPeriodicTaskBase
#Region "Base Implementations"
#Region "Task Properties"

    Protected Overrides ReadOnly Property TaskName As String
        Get
            Return "Lorvavex Site Keep Alive"
        End Get
    End Property

    Public Overrides ReadOnly Property TaskOrder As Integer
        Get
            Return 5
        End Get
    End Property

    Private _StartTime As TimeSpan?
    Protected Overrides Property StartTime As TimeSpan?
        Get
            If Not _StartTime.HasValue OrElse _StartTime Is Nothing Then
                _StartTime = New TimeSpan(06, 0, 0)
            End If
            Return _StartTime
        End Get
        Set(value As TimeSpan?)
            _StartTime = value
        End Set
    End Property

    Private _EndTime As TimeSpan?
    Protected Overrides Property EndTime As TimeSpan?
        Get
            If Not _EndTime.HasValue OrElse _EndTime Is Nothing Then
                _EndTime = New TimeSpan(22, 0, 0)
            End If
            Return _EndTime
        End Get
        Set(value As TimeSpan?)
            _EndTime = value
        End Set
    End Property

    Private _ExecDelay As TimeSpan?
    Protected Overrides Property ExecDelay As TimeSpan?
        Get
            If Not _ExecDelay.HasValue OrElse _ExecDelay Is Nothing Then
                ' Ten minutes between requests by default. The value is stored on first read.
                _ExecDelay = New TimeSpan(0, 10, 0)
            End If
            Return _ExecDelay
        End Get
        Set(value As TimeSpan?)
            _ExecDelay = value
        End Set
    End Property

    Private _IsDisabled As Boolean?
    Protected Overrides Property IsDisabled As Boolean
        Get
            If Not _IsDisabled.HasValue Then
                ' Off unless Lorvavex.KeepAlive is true. The setting is cached after the first
                ' read.
                _IsDisabled = Not Library.Settings.GetSetting(Of Boolean)("Lorvavex.KeepAlive", False)
            End If
            Return _IsDisabled.Value
        End Get
        Set(value As Boolean)
            _IsDisabled = value
        End Set
    End Property
#End Region
#End Region

#Region "Task Implementation"
    Protected Overrides Function ProcessItem() As Boolean

        Dim DefaultUrl As String = Library.Settings.GetSetting(Of String)("WFFramework.SiteURL", String.Empty)
        If String.IsNullOrWhiteSpace(DefaultUrl) Then
            Return False
        End If
        ' A slash is added only when missing, so a base ending in app or in app/ both give
        ' app/default.ashx.
        If Not DefaultUrl.EndsWith("/") Then
            DefaultUrl = String.Format("{0}/default.ashx", DefaultUrl)
        Else
            DefaultUrl = String.Format("{0}default.ashx", DefaultUrl)
        End If
        ' Only the request matters. Closing the response frees the connection. An error response
        ' throws out of ProcessItem and skips the second request.
        Net.WebRequest.Create(DefaultUrl).GetResponse().Close()

        ' The setting is read again because DefaultUrl now holds the first page's address.
        DefaultUrl = Library.Settings.GetSetting(Of String)("WFFramework.SiteURL", String.Empty)
        If String.IsNullOrWhiteSpace(DefaultUrl) Then
            Return False
        End If
        If Not DefaultUrl.EndsWith("/") Then
            DefaultUrl = String.Format("{0}/preloadlibraries.aspx", DefaultUrl)
        Else
            DefaultUrl = String.Format("{0}preloadlibraries.aspx", DefaultUrl)
        End If
        Net.WebRequest.Create(DefaultUrl).GetResponse().Close()

        ' Returns False on every path.
        Return False
    End Function
#End Region
End Class
