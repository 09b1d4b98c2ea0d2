Imports System.IO
Imports System.Security.Principal

Namespace Global.DrataVia.Library
Partial Public Class Encryption

#Region "Arquivos criptografados"
    ''' <summary>
    ''' Ending given to an encrypted file, and the path of the handler (EncriptedFileHandler)
    ''' that serves it decrypted.
    ''' </summary>
    Public Const EncryptedFileExtension As String = ".encrypted"
    Public Const EncryptedFileHandlerPath As String = "/EncryptedFile.axd"

    ''' <summary>
    ''' Encrypts a file into "[fileName].encrypted" (the content as Base64, through Crypt).
    ''' </summary>
    ''' <param name="fileName">Physical path of the file.</param>
    ''' <param name="deleteOriginal">Removes the plain file once encrypted.</param>
    ''' <returns>Physical path of the encrypted file.</returns>
    Public Shared Function EncryptFile(fileName As String, Optional deleteOriginal As Boolean = False) As String
        Dim Crypt = New Global.DrataVia.Library.Encryption.Crypt(Global.DrataVia.Library.Encryption.CryptProvider.TripleDES)
        Crypt.Key = "YOUR_ENCRYPTION_KEY"
        Dim encryptedName As String = fileName & EncryptedFileExtension
        File.WriteAllText(encryptedName, Crypt.Encrypt(Convert.ToBase64String(File.ReadAllBytes(fileName))))
        If deleteOriginal Then File.Delete(fileName)
        Return encryptedName
    End Function

    ''' <summary>
    ''' Reads a file encrypted by EncryptFile and returns its original content.
    ''' </summary>
    Public Shared Function DecryptFile(fileName As String) As Byte()
        Dim Crypt = New Global.DrataVia.Library.Encryption.Crypt(Global.DrataVia.Library.Encryption.CryptProvider.TripleDES)
        Crypt.Key = "YOUR_ENCRYPTION_KEY"
        Return Convert.FromBase64String(Crypt.Decrypt(File.ReadAllText(fileName)))
    End Function

    ''' <summary>
    ''' URL that lets only the given user read an encrypted file through the handler.
    ''' </summary>
    ''' <param name="fileURL">Virtual path of the encrypted file.</param>
    ''' <param name="userName">User allowed to read it.</param>
    Public Shared Function GetDecryptFileURL(fileURL As String, userName As String) As String
        Return String.Format("{0}?fileinfo={1}", EncryptedFileHandlerPath, EncQueryStr(userName & "|" & fileURL))
    End Function

    ''' <summary>
    ''' Reads the "fileinfo" value of a URL made by GetDecryptFileURL.
    ''' </summary>
    ''' <returns>The virtual path of the file, or an empty string when the value is empty or was
    ''' made for another user.</returns>
    Public Shared Function GetReadURL(fileInfo As String, user As IPrincipal) As String
        If String.IsNullOrWhiteSpace(fileInfo) OrElse user Is Nothing Then Return String.Empty
        Dim decoded As String = DecQueryStr(fileInfo)
        Dim separator As Integer = decoded.IndexOf("|")
        If separator = -1 OrElse Not String.Equals(decoded.Substring(0, separator), user.Identity.Name, StringComparison.OrdinalIgnoreCase) Then Return String.Empty
        Return decoded.Substring(separator + 1)
    End Function
#End Region

End Class
End Namespace
