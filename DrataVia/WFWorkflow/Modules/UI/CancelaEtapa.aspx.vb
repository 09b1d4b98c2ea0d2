' Edits a cancel-step activity of a process: its name and whether cancelling applies to all steps
' or only to a chosen list of steps. On the first request the page reads the activity's "stepsel"
' and "stepIds" settings and fills the controls. While the user edits, the chosen steps live in
' the Steps view-state dictionary. Each add or remove writes the dictionary back and calls
' CarregaEtapas again, which rebuilds both the drop-down and the repeater. OK saves both settings,
' with ids joined by semicolons, updates the activity and closes the window.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.Globalization
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Objects
Namespace WFWorkflow.Modules.UI
Public Class CancelaEtapa
    Inherits DrataVia.WFWorkflow.Services.UI.ComponentEditorFactory

    ''' <summary>
    ''' Maps step id to step name for the steps chosen so far; the repeater shows its entries and
    ''' ddlEtapa leaves them out.
    ''' </summary>
    Public Property Steps() As Dictionary(Of Integer, String)
        Get
            ' When nothing is stored, a new empty dictionary comes back on every call, so callers
            ' that change it must assign it back through the setter for the change to survive a
            ' postback.
            If ViewState("Steps") Is Nothing Then
                Return New Dictionary(Of Integer, String)
            Else
                Return CType(ViewState("Steps"), Dictionary(Of Integer, String))
            End If
        End Get
        Set(ByVal value As Dictionary(Of Integer, String))
            ViewState.Add("Steps", value)
        End Set
    End Property

    Public Overrides ReadOnly Property ModuloGuid() As String
        Get
            Return "E51338A3-AB25-4f4a-9B0E-9E5A231A8233"
        End Get
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            TrataRegionalization()
            RecuperaItem()
        End If
    End Sub

    Private Sub TrataRegionalization()
        lblnome.Text = Glossary.GetText("name")
        btnok.Text = Glossary.GetText("ok")
        btncancel.Value = Glossary.GetText("cancel")
        btncancel.Attributes.Add("onclick", "CancelEdit();")
        obrnome.ErrorMessage = Glossary.GetText("required")

        lblEtapa.Text = DrataVia.WFWorkflow.Services.MngGlossary.GetText("wfstep")
        rblSelSteps.Items.Clear()
        Dim text As String = DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("cancelall")
        Dim spname As String = String.Empty
        ' For a subprocess item with a non-blank name, the "all" option's text is formatted with
        ' that name; otherwise the generic text stays.
        If IsSubProcessItem Then
            spname = If(Me.SubprocessName, String.Empty)
            If Not String.IsNullOrWhiteSpace(spname) Then
                text = String.Format(DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("cancelallsp"), spname)
            End If
        End If
        rblSelSteps.Items.Add(New ListItem(text, "all"))
        rblSelSteps.Items.Add(New ListItem(DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("cancelsome"), "some"))
        ' AutoPostBack makes switching between "all" and "some" reach
        ' rblSelSteps_SelectedIndexChanged at once.
        rblSelSteps.AutoPostBack = True
    End Sub

    Private Sub RecuperaItem()
        Dim atv As Atividade = Services.Processo.Configuration.Atividade.GetInfo(Me.ItemId)
        If atv Is Nothing OrElse atv.Id < 1 Then
            Me.CancelWindow()
        End If
        txtnome.Text = atv.Nome
        ' A missing setting reads as "none"; in that case FixCompatibility is given the activity
        ' before the value is read again below.
        If atv.LeConfiguracao(Of String)("stepsel", "none") = "none" Then
            Domain.CancelaEtapa.FixCompatibility(atv)
        End If
        ' Any value other than "all" selects the "some" option and loads the stored id list.
        If atv.LeConfiguracao(Of String)("stepsel", "none") = "all" Then
            rblSelSteps.SelectedIndex = 0
            phSteps.Visible = False
        Else
            rblSelSteps.SelectedIndex = 1
            phSteps.Visible = True
            Me.CarregaEtapas(atv.LeConfiguracao(Of String)("stepIds", String.Empty))
        End If
    End Sub

    Private Sub rblSelSteps_SelectedIndexChanged(sender As Object, e As EventArgs) Handles rblSelSteps.SelectedIndexChanged
        If (rblSelSteps.SelectedIndex = 0) Then
            Me.phSteps.Visible = False
        Else
            Me.phSteps.Visible = True
            ' Passing Nothing skips parsing, so the list shown comes from the Steps already in
            ' view state.
            CarregaEtapas(Nothing)
        End If
    End Sub

    Private Sub CarregaEtapas(ByVal stepIds As String)

        Dim lstEtapas As IEnumerable(Of DrataVia.WFWorkflow.Objects.EtapaProcesso) = Services.Processo.Configuration.Etapa.List(Me.ProcessId)
        If Not String.IsNullOrWhiteSpace(stepIds) Then
            Dim dtb As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)
            ' Example: "3;7;3;x" gives ids 3 and 7; the second 3 is a duplicate and "x" is not
            ' numeric. Ids that are not steps of this process are dropped as well.
            Dim steplist() As String = stepIds.Split(CType(";", Char))
            For i As Integer = 0 To steplist.Length - 1
                Dim currId As String = steplist(i)
                If Not String.IsNullOrWhiteSpace(currId) AndAlso IsNumeric(currId) AndAlso Not dtb.ContainsKey(CInt(currId)) Then
                    Dim etp As EtapaProcesso = lstEtapas.Where(Function(a) a.Id = CInt(currId)).Select(Function(a) a).FirstOrDefault()
                    If Not etp Is Nothing Then
                        dtb.Add(etp.Id, etp.Nome)
                    End If
                End If
            Next
            ' Steps is replaced only when an id string was given, so the later Nothing calls keep
            ' the user's current edits.
            Me.Steps = dtb
        End If
        ' The drop-down offers only the steps that are not chosen yet, so the same step cannot be
        ' picked twice.
        ddlEtapa.DataSource = lstEtapas.Where(Function(a) Not Me.Steps.Keys.Contains(a.Id)).Select(Function(a) a).ToArray()
        ddlEtapa.DataTextField = "Nome"
        ddlEtapa.DataValueField = "Id"
        ddlEtapa.DataBind()
        ' The prompt item at index 0 is the reason btnAddStep_Click requires SelectedIndex > 0.
        ddlEtapa.Items.Insert(0, Glossary.GetText("msgselect"))

        rptSteps.DataSource = Me.Steps
        rptSteps.DataBind()
    End Sub

    Private Sub rptSteps_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rptSteps.ItemDataBound
        ' Header rows carry no data item, so they are handled in their own branch.
        If e.Item.ItemType = ListItemType.Item OrElse e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim item As KeyValuePair(Of Integer, String) = CType(e.Item.DataItem, KeyValuePair(Of Integer, String))
            Dim lblStepName As Label = CType(e.Item.FindControl("lblStepName"), Label)
            lblStepName.Text = item.Value

            Dim btndelete As ImageButton = CType(e.Item.FindControl("btndelStep"), ImageButton)
            btndelete.AlternateText = "Excluir"
            btndelete.CommandName = "DELSTEP"
            ' The step id travels as the command argument and is read back in
            ' rptSteps_ItemCommand.
            btndelete.CommandArgument = item.Key.ToString()
        ElseIf e.Item.ItemType = ListItemType.Header Then
            Dim lblStepTitle As Label = CType(e.Item.FindControl("lblStepTitle"), Label)
            lblStepTitle.Text = "Etapa"
        End If

    End Sub

    Private Sub rptSteps_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rptSteps.ItemCommand

        If e.CommandName = "DELSTEP" Then
            Dim dict As Dictionary(Of Integer, String) = Me.Steps
            ' The id is removed only if it is still present, so a repeated click on a stale row
            ' changes nothing.
            If dict.ContainsKey(CInt(e.CommandArgument)) Then
                dict.Remove(CInt(e.CommandArgument))
                Me.Steps = dict
                'Recarrega as etapas.
                CarregaEtapas(Nothing)
            End If
        End If
    End Sub
    Private Sub btnAddStep_Click(sender As Object, e As ImageClickEventArgs) Handles btnAddStep.Click
        If ddlEtapa.SelectedIndex > 0 AndAlso Not String.IsNullOrWhiteSpace(ddlEtapa.SelectedValue) AndAlso IsNumeric(ddlEtapa.SelectedValue) Then
            Dim dict As Dictionary(Of Integer, String) = Me.Steps
            Dim vi As Integer = CInt(ddlEtapa.SelectedValue)
            ' Adding is skipped for an id already chosen, which keeps Dictionary.Add from throwing
            ' on a duplicate key.
            If Not dict.ContainsKey(vi) Then
                dict.Add(vi, ddlEtapa.SelectedItem.Text)
                Me.Steps = dict
                CarregaEtapas(Nothing)
            End If
        End If
    End Sub

    Protected Sub btnok_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnok.Click
        Try
            Dim atv As Atividade = Services.Processo.Configuration.Atividade.GetInfo(Me.ItemId)
            If atv Is Nothing OrElse atv.Id < 1 Then
                Me.CancelWindow()
            End If
            atv.Nome = txtnome.Text
            ' The selected value is "all" or "some", the values given to the list items in
            ' TrataRegionalization.
            atv.GravaConfiguracao("stepsel", rblSelSteps.SelectedValue)
            If rblSelSteps.SelectedIndex = 0 Then
                atv.GravaConfiguracao("stepIds", String.Empty)
            Else
                ' When "some" is chosen with no steps, the exception goes to the Catch below, so
                ' Update is never called and the user sees the error alert instead.
                If Me.Steps?.Any Then
                    atv.GravaConfiguracao("stepIds", String.Join(";", Me.Steps.Keys))
                Else
                    Throw New Exception("Steps not selected")
                End If
            End If
            Services.Processo.Configuration.Atividade.Update(atv)
            Me.CloseAndRefresh()
        Catch ex As Exception
            ' Any failure on the way to saving, including the empty-selection case, ends here; the
            ' page stays open and a formatted error message is shown through a startup script.
            Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" + String.Format(Glossary.GetText("errupdatem"), DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("cancelstep")) + "');", True)
        End Try
    End Sub

End Class
End Namespace
