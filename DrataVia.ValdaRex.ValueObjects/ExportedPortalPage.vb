''' <summary>
''' Bundles a portal page's title, alias, meta tags, keywords, reader and editor lists, and
''' local-only and system flags with its ContentConfig entries, as a serializable object with no
''' mapping attributes. The constructor starts ContentConfigList as an empty list, so entries can be
''' added at once. The setter accepts any list, Nothing included, and the getter hands back that
''' same reference. Unlike ExportedContent, the string getters have no empty-string fallback, so
''' unset values read back as Nothing. List lookups such as Contains and Remove match entries
''' through ContentConfig.Equals, which compares ContentId only.
''' </summary>
<Serializable()>
Public Class ExportedPortalPage
    Private _Title As String
    Private _Alias As String
    Private _MetaTags As String
    Private _Keywords As String
    Private _Readers As String
    Private _Editors As String
    Private _LocalOnly As Boolean
    Private _SystemPage As Boolean
    Private _ContentConfigList As List(Of ContentConfig)

    Public Sub New()
        ContentConfigList = New List(Of ContentConfig)
    End Sub

    Public Property Title() As String
        Get
            Return _Title
        End Get
        Set(value As String)
            _Title = value
        End Set
    End Property

    Public Property [Alias]() As String
        Get
            Return _Alias
        End Get
        Set(value As String)
            _Alias = value
        End Set
    End Property
    Public Property MetaTags() As String
        Get
            Return _MetaTags
        End Get
        Set(value As String)
            _MetaTags = value
        End Set
    End Property
    Public Property Keywords() As String
        Get
            Return _Keywords
        End Get
        Set(value As String)
            _Keywords = value
        End Set
    End Property
    Public Property Readers() As String
        Get
            Return _Readers
        End Get
        Set(value As String)
            _Readers = value
        End Set
    End Property

    Public Property Editors() As String
        Get
            Return _Editors
        End Get
        Set(value As String)
            _Editors = value
        End Set
    End Property

    Public Property LocalOnly() As Boolean
        Get
            Return _LocalOnly
        End Get
        Set(value As Boolean)
            _LocalOnly = value
        End Set
    End Property

    Public Property SystemPage() As Boolean
        Get
            Return _SystemPage
        End Get
        Set(value As Boolean)
            _SystemPage = value
        End Set
    End Property

    Public Property ContentConfigList() As List(Of ContentConfig)
        Get
            Return _ContentConfigList
        End Get
        Set(value As List(Of ContentConfig))
            _ContentConfigList = value
        End Set
    End Property

End Class
