' A non-interactive workflow rule step: each activity stores rules that pair a condition text with
' an exit id, and running the step selects every exit whose condition holds for the current item.
' DeleteItem, RecuperaConfig and GravaConfig manage the stored rules, and GravaConfig rebuilds
' them from the serialized text that RecuperaConfig produces. At run time ExecMethod stores the
' item in a field, ExecuteRules reads that field and fills the saidas list, and the list is handed
' back through ExecParams. AvaliaCondicao parses a condition into term-operator-term triples
' joined by AND/OR, and sends multi-value terms to TrataMultiplosValores and single values to
' TestaOperacao.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Tabelas
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Services.Processo
Imports DrataVia.WFWorkflow.Modules.Domain
Imports DrataVia.WFWorkflow.Services
Imports Telerik.Web.UI
Imports DrataVia.Monitoring
Imports DrataVia.WFWorkflow.Services.UI
Imports System.Text

Namespace WFWorkflow.Modules.UI
    Public Class Regra1
        Inherits LorvavexComponentFactory
        Implements IWFLModule, IWFLBlindExec
        ''' <summary>
        ''' Exit ids collected by ExecuteRules; ExecMethod assigns this same list object to
        ''' ExecParams.Saidas.
        ''' </summary>
        Private saidas As New List(Of Integer)
        ''' <summary>
        ''' Set by ExecMethod before ExecuteRules runs; AvaliaCondicao and the field lookups read
        ''' the item data from here.
        ''' </summary>
        Private itemParams As ItemParametro
        Public ReadOnly Property IsInteractive() As Boolean Implements IWFLModule.IsInteractive
            Get
                Return False
            End Get
        End Property
        Public ReadOnly Property ModuleGuid() As String Implements IWFLModule.ModuleGuid
            Get
                Return "C4698902-BFFE-45d2-8E0C-F18DC716F2DB"
            End Get
        End Property
        ''' <summary>
        ''' Reports success without doing any work; the rule evaluation happens in ExecMethod.
        ''' </summary>
        Public Function BlindExecute(AtividadeId As Integer) As Boolean Implements IWFLBlindExec.BlindExecute
            Return True
        End Function
        Public Function DeleteItem(AtividadeId As Integer) As Boolean Implements IWFLModule.DeleteItem
            ' Each stored rule of the activity is deleted by its exit id, not by its activity id.
            Dim lista = DrataVia.WFWorkflow.Modules.Domain.Regra.List(AtividadeId)
            For index = 0 To lista.Count - 1
                DrataVia.WFWorkflow.Modules.Domain.Regra.Delete(lista(index).AtividadeSaidaId)
            Next
            Return True
        End Function
        Public Function RecuperaConfig(ByVal AtividadeId As Integer) As String Implements IWFLModule.RecuperaConfig
            Dim lista = DrataVia.WFWorkflow.Modules.Domain.Regra.List(AtividadeId)
            ' Copied into a typed List so the serialized text has the same type that GravaConfig
            ' deserializes.
            Dim listaAtualizada As New List(Of DrataVia.WFWorkflow.Modules.Objects.Regra)
            For index = 0 To lista.Count - 1
                listaAtualizada.Add(lista(index))
            Next
            Return Library.Objects.ConvertObjectToString(listaAtualizada)
        End Function

        Public Function RelatedItems(atividadeId As Integer) As IEnumerable(Of RelatedItemsInfo) Implements IWFLModule.RelatedItems
            Return Nothing

        End Function
        Public Sub GravaConfig(importIdentifier As String, ByVal processoId As Integer, ByVal atividadeId As Integer, ByVal configuracao As String, ByVal updateValue As Boolean) Implements IWFLModule.GravaConfig
            ' On update the activity's existing rules are removed first, so the imported set
            ' replaces them instead of being added to them.
            If updateValue Then
                DeleteItem(atividadeId)
            End If
            Dim itensAtualizar = DirectCast(Library.Objects.GetObjectFromString(GetType(List(Of DrataVia.WFWorkflow.Modules.Objects.Regra)), configuracao), List(Of DrataVia.WFWorkflow.Modules.Objects.Regra))
            For index = 0 To itensAtualizar.Count - 1
                itensAtualizar(index).AtividadeId = atividadeId
                ' Exit ids and the activity ids inside the condition text are remapped through the
                ' import identifier before saving, so the rule points at the imported process's
                ' exits and activities.
                itensAtualizar(index).AtividadeSaidaId = Import.GetMappedValue(importIdentifier, Importacao.TipoMapeamento.Saidas, itensAtualizar(index).AtividadeSaidaId)

                itensAtualizar(index).Condicao = Import.ReplaceActivityIds(importIdentifier, itensAtualizar(index).Condicao)
                DrataVia.WFWorkflow.Modules.Domain.Regra.Create(itensAtualizar(index))
            Next
        End Sub

        Public Event ReturnItem As IWFLModule.ReturnItemEventHandler Implements IWFLModule.ReturnItem
        Public Sub Initialize(ByVal Item As ItemParametro, ByVal ParamId As Integer) Implements IWFLModule.Initialize
        End Sub
        Public Function ExecMethod(ByRef ExecParams As ExecParametros) As RetornoAtividade Implements IWFLBlindExec.ExecMethod
            Try
                ' Must be assigned before ExecuteRules, which reads it for every condition.
                itemParams = ExecParams.ItemInfo
                ExecuteRules()
                ExecParams.Saidas = saidas

                Return RetornoAtividade.SUCESSO
            Catch ex As Exception
                ' Any failure, including the "no exit" exception from ExecuteRules, is logged with
                ' the item's identifiers, and ERRO is returned instead of rethrowing.
                Dim mensagem As New StringBuilder
                mensagem.AppendLine("WFWorkflow File Module Error")
                mensagem.AppendFormat("ItemName : {0} ", ExecParams.ItemInfo.ItemProcesso.Item.Nome)
                mensagem.AppendFormat("ItemWorkflowID : {0} ", ExecParams.ItemInfo.ItemProcesso.Item.Id)
                mensagem.AppendFormat("ItemProcessoID : {0} ", ExecParams.ItemInfo.ItemProcesso.Id)
                mensagem.AppendFormat("CounterID : {0} ", ExecParams.ItemInfo.ItemProcesso.CounterId)
                mensagem.AppendLine("")
                mensagem.AppendLine(ex.ToString)
                Monitoring.Events.Raise(EventTypes.Error, "WFWorkflow Rule Module", mensagem.ToString, EventCodes.UnhandledException, Nothing)

                Return RetornoAtividade.ERRO
            End Try

        End Function
        Private Sub ExecuteRules()
            Dim regras = DrataVia.WFWorkflow.Modules.Domain.Regra.List(itemParams.AtividadeId)
            ' Rules are evaluated in stored order, and every rule whose condition holds adds its
            ' exit, so one item can leave through several exits.
            For Each regra In regras
                If AvaliaCondicao(regra.Condicao) Then saidas.Add(regra.AtividadeSaidaId)
            Next
            If saidas.Count = 0 Then
                'nenhuma regra produziu saída, usa a saída "else"
                Dim saida = Configuration.Atividade.ListSaidas(itemParams.AtividadeId).Where(Function(s) s.Valor.ToLower = "else" OrElse s.Valor.ToLower = "[else]").Select(Function(s) s).FirstOrDefault
                If saida IsNot Nothing Then saidas.Add(saida.Id)

                If saidas.Count = 0 Then
                    Dim conf = Configuration.Atividade.GetInfo(itemParams.AtividadeId)
                    Throw New Exception(String.Format("The rule {0} [{1}] has not produced any exit !", conf.Nome, itemParams.AtividadeId))
                End If
            End If
        End Sub
        Private Function AvaliaCondicao(ByVal Condicao As String) As Boolean
            ' Spaces next to braces become µ and the text is split on µ. For example, "{A} = {B}
            ' AND {C} > {D}" gives tokens {A}, =, {B}, AND, {C}, >, {D}.
            Condicao = Condicao.Replace("} ", "}µ").Replace(" {", "µ{")
            Dim condicoes As String() = Condicao.Split(New Char() {CChar("µ")})
            ' Fewer than three tokens cannot form a term-operator-term triple, so the condition is
            ' false.
            If UBound(condicoes) < 2 Then
                Return False
            Else
                Dim x = 0
                Dim Termo1 As Object
                Dim Termo2 As Object
                Dim Operador As String
                Dim result As Boolean?
                Dim resultParcial As Boolean?
                Dim resultCondicao As Boolean
                Dim opPasso As String = ""
                Do While x < UBound(condicoes)
                    ' AND/OR folds the pending partial result into result using the previous
                    ' connector, then remembers the new one. Evaluation runs strictly left to
                    ' right with no precedence, so A OR B AND C is (A OR B) AND C.
                    If condicoes(0 + x).ToUpper = "AND" Or condicoes(0 + x).ToUpper = "OR" Then
                        If opPasso = "AND" Then
                            result = result.Value And resultParcial.Value
                        ElseIf opPasso = "OR" Then
                            result = result.Value Or resultParcial.Value
                        End If
                        opPasso = condicoes(0 + x).ToUpper
                        x = x + 1
                    ElseIf condicoes(0 + x) <> "" Then
                        ' Each side is first looked up as item data, and the dynamic field
                        ' resolution is used only when that lookup comes back blank.
                        Dim campo1Original = Library.Text.GetEnclosedContent(condicoes(0 + x), "{", "}", 0, False)
                        Dim campo2Original = Library.Text.GetEnclosedContent(condicoes(2 + x), "{", "}", 0, False)
                        Termo1 = Services.Tools.GetDataValue(itemParams, campo1Original)
                        If String.IsNullOrWhiteSpace(Termo1.ToString) Then
                            Termo1 = Services.Tools.TrataCamposDinamicos(campo1Original, itemParams)
                        End If
                        Operador = condicoes(1 + x)
                        Termo2 = Services.Tools.GetDataValue(itemParams, campo2Original)
                        If String.IsNullOrWhiteSpace(Termo2.ToString) Then
                            Termo2 = Services.Tools.TrataCamposDinamicos(campo2Original, itemParams)
                        End If
                        ' Semicolons mark multi-value fields; they become þ so that any list value
                        ' is routed to TrataMultiplosValores and split there.
                        If Termo1 IsNot Nothing Then Termo1 = Termo1.ToString.Replace(";", "þ")
                        If Termo2 IsNot Nothing Then Termo2 = Termo2.ToString.Replace(";", "þ")

                        ' With %%EMPTY%% on either side, "=" holds when the other term is blank,
                        ' and any other operator holds when the other term is not blank.
                        If campo1Original.ToUpper = "%%EMPTY%%" OrElse campo2Original.ToUpper = "%%EMPTY%%" Then 'testa se algum dos termos é vazio
                            resultCondicao = False
                            If (campo1Original.ToUpper = "%%EMPTY%%" AndAlso Operador = "=" AndAlso String.IsNullOrWhiteSpace(Termo2)) _
                                OrElse (campo2Original.ToUpper = "%%EMPTY%%" AndAlso Operador = "=" AndAlso String.IsNullOrWhiteSpace(Termo1)) _
                                OrElse (campo1Original.ToUpper = "%%EMPTY%%" AndAlso Operador <> "=" AndAlso Not String.IsNullOrWhiteSpace(Termo2)) _
                                OrElse (campo2Original.ToUpper = "%%EMPTY%%" AndAlso Operador <> "=" AndAlso Not String.IsNullOrWhiteSpace(Termo1)) Then
                                resultCondicao = True
                            End If
                        ElseIf Termo1.ToString.IndexOf("þ") <> -1 OrElse Termo2.ToString.IndexOf("þ") <> -1 OrElse Operador = "%%SAMESEL%%" Then
                            resultCondicao = TrataMultiplosValores(Termo1, Termo2, Operador)
                        Else
                            resultCondicao = TestaOperacao(Termo1, Termo2, Operador)
                        End If

                        ' The first comparison initializes result; later comparisons wait in
                        ' resultParcial until the next AND/OR or the final combine below.
                        If result.HasValue Then resultParcial = resultCondicao Else result = resultCondicao

                        ' Skips the whole triple that was just evaluated.
                        x = x + 3
                    Else
                        ' Empty tokens, such as those left by doubled separators, are skipped one
                        ' at a time.
                        x = x + 1
                    End If
                Loop
                ' Folds in the last partial result, because no AND/OR token follows the final
                ' triple.
                If opPasso <> "" Then
                    If opPasso = "AND" Then
                        result = result.Value And resultParcial.Value
                    ElseIf opPasso = "OR" Then
                        result = result.Value Or resultParcial.Value
                    End If
                End If
                Return result.Value
            End If

        End Function
        ''' <summary>
        ''' For %%SAMESEL%%, both sides must hold the same values with the same counts in any order.
        ''' Each value of the first side removes one matching entry from the second, and the second
        ''' must then be empty. For example, "a;b" against "b;a" is true, and "a;a" against "a" is
        ''' false. Other operators are true when any pair of non-empty values satisfies
        ''' TestaOperacao.
        ''' </summary>
        Private Function TrataMultiplosValores(ByVal Termo1 As Object, ByVal Termo2 As Object, ByVal Operador As String) As Boolean
            Dim Valores1 As New System.Collections.ArrayList
            Dim Valores2 As New System.Collections.ArrayList
            Valores1.AddRange(Termo1.ToString.Split(New Char() {CChar("þ")}))
            Valores2.AddRange(Termo2.ToString.Split(New Char() {CChar("þ")}))
            If Operador = "%%SAMESEL%%" Then
                For Each val1 In Valores1
                    ' ArrayList.Contains uses exact string equality here, so value matching is
                    ' case-sensitive, unlike TestaOperacao.
                    If Not Valores2.Contains(val1) Then Return False
                    Valores2.Remove(val1)
                Next
                If Valores2.Count = 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                For y = 0 To Valores1.Count - 1
                    For x = 0 To Valores2.Count - 1
                        If Not String.IsNullOrEmpty(Valores1(y)) AndAlso Not String.IsNullOrEmpty(Valores2(x)) Then
                            If TestaOperacao(Valores1(y), Valores2(x), Operador) Then Return True
                        End If
                    Next
                Next
            End If
            Return False
        End Function
        ''' <summary>
        ''' Both terms are compared as numbers if both are numeric, otherwise as dates if both are
        ''' dates, otherwise as lowercase strings. For example, "10" &gt; "9" is true numerically
        ''' but would be false as text. An operator that is not listed falls through to False.
        ''' </summary>
        Private Function TestaOperacao(ByVal Termo1 As Object, ByVal Termo2 As Object, ByVal Operador As String) As Boolean
            If Termo1 Is Nothing OrElse Termo2 Is Nothing Then Return False
            Dim Comparar1, Comparar2 As IComparable
            If IsNumeric(Termo1.ToString.Trim) AndAlso IsNumeric(Termo2.ToString.Trim) Then
                Comparar1 = CDbl(Termo1)
                Comparar2 = CDbl(Termo2)
            ElseIf IsDate(Termo1.ToString.Trim) AndAlso IsDate(Termo2.ToString.Trim) Then
                Comparar1 = CDate(Termo1)
                Comparar2 = CDate(Termo2)
            Else
                Comparar1 = CStr(Termo1).ToLower
                Comparar2 = CStr(Termo2).ToLower
            End If
            ' A negative, zero or positive CompareTo result maps onto the operators below.
            Dim result As Integer = Comparar1.CompareTo(Comparar2)
            Select Case Operador
                Case "<" : If Not (result < 0) Then GoTo Falso
                    Return True
                Case ">" : If Not (result > 0) Then GoTo Falso
                    Return True
                Case "<=" : If Not (result <= 0) Then GoTo Falso
                    Return True
                Case ">=" : If Not (result >= 0) Then GoTo Falso
                    Return True
                Case "=" : If Not (result = 0) Then GoTo Falso
                    Return True
                ' "<>" returns True on any nonzero comparison result and otherwise falls through
                ' to False.
                Case "<>" : If Not (result = 0) Then Return True
            End Select
Falso:
            Return False
        End Function

    End Class

End Namespace
