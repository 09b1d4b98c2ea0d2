' Lists the certificates in the local machine's personal (My) store that have a non-blank friendly
' name, and finds one of them by thumbprint.
#Region "Using Statements"

Imports System.Security.Cryptography.X509Certificates

#End Region

Public Class Certificate

  Public Shared Function GetCertificates() As List(Of X509Certificate2)

    Dim CertLst As New List(Of X509Certificate2)

    Dim Store As New X509Store(StoreName.My, StoreLocation.LocalMachine)
    Store.Open(OpenFlags.ReadOnly)

    Dim Enum1 As X509Certificate2Enumerator = Store.Certificates.GetEnumerator

    While Enum1.MoveNext()

      Dim objItem As X509Certificate2 = Enum1.Current

      ' Certificates with an empty or whitespace friendly name are left out, so GetCertificate
      ' never returns them.
      If String.IsNullOrWhiteSpace(objItem.FriendlyName) = False Then CertLst.Add(objItem)

    End While

    Store.Close()

    Return CertLst

  End Function

  Public Shared Function GetCertificate(identifier As String) As X509Certificate2

    ' Each call reopens and rescans the store; Nothing comes back when no thumbprint equals the
    ' identifier.
    Return (From x As X509Certificate2 In GetCertificates Where x.Thumbprint = identifier).FirstOrDefault

  End Function

End Class
