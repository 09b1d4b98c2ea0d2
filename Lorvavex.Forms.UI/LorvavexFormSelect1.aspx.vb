' Lets a user choose a form for the workflow activity given by ItemId and saves that choice to the
' activity's configuration. On the first load it sets localized captions, fills the dropdown with
' forms for the area of the activity's process, then preselects any saved choice. The activity,
' process and area id are looked up lazily and cached, each one resolved from the one before it.
' Confirming with nothing selected shows an alert; otherwise the choice is stored and the editor
' closes.
Imports DrataVia.WFWorkflow.Objects

Partial Class LorvavexFormSelect1
    Inherits DrataVia.WFWorkflow.Services.UI.ComponentEditorFactory
    Public Overrides ReadOnly Property ModuloGuid As String
        Get
            Return "0FA6FCD3-77F2-4F92-BF7C-D4748D429C24"
        End Get
    End Property


    Dim _ActivityInfo As Atividade = Nothing
    Private ReadOnly Property ActivityInfo As Atividade
        Get
            ' Looked up once per page instance; later accesses reuse the cached object.
            If _ActivityInfo Is Nothing Then
                _ActivityInfo = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(Me.ItemId)
            End If
            Return _ActivityInfo
        End Get
    End Property

    Dim _CurrentProcess As Processo = Nothing
    Private ReadOnly Property CurrentProcess As Processo
        Get
            If _CurrentProcess Is Nothing Then
                ' Needs ActivityInfo first, so the chain is ItemId, then activity, then process.
                _CurrentProcess = DrataVia.WFWorkflow.Services.Processo.GetInfo(Me.ActivityInfo.ProcessoId)
            End If
            Return _CurrentProcess
        End Get
    End Property


    Dim _AreaId As Integer = 0
    Private ReadOnly Property AreaId As Integer
        Get
            ' Zero means "not loaded yet", so an area id that really is 0 is fetched again on
            ' every access.
            If _AreaId = 0 Then
                _AreaId = CurrentProcess.AreaId
            End If
            Return _AreaId
        End Get
    End Property


    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then
            ' carrega form
            TrataRegionalization()
            ' The list must be filled before LoadConfig, because a saved value can only be
            ' selected if it is already a list item.
            LoadFormsList()
            LoadConfig()
        End If
    End Sub

    Private Sub TrataRegionalization()
        Me.lblFormSel.Text = Management.MngGlossary.GetText("selectform")
        Me.btnok.Text = DrataVia.Globalization.Glossary.GetText("ok", Nothing)
        Me.btncancel.Value = DrataVia.Globalization.Glossary.GetText("cancel", Nothing)
        Me.btncancel.Attributes.Add("onclick", "CancelEdit();")
    End Sub

    Private Sub LoadFormsList()
        EditorTools.UpdateFormsDropDownList(ddlForms, AreaId)
    End Sub

    Private Sub LoadConfig()
        ' Only a non-blank saved value replaces the dropdown's default selection.
        If Not String.IsNullOrWhiteSpace(Engine.Workflow.Configuration.LorvavexFormSelect.GetFormSelectConfig(ActivityInfo)) Then
            ddlForms.SelectedValue = Engine.Workflow.Configuration.LorvavexFormSelect.GetFormSelectConfig(ActivityInfo)
        End If
    End Sub

    Private Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        If String.IsNullOrWhiteSpace(ddlForms.SelectedValue) Then
            ' The glossary text is placed inside a JavaScript string literal as is.
            Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & Lorvavex.Forms.Management.MngGlossary.GetText("E36") & " !');", True)
        Else
            ' atualizar config
            Lorvavex.Forms.Engine.Workflow.Configuration.LorvavexFormSelect.UpdateFormSelect(ActivityInfo, ddlForms.SelectedValue)
            CloseAndRefresh()
        End If
    End Sub


End Class
