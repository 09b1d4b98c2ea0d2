' Edits an activity's name and its "selroles" setting, which holds either a process field value
' chosen in lstcampos or the selection from listaAcesso. On first load, Page_Load sets the labels,
' fills the field list, then loads the stored activity. That order matters because RecuperaItem
' can only select a field item that MontaCombos has already added. btnok_Click reads the activity
' again by AtividadeId, writes the chosen value and saves it, closing the window on success or
' showing an alert on failure.
Imports DrataVia.Globalization
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services

Partial Public Class AdicionaGrupo
    Inherits ComponentEditorFactory

    Public Overrides ReadOnly Property ModuloGuid() As String
        Get
            Return "041BD21B-17A1-4DCF-B49B-A7DC392AA1C0"
        End Get
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            TrataRegionalization()
            MontaCombos()
            RecuperaItem()
        End If
        ' This runs outside the IsPostBack check, so the title is rebuilt on every request by
        ' lowercasing the action name and placing it in the localized edition format.
        Page.Title = String.Format(Glossary.GetText("edition"), MngGlossary.GetText("addrole").ToLower)
    End Sub
    Private Sub TrataRegionalization()
        lblnome.Text = MngGlossary.GetText("name")
        lblrole.Text = Glossary.GetText("accesslist")
        btnok.Text = Glossary.GetText("ok")
        btncancel.Value = Glossary.GetText("cancel")
        ' Cancel is handled in the browser by CancelEdit, not by a server event.
        btncancel.Attributes.Add("onclick", "CancelEdit();")
    End Sub
    Private Sub MontaCombos()
        Dim dic As Dictionary(Of String, String) = Services.Tools.GetValueList(ProcessId)
        ' When the process has no values, the field list is hidden and left empty, so only the
        ' access list can supply a value.
        If dic.Keys.Count = 0 Then lstcampos.Visible = False : Exit Sub
        lstcampos.Items.Clear()
        For Each Key As String In dic.Keys
            lstcampos.Items.Add(New System.Web.UI.WebControls.ListItem(Key, dic(Key)))
        Next
        ' A prompt with an empty value sits at index 0, so with no field chosen SelectedValue is
        ' empty, which btnok_Click treats as no field.
        lstcampos.Items.Insert(0, New System.Web.UI.WebControls.ListItem(Glossary.GetText("msgselect"), ""))
    End Sub
    Private Sub RecuperaItem()
        Dim atividade As Atividade
        atividade = Services.Processo.Configuration.Atividade.GetInfo(AtividadeId)
        If atividade Is Nothing OrElse atividade.Id < 1 Then Exit Sub
        txtnome.Text = atividade.Nome
        Dim varGroup As String = atividade.LeConfiguracao(Of String)("selroles", String.Empty).ToString
        ' A stored value starting with "%%" is treated as a field reference and selected only if
        ' lstcampos has that exact value. For example, a stored "%%X" with no matching item leaves
        ' the prompt selected. Any other value, including an empty one, goes to the access list.
        If varGroup IsNot Nothing AndAlso varGroup.StartsWith("%%") Then
            If lstcampos.Items.FindByValue(varGroup) IsNot Nothing Then
                lstcampos.ClearSelection()
                lstcampos.Items.FindByValue(varGroup).Selected = True
            End If
        Else
            listaAcesso.SelectedValues = varGroup
        End If
        ' The name can be edited only when PrazoId is 0.
        If PrazoId = 0 Then
            txtnome.Enabled = True
        Else
            txtnome.Enabled = False
        End If
    End Sub

    Protected Sub btnok_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnok.Click
        ' At least one of the two sources must have a value; otherwise an alert is registered and
        ' nothing is saved.
        If String.IsNullOrWhiteSpace(listaAcesso.SelectedValues) AndAlso String.IsNullOrWhiteSpace(lstcampos.SelectedValue) Then
            Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" & MngGlossary.GetText("erraccesslist") & "');", True)
            Exit Sub
        End If
        Dim atividade As Atividade = Services.Processo.Configuration.Atividade.GetInfo(AtividadeId)
        ' The activity is fetched again here rather than kept from the first load; if no valid one
        ' comes back, the window is cancelled.
        If atividade Is Nothing OrElse atividade.Id < 1 Then CancelWindow() : Exit Sub
        atividade.Nome = txtnome.Text

        ' A chosen field takes priority over the access list, so only one of them is written to
        ' selroles.
        If Not String.IsNullOrWhiteSpace(lstcampos.SelectedValue) Then
            atividade.GravaConfiguracao("selroles", lstcampos.SelectedValue)
        Else
            atividade.GravaConfiguracao("selroles", listaAcesso.SelectedValues)
        End If
        Try
            Services.Processo.Configuration.Atividade.Update(atividade)
            CloseAndRefresh()
        Catch ex As Exception
            ' Any exception from Update is caught and reported only as a localized alert, and the
            ' window stays open.
            Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" & String.Format(Glossary.GetText("errupdatem"), MngGlossary.GetText("addrole")) & "');", True)
        End Try
    End Sub
End Class
