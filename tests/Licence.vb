Imports SELVILOR.License

''' <summary>
''' How a test begins behind the program's licence check, by its own call: SELVILOR.License's licence manager is handed a licence
''' in force with the features the job asks (the GUIDs the code passes to IsFeatureLicensed and GetLicensedFeatureInfo,
''' the modules' ModuleGUIDs), through reflection on its private shared field, in the test's domain and in the hosted
''' site's; Dispose forgets it again (ResetLicense), so the program reads its licence file as before. No file, key or
''' setting of the program is made or changed.
''' </summary>
Public NotInheritable Class Licence
    Implements IDisposable

    Private ReadOnly sites As SiteHost()

    Private Sub New(sites As SiteHost())
        Me.sites = sites
    End Sub

    ''' <summary>A licence in force with these features, here and in the site's domain (SiteHost.Current), until Dispose.</summary>
    Public Shared Function Grant(ParamArray features As String()) As Licence
        Return GrantOn({SiteHost.Current}, features)
    End Function

    ''' <summary>The same, in the domains of the sites given.</summary>
    Public Shared Function GrantOn(sites As SiteHost(), ParamArray features As String()) As Licence
        HandIn(features)
        For Each site In sites
            site.GrantLicence(features)
        Next
        Return New Licence(sites)
    End Function

    ''' <summary>Hands the licence manager of the calling domain a licence in force with the features.</summary>
    Friend Shared Sub HandIn(features As String())
        Dim licence As New Objects.License With {.Customer = "test", .ServerName = "ANY", .Status = Constantes.LicenseStatusValues.OK,
            .Features = features.Select(Function(f) New Objects.Feature With {.FeatureGuid = f, .FeatureName = f, .FeatureValue = 1000}).ToList()}
        GetType(Manager).GetField("_License", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, licence)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Manager.ResetLicense()
        For Each site In sites
            site.ResetLicence()
        Next
    End Sub

End Class

''' <summary>The features the program's code asks the licence for, named by what asks them (Licence.Grant takes them).</summary>
Public Module Features
    ''' <summary>The administration (the admin master, User.HasAdminAccess).</summary>
    Public Const Administration As String = "94FE5D41-99B9-44b1-B4C0-3EFE7205913B"
    ''' <summary>The portal's administration pages (menus, menu translations, messages, areas, headers and footers).</summary>
    Public Const PortalAdministration As String = "F78CAF5A-2369-4a20-9E4A-F5B749B2EDFF"
    ''' <summary>The access and tracking reports.</summary>
    Public Const AccessReports As String = "9C8908EF-1EA9-4ec4-B1F0-D2E86694E0D0"
    ''' <summary>Sub-portals.</summary>
    Public Const SubPortals As String = "B2A67DE3-DC04-42b3-8401-FA3E0B9659A9"
    ''' <summary>The news (sections, news, the news modules).</summary>
    Public Const News As String = "48B88648-9379-4986-BFBC-313AE5334C12"
    ''' <summary>The workflow (the item's window, the work area and the workflow's modules).</summary>
    Public Const Workflow As String = "9F44E6EE-87D0-420F-BDE5-F66F345AE2D3"
    ''' <summary>The process list.</summary>
    Public Const Processes As String = "1812EFD9-98E8-4059-AFBD-47F3752C25C7"
    ''' <summary>The forms' designers and lists (new and old forms).</summary>
    Public Const FormsDesigner As String = "ED8E462C-FACD-47B0-A6E6-6B082281F43C"
    ''' <summary>The forms' and reports' modules on pages (form container, LorvavexForm/Report, the workflow's form container).</summary>
    Public Const FormModules As String = "502B4428-8C02-4FCF-AC19-A0CC2505BD96"
    ''' <summary>The mobile forms.</summary>
    Public Const MobileForms As String = "3E74D746-C5AA-4D97-B7F3-CECD67340A39"
    ''' <summary>The dynamic reports' module.</summary>
    Public Const DynamicReports As String = "9427CAD2-4F01-4723-8662-0A5ADF8EDBAA"
    ''' <summary>The gallery's editor.</summary>
    Public Const Gallery As String = "71908ACA-C577-4D9D-867C-740DB6BD5384"
    ''' <summary>The RSS feeds' list.</summary>
    Public Const RssFeeds As String = "47218778-4694-41B7-A98D-C66B87B13574"
    ''' <summary>Contents' approval (the publishing manager, last published).</summary>
    Public Const Approval As String = "A7642549-6E88-46AE-9C3E-F23A955A3161"
End Module
