' Keeps one security configuration in application state under "WFSecurityConfs". The constructor
' uses that object if it exists, and otherwise reads "Security.info" from the root content folder
' and stores it there. Save writes Config back to the file and stores it again. Without the
' licensed feature, the constructor returns a new default config without touching state, and Save
' does nothing.
Imports SELVILOR.License

Imports System.Web
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.Library

Public Class SecurityConfig
    Public Config As ValueObjects.SecurityConfig

    Public Sub New()

        If Not Manager.IsFeatureLicensed("95DB7581-4BC1-4155-8A5A-274E6705A71A") Then
            Config = New ValueObjects.SecurityConfig
            Exit Sub
        End If

        If HttpContext.Current.Application("WFSecurityConfs") Is Nothing Then
            'Loads the security configuration file
            Dim filepath As String = Settings.AppSettings.Paths.RootContentPhysical & "Security.info"
            ' A missing file gives a default config, which is still stored in application state.
            If Not Files.FileExists(filepath) Then
                Config = New ValueObjects.SecurityConfig
            Else
                Dim readError As String = Nothing
                Config = CType(Library.Objects.GetObjectFromString(GetType(ValueObjects.SecurityConfig), Files.ReadFile(filepath, readError, Nothing)), ValueObjects.SecurityConfig)
            End If
            ' If the file text cannot be turned into an object, nothing is stored, and the next
            ' instance reads the file again.
            If Not Config Is Nothing Then UpdateSettings()
        Else
            Config = CType(HttpContext.Current.Application("WFSecurityConfs"), ValueObjects.SecurityConfig)
        End If

    End Sub

    Private Sub UpdateSettings()
        ' Lock keeps concurrent requests from storing the config at the same time.
        HttpContext.Current.Application.Lock()
        If HttpContext.Current.Application("WFSecurityConfs") Is Nothing Then
            HttpContext.Current.Application.Add("WFSecurityConfs", Config)
        Else
            HttpContext.Current.Application("WFSecurityConfs") = Config
        End If
        HttpContext.Current.Application.UnLock()
    End Sub

    Public Sub Save()
        If Not Manager.IsFeatureLicensed("95DB7581-4BC1-4155-8A5A-274E6705A71A") Then
            Return
        End If
        Files.WriteFile(Settings.AppSettings.Paths.RootContentPhysical & "Security.info", Library.Objects.ConvertObjectToString(Config), Nothing, Nothing)
        ' Storing the saved object lets later instances use it without reading the file again.
        UpdateSettings()
    End Sub
End Class
