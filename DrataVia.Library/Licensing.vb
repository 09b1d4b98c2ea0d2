' Signs license payloads with an RSA private key and checks them with the matching public key, and
' exports that key pair from a machine-level key container. GenerateKeys writes the pair out as
' XML strings. The Create methods load the private XML into a provider from GetProvider, sign the
' UTF-16 bytes of the payload with SHA1, and write a framed file. The Retrieve methods parse that
' frame, load the public XML and verify the signature before handing the payload back, so writer
' and reader must agree on the separator lines and on how payload lines are joined.
Imports DrataVia.Monitoring
Imports System.Configuration
Imports System.Security.Cryptography
Imports System.IO
Imports System.Text
Imports System.Management

Public Class Licensing

  ''' <summary>
  ''' Exports the container's key pair as two XML files, overwriting any existing files. Returns
  ''' False for a blank file name or on any exception, and the exception is swallowed without
  ''' logging.
  ''' </summary>
  Public Shared Function GenerateKeys(ByVal PrivateKeyFileName As String,
                                      ByVal PublicKeyFileName As String,
                                      Optional ByVal RSAName As String = "WFFramework") As Boolean
    ' Simple method added in order to generate the necessary key pairs
    '  Each pair will include: "STOREFRONTDEVPROVIDER"
    '                          "STOREFRONTTESTPROVIDER"
    '                          "STOREFRONTPRODPROVIDER"

    GenerateKeys = False

    Try
      If String.IsNullOrWhiteSpace(PrivateKeyFileName) OrElse _
         String.IsNullOrWhiteSpace(PublicKeyFileName) Then
        Return False
      End If
      Dim provider As RSACryptoServiceProvider = GetProvider(RSAName)
      ' After retrieving or establishing the key container, generate the key pair and update the container
      Dim publicKey As String = provider.ToXmlString(False)
      ' ToXmlString(True) includes the private parameters. This string is what the Create methods
      ' take as PrivateKey, while the False form is what the Retrieve methods take as PublicKey.
      Dim privateKey As String = provider.ToXmlString(True)
      ' write both keys
      Dim W4 As StreamWriter = File.CreateText(PrivateKeyFileName)
      W4.WriteLine(privateKey)
      W4.Close()

      Dim W3 As StreamWriter = File.CreateText(PublicKeyFileName)
      W3.WriteLine(publicKey)
      W3.Close()

      GenerateKeys = True
    Catch ex As Exception
      GenerateKeys = False
    End Try
  End Function

  ''' <summary>
  ''' Opens the named RSA key container in the machine store rather than the user profile. On
  ''' failure it raises an Anomaly event and returns a provider with a fresh unnamed key. The
  ''' callers that load an XML key afterwards still work, but GenerateKeys would then export a pair
  ''' that belongs to no container.
  ''' </summary>
  Private Shared Function GetProvider(ByVal ContainerName As String) _
                                                   As RSACryptoServiceProvider

    Try

      ' Retrieve the container
      Dim params As New CspParameters With {.KeyContainerName = ContainerName,
                                            .Flags = CspProviderFlags.UseMachineKeyStore}
      ' Create the crypto service provider for the named container
      GetProvider = New RSACryptoServiceProvider(params)
    Catch ex As Exception
      Events.Raise(EventTypes.Anomaly, "Licensing",
                   ex.ToString, EventCodes.UriRedirect, ex)
      Return New RSACryptoServiceProvider
    End Try
  End Function

  ''' <summary>
  ''' Serializes the object, signs it with the XML private key and writes a five-line frame: an '='
  ''' rule, the payload, a '-' rule, the Base64 signature and a closing '=' rule. Returns False on
  ''' blank input or on any exception.
  ''' </summary>
  Public Shared Function CreateObjectLicenseFile(
                 ByVal LicenseObject As Object,
                 ByVal LicenseFileName As String,
                 ByVal PrivateKey As String,
                 Optional ByVal RSAName As String = "WFFramework") As Boolean

    CreateObjectLicenseFile = False

    Try
      ' Use settings serialization to serialize the license object -- mainly for easy retrieval later
      Dim SerializedLicenseObject As String _
       = Objects.ConvertObjectToString(LicenseObject, SettingsSerializeAs.Binary)

      If String.IsNullOrWhiteSpace(SerializedLicenseObject) OrElse _
         String.IsNullOrWhiteSpace(LicenseFileName) OrElse _
         String.IsNullOrWhiteSpace(PrivateKey) Then
        Return False
      End If

      Dim provider As RSACryptoServiceProvider = GetProvider(RSAName)

      ' Loading the XML key here means the signature is made with the supplied private key, not
      ' with whatever key the container held.
      provider.FromXmlString(PrivateKey)

      ' Convert the serialized object to a byte array and add a signature
      Dim Data As Byte() = Encoding.Unicode.GetBytes(SerializedLicenseObject)
      ' The signature covers the UTF-16 bytes of the exact payload string, so the reader must
      ' rebuild an identical string for verification to pass.
      Dim signedText As String _
       = Convert.ToBase64String(provider.SignData(Data,
                                                  New SHA1CryptoServiceProvider))
      Dim W3 As StreamWriter = File.CreateText(LicenseFileName)
      W3.WriteLine("========================================================================================")
      W3.WriteLine(SerializedLicenseObject)
      W3.WriteLine("----------------------------------------------------------------------------------------")
      W3.WriteLine(signedText)
      W3.WriteLine("========================================================================================")
      W3.Close()
      CreateObjectLicenseFile = True
    Catch ex As Exception
      CreateObjectLicenseFile = False
    End Try
  End Function

  ''' <summary>
  ''' Reads a frame written by CreateObjectLicenseFile and replaces LicenseObject with the
  ''' deserialized copy only if the signature verifies against PublicKey. LicenseObject must be
  ''' non-null on entry, because its runtime type selects the type to deserialize. On a failed
  ''' signature it is left untouched; on any error an Anomaly event is raised and it is also left
  ''' untouched.
  ''' </summary>
  Public Shared Sub RetrieveObjectLicense(ByVal LicenseFileName As String,
                                          ByVal PublicKey As String,
                                          ByRef LicenseObject As Object,
                                          Optional ByVal RSAName As String = "WFFramework")
    Try
      Dim srReader As StreamReader = File.OpenText(LicenseFileName)

      Dim SerializedLicenseObject As String = String.Empty
      Dim TempString As String = String.Empty
      ' Collects every line before the '-' rule, dropping both rule lines and joining the rest
      ' with CrLf. For example, the lines '=…', 'A', 'B', '-…' yield 'A' + CrLf + 'B'. No CrLf is
      ' added while the collected text is still blank, so leading blank lines are lost and such a
      ' payload fails verification.
      While TempString <> "----------------------------------------------------------------------------------------"
        TempString = srReader.ReadLine()
        ' If the file ends without a '-' rule, the next ReadLine returns Nothing and the Base64
        ' decode throws, which lands in the catch.
        If TempString Is Nothing Then Exit While
        If TempString <> "----------------------------------------------------------------------------------------" And _
           TempString <> "========================================================================================" Then
          If Not String.IsNullOrWhiteSpace(SerializedLicenseObject) Then
            SerializedLicenseObject = SerializedLicenseObject & ControlChars.CrLf
          End If
          SerializedLicenseObject = SerializedLicenseObject & TempString
        End If
      End While

      ' The line directly after the '-' rule is the signature; the closing '=' rule is never read.
      Dim signedText As String = srReader.ReadLine()
      Dim sig As Byte() = Convert.FromBase64String(signedText)

      srReader.Close()
      Dim Data As Byte() = Encoding.Unicode.GetBytes(SerializedLicenseObject)
      Dim provider As RSACryptoServiceProvider = GetProvider(RSAName)

      provider.FromXmlString(PublicKey)

      ' Verify the signed data.
      If (provider.VerifyData(Data, New SHA1CryptoServiceProvider, sig)) Then
        LicenseObject = Objects.GetObjectFromString(LicenseObject.GetType, SettingsSerializeAs.Binary,
                                                    SerializedLicenseObject)
      End If
    Catch ex As Exception
      Events.Raise(EventTypes.Anomaly, "Licensing",
                   ex.ToString, EventCodes.UriRedirect, ex)
    End Try
  End Sub

  ''' <summary>
  ''' Uses the same frame as CreateObjectLicenseFile, with the text itself as the payload. Line
  ''' breaks in LicenseText must be CrLf, because RetrieveTextLicense rejoins lines with CrLf before
  ''' verifying.
  ''' </summary>
  Public Shared Function CreateTextLicenseFile(
                ByVal LicenseText As String,
                ByVal LicenseFileName As String,
                ByVal PrivateKey As String,
                Optional ByVal RSAName As String = "WFFramework") As Boolean
    CreateTextLicenseFile = False

    Try
      If String.IsNullOrWhiteSpace(LicenseText) OrElse _
         String.IsNullOrWhiteSpace(LicenseFileName) OrElse _
         String.IsNullOrWhiteSpace(PrivateKey) Then
        Return False
      End If
      Dim provider As RSACryptoServiceProvider = GetProvider(RSAName)
      provider.FromXmlString(PrivateKey)

      ' Convert the license text to a byte array and add a signature
      Dim Data As Byte() = Encoding.Unicode.GetBytes(LicenseText)
      Dim signedText As String _
       = Convert.ToBase64String(provider.SignData(Data,
                                                  New SHA1CryptoServiceProvider))
      Dim W3 As StreamWriter = File.CreateText(LicenseFileName)
      W3.WriteLine("========================================================================================")
      W3.WriteLine(LicenseText)
      W3.WriteLine("----------------------------------------------------------------------------------------")
      W3.WriteLine(signedText)
      W3.WriteLine("========================================================================================")
      W3.Close()
      CreateTextLicenseFile = True
    Catch ex As Exception
      CreateTextLicenseFile = False
    End Try
  End Function

  ''' <summary>
  ''' Returns the verified text, or an empty string when the signature fails, the file is malformed
  ''' or any error occurs. Errors additionally raise an Anomaly event, but from the return value
  ''' alone a caller cannot tell these cases apart.
  ''' </summary>
  Public Shared Function RetrieveTextLicense(
                ByVal LicenseFileName As String,
                ByVal PublicKey As String,
                Optional ByVal RSAName As String = "WFFramework") As String
    Try
      Dim srReader As StreamReader = File.OpenText(LicenseFileName)

      Dim LicenseText As String = String.Empty
      Dim TempString As String = String.Empty
      While TempString <> "----------------------------------------------------------------------------------------"
        TempString = srReader.ReadLine()
        If TempString Is Nothing Then Exit While
        If TempString <> "----------------------------------------------------------------------------------------" And _
           TempString <> "========================================================================================" Then
          If Not String.IsNullOrWhiteSpace(LicenseText) Then
            LicenseText = LicenseText & ControlChars.CrLf
          End If
          LicenseText = LicenseText & TempString
        End If
      End While

      Dim signedText As String = srReader.ReadLine()
      Dim sig As Byte() = Convert.FromBase64String(signedText)

      srReader.Close()
      Dim Data As Byte() = Encoding.Unicode.GetBytes(LicenseText)
      Dim provider As RSACryptoServiceProvider = GetProvider(RSAName)

      provider.FromXmlString(PublicKey)

      ' Verify the signed data.
      If (provider.VerifyData(Data, New SHA1CryptoServiceProvider, sig)) Then
        Return LicenseText
      End If
    Catch ex As Exception
      Events.Raise(EventTypes.Anomaly, "Licensing",
                   ex.ToString, EventCodes.UriRedirect, ex)
    End Try
    Return String.Empty
  End Function

  ''' <summary>
  ''' Queries WMI for IP-enabled adapter configurations and returns the hardware address of the
  ''' first one enumerated, with colons removed. Returns an empty string when no adapter matches or
  ''' the query fails.
  ''' </summary>
  Public Shared Function GetCurrentMACAddress() As String
    Try
      Dim MacAddress As String = String.Empty
      Dim SelectQuery As String = _
       "SELECT * FROM Win32_NetworkAdapterConfiguration WHERE IPEnabled = True"
      Dim Result = New ManagementObjectSearcher(SelectQuery)
      Dim Objects = Result.Get()
      For Each Item As ManagementObject In Objects
        ' Exit For keeps only the first result, so which adapter is reported depends on the order
        ' WMI enumerates them.
        MacAddress = Item("MacAddress").ToString.Replace(":", String.Empty)
        Exit For
      Next Item
      Return MacAddress
    Catch ex As Exception
      Return String.Empty
    End Try
  End Function
End Class
