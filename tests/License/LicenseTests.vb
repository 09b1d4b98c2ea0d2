' Tests of the licence manager and of signed licence files. A licence object is written and signed
' with a throwaway RSA key, then read back with the key's public half. The manager tests work
' through files in the application's base folder. They call Manager.ResetLicense after changing
' those files, so each status is read from the folder as it then stands.
Imports System.IO
Imports System.Security.Cryptography
Imports SELVILOR.License
Imports SELVILOR.License.Library
Imports Xunit

Namespace License

    ''' <summary>
    ''' The licence check. No key pair or licence of the product is made: a throwaway key made here
    ''' only signs a file that the program, holding its own public key, must refuse.
    ''' </summary>
    Public Class LicenseTests

        Private Const NewsFeature As String = "48B88648-9379-4986-BFBC-313AE5334C12"

        Private Shared ReadOnly Property LicenseFolder As String
            Get
                Return AppDomain.CurrentDomain.BaseDirectory
            End Get
        End Property

        Private Shared Function NewLicense() As Objects.License
            Dim info As New Objects.License With {.Customer = "Test", .ServerName = "ANY", .Expiration = Now.AddYears(1), .LicenseType = Constantes.LicenseTypes.Full}
            info.Features.Add(New Objects.Feature With {.ProductName = "ValdaRex", .FeatureName = "News", .FeatureGuid = NewsFeature, .FeatureValue = 1})
            Return info
        End Function

        <Fact>
        Public Sub WithoutLicenseFileNothingIsLicensed()
            ' Every file matching the manager's licence name pattern is removed, so no licence
            ' left by another test can be found.
            For Each f In Directory.GetFiles(LicenseFolder, "WFLicense*.lic")
                File.Delete(f)
            Next
            Manager.ResetLicense()

            Assert.Equal(Constantes.LicenseStatusValues.NotFound, Manager.GetLicenseInfo().Status)
            Assert.False(Manager.IsFeatureLicensed(NewsFeature))
            Assert.Null(Manager.GetLicensedFeatureInfo(NewsFeature))
        End Sub

        <Fact>
        Public Sub FileChangedAfterSigningIsRefused()
            Dim fileName As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".lic")
            Using rsa As New RSACryptoServiceProvider(1024)
                Try
                    Assert.True(Licensing.CreateObjectLicenseFile(NewLicense(), fileName, rsa.ToXmlString(True)))
                    ' Reading back with the public half succeeds before the edit, so the later
                    ' Nothing comes only from the change.
                    Assert.NotNull(Licensing.RetrieveObjectLicense(Of Objects.License)(fileName, rsa.ToXmlString(False)))

                    ' Changing one element's text alters the signed content but keeps the XML well
                    ' formed.
                    File.WriteAllText(fileName, File.ReadAllText(fileName).Replace("<Customer>Test</Customer>", "<Customer>Other</Customer>"))

                    Assert.Null(Licensing.RetrieveObjectLicense(Of Objects.License)(fileName, rsa.ToXmlString(False)))
                Finally
                    File.Delete(fileName)
                End Try
            End Using
        End Sub

        <Fact>
        Public Sub FileNotSignedByTheProductKeyIsInvalid()
            Dim fileName As String = Path.Combine(LicenseFolder, "WFLicense.lic")
            Using rsa As New RSACryptoServiceProvider(1024)
                Try
                    Assert.True(Licensing.CreateObjectLicenseFile(NewLicense(), fileName, rsa.ToXmlString(True)))
                    Manager.ResetLicense()

                    ' The expected status is Invalid, not NotFound: the file is found under the
                    ' name the manager reads, but it was signed with a key other than the one the
                    ' program holds.
                    Assert.Equal(Constantes.LicenseStatusValues.Invalid, Manager.GetLicenseInfo().Status)
                    Assert.False(Manager.IsFeatureLicensed(NewsFeature))
                Finally
                    ' The file and the manager's state are cleared even when an assertion fails,
                    ' so later tests do not meet this licence.
                    File.Delete(fileName)
                    Manager.ResetLicense()
                End Try
            End Using
        End Sub

    End Class

End Namespace
