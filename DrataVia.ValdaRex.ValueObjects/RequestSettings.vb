''' <summary>
''' What the current request asks of the portal: the page, the action decoded from the ACTION
''' query value and the addresses built for it. Management.Settings.Request keeps one per request.
''' </summary>
<Serializable()>
Public Class RequestSettings

    ''' <summary>
    ''' Travels encrypted in the ACTION query value, so the numbers must stay as they are. A plain
    ''' page view carries no ACTION and is None; the other names for 0 are the ones modules test
    ''' for that view. Republishing calls a page with ACTION 10 (Publish), and so does the page editor's hidden frame
    ''' (PublishEnd): that request publishes the page's contents and ends the publication. The page list's
    ''' preview sends 2.
    ''' </summary>
    Public Enum RequestAction As Integer
        None = 0
        NoAction = None
        ViewPage = None
        View = None
        Page = None
        Load = None
        DefaultAction = None

        Edit = 1
        Add = 2
        Design = 3
        Properties = 4
        ContentSettings = 5
        Configuration = 6
        Conf = Configuration
        PrintPreview = 2
        ModalEditor = 8
        Review = 9
        Publish = 10
        PublishAndExit = 11
        PublishParts = 12
        PublishEnd = Publish
        PublishApp = 14
        Unpublish = 15
        Waiting = 16
        Approve = 17
        ApproveEnd = 18
        Refuse = 19
        PageApproved = Publish
        Refresh = 21
        ForceRefresh = 22
        GoOnline = 23
        DisplayAdminEdit = 24
        DisplayPageEditor = 25
        DisplayInsertModuleControl = 26
        PageNotFound = 27
        Manage = 28

        Login = 30
        LoginSSL = 31
        Logout = 32
        ForgotPassword = 33
        ChangePassword = 34
        Register = 35
        VerificationCode = 36

        LoadSettings = 40
        EditSettings = 41
        LoadPopupSettings = 42
        EditPopupSettings = 43
        OpenAttachment = 44
        ChangeModulePermissions = 45
        AutoTranslation = 46
        Copy = 47
        Submit = 48

        Search = 50
        SearchQuery = 51
        ViewQuery = 52
        Show = 53
        ShowTag = 54
        Tag = 55
        Filtered = 56
        List = 57
        All = 58
        Sort = 59
        SortBy = 60
        GoNext = 61
        GoPrevious = 62

        Site = 70
        Article = 71
        Content = 72
        Document = 73
        File = 74
        Resource = 75
        Service = 76
    End Enum

    Public Property Action As RequestAction
    Public Property CurrentPage As PortalPage
    ''' <summary>
    ''' Scheme, host, port and application root, ending in "/".
    ''' </summary>
    Public Property SiteURL As String
    ''' <summary>
    ''' Friendly address of the current page.
    ''' </summary>
    Public Property ReturnURL As String

    ''' <summary>
    ''' The page is shown in one of the editor displays.
    ''' </summary>
    Public ReadOnly Property IsEditMode As Boolean
        Get
            Return Action = RequestAction.DisplayAdminEdit OrElse Action = RequestAction.DisplayPageEditor OrElse Action = RequestAction.DisplayInsertModuleControl
        End Get
    End Property

    ''' <summary>
    ''' Contents show what is published; editing and content settings work on their
    ''' configuration instead (as Management.Content.GetMetaValues).
    ''' </summary>
    Public ReadOnly Property IsVisualizationMode As Boolean
        Get
            Return Not (IsEditMode OrElse Action = RequestAction.ContentSettings OrElse Action = RequestAction.Edit)
        End Get
    End Property

    ''' <summary>
    ''' Modules load their data again instead of keeping what view state holds.
    ''' </summary>
    Public ReadOnly Property NeedsRefresh As Boolean
        Get
            Return Action = RequestAction.Refresh OrElse Action = RequestAction.ForceRefresh
        End Get
    End Property

    Public ReadOnly Property CurrentCulture As String
        Get
            Return DrataVia.Library.Settings.CurrentCulture
        End Get
    End Property

    Public ReadOnly Property IsWindowsAuthentication As Boolean
        Get
            Return DrataVia.Library.Settings.IsWindowsAuthentication
        End Get
    End Property

    ''' <summary>
    ''' Users belong to one subportal (owner) each.
    ''' </summary>
    Public ReadOnly Property EncapsulateUsers As Boolean
        Get
            Return DrataVia.Library.Settings.EncapsulateOwner
        End Get
    End Property

End Class
