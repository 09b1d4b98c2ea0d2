''' <summary>
''' Holds the settings a mobile client reads: theme parts, each a color or an image identified by Id
''' with its Value kept as text, an ordered list of menu entries, and two free-text settings for
''' inbox sorting and item details. Each MenuDefinition turns its Type and Info into a relative
''' route through Url, and types with no route there yield an empty string. The two lists start
''' empty rather than Nothing, so entries can be added to a new instance straight away.
''' </summary>
<Serializable()> Public NotInheritable Class MobileConfig
    Inherits LorvavexConfig
    Public Enum MobileThemePartType
        [Color] = 0
        Image = 1
    End Enum
    <Serializable()> Public Class MobileThemePartDefinition
        Public Property Id As String
        Public Property Name As String
        Public Property Type As MobileThemePartType
        Public Property Value As String
    End Class

    ''' <summary>
    ''' Inbox, Library, Links and Objects are aliases that share the values of Items, Processes,
    ''' Link and OfflineForms, so a menu typed Inbox, for example, takes the Items branch of Url.
    ''' </summary>
    Public Enum MenuDefinitionType
        Processes = 1
        Items = 2
        WebView = 3
        Map = 4
        OfflineForms = 5
        StartItem = 6
        Subtitle = 7
        Link = 8

        ' Nomes usados pelo menu do aplicativo (PWA.Master de DrataVia.WFWorkflow.UI).
        Inbox = Items
        Library = Processes
        Links = Link
        Objects = OfflineForms
    End Enum


    <Serializable()> Public Class MenuDefinition
        Public Property Id As String
        Public Property Name As String
        Public Property Type As MenuDefinitionType
        Public Property Info As String

        Public ReadOnly Property Url() As String
            Get
                Dim tmpUrl As String = Nothing
                Select Case Me.Type
                    Case MenuDefinitionType.Processes
                        tmpUrl = "lorvavex/procs/"
                    Case MenuDefinitionType.Items
                        tmpUrl = "lorvavex/items/"
                        If Not String.IsNullOrWhiteSpace(Me.Info) Then
                            ' A numeric Info is used as a process id: Info "42" gives
                            ' "lorvavex/items/inbox/?procid=42". Any other text is appended as a path.
                            If IsNumeric(Me.Info) Then
                                tmpUrl &= "inbox/?procid=" & Me.Info
                            Else
                                ' No separator is added, so Info "archive/" gives
                                ' "lorvavex/items/archive/".
                                tmpUrl &= Me.Info
                            End If
                        Else
                            tmpUrl &= "inbox/"
                        End If
                    Case MenuDefinitionType.OfflineForms
                        tmpUrl = "alvitix/forms/offline/"
                    Case MenuDefinitionType.Map
                        ' The doubled braces leave a literal placeholder, so Info "7" gives
                        ' "lorvavex/map/7/{coord}/".
                        tmpUrl = String.Format("lorvavex/map/{0}/{{coord}}/", Me.Info)
                    Case MenuDefinitionType.WebView
                        ' Info is used unchanged as the whole address.
                        tmpUrl = Me.Info
                    Case MenuDefinitionType.StartItem
                        ' Info "12" gives "lorvavex/procs/12/items/". An empty Info leaves
                        ' "lorvavex/procs//items/".
                        tmpUrl = String.Format("lorvavex/procs/{0}/items/", Me.Info)
                End Select
                ' Subtitle, Link and its alias Links have no case, so they return an empty string,
                ' as does a WebView whose Info is Nothing.
                Return If(tmpUrl, String.Empty)
            End Get
        End Property
    End Class

    Public Property Theme As IList(Of MobileThemePartDefinition) = New List(Of MobileThemePartDefinition)
    Public Property Menus As IList(Of MenuDefinition) = New List(Of MenuDefinition)
    Public Property InboxSortInfo As String = String.Empty
    Public Property DetailsInfo As String = String.Empty
End Class
