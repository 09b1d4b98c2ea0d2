Imports DrataVia.WFWorkflow.Objects

''' <summary>
''' Calculadora de prazos em tempo útil. A jornada vem do Workdays da etapa; sem ela, do da etapa
''' inicial do processo; sem esta, do padrão (etapa 1, gravado em ProcessoPadrao). Sem jornada
''' alguma, segunda a sexta contam o dia inteiro. Feriados da localidade (e os de LocalId 0) não
''' contam. As operações movem BaseDate, que começa na data dada ou em Now.
''' </summary>
Public Class CalcPrazo

    Public Enum SpanType
        None = 0
        Days = 1
        Hours = 2
    End Enum

    ''' <summary>
    ''' Time is the whole span; Days counts the working days from the first date to the second,
    ''' ignoring the time of day (the TOTALWORKDAYS rule).
    ''' </summary>
    Public Class TimePeriod
        Public Property Days As Integer
        Public Property Time As TimeSpan
    End Class

    Public Property BaseDate As Date

    ' Janela de trabalho por DayOfWeek (0 = domingo); Nothing quando o dia não é útil.
    Private ReadOnly _inicio(6) As TimeSpan?
    Private ReadOnly _fim(6) As TimeSpan?
    Private ReadOnly _feriados As IEnumerable(Of Objects.Feriado)

    Public Sub New(processoId As Integer, etapaId As Integer, localidadeId As Integer, Optional dataBase As Date? = Nothing)
        Me.BaseDate = If(dataBase.HasValue, dataBase.Value, Now)

        Dim jornada As Objects.Workdays = Nothing
        If etapaId > 0 Then jornada = WorkDays.GetInfobyEtapa(etapaId)
        If jornada Is Nothing AndAlso processoId > 0 Then
            Dim processoInfo = Processo.GetInfo(processoId)
            If processoInfo IsNot Nothing AndAlso processoInfo.EtaInicial > 0 Then jornada = WorkDays.GetInfobyEtapa(processoInfo.EtaInicial)
        End If
        If jornada Is Nothing Then jornada = WorkDays.GetInfobyEtapa(1)

        If jornada IsNot Nothing Then
            For dia = 1 To 5
                SetJanela(dia, jornada.SegSexIni, jornada.SegSexFim)
            Next
            SetJanela(DayOfWeek.Saturday, jornada.SabadoIni, jornada.SabadoFim)
            SetJanela(DayOfWeek.Sunday, jornada.DomingoIni, jornada.DomingoFim)
        End If
        ' Sem jornada válida em dia algum, vale segunda a sexta, o dia inteiro.
        If Not _inicio.Any(Function(i) i.HasValue) Then
            For dia = 1 To 5
                _inicio(dia) = TimeSpan.Zero
                _fim(dia) = TimeSpan.FromDays(1)
            Next
        End If

        _feriados = If(Feriado.List(localidadeId), New Objects.Feriado() {})
    End Sub

    Private Sub SetJanela(dia As Integer, inicioTexto As String, fimTexto As String)
        Dim ini, fim As TimeSpan
        If Not TimeSpan.TryParse(If(inicioTexto, String.Empty).Trim(), ini) Then Return
        If If(fimTexto, String.Empty).Trim() = "24:00" Then
            fim = TimeSpan.FromDays(1)
        ElseIf Not TimeSpan.TryParse(If(fimTexto, String.Empty).Trim(), fim) Then
            Return
        End If
        If fim > ini Then
            _inicio(dia) = ini
            _fim(dia) = fim
        End If
    End Sub

    ''' <summary>
    ''' A day is a working day when its weekday has a window and it is not a holiday. A holiday
    ''' with Ano 0 repeats every year.
    ''' </summary>
    Public Function IsDiaUtil(data As Date) As Boolean
        If Not _inicio(data.DayOfWeek).HasValue Then Return False
        Return Not _feriados.Any(Function(f) f.Dia = data.Day AndAlso f.Mes = data.Month AndAlso (f.Ano = 0 OrElse f.Ano = data.Year))
    End Function

    ''' <summary>
    ''' Moves BaseDate by the given number of working days (back when negative), keeping the time
    ''' of day.
    ''' </summary>
    Public Sub AddDays(dias As Integer)
        Dim passo As Integer = Math.Sign(dias)
        Dim contados As Integer = 0
        Do While contados < Math.Abs(dias)
            Me.BaseDate = Me.BaseDate.AddDays(passo)
            If IsDiaUtil(Me.BaseDate) Then contados += 1
        Loop
    End Sub

    ''' <summary>
    ''' Days adds the whole days of the span as working days; Hours and None add the span as
    ''' working time, inside each day's window.
    ''' </summary>
    Public Sub AddTimespan(intervalo As TimeSpan, tipo As SpanType)
        If tipo = SpanType.Days Then
            AddDays(CInt(Math.Truncate(intervalo.TotalDays)))
            Return
        End If

        Dim restante As TimeSpan = intervalo
        Dim atual As Date = Me.BaseDate
        Do While restante > TimeSpan.Zero
            If IsDiaUtil(atual) Then
                Dim inicio As Date = atual.Date.Add(_inicio(atual.DayOfWeek).Value)
                Dim fim As Date = atual.Date.Add(_fim(atual.DayOfWeek).Value)
                If atual < inicio Then atual = inicio
                If atual < fim Then
                    If restante <= fim - atual Then
                        atual = atual.Add(restante)
                        Exit Do
                    End If
                    restante -= fim - atual
                End If
            End If
            atual = atual.Date.AddDays(1)
        Loop
        Me.BaseDate = atual
    End Sub

    ''' <summary>
    ''' Working time from BaseDate to dataFinal. When dataFinal is earlier, both values come back
    ''' negative.
    ''' </summary>
    Public Function ElapsedTime(dataFinal As Date) As TimePeriod
        Dim inicial As Date = Me.BaseDate
        Dim final As Date = dataFinal
        Dim sinal As Integer = 1
        If final < inicial Then
            inicial = dataFinal
            final = Me.BaseDate
            sinal = -1
        End If

        Dim total As TimeSpan = TimeSpan.Zero
        Dim dias As Integer = 0
        Dim dia As Date = inicial.Date
        Do While dia <= final.Date
            If IsDiaUtil(dia) Then
                If dia > inicial.Date Then dias += 1
                Dim inicio As Date = dia.Add(_inicio(dia.DayOfWeek).Value)
                Dim fim As Date = dia.Add(_fim(dia.DayOfWeek).Value)
                If inicio < inicial Then inicio = inicial
                If fim > final Then fim = final
                If fim > inicio Then total += fim - inicio
            End If
            dia = dia.AddDays(1)
        Loop

        Return New TimePeriod With {.Days = sinal * dias, .Time = If(sinal < 0, total.Negate(), total)}
    End Function

    ''' <summary>
    ''' The date reached after the given number of working days from BaseDate.
    ''' </summary>
    Public Function GetNextSpecificDay(dias As String) As Date
        AddDays(CInt(dias))
        Return Me.BaseDate
    End Function

    ''' <summary>
    ''' The first moment after BaseDate at the given time of day ("h:mm" or "h:mm:ss") on a working
    ''' day.
    ''' </summary>
    Public Function GetNextSpecificTime(hora As String) As Date
        Dim horario As TimeSpan = TimeSpan.Parse(hora)
        Dim dia As Date = Me.BaseDate.Date
        Do While Not (IsDiaUtil(dia) AndAlso dia.Add(horario) > Me.BaseDate)
            dia = dia.AddDays(1)
        Loop
        Me.BaseDate = dia.Add(horario)
        Return Me.BaseDate
    End Function

End Class
