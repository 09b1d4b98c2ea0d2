' Edits a comparator activity within a process. On first load it sets the labels, fills a
' drop-down with the process's form activities keyed by attachment alias, and restores the saved
' choice. On OK it validates the name and the selection, and looks up the chosen form activity. It
' then rewrites the current activity's name, stored alias setting, attachment alias and attachment
' format, where each child of the source format appears twice, once prefixed OLD and once NEW.
' Finally it saves the activity and closes.
Imports DrataVia.WFWorkflow.Services.UI
Imports DrataVia.SelbeRa.Management
Imports DrataVia.WFWorkflow.Services
Imports System.Xml
Imports System.Web.UI.WebControls
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.Library
Imports DrataVia.Globalization
Imports DrataVia.ValdaRex.Controls
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.SelbeRa.Structs

Public Class AlvitixComparator
    Inherits ComponentEditorFactory
    Public Overrides ReadOnly Property ModuloGuid() As String
        Get
            Return "FCE3D2BF-B698-42A7-AEE6-F2CB7B540379"
        End Get
    End Property

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Controls are filled only on the first request, and the order matters because LoadItem
        ' selects a value among the items that LoadCombo adds.
        If Not Page.IsPostBack Then  'não é um PostBack
            TrataRegionalizacao()
            LoadCombo()
            LoadItem()
        End If
    End Sub

    Private Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        If String.IsNullOrWhiteSpace(txtName.Text) Then
            Page.ClientScript.RegisterStartupScript(Me.GetType(), "alert", String.Format("alert('{0}')", MngGlossary.GetText("emptyname")), True)
            Return
        End If

        ' Index 0 is the placeholder that LoadCombo inserts, so this check rejects an empty
        ' choice.
        If ddlSelect.SelectedIndex = 0 Then
            Page.ClientScript.RegisterStartupScript(Me.GetType(), "alert", String.Format("alert('{0}')", MngGlossary.GetText("emptyselect")), True)
            Return
        End If

        ' The selected value is an attachment alias, so the activity list is queried again with it
        ' and the same fixed identifier string LoadCombo uses; only the first match's format is
        ' used below.
        Dim lista = Global.DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.List(ProcessId, ddlSelect.SelectedValue, "3AAA48DC-9426-4270-9B3B-407C8C094769", Nothing)
        Dim hasForm = False
        If Not lista Is Nothing Then
            hasForm = lista.Any
        End If
        ' A missing or empty list shows the same message as having no selection.
        If Not hasForm Then
            Page.ClientScript.RegisterStartupScript(Me.GetType(), "alert", String.Format("alert('{0}')", MngGlossary.GetText("emptyselect")), True)
            Return
        End If


        ' A blank alias falls back to a value derived from the name through ClearString.
        Dim aliasAtividade As String = txtAlias.Text
        If String.IsNullOrWhiteSpace(aliasAtividade) Then
            aliasAtividade = Global.DrataVia.Library.Text.ClearString(txtName.Text)
        End If

        'Atualização do formulário que originou o alvitix

        Dim currentAct As Atividade = Global.DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(ItemId)
        currentAct.Nome = txtName.Text
        currentAct.GravaConfiguracao("AlvitixAlias", ddlSelect.SelectedValue)
        currentAct.AliasAnexo = aliasAtividade
        Dim doc As New XmlDocument()
        doc.LoadXml(lista(0).FormatoAnexo)
        ' Builds the format under a new root named after the alias: a source format <Src><Amount
        ' /></Src> with selected alias Src and alias Cmp becomes <Cmp><OLDAmount /><NEWAmount
        ' /></Cmp>.
        currentAct.FormatoAnexo = String.Format("<{0}>", currentAct.AliasAnexo)
        If Not doc.FirstChild Is Nothing AndAlso Not doc.FirstChild.ChildNodes Is Nothing Then
            For x As Integer = 0 To doc.FirstChild.ChildNodes.Count - 1
                Dim newAlias = "NEW" & doc.FirstChild.ChildNodes(x).Name
                Dim oldAlias = "OLD" & doc.FirstChild.ChildNodes(x).Name

                ' Replace works on the child's whole markup, so every occurrence of its name and
                ' of the selected alias is rewritten, not only the tag.
                currentAct.FormatoAnexo += doc.FirstChild.ChildNodes(x).OuterXml().Replace(doc.FirstChild.ChildNodes(x).Name, oldAlias).Replace(ddlSelect.SelectedValue, currentAct.AliasAnexo)
                currentAct.FormatoAnexo += doc.FirstChild.ChildNodes(x).OuterXml().Replace(doc.FirstChild.ChildNodes(x).Name, newAlias).Replace(ddlSelect.SelectedValue, currentAct.AliasAnexo)
            Next
        End If
        currentAct.FormatoAnexo += String.Format("</{0}>", currentAct.AliasAnexo)
        Global.DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.Update(currentAct)
        CloseAndRefresh()
    End Sub

    Private Sub TrataRegionalizacao()
        lblName.Text = Glossary.GetText("name", Nothing)
        lblSelect.Text = MngGlossary.GetText("selectform")
        lblAlias.Text = MngGlossary.GetText("msgalias")
        btnok.Text = Glossary.GetText("ok", Nothing)
        btncancel.Value = Glossary.GetText("cancel", Nothing)
        btncancel.Attributes.Add("onclick", "CancelEdit();")
    End Sub

    Private Sub LoadCombo()
        ' Value 0 marks the placeholder that btnok_Click rejects by index.
        ddlSelect.Items.Add(New ListItem(MngGlossary.GetText("selectform"), "0"))

        Dim lista As IEnumerable(Of Atividade) = Global.DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.List(ProcessId, "", "3AAA48DC-9426-4270-9B3B-407C8C094769", Nothing)
        If Not lista Is Nothing AndAlso lista.Any() Then
            ' Forms that IsMultipleForm flags are left out and the rest are sorted by name. Each
            ' item shows the name and carries the attachment alias as its value, which LoadItem
            ' later matches against the stored setting.
            lista = lista.Where(Function(l) Not IsMultipleForm(l.Id)).OrderBy(Function(l) l.Nome)
            Dim formItems As ListItem() = lista.[Select](Function(l) New ListItem(l.Nome, l.AliasAnexo)).Distinct().ToArray()
            ddlSelect.Items.AddRange(formItems)
        End If
    End Sub

    Private Function IsMultipleForm(ByVal formId As Integer) As Boolean
        'definicao de links de entrada
        Dim formInApp As New DLFormularioWorkFlow()
        Dim linkAtividade As confFormularioWorkFlow = formInApp.GetInfo(formId, 0)
        ' True only when a link record exists, points at an activity id above zero and has a
        ' nonzero Multiplo; every other case counts as single.
        If Not linkAtividade Is Nothing AndAlso linkAtividade.AtividadeId > 0 AndAlso linkAtividade.Multiplo <> 0 Then
            Return True
        End If
        Return False
    End Function

    Private Sub LoadItem()
        Dim item As Atividade = Global.DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(ItemId)
        If Not item Is Nothing AndAlso item.Id <> 0 Then
            txtAlias.Text = item.AliasAnexo
            ' A blank name gets a fixed default label.
            If String.IsNullOrWhiteSpace(item.Nome) Then
                txtName.Text = "ComparadorFormulario"
            Else
                txtName.Text = item.Nome
            End If

            ' The stored alias is selected only when it is among the loaded items; the fallback 0
            ' matches the placeholder.
            If Not ddlSelect.Items.FindByValue(item.LeConfiguracao("AlvitixAlias", "0")) Is Nothing Then
                ddlSelect.Items.FindByValue(item.LeConfiguracao("AlvitixAlias", "0")).Selected = True
            End If
        End If
    End Sub
End Class
