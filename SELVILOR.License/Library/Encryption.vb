' Groups several independent ways of hiding text: protecting .config sections with the built-in
' DPAPI configuration provider, reversible character-shift encodings for integers, strings and
' query-string-safe values, a TripleDES wrapper marked by a prefix, and older key-subtraction
' decoders, plus the nested Hash and Crypt helpers. The shift encoders share one pattern: append a
' "/" separator, pad with random digits, then add a position-dependent offset from a fixed table
' to each character. Their matching decoders subtract the same offsets and cut at the last "/".
' Decrypt sends text without the "!@7!" prefix to DecryptRot, which splits again on a "!@!"
' prefix. EncConnection and DecConnection wrap the query-string encoder behind an "@" marker.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web
Imports System.Configuration
Imports System.Web.Configuration

Namespace Global.DrataVia.Library
Public Class Encryption

    ''' <summary>
    ''' Protects a configuration section, or each section directly inside a section group, and saves
    ''' the file. SectionName may be a slash-separated path whose parts before the last slash name
    ''' nested section groups.
    ''' </summary>
    Public Shared Sub EncryptWebConfigSection(Optional SectionName As String = "connectionStrings")
        Dim config As System.Configuration.Configuration
        ' Under an HTTP request the web application's configuration is opened; otherwise the
        ' executable's own .config is used, so the same call works in both hosts.
        If HttpContext.Current Is Nothing Then
            config = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
        Else
            config = WebConfigurationManager.OpenWebConfiguration(HttpContext.Current.Request.ApplicationPath)
        End If
        Dim sectionGroupName = SectionName
        Dim sectionGroupValue As String
        Dim sectionGroup As ConfigurationSectionGroup = Nothing
        ' Walks the path one segment at a time: for "a/b/c" the loop resolves group "a", then
        ' group "b" inside it, and leaves "c" in sectionGroupName as the final name.
        While sectionGroupName.IndexOf("/") <> -1
            sectionGroupValue = sectionGroupName.Substring(0, sectionGroupName.IndexOf("/"))
            sectionGroupName = sectionGroupName.Substring(sectionGroupName.IndexOf("/") + 1)
            If sectionGroup Is Nothing Then
                sectionGroup = config.SectionGroups(sectionGroupValue)
            Else
                sectionGroup = sectionGroup.SectionGroups(sectionGroupValue)
            End If
        End While

        Dim section As ConfigurationSection
        If sectionGroup Is Nothing Then
            section = config.Sections(sectionGroupName)
        Else
            section = sectionGroup.Sections(sectionGroupName)
        End If

        If Not section Is Nothing Then
            section.SectionInformation.ProtectSection("DataProtectionConfigurationProvider")
        Else
            ' When the final name is not a section, it is tried as a section group and the
            ' sections directly in it are protected; groups nested inside it are not visited.
            If sectionGroup Is Nothing Then
                sectionGroup = config.SectionGroups(sectionGroupName)
            Else
                sectionGroup = sectionGroup.SectionGroups(sectionGroupName)
            End If
            If Not sectionGroup Is Nothing Then
                For index = 0 To sectionGroup.Sections.Count - 1
                    section = sectionGroup.Sections(index)
                    section.SectionInformation.ProtectSection("DataProtectionConfigurationProvider")
                Next
            End If
        End If
        ' Save writes the protected content back to disk; without it the file is left as it was.
        config.Save()
    End Sub

    ''' <summary>
    ''' Mirrors EncryptWebConfigSection, resolving the same slash path but calling UnprotectSection,
    ''' so Save stores the section in clear text again.
    ''' </summary>
    Public Shared Sub DecryptWebConfigSection(Optional SectionName As String = "connectionStrings")
        Dim config As System.Configuration.Configuration
        If HttpContext.Current Is Nothing Then
            config = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
        Else
            config = WebConfigurationManager.OpenWebConfiguration(HttpContext.Current.Request.ApplicationPath)
        End If
        Dim sectionGroupName = SectionName
        Dim sectionGroupValue As String
        Dim sectionGroup As ConfigurationSectionGroup = Nothing
        While sectionGroupName.IndexOf("/") <> -1
            sectionGroupValue = sectionGroupName.Substring(0, sectionGroupName.IndexOf("/"))
            sectionGroupName = sectionGroupName.Substring(sectionGroupName.IndexOf("/") + 1)
            If sectionGroup Is Nothing Then
                sectionGroup = config.SectionGroups(sectionGroupValue)
            Else
                sectionGroup = sectionGroup.SectionGroups(sectionGroupValue)
            End If
        End While

        Dim section As ConfigurationSection
        If sectionGroup Is Nothing Then
            section = config.Sections(sectionGroupName)
        Else
            section = sectionGroup.Sections(sectionGroupName)
        End If

        If Not section Is Nothing Then
            section.SectionInformation.UnprotectSection()
        Else
            If sectionGroup Is Nothing Then
                sectionGroup = config.SectionGroups(sectionGroupName)
            Else
                sectionGroup = sectionGroup.SectionGroups(sectionGroupName)
            End If
            If Not sectionGroup Is Nothing Then
                For index = 0 To sectionGroup.Sections.Count - 1
                    section = sectionGroup.Sections(index)
                    section.SectionInformation.UnprotectSection()
                Next
            End If
        End If
        config.Save()
    End Sub

#Region "Encripta inteiro"
    ''' <summary>
    ''' Function to encrypt a number.
    ''' </summary>
    ''' <param name="Number">Number that you need to encrypt for.</param>
    ''' <returns>The numbers encrypted on a text</returns>
    Public Shared Function EncNumber(Number As Integer) As String
        Dim i As Integer, j As Integer
        ' Offset table shared with DecNumber. The character at 1-based position i is shifted by
        ' intKeys(i Mod 10), so position 1 uses 19, position 9 uses 33 and position 10 wraps to
        ' 23.
        Dim intKeys As Integer() = {23, 19, 27, 21, 20, 30, 26, 31, 25, 33}
        Dim strResult As String = String.Empty
        Dim strNewMessage As String = Number.ToString()

        ' Randomize seeds Rnd from the timer, so the same number encodes to different text on
        ' different calls.
        Randomize()
        strNewMessage += "/"
        ' Pads to eight characters with random digits 0 to 8, because Int(9 * Rnd()) never reaches
        ' 9. For 123 the text "123/" gets four digits. A number of seven or more digits gets no
        ' padding.
        For i = strNewMessage.Length To 7
            strNewMessage += Int((9 * Rnd())).ToString
        Next
        ' Worked example: "5" (code 53) at position 1 becomes 53 + 19 = 72, "H", and the "/" (code
        ' 47) at position 2 becomes 47 + 27 = 74, "J".
        For i = 1 To Len(strNewMessage)
            j = Asc(Mid(strNewMessage, i, 1))
            j = j + intKeys(i Mod 10)
            strResult = strResult & Chr(j)
        Next
        Return strResult
    End Function

    ''' <summary>
    ''' Reverses EncNumber by subtracting the same per-position offsets, then parses the text before
    ''' the last "/". The padding is digits only, so that "/" is the separator EncNumber added.
    ''' Returns -1 when no "/" is found, and CInt raises an exception if the prefix is not a valid
    ''' integer.
    ''' </summary>
    Public Shared Function DecNumber(encryptedNumber As String) As Integer

        Dim DecNumberRet As Integer
        Dim i As Integer
        Dim j As Integer
        Dim lastIndex As Integer
        Dim intKeys As Integer() = {23, 19, 27, 21, 20, 30, 26, 31, 25, 33}
        Dim strResult As String = String.Empty

        For i = 1 To Len(encryptedNumber)
            j = Asc(Mid(encryptedNumber, i, 1))
            j = j - intKeys(i Mod 10)
            strResult = strResult & Chr(j)
        Next

        lastIndex = strResult.LastIndexOf("/")
        If lastIndex = -1 Then
            DecNumberRet = -1
        Else
            DecNumberRet = CInt(Left(strResult, lastIndex))
        End If

        Return DecNumberRet
    End Function
#End Region

#Region "Encripta cadeias de caracteres"
    ''' <summary>
    ''' Function to encrypt a variable of type String.
    ''' The encrypted string can contains special characteres, but looks like some garbage.
    ''' </summary>
    ''' <param name="baseString">This is the message that you want to encrypt.</param>
    ''' <returns>A String encoded with some special characteres.</returns>
    Public Shared Function EncString(baseString As String) As String
        Dim i As Integer, j As Integer
        Dim intKeys As Integer() = {23, 19, 27, 21, 20, 30, 26, 31, 25, 33}
        Dim strResult As String = String.Empty
        Dim strNewMessage As String = baseString

        Randomize()
        strNewMessage += "/"
        ' Same scheme as EncNumber, but padding reaches ten characters: "ab" becomes "ab/" plus
        ' seven random digits. Input that already contains "/" still round-trips, because the
        ' appended "/" is the last one.
        For i = strNewMessage.Length To 9
            strNewMessage += Int((9 * Rnd())).ToString
        Next
        ' Uses the same ten-entry table as EncNumber, so position 11 reuses the offset of position
        ' 1.
        For i = 1 To Len(strNewMessage)
            j = Asc(Mid(strNewMessage, i, 1))
            j = j + intKeys(i Mod 10)
            strResult = strResult & Chr(j)
        Next
        Return strResult
    End Function

    ''' <summary>
    ''' Function to decrypt a String encrypted with function EncString
    ''' </summary>
    ''' <param name="encryptedString">Message that you need decrypt</param>
    ''' <returns>The string as it was before the encryption.</returns>
    Public Shared Function DecString(encryptedString As String) As String

        Dim i As Integer
        Dim j As Integer
        Dim lastIndex As Short
        Dim intKeys As Integer() = {23, 19, 27, 21, 20, 30, 26, 31, 25, 33}
        Dim strResult As String = String.Empty

        For i = 1 To Len(encryptedString)
            j = Asc(Mid(encryptedString, i, 1))
            j = j - intKeys(i Mod 10)
            strResult = strResult & Chr(j)
        Next

        ' Text not produced by EncString usually has no "/" after unshifting, and then an empty
        ' string is returned rather than an exception.
        lastIndex = strResult.LastIndexOf("/")
        If lastIndex = -1 Then
            Return String.Empty
        Else
            Return Left(strResult, lastIndex)
        End If

    End Function
#End Region

#Region "Encripta Cadeias de Consulta Segura"
    ''' <summary>
    ''' Encripta uma string para ser passada como um valor de Query String.
    ''' O resultado é um valor apenas com caracteres alfanumericos, pubctuation e hífens.
    ''' A cadeia retornada é segura, por exemplo, para integrar nome de arquivos ou campos de banco de dados.
    ''' </summary>
    ''' <param name="BaseString">The string to encrypt.</param>
    ''' <returns>The encrypted string.</returns>
    Public Shared Function EncQueryStr(baseString As String) As String
        Dim i As Integer, j As Integer
        ' Eighteen signed offsets indexed by i Mod 18. Negative entries lower a character's code;
        ' position 1, for instance, subtracts 1.
        Dim intKeys As Integer() = {9, -1, 4, -5, 7, -9, 5, -7, 2, -8, 3, -2, 6, -4, 1, -3, 8, -6}
        Dim strResult As String = String.Empty
        Dim strNewMessage As String = baseString

        Randomize()
        strNewMessage += "/"
        For i = strNewMessage.Length To 9
            strNewMessage += Int((9 * Rnd())).ToString
        Next
        For i = 1 To strNewMessage.Length
            j = Asc(Mid(strNewMessage, i, 1))
            j = j + intKeys(i Mod 18)
            ' Sorts each shifted code into three bands. Codes below 48, or from 58 to 66 (a range
            ' that covers "A" and "B"), are written as "A" + (code + 11) + "A". Digits, "C" to "Z"
            ' and "a" to "z" pass through. Codes 91 to 96 and above 122 are written as "B" + (code
            ' - 11) + "B". Plain output never contains "A" or "B", so those letters mark group
            ' boundaries unambiguously. Example: a space (32) at position 1 becomes 31 and is
            ' written "A42A".
            If j < 48 OrElse (j > 57 AndAlso j < 67) Then
                strResult = strResult + "A" + CStr(j + 11) + "A"
            ElseIf (47 < j AndAlso j < 58) OrElse (66 < j AndAlso j < 91) OrElse (96 < j And j < 123) Then
                strResult = strResult & Chr(j)
            ElseIf (90 < j AndAlso j < 97) OrElse (122 < j) Then
                strResult = strResult + "B" + CStr(j - 11) + "B"
            End If
        Next
        Return strResult
    End Function

    ''' <summary>
    ''' Função para decriptar um valor de Query String criptografado por EncQueryStr.
    ''' A entrada deve ser uma cadeia com apenas caracteres alfanumericos, pubctuation e hífens.
    ''' </summary>
    ''' <param name="encryptedString">A criptografada QueryString para decifrar</param>
    ''' <returns>A string decriptada como o string original</returns>
    Public Shared Function DecQueryStr(encryptedString As String) As String

        Dim i As Integer
        Dim j As Integer
        Dim intKeys As Integer() = {9, -1, 4, -5, 7, -9, 5, -7, 2, -8, 3, -2, 6, -4, 1, -3, 8, -6}
        Dim strResult As String = String.Empty
        Dim subStr As String = String.Empty
        Dim inSub As Boolean = False
        Dim k As Integer

        ' The For bound is evaluated only once, but the string shrinks as groups are collapsed, so
        ' the length check on the next line stops the loop once i passes the shortened end.
        For i = 1 To encryptedString.Length
            If i > encryptedString.Length Then Exit For
            ' An opening "A" stores its position in k, and the digits that follow are gathered
            ' into subStr. On the closing "A" the group is reduced to the opening letter alone and
            ' i is reset to k, so each group occupies one position and the offset index matches
            ' the character's original position. For "A42A" at position 1: 42 - 11 = 31, then
            ' subtracting intKeys(1) = -1 gives 32, a space.
            If Mid(encryptedString, i, 1) = "A" Then
                If Not inSub Then
                    k = i
                    subStr = String.Empty
                Else
                    ' Because k is 1-based, Substring(0, k) keeps everything up to and including
                    ' the opening marker. Substring(i) keeps everything after the closing marker.
                    encryptedString = encryptedString.Substring(0, k) + encryptedString.Substring(i)
                    i = k
                    j = CInt(subStr) - 11 - intKeys(i Mod 18)
                    strResult = strResult & Chr(j)
                End If
                inSub = Not inSub
            ElseIf Mid(encryptedString, i, 1) = "B" Then
                If Not inSub Then
                    k = i
                    subStr = String.Empty
                Else
                    encryptedString = encryptedString.Substring(0, k) + encryptedString.Substring(i)
                    i = k
                    j = CInt(subStr) + 11 - intKeys(i Mod 18)
                    strResult = strResult & Chr(j)
                End If
                inSub = Not inSub
            ElseIf inSub Then
                subStr = subStr + Mid(encryptedString, i, 1)
            Else
                ' Characters outside a group are restored directly by subtracting the offset for
                ' their position.
                j = Asc(Mid(encryptedString, i, 1))
                j = j - intKeys(i Mod 18)
                strResult = strResult & Chr(j)
            End If
        Next

        ' As in DecString, the text before the last "/" is the original and the random padding is
        ' dropped. A result with no "/" gives an empty string.
        k = strResult.LastIndexOf("/")
        If k = -1 Then
            Return String.Empty
        Else
            Return strResult.Substring(0, k)
        End If

    End Function

#End Region

    ''' <summary>
    ''' Method to encrypt a string used on the application.
    ''' The string returned can be decrypted by this or other applications.
    ''' </summary>
    ''' <param name="Message">String to encrypt</param>
    ''' <returns>Encrypted string</returns>
    Public Shared Function Encrypt(Message As String, Optional caseSensitive As Boolean = True) As String
        ' Each call builds a fresh TripleDES Crypt, so the key-length adjustment done in GetKey
        ' does not carry over between calls.
        Dim Crypt = New Global.DrataVia.Library.Encryption.Crypt(Global.DrataVia.Library.Encryption.CryptProvider.TripleDES)
        Crypt.Key = "YOUR_ENCRYPTION_KEY"
        ' Whatever Text.RemoveAccents changes is not restored by Decrypt, and with caseSensitive
        ' False the lowercasing is one-way as well.
        Dim result As String = SELVILOR.License.Library.Text.RemoveAccents(Message)
        If Not caseSensitive Then
            result = result.ToLower()
        End If
        ' The "!@7!" prefix lets Decrypt tell TripleDES output apart from text meant for
        ' DecryptRot. Base64 never produces "!" or "@", so the prefix cannot reappear inside the
        ' cipher text.
        Return "!@7!" + Crypt.Encrypt(result)
    End Function

    ''' <summary>
    ''' Method to decrypt a string encrypted by the application.
    ''' </summary>
    ''' <param name="encryptedMessage">String encrypted</param>
    ''' <returns>Returns the string as it was before the encryption.</returns>
    Public Shared Function Decrypt(encryptedMessage As String) As String
        If encryptedMessage.StartsWith("!@7!") Then
            Dim Crypt = New Global.DrataVia.Library.Encryption.Crypt(Global.DrataVia.Library.Encryption.CryptProvider.TripleDES)
            Crypt.Key = "YOUR_ENCRYPTION_KEY"
            ' Replace removes every "!@7!", which given the Base64 alphabet can only be the
            ' prefix. Crypt.Decrypt returns Nothing when the bytes do not decrypt with this key
            ' and IV.
            Return Crypt.Decrypt(encryptedMessage.Replace("!@7!", String.Empty))
        Else
            Return DecryptRot(encryptedMessage)
        End If
    End Function

    ''' <summary>
    ''' Encrypts a connection string to web.config
    ''' </summary>
    ''' <param name="connectionsString">The connection string</param>
    ''' <returns>The connection string encrypted</returns>
    Public Shared Function EncConnection(connectionsString As String) As String
        Dim result As String = String.Empty
        ' Null or empty input yields an empty string. Otherwise "@" marks the value as encoded, so
        ' DecConnection can leave plain connection strings untouched.
        If (Not String.IsNullOrEmpty(connectionsString)) Then
            result = "@" + Encryption.EncQueryStr(connectionsString)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Decrypts a connection string on web.config
    ''' </summary>
    ''' <param name="connectionsString">The connection string to decrypt</param>
    ''' <returns>The connection string decrypted</returns>
    Public Shared Function DecConnection(connectionsString As String) As String
        Dim result As String = connectionsString
        ' Only values starting with "@" are decoded, after that first character is dropped.
        ' Anything else, including Nothing, is returned unchanged.
        If (Not String.IsNullOrEmpty(connectionsString) AndAlso connectionsString.StartsWith("@")) Then
            result = Encryption.DecQueryStr(connectionsString.Substring(1, connectionsString.Length - 1))
        End If
        Return result
    End Function

    ''' <summary>
    ''' Decodes by subtracting key characters from message characters, cycling through varKey. Only
    ''' the low eight bits of each result are kept, so a negative difference wraps: -3 becomes 253.
    ''' An empty key returns the text unchanged.
    ''' </summary>
    Private Shared Function DecryptRot(encryptedMessage As String) As String
        ' Messages without the "!@!" prefix were encrypted with the old algorithm.
        If Not encryptedMessage.StartsWith("!@!") Then Return DecryptRotOld(encryptedMessage)

        ' Otherwise, remove the prefix and decrypt with the new algorithm.
        encryptedMessage = encryptedMessage.Substring(3)

        Dim i, j As Integer
        Dim varKey As String = "YOUR_ENCRYPTION_KEY"
        Dim varNewMessage As String = String.Empty
        Dim Skip As Short = 0
        Dim DeepSkip As Integer = 0

        If Len(varKey) > 0 Then
            For i = 1 To Len(encryptedMessage)
                j = Asc(Mid(encryptedMessage, i, 1))
                ' "!" (33) and "#" (35) are markers, not data. They add 40 or 200 to the next
                ' character's code and increment DeepSkip, so the key position skips them.
                ' Example: "!" followed by a character with code 50 gives 90 before the key
                ' character's code is subtracted.
                If j = 33 Then
                    Skip = 40
                    DeepSkip += 1
                ElseIf j = 35 Then
                    Skip = 200
                    DeepSkip += 1
                Else
                    j = j + Skip
                    ' The key index is ((i - DeepSkip) Mod length) + 1. With a four-character key
                    ' and no markers, positions 1, 2, 3 and 4 use key characters 2, 3, 4 and 1.
                    j = j - Asc(Mid(varKey, ((i - DeepSkip) Mod Len(varKey)) + 1, 1))
                    varNewMessage = varNewMessage & Chr(j And &HFF)
                    ' Resetting Skip limits a marker to the single character after it. With two
                    ' markers in a row, only the second one's value applies, but both advance
                    ' DeepSkip.
                    Skip = 0
                End If
            Next
        Else
            varNewMessage = encryptedMessage
        End If
        Return varNewMessage
    End Function

    ''' <summary>
    ''' Same key subtraction as DecryptRot without the markers: position i uses key character (i Mod
    ''' length) + 1.
    ''' </summary>
    Private Shared Function DecryptRotOld(encryptedMessage As String) As String

        Dim i, j As Integer
        Dim varKey As String = "YOUR_ENCRYPTION_KEY"
        Dim varNewMessage As String = String.Empty
        If Len(varKey) > 0 Then
            For i = 1 To Len(encryptedMessage)
                j = Asc(Mid(encryptedMessage, i, 1))
                j = j - Asc(Mid(varKey, (i Mod Len(varKey)) + 1, 1))
                varNewMessage = varNewMessage & Chr(j And &HFF)
            Next
        Else
            varNewMessage = encryptedMessage
        End If
        Return varNewMessage

    End Function

    ''' <summary>
    ''' Wraps one HashAlgorithm, SHA-1 unless SetHashType replaces it, and GetHash reuses that
    ''' instance on each call.
    ''' </summary>
    Public Class Hash
        Private _algorithm As HashAlgorithm

        ' <summary>
        ' Create a provider
        ' </summary>
        Public Sub New()
            _algorithm = New SHA1Managed()
        End Sub


        ' <summary>
        ' Set the Hash Type
        ' </summary>
        Public Sub SetHashType(HashType As HashProvider)

            ' A value outside the five cases leaves the current algorithm in place.
            Select Case HashType
                Case HashProvider.MD5
                    _algorithm = New MD5CryptoServiceProvider()
                    Exit Select

                Case HashProvider.SHA1
                    _algorithm = New SHA1Managed()
                    Exit Select

                Case HashProvider.SHA256
                    _algorithm = New SHA256Managed()
                    Exit Select

                Case HashProvider.SHA384
                    _algorithm = New SHA384Managed()
                    Exit Select

                Case HashProvider.SHA512
                    _algorithm = New SHA512Managed()
                    Exit Select
            End Select
        End Sub

        Public Function GetHash(plainText As String) As String
            ' Encoding.ASCII turns characters above 127 into "?", so texts that differ only in
            ' such characters produce the same hash.
            Dim plainBytes As Byte() = Encoding.ASCII.GetBytes(plainText)

            Dim hashBytes As Byte() = _algorithm.ComputeHash(plainBytes)

            ' Returns the digest as Base64: SHA-1's 20 bytes give 28 characters and SHA-256's 32
            ' bytes give 44.
            Return Convert.ToBase64String(hashBytes, 0, hashBytes.Length)
        End Function
    End Class

    ''' <summary>
    ''' The Hash Provider Type
    ''' </summary>
    Public Enum HashProvider
        ''' <summary>
        ''' SHA1 is the first member, value 0, which is also the value of an unassigned
        ''' HashProvider.
        ''' </summary>
        SHA1
        SHA256
        SHA384
        SHA512
        MD5
    End Enum

    ''' <summary>
    ''' Holds one SymmetricAlgorithm in CBC mode, a text key turned into key bytes by GetKey, and a
    ''' fixed IV per provider. Encrypt and Decrypt each reapply the key and IV before creating a
    ''' transform, so one instance can do both.
    ''' </summary>
    Public Class Crypt
        Private _key As String = String.Empty
        Private _cryptProvider As CryptProvider
        Private _algorithm As SymmetricAlgorithm

        ''' <summary>
        ''' Set the initialization vector
        ''' </summary>
        Private Sub SetIV()

            ' IV length follows the block size: 16 bytes for Rijndael's 128-bit default block, and
            ' 8 bytes for the three 64-bit block ciphers.
            Select Case _cryptProvider
                Case CryptProvider.Rijndael
                    _algorithm.IV = New Byte() {&H6E, &H7B, &H23, &HE9, &H5B, &H41, &H11, _
                        &H26, &HB3, &H78, &HB, &HD4, &H27, &H7C, &H9B, &HB0}
                    Exit Select
                Case CryptProvider.TripleDES, CryptProvider.RC2, CryptProvider.DES
                    _algorithm.IV = New Byte() {&H5B, &H7A, &H49, &H2E, &H9C, &H10, _
                        &HAA, &HFF}
                    Exit Select
            End Select
        End Sub

        ''' <summary>
        ''' GetKey rewrites the stored value to a legal length, so reading Key after Encrypt or
        ''' Decrypt can return a truncated or "*"-padded string.
        ''' </summary>
        Public Property Key() As String
            Get
                Return _key
            End Get
            Set(value As String)
                _key = value
            End Set
        End Property

        ''' <summary>
        ''' Create a new cryptor
        ''' </summary>
        Public Sub New()
            _algorithm = New RijndaelManaged()
            _algorithm.Mode = CipherMode.CBC
            _cryptProvider = CryptProvider.Rijndael
        End Sub

        ''' <summary>
        ''' Create a new cryptor
        ''' </summary>
        Public Sub New(ProviderType As CryptProvider)
            Select Case ProviderType
                Case CryptProvider.Rijndael
                    _algorithm = New RijndaelManaged()
                    _cryptProvider = CryptProvider.Rijndael
                    Exit Select
                Case CryptProvider.RC2
                    _algorithm = New RC2CryptoServiceProvider()
                    _cryptProvider = CryptProvider.RC2
                    Exit Select
                Case CryptProvider.DES
                    _algorithm = New DESCryptoServiceProvider()
                    _cryptProvider = CryptProvider.DES
                    Exit Select
                Case CryptProvider.TripleDES
                    _algorithm = New TripleDESCryptoServiceProvider()
                    _cryptProvider = CryptProvider.TripleDES
                    Exit Select
            End Select
            ' Set after the Select so that CBC applies whichever provider was chosen.
            _algorithm.Mode = CipherMode.CBC
        End Sub


        ''' <summary>
        ''' Set up a key
        ''' </summary>
        Public Overridable Function GetKey() As Byte()
            Dim strSalt As String = String.Empty
            ' Only LegalKeySizes(0) is consulted. A key longer than MaxSize bits is cut to
            ' MaxSize/8 characters; a shorter one is padded with "*" to MinSize or to the next
            ' step above its length. For TripleDES (128 to 192, step 64): 10 characters (80 bits)
            ' pad to 16, 17 characters (136 bits) give 136 - 8 + 64 = 192 and pad to 24, and 30
            ' characters are cut to 24.
            If _algorithm.LegalKeySizes.Length > 0 Then
                Dim keyLength As Integer = _key.Length * 8
                Dim minSize As Integer = _algorithm.LegalKeySizes(0).MinSize
                Dim maxSize As Integer = _algorithm.LegalKeySizes(0).MaxSize
                Dim skipSize As Integer = _algorithm.LegalKeySizes(0).SkipSize

                If keyLength > maxSize Then
                    _key = _key.Substring(0, CInt(maxSize / 8))
                ElseIf keyLength < maxSize Then
                    ' A length that already sits on a step above MinSize still moves up one step:
                    ' for Rijndael (128 to 256, step 64), a 24-character key gives 192 - 0 + 64 =
                    ' 256 and is padded to 32 characters.
                    Dim validSize As Integer = If(keyLength <= minSize, minSize, keyLength - (keyLength Mod skipSize) + skipSize)
                    If keyLength < validSize Then
                        _key = _key.PadRight(CInt(validSize / 8), "*"c)
                    End If
                End If
            End If

            '* Create Key
            Dim derivedKey As New PasswordDeriveBytes(_key, Encoding.ASCII.GetBytes(strSalt))
            ' PasswordDeriveBytes with an empty salt yields as many bytes as the adjusted key has
            ' characters, so the byte count matches the size chosen above. Encrypt and Decrypt
            ' both call this, deriving the key from the same adjusted string.
            Return derivedKey.GetBytes(_key.Length)
        End Function

        ''' <summary>
        ''' Encrypt a string and return it as a base64 encoded string
        ''' </summary>
        Public Overridable Function Encrypt(plainText As String) As String
            '* Create Plain Bytes
            Dim plainBytes As Byte() = Encoding.UTF8.GetBytes(plainText)

            '** Get Key
            Dim keyBytes As Byte() = GetKey()

            '** Encrypt It
            _algorithm.Key = keyBytes
            ' SetIV runs after Key is set and before CreateEncryptor, which takes the algorithm's
            ' current Key and IV.
            SetIV()

            '** Create Encryptor
            Dim encryptor As ICryptoTransform = _algorithm.CreateEncryptor()

            '** Encrypt
            Dim memoryStream As New MemoryStream()
            Dim cryptoStream As New CryptoStream(memoryStream, encryptor, CryptoStreamMode.Write)
            cryptoStream.Write(plainBytes, 0, plainBytes.Length)
            ' FlushFinalBlock writes the last padded block; without it the stream would lack the
            ' final block and Decrypt would fail.
            cryptoStream.FlushFinalBlock()
            Dim encryptedBytes As Byte() = memoryStream.ToArray()
            Dim result As String = Convert.ToBase64String(encryptedBytes, 0, encryptedBytes.GetLength(0))

            '* Return Result
            Return result
        End Function

        ''' <summary>
        ''' Decrypt a base64 encoded string
        ''' </summary>
        Public Overridable Function Decrypt(cryptoText As String) As String
            '* Unconvert
            Dim encryptedBytes As Byte() = Convert.FromBase64String(cryptoText)

            '** Get Key
            Dim keyBytes As Byte() = GetKey()

            ' Same order as in Encrypt, so decryption uses the key and IV that encryption used.
            _algorithm.Key = keyBytes
            SetIV()

            '** Create Decryptor
            Dim decryptor As ICryptoTransform = _algorithm.CreateDecryptor()

            ' Key or padding errors raised while reading are caught and returned as Nothing.
            ' Invalid Base64 fails earlier, in Convert.FromBase64String, outside the Try.
            ' StreamReader reads UTF-8 by default, matching the encoding used by Encrypt.
            Try
                '* Decryptor
                Dim memoryStream As New MemoryStream(encryptedBytes, 0, encryptedBytes.Length)
                Dim cryptoStream As New CryptoStream(memoryStream, decryptor, CryptoStreamMode.Read)
                Dim streamReader As New StreamReader(cryptoStream)

                ' Return Decrypted String
                Return streamReader.ReadToEnd()
            Catch generatedExceptionName As Exception
                Return Nothing
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Providers
    ''' </summary>
    Public Enum CryptProvider
        ''' <summary>
        ''' Rijndael has value 0, and the parameterless constructor selects it as well.
        ''' </summary>
        Rijndael
        RC2
        DES
        TripleDES
    End Enum

End Class
End Namespace
