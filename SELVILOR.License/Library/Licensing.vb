Imports System.IO
Imports System.Management
Imports System.Security.Cryptography
Imports System.Text

Namespace Library

    Public Class Licensing

        Public Shared Function GenerateKeys(ByVal PrivateKeyFileName As String, ByVal PublicKeyFileName As String) As Boolean

            Try

                ' CHECK FILES
                If String.IsNullOrWhiteSpace(PrivateKeyFileName) OrElse String.IsNullOrWhiteSpace(PublicKeyFileName) Then Return False

                ' GET PROVIDER
                Dim Provider As RSACryptoServiceProvider = GetProvider()

                ' GET XML KEYS
                Dim PuKey As String = Provider.ToXmlString(False) ' Only Public Key
                Dim PrKey As String = Provider.ToXmlString(True) ' Private Key

                With File.CreateText(PrivateKeyFileName)
                    .WriteLine(PrKey)
                    .Close()
                End With

                With File.CreateText(PublicKeyFileName)
                    .WriteLine(PuKey)
                    .Close()
                End With

                Return True

            Catch ex As Exception
                Return False
            End Try

        End Function

        Private Shared Function GetProvider() As RSACryptoServiceProvider

            Try

                Return New RSACryptoServiceProvider

            Catch ex As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.Warning, "Licensing", ex.ToString, Monitoring.EventCodes.Framework, ex)
                Return Nothing
            End Try

        End Function


        Public Shared Function CreateObjectLicenseFile(ByVal LicenseObject As Object, ByVal LicenseFileName As String, ByVal PrivateKey As String) As Boolean

            Try

                ' GET LICENSE CONTENT (SERIALIZED)
                Dim LicenseContent As String = SELVILOR.License.Library.Serialization.Serialize(LicenseObject)

                ' CHECK PARAMETERS
                If String.IsNullOrWhiteSpace(LicenseContent) OrElse String.IsNullOrWhiteSpace(LicenseFileName) OrElse String.IsNullOrWhiteSpace(PrivateKey) Then Return False

                ' GET PROVIDER
                Dim Provider As RSACryptoServiceProvider = GetProvider()
                Provider.FromXmlString(PrivateKey)

                ' BYTES CONTENT
                Dim ByteContent() As Byte = Encoding.Unicode.GetBytes(LicenseContent)

                ' GET HASH
                Dim SignedContent As String = Convert.ToBase64String(Provider.SignData(ByteContent, New SHA1CryptoServiceProvider()))

                ' SAVE FILE
                With File.CreateText(LicenseFileName)
                    .WriteLine("========================================================================================")
                    .WriteLine(LicenseContent)
                    .WriteLine("----------------------------------------------------------------------------------------")
                    .WriteLine(SignedContent)
                    .WriteLine("========================================================================================")
                    .Close()
                End With

                ' RETURN SUCCESS
                Return True

            Catch ex As Exception
                Return False
            End Try

        End Function

        Public Shared Function RetrieveObjectLicense(Of T)(ByVal LicenseFileName As String, ByVal PublicKey As String) As T

            Try

                ' GET FILE CONTENT
                Dim LeitorDeArquivos As StreamReader = File.OpenText(LicenseFileName)

                ' DEFINE LICENSE FILE STRING CONTENT
                Dim LicenseContent As String = String.Empty

                ' DEFINE LINE TO READ FILE
                Dim ConteudoDoArquivo As String = String.Empty

                ' GET FILE VALUES
                While ConteudoDoArquivo <> "----------------------------------------------------------------------------------------"

                    ' READ A LINE
                    ConteudoDoArquivo = LeitorDeArquivos.ReadLine()

                    ' END OF FILE WITHOUT DIVISOR
                    If ConteudoDoArquivo Is Nothing Then
                        LeitorDeArquivos.Close()
                        Return Nothing
                    End If

                    ' IS IT A DIVISOR OR SIGNATURE? THEN GET ONLY LICENSE INFO
                    If ConteudoDoArquivo <> "----------------------------------------------------------------------------------------" And ConteudoDoArquivo <> "========================================================================================" Then

                        ' ADD INFO
                        If Not String.IsNullOrWhiteSpace(LicenseContent) Then LicenseContent &= vbCrLf
                        LicenseContent &= ConteudoDoArquivo

                    End If

                End While

                ' GET ANOTHER LINE (IT CONTAINS THE SIGNATURE)
                Dim licenseSignature As Byte() = Convert.FromBase64String(LeitorDeArquivos.ReadLine)

                ' CLOSE TEXT STREAM
                LeitorDeArquivos.Close()

                ' GET BYTE ARRAY BASED IN CONTENT INFORMATION
                Dim vByteContent() As Byte = Encoding.Unicode.GetBytes(LicenseContent)

                ' CREATE PROVIDER
                Dim Provider As RSACryptoServiceProvider = GetProvider()

                ' SET PROVIDER PUBLIC KEY
                Provider.FromXmlString(PublicKey)

                ' VERIFICA DADOS
                If Provider.VerifyData(vByteContent, New SHA1CryptoServiceProvider(), licenseSignature) Then

                    ' GET LICENSE CONTENT (VALIDATED)
                    Return Serialization.Deserialize(Of T)(LicenseContent)

                Else
                    ' ARQUIVO FOI ALTERADO, SENDO ASSIM, NÃO DEVE ACEITAR
                    Return Nothing
                End If

            Catch ex As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.NonCriticalError, "Licensing", ex.ToString, Monitoring.EventCodes.Framework, ex)
                Return Nothing

            End Try

        End Function

        Public Shared Function CreateTextLicenseFile(ByVal LicenseText As String, ByVal LicenseFileName As String, ByVal PrivateKey As String) As Boolean

            Try

                ' CHECK PARAMETERS
                If String.IsNullOrWhiteSpace(LicenseText) OrElse String.IsNullOrWhiteSpace(LicenseFileName) OrElse String.IsNullOrWhiteSpace(PrivateKey) Then Return False

                ' GET PROVIDER
                Dim Provider As RSACryptoServiceProvider = GetProvider()
                Provider.FromXmlString(PrivateKey)

                ' BYTES CONTENT
                Dim ByteContent() As Byte = Encoding.Unicode.GetBytes(LicenseText)

                ' GET HASH
                Dim SignedContent As String = Convert.ToBase64String(Provider.SignData(ByteContent, New SHA1CryptoServiceProvider()))

                ' SAVE FILE
                With File.CreateText(LicenseFileName)
                    .WriteLine("========================================================================================")
                    .WriteLine(LicenseText)
                    .WriteLine("----------------------------------------------------------------------------------------")
                    .WriteLine(SignedContent)
                    .WriteLine("========================================================================================")
                    .Close()
                End With

                ' RETURN SUCCESS
                Return True

            Catch ex As Exception
                Return False
            End Try

        End Function

        Public Shared Function RetrieveTextLicense(ByVal LicenseFileName As String, ByVal PublicKey As String) As String

            Try

                ' GET FILE CONTENT
                Dim LeitorDeArquivos As StreamReader = File.OpenText(LicenseFileName)

                ' DEFINE LICENSE FILE STRING CONTENT
                Dim LicenseContent As String = String.Empty

                ' DEFINE LINE TO READ FILE
                Dim ConteudoDoArquivo As String = String.Empty

                ' GET FILE VALUES
                While ConteudoDoArquivo <> "----------------------------------------------------------------------------------------"

                    ' READ A LINE
                    ConteudoDoArquivo = LeitorDeArquivos.ReadLine()

                    ' END OF FILE WITHOUT DIVISOR
                    If ConteudoDoArquivo Is Nothing Then
                        LeitorDeArquivos.Close()
                        Return String.Empty
                    End If

                    ' IS IT A DIVISOR OR SIGNATURE? THEN GET ONLY LICENSE INFO
                    If ConteudoDoArquivo <> "----------------------------------------------------------------------------------------" And ConteudoDoArquivo <> "========================================================================================" Then

                        ' ADD INFO
                        If Not String.IsNullOrWhiteSpace(LicenseContent) Then LicenseContent &= vbCrLf
                        LicenseContent &= ConteudoDoArquivo

                    End If

                End While

                ' GET ANOTHER LINE (IT CONTAINS THE SIGNATURE)
                Dim licenseSignature As Byte() = Convert.FromBase64String(LeitorDeArquivos.ReadLine)

                ' CLOSE TEXT STREAM
                LeitorDeArquivos.Close()

                ' GET BYTE ARRAY BASED IN CONTENT INFORMATION
                Dim vByteContent() As Byte = Encoding.Unicode.GetBytes(LicenseContent)

                ' CREATE PROVIDER
                Dim Provider As RSACryptoServiceProvider = GetProvider()

                ' SET PROVIDER PUBLIC KEY
                Provider.FromXmlString(PublicKey)

                ' VERIFICA DADOS
                If Provider.VerifyData(vByteContent, New SHA1CryptoServiceProvider(), licenseSignature) Then

                    ' GET LICENSE CONTENT (VALIDATED)
                    Return LicenseContent

                End If

            Catch ex As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.NonCriticalError, "Licensing", ex.ToString, Monitoring.EventCodes.Framework, ex)

            End Try

            ' ERROR OR FILE MODIFIED
            Return String.Empty

        End Function

        Public Shared Function GetCurrentMACAddress() As String
            Try
                ' GET
                Dim ReturnValue As String = String.Empty

                ' PREPARE QUERY
                Dim strQuery As String = "SELECT * FROM Win32_NetworkAdapterConfiguration WHERE IPEnabled = True"

                ' RUN QUERY ON MANAGEMENT SCOPE
                Dim wmiFound As New Management.ManagementObjectSearcher(strQuery)
                Dim wmiTarget As Management.ManagementObjectCollection = wmiFound.Get

                ' SEARCH
                For Each wmiElement As Management.ManagementObject In wmiTarget
                    ' GET CURRENT MAC ADDRESS BASED ON CURRENT LOCAL IP
                    ReturnValue = wmiElement("MacAddress").ToString.Replace(":", String.Empty)
                    Exit For
                Next

                ' RETURN VALUE
                Return ReturnValue

            Catch ex As Exception
                Return String.Empty
            End Try
        End Function

    End Class

End Namespace
