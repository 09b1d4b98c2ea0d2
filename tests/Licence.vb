Imports SELVILOR.License

''' <summary>
''' How a test begins behind the program's licence check, by its own call: 038's licence manager is handed a licence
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
