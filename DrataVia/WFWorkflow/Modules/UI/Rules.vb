' Parses rule expressions used by workflow conditions, rebuilds them, and renders them as readable
' text. In these expressions each operand sits in braces and conditions are joined by bare
' "and"/"or" words, as in "{a.b} = {x} and {c} <> {%%EMPTY%%}". GetConditions splits such a string
' into ordered RuleCondition objects, and GetRuleExpression writes them back out. VerifyParts
' folds the raw parsed form into the special comparisons %%EMPTY%%, %%NOTEMPTY%%, TRUE and FALSE,
' which GetRuleExpression expands again, so parse and rebuild only round-trip with VerifyParts
' between them. GetRuleExpressionText chains parsing, normalizing and the glossary lookups of the
' other helpers into one sentence.
Imports System.Text
Imports DrataVia.Library.ContextManagement
Imports DrataVia.WFWorkflow.Modules.Domain
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services

Namespace WFWorkflow.Modules.UI
Public Module Rules

#Region " Rule Conditions "

    ''' <summary>
    ''' Returns Nothing for blank input or for text without braces; otherwise returns at least one
    ''' condition, even when only Part1 was found.
    ''' </summary>
    Public Function GetConditions(ruleExpression As String) As IList(Of RuleCondition)
        If String.IsNullOrWhiteSpace(ruleExpression) Then Return Nothing

        ' Both braces become the same separator (character 181), so operands land at odd indexes
        ' and the text between them at even ones; that character inside the input would also
        ' split. Example: "{a} = {1} and {b} <> {2}" gives "", "a", " = ", "1", " and ", "b", " <>
        ' ", "2", "".
        Dim ruleParts As String() = ruleExpression.Replace("{", ChrW(181)).Replace("}", ChrW(181)).Split(ChrW(181))
        ' Fewer than three pieces means no brace pair was present.
        If UBound(ruleParts) < 2 Then Return Nothing

        Dim rulesList As New List(Of RuleCondition)
        Dim conditionInfo As New RuleCondition
        conditionInfo.Order = 1
        Dim currentPart As String = "part1"

        For i As Integer = 0 To UBound(ruleParts)
            If Not String.IsNullOrWhiteSpace(ruleParts(i)) Then
                Dim part As String = ruleParts(i).Trim
                ' A logic word closes the current condition and starts the next one, which stores
                ' the word in lowercase and takes the next Order, so Order runs 1, 2, 3 in text
                ' order; the match ignores case.
                If part.ToLower = "and" Or part.ToLower = "or" Then
                    Dim conditionOrder As Integer = conditionInfo.Order + 1
                    rulesList.Add(conditionInfo)
                    conditionInfo = New RuleCondition
                    conditionInfo.LogicOperator = part.ToLower
                    conditionInfo.Order = conditionOrder
                    currentPart = "part1"
                    Continue For
                ElseIf currentPart = "part1" Then
                    ' Non-blank pieces fill Part1, Comparison and Part2 in turn; blank pieces,
                    ' such as the gap between adjacent braces, are skipped.
                    conditionInfo.Part1 = part
                    currentPart = "comparison"
                    Continue For
                ElseIf currentPart = "comparison" Then
                    conditionInfo.Comparison = part
                    currentPart = "part2"
                    Continue For
                ElseIf currentPart = "part2" Then
                    ' The state stays on part2, so any further pieces before the next logic word
                    ' overwrite Part2.
                    conditionInfo.Part2 = part
                    Continue For
                End If
            End If
        Next

        ' The last condition has no trailing logic word, so it is added here.
        rulesList.Add(conditionInfo)
        Return rulesList
    End Function

    ''' <summary>
    ''' Conditions with both Part1 and Part2 blank are skipped. The first written condition's
    ''' LogicOperator is never emitted, because an operator is only written once the builder already
    ''' holds text.
    ''' </summary>
    Public Function GetRuleExpression(ruleConditions As IEnumerable(Of RuleCondition)) As String
        Dim ruleBuilder As New StringBuilder

        ' Loop to validate each RuleCondition in the collection
        For Each conditionInfo As RuleCondition In ruleConditions
            ' verify if the parts were filled (in case of '=] or '!=' comparisons the Part2 is optional):
            If Not String.IsNullOrWhiteSpace(conditionInfo.Part1) OrElse Not String.IsNullOrWhiteSpace(conditionInfo.Part2) Then

                ' Append 'and'/'or' for the start of the condition (if exists)
                If ruleBuilder.Length > 0 Then
                    ruleBuilder.AppendFormat(" {0} ", conditionInfo.LogicOperator)
                End If

                'The first part of the rule condition contains the retrieve instruction: <datacontract>.<field>
                ruleBuilder.AppendFormat("{{{0}}}", conditionInfo.Part1)

                ' Comparison part (the third part not always provided for '=] and '!=' tests)
                If conditionInfo.Comparison = "%%EMPTY%%" Then
                    ' Special comparisons set by VerifyParts are expanded back to brace form. For
                    ' example, %%NOTEMPTY%% with Part1 "a.b" gives "{a.b} <> {%%EMPTY%%}", which
                    ' GetConditions reads back as "<>" with Part2 "%%EMPTY%%".
                    ruleBuilder.Append(" = {%%EMPTY%%}")
                ElseIf conditionInfo.Comparison = "%%NOTEMPTY%%" Then
                    ruleBuilder.Append(" <> {%%EMPTY%%}")
                ElseIf conditionInfo.Comparison = "TRUE" Then
                    ruleBuilder.Append(" = {TRUE}")
                ElseIf conditionInfo.Comparison = "FALSE" Then
                    ruleBuilder.Append(" = {FALSE}")
                Else
                    ' Any other comparison, including a blank one, is written with Part2 in
                    ' braces, even when Part2 is empty.
                    ruleBuilder.AppendFormat(" {0} ", conditionInfo.Comparison)
                    ruleBuilder.AppendFormat("{{{0}}}", conditionInfo.Part2)
                End If
            End If
        Next

        Return ruleBuilder.ToString()
    End Function

    ' convenção: o valor TRUE (ou True) no comparador simples equivale ao uso da expressão: {?exectest.evaluate}
    Public Sub VerifyParts(ByRef conditionInfo As RuleCondition)
        ' Only conditions with a comparison are changed. A Part2 of %%EMPTY%% (any case) becomes
        ' comparison %%EMPTY%% for "=" and %%NOTEMPTY%% for every other comparison, with Part2
        ' cleared.
        If String.IsNullOrWhiteSpace(conditionInfo.Comparison) = False Then
            Dim standardPart As String = String.Empty
            If String.IsNullOrWhiteSpace(conditionInfo.Part2) = False Then
                standardPart = conditionInfo.Part2
            End If

            Select Case standardPart.ToUpper
                Case "%%EMPTY%%"
                    If conditionInfo.Comparison.Trim = "=" Then
                        conditionInfo.Comparison = "%%EMPTY%%"
                        conditionInfo.Part2 = Nothing
                    Else
                        conditionInfo.Comparison = "%%NOTEMPTY%%"
                        conditionInfo.Part2 = Nothing
                    End If
                ' TRUE/FALSE fold only when Part1 starts with Constantes.ExecTestPrefix, and Part1
                ' must not be Nothing here. Otherwise the condition stays a plain comparison
                ' against the literal.
                Case "TRUE", "FALSE"
                    ' Verify if part1 contains the execTest call:
                    If conditionInfo.Part1.StartsWith(Constantes.ExecTestPrefix) Then
                        conditionInfo.Comparison = standardPart.ToUpper
                        conditionInfo.Part2 = Nothing
                    End If
            End Select
        End If
    End Sub

    Public Function GetLogicOperatorText(operatorMsg As String) As String
        If String.IsNullOrWhiteSpace(operatorMsg) Then Return Nothing
        ' Anything other than "and" after trimming gives the "or" text.
        If operatorMsg.ToLower.Trim = "and" Then
            Return MngGlossary.GetText("condand")
        Else
            Return MngGlossary.GetText("condor")
        End If
    End Function

    ''' <summary>
    ''' Only the cases below assign the ByRef outputs. For the empty, not-empty, same-selection,
    ''' TRUE and FALSE cases, returnPart2 keeps the caller's value. For an unknown or Nothing
    ''' comparison, neither output is touched, so callers pass them in preset.
    ''' </summary>
    Public Sub GetCompareText(compareInfo As String, ByRef returnPart1 As String, ByRef returnPart2 As String)
        Dim compare As String = If(compareInfo, String.Empty).ToUpper
        Dim part2Text As String

        Select Case compare
            Case "="
                returnPart1 = MngGlossary.GetText("condequal")
                part2Text = String.Format(" {0}", MngGlossary.GetText("condto"))
                returnPart2 = part2Text
            Case "<>"
                returnPart1 = MngGlossary.GetText("conddiff")
                part2Text = String.Format(" {0}", MngGlossary.GetText("condfrom"))
                returnPart2 = part2Text
            Case "%%EMPTY%%"
                returnPart1 = MngGlossary.GetText("condnprov")
            Case "%%NOTEMPTY%%"
                returnPart1 = MngGlossary.GetText("condprov")
            Case "%%SAMESEL%%"
                returnPart1 = MngGlossary.GetText("sameselection")
            Case ">"
                returnPart1 = MngGlossary.GetText("condgrt")
                part2Text = String.Format(" {0}", MngGlossary.GetText("condthen"))
                returnPart2 = part2Text
            Case ">="
                returnPart1 = MngGlossary.GetText("condgrteq")
                part2Text = String.Format(" {0}", MngGlossary.GetText("condto"))
                returnPart2 = part2Text
            Case "<"
                returnPart1 = MngGlossary.GetText("condlss")
                part2Text = String.Format(" {0}", MngGlossary.GetText("condthen"))
                returnPart2 = part2Text
            Case "<="
                returnPart1 = MngGlossary.GetText("condlsseq")
                part2Text = String.Format(" {0}", MngGlossary.GetText("condto"))
                returnPart2 = part2Text
            Case "TRUE"
                returnPart1 = MngGlossary.GetText("condexec")
            Case "FALSE"
                returnPart1 = MngGlossary.GetText("condnexec")
        End Select
    End Sub

    ''' <summary>
    ''' Example: "{a.b} = {%%EMPTY%%}" becomes comparison %%EMPTY%% after VerifyParts and renders as
    ''' the description of a.b, then the "msgis" and "condnprov" texts, then ".&lt;br /&gt;".
    ''' </summary>
    Public Function GetRuleExpressionText(processId As Integer, ruleExpression As String) As String
        Dim rules As IList(Of RuleCondition) = GetConditions(ruleExpression)
        If rules Is Nothing OrElse rules.Count = 0 Then Return Nothing

        Dim contextData As IEnumerable(Of ContextVariable) = Services.Tools.ListProcessContextData(processId)

        Dim ruleTextBuilder As New StringBuilder

        ' Loop to validate each RuleCondition in the collection
        For Each conditionInfo As RuleCondition In rules
            ' Normalizing here clears Part2 for empty and exec-test conditions, so the Part2
            ' description below is skipped for them.
            VerifyParts(conditionInfo)
            If Not String.IsNullOrWhiteSpace(conditionInfo.LogicOperator) Then
                ruleTextBuilder.AppendFormat(" {0} ", GetLogicOperatorText(conditionInfo.LogicOperator))
            End If

            ' Only the opening field keeps its own case, so it can start the sentence; after any
            ' operator text the description is lowercased.
            If ruleTextBuilder.Length > 1 Then
                ruleTextBuilder.Append(GetFieldDescription(conditionInfo.Part1, contextData).ToLower)
            Else
                ruleTextBuilder.Append(GetFieldDescription(conditionInfo.Part1, contextData))
            End If

            ruleTextBuilder.Append(" ")
            ruleTextBuilder.Append(MngGlossary.GetText("msgis"))
            ruleTextBuilder.Append(" ")
            Dim part1Text, part2Text As String
            part1Text = Nothing
            part2Text = Nothing
            GetCompareText(conditionInfo.Comparison, part1Text, part2Text)
            ruleTextBuilder.Append(part1Text)
            ruleTextBuilder.Append(part2Text)

            If Not String.IsNullOrWhiteSpace(conditionInfo.Part2) Then
                ruleTextBuilder.Append(" ")
                ruleTextBuilder.Append(GetFieldDescription(conditionInfo.Part2, contextData).ToLower)
            End If

        Next

        ' The sentence ends with an HTML line break, so the result is meant for HTML output.
        ruleTextBuilder.Append(".<br />")

        Return ruleTextBuilder.ToString
    End Function

    ''' <summary>
    ''' Takes the first context variable whose Path equals the part exactly, case included.
    ''' Unmatched parts, such as literal values, are shown through the "condvalue" format with the
    ''' raw value.
    ''' </summary>
    Private Function GetFieldDescription(partValue As String, fieldOptions As IEnumerable(Of ContextVariable)) As String
        Dim selectedOption As ContextVariable = (From f In fieldOptions
                                                 Where f.Path = partValue
                                                 Select f).FirstOrDefault
        If selectedOption IsNot Nothing Then
            Return selectedOption.Description
        Else
            Return String.Format(MngGlossary.GetText("condvalue"), partValue)
        End If
    End Function


#End Region


End Module

End Namespace
