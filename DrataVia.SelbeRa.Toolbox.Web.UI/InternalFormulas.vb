' Formula helpers that take their inputs as text and return text: arithmetic over up to six
' values, division, percentages, date offsets, a maximum and text joining. Numeric inputs are read
' with Double.TryParse under the current culture, and anything that fails to parse is skipped.
' Results are returned as text, so the output format follows the current culture too. The
' multi-value arithmetic methods and ValorMaximo return an empty string when every argument is
' blank, which keeps "no input" apart from a computed zero. The business-hour methods delegate to
' ItemProcesso and fall back to the start date when it returns DateTime.MinValue.
Imports DrataVia.WFWorkflow.Services

Public Class InternalFormulas

    ''' <summary>
    ''' Averages only the arguments that parse, with qtd counting them, so blanks and bad text
    ''' neither add to the sum nor to the divisor. For example "4", "x", "8", "", "", "" gives 12 /
    ''' 2 = "6".
    ''' </summary>
    Public Function Media(valor1 As String, valor2 As String, valor3 As String, valor4 As String, valor5 As String, valor6 As String) As String
        If (String.IsNullOrWhiteSpace(valor1) AndAlso String.IsNullOrWhiteSpace(valor2) AndAlso String.IsNullOrWhiteSpace(valor3) AndAlso String.IsNullOrWhiteSpace(valor4) AndAlso String.IsNullOrWhiteSpace(valor5) AndAlso String.IsNullOrWhiteSpace(valor6)) Then
            Return String.Empty
        End If
        Dim valorFinal As Double = 0
        Dim resultado As Double = 0
        Dim qtd = 0

        ' resultado is reused for every argument, but it is only added to the total when TryParse
        ' reports success.
        If Double.TryParse(valor1, resultado) Then
            valorFinal += resultado
            qtd += 1
        End If
        If Double.TryParse(valor2, resultado) Then
            valorFinal += resultado
            qtd += 1
        End If
        If Double.TryParse(valor3, resultado) Then
            valorFinal += resultado
            qtd += 1
        End If
        If Double.TryParse(valor4, resultado) Then
            valorFinal += resultado
            qtd += 1
        End If
        If Double.TryParse(valor5, resultado) Then
            valorFinal += resultado
            qtd += 1
        End If
        If Double.TryParse(valor6, resultado) Then
            valorFinal += resultado
            qtd += 1
        End If

        ' If arguments were non-blank but none parsed, for example all "abc", qtd stays 0 and the
        ' method returns "0" instead of dividing by zero.
        If qtd > 0 Then
            valorFinal = valorFinal / qtd
        End If

        Return valorFinal.ToString()
    End Function

    ''' <summary>
    ''' Sums the arguments that parse and skips the rest. Non-blank input where nothing parses
    ''' yields "0", not an empty string.
    ''' </summary>
    Public Function Somar(valor1 As String, valor2 As String, valor3 As String, valor4 As String, valor5 As String, valor6 As String) As String
        If (String.IsNullOrWhiteSpace(valor1) AndAlso String.IsNullOrWhiteSpace(valor2) AndAlso String.IsNullOrWhiteSpace(valor3) AndAlso String.IsNullOrWhiteSpace(valor4) AndAlso String.IsNullOrWhiteSpace(valor5) AndAlso String.IsNullOrWhiteSpace(valor6)) Then
            Return String.Empty
        End If
        Dim valorFinal As Double = 0
        Dim resultado As Double = 0
        If Double.TryParse(valor1, resultado) Then
            valorFinal += resultado
        End If
        If Double.TryParse(valor2, resultado) Then
            valorFinal += resultado
        End If
        If Double.TryParse(valor3, resultado) Then
            valorFinal += resultado
        End If
        If Double.TryParse(valor4, resultado) Then
            valorFinal += resultado
        End If
        If Double.TryParse(valor5, resultado) Then
            valorFinal += resultado
        End If
        If Double.TryParse(valor6, resultado) Then
            valorFinal += resultado
        End If

        Return valorFinal.ToString()
    End Function

    ''' <summary>
    ''' valor1 is the starting value and every later parsed argument is subtracted from it. "10",
    ''' "3", "", "2" gives 10 - 3 - 2 = "5". If valor1 does not parse, the start is 0, so "x", "3"
    ''' gives "-3".
    ''' </summary>
    Public Function Subtrair(valor1 As String, valor2 As String, valor3 As String, valor4 As String, valor5 As String, valor6 As String) As String
        If (String.IsNullOrWhiteSpace(valor1) AndAlso String.IsNullOrWhiteSpace(valor2) AndAlso String.IsNullOrWhiteSpace(valor3) AndAlso String.IsNullOrWhiteSpace(valor4) AndAlso String.IsNullOrWhiteSpace(valor5) AndAlso String.IsNullOrWhiteSpace(valor6)) Then
            Return String.Empty
        End If
        Dim valorFinal As Double = 0
        Dim resultado As Double = 0
        If Double.TryParse(valor1, resultado) Then
            valorFinal += resultado
        End If
        If Double.TryParse(valor2, resultado) Then
            valorFinal -= resultado
        End If
        If Double.TryParse(valor3, resultado) Then
            valorFinal -= resultado
        End If
        If Double.TryParse(valor4, resultado) Then
            valorFinal -= resultado
        End If
        If Double.TryParse(valor5, resultado) Then
            valorFinal -= resultado
        End If
        If Double.TryParse(valor6, resultado) Then
            valorFinal -= resultado
        End If

        Return valorFinal.ToString()
    End Function

    ''' <summary>
    ''' iniciado makes the first argument that parses seed the product instead of multiplying the
    ''' initial 0. This way blank or unparsable slots are skipped rather than zeroing the result.
    ''' "", "2", "x", "5" gives 2 * 5 = "10". If nothing parses, the result is "0".
    ''' </summary>
    Public Function Multiplicar(valor1 As String, valor2 As String, valor3 As String, valor4 As String, valor5 As String, valor6 As String) As String
        If (String.IsNullOrWhiteSpace(valor1) AndAlso String.IsNullOrWhiteSpace(valor2) AndAlso String.IsNullOrWhiteSpace(valor3) AndAlso String.IsNullOrWhiteSpace(valor4) AndAlso String.IsNullOrWhiteSpace(valor5) AndAlso String.IsNullOrWhiteSpace(valor6)) Then
            Return String.Empty
        End If
        Dim valorFinal As Double = 0
        Dim resultado As Double = 0
        Dim iniciado As Boolean = False

        If Double.TryParse(valor1, resultado) Then
            iniciado = True
            valorFinal = resultado
        End If
        If Double.TryParse(valor2, resultado) Then
            If iniciado Then
                valorFinal *= resultado
            Else
                valorFinal = resultado
                iniciado = True
            End If

        End If
        If Double.TryParse(valor3, resultado) Then
            If iniciado Then
                valorFinal *= resultado
            Else
                valorFinal = resultado
                iniciado = True
            End If
        End If
        If Double.TryParse(valor4, resultado) Then
            If iniciado Then
                valorFinal *= resultado
            Else
                valorFinal = resultado
                iniciado = True
            End If

        End If
        If Double.TryParse(valor5, resultado) Then
            If iniciado Then
                valorFinal *= resultado
            Else
                valorFinal = resultado
                iniciado = True
            End If
        End If
        If Double.TryParse(valor6, resultado) Then
            If iniciado Then
                valorFinal *= resultado
            Else
                valorFinal = resultado
                iniciado = True
            End If
        End If

        Return valorFinal.ToString()
    End Function

    ''' <summary>
    ''' Has no all-blank check. An unparsable dividend counts as 0, while a divisor that is blank,
    ''' unparsable or zero returns an empty string. The result is rounded to two decimals with group
    ''' separators, e.g. 10 / 4 gives "2.50" in a culture that uses a period for decimals.
    ''' </summary>
    Public Function Dividir(valor1 As String, valor2 As String) As String
        Dim valorFinal As Double = 0
        Dim resultado As Double = 0
        If Double.TryParse(valor1, resultado) Then
            valorFinal = resultado
        End If
        resultado = 0
        If Double.TryParse(valor2, resultado) AndAlso resultado <> 0 Then
            valorFinal /= resultado
        Else
            Return String.Empty
        End If

        Return valorFinal.ToString("#,##0.00")
    End Function

    Public Function CalcularDiasCorridos(dataInicial As DateTime, dataFinal As DateTime) As String
        ' DateTime.MinValue is treated as an unset date on either side.
        If dataInicial = DateTime.MinValue OrElse dataFinal = DateTime.MinValue Then
            Return String.Empty
        End If

        ' Whole elapsed days rounded down, so negatives round away from zero. 36 hours gives "1",
        ' while an end 12 hours before the start gives -0.5, which becomes "-1".
        Return Math.Floor((dataFinal - dataInicial).TotalDays).ToString()
    End Function

    ''' <summary>
    ''' Adds whole calendar hours, and negative counts move backwards. The count must parse as an
    ''' Integer, so "1.5" or "abc" leaves resultado at 0. In that case the start date is returned
    ''' unchanged, formatted with DateTime.ToString.
    ''' </summary>
    Public Function AdicionarHorasCorridas(dataInicial As DateTime, quantidadeHoras As String) As String
        If dataInicial = DateTime.MinValue OrElse String.IsNullOrWhiteSpace(quantidadeHoras) Then
            Return String.Empty
        End If

        Dim valorFinal As DateTime = dataInicial
        Dim resultado As Integer = 0
        Integer.TryParse(quantidadeHoras, resultado)
        If resultado <> 0 Then
            valorFinal = valorFinal.AddHours(resultado)
        End If

        Return valorFinal.ToString()
    End Function

    ''' <summary>
    ''' Same as AdicionarHorasCorridas, but adds whole days. An unparsable count returns the start
    ''' date as text.
    ''' </summary>
    Public Function AdicionarDiasCorridos(dataInicial As DateTime, quantidadeDias As String) As String
        If dataInicial = DateTime.MinValue OrElse String.IsNullOrWhiteSpace(quantidadeDias) Then
            Return String.Empty
        End If

        Dim valorFinal As DateTime = dataInicial
        Dim resultado As Integer = 0
        Integer.TryParse(quantidadeDias, resultado)
        If resultado <> 0 Then
            valorFinal = valorFinal.AddDays(resultado)
        End If

        Return valorFinal.ToString()
    End Function

    ''' <summary>
    ''' Passes the raw hours text and the step item id to ItemProcesso.AddTimeSpan, which computes
    ''' the business-hour result. A MinValue reply is taken as "no result" and the start date is
    ''' returned. Dates here go through CStr rather than DateTime.ToString, so the text may differ
    ''' from the calendar-hour methods.
    ''' </summary>
    Public Function AdicionarHorasUteis(dataInicial As DateTime, quantidadeHoras As String, etapaItemId As Integer) As String
        If dataInicial = DateTime.MinValue OrElse String.IsNullOrWhiteSpace(quantidadeHoras) Then
            Return String.Empty
        End If

        Dim resultado As DateTime = Global.DrataVia.WFWorkflow.Services.ItemProcesso.AddTimeSpan(etapaItemId, dataInicial, quantidadeHoras)
        If resultado = DateTime.MinValue Then
            Return CStr(dataInicial)
        End If
        Return CStr(resultado)
    End Function

    ''' <summary>
    ''' Same as AdicionarHorasUteis, but the time span is resolved by process id through
    ''' AddProcessTimeSpan.
    ''' </summary>
    Public Function AdicionarHorasUteisProcesso(dataInicial As DateTime, quantidadeHoras As String, processoId As Integer) As String
        If dataInicial = DateTime.MinValue OrElse String.IsNullOrWhiteSpace(quantidadeHoras) Then
            Return String.Empty
        End If

        Dim resultado As DateTime = Global.DrataVia.WFWorkflow.Services.ItemProcesso.AddProcessTimeSpan(processoId, dataInicial, quantidadeHoras)
        If resultado = DateTime.MinValue Then
            Return CStr(dataInicial)
        End If
        Return CStr(resultado)
    End Function

    ''' <summary>
    ''' Expresses the partial value as a percentage of the total. Unparsable inputs count as 0, and
    ''' a zero total yields "0". Total "200" with partial "50" gives 50 / 200 * 100 = "25". The
    ''' result is not clamped, so a partial of 300 gives "150".
    ''' </summary>
    Public Function PorcentagemAte100(valorTotal As String, valorParcial As String) As String
        If String.IsNullOrWhiteSpace(valorParcial) OrElse String.IsNullOrWhiteSpace(valorTotal) Then
            Return String.Empty
        End If
        Dim valorFinal As Double = 0
        Dim resultado As Double = 0
        Double.TryParse(valorTotal, resultado)
        Dim valor2 As Double = 0
        Double.TryParse(valorParcial, valor2)

        If resultado <> 0 Then
            valorFinal = valor2 / resultado * 100.0
        End If

        Return valorFinal.ToString()
    End Function

    ''' <summary>
    ''' Applies a percentage to a value; here percentual holds the parsed base value, not the rate.
    ''' "200" with "15" gives 200 * 0.15 = "30". Either input failing to parse counts as 0, giving
    ''' "0".
    ''' </summary>
    Public Function PercentualAte100(valor As String, porcentagemAte100 As String) As String
        If String.IsNullOrWhiteSpace(valor) OrElse String.IsNullOrWhiteSpace(porcentagemAte100) Then
            Return String.Empty
        End If
        Dim valorFinal As Double = 0
        Dim resultado As Double = 0
        Double.TryParse(valor, resultado)
        Dim percentual As Double = resultado
        resultado = 0
        Double.TryParse(porcentagemAte100, resultado)

        valorFinal = resultado / 100.0

        Return (percentual * valorFinal).ToString()
    End Function

    Public Function ValorMaximo(valor1 As String, valor2 As String, valor3 As String, valor4 As String, valor5 As String, valor6 As String) As String
        If (String.IsNullOrWhiteSpace(valor1) AndAlso String.IsNullOrWhiteSpace(valor2) AndAlso String.IsNullOrWhiteSpace(valor3) AndAlso String.IsNullOrWhiteSpace(valor4) AndAlso String.IsNullOrWhiteSpace(valor5) AndAlso String.IsNullOrWhiteSpace(valor6)) Then
            Return String.Empty
        End If
        ' The Double.MinValue seed has no effect, because each TryParse overwrites resultado and
        ' only successful parses are collected.
        Dim resultado As Double = Double.MinValue
        Dim valores As New List(Of Double)

        If Double.TryParse(valor1, resultado) Then
            valores.Add(resultado)
        End If
        If Double.TryParse(valor2, resultado) Then
            valores.Add(resultado)
        End If
        If Double.TryParse(valor3, resultado) Then
            valores.Add(resultado)
        End If
        If Double.TryParse(valor4, resultado) Then
            valores.Add(resultado)
        End If
        If Double.TryParse(valor5, resultado) Then
            valores.Add(resultado)
        End If
        If Double.TryParse(valor6, resultado) Then
            valores.Add(resultado)
        End If

        ' Non-blank arguments where none parse return "0" rather than an empty string.
        If Not valores.Any() Then
            Return CStr(0D)
        End If

        ' Sorting in descending order and taking the first element yields the largest value, e.g.
        ' "3", "-1", "7" gives "7".
        Return valores.OrderByDescending(Function(x) x).FirstOrDefault().ToString()
    End Function

    ''' <summary>
    ''' Turns each "þ" separator into "; ". Calling this with Nothing throws, because Replace is
    ''' invoked on the argument.
    ''' </summary>
    Public Function ReplicaValorText(valor As String) As String
        Return valor.Replace("þ", "; ")
    End Function

    ''' <summary>
    ''' Joins the six arguments with no separator after turning each ";" into ",", so "a;b" and "c"
    ''' become "a,bc". Every argument must be non-null, since Replace is called on each one before
    ''' formatting.
    ''' </summary>
    Public Function Concatenar(valor1 As String, valor2 As String, valor3 As String, valor4 As String, valor5 As String, valor6 As String) As String
        Dim resultado As New System.Text.StringBuilder
        resultado.AppendFormat("{0}{1}{2}{3}{4}{5}", valor1.Replace(";", ","), valor2.Replace(";", ","), valor3.Replace(";", ","), valor4.Replace(";", ","), valor5.Replace(";", ","), valor6.Replace(";", ","))
        Return resultado.ToString()
    End Function

End Class
