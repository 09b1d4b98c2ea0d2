' Turns a marker list configuration and its request filters into database filter trees, decides
' which filters the marker table can answer and which must run later, and formats or compares
' field values for display and in-memory filtering. Field identifiers are strings such as
' ITEM:..., MKR:<marker><suffix> or DATA:%%[n]name. GetDBFieldName is the hub: an identifier it
' maps to a column is filtered in the main query by GetDBListFilter. One it maps to Nothing is
' dynamic, and goes to GetDBPreFilter, or to a deep filter when that yields nothing, or to
' CompareValues on loaded values. GetMainMarker decides which marker's fields count as table
' fields, so most methods take its name, and the module keeps no state of its own beyond the
' FilterItem trees it builds.
Imports System.Globalization
Imports System.Reflection
Imports Newtonsoft.Json.Linq
Imports DrataVia.AccessManagement
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.Library
Imports DrataVia.Library.Text
Imports DrataVia.Library.DateTime
Imports DrataVia.Library.ContextManagement
Imports DrataVia.Monitoring
Imports DrataVia.Objects.Interfaces
Imports DrataVia.WFWorkflow.Domain.Extentions
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.MarkerList
Imports System.Web
Imports System.Web.Configuration
Imports System.Web.ApplicationServices

Namespace Markers
    Friend Module MarkerListTools
        '''<summary>
        ''' Indicates if the list needs to be post filtered.
        ''' A post filter happens when we need to filter the list values based on its cached values.
        ''' </summary>
        ''' <param name="listFilters"></param>
        ''' <param name="mainMarkerIdentifier"></param>
        ''' <returns></returns>
        Friend Function NeedsFilterList(listFilters As IEnumerable(Of FiltroListagem), mainMarkerIdentifier As String) As Boolean
            ' A filter counts as a post filter when GetDBFieldName maps its identifier to no
            ' column for the main marker. The main marker name comes from the passed identifier,
            ' so MKR: fields of that marker still count as table fields.
            Dim mainMarkerName = GetMarkerName(mainMarkerIdentifier)
            'we need to find if any post filter exists(is a filter for a dynamic marker field)
            Dim dblfil = (From f In listFilters Where String.IsNullOrWhiteSpace(GetDBFieldName(f.Identificador, mainMarkerName)) Select f)
            ' Returns True as soon as one such filter exists; an empty filter list gives False.
            Return (dblfil IsNot Nothing AndAlso dblfil.Any())


        End Function

        ''' <summary>
        ''' Collects the dynamic filters, those with no column for the main marker, except the one
        ''' IsPrefilter excludes. They are copied into a new list, so the caller gets a materialised
        ''' result rather than a deferred query over listFilters.
        ''' </summary>
        Friend Function GetPreFilters(listFilters As IEnumerable(Of FiltroListagem), mainMarkerIdentifier As String) As IEnumerable(Of FiltroListagem)
            Dim f As New List(Of FiltroListagem)
            Dim mainMarkerName = GetMarkerName(mainMarkerIdentifier)
            'Filter preeeeee filters
            Dim preList = (From fc In listFilters Where String.IsNullOrWhiteSpace(GetDBFieldName(fc.Identificador, mainMarkerName)) AndAlso IsPrefilter(fc.Identificador))

            Dim dblfil2 = (From fc In preList Select fc)
            If (dblfil2 IsNot Nothing AndAlso dblfil2.Any()) Then
                f.AddRange(dblfil2)
            End If

            Return f
        End Function

        ''' <summary>
        ''' Only the exact, case-sensitive identifier ITEM_TEMPOPROCESSO_VALUE is kept out of the
        ''' prefilters; every other identifier counts as one.
        ''' </summary>
        Private Function IsPrefilter(fieldName As String) As Boolean
            If fieldName = "ITEM_TEMPOPROCESSO_VALUE" Then
                Return False
            Else
                Return True
            End If
        End Function


        ''' <summary>
        ''' Drops every filter whose identifier equals any prefilter identifier, so two filters on
        ''' the same field are both removed even if only one was a prefilter. The result is a
        ''' deferred LINQ query, evaluated when enumerated against the contents both sequences have
        ''' at that time.
        ''' </summary>
        Public Function RemovePreFilters(listFilters As IEnumerable(Of FiltroListagem), preFilters As IEnumerable(Of FiltroListagem)) As IEnumerable(Of FiltroListagem)

            Dim duplicates As IEnumerable(Of String) = (From p In preFilters Select p.Identificador).Distinct()

            Dim filters = From fc In listFilters Where Not duplicates.Contains(fc.Identificador) Select fc
            Return filters
        End Function

        ''' <summary>
        ''' A deep filter is needed when some dynamic filter cannot become a marker-table prefilter.
        ''' GetDBPreFilter returning Nothing is the signal, which happens for identifiers whose
        ''' prefix is not MKR, DATA or one of the three ITEM step fields it handles. Each test
        ''' builds a FilterItem only to check it for Nothing.
        ''' </summary>
        Friend Function NeedsDeepFilter(listFilters As IEnumerable(Of FiltroListagem), markerConfig As Configuracao) As Boolean
            Dim mainMarkerName = GetMainMarkerName(markerConfig)
            'we need to find if any DEEP filter exists(is a filter for a non marker table field)
            For Each p In (From f In listFilters Where String.IsNullOrWhiteSpace(GetDBFieldName(f.Identificador, mainMarkerName)) Select f)
                If GetDBPreFilter(p, markerConfig) Is Nothing Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Picks the first field in Campos order whose Agrupamento is non-zero and returns the
        ''' property rows are grouped by, or Nothing when no field groups. Executor fields group by
        ''' user id: the main marker's by ExecUserId, another marker's by its GetFieldName plus _ID.
        ''' For example, MKR:ID_7EXEC gives ID_7_EXEC_ID when ID_7 is not the main marker.
        ''' </summary>
        Friend Function GetGroupByPropertyName(markerConfig As Configuracao) As String
            Dim result As String = Nothing
            Dim mainMarkerName = GetMainMarkerName(markerConfig)
            'get the first field that has the group property set
            Dim group = (From cpo In markerConfig.Campos Where cpo.Agrupamento <> 0 Select cpo).FirstOrDefault
            If group IsNot Nothing Then
                If group.Identificador.StartsWith("MKR:") AndAlso group.Identificador.EndsWith("EXEC") Then
                    If IsMainMarkerField(group.Identificador, GetMainMarkerName(markerConfig)) Then
                        result = "ExecUserId"
                    Else
                        result = $"{GetFieldName(group.Identificador, mainMarkerName)}_ID"
                    End If
                Else
                    result = GetFieldName(group.Identificador, mainMarkerName)
                End If
            Else
                result = Nothing
            End If
            Return result
        End Function


        ''' <summary>
        ''' Sorting must happen after loading when SortField has no marker-table column; an empty
        ''' SortField means no sort at all. The test is Is Nothing, so MKR:&lt;main&gt;EXEC, which
        ''' GetDBFieldName maps to Nothing, also needs the later sort.
        ''' </summary>
        Friend Function NeedsFilterSort(markerConfig As Configuracao) As Boolean
            If String.IsNullOrWhiteSpace(markerConfig.SortField) Then
                Return False
            Else
                Dim mainMarkerName = GetMainMarkerName(markerConfig)
                Dim dbfield = GetDBFieldName(markerConfig.SortField, mainMarkerName)
                Return (dbfield Is Nothing)
            End If
        End Function
        ''' <summary>
        ''' Builds the full filter list. Request filters come first, then each configured filter
        ''' whose identifier the list does not yet hold, with context values replaced in both
        ''' operands. A request filter therefore overrides the configured filter on the same
        ''' identifier. A MARCADOR filter chosen by filterType is always the last entry added.
        ''' </summary>
        Friend Function GetListFilters(markerConfig As Configuracao, listFilters As IEnumerable(Of FiltroListagem), filterType As FilterSelection) As IEnumerable(Of FiltroListagem)
            Dim allFilters As New List(Of FiltroListagem)
            'get the filters 
            If listFilters IsNot Nothing Then allFilters.AddRange(listFilters)

            'first the configured filters
            For Each fc In markerConfig.Filtros
                'only add the filter if its not configured on url current list filters
                If Not (From f In allFilters Where f.Identificador = fc.Identificador Select f).Any() Then allFilters.Add(New FiltroListagem With {.Identificador = fc.Identificador,
                                                                                                                                           .NomeCampo = fc.NomeCampo,
                                                                                                                                           .Operacao = fc.Operacao,
                                                                                                                                           .Operador1 = ContextManager.ReplaceContextValues(fc.Operador1),
                                                                                                                                           .Operador2 = ContextManager.ReplaceContextValues(fc.Operador2)})

            Next

            'filter inative markers
            If Not markerConfig.IncludeFinished Then
                ' When finished items are excluded, ITEM:FINALIZADO EQUAL 0 is added unless some
                ' filter on that identifier already exists, so an explicit request for finished
                ' items is kept as given.
                If Not (From f In allFilters Where f.Identificador = "ITEM:FINALIZADO" Select f).Any() Then allFilters.Add(New FiltroListagem With {.Identificador = "ITEM:FINALIZADO",
                                                                                                                                          .Operacao = "EQUAL",
                                                                                                                                          .Operador1 = "0"})

            End If

            Select Case (filterType)

                Case FilterSelection.Main
                    ' The configuration must hold at least one MKR: field here, since the main
                    ' marker is dereferenced directly.
                    Dim marker As CampoListagem = GetMainMarker(markerConfig)
                    'adds the main marker identifier filter
                    allFilters.Add(New FiltroListagem With {
                                  .Identificador = "MARCADOR",
                                  .Operacao = "EQUAL",
                                  .Operador1 = marker.MarkerName
                                  })

                Case FilterSelection.Other
                    ' Other restricts rows to every distinct marker named by the fields except the
                    ' main one. For fields MKR:ID_1, MKR:ID_1COUNT and MKR:ID_2 with ID_1 as main,
                    ' only ID_2 remains, and AddFilters emits an EQUAL filter.
                    Dim mainMarkerName = GetMainMarker(markerConfig)
                    'groups all markers not 
                    Dim marcadores = (From m In markerConfig.Campos Where m.Identificador.StartsWith("MKR:") AndAlso Not (GetMarkerName(m.Identificador).Equals(mainMarkerName.MarkerName)) Select GetMarkerName(m.Identificador)).Distinct().ToArray()
                    AddFilters(allFilters, marcadores)
                Case Else
                    ' Any other selection restricts rows to all distinct markers named by MKR:
                    ' fields, the main marker included.
                    Dim marcadores = (From m In markerConfig.Campos Where m.Identificador.StartsWith("MKR:") Select GetMarkerName(m.Identificador)).Distinct().ToArray()
                    AddFilters(allFilters, marcadores)

            End Select

            Return allFilters
        End Function


        '''<summary>
        ''' Indicates if the configured list has multiple markers
        ''' </summary>
        ''' <returns>True/False</returns>
        Friend Function HasMultipleMarkers(markerConfig As Configuracao) As Boolean

            ' A configuration with no marker fields also counts as multiple, because only a count
            ' of exactly one returns False.
            Return GetAllMarkers(markerConfig).Count() <> 1

        End Function


        '''<summary>
        ''' Gets all markers configured for the list
        ''' </summary>
        ''' <returns>Marker list names</returns>
        Friend Function GetAllMarkers(markerConfig As Configuracao) As IEnumerable(Of String)

            ' Names come from GetMarkerName, so MKR:ID_1 and MKR:ID_1COUNT collapse into the
            ' single entry ID_1.
            Return (From m In markerConfig.Campos Where m.Identificador.StartsWith("MKR:") Select GetMarkerName(m.Identificador)).Distinct().ToArray()

        End Function

        ''' <summary>
        ''' One marker gives an EQUAL filter. Any other count gives an IN filter whose operand joins
        ''' the names with semicolons, the separator AppendFilter and CompareValues split IN
        ''' operands on. For ID_1 and ID_2 the operand is ID_1;ID_2, and an empty array yields IN
        ''' with an empty operand.
        ''' </summary>
        Private Sub AddFilters(ByRef filtroslist As List(Of FiltroListagem), marcadores As IEnumerable(Of String))
            'select marker filter procedure
            If marcadores.Count() = 1 Then
                filtroslist.Add(New FiltroListagem With {
                                .Identificador = "MARCADOR",
                                .Operacao = "EQUAL",
                                .Operador1 = marcadores(0)})
            Else
                filtroslist.Add(New FiltroListagem With {
                                .Identificador = "MARCADOR",
                                .Operacao = "IN",
                                .Operador1 = String.Join(";", marcadores.ToArray)})
            End If
        End Sub

        Friend Function GetMainMarkerIdentifier(markerConfig As Configuracao) As String
            'the main marker does not depends on other markers thats he first field marker not referencing other markers
            'beeing the ultimate on the sort or the first one

            Return GetMainMarker(markerConfig).Identificador
        End Function


        ''' <summary>
        ''' A field flagged MarcadorPrincipal wins, lowest Ordem first. Without one, the MKR: field
        ''' with the lowest Ordem is used. Nothing is returned when no MKR: field exists, and
        ''' GetMainMarkerName turns that into a Nothing name.
        ''' </summary>
        Friend Function GetMainMarker(markerConfig As Configuracao) As CampoListagem
            Dim baseField As CampoListagem = (From m In markerConfig.Campos Where m.Identificador.StartsWith("MKR:") AndAlso m.MarcadorPrincipal Select m).OrderBy(Function(m) m.Ordem).FirstOrDefault()
            If baseField Is Nothing Then
                baseField = (From m In markerConfig.Campos Where m.Identificador.StartsWith("MKR:") Select m).OrderBy(Function(m) m.Ordem).FirstOrDefault
            End If
            Return baseField
        End Function

        '''<summary>
        ''' Get all the necessary information to retrieve a marker list
        ''' </summary>
        ''' <param name="markerConfig">Marker configuration</param>
        ''' <returns>FilterDetail object to be used to retrieve marker results from database </returns>
        Friend Function GetDBListFilter(markerConfig As Configuracao, listFilters As IEnumerable(Of FiltroListagem)) As FilterItem

            Trace.Write("MARKERSLIST", "GetDBListFilter - Start")
            Dim processlist As List(Of Integer) = markerConfig.Processos

            'item filters for items where removed on the GetMarkerFieldNames procedure
            'create the basic item filters
            Dim listFilter As FilterItem
            ' The root filter restricts the process. A request filter on ITEM:PROCESSOID replaces
            ' the configured processes: the root becomes ProcessId <> -1 and the loop adds the
            ' real comparison as an INT filter. Several configured processes give an IN filter and
            ' one gives equality, so Processos must hold at least one entry in that last case.
            If (From f In listFilters Where f.Identificador = "ITEM:PROCESSOID").Any Then
                listFilter = Filter.CreateFilter(Expressions.CreateFilter("ProcessId", IListFilter.CompareType.NotEqual, -1))
            ElseIf processlist.Count > 1 Then
                Dim arr As New ArrayList
                arr.AddRange(processlist.ToArray)
                listFilter = Filter.CreateFilter(Expressions.CreateInFilter("ProcessId", arr))
            Else
                listFilter = Filter.CreateFilter(Expressions.CreateFilter("ProcessId", IListFilter.CompareType.Equal, processlist.Item(0)))
            End If

            Dim markerFieldName As String = Nothing

            Dim fieldType As String


            ' Filters are judged against the main marker, so that marker's MKR: fields map to
            ' marker-table columns. Every other dynamic filter is skipped here and left to the
            ' prefilter or post filter stage.
            Dim IdMainMarker As String = GetMainMarkerName(markerConfig)
            For Each fInfo In listFilters


                ' Each filter starts as STR and only the cases below change it; the type decides
                ' how GetValue converts Operador1.
                fieldType = "STR"
                markerFieldName = GetDBFieldName(fInfo.Identificador, IdMainMarker)

                ' Only filters with a column reach the query; one that GetDBFieldName maps to
                ' Nothing is passed over without any event.
                If Not String.IsNullOrWhiteSpace(markerFieldName) Then
                    Select Case fInfo.Identificador

                        Case "ITEM:PROCESSOID", "ITEM:ITEMID", "ITEM:SUBPROCESSOID"
                            fieldType = "INT"
                        Case "ITEM:FINALIZADO"
                            'already added this filter, so nothing to do
                            Continue For
                        Case "ITEM:INICIO", "ITEM:FINAL", "ITEM:DATAEXEC"
                            'type of field
                            'item property filters
                            fieldType = "DATE"
                        Case "ITEM:OWNER"
                            fieldType = "INT"
                            ' A non-numeric owner is taken as a full name and resolved through
                            ' UserManager.FindUser. The found id is written back into the filter
                            ' object itself, so the caller's FiltroListagem holds the id
                            ' afterwards. An unknown name drops only this filter, with a warning.
                            If IsNumeric(fInfo.Operador1) = False Then
                                Dim _user As DrataVia.Objects.User = UserManager.FindUser("FullName", fInfo.Operador1)
                                If _user Is Nothing Then
                                    Events.Raise(EventTypes.Warning, "Markers.GetDBListFilter", $"Cannot find user [{fInfo.Operador1}]! Filter ignored!")
                                    Continue For
                                Else
                                    fInfo.Operador1 = _user.Id.ToString
                                End If
                            End If

                        Case Else
                            ' Marker date fields are recognised by the DATE suffix. Other
                            ' identifiers take their type from the configured field format:
                            ' Integer, Decimal and Currency become NUM, and both date formats
                            ' become DATE. Any other format, or a field missing from Campos, stays
                            ' STR.
                            If fInfo.Identificador.StartsWith("MKR") AndAlso fInfo.Identificador.EndsWith("DATE") Then
                                fieldType = "DATE"
                            Else
                                'got to the markers configuratn to find what type of field this filter is (DATE or STR)
                                Dim field = (From c In markerConfig.Campos Where c.Identificador.Equals(fInfo.Identificador) Select c).FirstOrDefault()
                                If field IsNot Nothing Then
                                    Select Case field.Formato
                                        Case TipoFormato.Integer, TipoFormato.Decimal, TipoFormato.Currency
                                            fieldType = "NUM"
                                        Case TipoFormato.Date1, TipoFormato.Date2
                                            fieldType = "DATE"
                                    End Select
                                End If
                            End If
                    End Select


                    AppendFilter(listFilter, fInfo, markerFieldName, fieldType)
                End If
            Next

            Trace.Write("MARKERSLIST", "GetDBListFilter - End")
            Return listFilter

        End Function

        ''' <summary>
        ''' Adds one condition to listFilter's AndFilter list, so all appended conditions combine
        ''' with AND, and an unknown Operacao adds nothing. A conversion error, such as a
        ''' non-numeric operand for an INT field, is caught and raised as an error event, leaving
        ''' that condition out instead of aborting the list.
        ''' </summary>
        Private Sub AppendFilter(ByRef listFilter As FilterItem, filtroinfo As FiltroListagem, campofiltro As String, tipo As String)

            'now append it to filters
            Try
                Select Case filtroinfo.Operacao
                    Case "EQUAL"
                        listFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter(campofiltro, IListFilter.CompareType.Equal, GetValue(filtroinfo.Operador1, tipo))))

                    Case "LIKE"
                        ' LIKE ignores the type and wraps the operand in % on both sides, so abc
                        ' matches any value containing abc.
                        listFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter(campofiltro, IListFilter.CompareType.Like, $"%{filtroinfo.Operador1}%")))

                    Case "NOTEQUAL"
                        listFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter(campofiltro, IListFilter.CompareType.NotEqual, GetValue(filtroinfo.Operador1, tipo))))

                    Case "GT"
                        listFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter(campofiltro, IListFilter.CompareType.Higher, GetValue(filtroinfo.Operador1, tipo))))

                    Case "GE"
                        listFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter(campofiltro, IListFilter.CompareType.HigherOrEqual, GetValue(filtroinfo.Operador1, tipo))))

                    Case "LT"
                        listFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter(campofiltro, IListFilter.CompareType.Less, GetValue(filtroinfo.Operador1, tipo))))

                    Case "LE"
                        listFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter(campofiltro, IListFilter.CompareType.LessOrEqual, GetValue(filtroinfo.Operador1, tipo))))

                    Case "BETWEEN"
                        ' BETWEEN picks the type from Operador1 alone: a date makes both bounds
                        ' dates, a number makes both doubles, otherwise both stay strings.
                        ' Operador2 must convert to the same type or the catch below drops the
                        ' filter.
                        If IsDate(filtroinfo.Operador1) Then
                            listFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateRangeFilter(campofiltro, CDate(filtroinfo.Operador1), CDate(filtroinfo.Operador2))))
                        Else
                            If IsNumeric(filtroinfo.Operador1) Then
                                listFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateRangeFilter(campofiltro, CDbl(filtroinfo.Operador1), CDbl(filtroinfo.Operador2))))
                            Else
                                listFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateRangeFilter(campofiltro, filtroinfo.Operador1, filtroinfo.Operador2)))
                            End If
                        End If
                    Case "EMPTY"
                        listFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter(campofiltro, IListFilter.CompareType.ItemEmpty, filtroinfo.Operador1)))

                    Case "NOTEMPTY"
                        listFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter(campofiltro, IListFilter.CompareType.ItemNotEmpty, filtroinfo.Operador1)))

                    Case "IN"
                        ' IN and NOTIN pass the raw operand and the ; separator to CreateInFilter,
                        ' NOTIN adding True; the operand is not converted through GetValue.
                        listFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateInFilter(campofiltro, filtroinfo.Operador1, ";")))

                    Case "NOTIN"
                        listFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateInFilter(campofiltro, filtroinfo.Operador1, ";", True)))

                    Case "DTGREATER" ' data maior que e dependente de uma data atualizavel ao sistema
                        ' DTGREATER reads Operador1 as a number of days N and keeps rows whose
                        ' field is at or before Now minus N days, so 7 means at least a week old.
                        ' DTLESS below keeps rows at or after that moment, that is, within the
                        ' last N days.
                        listFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter(campofiltro, IListFilter.CompareType.LessOrEqual, Now.AddDays(-1 * CInt(filtroinfo.Operador1)))))

                    Case "DTLESS"
                        listFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter(campofiltro, IListFilter.CompareType.HigherOrEqual, Now.AddDays(-1 * CInt(filtroinfo.Operador1)))))

                End Select
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Markers.AppendFilter", $"Cannot append the filter: {filtroinfo.Operacao}||{filtroinfo.Operador1}|{filtroinfo.Operador2} ERROR:{ex}")

            End Try
        End Sub

        ''' <summary>
        ''' Builds a standalone filter for one dynamic field: a root condition selecting the row
        ''' kind, followed by the comparison AppendFilter adds on the column chosen here. The prefix
        ''' is the upper-cased text before the first colon. The result is Nothing when that prefix
        ''' is not MKR, DATA or a handled ITEM step field, which NeedsDeepFilter reads as needing a
        ''' deep filter.
        ''' </summary>
        Friend Function GetDBPreFilter(fInfo As FiltroListagem, markerConfig As Configuracao) As FilterItem
            Dim fieldtype As String = "STR"
            Dim markerIdentifier As String = Nothing
            Dim listFilter As FilterItem = Nothing

            Select Case fInfo.Identificador.ToUpper.Split(":"c)(0)

                Case "MKR" 'marker fields
                    ' The suffix picks the marker-table column and type; a suffix-less or TEXT
                    ' identifier compares MarkerValue as a string.
                    If fInfo.Identificador.EndsWith("DATE") Then
                        markerIdentifier = "ExecDate" : fieldtype = "DATE"
                    ElseIf fInfo.Identificador.EndsWith("EXEC") Then
                        markerIdentifier = "ExecUserId" : fieldtype = "INT"
                    ElseIf fInfo.Identificador.EndsWith("COUNT") Then
                        markerIdentifier = "MarkerCount" : fieldtype = "INT"
                    Else
                        markerIdentifier = "MarkerValue" : fieldtype = "STR"
                    End If

                    Dim s = GetMarkerName(fInfo.Identificador)
                    ' GetMarkerName tests the MKR: prefix case-sensitively while the Select Case
                    ' upper-cases it. A lower-case mkr: identifier therefore lands here and gets
                    ' only the Id <> -1 root, with no marker name restriction.
                    If s Is Nothing Then
                        listFilter = Filter.CreateFilter(Expressions.CreateFilter("Id", IListFilter.CompareType.NotEqual, -1))
                    Else
                        listFilter = Filter.CreateFilter(Expressions.CreateFilter("MarkerName", IListFilter.CompareType.Equal, GetMarkerName(fInfo.Identificador)))
                    End If

                Case "DATA"
                    ' The identifier is reshaped into the stored FieldName form: DATA:%%[12]Nome%%
                    ' becomes |12]Nome%%, then |12|Nome%%, then |12|Nome.
                    Dim operdata = fInfo.Identificador.Replace("DATA:%%[", "|").Replace("]", "|").Replace("%%", String.Empty)
                    listFilter = Filter.CreateFilter(Expressions.CreateFilter("FieldName", IListFilter.CompareType.Equal, operdata))

                    'field type for data fields
                    Dim field = (From m In markerConfig.Campos Where m.Identificador = fInfo.Identificador Select m).FirstOrDefault()

                    ' FieldValue matches no column alias, no bracket and no MKR: prefix, so
                    ' GetFieldName resolves it through the ClearStr fallback.
                    markerIdentifier = GetFieldName("FieldValue", String.Empty)
                    ' A field missing from Campos keeps STR. For an unformatted field the operand
                    ' decides: a date-looking value is DATE, and EQUAL, LIKE and IN stay strings.
                    ' For other operations a whole number is INT, so GT 5 compares as an integer,
                    ' while GT 5.5 stays STR because CInt rounds it to 6, which differs from 5.5.
                    If field IsNot Nothing Then
                        Select Case field.Formato
                            Case TipoFormato.Date1, TipoFormato.Date2
                                fieldtype = "DATE"
                            Case TipoFormato.Decimal, TipoFormato.Currency
                                fieldtype = "NUM"
                            Case TipoFormato.Integer
                                fieldtype = "INT"
                            Case Else
                                If IsDate(fInfo.Operador1) Then
                                    fieldtype = "DATE"
                                Else
                                    If fInfo.Operacao = "EQUAL" OrElse fInfo.Operacao = "LIKE" OrElse fInfo.Operacao = "IN" Then
                                        fieldtype = "STR"
                                    Else
                                        If (IsNumeric(fInfo.Operador1) AndAlso CInt(fInfo.Operador1) = CDbl(fInfo.Operador1)) Then
                                            fieldtype = "INT"
                                        Else
                                            fieldtype = "STR"
                                        End If
                                    End If
                                End If
                        End Select
                    End If

                    'a date without time is filtered as a string
                    If fieldtype = "DATE" AndAlso IsDate(fInfo.Operador1) AndAlso CDate(fInfo.Operador1).TimeOfDay.TotalSeconds = 0 Then fieldtype = "STR"
                Case "ITEM"
                    Select Case fInfo.Identificador
                        ' Only these three step identifiers have a column here; any other ITEM
                        ' identifier leaves listFilter Nothing.
                        Case "ITEM:ETAPA"
                            markerIdentifier = "EtapaId" : fieldtype = "INT"
                        Case "ITEM:ATTACHED"
                            markerIdentifier = "UsuVinculado" : fieldtype = "INT"
                        Case "ITEM:STEPSTART"
                            markerIdentifier = "DataInicio" : fieldtype = "DATE"
                    End Select
                    If Not String.IsNullOrWhiteSpace(markerIdentifier) Then listFilter = Filter.CreateFilter(Expressions.CreateFilter("Id", IListFilter.CompareType.NotEqual, -1))
            End Select

            ' No comparison is appended when no root was built, so a Nothing result always means
            ' an identifier this method does not handle.
            If listFilter IsNot Nothing Then AppendFilter(listFilter, fInfo, markerIdentifier, fieldtype)

            Return listFilter
        End Function

        ''' <summary>
        ''' Maps an identifier to its column in the marker-table result. Both the ITEM: alias and
        ''' the column name itself are accepted, so an identifier already translated maps to itself.
        ''' Nothing marks a dynamic field the main query cannot filter or sort on.
        ''' </summary>
        Friend Function GetDBFieldName(fieldIdentifier As String, mainMarkerName As String) As String
            Dim result As String
            Select Case fieldIdentifier
                'item properties
                Case "ITEM:ITEMID", "ItemWorkflowId"
                    result = "ItemWorkflowId"
                Case "ITEM:PROCESSOID", "ProcessId"
                    result = "ProcessId"
                Case "ITEM:ITEMNAME", "ItemName"
                    result = "ItemName"
                Case "ITEM:FINALIZADO", "Finished"
                    result = "Finished"
                Case "ITEM:INICIO", "ItemStart"
                    result = "ItemStart"
                Case "ITEM:FINAL", "ItemFinish"
                    result = "ItemFinish"
                Case "ITEM:PROCESSO", "ProcessName"
                    result = "ProcessName"
                Case "ITEM:STATUS", "ItemStatus"
                    result = "ItemStatus"
                Case "ITEM:ITEMPARAM1", "ItemParam1"
                    result = "ItemParam1"
                Case "ITEM:ITEMPARAM2", "ItemParam2"
                    result = "ItemParam2"
                Case "ITEM:ITEMPARAM3", "ItemParam3"
                    result = "ItemParam3"
                Case "ITEM:ITEMPARAM4", "ItemParam4"
                    result = "ItemParam4"
                Case "ITEM:ITEMPARAM5", "ItemParam5"
                    result = "ItemParam5"
                Case "ITEM:ITEMPARAM6", "ItemParam6"
                    result = "ItemParam6"
                Case "ITEM:ITEMPARAM7", "ItemParam7"
                    result = "ItemParam7"
                Case "ITEM:ITEMPARAM8", "ItemParam8"
                    result = "ItemParam8"
                Case "ITEM:ITEMPARAM9", "ItemParam9"
                    result = "ItemParam9"
                Case "ITEM:ITEMPARAM10", "ItemParam10"
                    result = "ItemParam10"
                Case "ITEM:SUBPROCESSO", "SubProcessName"
                    result = "SubProcessName"
                Case "ITEM:OWNER", "ItemOwner"
                    result = "ItemOwner"
                Case "ITEM:SUBPROCESSOID", "SubProcessId"
                    result = "SubProcessId"
                Case "ITEM:PROCESSODEADLINE", "ProcessDeadline"
                    result = "ProcessDeadline"
                Case "ITEM:PROCESSOSLA", "ProcessSLA"
                    result = "ProcessSLA"
                Case "ITEM:DATAEXEC", "ExecDate"
                    result = "ExecDate"

                'already applied marker properties
                Case "MARCADOR", "MarkerName"
                    result = "MarkerName"
                Case "MarkerCount"
                    result = "MarkerCount"
                Case "MarkerValue"
                    result = "MarkerValue"
                Case Else
                    ' Only the main marker's fields live on the marker table; the identifier must
                    ' start with MKR: plus the upper-cased main marker name, compared
                    ' case-sensitively. With main marker ID_34, MKR:ID_34DATE gives ExecDate,
                    ' MKR:ID_34COUNT gives MarkerCount, MKR:ID_34TEXT gives MarkerValue and
                    ' MKR:ID_34EXEC gives Nothing. An empty main marker name matches every MKR:
                    ' identifier.
                    If mainMarkerName IsNot Nothing AndAlso fieldIdentifier.StartsWith($"MKR:{mainMarkerName.ToUpper()}") Then
                        If fieldIdentifier.EndsWith("DATE") Then
                            result = "ExecDate"
                        ElseIf fieldIdentifier.EndsWith("EXEC") Then
                            result = Nothing
                        ElseIf fieldIdentifier.EndsWith("COUNT") Then
                            result = "MarkerCount"
                        Else
                            result = "MarkerValue"
                        End If
                    Else
                        result = Nothing
                    End If
            End Select
            Return result
        End Function

        ''' <summary>
        ''' Step fields are recognised by either their ITEM: alias or their result property name,
        ''' compared exactly and case-sensitively.
        ''' </summary>
        Public Function IsStepField(fieldIdentifier As String) As Boolean

            Select Case fieldIdentifier
                Case "ITEM:ETAPA", "ITEM:ATTACHED", "ITEM:STEPSTART", "ITEM:ETAPASLA", "ITEM:TERMINOETAPA", "ITEM:ETAPAFINALIZADA", "ITEM:ETAPADEADLINE", "ITEM:TEMPONAETAPA", "StepName", "StepAttachedUserName", "StepStart", "StepSLAOrder", "StepEnd", "StepFinishedText", "StepDeadline", "StepTime"
                    Return True
                Case Else
                    Return False
            End Select


        End Function

        ''' <summary>
        ''' Unlike GetDBFieldName, the marker name is used as given without upper-casing. The main
        ''' marker's EXEC field counts here even though it has no column.
        ''' </summary>
        Public Function IsMainMarkerField(fieldIdentifier As String, mainMarkerName As String) As Boolean
            Return fieldIdentifier.StartsWith($"MKR:{mainMarkerName}") OrElse fieldIdentifier = "MARCADOR" OrElse fieldIdentifier = "MARKER" OrElse fieldIdentifier = "DATAEXEC"


        End Function
        ''' <summary>
        ''' True for any MKR: identifier not prefixed by the main marker's name; MARCADOR and other
        ''' identifiers without MKR: are never other-marker fields.
        ''' </summary>
        Public Function IsOtherMarkerField(fieldIdentifier As String, mainMarkerName As String) As Boolean
            If fieldIdentifier.StartsWith("MKR:") AndAlso Not fieldIdentifier.StartsWith($"MKR:{mainMarkerName}") Then Return True
            Return False
        End Function

        ''' <summary>
        ''' The exact opposite of IsDynamicField for every identifier, since GetDBFieldName returns
        ''' either a non-blank column name or Nothing.
        ''' </summary>
        Public Function IsMarkerTableField(fieldIdentifier As String, mainMarkerName As String) As Boolean
            Return GetDBFieldName(fieldIdentifier, mainMarkerName) IsNot Nothing
        End Function

        ''' <summary>
        ''' Converts a filter operand to the type the column comparison expects. The four known
        ''' types convert strictly and throw on bad input, which AppendFilter catches. Any other
        ''' type guesses: a date first, then a number other than 0 or 1, so 0 and 1 stay strings.
        ''' </summary>
        Private Function GetValue(itemValue As String, tipo As String) As Object

            If tipo = "STR" Then
                Return itemValue
            ElseIf tipo = "INT" Then
                Return CInt(itemValue)
            ElseIf tipo = "DATE" Then
                Return CDate(itemValue)
            ElseIf tipo = "NUM" Then
                Return CDbl(itemValue)
                ' Checagem de tipo de dados dinamico 
            ElseIf IsDate(itemValue) Then
                Return CDate(itemValue)
            ElseIf itemValue <> "0" AndAlso itemValue <> "1" AndAlso IsNumeric(itemValue) Then
                ' Temporariamente códigos numéricos são convertidos para float
                Return CDbl(itemValue)
            End If

            Return itemValue

        End Function

        '''<summary>
        ''' Get the marker name based on alias format (MKR:alias_marca, MKR:marca)
        ''' </summary>
        ''' <param name="markerIdentifier">Marker identifier</param>
        ''' <returns>The original marker name or Nothing if the identifier is not a marker alias</returns>
        Friend Function GetMarkerName(markerIdentifier As String) As String
            'float : mkr:id_17950
            'integer : mkr:id_34
            'date : mkr:id_34
            'textarea : mkr:id_34TEXT
            'string : mkr:id_34TEXT
            'count : mkr:id_34COUNT
            'exec : mkr:id_34EXEC
            If markerIdentifier.Contains(":") AndAlso markerIdentifier.StartsWith("MKR:") Then
                'array index 0 - Marker alias: can be MKR:ID_MarkerPk or MKR:MarkerName
                If markerIdentifier.EndsWith("COUNT") Then
                    ' The suffix is cut at its last occurrence: in MKR:ID_34COUNT the colon is at
                    ' 3 and COUNT at 9, so Substring(4, 5) gives ID_34. Suffixes are tried in the
                    ' order COUNT, VALUE, EXEC, DATE, TEXT, and with none everything after the
                    ' first colon is the name. An identifier without the exact MKR: prefix,
                    ' lower-case mkr: included, gives Nothing.
                    Return markerIdentifier.Substring(markerIdentifier.IndexOf(":") + 1, (markerIdentifier.LastIndexOf("COUNT") - markerIdentifier.IndexOf(":") - 1))
                ElseIf markerIdentifier.EndsWith("VALUE") Then
                    Return markerIdentifier.Substring(markerIdentifier.IndexOf(":") + 1, (markerIdentifier.LastIndexOf("VALUE") - markerIdentifier.IndexOf(":") - 1))
                ElseIf markerIdentifier.EndsWith("EXEC") Then
                    Return markerIdentifier.Substring(markerIdentifier.IndexOf(":") + 1, (markerIdentifier.LastIndexOf("EXEC") - markerIdentifier.IndexOf(":") - 1))
                ElseIf markerIdentifier.EndsWith("DATE") Then
                    ' An identifier ending in DATE is cut at its last DATE, so MKR:ID_34DATE
                    ' gives ID_34.
                    Return markerIdentifier.Substring(markerIdentifier.IndexOf(":") + 1, (markerIdentifier.LastIndexOf("DATE") - markerIdentifier.IndexOf(":") - 1))
                ElseIf markerIdentifier.EndsWith("TEXT") Then
                    Return markerIdentifier.Substring(markerIdentifier.IndexOf(":") + 1, (markerIdentifier.LastIndexOf("TEXT") - markerIdentifier.IndexOf(":") - 1))
                Else
                    Return markerIdentifier.Substring(markerIdentifier.IndexOf(":") + 1)
                End If

            Else
                Return Nothing
            End If

        End Function

        Friend Function GetMainMarkerName(markerConfig As Configuracao) As String
            Try
                ' A configuration without marker fields makes GetMainMarker return Nothing, so
                ' reading Identificador throws and the handler turns that into a Nothing name.
                Return GetMarkerName(GetMainMarker(markerConfig).Identificador)
            Catch ex As NullReferenceException
                'no marker configured yet
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' True when the list is limited to unfinished items. That is always the case when
        ''' IncludeFinished is off, since GetListFilters then adds ITEM:FINALIZADO EQUAL 0.
        ''' Otherwise it is True when a configured or request filter asks for FINALIZADO false, as
        ''' EQUAL false or NOTEQUAL true. Operador1 is read with CBool, so 0 and False both count,
        ''' and a value CBool cannot read raises an exception to the caller.
        ''' </summary>
        Friend Function HasActiveFilter(markerConfig As Configuracao, listFilters As IEnumerable(Of FiltroListagem)) As Boolean

            If Not markerConfig.IncludeFinished Then Return True
            Dim hasDefault = (From f In markerConfig.Filtros Where f.Identificador = "ITEM:FINALIZADO" AndAlso ((f.Operacao = "EQUAL" AndAlso CBool(f.Operador1) = False) OrElse (f.Operacao = "NOTEQUAL" AndAlso CBool(f.Operador1) = True)) Select f).Any()
            Dim hasUrl = (From f In listFilters Where f.Identificador = "ITEM:FINALIZADO" AndAlso ((f.Operacao = "EQUAL" AndAlso CBool(f.Operador1) = False) OrElse (f.Operacao = "NOTEQUAL" AndAlso CBool(f.Operador1) = True)) Select f).Any()
            Return hasDefault Or hasUrl
        End Function

        ''' <summary>
        ''' Mirror of HasActiveFilter for finished items. It is False whenever finished items are
        ''' excluded, and otherwise True when a filter asks for FINALIZADO true, as EQUAL true or
        ''' NOTEQUAL false. Both methods can be False at once when no such filter exists.
        ''' </summary>
        Friend Function HasFinishedFilter(markerConfig As Configuracao, listFilters As IEnumerable(Of FiltroListagem)) As Boolean

            If Not markerConfig.IncludeFinished Then Return False

            Dim hasDefault = (From f In markerConfig.Filtros Where f.Identificador = "ITEM:FINALIZADO" AndAlso ((f.Operacao = "EQUAL" AndAlso CBool(f.Operador1) = True) OrElse (f.Operacao = "NOTEQUAL" AndAlso CBool(f.Operador1) = False)) Select f).Any()
            Dim hasUrl = (From f In listFilters Where f.Identificador = "ITEM:FINALIZADO" AndAlso ((f.Operacao = "EQUAL" AndAlso CBool(f.Operador1) = True) OrElse (f.Operacao = "NOTEQUAL" AndAlso CBool(f.Operador1) = False)) Select f).Any()
            Return hasDefault Or hasUrl
        End Function

        '''<summary>
        ''' Get the name of the field if any
        ''' </summary>
        ''' <param name="fieldIdentifier">The field identifier/alias</param>
        ''' <param name="markerConfig">The marker config</param>
        ''' <returns></returns>
        Public Function GetFieldName(fieldIdentifier As String, markerConfig As Configuracao) As String
            Return GetFieldName(fieldIdentifier, GetMainMarkerName(markerConfig))
        End Function
        '''<summary>
        ''' Get the name of the field if any
        ''' </summary>
        ''' <param name="fieldIdentifier">The field identifier/alias</param>
        ''' <param name="mainMarkerName">The main marker name</param>
        ''' <returns></returns>
        Friend Function GetFieldName(fieldIdentifier As String, mainMarkerName As String) As String
            'check for a database field
            Dim dbfieldname = GetDBFieldName(fieldIdentifier, mainMarkerName)
            ' A column name wins; otherwise a property name is built so each dynamic field gets
            ' its own.
            If Not String.IsNullOrWhiteSpace(dbfieldname) Then Return dbfieldname

            ' Data fields contain a bracket. Marker fields of markers other than the main one
            ' become name plus method, so MKR:ID_7TEXT gives ID_7_VALUE because TEXT is not one of
            ' the method suffixes. Anything else is only cleaned.
            If (fieldIdentifier.Contains("[")) Then
                'it's a data field
                Dim referenceNumber As String = GetEnclosedContent(fieldIdentifier, "[", "]", 0, False)
                ' For DATA:%%[3]Nome Cliente%% the part after the closing bracket cleans to
                ' NomeCliente, which is joined to the bracket content with an underscore.
                Dim fieldname As String = ClearStr(fieldIdentifier.Substring(fieldIdentifier.IndexOf("]") + 1))

                'get2 2nd string is a sequence number so you remember in which position the name of the field was listed on markerconfiguration
                ' DOME-4: FieldName must be something like 'idnumber' before replaceContextValues works
                Return $"{fieldname}_{referenceNumber}"

            ElseIf fieldIdentifier.StartsWith("MKR:") Then
                ' it's a marker field
                Return $"{GetMarkerName(fieldIdentifier)}_{GetMarkerFieldMethod(fieldIdentifier)}"

            Else
                'any ther field
                Return ClearStr(fieldIdentifier)
            End If
        End Function

        ''' <summary>
        ''' Uses the same suffix order as GetDBPreFilter; TEXT, VALUE and suffix-less identifiers
        ''' all yield VALUE.
        ''' </summary>
        Public Function GetMarkerFieldMethod(fieldIdentifier As String) As String
            If fieldIdentifier.EndsWith("DATE") Then
                Return "DATE"
            ElseIf fieldIdentifier.EndsWith("EXEC") Then
                Return "EXEC"
            ElseIf fieldIdentifier.EndsWith("COUNT") Then
                Return "COUNT"
            Else
                Return "VALUE"
            End If
        End Function

        ''' <summary>
        ''' Turns an identifier into a property-safe name: %, # and @ vanish, the separators : ;
        ''' &amp; - \ | / become underscores, spaces are dropped and accents removed. For example,
        ''' DATA:a-b c becomes DATA_a_bc.
        ''' </summary>
        Friend Function ClearStr(baseString As String) As String

            'removing %# and @
            baseString = System.Text.RegularExpressions.Regex.Replace(baseString, "[%#@]", String.Empty)
            'replacing : ; & - \ | / with _
            baseString = System.Text.RegularExpressions.Regex.Replace(baseString, "[:;&\-\\|\/]", "_")
            'removing spaces
            baseString = RemoveAccents(baseString.Replace(" ", String.Empty)).Trim()


            Return baseString

        End Function

        ''' <summary>
        ''' Formats a raw stored value for display in the current culture. A value that does not
        ''' parse for its format, or a format not handled here, falls through to
        ''' Constantes.EmptyDataValue. Number, String, Textarea and User are the exceptions, always
        ''' returning from their own branch.
        ''' </summary>
        Friend Function GetFormattedValue(valor As String, formato As TipoFormato) As String
            Select Case formato
                Case TipoFormato.Number
                    ' Zero and fractional numbers use the n format with decimals, because the
                    ' whole-number pattern below would print 0 as an empty string. Other whole
                    ' numbers get group separators and no decimals, for example 1234 as 1,234 in
                    ' an en-US culture.
                    If IsNumeric(valor) AndAlso (CDbl(valor) = 0 OrElse CDbl(valor) Mod 1 <> 0) Then
                        Return CDbl(valor).ToString("n")
                    End If
                    If IsNumeric(valor) Then
                        Return CDbl(valor).ToString("#,###,###,###")
                    Else
                        Return valor
                    End If

                Case TipoFormato.Currency
                    If IsNumeric(valor) Then
                        Return CDbl(valor).ToString("c")
                    End If

                Case TipoFormato.Date1
                    If IsDate(valor) Then
                        Return ToShortDate(CDate(valor))
                    End If

                Case TipoFormato.Date2
                    If IsDate(valor) Then
                        Return $"{ToShortDate(CDate(valor))} {CDate(valor).ToShortTimeString}"
                    End If

                Case TipoFormato.Decimal
                    If IsNumeric(valor) Then
                        ' The 00.00 pattern pads to two integer digits, so 5 shows as 05.00 and
                        ' 123.456 as 123.46.
                        Return CDbl(valor).ToString("00.00")
                    End If

                Case TipoFormato.Integer
                    If IsNumeric(valor) Then
                        ' CInt rounds half to even, so 2.5 shows as 2 and 3.5 as 4.
                        Return CInt(valor).ToString
                    End If
                Case TipoFormato.String

                    'return the string as it is
                    Return valor

                Case TipoFormato.Textarea
                    If Not String.IsNullOrWhiteSpace(valor) Then
                        ' Several values are stored joined by þ and shown separated by a semicolon
                        ' and a space.
                        Return valor.Replace("þ", $"; ")
                    Else
                        Return String.Empty
                    End If

                Case TipoFormato.User
                    If IsNumeric(valor) Then
                        ' A numeric value is a user id. An unknown id or a non-numeric value is
                        ' shown as N/A with the raw value in brackets.
                        Dim _user As IUserInfo = UserInfoManager.GetUser(CInt(valor))
                        If _user IsNot Nothing Then Return _user.FullName
                    End If
                    Return $"N/A [{valor}]"

            End Select

            Return Constantes.EmptyDataValue

        End Function

        ''' <summary>
        ''' Dynamic means the field has no marker-table column, so it has to be filtered, sorted or
        ''' loaded by a path other than the main query.
        ''' </summary>
        Friend Function IsDynamicField(fieldIdentifier As String, mainmarkerName As String) As Boolean
            Return String.IsNullOrWhiteSpace(GetDBFieldName(fieldIdentifier, mainmarkerName))

        End Function
        ''' <summary>
        ''' Marks every field of a non-main marker as dynamic and prefixes its FieldName with the
        ''' marker name and a pipe, for example ID_7|Valor; marker names compare case-insensitively
        ''' here. The prefix is added on every call, so a second call on the same configuration
        ''' prefixes again. The configuration must contain a marker field, or the main marker lookup
        ''' throws.
        ''' </summary>
        Friend Sub VerifyDynamicMarkers(ByRef markerConfig As Configuracao)

            'the real dynamic markers are fast marker joins and
            'we discover their names through the configured fields. If the first dimension of the array is the main marker name,
            'the marker is not dynamic.
            'We are verifying for the dynamic markers in order to run a fast marker join instead of deepload.
            Dim markerName As String = GetMarkerName(GetMainMarker(markerConfig).Identificador)
            For Each m In markerConfig.Campos
                If m.Identificador.StartsWith("MKR:") AndAlso Not GetMarkerName(m.Identificador).Equals(markerName, StringComparison.InvariantCultureIgnoreCase) Then
                    m.FieldName = $"{GetMarkerName(m.Identificador)}|{m.FieldName}"
                    m.IsDynamic = True
                End If
            Next

        End Sub
        ''' <summary>
        ''' Reads the globalization culture from the root web configuration on each call. An empty
        ''' setting falls back to pt-BR, and so does any error reading it, which also raises a
        ''' warning event.
        ''' </summary>
        Friend Function GetCulture() As CultureInfo
            Try
                Dim config As GlobalizationSection = WebConfigurationManager.OpenWebConfiguration("/").GetSection("system.web/globalization")
                If String.IsNullOrEmpty(config.Culture) Then
                    Return New CultureInfo("pt-BR")
                Else
                    Return New CultureInfo(config.Culture)
                End If

            Catch ex As Exception
                Events.Raise(EventTypes.Warning, "Workflow Culture", "Error retrieving current culture! Using default value (pt-BR)")
                Return New CultureInfo("pt-BR")
            End Try
        End Function

        ''' <summary>
        ''' Evaluates one filter condition in memory, for values loaded after the query. Checks run
        ''' in order: IN lists, booleans, numbers, dates, and finally strings. A type branch that
        ''' has no case for compareType falls through to the next branch. Any exception during
        ''' conversion yields False, as does an unknown compareType.
        ''' </summary>
        Friend Function CompareValues(baseValue As Object, operator1 As Object, operator2 As Object, compareType As String) As Boolean
            Try

                'Valores das propriedades- aproveitamos os operadores utilizados pelo sistema
                'EQUAL =
                'NOTEQUAL <>
                'GT >
                'GE >=
                'LT <
                'LE <=
                'BETWEEN

                ' For marker selection, operator1 might contain strings separated by semicolon
                If compareType.Equals("IN") OrElse compareType.Equals("NOTIN") Then
                    ' IN succeeds on the first semicolon-separated entry that equals the value
                    ' under these same rules, and NOTIN fails on it. So base 5 with operand 3;5 is
                    ' true for IN and false for NOTIN.
                    Dim _in = compareType.Equals("IN")
                    ' IN search with string operator
                    For Each s In CStr(operator1).Split(";"c)
                        If CompareValues(baseValue, s, Nothing, "EQUAL") Then Return _in
                    Next

                    Return Not _in
                End If

                ' if both base and operator are boolans => compare their equality
                If (compareType = "EQUAL" OrElse compareType = "NOTEQUAL") AndAlso
                    IsBooleanValue(baseValue) AndAlso IsBooleanValue(operator1) AndAlso
                    Not (IsNumeric(baseValue) AndAlso IsNumeric(operator1) AndAlso Not TypeOf baseValue Is Boolean AndAlso Not TypeOf operator1 Is Boolean) Then
                    ' IsBooleanValue accepts numbers from -1 to 1, so 0 equals False here. Two
                    ' plain numbers are compared as numbers below.
                    Return (CBool(baseValue) = CBool(operator1)) = (compareType = "EQUAL")
                End If

                ' condition 1. Both values are numbers: (N x N). Uses operator1 and operator2 if declared 
                If IsNumeric(baseValue) AndAlso IsNumeric(operator1) AndAlso
                    (String.IsNullOrWhiteSpace(operator2) OrElse IsNumeric(operator2)) Then

                    ' Two plain numbers such as 1 and 0 are compared here too, since the boolean
                    ' test above leaves them to this branch. A missing operator2 leaves n3 at 0,
                    ' so a numeric BETWEEN without an upper bound only matches when n2 <= n1 <= 0.
                    Dim n1 = CDbl(baseValue)
                    Dim n2 = CDbl(operator1)
                    Dim n3 As Double
                    If Not String.IsNullOrWhiteSpace(operator2) Then n3 = CDbl(operator2)
                    Select Case compareType
                        Case "EQUAL"
                            Return n1 = n2
                        Case "NOTEQUAL"
                            Return n1 <> n2
                        Case "GT"
                            Return n1 > n2
                        Case "GE"
                            Return n1 >= n2
                        Case "LT"
                            Return n1 < n2
                        Case "LE"
                            Return n1 <= n2
                        Case "BETWEEN"
                            Return n1 >= n2 AndAlso n1 <= n3
                    End Select
                End If

                ' condition 2. Both values are dates: (Date1 x Date2). Uses operator1 and operator2 if declared
                If IsDate(baseValue) AndAlso IsDate(operator1) AndAlso
                    (String.IsNullOrWhiteSpace(operator2) OrElse IsDate(operator2)) Then

                    ' Reached when the numeric branch did not return. Without operator2, n3 keeps
                    ' Date's default, the minimum date, so a BETWEEN without an upper bound
                    ' matches only that minimum date.
                    Dim n1 = CDate(baseValue)
                    Dim n2 = CDate(operator1)
                    Dim n3 As Date
                    If Not String.IsNullOrWhiteSpace(operator2) Then n3 = CDate(operator2)

                    Select Case compareType
                        Case "EQUAL"
                            Return Date.Compare(n1, n2) = 0
                        Case "NOTEQUAL"
                            Return Date.Compare(n1, n2) <> 0
                        Case "GT"
                            Return Date.Compare(n1, n2) > 0
                        Case "GE"
                            Return Date.Compare(n1, n2) >= 0
                        Case "LT"
                            Return Date.Compare(n1, n2) < 0
                        Case "LE"
                            Return Date.Compare(n1, n2) <= 0
                        Case "BETWEEN"
                            Return Date.Compare(n1, n2) >= 0 AndAlso Date.Compare(n1, n3) <= 0
                    End Select
                End If

                'condition 3. Any other type or comparison. Uses string comparison.
                Dim s1 = CStr(baseValue)
                ' EQUAL and NOTEQUAL here ignore case, so Abc equals ABC; the ordering operators
                ' apply VB string comparison to the raw text.
                Dim s2 = CStr(operator1)
                Dim s3 = CStr(operator2)

                Select Case compareType
                    Case "EQUAL"
                        Return s1.Equals(s2, StringComparison.InvariantCultureIgnoreCase)
                    Case "NOTEQUAL"
                        Return Not s1.Equals(s2, StringComparison.InvariantCultureIgnoreCase)
                    Case "GT"
                        Return s1 > s2
                    Case "GE"
                        Return s1 >= s2
                    Case "LT"
                        Return s1 < s2
                    Case "LE"
                        Return s1 <= s2
                    Case "BETWEEN"
                        Return s1 >= s2 AndAlso s1 <= s3
                End Select

                Return False
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Accepts true or false in any case, or a number that CInt rounds into -1..1, so 1.4
        ''' counts and 2 does not; -1 is included because it is the integer value of True. Nothing
        ''' is never boolean.
        ''' </summary>
        Public Function IsBooleanValue(parameter As Object) As Boolean
            ' shortcut check for bool or number
            If parameter Is Nothing Then Return False
            If parameter.ToString().ToLower() = "true" OrElse parameter.ToString().ToLower() = "false" Then Return True
            If IsNumeric(parameter) Then Return CInt(parameter) >= -1 AndAlso CInt(parameter) <= 1
            Return False
        End Function

        ''' <summary>
        ''' Checks if data is sensitive grouped by SensibleDataSource.
        ''' </summary>
        ''' <param name="identifier">Field identifier</param>
        ''' <returns>True if it is sensitive data, otherwise False.</returns>
        Friend Function IsSensibleDataSource(identifier As String) As Boolean
            ' Stops at the first source that claims the identifier; with no sources registered the
            ' result is False.
            For Each src In SensibleDataSources.GetSources()
                If src.IsSensibleData(identifier) Then
                    Return True
                End If
            Next
            Return False
        End Function

    End Module
End Namespace
