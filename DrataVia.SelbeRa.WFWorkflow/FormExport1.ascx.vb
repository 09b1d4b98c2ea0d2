' Edits the configuration of a workflow activity that exports a chosen form's data. On the first
' request it sets the captions, lists the forms available to the process's portal and reselects
' the saved form. btnok_Click stores only the form id. It names the activity after the form with
' an "[exp]" suffix and builds the attachment alias and XML format from the form's alias. It then
' saves the activity and closes the editor. The activity comes from the inherited ItemId, loaded
' lazily through MyActivityInfo.
Imports System.Data
Imports System.Web.UI.WebControls

Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.Management
Imports DrataVia.SelbeRa.Structs
Imports DrataVia.SelbeRa.Management
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services.Processo.Configuration
Imports DrataVia.WFWorkflow.Services.UI

Imports DrataVia.Monitoring
Imports DrataVia.Globalization

Public Class FormExport1
Inherits ComponentEditorFactory

    Public Overrides ReadOnly Property ModuloGuid As String
        Get
            Return "35E01B6F-B88C-4499-A320-A8FA2D72992F"
        End Get
    End Property
    ''' <summary>
    ''' Cache for the activity being edited, filled on first use by MyActivityInfo.
    ''' </summary>
    Private _MyActivityInfo As DrataVia.WFWorkflow.Objects.Atividade = Nothing

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If Not IsPostBack Then
            LoadDefaults()
            LoadForms()
            ' Runs after LoadForms because reselection searches the items that LoadForms added.
            RecuperaItem()
        End If
    End Sub

    Private Sub LoadDefaults()

        lblformname.Text = MngGlossary.GetText("T92")
        btnok.Text = Globalization.Glossary.GetText("ok")
        btncancel.Value = Globalization.Glossary.GetText("cancel")
        btncancel.Attributes.Add("onclick", "CancelEdit();")
    End Sub

    Private Sub LoadForms()

        Dim ofm As New DLFormulario
        Dim odt As DataTable

        Dim cform As New confFormulario
        Dim proc = DrataVia.WFWorkflow.Services.Processo.GetInfo(ProcessId)
        odt = ofm.List(DataTools.CurrentUserId, -1, False, True, True)

        Dim portalArea = ValdaRex.Management.Area.GetInfo(proc.AreaId)
        ' With portal id -1 all forms are bound. Otherwise only rows whose portal column is -1 or
        ' the area's own portal id are added.
        If portalArea.Portal.Id = -1 Then
            ddlForm.DataSource = odt
            ddlForm.DataTextField = "FOR_C_TITULO"
            ddlForm.DataValueField = "FOR_N_CODIGO"
            ddlForm.DataBind()
        Else
            For Each row As DataRow In odt.Rows

                If CInt(row("FOR_N_POR_N_CODIGO")) = -1 OrElse CInt(row("FOR_N_POR_N_CODIGO")) = portalArea.Portal.Id Then
                    ddlForm.Items.Add(New ListItem(CStr(row("FOR_C_TITULO")), CStr(row("FOR_N_CODIGO"))))
                End If

            Next
        End If

        ' The placeholder value -9999 is what btnok_Click rejects as below 1.
        ddlForm.Items.Insert(0, New ListItem(MngGlossary.GetText("T58"), "-9999"))
    End Sub

    Private ReadOnly Property MyActivityInfo As DrataVia.WFWorkflow.Objects.Atividade
        Get
            If _MyActivityInfo Is Nothing Then
                _MyActivityInfo = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(ItemId)
            End If
            Return _MyActivityInfo
        End Get
    End Property

    Private Sub btnok_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnok.Click
        If CDbl(ddlForm.SelectedValue) < 1 Then
            Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" & MngGlossary.GetText("E36") & " !');", True)
        Else

            ' Clearing first drops any configuration keys from earlier saves; only "formid"
            ' remains.
            MyActivityInfo.ClearConfig()

            MyActivityInfo.GravaConfiguracao("formid", ddlForm.SelectedValue)

            ' A form titled "Pedido" gives the activity name "Pedido [exp]".
            MyActivityInfo.Nome = $"{ddlForm.SelectedItem.Text} [exp]"
            Dim cform As confFormulario = Tools.GetFormConfig(Convert.ToInt32(ddlForm.SelectedValue))
            ' A form alias "PED" gives the attachment alias "PED_JSON".
            Dim aliasAnexo = $"{cform.Apelido}_JSON"
            MyActivityInfo.AliasAnexo = aliasAnexo
            ' With alias "PED_JSON" this produces <PED_JSON><EXPORTEDVALUE type="A" pkey="0"
            ' sourcepath="PED_JSON/Item/@EXPORTEDVALUE" /></PED_JSON>.
            MyActivityInfo.FormatoAnexo = $"<{aliasAnexo}><EXPORTEDVALUE type=""A"" pkey=""0"" sourcepath=""{aliasAnexo}/Item/@EXPORTEDVALUE"" /></{aliasAnexo}>"

            DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.Update(MyActivityInfo)

            CloseAndRefresh()
        End If
    End Sub


    Private Sub RecuperaItem()
        Dim item = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(ItemId)
        ' The saved form is reselected only if it is still among the listed forms; otherwise the
        ' placeholder stays selected.
        If ddlForm.Items.FindByValue(item.LeConfiguracao(Of String)("formid", "0")) IsNot Nothing Then
            ddlForm.ClearSelection()
            ddlForm.Items.FindByValue(item.LeConfiguracao(Of String)("formid", "0")).Selected = True

        End If


    End Sub

End Class
