' Edits one workflow activity: its name and the deadlines attached to it. On first load it
' localizes the captions, fills the step list from the current process, loads the activity and
' binds its deadlines. The deadline list is linked to the step list, and its items are supplied
' per selected step through ItemRequest. Adding or deleting a deadline writes at once and rebinds
' the list, while OK saves only the activity name and closes. The base class's ProcessId and
' ItemId drive every lookup.
Imports System.Web.UI.WebControls
Imports DrataVia.WFWorkflow.Services.Processo.Configuration

Namespace WFWorkflow.Modules.UI
Public Class Deadline
    Inherits DrataVia.WFWorkflow.Services.UI.ComponentEditorFactory
    Public Overrides ReadOnly Property ModuloGuid As String
        Get
            Return "B84B5761-79EC-4773-AF92-9D00E2843DE1"
        End Get
    End Property

    ''' <summary>
    ''' Setup runs only on the first request, but ParentDDLClientID is assigned outside that check,
    ''' so the step and deadline lists stay linked on postbacks too.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            TrataRegionalization()
            LoadCombos()
            RecuperaItem()
        End If
        lstprazo.ParentDDLClientID = lstetapa.ClientID
    End Sub
    Private Sub TrataRegionalization()
        Me.chkrequired.Text = DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("msgreq")
        Me.lbletapa.Text = DrataVia.WFWorkflow.Services.MngGlossary.GetText("wfstep")
        Me.lblprazo.Text = DrataVia.WFWorkflow.Services.MngGlossary.GetText("due")
        Me.lblnome.Text = DrataVia.Globalization.Glossary.GetText("name")
        ' The glossary "add" text is used as a format pattern, with the lowercased "deadline" term
        ' placed in slot {0}, and Trim removes any surrounding whitespace.
        Me.btnadd.Text = String.Format(DrataVia.Globalization.Glossary.GetText("add"), DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("deadline").ToLower).Trim
        Me.btnok.Text = DrataVia.Globalization.Glossary.GetText("ok")
        Me.btncancel.Value = DrataVia.Globalization.Glossary.GetText("cancel")
        ' Cancel runs the CancelEdit() script in the browser instead of running any server-side
        ' handler here.
        Me.btncancel.Attributes.Add("onclick", "CancelEdit();")
        Me.obrnome.ErrorMessage = DrataVia.Globalization.Glossary.GetText("required")
        Me.lblPreset.Text = DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("msgvalue")
    End Sub
    Private Sub LoadCombos()
        Me.lstetapa.DataTextField = "Nome"
        Me.lstetapa.DataValueField = "Id"
        ' Steps are bound with Nome as the visible text and Id as the value. A numeric value is
        ' what LoadItemsCollection later needs.
        Me.lstetapa.DataSource = DrataVia.WFWorkflow.Services.Processo.Configuration.Etapa.List(MyBase.ProcessId)
        Me.lstetapa.DataBind()
        ' The context-value picker is scoped to the same process as the step list.
        ddlContextValue.ProcessId = MyBase.ProcessId
    End Sub
    Private Sub RecuperaItem()
        Dim act As DrataVia.WFWorkflow.Objects.Atividade = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(MyBase.ItemId)
        ' An activity that is missing or has an Id below 1 is treated as not found, and the window
        ' is cancelled.
        If act Is Nothing OrElse act.Id < 1 Then
            MyBase.CancelWindow()
        End If
        Me.txtnome.Text = act.Nome

        BindList()
    End Sub
    Private Sub BindList()
        ' Each deadline's PrazoId is resolved to a display name before binding. "N/A" is used when
        ' the lookup returns nothing or an Id below 1.
        Dim list As IEnumerable(Of DrataVia.WFWorkflow.Modules.Objects.Deadline) = DrataVia.WFWorkflow.Modules.Domain.Deadline.List(MyBase.ItemId)
        For Each dead As DrataVia.WFWorkflow.Modules.Objects.Deadline In list
            Dim prazo As DrataVia.WFWorkflow.Objects.Prazo = DrataVia.WFWorkflow.Services.Processo.Configuration.Prazo.GetInfo(dead.PrazoId)
            If prazo Is Nothing OrElse prazo.Id < 1 Then
                dead.NomePrazo = "N/A"
            Else
                dead.NomePrazo = prazo.Nome
            End If
        Next

        Me.lstdeadlines.DataSource = list
        Me.lstdeadlines.DataBind()
    End Sub
    Private Sub lstdeadlines_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataListItemEventArgs) Handles lstdeadlines.ItemDataBound
        ' Only data rows are handled, so header, footer and separator rows are skipped.
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            Dim d As DrataVia.WFWorkflow.Modules.Objects.Deadline = e.Item.DataItem
            Dim btndelete As ImageButton = CType(e.Item.FindControl("btndelete"), ImageButton)
            btndelete.CommandName = "DELETE"
            ' The deadline Id travels as the command argument so ItemCommand knows which row to
            ' delete.
            btndelete.CommandArgument = d.Id

            Dim lblitem As Label = CType(e.Item.FindControl("lblitem"), Label)
            ' A blank ValorDinamico marks a user-defined deadline, labelled with the "userdefined"
            ' term. Only these get a "* " prefix when Obrigatorio = 1, for example "* Review -
            ' <userdefined text>". Deadlines with a context value show that value and are never
            ' starred.
            If String.IsNullOrWhiteSpace(d.ValorDinamico) Then
                lblitem.Text = String.Format("{0} - {1}", d.NomePrazo, DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("userdefined"))
                If d.Obrigatorio = 1 Then
                    lblitem.Text = "* " & lblitem.Text
                End If
            Else
                lblitem.Text = String.Format("{0} - {1}", d.NomePrazo, d.ValorDinamico)
            End If


        End If
    End Sub
    Private Sub lstdeadlines_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataListCommandEventArgs) Handles lstdeadlines.ItemCommand
        If e.CommandName = "DELETE" Then
            ' The delete is written immediately and the list is rebound to show the result.
            DrataVia.WFWorkflow.Modules.Domain.Deadline.Delete(e.CommandArgument)
            BindList()
        End If
    End Sub
    Private Sub btnadd_Click(sender As Object, e As EventArgs) Handles btnadd.Click
        ' The empty-string test comes first, and AndAlso short-circuits, so the numeric comparison
        ' never sees "". A deadline whose PrazoId already exists for this activity is skipped
        ' without any message.
        If lstprazo.SelectedValue <> "" AndAlso lstprazo.SelectedValue >= 1 Then
            Dim list As IEnumerable(Of DrataVia.WFWorkflow.Modules.Objects.Deadline) = DrataVia.WFWorkflow.Modules.Domain.Deadline.List(MyBase.ItemId).Where(Function(d) d.PrazoId = lstprazo.SelectedValue)
            If Not list.Select(Function(d) d).Any() Then
                Dim dead As New DrataVia.WFWorkflow.Modules.Objects.Deadline
                With dead
                    .AtividadeId = MyBase.ItemId
                    .PrazoId = lstprazo.SelectedValue
                    .Obrigatorio = chkrequired.Checked
                    .ValorDinamico = ddlContextValue.GetSelectedValue
                End With
                ' A nonzero PrazoId counts as True here, so only a real deadline selection is
                ' created.
                If dead.PrazoId Then
                    ' Without a context value the deadline is user-defined: the step asks for its
                    ' date when it runs.
                    DrataVia.WFWorkflow.Modules.Domain.Deadline.Create(dead)
                    BindList()
                End If
            End If
        End If
    End Sub
    Protected Sub btnok_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnok.Click
        ' Only the name is saved here, because deadlines were already persisted by add and delete.
        ' If the update fails, a localized alert is shown and the window stays open.
        Dim act As DrataVia.WFWorkflow.Objects.Atividade = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(MyBase.ItemId)
        If act Is Nothing OrElse act.Id < 1 Then
            MyBase.CancelWindow()
        End If
        act.Nome = Me.txtnome.Text
        Try
            DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.Update(act)
            MyBase.CloseAndRefresh()
        Catch ex As Exception
            Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType, "Error", "alert('" & String.Format(DrataVia.Globalization.Glossary.GetText("errupdatem"), DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("deadline")) & "');", True)
        End Try
    End Sub
    Private Sub lstprazo_ItemRequest(ByVal parentValue As String,
                                     ByRef ItemsCollection As Dictionary(Of String, String)) Handles lstprazo.ItemRequest
        ' parentValue must be non-blank and numeric, and CInt used as a Boolean also rejects zero,
        ' so "0", "" and "abc" load nothing.
        If Not String.IsNullOrWhiteSpace(parentValue) AndAlso IsNumeric(parentValue) AndAlso CInt(parentValue) Then
            LoadItemsCollection(parentValue, ItemsCollection)
        End If
    End Sub
    Private Sub LoadItemsCollection(ByVal stepId As Integer,
                                     ByRef ItemsCollection As Dictionary(Of String, String))
        If stepId Then
            Dim deadlines As IEnumerable(Of DrataVia.WFWorkflow.Objects.Prazo) = DrataVia.WFWorkflow.Services.Processo.Configuration.Prazo.List(stepId)
            For Each Prazo As DrataVia.WFWorkflow.Objects.Prazo In deadlines
                ' The ContainsKey guard keeps the first name for a repeated Id, since
                ' Dictionary.Add would throw on a duplicate key.
                If Not ItemsCollection.ContainsKey(Prazo.Id.ToString) Then ItemsCollection.Add(Prazo.Id.ToString, Prazo.Nome)
            Next
        End If
    End Sub

End Class
End Namespace
