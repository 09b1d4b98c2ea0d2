Imports System.IO
Imports SELVILOR.License.Objects

''' <summary>
''' The licence of this installation: the file WFLicense.[ServerName].lic (or WFLicense.lic, for a
''' licence of server "ANY") in the web root, signed with the private key whose public half is
''' Constantes.PublicLicenseKey. It is read once and kept until ResetLicense.
''' </summary>
Public Class Manager

#Region " Members "

    Private Shared _License As Objects.License
    Private Shared ReadOnly _Lock As New Object

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' The licence read from the file. Its Status is NotFound without a file, Invalid when the
    ''' signature does not verify or the licence is for another server, Expired after its
    ''' expiration, otherwise OK.
    ''' </summary>
    Public Shared Function GetLicenseInfo() As Objects.License
        SyncLock _Lock
            If _License Is Nothing Then _License = LoadLicense()
            Return _License
        End SyncLock
    End Function

    ''' <summary>
    ''' True only when the licence is in force and holds the feature.
    ''' </summary>
    Public Shared Function IsFeatureLicensed(ByVal FeatureGuid As String) As Boolean
        Dim info As Objects.License = GetLicenseInfo()
        Return info.Status = Constantes.LicenseStatusValues.OK AndAlso Not String.IsNullOrWhiteSpace(FeatureGuid) AndAlso info(FeatureGuid)
    End Function

    ''' <summary>
    ''' The feature (with its value, such as a number of users) when the licence is in force and
    ''' holds it, otherwise Nothing.
    ''' </summary>
    Public Shared Function GetLicensedFeatureInfo(ByVal FeatureGuid As String) As Feature
        If Not IsFeatureLicensed(FeatureGuid) Then Return Nothing
        Return GetLicenseInfo().GetFeatureInfo(FeatureGuid)
    End Function

    ''' <summary>
    ''' Forgets the licence read, so the next call reads the file again.
    ''' </summary>
    Public Shared Sub ResetLicense()
        SyncLock _Lock
            _License = Nothing
        End SyncLock
    End Sub

#End Region

#Region " Private Methods "

    Private Shared Function LoadLicense() As Objects.License

        ' FILE OF THIS SERVER, ELSE THE FILE OF ANY SERVER
        Dim folder As String = If(System.Web.HttpRuntime.AppDomainAppPath, AppDomain.CurrentDomain.BaseDirectory)
        Dim fileName As String = Path.Combine(folder, String.Format(Constantes.LicenseFileName, Environment.MachineName))
        If Not File.Exists(fileName) Then fileName = Path.Combine(folder, Constantes.LicenseFileName.Replace(".{0}.", "."))

        Dim info As Objects.License = Nothing

        If Not File.Exists(fileName) Then
            info = New Objects.License()
            info.Status = Constantes.LicenseStatusValues.NotFound
        Else
            ' NOTHING WHEN THE SIGNATURE DOES NOT VERIFY
            info = Library.Licensing.RetrieveObjectLicense(Of Objects.License)(fileName, Constantes.PublicLicenseKey)

            If info Is Nothing Then
                info = New Objects.License()
                info.Status = Constantes.LicenseStatusValues.Invalid
            ElseIf Not String.Equals(info.ServerName, "ANY", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(info.ServerName, Environment.MachineName, StringComparison.OrdinalIgnoreCase) Then
                info.Status = Constantes.LicenseStatusValues.Invalid
            ElseIf info.Expiration.HasValue AndAlso info.Expiration.Value < Now Then
                info.Status = Constantes.LicenseStatusValues.Expired
            Else
                info.Status = Constantes.LicenseStatusValues.OK
            End If
            info.FileName = fileName
        End If

        info.LastAccess = Now

        If info.Status <> Constantes.LicenseStatusValues.OK Then
            Monitoring.Events.Raise(Monitoring.EventTypes.Warning, "License", String.Format("License {0}: {1}", info.Status, fileName), Monitoring.EventCodes.LicenseNotFound)
        End If

        Return info

    End Function

#End Region

End Class
