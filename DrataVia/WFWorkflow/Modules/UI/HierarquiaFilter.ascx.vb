' A user control that edits an activity's name and the hierarchy entries mapped to it, each entry
' pairing an item picked from a process-wide list with a role. On the first request it sets
' localized captions, fills the name box from the activity looked up by ItemId, fills the dropdown
' with the process's entries and binds the activity's current mappings to a data list. Adding
' checks both selections, refuses a parent the activity already has, creates the record and
' rebinds. Deleting removes a record by Codigo and rebinds. OK saves only the name and closes the
' window.
Imports System.Web.UI.WebControls
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade

Namespace WFWorkflow.Modules.UI
Public Class HierarquiaFilter
    Inherits Services.UI.ComponentEditorFactory


    Public Overrides ReadOnly Property ModuloGuid As String
        Get
            Return "79CA6394-5884-42FF-9946-87CD68763CA2"
        End Get
    End Property


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Setup runs only on the first request. Load fires before click handlers, so rebinding the
        ' dropdown on postbacks would reset the selection that btnadd_Click reads.
        If Not IsPostBack Then
            TrataRegionalization()
            RecuperaNome()
            LoadCombo()
            BindList()
        End If
    End Sub

    Private Sub TrataRegionalization()
        Me.lblnome.Text = Globalization.Glossary.GetText("name")


        Me.lblrole.Text = Globalization.Glossary.GetText("group")

        Me.lblhiername.Text = Domain.MngGlossary.GetText("hier")

        Me.btnadd.Text = String.Format(Globalization.Glossary.GetText("add"), "")
        Me.btnok.Text = Globalization.Glossary.GetText("ok")
        Me.btncancel.Value = Globalization.Glossary.GetText("cancel")
        ' Cancel is wired to the client script CancelEdit, not to a server handler.
        Me.btncancel.Attributes.Add("onclick", "CancelEdit();")
        Me.obrnome.ErrorMessage = Globalization.Glossary.GetText("required")

    End Sub


    Private Sub RecuperaNome()

        Dim Atividade As WFWorkflow.Objects.Atividade = WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(ItemId)

        If (Atividade Is Nothing) OrElse (Atividade.Id < 1) Then
            CancelWindow()
        End If

        Me.txtnome.Text = Atividade.Nome

    End Sub

    Private Sub LoadCombo()
        lsthierarquia.DataTextField = "Nome"
        lsthierarquia.DataValueField = "Codigo"
        ' Codigo becomes each option's value, and btnadd_Click later reads it as the new record's
        ' Parent.
        lsthierarquia.DataSource = Domain.Hierarquia.List(ProcessId, -1, 0, True)
        lsthierarquia.DataBind()
    End Sub

    Private Sub BindList()
        ' Lists only this activity's entries. It is called again after each add or delete so the
        ' list shows the change.
        lsthier.DataSource = Domain.Hierarquia.List(ProcessId, ItemId, 0, False)
        lsthier.DataBind()
    End Sub

    Private Sub lsthier_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.DataListItemEventArgs) Handles lsthier.ItemDataBound
        ' Only data rows carry a DataItem; header, footer and separator rows are skipped.
        If (e.Item.ItemType = ListItemType.AlternatingItem) Or (e.Item.ItemType = ListItemType.Item) Then

            ' The delete link carries the record's Codigo, which lsthier_ItemCommand reads back as
            ' CommandArgument.
            DirectCast(e.Item.FindControl("lnkDelete"), LinkButton).CommandArgument = DirectCast(e.Item.DataItem, Objects.Hierarquia).Codigo

            Dim lblmapping As Label = DirectCast(e.Item.FindControl("lblmapping"), Label)

            Dim Role As DrataVia.Objects.Interfaces.IRole = AccessManagement.RoleManager.RoleManagement.GetRole(DirectCast(e.Item.DataItem, Objects.Hierarquia).RoleId)

            ' Shows "Nome ->RoleName", or "Nome ->N/A" when GetRole returns Nothing for the stored
            ' RoleId.
            If Role IsNot Nothing Then
                lblmapping.Text = DirectCast(e.Item.DataItem, Objects.Hierarquia).Nome & " ->" & Role.Name
            Else
                lblmapping.Text = DirectCast(e.Item.DataItem, Objects.Hierarquia).Nome & " ->N/A"

            End If

        End If
    End Sub

    Private Sub lsthier_ItemCommand(source As Object, e As System.Web.UI.WebControls.DataListCommandEventArgs) Handles lsthier.ItemCommand
        ' ToUpper makes the match case-insensitive, so "Delete" and "delete" both trigger removal.
        If e.CommandName.ToUpper = "DELETE" Then
            Domain.Hierarquia.Delete(CInt(e.CommandArgument))
            BindList()
        End If
    End Sub


    Private Sub btnadd_Click(sender As Object, e As System.EventArgs) Handles btnadd.Click

        Dim parentCodigo As Double

        ' An empty or non-numeric selection becomes -1, which the next check treats as nothing
        ' chosen.
        If Not Double.TryParse(lsthierarquia.SelectedValue, parentCodigo) Then
            parentCodigo = -1
        Else
            parentCodigo = CDbl(lsthierarquia.SelectedValue)
        End If

        ' Both a non-zero role and a parent of zero or more are required. For example, role "0"
        ' with parent 5 exits with no message.
        If (CInt(rpkRole.SelectedValue) = 0) OrElse (parentCodigo < 0) Then
            Exit Sub
        End If

        Dim cont As Integer

        Dim currenthier = Domain.Hierarquia.List(ProcessId, ItemId, 0, False)

        ' If any existing mapping already has the selected entry as its Parent, an alert shows and
        ' nothing is created. Each entry is therefore mapped at most once per activity.
        For cont = 0 To (currenthier.Count - 1)
            If (currenthier(cont).Parent = CInt(lsthierarquia.SelectedValue)) Then

                Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & Domain.MngGlossary.GetText("duphier") & "');", True)
                Exit Sub
            End If


        Next

        ' The new record takes the dropdown text as its name and the dropdown value as its parent,
        ' and links to this activity and process.
        Dim novaHierarquia As New Objects.Hierarquia
        With novaHierarquia
            .AtividadeId = ItemId
            .Nome = lsthierarquia.SelectedItem.Text
            .RoleId = CInt(rpkRole.SelectedValue)
            .Parent = CInt(lsthierarquia.SelectedValue)
            .ProcessoId = ProcessId

        End With

        ' A result below 1 counts as failure: the code shows an alert and skips the rebind.
        If Domain.Hierarquia.Create(novaHierarquia) < 1 Then
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & Domain.MngGlossary.GetText("errhier") & "');", True)
            Exit Sub
        End If

        BindList()
    End Sub

    Protected Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        ' The activity is fetched again so that only Nome changes and its other fields are saved
        ' as stored.
        Dim atividadeInfo As WFWorkflow.Objects.Atividade = WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(ItemId)

        If atividadeInfo Is Nothing OrElse atividadeInfo.Id < 1 Then
            CancelWindow()
        End If

        atividadeInfo.Nome = txtnome.Text

        Try
            WFWorkflow.Services.Processo.Configuration.Atividade.Update(atividadeInfo)

            ' This runs only if Update doesn't throw. Otherwise a localized error alert appears
            ' and the window stays open.
            CloseAndRefresh()

        Catch exp As Exception
            Me.Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & String.Format(Globalization.Glossary.GetText("errupdatem"), Domain.MngGlossary.GetText("hier")) & "');", True)
        End Try

    End Sub

End Class
End Namespace
