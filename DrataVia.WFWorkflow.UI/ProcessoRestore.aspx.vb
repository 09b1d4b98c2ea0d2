' Restores a workflow process from a saved restore point or from an uploaded file, in three steps
' shown as three panels: start, confirm and result. On first load the page reads the process id
' from the query string and fills the restore point list. Picking a point, or uploading a file,
' stores the file name and calls PrepareRestore, which lists the planned actions. Confirming then
' runs the restore and lists its messages. ProcessId and RestoreFileName live in view state so
' that each postback step sees the values set by the step before.
Imports System.Web.UI
Imports DrataVia.WFWorkflow.Objects.Execucao.Restore
Imports DrataVia.WFWorkflow.Objects.Execucao.Export
Imports DrataVia.WFWorkflow.Objects
Imports WFService = DrataVia.WFWorkflow.Services
Imports System.Web.UI.WebControls
Imports WFGlossary = DrataVia.WFWorkflow.Services.MngGlossary
Imports DrataVia.Library
Imports DrataVia.Globalization
Imports DrataVia.WFWorkflow.Objects.ImportResult
Imports System.IO


Public Class ProcessoRestore
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Kept in view state across postbacks; before it is set, CInt of the missing entry gives 0.
    ''' </summary>
    Public Property ProcessId As Integer
        Get
            Return CInt(ViewState.Item("ProcessId"))
        End Get
        Set(ByVal value As Integer)
            ViewState.Add("ProcessId", value)
        End Set
    End Property

    ''' <summary>
    ''' Holds either a restore point's FileName taken from the dropdown value or the full path of an
    ''' uploaded file; both go to the same import calls.
    ''' </summary>
    Public Property RestoreFileName As String
        Get
            Return CStr(ViewState.Item("RestoreFileName"))
        End Get
        Set(ByVal value As String)
            ViewState.Add("RestoreFileName", value)
        End Set
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        LoadPage()

    End Sub
    Private Sub LoadPage()
        Dim sc = ScriptManager.GetCurrent(Me.Page)
        ' Makes a partial postback wait as long as the server lets the request run, since
        ' preparing and running a restore can be slow.
        If sc IsNot Nothing Then sc.AsyncPostBackTimeout = Server.ScriptTimeout

        ' Controls are only set up on the first request; on postbacks the dropdown items come back
        ' from view state, so adding them again would duplicate them.
        If Not Page.IsPostBack Then
            pnlStart.Visible = True
            pnlConfirm.Visible = False
            TrataRegionalization()
            LoadRestorePoints()
        End If
        Me.Title = WFGlossary.GetText("wfrestore")
    End Sub
    Private Sub TrataRegionalization()
        lblPoints.Text = WFGlossary.GetText("selrestore")
        btnPrepare.Text = WFGlossary.GetText("preprestore")
        btnPrepCancel.Value = Glossary.GetText("cancel", Nothing)
        btnPrepCancel.Attributes.Add("onclick", "CancelEdit();")
        btnConfirmOk.Text = Glossary.GetText("ok", Nothing)
        btnConfirmCancel.Value = Glossary.GetText("cancel", Nothing)
        btnConfirmCancel.Attributes.Add("onclick", "CancelEdit();")

        btnClose.Value = WFGlossary.GetText("close")
        btnClose.Attributes.Add("onclick", "CloseAndRebind();")
    End Sub
    Private Sub LoadRestorePoints()
        ProcessId = DrataVia.Library.Encryption.DecNumber(Request.Item("ID"))
        ' A query value that decodes to less than 1 is treated as no process, and the page fails.
        If ProcessId < 1 Then
            Throw New Exception("Workflow information not found!")
        End If

        Dim points As IEnumerable(Of RestorePointInfo) = WFService.Processo.Import.ListRestorePoints(ProcessId)
        ' With points, a placeholder with an empty value comes first, then the optional FILE
        ' entry, then the points newest first. AutoPostBack makes a selection raise
        ' SelectedIndexChanged.
        If points IsNot Nothing AndAlso points.Any() Then
            ddlpoints.Items.Add(New ListItem("Selecione", String.Empty))
            ' The setting is read as False when it is absent.
            If Settings.GetSetting(Of Boolean)("Lorvavex.Process.AllowFileRestore", False) Then
                ddlpoints.Items.Add(New ListItem("Recuperar de um arquivo", "FILE"))
            End If
            'ordenar por data de snapshot do arquivo
            For Each item In (From
                p In points
                Select p
                Order By p.FileTimestamp Descending)
                ddlpoints.Items.Add(New ListItem(item.FileAlias, item.FileName))
            Next
            ddlpoints.AutoPostBack = True
            HideFile()
        Else
            ' Without points, the dropdown is disabled and holds one item: either FILE, with the
            ' upload shown at once, or an empty-valued notice with no way to continue.
            If Settings.GetSetting(Of Boolean)("Lorvavex.Process.AllowFileRestore", False) Then
                ddlpoints.Items.Add(New ListItem("Recuperar de um arquivo", "FILE"))
                ddlpoints.SelectedIndex = 0
                ddlpoints.Enabled = False
                pointsel.Visible = False
                ShowFile()
            Else
                ddlpoints.Items.Add(New ListItem("Nenhum ponto de recuperação encontrado", ""))
                ddlpoints.SelectedIndex = 0
                HideFile()
                ddlpoints.Enabled = False
            End If
        End If

    End Sub

    Private Sub HideFile()
        fileupl.Visible = False
        btnPrepare.Visible = False
    End Sub
    Private Sub ShowFile()
        fileupl.Visible = True
        btnPrepare.Visible = True
    End Sub

    Private Sub ddlpoints_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlpoints.SelectedIndexChanged
        ' An empty value, such as the placeholder, hides the upload, and "FILE" shows it. Any
        ' other value is a restore point file name and goes straight to preparation.
        If String.IsNullOrWhiteSpace(ddlpoints.SelectedValue) Then
            HideFile()
        ElseIf ddlpoints.SelectedValue = "FILE" Then
            ShowFile()
        Else
            pnlStart.Visible = False
            pnlConfirm.Visible = True

            RestoreFileName = ddlpoints.SelectedValue
            PrepareRestore()
        End If
    End Sub

    Private Sub btnPrepare_Click(sender As Object, e As EventArgs) Handles btnPrepare.Click
        ' Nothing happens if no file was chosen. The upload is saved under the process admin path
        ' in a "!RESTORE" folder, and a file with the same name is deleted first, so a new upload
        ' replaces it.
        If fupWorkflow.FileName <> "" Then
            Dim restorePath = WFService.Processo.GetAdminPath(WFService.Processo.GetInfo(ProcessId), True)
            restorePath = Path.Combine(restorePath, "!RESTORE")
            Folders.Create(restorePath, Nothing)
            restorePath = Path.Combine(restorePath, fupWorkflow.FileName)
            If Files.FileExists(restorePath) Then Files.DeleteFile(restorePath, Nothing)
            fupWorkflow.SaveAs(restorePath)
            RestoreFileName = restorePath
            PrepareRestore()
        End If
    End Sub

    Private Sub PrepareRestore()
        Dim processo As Objects.Processo = WFService.Processo.GetInfo(ProcessId)
        ' Loads the restore file against the process's area and id; ActionSummary holds the
        ' messages the repeater renders through BindMessages.
        Dim ips = WFService.Processo.Import.CarregaParametros(RestoreFileName, processo.AreaId, processo.Id)
        rptActions.DataSource = ips.ActionSummary
        rptActions.DataBind()

        pnlStart.Visible = False
        pnlConfirm.Visible = True
        pnlResult.Visible = False

        ' Confirmation is only possible when preparation reported no execution error.
        btnConfirmOk.Enabled = Not ips.HasExecutionError
    End Sub

    Private Sub rptActions_ItemDataBound(sender As Object, e As Web.UI.WebControls.RepeaterItemEventArgs) Handles rptActions.ItemDataBound
        BindMessages(sender, e)
    End Sub
    ''' <summary>
    ''' Shared by both repeaters, and header and footer rows are skipped. Each item template must
    ''' contain labels named lbltype and lblMessage. A message type other than Warning or Error is
    ''' shown as OK.
    ''' </summary>
    Private Sub BindMessages(sender As Object, e As Web.UI.WebControls.RepeaterItemEventArgs)
        If e.Item.ItemType = ListItemType.Item OrElse e.Item.ItemType = ListItemType.AlternatingItem Then
            If e.Item.DataItem IsNot Nothing Then
                Dim msg As ImportMessage = CType(e.Item.DataItem, ImportMessage)
                Dim lbltype As Label = CType(e.Item.FindControl("lbltype"), Label)
                Dim classe As String = String.Empty
                Dim Texto As String = String.Empty
                Select Case msg.Type
                    Case MessageType.Warning
                        classe = "messageWarning"
                        Texto = DrataVia.WFWorkflow.Services.MngGlossary.GetText("impwarning")
                    Case MessageType.Error
                        classe = "messageError"
                        Texto = DrataVia.WFWorkflow.Services.MngGlossary.GetText("imperror")
                    Case Else
                        classe = "messageOK"
                        Texto = DrataVia.WFWorkflow.Services.MngGlossary.GetText("impok")
                End Select
                lbltype.Text = Texto
                lbltype.CssClass = classe

                Dim lblmsg As Label = CType(e.Item.FindControl("lblMessage"), Label)
                lblmsg.Text = msg.Message
                lblmsg.CssClass = classe
            End If
        End If
    End Sub

    Private Sub rptMessages_ItemDataBound(sender As Object, e As Web.UI.WebControls.RepeaterItemEventArgs) Handles rptMessages.ItemDataBound
        BindMessages(sender, e)
    End Sub

    Private Sub btnConfirmOk_Click(sender As Object, e As EventArgs) Handles btnConfirmOk.Click
        pnlStart.Visible = False
        pnlConfirm.Visible = False
        pnlResult.Visible = True
        Dim processo As Objects.Processo = WFService.Processo.GetInfo(ProcessId)
        ' Uses the same RestoreFileName that PrepareRestore loaded. On an Errors result the title
        ' carries only the process name; otherwise it also shows the ProcessId returned by the
        ' restore.
        Dim iRes As Objects.ImportResult = WFService.Processo.Import.RestoreProcess(RestoreFileName, ProcessId)
        If iRes.Result = Objects.ImportResult.ResultType.Errors Then
            lblresultTitle.Text = String.Format(DrataVia.WFWorkflow.Services.MngGlossary.GetText("imperrupdate"), processo.Nome)
        Else
            lblresultTitle.Text = String.Format(DrataVia.WFWorkflow.Services.MngGlossary.GetText("impokupdate"), processo.Nome, iRes.ProcessId)
        End If

        rptMessages.DataSource = iRes.Messages
        rptMessages.DataBind()
    End Sub

End Class
