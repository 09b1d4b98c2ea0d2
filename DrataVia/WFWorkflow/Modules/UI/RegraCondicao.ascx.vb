' Edits one condition row of a rule: a first part, a comparison operator and, when the operator
' needs one, a second part, with the row's order and its logic link kept in hidden fields. The
' host calls Initialize with a process id, fills the row with LoadCondition or ClearFields, and
' reads it back with GetCondition or Validate. Changing the first part or the operator re-runs the
' dependency updates, which rebuild the operator list and show or hide the second part. The add
' and delete buttons only raise events for the host to handle.
Option Explicit On
Option Strict On
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI
Imports DrataVia.WFWorkflow.Services.UI
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Modules.Domain

Namespace WFWorkflow.Modules.UI
''' <summary>
''' Record of one condition row, read by LoadCondition and built by GetCondition; Part2 stays
''' Nothing when GetCondition finds the second part hidden.
''' </summary>
<Serializable()> Public Class RuleCondition
    Public Order As Integer
    Public LogicOperator As String
    Public Part1 As String
    Public Comparison As String
    Public Part2 As String
End Class

Partial Public Class RegraCondicao
    Inherits System.Web.UI.UserControl

    Public Event AddConditionPart(ByVal conditionType As String)
    Public Event DeleteConditionPart(ByVal orderId As Integer)

    ''' <summary>
    ''' Must run before LoadCondition or ClearFields so both part selectors know the process and the
    ''' operator list exists.
    ''' </summary>
    Public Sub Initialize(ByVal processId As Integer)
        ddlPart1.ProcessId = processId
        ddlPart2.ProcessId = processId
        LoadLabels()
        LoadOperators()
    End Sub

    Private Sub LoadLabels()
        lblIF.Text = MngGlossary.GetText("condif")
        lblIS.Text = MngGlossary.GetText("condis")
        lblVALUE.Text = MngGlossary.GetText("condto").ToUpper
        btnAddAnd.Text = MngGlossary.GetText("condand").ToUpper
        btnAddOr.Text = MngGlossary.GetText("condor").ToUpper
        btnDelCondition.Text = "&nbsp;&nbsp;"
    End Sub

    Private Sub LoadOperators()
        ' Nine is the size of the full list, so any other count, such as the two TRUE/FALSE items
        ' left by UpdatePart1Dependency, makes it rebuild the full list.
        If ddlOperator.Items.Count <> 9 Then 'avoid lazy loading
            ddlOperator.Items.Clear()
            ddlOperator.Items.Add(New ListItem(GetCompareText("="), "="))
            ddlOperator.Items.Add(New ListItem(GetCompareText("<>"), "<>"))
            ddlOperator.Items.Add(New ListItem(GetCompareText("%%EMPTY%%"), "%%EMPTY%%"))
            ddlOperator.Items.Add(New ListItem(GetCompareText("%%NOTEMPTY%%"), "%%NOTEMPTY%%"))
            ddlOperator.Items.Add(New ListItem(GetCompareText(">"), ">"))
            ddlOperator.Items.Add(New ListItem(GetCompareText(">="), ">="))
            ddlOperator.Items.Add(New ListItem(GetCompareText("<"), "<"))
            ddlOperator.Items.Add(New ListItem(GetCompareText("<="), "<="))
            ddlOperator.Items.Add(New ListItem(GetCompareText("%%SAMESEL%%"), "%%SAMESEL%%"))
        End If
    End Sub

    ''' <summary>
    ''' Rules.GetCompareText returns two texts through ByRef arguments; this keeps the first, the
    ''' display text for the operator list.
    ''' </summary>
    Private Function GetCompareText(ByVal compareItem As String) As String
        Dim text As String = Nothing
        Dim operationText As String = Nothing

        Rules.GetCompareText(compareItem, text, operationText)

        Return text
    End Function
    ''' <summary>
    ''' Keeps the second text from Rules.GetCompareText, shown as the label before the second part.
    ''' </summary>
    Private Function GetOperatorText(ByVal compareItem As String) As String
        Dim text As String = Nothing
        Dim operationText As String = Nothing

        Rules.GetCompareText(compareItem, text, operationText)

        Return operationText
    End Function

    Private Sub ddlPart1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlPart1.SelectedIndexChanged
        UpdatePart1Dependency()
        UpdateOperatorDependency()
    End Sub

    Private Sub ddlOperator_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlOperator.SelectedIndexChanged
        UpdateOperatorDependency()
    End Sub


    Private Sub btnAddAnd_Click(sender As Object, e As EventArgs) Handles btnAddAnd.Click
        RaiseEvent AddConditionPart("AND")
    End Sub

    Private Sub btnAddOr_Click(sender As Object, e As EventArgs) Handles btnAddOr.Click
        RaiseEvent AddConditionPart("OR")
    End Sub


    Private Sub btnDelCondition_Click(sender As Object, e As EventArgs) Handles btnDelCondition.Click
        ' Sends the order stored by LoadCondition, or "0" after ClearFields.
        RaiseEvent DeleteConditionPart(CInt(hidItemOrder.Value))
    End Sub

    ''' <summary>
    ''' The first part is cleared before UpdatePart1Dependency so the full operator list comes back,
    ''' and the operator is cleared before UpdateOperatorDependency so the second part's visibility
    ''' and label match the empty selection.
    ''' </summary>
    Public Sub ClearFields()
        hidItemOrder.Value = "0"
        hidItemOperator.Value = String.Empty
        lblOperator.Text = String.Empty
        pnlOperator.Visible = False
        ddlPart1.ClearSelection()
        ddlPart1.Text = String.Empty
        UpdatePart1Dependency()
        ddlOperator.ClearSelection()
        UpdateOperatorDependency()
        ddlPart2.ClearSelection()
        ddlPart2.Text = String.Empty
    End Sub


    Public Sub LoadCondition(ByVal conditionInfo As RuleCondition)
        hidItemOrder.Value = conditionInfo.Order.ToString
        hidItemOperator.Value = conditionInfo.LogicOperator
        ' A blank logic operator hides the panel, and the label gets whatever
        ' Rules.GetLogicOperatorText returns, upper-cased only when it is not blank.
        pnlOperator.Visible = (String.IsNullOrWhiteSpace(conditionInfo.LogicOperator) = False)
        Dim op As String = Rules.GetLogicOperatorText(conditionInfo.LogicOperator)
        If String.IsNullOrWhiteSpace(op) = False Then op = op.Trim.ToUpper
        lblOperator.Text = op

        ' The first part is selected before UpdatePart1Dependency so the operator list matches it;
        ' the comparison is then chosen from that list, and only then is the second part's
        ' visibility settled.
        Rules.VerifyParts(conditionInfo)
        ddlPart1.SetSelectedValue(conditionInfo.Part1)
        UpdatePart1Dependency()
        If String.IsNullOrWhiteSpace(conditionInfo.Comparison) = False Then
            ' A comparison missing from the current list leaves the existing selection unchanged.
            If ddlOperator.Items.FindByValue(conditionInfo.Comparison) IsNot Nothing Then
                ddlOperator.ClearSelection()
                ddlOperator.Items.FindByValue(conditionInfo.Comparison).Selected = True
            End If
        End If
        UpdateOperatorDependency()
        ddlPart2.SetSelectedValue(conditionInfo.Part2)
    End Sub

    Public Function GetCondition() As RuleCondition
        Dim ruleCondition As New RuleCondition
        With ruleCondition
            .Comparison = ddlOperator.SelectedValue

            ' A blank hidden order is read as 0.
            If String.IsNullOrWhiteSpace(hidItemOrder.Value) Then
                .Order = 0
            Else
                .Order = CInt(hidItemOrder.Value)
            End If

            .LogicOperator = hidItemOperator.Value

            .Part1 = ddlPart1.GetSelectedValue

            ' Hidden means the operator or first part needs no second value, so Part2 is left
            ' unset.
            If pnlPart2.Visible Then
                .Part2 = ddlPart2.GetSelectedValue
            End If
        End With
        Return ruleCondition
    End Function


    Private Sub UpdatePart1Dependency()
        LoadOperators()
        ' For example, after LoadOperators has rebuilt nine items, the count is not 2, so they are
        ' replaced by TRUE and FALSE, and the second part is hidden.
        If (ddlPart1.SelectedValue.StartsWith(Constantes.ExecTestPrefix)) Then
            If ddlOperator.Items.Count <> 2 Then
                ddlOperator.Items.Clear()
                ddlOperator.Items.Add(New ListItem(GetCompareText("TRUE"), "TRUE"))
                ddlOperator.Items.Add(New ListItem(GetCompareText("FALSE"), "FALSE"))
            End If
            pnlPart2.Visible = False
        Else
            pnlPart2.Visible = True
        End If
    End Sub

    Private Sub UpdateOperatorDependency()
        ' This overrides the visibility set by UpdatePart1Dependency, which is why every caller
        ' runs it afterwards; the four values listed compare the first part alone.
        pnlPart2.Visible = (Not ddlOperator.SelectedValue = "%%EMPTY%%" _
            AndAlso Not ddlOperator.SelectedValue = "%%NOTEMPTY%%" _
            AndAlso Not ddlOperator.SelectedValue = "TRUE" _
            AndAlso Not ddlOperator.SelectedValue = "FALSE")

        Dim labelValue As String = GetOperatorText(ddlOperator.SelectedValue)
        ' The operator text can be Nothing, for example when no operator is selected, so it is
        ' only transformed when present.
        If labelValue Is Nothing = False Then labelValue = labelValue.ToUpper.Trim
        lblVALUE.Text = labelValue
    End Sub

    ''' <summary>
    ''' A row with both parts blank counts as valid, so an empty row passes; a missing first part,
    ''' or a missing second part while it is shown, marks the row with the error style, and success
    ''' clears that style.
    ''' </summary>
    Public Function Validate() As Boolean
        Dim conditionInfo As RuleCondition = GetCondition()

        If String.IsNullOrWhiteSpace(conditionInfo.Part1) AndAlso String.IsNullOrWhiteSpace(conditionInfo.Part2) Then
            Return True
        End If

        If String.IsNullOrWhiteSpace(conditionInfo.Part1) Then
            pnlConditionPart.CssClass = "conditionError"
            Return False
        End If

        If (pnlPart2.Visible AndAlso String.IsNullOrWhiteSpace(conditionInfo.Part2)) Then
            pnlConditionPart.CssClass = "conditionError"
            Return False
        End If

        pnlConditionPart.CssClass = String.Empty
        Return True
    End Function

End Class
End Namespace
