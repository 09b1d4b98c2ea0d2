' Defines four workflow date formulas. Each is a FormulaProvider with a fixed identifier and the
' WORKFLOW|TIME category, and each declares its inputs by name. ExecuteFormula reads those named
' values from the dictionary, returns Nothing when the dictionary or a required date is missing,
' and passes the calendar arithmetic to ItemProcesso services. Three of the formulas treat a
' missing or zero PROCESSID as process 1. AddWorkHoursbyStep instead needs a nonzero STEPITEMID.
Imports Lorvavex.Forms.Constantes
Imports Lorvavex.Forms.Providers


Namespace WorkflowProviders
    ''' <summary>
    ''' Adds an amount of working time, given in HOURS, to STARTDATE, using the process chosen by
    ''' PROCESSID.
    ''' </summary>
    Public Class AddWorkHours
        Inherits FormulaProvider

        Public Overrides ReadOnly Property Identifier As String
            Get
                Return "ADDWORKHOURS"
            End Get
        End Property

        Public Overrides ReadOnly Property Title As String
            Get
                Return Lorvavex.Forms.Management.MngGlossary.GetText("addworkhours")
            End Get
        End Property

        Public Overrides ReadOnly Property Enabled As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property Category As String
            Get
                Return "WORKFLOW|TIME"
            End Get
        End Property

        ''' <summary>
        ''' The ParameterName values are the dictionary keys that ExecuteFormula reads, so renaming
        ''' one here needs the same change there.
        ''' </summary>
        Public Overrides ReadOnly Property Parameters As IEnumerable(Of Lorvavex.Forms.Structs.FormulaParameter)
            Get
                Return {
                    New Structs.FormulaParameter With {.ParameterName = "STARTDATE", .ParameterTooltip = "Data inicial", .ParameterType = ParamType.datetime, .IsRequired = True},
                    New Structs.FormulaParameter With {.ParameterName = "HOURS", .ParameterTooltip = "Horas", .ParameterType = ParamType.timespan, .IsRequired = True},
                    New Structs.FormulaParameter With {.ParameterName = "PROCESSID", .ParameterTooltip = "Id do processo", .ParameterType = ParamType.number, .IsRequired = False}
                }
            End Get
        End Property

        Public Overrides Function ExecuteFormula(params As Dictionary(Of String, Object)) As Object
            If (params Is Nothing) Then Return Nothing

            ' A missing STARTDATE leaves the Date default (Nothing, which is 01/01/0001 00:00),
            ' and the next line treats that as no input. A value that CDate cannot convert throws
            ' an exception.
            Dim startdate As Date = If(params.ContainsKey("STARTDATE"), CDate(params("STARTDATE")), Nothing)
            If (startdate = Nothing) Then Return Nothing

            Dim processid As Integer = If(params.ContainsKey("PROCESSID"), CInt(params("PROCESSID")), 0)
            ' Zero, whether it was passed in or defaulted, is replaced by process 1.
            If (processid = 0) Then
                processid = 1
            End If

            ' HOURS is handed on as text. A missing value becomes "00:00", meaning no time is
            ' added.
            Dim strHoras As String = If(params.ContainsKey("HOURS"), CStr(params("HOURS")), "00:00")
            Dim result As Date = DrataVia.WFWorkflow.Services.ItemProcesso.AddProcessTimeSpan(processid, startdate, strHoras)
            ' A default Date from the service counts as no result, so the start date is returned
            ' unchanged instead of the year-1 date.
            If (result = Nothing) Then
                Return startdate
            Else
                Return result
            End If
        End Function

    End Class

    ''' <summary>
    ''' Counts the work days between two dates by the process calendar and returns a signed integer.
    ''' </summary>
    Public Class TotalWorkDays
        Inherits FormulaProvider

        Public Overrides ReadOnly Property Identifier As String
            Get
                Return "TOTALWORKDAYS"
            End Get
        End Property

        Public Overrides ReadOnly Property Title As String
            Get
                Return Lorvavex.Forms.Management.MngGlossary.GetText("totalworkdays")
            End Get
        End Property

        Public Overrides ReadOnly Property Enabled As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property Category As String
            Get
                Return "WORKFLOW|TIME"
            End Get
        End Property

        Public Overrides ReadOnly Property Parameters As IEnumerable(Of Lorvavex.Forms.Structs.FormulaParameter)
            Get
                Return {
                    New Structs.FormulaParameter With {.ParameterName = "STARTDATE", .ParameterTooltip = "Data inicial", .ParameterType = ParamType.datetime, .IsRequired = True},
                    New Structs.FormulaParameter With {.ParameterName = "ENDDATE", .ParameterTooltip = "Data final", .ParameterType = ParamType.datetime, .IsRequired = True},
                    New Structs.FormulaParameter With {.ParameterName = "PROCESSID", .ParameterTooltip = "Id do processo", .ParameterType = ParamType.number, .IsRequired = False}
                }
            End Get
        End Property

        Public Overrides Function ExecuteFormula(params As Dictionary(Of String, Object)) As Object
            If (params Is Nothing) Then Return Nothing

            ' Both dates are required. Only their calendar day is used below, and the time of day
            ' is dropped.
            Dim startdate As Date = If(params.ContainsKey("STARTDATE"), CDate(params("STARTDATE")), Nothing)
            If (startdate = Nothing) Then Return Nothing

            Dim enddate As Date = If(params.ContainsKey("ENDDATE"), CDate(params("ENDDATE")), Nothing)
            If (enddate = Nothing) Then Return Nothing

            Dim processid As Integer = If(params.ContainsKey("PROCESSID"), CInt(params("PROCESSID")), 0)
            If (processid = 0) Then
                processid = 1
            End If

            Dim count As Integer = 0

            ' The same calendar day gives 0 without calling the service.
            If enddate.Date = startdate.Date Then
                Return 0
            End If

            Dim newDate As Date

            ' Steps from the start day one work day at a time until it reaches or passes the end
            ' day, counting the steps. The loop stops as soon as newDate is not earlier than the
            ' end day, so a step that jumps past the end day still counts.
            If (enddate.Date > startdate.Date) Then
                ' DateDiff é crescente
                newDate = startdate.Date
                Do While (newDate.Date < enddate.Date)
                    ' Each call moves to the next work day by this process's calendar. For
                    ' example, if that calendar skips weekends, a start on Friday and an end on
                    ' the following Monday take one step, and the result is 1.
                    newDate = DrataVia.WFWorkflow.Services.ItemProcesso.AddWorkDays(processid, newDate, 1, 1)
                    count += 1
                Loop
            Else
                ' DateDiff decrescente

                newDate = startdate.Date
                Do While (newDate.Date > enddate.Date)
                    ' This mirrors the forward loop: it steps back one work day at a time and
                    ' decrements. Under the same calendar, a start on Monday and an end on the
                    ' previous Friday give -1.
                    newDate = DrataVia.WFWorkflow.Services.ItemProcesso.AddWorkDays(processid, newDate, -1, 1)
                    count -= 1
                Loop
            End If

            Return count

        End Function

    End Class

    ''' <summary>
    ''' Like AddWorkHours, but the working time is worked out for a specific step item instead of a
    ''' whole process.
    ''' </summary>
    Public Class AddWorkHoursbyStep
        Inherits FormulaProvider

        Public Overrides ReadOnly Property Identifier As String
            Get
                Return "ADDWORKHOURSBYSTEP"
            End Get
        End Property

        Public Overrides ReadOnly Property Title As String
            Get
                Return Lorvavex.Forms.Management.MngGlossary.GetText("addworkhoursbystep")
            End Get
        End Property

        Public Overrides ReadOnly Property Enabled As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property Category As String
            Get
                Return "WORKFLOW|TIME"
            End Get
        End Property

        Public Overrides ReadOnly Property Parameters As IEnumerable(Of Lorvavex.Forms.Structs.FormulaParameter)
            Get
                Return {
                    New Structs.FormulaParameter With {.ParameterName = "STARTDATE", .ParameterTooltip = "Data inicial", .ParameterType = ParamType.datetime, .IsRequired = True},
                    New Structs.FormulaParameter With {.ParameterName = "HOURS", .ParameterTooltip = "Horas", .ParameterType = ParamType.timespan, .IsRequired = True},
                    New Structs.FormulaParameter With {.ParameterName = "STEPITEMID", .ParameterTooltip = "Id da etapa item", .ParameterType = ParamType.number, .IsRequired = True}
                }
            End Get
        End Property

        Public Overrides Function ExecuteFormula(params As Dictionary(Of String, Object)) As Object
            If (params Is Nothing) Then Return Nothing

            Dim startdate As Date = If(params.ContainsKey("STARTDATE"), CDate(params("STARTDATE")), Nothing)
            If (startdate = Nothing) Then Return Nothing

            ' There is no fallback here, unlike the process-based formulas. A missing or zero
            ' STEPITEMID makes the formula return Nothing.
            Dim processstepid As Integer = If(params.ContainsKey("STEPITEMID"), CInt(params("STEPITEMID")), 0)
            If (processstepid = 0) Then
                Return Nothing
            End If

            Dim strHoras As String = If(params.ContainsKey("HOURS"), CStr(params("HOURS")), "00:00")
            ' Time is added against the step item id. A default result falls back to the start
            ' date, the same as in AddWorkHours.
            Dim result As Date = DrataVia.WFWorkflow.Services.ItemProcesso.AddTimeSpan(processstepid, startdate, strHoras)
            If (result = Nothing) Then
                Return startdate
            Else
                Return result
            End If
        End Function

    End Class

    ''' <summary>
    ''' Moves STARTDATE by NUMDAYS work days by the calendar of the process given in PROCESSID.
    ''' </summary>
    Public Class AddWorkDays
        Inherits FormulaProvider

        Public Overrides ReadOnly Property Identifier As String
            Get
                Return "ADDWORKDAYS"
            End Get
        End Property

        Public Overrides ReadOnly Property Title As String
            Get
                Return Lorvavex.Forms.Management.MngGlossary.GetText("addworkdays")
            End Get
        End Property

        Public Overrides ReadOnly Property Enabled As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property Category As String
            Get
                Return "WORKFLOW|TIME"
            End Get
        End Property

        Public Overrides ReadOnly Property Parameters As IEnumerable(Of Lorvavex.Forms.Structs.FormulaParameter)
            Get
                Return {
                    New Structs.FormulaParameter With {.ParameterName = "STARTDATE", .ParameterTooltip = "Data inicial", .ParameterType = ParamType.datetime, .IsRequired = True},
                    New Structs.FormulaParameter With {.ParameterName = "NUMDAYS", .ParameterTooltip = "Número de dias", .ParameterType = ParamType.number, .IsRequired = True},
                    New Structs.FormulaParameter With {.ParameterName = "PROCESSID", .ParameterTooltip = "Id do processo", .ParameterType = ParamType.number, .IsRequired = False}
                }
            End Get
        End Property

        Public Overrides Function ExecuteFormula(params As Dictionary(Of String, Object)) As Object
            If (params Is Nothing) Then Return Nothing

            Dim startdate As Date = If(params.ContainsKey("STARTDATE"), CDate(params("STARTDATE")), Nothing)
            If (startdate = Nothing) Then Return Nothing

            Dim processid As Integer = If(params.ContainsKey("PROCESSID"), CInt(params("PROCESSID")), 0)
            If (processid = 0) Then
                processid = 1
            End If

            ' This variable holds the NUMDAYS count. A missing value means 0 days, and a negative
            ' count is passed to the service as it is.
            Dim hours As Integer = If(params.ContainsKey("NUMDAYS"), CInt(params("NUMDAYS")), 0)

            ' The service result is returned as it is, with no fallback to the start date, unlike
            ' the hour-based formulas.
            Return DrataVia.WFWorkflow.Services.ItemProcesso.AddWorkDays(processid, startdate, hours, 1)
        End Function

    End Class

End Namespace
