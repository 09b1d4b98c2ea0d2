' Lets the user pick a form for the current activity. On first load it sets the labels, fills a
' drop-down with the current user's forms, limited to the process area's portal when there is one,
' and reselects the stored form. On OK it rebuilds the activity's settings around the chosen form
' and takes its name and alias from that form. It then saves the activity and refreshes its
' attachments before closing.
Imports DrataVia.SelbeRa.Management
Imports DrataVia.WFWorkflow.Services.UI
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.Globalization
Imports DrataVia.SelbeRa.Structs
Imports DrataVia.ValdaRex.Controls
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.ValueObjects
Imports System.Web.UI.WebControls

Public Class SelectForm1
    Inherits ComponentEditorFactory
    Public Overrides ReadOnly Property ModuloGuid() As String
        Get
            Return "A3A3FE21-4268-4814-B2B1-AFEB23FC4B61"
        End Get
    End Property

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Not IsPostBack Then
            LoadDefaults()
            LoadForms()
            RecuperaItem()
        End If
    End Sub

    Private Sub LoadDefaults()
        lblformname.Text = MngGlossary.GetText("T92")
        btnok.Text = Glossary.GetText("ok", Nothing)
        btncancel.Value = Glossary.GetText("cancel", Nothing)
        btncancel.Attributes.Add("onclick", "CancelEdit();")
    End Sub

    Private Sub LoadForms()
        Dim dl As New DLFormulario
        Dim formInfo As New confFormulario
        Dim appInfo As Global.DrataVia.WFWorkflow.Objects.Processo = Global.DrataVia.WFWorkflow.Services.Processo.GetInfo(ProcessId)
        Dim lista As DataTable = dl.List(DataTools.CurrentUserId(), -1, False, True, True)
        Dim areaInfo As Global.DrataVia.ValdaRex.ValueObjects.Area = Global.DrataVia.ValdaRex.Management.Area.GetInfo(appInfo.AreaId)

        ' A portal id of -1 binds every listed form; otherwise only rows whose portal column is -1
        ' or equals the area's portal are added.
        If areaInfo.Portal.Id = -1 Then
            ddlForm.DataSource = lista
            ddlForm.DataTextField = "FOR_C_TITULO"
            ddlForm.DataValueField = "FOR_N_CODIGO"
            ddlForm.DataBind()
        Else
            For Each r As DataRow In lista.Rows
                Dim pid = r("FOR_N_POR_N_CODIGO")
                If CType(pid, Integer) = -1 OrElse CType(pid, Integer) = areaInfo.Portal.Id Then
                    ddlForm.Items.Add(New ListItem(CType(r("FOR_C_TITULO"), String), CType(r("FOR_N_CODIGO"), String)))
                End If
            Next
        End If

        ' The placeholder is inserted after binding so that DataBind does not drop it; its value
        ' -9999 is what btnok_Click rejects.
        ddlForm.Items.Insert(0, New ListItem(MngGlossary.GetText("T58"), "-9999"))
    End Sub

    ''' <summary>
    ''' Cached activity, so every use of MyActivityInfo within one request changes and saves the
    ''' same instance.
    ''' </summary>
    Dim _MyActivityInfo As Atividade = Nothing
    Private ReadOnly Property MyActivityInfo As Atividade
        Get
            If _MyActivityInfo Is Nothing Then
                _MyActivityInfo = Global.DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(ItemId)
            End If
            Return _MyActivityInfo
        End Get
    End Property

    Private Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        ' The string value is converted for the comparison, so the -9999 placeholder and any value
        ' below 1 stop here.
        If ddlForm.SelectedValue < 1 Then
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & MngGlossary.GetText("E36") & " !');", True)
            Exit Sub
        End If
        Dim FormId As Integer = Convert.ToInt32(ddlForm.SelectedValue)
        Tools.CriaInformacoesForm(FormId, ItemId, "", "", "")
        ' ClearConfig runs before formid is written, so the new value is set after it.
        MyActivityInfo.ClearConfig()
        MyActivityInfo.GravaConfiguracao("formid", ddlForm.SelectedValue)
        MyActivityInfo.Nome = ddlForm.SelectedItem.Text


        Dim myformsInfos = Tools.GetFormConfig(FormId)
        ' The alias comes from the form's own configuration, which is read once and also passed to
        ' the attachment update.
        MyActivityInfo.AliasAnexo = myformsInfos.Apelido


        ' The activity is saved before its attachments are updated from the same form
        ' configuration.
        Global.DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.Update(MyActivityInfo)
        Tools.AtualizaAnexosAtividade(Page, myformsInfos, MyActivityInfo, False)
        CloseAndRefresh()
    End Sub

    Private Sub RecuperaItem()
        Dim item As Atividade = Global.DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(ItemId)

        ' ClearSelection comes first because a drop-down list raises an error when more than one
        ' item is selected; a stored id missing from the list leaves the placeholder chosen.
        If Not ddlForm.Items.FindByValue(item.LeConfiguracao("formid", "0")) Is Nothing Then
            ddlForm.ClearSelection()
            ddlForm.Items.FindByValue(item.LeConfiguracao("formid", "0")).Selected = True
        End If

    End Sub


End Class
