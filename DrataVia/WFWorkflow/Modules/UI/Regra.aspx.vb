' Edits the exit rules of one workflow activity, where each rule ties an activity exit
' (AtividadeSaida) to a condition expression and carries a ConditionOrder. A first request
' localizes the labels, loads the activity name and its rules, and renumbers their order. A
' postback rebinds the extra condition parts held in ViewState so their controls and event
' handlers exist again. While a rule is edited, MainCondition holds the first condition part and
' rptConditions holds the rest, and ItemConditions is the shared list that the add, delete, sync
' and save steps all change. Saving turns that list into one expression and creates or updates the
' exit and rule together; OK saves the name and adds or removes the "else" exit to match the
' checkbox.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.WFWorkflow.Modules.Objects
Imports DrataVia.WFWorkflow.Modules.Domain
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services.Processo
Imports DrataVia.WFWorkflow.Services.UI
Imports DrataVia.Monitoring
Imports DrataVia.Globalization
Imports AtividadeConfig = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade

Namespace WFWorkflow.Modules.UI
Partial Public Class Regra
    Inherits ComponentEditorFactory

    ''' <summary>
    ''' Overrides the base factory member with a fixed GUID string that is the same on every
    ''' request.
    ''' </summary>
    Public Overrides ReadOnly Property ModuloGuid As String
        Get
            Return "C4698902-BFFE-45D2-8E0C-F18DC716F2DB"
        End Get
    End Property

#Region "Factory"

    ''' <summary>
    ''' The rule list is cached in ViewState so that commands on later postbacks (edit, reorder) can
    ''' find rules without reloading them, which means objects stored here must be serializable.
    ''' BindRegras refreshes it after every change.
    ''' </summary>
    Private Property ItemRules() As IEnumerable(Of DrataVia.WFWorkflow.Modules.Objects.Regra)
        Get
            Return CType(ViewState("ItemRules"), IEnumerable(Of DrataVia.WFWorkflow.Modules.Objects.Regra))
        End Get
        Set(ByVal value As IEnumerable(Of DrataVia.WFWorkflow.Modules.Objects.Regra))
            ViewState.Add("ItemRules", value)
        End Set
    End Property

    ''' <summary>
    ''' Condition parts of the rule being edited; Nothing means no edit has started or the list is
    ''' not built yet, and AddConditionPart and UpdateCondition create it when needed.
    ''' </summary>
    Private Property ItemConditions() As IList(Of RuleCondition)
        Get
            Return CType(ViewState("ItemConditions"), IList(Of RuleCondition))
        End Get
        Set(ByVal value As IList(Of RuleCondition))
            ViewState.Add("ItemConditions", value)
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Handlers added with AddHandler do not survive between requests, so AddHandlers runs on every
    ''' request, not just the first.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load

        If Not IsPostBack Then
            TrataRegionalization()
            RecuperaItem()
            ' Keeps ProcessId in a hidden field so the value travels with the rendered page.
            hidProcessId.Value = Me.ProcessId.ToString()
        Else
            ' Rebinding re-runs rptConditions_ItemDataBound, which re-creates each extra condition
            ' control and re-attaches its add and delete events before postback events are raised.
            LoadAdditionalConditions()
        End If

        AddHandlers()
    End Sub

#Region " Process Control "

    Private Sub RecuperaItem()

        Dim OutputsActivity As Atividade = AtividadeConfig.GetInfo(Me.ItemId)

        ' An activity that is missing or has an Id below 1 closes the editor window.
        If OutputsActivity Is Nothing OrElse OutputsActivity.Id < 1 Then Me.CancelWindow

        txtName.Text = OutputsActivity.Nome

        Dim lNotOk As IEnumerable(Of AtividadeSaida) = AtividadeConfig.ListSaidas(Me.ItemId)
        ' The box starts checked when any exit value, lower-cased, is exactly "else" or "[else]";
        ' "[ELSE]" matches, but "|else|" does not.
        includeelse.Checked = lNotOk.Where(Function(s) s.Valor.ToLower = "else" OrElse s.Valor.ToLower = "[else]").Select(Function(s) s).Any

        Me.BindRegras()

    End Sub

    Private Sub TrataRegionalization()

        lblName.Text = Glossary.GetText("name")
        lblConditions.Text = MngGlossary.GetText("conditions")
        btnAddRule.Text = MngGlossary.GetText("addcondition")
        lblExitAs.Text = MngGlossary.GetText("exitas")
        btnSaveCondition.Text = MngGlossary.GetText("savecondition")
        btnCancelCondition.Text = MngGlossary.GetText("cancelcond")
        lblNoConditions.Text = MngGlossary.GetText("nocond")
        includeelse.Text = MngGlossary.GetText("addelse")
        includeelse.ToolTip = MngGlossary.GetText("includeelse")

        btnok.Text = Glossary.GetText("ok")
        btncancel.Value = Glossary.GetText("cancel")
        btncancel.Attributes.Add("onclick", "CancelEdit();")

        reqName.ErrorMessage = Glossary.GetText("required")

    End Sub

    ''' <summary>
    ''' Each action that changes stored rules ends here, so the grid and ItemRules match the store,
    ''' and any open edit is dropped by clearing ItemConditions and hiding the panel.
    ''' </summary>
    Private Sub BindRegras()

        Me.ItemRules = DrataVia.WFWorkflow.Modules.Domain.Regra.List(Me.ItemId)

        UpdateItemsOrder()

        Me.ItemConditions = Nothing
        phConditions.Visible = False

        If (Me.ItemRules Is Nothing OrElse Me.ItemRules.Count = 0) Then
            lblNoConditions.Visible = True
            rptRules.Visible = False
        Else
            lblNoConditions.Visible = False
            rptRules.Visible = True
            rptRules.DataSource = Me.ItemRules
            rptRules.DataBind()
        End If

    End Sub

    ''' <summary>
    ''' Renumbers ConditionOrder to 0..n-1 in the order the list is enumerated and stores only the
    ''' items that changed; orders 0, 2, 5 become 0, 1, 2, and two updates are written. The move
    ''' buttons and ReorderRule depend on this unbroken numbering.
    ''' </summary>
    Private Sub UpdateItemsOrder()

        If (Me.ItemRules IsNot Nothing AndAlso Me.ItemRules.Count <> 0) Then
            Dim i As Integer = 0
            For Each item As DrataVia.WFWorkflow.Modules.Objects.Regra In Me.ItemRules
                If item.ConditionOrder <> i Then
                    item.ConditionOrder = i
                    DrataVia.WFWorkflow.Modules.Domain.Regra.Update(item)
                End If
                i += 1
            Next
        End If

    End Sub

    ''' <summary>
    ''' Each rule is identified by its exit id (AtividadeSaidaId) in every command argument, and
    ''' LoadRule, DeleteRule and ReorderRule all look rules up by that id.
    ''' </summary>
    Private Sub rptRules_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rptRules.ItemDataBound

        If e.Item.ItemType = ListItemType.AlternatingItem OrElse e.Item.ItemType = ListItemType.Item Then

            Dim Regra As DrataVia.WFWorkflow.Modules.Objects.Regra = DirectCast(e.Item.DataItem, DrataVia.WFWorkflow.Modules.Objects.Regra)
            Dim Saida As AtividadeSaida = AtividadeConfig.GetSaida(Regra.AtividadeSaidaId)

            CType(e.Item.FindControl("lblExitName"), System.Web.UI.WebControls.Label).Text = Saida.Titulo
            CType(e.Item.FindControl("lblRuleText"), System.Web.UI.WebControls.Label).Text = Me.GetRuleText(Regra.Condicao)

            Dim btnEditRegra As LinkButton = CType(e.Item.FindControl("btnEditRule"), LinkButton)
            btnEditRegra.ToolTip = MngGlossary.GetText("editcond")
            btnEditRegra.CommandName = "EDITRULE"
            btnEditRegra.CommandArgument = Regra.AtividadeSaidaId

            Dim btnDeleteRegra As LinkButton = CType(e.Item.FindControl("btnDeleteRule"), LinkButton)
            btnDeleteRegra.ToolTip = MngGlossary.GetText("deletecond")
            btnDeleteRegra.CommandName = "DELETERULE"
            btnDeleteRegra.CommandArgument = Regra.AtividadeSaidaId
            ' When the browser confirm returns false, the click does not post back, so the delete
            ' never runs.
            btnDeleteRegra.Attributes.Add("onclick", String.Format("return confirm('{0}?');", MngGlossary.GetText("suredeletecond")))

            Dim btnSobe As LinkButton = CType(e.Item.FindControl("btnMoveUp"), LinkButton)
            ' Order 0 is the first rule, so it has no move-up button.
            If Regra.ConditionOrder = 0 Then
                btnSobe.Visible = False
            Else
                btnSobe.Visible = True
                btnSobe.ToolTip = MngGlossary.GetText("execbefore")
                btnSobe.CommandName = "MOVEUP"
                btnSobe.CommandArgument = Regra.AtividadeSaidaId
            End If

            Dim btnDesce As LinkButton = CType(e.Item.FindControl("btnMoveDown"), LinkButton)
            ' The last rule has order Count-1 only because UpdateItemsOrder made the numbers
            ' unbroken.
            If Regra.ConditionOrder = Me.ItemRules.Count - 1 Then
                btnDesce.Visible = False
            Else
                btnDesce.Visible = True
                btnDesce.ToolTip = MngGlossary.GetText("execafter")
                btnDesce.CommandName = "MOVEDOWN"
                btnDesce.CommandArgument = Regra.AtividadeSaidaId
            End If

        End If

    End Sub

    ''' <summary>
    ''' Rules turns the stored expression into display text in the context of this process.
    ''' </summary>
    Private Function GetRuleText(ByVal ruleExpression As String) As String
        Return Rules.GetRuleExpressionText(ProcessId, ruleExpression)
    End Function

#End Region

#Region " Rule Control "

    ''' <summary>
    ''' CInt turns the exit id carried in CommandArgument back into an integer.
    ''' </summary>
    Private Sub rptRules_ItemCommand(source As Object, e As RepeaterCommandEventArgs) Handles rptRules.ItemCommand
        Select Case e.CommandName
            Case "EDITRULE"
                Me.LoadRule(CInt(e.CommandArgument))
            Case "DELETERULE"
                Me.DeleteRule(CInt(e.CommandArgument))
            Case "MOVEUP"
                Me.ReorderRule(CInt(e.CommandArgument), True)
            Case "MOVEDOWN"
                Me.ReorderRule(CInt(e.CommandArgument), False)
        End Select
    End Sub

#Region " Include Rule "

    Private Sub btnAddRule_Click(sender As Object, e As EventArgs) Handles btnAddRule.Click
        ' PreRender disables this button while the condition panel is open, so a click during an
        ' edit does nothing.
        If btnAddRule.Enabled Then
            Me.ShowEmptyRule()
        End If
    End Sub

    Private Sub ShowEmptyRule()

        phConditions.Visible = True

        ' A value of "0" marks a new rule, and btnSaveCondition_Click then chooses CreateRule.
        hidConditionId.Value = "0"

        rptConditions.DataSource = Nothing
        rptConditions.DataBind()

        txtExitName.Text = String.Empty
        MainCondition.ClearFields()
        MainCondition.Initialize(ProcessId)

    End Sub

#End Region

#Region " Load Rule "

    ''' <summary>
    ''' Clears the editor first and then stores the rule id, so saving updates this rule. When the
    ''' stored condition parses into no parts, the panel still opens with empty fields.
    ''' </summary>
    Private Sub LoadRule(ByVal ruleId As Integer)

        Me.ShowEmptyRule()
        hidConditionId.Value = ruleId.ToString()

        Dim rule As DrataVia.WFWorkflow.Modules.Objects.Regra = Me.ItemRules.Where(Function(r) r.AtividadeSaidaId = ruleId).Select(Function(r) r).FirstOrDefault
        Me.ItemConditions = Rules.GetConditions(rule.Condicao)

        ' Count is used as a Boolean here: any non-zero count counts as True.
        If Me.ItemConditions IsNot Nothing AndAlso Me.ItemConditions.Count Then
            Dim Output As AtividadeSaida = AtividadeConfig.GetSaida(ruleId)
            txtExitName.Text = Output.Titulo
            MainCondition.LoadCondition(Me.ItemConditions(0))
            LoadAdditionalConditions()
        End If

    End Sub

    ''' <summary>
    ''' The first element belongs to MainCondition, so the repeater skips it; a list with one
    ''' element leaves the repeater visible but empty.
    ''' </summary>
    Private Sub LoadAdditionalConditions()

        If Me.ItemConditions IsNot Nothing AndAlso Me.ItemConditions.Count >= 1 Then
            rptConditions.Visible = True
            rptConditions.DataSource = Me.ItemConditions.Select(Function(c) c).Skip(1)
            rptConditions.DataBind()
        Else
            rptConditions.Visible = False
        End If

    End Sub

#End Region

#Region " Re-Order "

    ''' <summary>
    ''' Swaps the rule with its neighbour. Moving order 2 up gives neworder 1, the rule at 1 becomes
    ''' 2, and this rule becomes 1. When no rule has the new order, only this rule changes, and
    ''' BindRegras then renumbers all of them.
    ''' </summary>
    Private Sub ReorderRule(ByVal ruleId As Integer, ByVal moveUp As Boolean)

        Dim currentCondition As DrataVia.WFWorkflow.Modules.Objects.Regra = Me.ItemRules.Where(Function(r) r.AtividadeSaidaId = ruleId).Select(Function(r) r).FirstOrDefault
        Dim currentOrder As Integer = currentCondition.ConditionOrder
        Dim neworder As Integer = currentOrder + 1
        If moveUp Then neworder = currentOrder - 1

        Dim otherCondition As DrataVia.WFWorkflow.Modules.Objects.Regra = Me.ItemRules.Where(Function(r) r.ConditionOrder = neworder).Select(Function(r) r).FirstOrDefault
        If otherCondition IsNot Nothing Then
            otherCondition.ConditionOrder = currentOrder
            DrataVia.WFWorkflow.Modules.Domain.Regra.Update(otherCondition)
        End If

        currentCondition.ConditionOrder = neworder
        DrataVia.WFWorkflow.Modules.Domain.Regra.Update(currentCondition)

        Me.BindRegras()

    End Sub

#End Region


#Region " Conditions Control "

    Private Sub rptConditions_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rptConditions.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem OrElse e.Item.ItemType = ListItemType.Item Then
            Dim condition As RuleCondition = CType(e.Item.DataItem, RuleCondition)

            Dim c As RegraCondicao = CType(e.Item.FindControl("AditionalCondition"), RegraCondicao)
            ' The ID comes from Order so each extra part gets a distinct ID that stays the same
            ' across postbacks; Order 3 gives "ADDCOND3".
            c.ID = String.Format("ADDCOND{0}", condition.Order)

            c.Initialize(Me.ProcessId)
            c.LoadCondition(condition)

            AddHandler c.AddConditionPart, AddressOf AddConditionPart
            AddHandler c.DeleteConditionPart, AddressOf DelConditionPart
        End If
    End Sub

    ''' <summary>
    ''' Dropping ItemConditions and hiding the panel throws away all unsaved parts.
    ''' </summary>
    Private Sub btnCancelCondition_Click(sender As Object, e As EventArgs) Handles btnCancelCondition.Click
        btnAddRule.Enabled = True
        phConditions.Visible = False
        Me.ItemConditions = Nothing
        MainCondition.ClearFields()
    End Sub

    ''' <summary>
    ''' With no list yet, it is seeded with the current state of MainCondition so the first part is
    ''' kept. The new part takes the next Order after the highest one: orders 0, 1, 3 give 4.
    ''' PreRender sets the add button's enabled state again from panel visibility.
    ''' </summary>
    Private Sub AddConditionPart(ByVal conditionType As String)

        If Me.ItemConditions Is Nothing Then

            Me.ItemConditions = New List(Of RuleCondition)
            Me.ItemConditions.Add(MainCondition.GetCondition())

        End If

        Dim adcondition As New RuleCondition
        adcondition.LogicOperator = conditionType

        adcondition.Order = Me.ItemConditions.Select(Function(c) c.Order).Max() + 1
        Me.ItemConditions.Add(adcondition)

        LoadAdditionalConditions()

        btnAddRule.Enabled = True

    End Sub

    ''' <summary>
    ''' Finds the part by its Order, removes it, and rebinds so its control disappears.
    ''' </summary>
    Private Sub DelConditionPart(ByVal conditionOrder As Integer)

        Dim condition As RuleCondition = Me.ItemConditions.Where(Function(c) c.Order = conditionOrder).Select(Function(c) c).FirstOrDefault
        Me.ItemConditions.Remove(condition)

        LoadAdditionalConditions()

    End Sub

#End Region

#Region " Save "

    ''' <summary>
    ''' Checks run in this order: every part must validate, the exit name must not be blank, and the
    ''' built expression must not be empty. The exit name is passed as both the exit title and its
    ''' value.
    ''' </summary>
    Private Sub btnSaveCondition_Click(sender As Object, e As EventArgs) Handles btnSaveCondition.Click

        If Not Me.UpdateConditions(True) Then
            ScriptManager.RegisterStartupScript(Me.pnlCondition, GetType(String), "Error", String.Format("alert('{0}');", MngGlossary.GetText("condinvpart")), True)
        ElseIf String.IsNullOrWhiteSpace(txtExitName.Text) Then
            ScriptManager.RegisterStartupScript(Me.pnlCondition, GetType(String), "Error", String.Format("alert('{0}');", MngGlossary.GetText("condextnm")), True)
        Else
            Dim value As String = Rules.GetRuleExpression(Me.ItemConditions)

            If String.IsNullOrWhiteSpace(value) Then
                ScriptManager.RegisterStartupScript(Me.pnlCondition, GetType(String), "Error", String.Format("alert('{0}');", MngGlossary.GetText("condmissdf")), True)
            Else

                ' A blank or zero hidden id means a new rule; any other number is the exit id of
                ' the rule being edited.
                If String.IsNullOrWhiteSpace(hidConditionId.Value) OrElse CInt(hidConditionId.Value) = 0 Then
                    Me.CreateRule(txtExitName.Text, txtExitName.Text, value)
                Else
                    Me.UpdateRule(CInt(hidConditionId.Value), txtExitName.Text, txtExitName.Text, value)
                End If

                ' On success, BindRegras inside Create or Update has already hidden the panel and
                ' dropped ItemConditions; this also empties the main control's fields.
                MainCondition.ClearFields()

            End If

        End If

    End Sub

    ''' <summary>
    ''' Copies the values now in MainCondition and in every extra control into ItemConditions,
    ''' matched by Order. When Validate is set, every control is validated, even after one fails,
    ''' and the result is False if any part failed.
    ''' </summary>
    Private Function UpdateConditions(Optional ByVal Validate As Boolean = False) As Boolean

        Dim bValido As Boolean = True

        Me.UpdateCondition(MainCondition.GetCondition())
        If Validate Then bValido = MainCondition.Validate()

        For Each i As RepeaterItem In rptConditions.Items
            ' Finds the child whose base type is RegraCondicao; the user control's runtime class
            ' derives from that class, so a direct type comparison would not match it.
            Dim c As RegraCondicao = CType((From sc In i.Controls.Cast(Of Object)() Where sc.GetType().BaseType Is GetType(RegraCondicao) Select sc).FirstOrDefault, RegraCondicao)
            If c IsNot Nothing Then
                Me.UpdateCondition(c.GetCondition())
                If Validate AndAlso Not c.Validate() Then bValido = False
            End If
        Next

        Return bValido

    End Function

    ''' <summary>
    ''' Replaces the entry with the same Order, or adds it. A replaced entry moves to the end of the
    ''' list, and assigning the list back stores it in ViewState again.
    ''' </summary>
    Private Sub UpdateCondition(ByVal condition As RuleCondition)

        If Me.ItemConditions Is Nothing Then Me.ItemConditions = New List(Of RuleCondition)

        Dim cList As IList(Of RuleCondition) = Me.ItemConditions
        Dim cnd As RuleCondition = (From c As RuleCondition In cList Where c.Order = condition.Order Select c).FirstOrDefault

        If cnd Is Nothing Then
            cList.Add(condition)
        Else
            cList.Remove(cnd)
            cList.Add(condition)
        End If

        Me.ItemConditions = cList

    End Sub

#End Region

#Region " Delete "

    ''' <summary>
    ''' The exit and the rule share the same id, so both are deleted by it.
    ''' </summary>
    Private Sub DeleteRule(ByVal ruleId As Integer)

        AtividadeConfig.DeleteSaida(ruleId)
        DrataVia.WFWorkflow.Modules.Domain.Regra.Delete(ruleId)

        Me.BindRegras()

    End Sub

#End Region

#Region " Create / Update "

    Private Sub UpdateRule(ByVal ruleId As Integer, ByVal title As String, ByVal value As String, ByVal condition As String)

        Try

            Dim Output As AtividadeSaida = AtividadeConfig.GetSaida(ruleId)
            ' A value of "else" or "[else]" in any case is wrapped in pipes with the brackets
            ' removed, so "[Else]" becomes "|Else|". The code that finds the else exit matches
            ' only the bare forms, so the wrapped exit is never treated as the else exit.
            If value.ToLower = "else" OrElse value.ToLower = "[else]" Then value = String.Format("|{0}|", value.Replace("[", "").Replace("]", ""))
            Output.Titulo = title
            Output.Valor = value
            AtividadeConfig.UpdateSaida(Output)

            Dim rule As DrataVia.WFWorkflow.Modules.Objects.Regra = DrataVia.WFWorkflow.Modules.Domain.Regra.GetInfo(ruleId)
            rule.Condicao = condition
            DrataVia.WFWorkflow.Modules.Domain.Regra.Update(rule)

            Me.BindRegras()

        Catch ex As Exception
            ' Any failure is raised as a fatal event and shown as an alert; BindRegras is skipped,
            ' so the panel stays open with the entered parts.
            Monitoring.Events.Raise(EventTypes.Fatal, "Lorvavex.Rules.Update", ex.ToString(), EventCodes.Undefined, Nothing)
            ScriptManager.RegisterStartupScript(Me.pnlCondition, GetType(String), "Error", String.Format("alert('{0}');", MngGlossary.GetText("conderr")), True)
        End Try

    End Sub

    ''' <summary>
    ''' Creates the exit first and then reads Output.Id for the rule. When creating the rule fails,
    ''' the exit just created is deleted so no exit is left without a rule.
    ''' </summary>
    Private Sub CreateRule(ByVal title As String, ByVal value As String, ByVal condition As String)

        Try

            Dim Output As New AtividadeSaida
            If value.ToLower = "else" OrElse value.ToLower = "[else]" Then value = String.Format("|{0}|", value.Replace("[", "").Replace("]", ""))
            Output.Titulo = title
            Output.Atividade = AtividadeConfig.GetInfo(Me.ItemId)
            Output.Valor = value

            If AtividadeConfig.CreateSaida(Output) < 1 Then
                Throw New Exception("Error creating activity!")
            End If

            Dim rule As New DrataVia.WFWorkflow.Modules.Objects.Regra
            rule.AtividadeId = Me.ItemId
            rule.AtividadeSaidaId = Output.Id
            rule.Condicao = condition

            If DrataVia.WFWorkflow.Modules.Domain.Regra.Create(rule) < 1 Then
                AtividadeConfig.DeleteSaida(Output.Id)
                Throw New Exception("Error creating rule info!")
            End If

            Me.BindRegras()

        Catch ex As Exception
            Monitoring.Events.Raise(EventTypes.Fatal, "Lorvavex.Rules.Create", ex.ToString(), EventCodes.Undefined, Nothing)
            ScriptManager.RegisterStartupScript(Me.pnlCondition, GetType(String), "Error", String.Format("alert('{0}');", MngGlossary.GetText("conderr")), True)
        End Try

    End Sub

#End Region

#End Region

#Region " OK Processing "

    Private Sub btnok_Click(sender As Object, e As System.EventArgs) Handles btnok.Click

        Try

            ' Reads from the store rather than from ItemRules, so the check uses saved rules only.
            Dim Regras As IEnumerable(Of DrataVia.WFWorkflow.Modules.Objects.Regra) = DrataVia.WFWorkflow.Modules.Domain.Regra.List(Me.ItemId)
            If Regras Is Nothing OrElse Regras.Count = 0 Then
                Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", String.Format("alert('{0}');", MngGlossary.GetText("condneeded")), True)
            Else
                Dim OutputsActivity As Atividade = AtividadeConfig.GetInfo(Me.ItemId)

                If OutputsActivity Is Nothing OrElse OutputsActivity.Id < 1 Then Me.CancelWindow

                OutputsActivity.Nome = txtName.Text
                AtividadeConfig.Update(OutputsActivity)

                Dim lNotOk As IEnumerable(Of AtividadeSaida) = AtividadeConfig.ListSaidas(Me.ItemId)
                Dim atenoreno As AtividadeSaida = lNotOk.Where(Function(s) s.Valor.ToLower = "else" OrElse s.Valor.ToLower = "[else]").Select(Function(s) s).FirstOrDefault

                ' The else exit is created when the box is checked and none exists, and deleted
                ' when the box is clear and one exists; in the other two cases nothing changes.
                If includeelse.Checked And atenoreno Is Nothing Then
                    atenoreno = New AtividadeSaida
                    atenoreno.Atividade = OutputsActivity
                    atenoreno.Titulo = MngGlossary.GetText("nocondsat")
                    atenoreno.Valor = "else"
                    AtividadeConfig.CreateSaida(atenoreno)
                ElseIf Not includeelse.Checked And atenoreno IsNot Nothing Then
                    AtividadeConfig.DeleteSaida(atenoreno.Id)
                End If

                Me.CloseAndRefresh()

            End If

        Catch ex As Exception
            ' Any exception, including one from the else-exit steps after the name was saved,
            ' shows one generic alert and is not logged.
            Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" & String.Format(DrataVia.Globalization.Glossary.GetText("errupdatef"), MngGlossary.GetText("rules")) & "');", True)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' While the panel is open, values typed into the condition controls are copied into
    ''' ItemConditions before rendering, so they are kept in ViewState across postbacks such as
    ''' adding a part. The add button is disabled for as long as the panel is open.
    ''' </summary>
    Private Sub Regra_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        If phConditions.Visible Then Me.UpdateConditions()
        btnAddRule.Enabled = Not phConditions.Visible
    End Sub

    ''' <summary>
    ''' Only the main condition control is wired here; extra parts get their handlers in
    ''' rptConditions_ItemDataBound.
    ''' </summary>
    Private Sub AddHandlers()
        AddHandler MainCondition.AddConditionPart, AddressOf AddConditionPart
        AddHandler MainCondition.DeleteConditionPart, AddressOf DelConditionPart
    End Sub

End Class
End Namespace
