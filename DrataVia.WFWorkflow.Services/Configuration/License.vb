' Renews the license from a remote license service at most once a day, while the daily cache entry
' lasts, once the installed license expires within 13 days. Renew checks the cache marker and
' reads the current license. It reports usage counts to the service and writes the returned text
' to the file path from GetFileName, keeping a .lic.bak copy of any existing file. After writing,
' it acknowledges receipt and checks that the license status is Active. On any failure the catch
' block copies the backup back and raises a warning event.
Imports DrataVia.Library

Namespace Configuration

    Public Module License

        Public Sub Renew()

            ' The cache entry holds the date of the last attempt. If it matches today, the call
            ' ends, so a failed attempt is not retried that day while the entry stays cached.
            If CacheManagement.GetFromCache("WF.LicenseRenew.Exec") IsNot Nothing Then

                Dim CacheControl As Date = CDate(CacheManagement.GetFromCache("WF.LicenseRenew.Exec"))

                If CacheControl.Date = Now.Date Then Exit Sub

            End If

            ' The entry is saved before any work is done, so a renewal that fails still counts as
            ' today's attempt.
            CacheManagement.SaveToCache("WF.LicenseRenew.Exec", Now.Date, 3600)

            Dim licenceInfo As SELVILOR.License.Objects.License = SELVILOR.License.Manager.GetLicenseInfo

            If licenceInfo.Expiration.HasValue Then
                ' Example: a license that expires 10 days from today gives 10 <= 13 and is
                ' renewed, while one that expires in 20 days is left alone. A license with no
                ' expiration value never reaches this check.
                If licenceInfo.Expiration.Value.Date <= Now.Date.AddDays(13) Then


                    Dim url As String = Settings.GetSetting(Of String)("Lorvavex.LicenseService", String.Empty)
                    Dim token As String = Settings.GetSetting(Of String)("Lorvavex.LicenseToken", String.Empty)

                    ' Nothing is sent unless both the service address and the token settings are
                    ' filled in.
                    If Not String.IsNullOrWhiteSpace(url) AndAlso Not String.IsNullOrWhiteSpace(token) Then

                        'Busca o arquivo de licença no web service
                        Dim licFilePath As String = Nothing
                        Dim backupLicense As Boolean = False
                        Try
                            Dim EnabledUsers As Integer = 0
                            Dim activeWorkflows As Integer = 0

                            Dim dbVersion As String = Domain.License.GetDbVersion

                            ' In setup mode the user and workflow counts are not queried and are
                            ' reported as 0.
                            If Not Settings.GetSetting(Of Boolean)("ValdaRex.SetupMode", False) Then
                                EnabledUsers = AccessManagement.UserManager.CountUsers(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("IsApproved", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equals, True)))
                                Dim processos = Processo.List(0, True)
                                If processos IsNot Nothing AndAlso processos.Any Then
                                    activeWorkflows = processos.Count
                                End If
                            End If

                            Dim ws As New WebServices(url)

                            Dim parameters(0) As Object
                            ' The service receives a single encrypted argument: the token,
                            ' workflow count, approved user count and database version, joined by
                            ' '|'.
                            parameters(0) = Library.EncryptionV7.Encrypt($"{token}|{activeWorkflows}|{EnabledUsers}|{dbVersion}", True)

                            Dim lic As String = CStr(ws.ExecuteMethod("GetLicense", parameters, WebServices.ReturnTypeDef.Text))


                            ' A response without the expected header prefix throws here, before
                            ' the existing license file is touched.
                            If Not lic.StartsWith("====================") Then
                                Throw New Exception("Invalid license information !")
                            End If

                            licFilePath = GetFileName(SELVILOR.License.Manager.GetLicenseInfo.ServerName)

                            ' Any older .bak is deleted first because File.Copy without overwrite
                            ' throws when the target exists. Setting backupLicense tells the catch
                            ' block that a restore is possible.
                            If IO.File.Exists(licFilePath) Then
                                If IO.File.Exists(licFilePath.Replace(".lic", ".lic.bak")) Then IO.File.Delete(licFilePath.Replace(".lic", ".lic.bak"))
                                IO.File.Copy(licFilePath, licFilePath.Replace(".lic", ".lic.bak"))
                                IO.File.Delete(licFilePath)
                                backupLicense = True
                            End If

                            Files.WriteFile(licFilePath, lic)

                            ' Reading the file back confirms the write before the service is told
                            ' that the file was received.
                            If Library.Files.ReadFile(licFilePath) <> lic Then
                                Throw New Exception("Cannot write to license file !")
                            End If

                            SELVILOR.License.Manager.ResetLicense()

                            parameters(0) = Library.EncryptionV7.Encrypt(token, True)
                            ws.ExecuteMethod("FileReceived", parameters, WebServices.ReturnTypeDef.Text)

                            SELVILOR.License.Manager.ResetLicense()

                            ' Any status other than Active throws, which sends control to the
                            ' restore in the catch block.
                            If SELVILOR.License.Manager.GetLicenseInfo.Status <> SELVILOR.License.Constantes.LicenseStatusValues.Active Then
                                Throw New Exception("The new license file is invalid. Old license recovered.")
                            End If

                            Monitoring.Events.Raise(Monitoring.EventTypes.Info, "Site.UpdateLicense", "UpdateLicense successfully executed.", Monitoring.EventCodes.LicenseUpdatedSuccessfully)

                        Catch ex As Exception

                            ' A restore happens only when a backup was made. If no license file
                            ' existed before, a newly written file stays in place after a failure.
                            If backupLicense AndAlso Not String.IsNullOrWhiteSpace(licFilePath) Then
                                IO.File.Copy(licFilePath.Replace(".lic", ".lic.bak"), licFilePath, True)
                            End If

                            Monitoring.Events.Raise(Monitoring.EventTypes.Warning, "Site.KeepAlive", ex.ToString, Monitoring.EventCodes.LicenseUpdatedSuccessfully)
                        End Try

                    End If

                End If
            End If

        End Sub

        ''' <summary>
        ''' Resolves the license path in the web application root through Server.MapPath, so it
        ''' needs a current HttpContext. For a server name other than "ANY", the name is formatted
        ''' into the file name pattern. For "ANY", the ".{0}." segment is collapsed to ".", so a
        ''' pattern of the form lic.{0}.lic gives lic.SRV1.lic for SRV1 and lic.lic for ANY.
        ''' </summary>
        Public Function GetFileName(serverName As String) As String

            Dim licServerName As String

            If serverName <> "ANY" Then
                licServerName = String.Format(SELVILOR.License.Constantes.LicenseFileName, serverName)
            Else
                licServerName = SELVILOR.License.Constantes.LicenseFileName.Replace(".{0}.", ".")
            End If

            Return IO.Path.Combine(Web.HttpContext.Current.Server.MapPath("/"), licServerName)
        End Function

    End Module

End Namespace
