' Edits an activity's name and the decision it points to, stored as the "decisionid" setting. On
' first load, the decision list is built from the step of the deadline identified by PrazoId, and
' only then is the stored decision selected. GetDecisionId also fills the name box as it reads the
' activity. btnok_Click requires a decision, fetches the activity again by AtividadeId, writes the
' selected Id and saves it, closing on success or alerting on failure.
Imports DrataVia.Globalization
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services

Partial Public Class Decision1
    Inherits ComponentEditorFactory

    Public Overrides ReadOnly Property ModuloGuid() As String
        Get
            Return "5E1B5704-9A42-48B6-9DC0-A8625CFEB7B1"
        End Get
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            TrataRegionalization()
            MontaEtapas()
            RecuperaItem()
        End If
        ' This is rebuilt on every request, outside the IsPostBack check.
        Page.Title = String.Format(Glossary.GetText("edition"), MngGlossary.GetText("chgstep").ToLower)
    End Sub
    Private Sub TrataRegionalization()
        lblnome.Text = MngGlossary.GetText("name")
        lbldecisao.Text = MngGlossary.GetText("decision")
        btnok.Text = Glossary.GetText("ok")
        btncancel.Value = Glossary.GetText("cancel")
        btncancel.Attributes.Add("onclick", "CancelEdit();")
    End Sub
    Private Sub MontaEtapas()
        ' The list offers only the decisions of the step that this deadline belongs to, bound with
        ' Nome as the text and Id as the value.
        Dim splazo As Prazo = Services.Processo.Configuration.Prazo.GetInfo(PrazoId)
        lstDecisao.Items.Clear()
        lstDecisao.DataTextField = "Nome"
        lstDecisao.DataValueField = "Id"
        lstDecisao.DataSource = Services.Processo.Configuration.Decisao.List(splazo.Etapa.Id)
        lstDecisao.DataBind()
        ' The prompt at index 0 has an empty value, which btnok_Click rejects as no decision
        ' chosen.
        lstDecisao.Items.Insert(0, New System.Web.UI.WebControls.ListItem(MngGlossary.GetText("selectdec"), ""))
    End Sub
    ''' <summary>
    ''' The result is 0 when the activity is missing or has an Id below 1, or when the setting is
    ''' absent. When a valid activity is found, txtnome is filled as a side effect.
    ''' </summary>
    Private Function GetDecisionId() As Integer
        Dim rtn As Integer
        Dim atividade As Atividade
        atividade = Services.Processo.Configuration.Atividade.GetInfo(AtividadeId)
        If atividade Is Nothing OrElse atividade.Id < 1 Then
            rtn = 0
        Else
            txtnome.Text = atividade.Nome
            rtn = atividade.LeConfiguracao(Of Integer)("decisionid", 0)
        End If
        Return rtn
    End Function
    Private Sub RecuperaItem()
        ' The integer becomes text for matching against the bound Id values. For example, 7
        ' becomes "7" and selects that decision, while 0 matches only if some decision has Id 0,
        ' so otherwise the prompt stays selected.
        Dim iddec As String = GetDecisionId()
        If Me.lstDecisao.Items.FindByValue(iddec) IsNot Nothing Then
            Me.lstDecisao.ClearSelection()
            Me.lstDecisao.Items.FindByValue(iddec).Selected = True
        End If
    End Sub

    Protected Sub btnok_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnok.Click
        ' An empty value means the prompt is still selected, so an alert is registered and nothing
        ' is saved.
        If String.IsNullOrWhiteSpace(lstDecisao.SelectedValue) Then
            Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" & MngGlossary.GetText("errseldec") & "');", True)
            Exit Sub
        End If
        Dim atividade As Atividade = Services.Processo.Configuration.Atividade.GetInfo(AtividadeId)
        ' If no valid activity comes back on this second fetch, the window is cancelled.
        If atividade Is Nothing OrElse atividade.Id < 1 Then CancelWindow() : Exit Sub
        atividade.Nome = txtnome.Text
        ' The Id is stored as the list's text value and read back as an Integer by GetDecisionId.
        atividade.GravaConfiguracao("decisionid", lstDecisao.SelectedValue)
        Try
            Services.Processo.Configuration.Atividade.Update(atividade)
            CloseAndRefresh()
        Catch ex As Exception
            ' Any exception from Update is caught and shown as a localized alert, and the window
            ' stays open.
            Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" & String.Format(Glossary.GetText("errupdatem"), MngGlossary.GetText("decision")) & "');", True)
        End Try
    End Sub
End Class
