' Builds the query filter and sort criteria for a workflow work-area item listing from a
' ListParameters object. CreateFilter starts with a root condition on the user column and hangs
' every other condition off that root's AndFilter collection, so terms combine with AND while
' alternatives inside one term sit in that term's OrFilter. It adds fixed-field conditions first,
' then per-parameter conditions, then the pre-filter string, then extra filter fields, then
' free-text search, with each helper appending to the same root. Pre-filter errors are logged
' rather than propagated. GetSortParams turns "column:direction" strings into sort criteria and
' appends default tie-breakers.
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.Monitoring
Imports DrataVia.WFWorkflow.Objects
Imports IFilter = DrataVia.DataMapper.DMPAttributes.Interfaces.IFilter

''' <summary>
''' Stateless holder of shared helpers; every member is Shared and the class keeps no fields between
''' calls.
''' </summary>
Public NotInheritable Class SearchTools

#Region "Methods"

    ''' <summary>
    ''' Returns a root FilterItem whose AndFilter list carries every other condition. A parameter
    ''' that is zero, Date.MinValue, blank or Nothing adds no condition, so apart from the user
    ''' condition and the finished-item rule for manager lists, an empty ListParameters adds little
    ''' or nothing.
    ''' </summary>
    Public Shared Function CreateFilter(parameters As Objects.AreadeTrabalho.ListParameters) As FilterItem

        Dim resultFilter As FilterItem = Nothing
        Dim subFilter As FilterItem = Nothing

        With parameters

            ' For supervisor lists with the UseDynamicObservers setting on, rows of any non-zero
            ' user are allowed instead of only the current user's rows; the setting defaults to
            ' False when absent.
            If parameters.ListType = Constantes.ListType.SUPERVISOR AndAlso Library.Settings.GetSetting(Of Boolean)("WFWorkflow.UseDynamicObservers", False) Then
                resultFilter = Filter.CreateFilter(Expressions.CreateFilter("UserId", IListFilter.CompareType.DIFFERENT, 0, True))
            Else
                resultFilter = Filter.CreateFilter(Expressions.CreateFilter("UserId", IListFilter.CompareType.EQUALS, .CurrentUser, True))
            End If

            ' A specific StepId takes precedence, and the step list is only read when StepId is
            ' zero or negative. The list is a ";"-separated string, and the two branches differ
            ' only in the flag passed to CreateInFilter, chosen by whether FilterType is
            ' "ADDSTEP".
            If .StepId > 0 Then
                resultFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("EtapaId", IListFilter.CompareType.EQUALS, .StepId, True)))
            ElseIf .FilterProcessStep IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(.FilterProcessStep.StepsList) Then
                If .FilterProcessStep.FilterType = "ADDSTEP" Then
                    resultFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateInFilter("EtapaId", .FilterProcessStep.StepsList, ";", False)))
                Else
                    resultFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateInFilter("EtapaId", .FilterProcessStep.StepsList, ";", True)))
                End If
            End If

            ' ProcessId likewise wins over the ProcessIds list, which is copied into an ArrayList
            ' for CreateInFilter.
            If .ProcessId > 0 Then
                resultFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("IdProcesso", IListFilter.CompareType.EQUALS, .ProcessId, True)))
            ElseIf .ProcessIds IsNot Nothing AndAlso .ProcessIds.Count > 0 Then
                resultFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateInFilter("IdProcesso", New ArrayList(.ProcessIds.ToArray), False)))
            End If

            If .ItemOwner > 0 Then
                resultFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("GeradorId", IListFilter.CompareType.EQUALS, .ItemOwner, True)))
            End If

            ' The item name matches anywhere in NomeItem: "abc" becomes the pattern "%abc%".
            If Not String.IsNullOrWhiteSpace(.ItemName) Then
                resultFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("NomeItem", IListFilter.CompareType.CONTAINS, String.Format("%{0}%", .ItemName), True)))
            End If

            ' Date.MinValue marks an unset date. StartDate and EndDate both bound the StartDate
            ' column, giving an inclusive range when both are set.
            If .StartDate <> Date.MinValue Then
                resultFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("StartDate", IListFilter.CompareType.GREATER_OR_EQUAL_THAN, .StartDate, True)))
            End If

            If .EndDate <> Date.MinValue Then
                resultFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("StartDate", IListFilter.CompareType.LESS_OR_EQUAL_THAN, .EndDate, True)))
            End If

            ' ItemId matches either the item itself or items whose ItemOrigem points to it. The
            ' two alternatives are grouped in subFilter so the OR stays inside one AND term
            ' instead of loosening the whole filter.
            If .ItemId > 0 Then
                subFilter = Filter.CreateFilter(Expressions.CreateFilter("ItemWorkflowId", IListFilter.CompareType.EQUALS, .ItemId, True))
                subFilter.OrFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("ItemOrigem", IListFilter.CompareType.EQUALS, .ItemId, True)))
                resultFilter.AndFilter.Add(subFilter)
            End If

            ' Manager and supervisor lists hide finished items unless AddFinished is set; other
            ' list types never get this condition here.
            If .ListType = Constantes.ListType.GESTOR OrElse .ListType = Constantes.ListType.SUPERVISOR Then
                If Not .AddFinished Then
                    resultFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Finalizado", IListFilter.CompareType.EQUALS, False, True)))
                End If
            End If

            ' The due-date range is inclusive on DeadlineEtapa, and each end is applied
            ' independently.
            If .DueStartDate <> Date.MinValue Then
                resultFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("DeadlineEtapa", IListFilter.CompareType.GREATER_OR_EQUAL_THAN, .DueStartDate, True)))
            End If

            If .DueEndDate <> Date.MinValue Then
                resultFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("DeadlineEtapa", IListFilter.CompareType.LESS_OR_EQUAL_THAN, .DueEndDate, True)))
            End If

            ' StepEndDate gives only an upper bound on StepStart; no lower bound for step start is
            ' applied here.
            If .StepEndDate <> Date.MinValue Then
                resultFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("StepStart", IListFilter.CompareType.LESS_OR_EQUAL_THAN, .StepEndDate, True)))
            End If

            ' Attached is tri-state: True keeps items whose ResponsavelId is the current user,
            ' False keeps items with ResponsavelId 0, and Nothing adds no condition.
            If .Attached.HasValue Then
                If .Attached.Value Then
                    resultFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("ResponsavelId", IListFilter.CompareType.EQUALS, .CurrentUser, True)))
                Else
                    resultFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("ResponsavelId", IListFilter.CompareType.EQUALS, 0, True)))
                End If
            End If

            'Filtro por parâmetros
            AddParamFilters(paramNum:=1, itemParamValue:=.ItemParam1, listFilter:=resultFilter)
            ' Each of the ten item parameters is handled alike. The parameter number selects both
            ' the ParamN column and the <ParamN> tag searched in Metadados.
            AddParamFilters(paramNum:=2, itemParamValue:=.ItemParam2, listFilter:=resultFilter)
            AddParamFilters(paramNum:=3, itemParamValue:=.ItemParam3, listFilter:=resultFilter)
            AddParamFilters(paramNum:=4, itemParamValue:=.ItemParam4, listFilter:=resultFilter)
            AddParamFilters(paramNum:=5, itemParamValue:=.ItemParam5, listFilter:=resultFilter)
            AddParamFilters(paramNum:=6, itemParamValue:=.ItemParam6, listFilter:=resultFilter)
            AddParamFilters(paramNum:=7, itemParamValue:=.ItemParam7, listFilter:=resultFilter)
            AddParamFilters(paramNum:=8, itemParamValue:=.ItemParam8, listFilter:=resultFilter)
            AddParamFilters(paramNum:=9, itemParamValue:=.ItemParam9, listFilter:=resultFilter)
            AddParamFilters(paramNum:=10, itemParamValue:=.ItemParam10, listFilter:=resultFilter)

            ' Pre-filter failures are logged inside ApplyPreFilters, so a bad FiltrarCampo does
            ' not stop the rest of the filter from being built.
            ApplyPreFilters(.FiltrarCampo, resultFilter)

            ' This runs after StepId and ProcessId are applied because its PROCESS key is only
            ' honoured when both are zero.
            ApplyFilterFields(resultFilter, parameters)

            ' Free-text search is added last, as a single AND term.
            ApplySearch(resultFilter, parameters)

        End With

        Return resultFilter

    End Function

    ''' <summary>
    ''' Reads optional keys from the FilterFields dictionary, and missing keys add nothing. Each
    ''' present value is converted with CInt, so a non-numeric value throws here, and no code in
    ''' this class catches that exception.
    ''' </summary>
    Private Shared Sub ApplyFilterFields(ByRef listFilter As FilterItem, parameters As Objects.AreadeTrabalho.ListParameters)

        If parameters.FilterFields IsNot Nothing Then

            With parameters

                If .FilterFields.ContainsKey("SLAPROCESS") Then

                    listFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("SLAIdProcesso", IListFilter.CompareType.EQUALS, CInt(.FilterFields("SLAPROCESS")), True)))

                End If

                If .FilterFields.ContainsKey("SLASTEP") Then

                    listFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("SLAIdEtapa", IListFilter.CompareType.EQUALS, CInt(.FilterFields("SLASTEP")), True)))

                End If

                ' PROCESS is ignored whenever an explicit StepId or ProcessId was given, so the
                ' caller's direct selection wins. A non-empty ProcessIds list does not block it.
                If .FilterFields.ContainsKey("PROCESS") AndAlso .StepId = 0 AndAlso .ProcessId = 0 Then

                    listFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("IdProcesso", IListFilter.CompareType.EQUALS, CInt(.FilterFields("PROCESS")), True)))

                End If

            End With

        End If

    End Sub

    ''' <summary>
    ''' Adds nothing when the EnableDeepSearch setting is on (default False) or when the search text
    ''' is blank. Otherwise it builds one group of OR alternatives and adds it as a single AND term.
    ''' </summary>
    Private Shared Sub ApplySearch(ByRef listFilter As FilterItem, parameters As Objects.AreadeTrabalho.ListParameters)

        Dim searchFilter As FilterItem = Nothing


        If Not Library.Settings.GetSetting(Of Boolean)("Lorvavex.EnableDeepSearch", False) AndAlso Not String.IsNullOrWhiteSpace(parameters.SearchText) Then

            ' Numeric text also matches item ids exactly. CInt rounds fractional text such as
            ' "1.5"; values beyond Integer range skip the item id conditions.
            If IsNumeric(parameters.SearchText) Then

                ' For example, "123" gives 123, so items 123 and items originating from 123 match,
                ' in addition to items whose names contain the text.
                Dim searchNumber As Double = Math.Round(CDbl(parameters.SearchText))

                If searchNumber >= Integer.MinValue AndAlso searchNumber <= Integer.MaxValue Then
                    searchFilter = Filter.CreateFilter(Expressions.CreateFilter("ItemWorkflowId", IListFilter.CompareType.EQUALS, CInt(parameters.SearchText), True))
                    searchFilter.OrFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("ItemOrigem", IListFilter.CompareType.EQUALS, CInt(parameters.SearchText), True)))
                    searchFilter.OrFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("NomeItem", IListFilter.CompareType.CONTAINS, String.Format("%{0}%", parameters.SearchText.Trim()), True)))
                Else
                    searchFilter = Filter.CreateFilter(Expressions.CreateFilter("NomeItem", IListFilter.CompareType.CONTAINS, String.Format("%{0}%", parameters.SearchText.Trim()), True))
                End If

                ' Both numeric branches also match the subprocess title.
                searchFilter.OrFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("SubProcessTitle", IListFilter.CompareType.CONTAINS, String.Format("%{0}%", parameters.SearchText.Trim()), True)))

                ' Numeric text is compared exactly against each ParamN and looked up as a whole
                ' tagged value in Metadados; for example, "123" with paramNum 2 becomes
                ' "%<Param2>123</Param2>%".
                For paramNum As Integer = 1 To 10
                    searchFilter.OrFilter.Add(Filter.CreateFilter(Expressions.CreateFilter(String.Format("Param{0}", paramNum), IListFilter.CompareType.EQUALS, parameters.SearchText.Trim(), True)))
                    searchFilter.OrFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Metadados", IListFilter.CompareType.CONTAINS,
                                                                                     String.Format("%<Param{0}>{1}</Param{2}>%", paramNum, parameters.SearchText.Trim(), paramNum), True)))

                Next
            Else
                ' Non-numeric text is matched as a substring everywhere: the name, the subprocess
                ' title, each of Param1 to Param10, and anywhere in Metadados without tags. For
                ' example, "abc" becomes "%abc%" in every condition.
                searchFilter = Filter.CreateFilter(Expressions.CreateFilter("NomeItem", IListFilter.CompareType.CONTAINS, String.Format("%{0}%", parameters.SearchText.Trim()), True))

                searchFilter.OrFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("SubProcessTitle", IListFilter.CompareType.CONTAINS, String.Format("%{0}%", parameters.SearchText.Trim()), True)))

                For paramNum As Integer = 1 To 10
                    searchFilter.OrFilter.Add(Filter.CreateFilter(Expressions.CreateFilter(String.Format("Param{0}", paramNum), IListFilter.CompareType.CONTAINS, String.Format("%{0}%", parameters.SearchText.Trim()), True)))

                Next

                searchFilter.OrFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Metadados", IListFilter.CompareType.CONTAINS, String.Format("%{0}%", parameters.SearchText.Trim()), True)))

            End If

            ' searchFilter is always assigned on this path, since both the numeric and non-numeric
            ' branches create it.
            listFilter.AndFilter.Add(searchFilter)

        End If

    End Sub

    ''' <summary>
    ''' Parses FiltrarCampo as "field|operator|value", splitting on "|" into exactly three parts.
    ''' The field identifier must be found in GetFieldsInfo with a FieldName and with PodePreFiltrar
    ''' set. Every failure becomes an exception caught at the end and raised as an error event, so a
    ''' failing pre-filter adds no condition.
    ''' </summary>
    Private Shared Sub ApplyPreFilters(preFilterValue As String, ByRef listFilter As FilterItem)

        Try

            Dim preFilterException As Exception = Nothing

            If Not String.IsNullOrWhiteSpace(preFilterValue) Then

                Dim preFilters() As String = preFilterValue.Split("|"c)

                ' A value containing "|" splits into more than three parts and is rejected, as is
                ' a string with no separator.
                If preFilters.Count <> 3 Then

                    preFilterException = New Exception(String.Format("The pre filter {0} is in wrong format !", preFilterValue))

                Else

                    Dim operation As IListFilter.CompareType = IListFilter.CompareType.EQUALS
                    Dim objCampoListagem As Objects.AreadeTrabalho.CampoListagem
                    Dim identificadorCampo As String
                    Dim stringValue As String

                    identificadorCampo = preFilters(0)
                    ' The field is looked up by Identificador; if several fields share it, the
                    ' first one returned wins.
                    objCampoListagem = (From f In Domain.AreadeTrabalho.Configuracao.GetFieldsInfo() Where f.Identificador = identificadorCampo Select f).FirstOrDefault

                    If objCampoListagem Is Nothing OrElse String.IsNullOrWhiteSpace(objCampoListagem.FieldName) Then

                        preFilterException = New Exception(String.Format("Information for field {0} cannot be retrieved !", identificadorCampo))

                    ElseIf Not objCampoListagem.PodePreFiltrar Then

                        preFilterException = New Exception(String.Format("The field {0} cannot be used for pre filtering !", identificadorCampo))

                    Else

                        Dim sOperator As String = preFilters(1)

                        ' NULL and NOTNULL still need the third part, and its value is still
                        ' passed to the expression built below.
                        Select Case sOperator

                            Case "="

                                operation = IListFilter.CompareType.EQUALS

                            Case "<>"

                                operation = IListFilter.CompareType.DIFFERENT

                            Case ">"

                                operation = IListFilter.CompareType.GREATER_THAN

                            Case ">="

                                operation = IListFilter.CompareType.GREATER_OR_EQUAL_THAN

                            Case "<"

                                operation = IListFilter.CompareType.LESS_THAN

                            Case "<="

                                operation = IListFilter.CompareType.LESS_OR_EQUAL_THAN

                            Case "NULL"

                                operation = IListFilter.CompareType.IS_NULL


                            Case "NOTNULL"

                                operation = IListFilter.CompareType.IS_NOT_NULL


                            Case Else

                                ' An unrecognised operator is rejected, so this pre-filter
                                ' is logged and skipped.
                                Throw New Exception(String.Format("Information for operator {0} cannot be retrieved !", sOperator))

                        End Select

                        ' The raw value goes through TrataCamposDinamicos before trimming, and
                        ' every branch below compares the trimmed result.
                        stringValue = Domain.Tools.Dados.TrataCamposDinamicos(preFilters(2), Nothing)

                        stringValue = stringValue.Trim

                        ' Typing depends on the field: INICIO values that parse as dates are
                        ' passed as Date, GERADOR numeric values are passed as Integer, and
                        ' anything else stays a string. For example, "GERADOR|=|15" filters the
                        ' GERADOR field's column for equality with the integer 15.
                        If objCampoListagem.Identificador = "INICIO" AndAlso IsDate(stringValue) Then

                            listFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter(objCampoListagem.FieldName, operation, CType(stringValue, Date), True)))

                        ElseIf objCampoListagem.Identificador = "GERADOR" AndAlso IsNumeric(stringValue) Then

                            listFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter(objCampoListagem.FieldName, operation, CInt(stringValue), True)))

                        ElseIf operation = IListFilter.CompareType.EQUALS AndAlso stringValue.Contains("%") Then

                            ' An equals test whose value contains "%" becomes a CONTAINS match
                            ' with the value unchanged; for example, "abc%" is used as given.
                            ' Other operators pass the value to the chosen comparison as it is.
                            listFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter(objCampoListagem.FieldName, IListFilter.CompareType.CONTAINS, stringValue, True)))

                        Else

                            listFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter(objCampoListagem.FieldName, operation, stringValue, True)))

                        End If

                    End If

                End If


                ' Format and lookup errors are stored rather than thrown immediately, so they
                ' share the single logging path in the Catch below.
                If preFilterException IsNot Nothing Then

                    Throw preFilterException

                End If

            End If

        Catch ex As Exception

            ' The event carries the full exception text, including the offending pre-filter or
            ' field.
            Events.Raise(Monitoring.EventTypes.Error, "WorkArea.ApplyPreFilters", ex.ToString)

        End Try

    End Sub

    ''' <summary>
    ''' Adds one AND term for a single item parameter, with the ParamN column and the matching tag
    ''' in Metadados as alternatives. Blank values add nothing.
    ''' </summary>
    Private Shared Sub AddParamFilters(paramNum As Integer, itemParamValue As String, ByRef listFilter As FilterItem)

        Dim intFilter As FilterItem

        If Not String.IsNullOrWhiteSpace(itemParamValue) Then

            ' Numeric or date-like values need an exact match: paramNum 3 with "42" gives Param3 =
            ' "42" or Metadados containing "<Param3>42</Param3>".
            If IsNumeric(itemParamValue) OrElse IsDate(itemParamValue) Then

                intFilter = Filter.CreateFilter(Expressions.CreateFilter(String.Format("Param{0}", paramNum), IListFilter.CompareType.EQUALS, itemParamValue, True))
                intFilter.OrFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Metadados", IListFilter.CompareType.CONTAINS,
                                                                                    String.Format("%<Param{0}>{1}</Param{2}>%", paramNum, itemParamValue.Trim, paramNum), True)))
                listFilter.AndFilter.Add(intFilter)

            Else

                ' Other text matches as a substring, both in the column and inside the tag. For
                ' example, "ab" with paramNum 1 gives Param1 like "%ab%" or Metadados like
                ' "%<Param1>%ab%</Param1>%".
                If itemParamValue <> "%%EMPTY%%" Then

                    intFilter = Filter.CreateFilter(Expressions.CreateFilter(String.Format("Param{0}", paramNum), IListFilter.CompareType.CONTAINS, String.Format("%{0}%", itemParamValue), True))
                    intFilter.OrFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Metadados", IListFilter.CompareType.CONTAINS,
                                                                                       String.Format("%<Param{0}>%{1}%</Param{2}>%", paramNum, itemParamValue.Trim, paramNum), True)))
                    listFilter.AndFilter.Add(intFilter)

                Else

                    ' The "%%EMPTY%%" marker selects items with no value for that parameter,
                    ' treating null and empty string alike.
                    intFilter = Filter.CreateFilter(Expressions.CreateFilter(String.Format("Param{0}", paramNum), IListFilter.CompareType.IS_NULL, String.Empty, True))
                    intFilter.OrFilter.Add(Filter.CreateFilter(Expressions.CreateFilter(String.Format("Param{0}", paramNum), IListFilter.CompareType.EQUALS, String.Empty, True)))
                    listFilter.AndFilter.Add(intFilter)

                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Returns True for any field without a colon, and for "column:direction" fields whose column
    ''' is one of the listed names. For example, "Gerador:ASC" gives True and "NomeItem:DESC" gives
    ''' False. A null sortField throws, since Contains is called on it first.
    ''' </summary>
    Public Shared Function IsSpecialSort(sortField As String) As Boolean

        If Not sortField.Contains(":") Then

            Return True

        End If

        Select Case sortField.Split(":"c)(0)
            Case "DadoItem",
                "Decisoes",
                "Finalizado",
                "Gerador",
                "GestoresEtapa",
                "GestoresProcesso",
                "UserPriority",
                "ItemColor"

                Return True

            Case Else

                Return False

        End Select

    End Function

    ''' <summary>
    ''' Builds sort criteria from "column" or "column:direction" entries in the given order, then
    ''' appends tie-breakers. For example, {"NomeItem:DESC"} with mainFieldName "ItemWorkflowId" and
    ''' ascending True yields NomeItem descending, ItemWorkflowId ascending, PrioridadeInt
    ''' descending, StartDate ascending, StepStart ascending.
    ''' </summary>
    Public Shared Function GetSortParams(sortFields As Generic.List(Of String), mainFieldName As String, ascending As Boolean) As Generic.List(Of DataMapper.DMPAttributes.Interfaces.ISortCriteria)

        Dim orderBy As List(Of ISortCriteria) = Nothing

        If sortFields IsNot Nothing AndAlso sortFields.Count > 0 Then

            ' Blank entries are skipped, and a null or empty list leaves only the appended
            ' defaults.
            For Each sortField In From f In sortFields Where Not String.IsNullOrWhiteSpace(f) Select f

                ' Substring replacement maps these names to the stored column names anywhere in
                ' the entry, so "ItemId:DESC" becomes "ItemWorkflowId:DESC".
                sortField = sortField.Replace("ItemId", "ItemWorkflowId")
                sortField = sortField.Replace("Prioridade", "PrioridadeInt")

                Dim sortColumn As String = Nothing
                Dim sDirection As Boolean = True

                If sortField.Contains(":") Then

                    sortColumn = sortField.Split(":"c)(0)
                    ' The direction is ascending only when the text after the first colon is "ASC"
                    ' in any letter case. Any other text, such as "DESC", means descending, and an
                    ' entry without a colon is ascending.
                    sDirection = sortField.Split(":"c)(1).ToUpper = "ASC"

                Else

                    sortColumn = sortField

                End If

                ' The first criterion creates the list through CreateSortList; later ones are
                ' appended in order.
                If orderBy Is Nothing Then

                    orderBy = Sort.CreateSortList(sortColumn, sDirection)

                Else

                    orderBy.Add(Sort.CreateSortCriteria(sortColumn, sDirection))


                End If

            Next

        End If

        If orderBy Is Nothing Then orderBy = New List(Of ISortCriteria)

        ' Each default below is added only when its exact string is not among the entries passed
        ' in. A null list becomes empty so that Contains can run.
        If sortFields Is Nothing Then sortFields = New List(Of String)

        ' The tie-breakers follow: the caller's main field in the requested direction, then
        ' PrioridadeInt descending, then StartDate and StepStart ascending.
        If Not sortFields.Contains(mainFieldName) Then orderBy.Add(Sort.CreateSortCriteria(mainFieldName, ascending))

        If Not sortFields.Contains("PrioridadeInt") Then orderBy.Add(Sort.CreateSortCriteria("PrioridadeInt", False))

        If Not sortFields.Contains("StartDate") Then orderBy.Add(Sort.CreateSortCriteria("StartDate", True))

        If Not sortFields.Contains("StepStart") Then orderBy.Add(Sort.CreateSortCriteria("StepStart", True))

        Return orderBy

    End Function

#End Region

End Class
