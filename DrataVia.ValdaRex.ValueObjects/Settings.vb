Imports System.Web
Imports System.Web.Hosting

''' <summary>
''' Portal-wide settings. Management.Settings keeps them in the file ValdaRex.Settings inside the
''' content folder (BasePath) and in Application("WFSettings"). Only fields are stored, so the
''' root paths and every physical path are worked out again from the running application.
''' </summary>
<Serializable()>
Public Class Settings

    ''' <summary>
    ''' Byte values, because the configuration page lists them with CByte.
    ''' </summary>
    Public Enum ViewStateTypes As Byte
        [Default] = 0
        Compressed = 1
        Hidden = 2
        Session = 3
        LocalStorage = 4
    End Enum

    ''' <summary>
    ''' Folder of the portal content under the application root.
    ''' </summary>
    Public Const DefaultBasePath As String = "WFContent/"

    Public Sub New()
        Paths = New PathsClass(DefaultBasePath)
    End Sub

#Region "Stored values"

    Public Property DefaultContainer As Integer
    Public Property DefaultTemplate As String
    Public Property EmailLogin As Boolean
    Public Property EnablePageExport As Boolean
    Public Property EnableSelfRegistering As Boolean
    Public Property CompatibilityMode As Boolean
    Public Property LastScheduleExecution As Date
    Public Property LoadControls As String
    Public Property LoginText As String = String.Empty
    Public Property Logo As String
    Public Property SiteTitle As String
    Public Property Theme As String
    Public Property ThemeCustomBackground As String
    Public Property Languages As String
    Public Property ViewstateType As ViewStateTypes
    Public Property HomePageId As Integer
    Public Property Paths As PathsClass

#End Region

    ''' <summary>
    ''' The content folder the settings file lives in.
    ''' </summary>
    Public ReadOnly Property BasePath As String
        Get
            If Paths Is Nothing OrElse String.IsNullOrWhiteSpace(Paths.BasePath) Then Return DefaultBasePath
            Return Paths.BasePath
        End Get
    End Property

    ''' <summary>
    ''' Read from the "ValdaRex.SiteOnline" setting; when it is false the portal pages go to the
    ''' maintenance page.
    ''' </summary>
    Public ReadOnly Property SiteOnline As Boolean
        Get
            Return DrataVia.Library.Settings.GetSetting(Of Boolean)("ValdaRex.SiteOnline", True)
        End Get
    End Property

    ''' <summary>
    ''' Virtual paths (ending in "/") and their physical counterparts (ending in the directory
    ''' separator). Root and RootContent come from the application; the others are set by
    ''' Management.Settings from them.
    ''' </summary>
    <Serializable()>
    Public Class PathsClass

        Public Sub New()
            Me.New(DefaultBasePath)
        End Sub

        Public Sub New(ByVal BasePath As String)
            Me.BasePath = BasePath
        End Sub

        Public Property BasePath As String
        Public Property Admin As String
        Public Property AppData As String
        Public Property Containers As String
        Public Property Modules As String
        Public Property Pages As String
        Public Property SubPortal As String
        Public Property Templates As String
        Public Property Users As String

        ''' <summary>
        ''' Virtual root of the application, "/" for a root site.
        ''' </summary>
        Public ReadOnly Property Root As String
            Get
                Dim appRoot As String = HostingEnvironment.ApplicationVirtualPath
                If String.IsNullOrEmpty(appRoot) Then appRoot = "/"
                If Not appRoot.EndsWith("/") Then appRoot &= "/"
                Return appRoot
            End Get
        End Property

        ''' <summary>
        ''' Virtual content folder: Root followed by BasePath, e.g. "/WFContent/".
        ''' </summary>
        Public ReadOnly Property RootContent As String
            Get
                Dim content As String = If(BasePath, String.Empty).Replace("\", "/").Trim("/"c)
                If content = String.Empty Then Return Root
                Return Root & content & "/"
            End Get
        End Property

        ''' <summary>
        ''' Scheme, host and port of the site, without a trailing slash, so that BaseURL &amp; Root
        ''' is the site address. "ValdaRex.ResponseScheme" replaces the request's scheme; outside a
        ''' request the "WFFramework.SiteURL" setting is used.
        ''' </summary>
        Public ReadOnly Property BaseURL As String
            Get
                Dim siteUri As Uri = Nothing
                If HttpContext.Current IsNot Nothing AndAlso HttpContext.Current.Request IsNot Nothing Then
                    siteUri = HttpContext.Current.Request.Url
                Else
                    Uri.TryCreate(DrataVia.Library.Settings.GetSetting(Of String)("WFFramework.SiteURL", String.Empty), UriKind.Absolute, siteUri)
                End If
                If siteUri Is Nothing Then Return String.Empty

                Dim scheme As String = DrataVia.Library.Settings.GetSetting(Of String)("ValdaRex.ResponseScheme", String.Empty)
                If String.IsNullOrEmpty(scheme) Then scheme = siteUri.Scheme
                Return scheme & Uri.SchemeDelimiter & siteUri.Authority
            End Get
        End Property

        Public ReadOnly Property RootPhysical As String
            Get
                Dim physical As String = HostingEnvironment.ApplicationPhysicalPath
                If String.IsNullOrEmpty(physical) Then physical = AppDomain.CurrentDomain.BaseDirectory
                Return WithSeparator(physical)
            End Get
        End Property

        Public ReadOnly Property RootContentPhysical As String
            Get
                Return GetPhysical(RootContent)
            End Get
        End Property

        Public ReadOnly Property AdminPhysical As String
            Get
                Return GetPhysical(Admin)
            End Get
        End Property

        Public ReadOnly Property AppDataPhysical As String
            Get
                Return GetPhysical(AppData)
            End Get
        End Property

        Public ReadOnly Property ContainersPhysical As String
            Get
                Return GetPhysical(Containers)
            End Get
        End Property

        Public ReadOnly Property ModulesPhysical As String
            Get
                Return GetPhysical(Modules)
            End Get
        End Property

        Public ReadOnly Property PagesPhysical As String
            Get
                Return GetPhysical(Pages)
            End Get
        End Property

        Public ReadOnly Property SubPortalPhysical As String
            Get
                Return GetPhysical(SubPortal)
            End Get
        End Property

        Public ReadOnly Property TemplatesPhysical As String
            Get
                Return GetPhysical(Templates)
            End Get
        End Property

        Public ReadOnly Property UsersPhysical As String
            Get
                Return GetPhysical(Users)
            End Get
        End Property

        ''' <summary>
        ''' Maps a virtual path of this application to the disk. Outside ASP.NET the path is taken
        ''' relative to RootPhysical.
        ''' </summary>
        Private Function GetPhysical(ByVal virtualPath As String) As String
            If String.IsNullOrEmpty(virtualPath) Then Return RootPhysical
            Dim physical As String = Nothing
            If HostingEnvironment.IsHosted Then physical = HostingEnvironment.MapPath(virtualPath)
            If String.IsNullOrEmpty(physical) Then
                Dim relative As String = virtualPath
                If relative.StartsWith(Root) Then relative = relative.Substring(Root.Length)
                physical = IO.Path.Combine(RootPhysical, relative.TrimStart("/"c).Replace("/"c, IO.Path.DirectorySeparatorChar))
            End If
            Return WithSeparator(physical)
        End Function

        Private Shared Function WithSeparator(ByVal physical As String) As String
            If Not physical.EndsWith(IO.Path.DirectorySeparatorChar.ToString) Then physical &= IO.Path.DirectorySeparatorChar
            Return physical
        End Function

    End Class

End Class
