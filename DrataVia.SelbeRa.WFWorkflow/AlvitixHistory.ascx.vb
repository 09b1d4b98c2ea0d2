' Lets a user configure a workflow activity that points at an existing workflow form and stores
' history settings for it. On the first request it sets localized labels, fills the form and XSL
' template lists, and then restores the activity's saved values. On OK it checks the input and
' looks up the chosen form by its alias. It then saves the name and settings, builds the
' attachment format from the form's field names, and closes. Both paths read ProcessId and ItemId
' from the base class.
Imports DrataVia.SelbeRa.Management
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.SelbeRa.Structs
Imports DrataVia.WFWorkflow.Services.UI
Imports DrataVia.Globalization
Imports DrataVia.Library

Public Class AlvitixHistory
    Inherits ComponentEditorFactory

#Region "Propriedades"
    ''' <summary>
    ''' Fixed module identifier that the overriding property hands to the base factory.
    ''' </summary>
    Public Overrides ReadOnly Property ModuloGuid As String
        Get
            Return "09D0F038-CD61-4594-AF2F-28F9CE830CE8"
        End Get
    End Property
#End Region

#Region "Eventos"
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Runs only on the first request, because postbacks keep the items and the user's
        ' selections in view state and reloading would overwrite them.
        If Not Page.IsPostBack Then
            TrataRegionalizacao()

            ' LoadCombo must run before LoadItem, which can only select entries that already exist
            ' in the lists.
            LoadCombo()

            LoadItem()
        End If
    End Sub

    Private Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click

        If String.IsNullOrWhiteSpace(txtName.Text) Then
            Page.ClientScript.RegisterStartupScript(Me.GetType(), "alert", String.Format("alert('{0}')", MngGlossary.GetText("emptyname")), True)
            Exit Sub
        End If

        ' Index 0 is the placeholder item with value "0" that LoadCombo adds first.
        If ddlSelect.SelectedIndex = 0 Then
            Page.ClientScript.RegisterStartupScript(Me.GetType(), "alert", String.Format("alert('{0}')", MngGlossary.GetText("emptyselect")), True)
            Exit Sub
        End If

        ' Passes the selected alias as the filter, unlike LoadCombo, so an empty result means no
        ' form currently has that alias.
        Dim atividades = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.List(MyBase.ProcessId, ddlSelect.SelectedValue, "3AAA48DC-9426-4270-9B3B-407C8C094769", Nothing)
        If atividades Is Nothing OrElse Not atividades.Any() Then
            Page.ClientScript.RegisterStartupScript(Me.GetType(), "alert", String.Format("alert('{0}')", MngGlossary.GetText("emptyselect")), True)
            Exit Sub
        End If

        Dim atividade = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(MyBase.ItemId)
        atividade.Nome = Me.txtName.Text
        atividade.GravaConfiguracao("AlvitixAlias", ddlSelect.SelectedValue)
        atividade.GravaConfiguracao("RecordModification", rblLastExec.SelectedValue)
        atividade.GravaConfiguracao("XlsTemplate", ddlXslTemplate.SelectedValue)

        ' The alias is the cleaned name in upper case, and it is reused as the element names in
        ' FormatoAnexo below.
        atividade.AliasAnexo = txtName.Text.ClearString().ToUpperInvariant
        Dim listaCampos As String = String.Empty
        Dim myXmlDoc As New System.Xml.XmlDocument
        ' Only the first matching form's attachment format is used, and LoadXml throws if that
        ' text is not well-formed XML.
        myXmlDoc.LoadXml(atividades(0).FormatoAnexo)

        If myXmlDoc.FirstChild IsNot Nothing AndAlso myXmlDoc.FirstChild.ChildNodes IsNot Nothing Then

            ' Joins the element names of the first node's children, so <F><A/><B/></F> gives
            ' "A,B".
            For i As Integer = 0 To myXmlDoc.FirstChild.ChildNodes.Count - 1
                ' A comma goes in only before the second and later names, so the list never starts
                ' with one.
                If Not String.IsNullOrWhiteSpace(listaCampos) Then
                    listaCampos += ","
                End If
                listaCampos += myXmlDoc.FirstChild.ChildNodes(i).Name
            Next
        End If

        ' With alias "HIST" and fields "A,B" this gives <HIST><HIST_html type="A" pkey="0"
        ' sourcepath="HIST/@historyHtml" fields="A,B" /></HIST>.
        atividade.FormatoAnexo = String.Format("<{0}><{0}_html type=""A"" pkey=""0"" sourcepath=""{0}/@historyHtml"" fields=""{1}"" /></{0}>", atividade.AliasAnexo, listaCampos)


        DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.Update(atividade)

        CloseAndRefresh()

    End Sub
#End Region

#Region "Métodos"
    Private Sub TrataRegionalizacao()
        lblName.Text = Glossary.GetText("name", Nothing)
        lblSelect.Text = MngGlossary.GetText("selectform")
        lblLastExec.Text = MngGlossary.GetText("recallexec")
        lblXslTemplate.Text = MngGlossary.GetText("choosexsltemplate")
        rblLastExec.Items(0).Text = Glossary.GetText("yes", Nothing)
        rblLastExec.Items(1).Text = Glossary.GetText("no", Nothing)

        btnok.Text = Glossary.GetText("ok", Nothing)
        btncancel.Value = Glossary.GetText("cancel", Nothing)
        ' Cancel is handled only in the browser by CancelEdit and never posts back.
        btncancel.Attributes.Add("onclick", "CancelEdit();")
    End Sub

    Private Sub LoadCombo()
        ' Lista de formularios Workflow
        ddlSelect.Items.Add(New System.Web.UI.WebControls.ListItem(MngGlossary.GetText("selectform"), "0"))
        ' Uses an empty alias filter, unlike the click handler, which passes the chosen alias.
        Dim atividades = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.List(MyBase.ProcessId, "", "3AAA48DC-9426-4270-9B3B-407C8C094769", Nothing)
        If atividades IsNot Nothing AndAlso atividades.Any() Then
            ' Mostra apenas se não for formulário múltiplo
            Dim itens = atividades.Where(Function(l) Not IsMultipleForm(l.Id)).OrderBy(Function(l) l.Nome).Select(Function(l) New System.Web.UI.WebControls.ListItem(l.Nome, l.AliasAnexo)).Distinct().ToArray()
            ddlSelect.Items.AddRange(itens)

            ' The folder is created if missing so that GetFiles below does not fail, and templates
            ' are listed only when at least one form was returned.
            Dim xslPathDir As String = System.Web.HttpContext.Current.Server.MapPath("/WFResources/Templates/FormsWeb/xsl")
            If Not System.IO.Directory.Exists(xslPathDir) Then
                System.IO.Directory.CreateDirectory(xslPathDir)
            End If

            Dim xslFiles As String() = System.IO.Directory.GetFiles(xslPathDir, "*.xsl")
            ' XSL padrão
            ddlXslTemplate.Items.Add(New System.Web.UI.WebControls.ListItem(MngGlossary.GetText("defaulttemplate"), "WFXslDefault.xsl"))

            Dim xslListItems As New List(Of System.Web.UI.WebControls.ListItem)
            For y As Integer = 0 To xslFiles.Length - 1
                ' The default template is skipped here, ignoring case, because it was already
                ' added first with a localized label.
                If (Not System.IO.Path.GetFileName(xslFiles(y)).ToUpperInvariant.Equals("WFXSLDEFAULT.XSL")) Then
                    ' The text after the last backslash is the file name, and it is used as both
                    ' the display text and the value.
                    Dim itemFileText As String = xslFiles(y).Substring(xslFiles(y).LastIndexOf("\") + 1)
                    xslListItems.Add(New System.Web.UI.WebControls.ListItem(itemFileText, itemFileText))
                End If
            Next


            ddlXslTemplate.Items.AddRange(xslListItems.OrderBy(Function(l) l.Text).Select(Function(l) l).ToArray)
        End If
    End Sub

    Private Function IsMultipleForm(formId As Integer) As Boolean
        Dim objFt As New DLFormularioWorkFlow
        Dim objForm As confFormularioWorkFlow = objFt.GetInfo(formId, 0)
        ' A form counts as multiple only if its record exists, is linked to an activity id above 0
        ' and has Multiplo set, so a missing record keeps the form listed.
        If objForm IsNot Nothing AndAlso objForm.AtividadeId > 0 AndAlso objForm.Multiplo Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub LoadItem()
        Dim atividade = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(MyBase.ItemId)

        ' With no saved activity there is nothing to restore, and the controls keep their
        ' defaults.
        If atividade Is Nothing OrElse atividade.Id = 0 Then Exit Sub

        If String.IsNullOrWhiteSpace(atividade.Nome) Then
            txtName.Text = "ComparadorFormulario"
        Else
            txtName.Text = atividade.Nome
        End If

        ' The saved alias defaults to "0", the placeholder's value, and an alias no longer in the
        ' list leaves the selection unchanged.
        If ddlSelect.Items.FindByValue(atividade.LeConfiguracao(Of String)("AlvitixAlias", "0")) IsNot Nothing Then
            ddlSelect.Items.FindByValue(atividade.LeConfiguracao(Of String)("AlvitixAlias", "0")).Selected = True
        End If

        ' Selects the saved choice, defaulting to "All", only when a radio item has that value.
        If rblLastExec.Items.FindByValue(atividade.LeConfiguracao(Of String)("RecordModification", "All")) IsNot Nothing Then
            rblLastExec.Items.FindByValue(atividade.LeConfiguracao(Of String)("RecordModification", "All")).Selected = True
        End If

    End Sub
#End Region

End Class
