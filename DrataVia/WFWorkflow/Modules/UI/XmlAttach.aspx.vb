' A web page edits a workflow activity that takes a file attachment. On first load it sets
' localized labels, fills a dropdown with the process's other activities that have a non-file
' attachment format, and then shows the activity's saved name and selection. On OK it stores the
' chosen key under the "SelectedActivity" setting, fixes the format to "<FILE/>", saves the
' activity and closes. LoadActivities must run before LoadItem, because LoadItem can only select a
' value that is already in the dropdown.
Imports DrataVia.WFWorkflow.Services.Processo
Imports DrataVia.WFWorkflow.Services.UI
Imports DrataVia.WFWorkflow.Modules.Domain
Imports DrataVia.Globalization

Namespace WFWorkflow.Modules.UI
Public Class XmlAttach
    Inherits ComponentEditorFactory

#Region "Base de configurações"

    Public Overrides ReadOnly Property ModuloGuid() As String
        Get
            Return "3089F45D-6915-4727-903D-84E7F4074D1F"
        End Get
    End Property

#End Region

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Postbacks keep control state through view state, so reloading here would overwrite what
        ' the user picked.
        If Not Me.IsPostBack Then
            TrataRegionalization()
            LoadActivities()
            LoadItem()
        End If
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Try
            Dim oAct As WFWorkflow.Objects.Atividade = Configuration.Atividade.GetInfo(ItemId)
            ' The stored value is the dropdown key (an alias or an Id as text), which is the form
            ' LoadItem reads back.
            oAct.GravaConfiguracao("SelectedActivity", ddlActivities.SelectedValue)
            oAct.Nome = txtName.Text
            oAct.FormatoAnexo = "<FILE/>"
            Configuration.Atividade.Update(oAct)
            CloseAndRefresh()
        Catch ex As Exception
            ' On any failure an alert is shown and the window stays open.
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & String.Format(Glossary.GetText("errupdatem", Nothing), MngGlossary.GetText("cancelstep")) & "');", True)
        End Try
    End Sub

    Private Sub TrataRegionalization()
        lblModuleName.Text = MngGlossary.GetText("xmlattach")
        lblName.Text = Glossary.GetText("name", Nothing)
        lblSelect.Text = MngGlossary.GetText("selectactivity")
        btnOK.Text = "OK"
        btnCancel.Value = MngGlossary.GetText("cancel")
        btnCancel.Attributes.Add("onClick", "CancelEdit();")
    End Sub

    Private Sub LoadActivities()
        Dim activities As IEnumerable(Of WFWorkflow.Objects.Atividade) = Configuration.Atividade.List(ProcessId, "", "", Nothing)
        If (Not IsNothing(activities) AndAlso activities.Any()) Then
            Dim listActivities As List(Of WFWorkflow.Objects.Atividade)
            listActivities = activities.Where(Function(a) (Not String.IsNullOrWhiteSpace(a.FormatoAnexo)) AndAlso (Not a.FormatoAnexo.ToUpperInvariant().Contains("<FILE/>"))).OrderBy(Function(a) a.Nome).Select(Function(a) a).ToList()
            If (Not IsNothing(listActivities) AndAlso listActivities.Any()) Then
                Dim aliases As Dictionary(Of String, String) = New Dictionary(Of String, String)
                ' Key "0" is the placeholder, and LoadItem falls back to it.
                aliases.Add("0", "Selecione")
                For i As Integer = 0 To listActivities.Count - 1 Step 1
                    ' An activity is keyed by its alias, or by its Id when the alias is blank. If
                    ' two activities share an alias, only the first by name stays, e.g. "A" and
                    ' "B" with alias "NF" keep only "A".
                    If (Not String.IsNullOrWhiteSpace(listActivities(i).AliasAnexo)) Then
                        If (Not aliases.ContainsKey(listActivities(i).AliasAnexo)) Then
                            aliases.Add(listActivities(i).AliasAnexo, listActivities(i).Nome)
                        End If
                    Else
                        If (Not aliases.ContainsKey(listActivities(i).Id.ToString())) Then
                            aliases.Add(listActivities(i).Id.ToString(), listActivities(i).Nome)
                        End If
                    End If
                Next
                ddlActivities.DataSource = aliases
                ddlActivities.DataTextField = "Value"
                ddlActivities.DataValueField = "Key"
                ddlActivities.DataBind()
            End If
        End If
    End Sub

    Private Sub LoadItem()
        Dim act As WFWorkflow.Objects.Atividade = Configuration.Atividade.GetInfo(Me.ItemId)
        ' CancelWindow runs for a missing activity or one with Id below 1, but only a Nothing
        ' result stops the method here.
        If IsNothing(act) OrElse act.Id < 1 Then
            Me.CancelWindow()
            If IsNothing(act) Then Return
        End If
        txtName.Text = act.Nome
        Dim selVal As String = act.LeConfiguracao("SelectedActivity", "0")
        ' If the saved key is no longer listed, the placeholder is selected instead.
        If (Not IsNothing(ddlActivities.Items.FindByValue(selVal))) Then
            ddlActivities.SelectedValue = selVal
        Else
            ddlActivities.SelectedValue = "0"
        End If

    End Sub

End Class
End Namespace
