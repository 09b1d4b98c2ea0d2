''' <summary>
''' Checks Brazilian CPF and CNPJ numbers by recomputing their two check digits. IsInt32 uses both
''' checks to refuse strings that are valid documents, even when they would parse as Int32.
''' </summary>
Public Class Validation

    ''' <summary> 
    ''' Verifica se a String passada é um CPF válido 
    ''' </summary> 
    Public Shared Function ValidateCPF(strCPF As String) As Boolean

        strCPF = strCPF.Replace(".", String.Empty).Replace("-", String.Empty)

        If strCPF.Length <> 11 Then
            Return False
        End If

        Select Case strCPF
            Case "00000000000", "11111111111", "22222222222", "33333333333", "44444444444", "55555555555", _
                     "66666666666", "77777777777", "88888888888", "99999999999"
                Return False
        End Select

        Dim digitoCPF As String = strCPF.Substring(9)
        Dim digitoChecker As String = String.Empty

        Dim i As Integer
        Dim j As Integer
        Dim digitoTotal As Integer
        Dim vezes As Short = 10
        Dim resultDigit As Integer = 0

        For i = 1 To 2
            digitoTotal = 0

            ' Each pass weights the leading digits from vezes down to 2 (10 for the first check
            ' digit, 11 for the second) and keeps (sum × 10) mod 11, with 10 becoming 0. For
            ' 123456789 the sum is 210, giving remainder 10 and so digit 0. Over 1234567890 the
            ' sum is 255, giving digit 9, so "12345678909" passes.
            For j = vezes To 2 Step -1
                digitoTotal += CInt(strCPF.Substring(((vezes - j)), 1)) * j
            Next j

            resultDigit = ((digitoTotal * 10) Mod 11)

            If (resultDigit = 10) Then
                resultDigit = 0
            End If
            digitoChecker += resultDigit.ToString.Trim()
            vezes = 11
        Next i

        If digitoChecker <> digitoCPF Then
            Return False
        End If

        Return True

    End Function

    ''' <summary> 
    ''' Verifica se a String passada é um CNPJ
    ''' </summary> 
    Public Shared Function ValidateCNPJ(strCNPJ As String) As Boolean
        strCNPJ = strCNPJ.Replace(".", String.Empty).Replace("-", String.Empty).Replace("/", String.Empty)

        If strCNPJ.Length <> 14 Then
            Return False
        End If

        strCNPJ = strCNPJ.ToUpper()

        Dim valor(13) As Integer

        For i As Integer = 0 To 13
            If (IsNumeric(strCNPJ(i))) Then
                valor(i) = CInt(CStr(strCNPJ(i)))
            Else
                ' After upper-casing, a letter maps to its character code minus 48, so A counts as
                ' 17. This lets alphanumeric CNPJs go through the same arithmetic.
                valor(i) = Asc(strCNPJ(i)) - 48
            End If
        Next

        Dim Mult1 As Integer() = {5, 4, 3, 2, 9, 8, 7, 6, 5, 4, 3, 2}
        Dim Soma As Integer = 0

        For i As Integer = 0 To 11
            Soma += valor(i) * Mult1(i)
        Next

        Dim Resto As Integer = Soma Mod 11

        ' A remainder below 2 gives 0, otherwise 11 minus it; remainder 7 gives 4.
        Dim Dig As Integer = If(Resto < 2, 0, 11 - Resto)

        If Dig <> valor(12) Then

            Return False
        End If

        Dim Mult2 As Integer() = {6, 5, 4, 3, 2, 9, 8, 7, 6, 5, 4, 3, 2}
        Soma = 0

        For i As Integer = 0 To 12
            Soma += valor(i) * Mult2(i)
        Next

        Resto = Soma Mod 11

        Dig = If(Resto < 2, 0, 11 - Resto)

        Return (Dig = valor(13))
    End Function

    Public Shared Function IsInt32(Number As String) As Boolean
        If Not IsNumeric(Number) Then Return False
        ' Valid CPF and CNPJ strings are refused. This matters for zero-padded 11-character values
        ' that would otherwise parse as Int32.
        If Number.Length = 11 AndAlso ValidateCPF(Number) Then Return False
        If Number.Length = 14 AndAlso ValidateCNPJ(Number) Then Return False

        Return Int32.TryParse(Number, 0)
    End Function
End Class
