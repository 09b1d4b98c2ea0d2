' Edits the configuration of a workflow activity that attaches a form and an item id. On the first
' request it sets the captions, fills the form list and reselects any saved values; postbacks keep
' those values in view state. btnok_Click validates both choices, rewrites the activity's
' configuration, name and attachment alias and format, saves the activity and closes the editor.
' The activity comes from the inherited ItemId and is cached in _MyActivityInfo. The form list
' depends on the inherited ProcessId.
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

Public Class AttachForm1
Inherits ComponentEditorFactory
    #Region " Código gerado pelo Web Form Designer "

    Protected WithEvents lblModuleName As System.Web.UI.WebControls.Label
    Protected WithEvents lblformname As System.Web.UI.WebControls.Label
    Protected WithEvents ddlForm As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblItemId As System.Web.UI.WebControls.Label
    Protected WithEvents ddlItemId As LorvavexValuePicker
    Protected WithEvents btnok As System.Web.UI.WebControls.Button
    Protected WithEvents btncancel As System.Web.UI.HtmlControls.HtmlInputButton

    #End Region
    Public Overrides ReadOnly Property ModuloGuid As String
        Get
            Return "3CB57AE4-1FF2-458C-BE50-D53F720FB9D3"
        End Get
    End Property
    ''' <summary>
    ''' Cache for the activity being edited; filled on first use by MyActivityInfo and kept for the
    ''' rest of the request.
    ''' </summary>
    Private _MyActivityInfo As DrataVia.WFWorkflow.Objects.Atividade = Nothing

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If Not IsPostBack Then
            LoadDefaults()
            LoadForms()
            ' Must run after LoadForms, because it can only reselect a saved form that is already
            ' in ddlForm.
            RecuperaItem()
        End If
    End Sub

    Private Sub LoadDefaults()

        lblformname.Text = MngGlossary.GetText("T92")
        btnok.Text = Globalization.Glossary.GetText("ok")
        btncancel.Value = Globalization.Glossary.GetText("cancel")
        btncancel.Attributes.Add("onclick", "CancelEdit();")
        lblItemId.Text = "Código do item"
        ' The picker gets the process id here, before RecuperaItem tries to set a saved value on
        ' it.
        ddlItemId.ProcessId = ProcessId
    End Sub

    Private Sub LoadForms()
        Dim ofm As New DLFormulario
        Dim odt As DataTable
        Dim cform As New confFormulario

        Dim proc = DrataVia.WFWorkflow.Services.Processo.GetInfo(ProcessId)
        odt = ofm.List(DataTools.CurrentUserId, -1, False, True, True)

        Dim portalArea = ValdaRex.Management.Area.GetInfo(proc.AreaId)
        ' An area whose portal id is -1 shows every listed form. Otherwise a row is kept only if
        ' its portal column is -1 or equals the area's portal; with portal 5, rows marked -1 or 5
        ' stay and a row marked 7 is dropped.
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

        ' The placeholder goes at index 0 with value -9999, so btnok_Click rejects it as below 1.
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
        ' Both alerts register under the same "Error" key. The else branch runs only when a real
        ' form (value 1 or more) and a non-blank item id are chosen.
        If CDbl(ddlForm.SelectedValue) < 1 Then
            Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" & MngGlossary.GetText("E36") & " !');", True)
        ElseIf String.IsNullOrWhiteSpace(ddlItemId.GetSelectedValue) Then
            Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('O id do item deve ser informado !');", True)
        Else

            ' Clearing first means keys saved earlier that are not rewritten below do not survive
            ' the save.
            MyActivityInfo.ClearConfig()

            MyActivityInfo.GravaConfiguracao("formid", ddlForm.SelectedValue)
            MyActivityInfo.GravaConfiguracao("itemid", ddlItemId.GetSelectedValue)

            MyActivityInfo.Nome = ddlForm.SelectedItem.Text
            ' The activity's attachment alias and format come from the chosen form's
            ' configuration, not from the dropdown text.
            Dim cform As confFormulario = Tools.GetFormConfig(ddlForm.SelectedValue)
            MyActivityInfo.AliasAnexo = cform.Apelido
            MyActivityInfo.FormatoAnexo = Tools.GetFormatoAnexo(Page, cform)

            ' Saves before CloseAndRefresh, so the refreshed view shows the new name and
            ' configuration.
            DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.Update(MyActivityInfo)

            CloseAndRefresh()
        End If
    End Sub


    Private Sub RecuperaItem()
        Dim item = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(ItemId)
        ' The saved "formid" defaults to "0" when absent. The item id is restored only if the
        ' saved form is still in the filtered list; if that form is gone, both fields stay at
        ' their defaults.
        If ddlForm.Items.FindByValue(item.LeConfiguracao(Of String)("formid", "0")) IsNot Nothing Then
            ddlForm.ClearSelection()
            ddlForm.Items.FindByValue(item.LeConfiguracao(Of String)("formid", "0")).Selected = True
            ddlItemId.SetSelectedValue(item.LeConfiguracao(Of String)("itemid", String.Empty))
        End If


    End Sub

End Class
