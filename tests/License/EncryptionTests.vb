' Round-trip tests of the Encryption helpers. Each encoder's output goes to its decoder and must
' give the input back. The file-link test also checks that another user gets nothing, and the file
' test checks what is left on disk.
Imports System.IO
Imports System.Security.Principal
Imports DrataVia.Library
Imports Xunit

Namespace License

    Public Class EncryptionTests

        <Fact>
        Public Sub EncNumberThenDecNumberGivesTheNumber()
            Assert.Equal(42, Encryption.DecNumber(Encryption.EncNumber(42)))
        End Sub

        <Fact>
        Public Sub DecNumberOfTextWithoutMarkIsMinusOne()
            Assert.Equal(-1, Encryption.DecNumber("abc"))
        End Sub

        <Fact>
        Public Sub EncQueryStrIsUrlSafeAndComesBack()
            ' The value holds spaces, slashes, '?', '&' and brackets, all of which a query string
            ' would otherwise need escaped.
            Dim value As String = "id=15&name=John Doe/2024?x=[1]"
            Dim encrypted As String = Encryption.EncQueryStr(value)

            Assert.Matches("^[A-Za-z0-9]+$", encrypted)
            Assert.Equal(value, Encryption.DecQueryStr(encrypted))
        End Sub

        <Fact>
        Public Sub DecryptFileURLServesOnlyItsUser()
            Dim url As String = Encryption.GetDecryptFileURL("/files/a.pdf.encrypted", "jdoe")
            ' Nine is the length of "fileinfo=", so the rest of the link is the encrypted file
            ' info alone.
            Dim fileInfo As String = url.Substring(url.IndexOf("fileinfo=") + 9)

            Assert.Equal("/files/a.pdf.encrypted", Encryption.GetReadURL(fileInfo, New GenericPrincipal(New GenericIdentity("jdoe"), Nothing)))
            Assert.Equal(String.Empty, Encryption.GetReadURL(fileInfo, New GenericPrincipal(New GenericIdentity("other"), Nothing)))
        End Sub

        <Fact>
        Public Sub EncryptedFileComesBack()
            Dim fileName As String = Path.GetTempFileName()
            Dim content As Byte() = {0, 1, 2, 200, 255, 37}
            File.WriteAllBytes(fileName, content)

            ' With True the plain file is expected to be gone afterwards, so only the encrypted
            ' copy needs deleting.
            Dim encrypted As String = Encryption.EncryptFile(fileName, True)
            Try
                Assert.False(File.Exists(fileName))
                Assert.NotEqual(content, File.ReadAllBytes(encrypted))
                Assert.Equal(content, Encryption.DecryptFile(encrypted))
            Finally
                File.Delete(encrypted)
            End Try
        End Sub

    End Class

End Namespace
