''' <summary>
''' Fixed values of the portal.
''' </summary>
Public Class Constants

    ''' <summary>
    ''' Joins the fields of an encrypted download link; a control character never found in a path,
    ''' a date or an id.
    ''' </summary>
    Public Const DummyChar As Char = ChrW(30)

    ''' <summary>
    ''' Id of the main (site) subportal, whose root area holds the site home page.
    ''' </summary>
    Public Const MainSubPortal As Integer = -1

    ''' <summary>
    ''' Role of the site administrators (SpecialRoles.SuperUser).
    ''' </summary>
    Public Const SiteAdministratorId As Integer = -1

    ''' <summary>
    ''' Built-in roles that stand in access lists beside the role ids. Authenticated (-2) and
    ''' Anonymous (-6) are the framework's registered users and guests.
    ''' </summary>
    Public Enum SpecialRoles As Integer
        SuperUser = -1
        Authenticated = -2
        SubPortalAdministrator = -3
        AreaAdministrator = -4
        AccessControl = -5
        Anonymous = -6
        ContentAdministrator = -7
    End Enum

    ''' <summary>
    ''' State of a page. Active and Inactive are the published / not published choices of the page
    ''' list filter (1 and 2).
    ''' </summary>
    Public Enum PageStatus As Integer
        Active = 1
        Inactive = 2
        Creation = 3
        CreateApproval = 4
        Published = 5
        Revision = 6
        Alteracao = Revision
        RevisionApproval = 7
        Restored = 8
        Draft = 9
    End Enum

    ''' <summary>
    ''' Period listed by the birthdays module ("listmode" values 0, 1 and 2).
    ''' </summary>
    Public Enum ListMode As Short
        Today = 0
        CurrentWeek = 1
        CurrentMonth = 2
    End Enum

    ''' <summary>
    ''' Position of a grid pager ("pagermode" values).
    ''' </summary>
    Public Enum PagerMode As Integer
        Bottom = 0
        Top = 1
        BottomTop = 2
    End Enum

    ''' <summary>
    ''' Outcome of Management.Modules.ImportModule. Success is a newly registered module.
    ''' </summary>
    Public Enum ModuleImportResult As Integer
        Imported = 1
        Success = Imported
        Updated = 2
        WithoutInterface = 3
        Errors = 4
    End Enum

    ''' <summary>
    ''' Request kinds sent as the ACTION value of a page address.
    ''' </summary>
    Public Enum RequestType As Integer
        Preview = RequestSettings.RequestAction.PrintPreview
    End Enum

End Class
