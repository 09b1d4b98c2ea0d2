' Encrypts text with TripleDES under a constant key and returns Base64 tagged with a "!@7!"
' prefix. It can also read two older character-shift formats. Decrypt picks a path by prefix:
' tagged text goes through Crypt, text starting with "!@!" goes through DecryptRot, and anything
' else goes through DecryptRotOld. Crypt wraps the SymmetricAlgorithm chosen at construction. Each
' of its Encrypt or Decrypt calls first fits the key string to a legal size in GetKey, derives key
' bytes, sets a fixed IV and then runs the transform over a memory stream.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Encrypts and decrypts text.
''' </summary>
Public Class EncryptionV7

    Public Shared Function Encrypt(Message As String, Optional caseSensitive As Boolean = True) As String
        Dim Pin = New Crypt(CryptProvider.TripleDES) With {.Key = "ENCRYPTION_KEY_PLACEHOLDER"}
        ' Text.RemoveAccents runs first, and lowercasing follows when caseSensitive is False, so
        ' decrypting returns this processed text.
        Dim NewMessage = Text.RemoveAccents(Message)
        If (Not caseSensitive) Then
            NewMessage = NewMessage.ToLower()
        End If
        Return "!@7!" + Pin.Encrypt(NewMessage)
    End Function

    Public Shared Function Decrypt(encryptedMessage As String) As String
        If (encryptedMessage.StartsWith("!@7!")) Then
            Dim Pin = New Crypt(CryptProvider.TripleDES) With {.Key = "ENCRYPTION_KEY_PLACEHOLDER"}
            ' Replace removes every "!@7!", but Base64 output contains neither "!" nor "@", so
            ' only the prefix is dropped.
            Return Pin.Decrypt(encryptedMessage.Replace("!@7!", System.String.Empty))
        End If
        Return DecryptRot(encryptedMessage)
    End Function

#Region "Public Classes"

    Public Enum CryptProvider
        Rijndael
        RC2
        DES
        TripleDES
    End Enum

    Public Class Crypt
        Private _key As String = String.Empty
        Private _cryptProvider As CryptProvider
        Private _algorithm As SymmetricAlgorithm
        ''' <summary>
        ''' Trims or pads _key in place using only the first LegalKeySizes entry, so Key stays
        ''' changed after the first call. For TripleDES (128 to 192 bits, step 64): a 10-character
        ''' key is 80 bits and is padded with "*" to 16 characters. A 20-character key is 160 bits,
        ''' rounds up to 192 and is padded to 24. A 30-character key is cut to 24.
        ''' </summary>
        Public Overridable Function GetKey() As Byte()
            Dim salt As String = String.Empty
            If _algorithm.LegalKeySizes.Length > 0 Then ' Key sizing
                Dim keySize = _key.Length * 8
                Dim MinSize As Integer = _algorithm.LegalKeySizes(0).MinSize
                Dim MaxSize As Integer = _algorithm.LegalKeySizes(0).MaxSize
                Dim SkipSize As Integer = _algorithm.LegalKeySizes(0).SkipSize
                If keySize > MaxSize Then
                    _key = _key.Substring(0, CInt(MaxSize / 8))
                ElseIf keySize < MaxSize Then
                    Dim ValidSize As Integer
                    If keySize <= MinSize Then
                        ValidSize = MinSize
                    Else
                        ValidSize = keySize - keySize Mod SkipSize + SkipSize
                    End If

                    If keySize < ValidSize Then _key = _key.PadRight(CInt(ValidSize / 8), "*"c)
                End If
            End If
            Dim key As PasswordDeriveBytes = New PasswordDeriveBytes(_key, Encoding.ASCII.GetBytes(salt))
            ' Asks for as many bytes as the adjusted key has characters, which matches the legal
            ' size chosen above.
            Return key.GetBytes(_key.Length)
        End Function

        Public Sub New()
            _algorithm = New RijndaelManaged()
            _algorithm.Mode = CipherMode.CBC
            _cryptProvider = CryptProvider.Rijndael
        End Sub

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

            ' An enum value outside the four cases leaves _algorithm Nothing, and this line then
            ' throws.
            _algorithm.Mode = CipherMode.CBC
        End Sub

        ''' <summary>
        ''' IV length must equal the block size: 16 bytes for Rijndael's default 128-bit block, and
        ''' 8 bytes for RC2, DES and TripleDES. With a fixed IV, equal plaintexts under the same key
        ''' give equal ciphertexts.
        ''' </summary>
        Private Sub SetIV()
            Select Case _cryptProvider
                Case CryptProvider.Rijndael
                    _algorithm.IV = New Byte() {110, 123, 35, 233, 91, 65, 17, 38, 179, 120, 11, 212, 39, 124, 155, 176}
                    Exit Select

                Case Else
                    _algorithm.IV = New Byte() {91, 122, 73, 46, 156, 16, 170, 255}
                    Exit Select
            End Select
        End Sub

        Public Property Key() As String
            Get
                Return _key
            End Get
            Set
                _key = Value
            End Set
        End Property


        Public Overridable Function Encrypt(plainText As String) As String
            ' ASCII encoding turns any non-ASCII character into "?".
            Dim bytIn As Byte() = Encoding.ASCII.GetBytes(plainText)
            Dim bytKey As Byte() = GetKey()

            _algorithm.Key = bytKey
            SetIV()

            Dim encryptor As ICryptoTransform = _algorithm.CreateEncryptor()

            Dim ms As MemoryStream = New MemoryStream()
            Dim cs As CryptoStream = New CryptoStream(ms, encryptor, CryptoStreamMode.Write)

            cs.Write(bytIn, 0, bytIn.Length)
            ' FlushFinalBlock writes the padded last block; without it the output would lack its
            ' final bytes.
            cs.FlushFinalBlock()

            Dim byteOut As Byte() = ms.ToArray()

            Return Convert.ToBase64String(byteOut, 0, byteOut.GetLength(0))
        End Function

        Public Overridable Function Decrypt(cryptoText As String) As String
            ' Malformed Base64 throws here, outside the Try. A wrong key or bad padding fails
            ' while reading below and returns Nothing.
            Dim bytIn As Byte() = Convert.FromBase64String(cryptoText)
            Dim bytKey As Byte() = GetKey()

            _algorithm.Key = bytKey
            SetIV()

            Dim decryptor As ICryptoTransform = _algorithm.CreateDecryptor()

            Try
                Dim ms As MemoryStream = New MemoryStream(bytIn, 0, bytIn.Length)
                Dim cs As CryptoStream = New CryptoStream(ms, decryptor, CryptoStreamMode.Read)
                Dim sr As StreamReader = New StreamReader(cs)

                Return sr.ReadToEnd()
            Catch ex As Exception
                Return Nothing
            End Try
        End Function
    End Class

#End Region

#Region "Internal Classes"
    ''' <summary>
    ''' In the body, "!" or "#" is a marker that adds 40 or 200 to the next character's code and is
    ''' skipped when choosing a key character. Every other character has a key character's code
    ''' subtracted and keeps only its low 8 bits.
    ''' </summary>
    Friend Shared Function DecryptRot(encryptedMessage As String) As String
        If (Not encryptedMessage.StartsWith("!@!")) Then
            Return DecryptRotOld(encryptedMessage)
        End If
        encryptedMessage = encryptedMessage.Substring(3)
        Dim i%, j%
        Const cryptKey As String = "ENCRYPTION_KEY_PLACEHOLDER"
        Dim result = String.Empty
        Dim cur As Int16 = 0, specChar% = 0
        If Len(cryptKey) > 0 Then
            For i = 1 To Len(encryptedMessage)
                j = Asc(Mid(encryptedMessage, i, 1))
                If j = 33 Then
                    cur = 40
                    specChar += 1
                ElseIf j = 35 Then
                    cur = 200
                    specChar += 1
                Else
                    j = j + cur
                    ' The key position is ((i - specChar) Mod length) + 1, so with a 5-character
                    ' key and no markers, characters 1 to 5 use key characters 2, 3, 4, 5, 1. For
                    ' "!A": i=2 and specChar=1, so 65 + 40 = 105, minus the second key character's
                    ' code.
                    j = j - Asc(Mid(cryptKey, ((i - specChar) Mod Len(cryptKey)) + 1, 1))
                    ' And 255 wraps negative results into range, so -3 becomes 253.
                    result = result & Chr(j And 255)
                    cur = 0
                End If
            Next i
        Else
            result = encryptedMessage
        End If

        Return result
    End Function

    Friend Shared Function DecryptRotOld(encryptedMessage As String) As String
        Dim i%, j%
        Const Key As String = "ENCRYPTION_KEY_PLACEHOLDER"
        Dim Result = String.Empty

        If Len(Key) > 0 Then
            For i = 1 To Len(encryptedMessage)
                j = Asc(Mid(encryptedMessage, i, 1))
                ' Same subtraction as DecryptRot but with no markers or offsets.
                j = j - Asc(Mid(Key, (i Mod Len(Key)) + 1, 1))
                Result = Result & Chr(j And 255)
            Next
        Else
            Result = encryptedMessage
        End If
        Return Result
    End Function

#End Region


End Class
