' Helpers for work-area listings of Listagem.Item: GetDecisoes builds an Id-to-name map of an
' etapa's decisions, SortList and ApplyFilters reorder and narrow a caller's item list, and
' GetPropertyValue reads a property by name through reflection. Sort and filter field names arrive
' as text and are spliced into System.Linq.Dynamic.Core expressions, so both methods pass each
' name through IsItemMember first and throw ArgumentException for names Listagem.Item lacks.
' ApplyFilters runs the field filter, then the marker filter, then, when the deep search setting
' is on, the free-text search, each replacing the list with the items that pass.
Imports System.Linq.Dynamic.Core
Imports System.Reflection
Imports System.Text
Imports DrataVia.DataMapper
Imports DrataVia.Library
Imports DrataVia.ValdaRex.Management
Imports DrataVia.WFWorkflow.Objects

Namespace Tools


    Module Listagens

        ''' <summary>
        ''' Recupera a lista de Decisões utilizada na criação das Views
        ''' </summary>
        ''' <param name="etapaProcessoId">Identificador da etapa</param>
        ''' <returns>Dicionario de Decisões</returns>
        Public Function GetDecisoes(ByVal etapaProcessoId As Integer) As Dictionary(Of Integer, String)
            Dim dict As New Dictionary(Of Integer, String)
            Dim decisoes As IEnumerable(Of WFWorkflow.Objects.Decisao) = Decisao.List(etapaProcessoId)
            For i As Integer = 0 To decisoes.Count - 1
                ' Each decision Id becomes a key, so two decisions with the same Id make
                ' Dictionary.Add throw ArgumentException.
                dict.Add(decisoes(i).Id, decisoes(i).Nome)
            Next
            Return dict
        End Function

        Public Function GetPropertyValue(ByVal obj As Object, ByVal name As String) As Object
            ' The null-conditional guards only obj: a Nothing obj gives Nothing, but a name with
            ' no matching public property (the lookup is case-sensitive) makes GetProperty return
            ' Nothing, and the GetValue call then throws NullReferenceException.
            Return obj?.GetType.GetProperty(name).GetValue(obj, Nothing)
        End Function

        ''' <summary>
        ''' Orders the list in place with a Dynamic LINQ ordering string built from entries of the
        ''' form "Field" or "Field:DESC". The default keys are appended after the caller's, and they
        ''' are also added to the caller's list object; UserPriority is added only when
        ''' useUserPriority is True. Example with True: {"NomeItem:DESC"} becomes "NomeItem
        ''' DESC, UserPriority DESC, PrioridadeInt DESC, StartDate ASC, StepStart ASC".
        ''' </summary>
        Public Sub SortList(ByRef itemsList As List(Of Listagem.Item), sortFields As List(Of String), useUserPriority As Boolean)
            Dim sb As New StringBuilder()
            Dim comma As String = String.Empty
            If sortFields Is Nothing Then
                sortFields = New List(Of String)
            End If
            If useUserPriority AndAlso Not sortFields.Contains("UserPriority") Then
                sortFields.Add("UserPriority:DESC")
            End If
            If Not sortFields.Contains("PrioridadeInt") Then
                sortFields.Add("PrioridadeInt:DESC")
            End If
            If Not sortFields.Contains("StartDate") Then
                sortFields.Add("StartDate")
            End If
            If Not sortFields.Contains("StepStart") Then
                sortFields.Add("StepStart")
            End If
            If sortFields IsNot Nothing AndAlso sortFields.Count > 0 Then
                For Each sortField As String In sortFields
                    Dim sortParameter As String = sortField
                    Dim sortWay As String = " ASC"
                    ' Only the text before the first colon is the field name; any suffix other
                    ' than exactly ":DESC", such as "Nome:desc" or "Nome:ASC", leaves the
                    ' direction ascending.
                    If sortField.Contains(":") Then
                        sortParameter = sortField.Split(":")(0)
                    End If
                    sortParameter = If(sortParameter, String.Empty).Trim()
                    ' The name is checked before it is spliced into the ordering string, so text
                    ' that is not a public instance property or field of Listagem.Item, matched
                    ' ignoring case, stops the sort with ArgumentException instead of reaching
                    ' Dynamic LINQ.
                    If Not IsItemMember(sortParameter) Then
                        Throw New ArgumentException($"Unknown sort field '{sortParameter}'.", NameOf(sortFields))
                    End If
                    If sortField.EndsWith(":DESC") Then
                        sortWay = " DESC"
                    End If
                    ' comma is empty for the first entry and ", " afterwards, so the entries are
                    ' joined with no leading separator.
                    sb.Append(comma)
                    sb.Append(sortParameter)
                    sb.Append(sortWay)
                    comma = ", "
                Next
            End If
            ' ToArray runs the query before Clear; because the query reads from itemsList itself,
            ' clearing first would leave nothing to sort. Refilling the same list keeps the
            ' caller's instance, so other references to it see the new order.
            Dim itemsArray = itemsList.Select(Function(i) i).AsQueryable.OrderBy(sb.ToString).ToArray
            itemsList.Clear()
            itemsList.AddRange(itemsArray)
        End Sub

        Friend Sub ApplyFilters(ByRef itemsList As List(Of Listagem.Item), parameters As WFWorkflow.Objects.AreadeTrabalho.ListParameters)
            ' With no FilterFields both the field and marker filters are skipped, but the deep
            ' search below still runs.
            If parameters.FilterFields IsNot Nothing Then
                If parameters.FilterFields.ContainsKey("FIELD") Then
                    Dim filter As String = parameters.FilterFields("FIELD")
                    ' FIELD holds a field name and a value joined by þ, e.g. "Param1þABC"; only
                    ' the parts before and after the first þ are used, so anything after a second
                    ' þ is ignored.
                    If Not String.IsNullOrWhiteSpace(filter) AndAlso filter.Contains("þ") Then
                        Dim key = filter.Split("þ")(0)
                        Dim value = filter.Split("þ")(1)

                        'Convert NomeEtapa with Id to EtapaId
                        If key = "NomeEtapa" AndAlso IsNumeric(value) Then
                            ' With "NomeEtapaþ12" the filter becomes EtapaId compared with "12".
                            key = "EtapaId"
                        End If

                        key = If(key, String.Empty).Trim()
                        If Not IsItemMember(key) Then
                            Throw New ArgumentException($"Unknown filter field '{key}'.", NameOf(parameters))
                        End If

                        If String.IsNullOrWhiteSpace(value) Then
                            ' A blank value, as in "Param1þ", keeps only items whose field is null
                            ' or whitespace.
                            itemsList = itemsList.AsQueryable.Where(String.Format("String.IsNullOrWhiteSpace({0})", key, value)).ToList
                        Else
                            ' The value goes in as parameter @0 and is compared with the field's
                            ' ToString() text, so the match is exact on the string form: EtapaId
                            ' 12 matches "12" but not "012".
                            itemsList = itemsList.AsQueryable.Where($"{key}.ToString()=@0", value).ToList
                        End If

                    End If
                End If
                If Domain.Listagens.WorkArea.HasMakerFilters(parameters) Then
                    Dim items As IEnumerable(Of Listagem.Item)
                    ' A non-empty MARKER keeps items whose MarkerValue equals it ignoring case; an
                    ' empty one keeps only items with no marker.
                    If Not String.IsNullOrWhiteSpace(parameters.FilterFields("MARKER")) Then
                        items = (From i In itemsList.Where(Function(i) Not String.IsNullOrWhiteSpace(i.MarkerValue) AndAlso i.MarkerValue.Equals(parameters.FilterFields("MARKER"), StringComparison.InvariantCultureIgnoreCase))
                                 Select i)
                    Else
                        items = (From i In itemsList.Where(Function(i) String.IsNullOrWhiteSpace(i.MarkerValue))
                                 Select i)
                    End If
                    If items Is Nothing Then
                        itemsList = New List(Of Listagem.Item)
                    Else
                        itemsList = items.ToList
                    End If
                End If
            End If

            ' Free-text search runs only when the Lorvavex.EnableDeepSearch setting is True,
            ' defaulting to False when unset.
            If Library.Settings.GetSetting(Of Boolean)("Lorvavex.EnableDeepSearch", False) Then
                If Not String.IsNullOrWhiteSpace(parameters.SearchText) Then
                    SearchText(itemsList, parameters.SearchText)
                End If
            End If

        End Sub

        Private Sub SearchText(ByRef itemsList As List(Of Listagem.Item), searchText As String)
            ' Numeric text that parses as an Integer also matches the four Id columns exactly,
            ' while NomeItem and the Param columns are still matched by substring.
            If IsNumeric(searchText) Then
                Dim itemId As Integer = 0
                ' IsNumeric also accepts text such as "1.5" that Integer.TryParse rejects; isId is
                ' then False and only the substring tests can match.
                Dim isId As Boolean = Integer.TryParse(searchText, itemId)
                itemsList = (From i In itemsList
                             Where (isId AndAlso (i.IdProcesso = itemId Or
                             i.ItemId = itemId Or
                             i.ItemOrigem = itemId Or
                             i.ItemWorkflowId = itemId)) Or
                             ContainsText(i.NomeItem, searchText) Or
                             ContainsText(i.Param1, searchText) Or
                             ContainsText(i.Param2, searchText) Or
                             ContainsText(i.Param3, searchText) Or
                             ContainsText(i.Param4, searchText) Or
                             ContainsText(i.Param5, searchText) Or
                             ContainsText(i.Param6, searchText) Or
                             ContainsText(i.Param7, searchText) Or
                             ContainsText(i.Param8, searchText) Or
                             ContainsText(i.Param9, searchText) Or
                             ContainsText(i.Param10, searchText)).ToList

            Else
                ' Lowercasing here pairs with ContainsText, which lowercases only the item text,
                ' so the match ignores case: "REV" finds a NomeEtapa of "Revisão".
                searchText = searchText.ToLower
                ' Text that is not numeric is searched in more columns than numeric text, adding
                ' the creator, stage and process managers, status, stage name and process name.
                itemsList = (From i In itemsList
                             Where ContainsText(i.Gerador, searchText) Or
                             ContainsText(i.GestoresEtapa, searchText) Or
                             ContainsText(i.GestoresProcesso, searchText) Or
                             ContainsText(i.ItemStatus, searchText) Or
                             ContainsText(i.NomeEtapa, searchText) Or
                             ContainsText(i.NomeItem, searchText) Or
                             ContainsText(i.NomeProcesso, searchText) Or
                             ContainsText(i.Param1, searchText) Or
                             ContainsText(i.Param2, searchText) Or
                             ContainsText(i.Param3, searchText) Or
                             ContainsText(i.Param4, searchText) Or
                             ContainsText(i.Param5, searchText) Or
                             ContainsText(i.Param6, searchText) Or
                             ContainsText(i.Param7, searchText) Or
                             ContainsText(i.Param8, searchText) Or
                             ContainsText(i.Param9, searchText) Or
                             ContainsText(i.Param10, searchText)).ToList
            End If
        End Sub

        Private Function IsItemMember(name As String) As Boolean
            If String.IsNullOrWhiteSpace(name) Then
                Return False
            End If
            ' The lookup ignores case, so "nomeitem" passes for NomeItem; blank names return False
            ' above, which makes both callers throw.
            Return GetType(Listagem.Item).GetMember(name, MemberTypes.Property Or MemberTypes.Field, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase).Length > 0
        End Function

        ''' <summary>
        ''' Only itemText is lowercased here, so callers must pass searchText already in lowercase.
        ''' Blank item text never matches, while blank search text matches any non-blank item.
        ''' </summary>
        Private Function ContainsText(itemText As String, searchText As String) As Boolean
            If String.IsNullOrWhiteSpace(itemText) Then
                Return False
            End If
            If String.IsNullOrWhiteSpace(searchText) Then
                Return True
            End If
            Return itemText.ToLower.Contains(searchText)
        End Function

    End Module

End Namespace
