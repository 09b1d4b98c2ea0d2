' Edits one activity's name and its list of hierarchy entries, where each entry pairs a role with
' a name. The first load fills labels from the glossaries, reads the activity name into the form
' and binds the entries stored for ProcessId and ItemId. Later postbacks add or delete entries and
' rebind the list after each change, or save the name and close the window. Failures reach the
' user as startup alert scripts.
Imports System.Web
Imports DrataVia.ServerControls
Imports DrataVia.Objects.Interfaces
Imports DrataVia.AccessManagement.RoleManager
Imports DrataVia.WFWorkflow.Services.Processo
Imports DrataVia.WFWorkflow.Services.Processo.Configuration
Imports DrataVia.WFWorkflow.Services.UI
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Modules.Domain
Imports DrataVia.WFWorkflow.Modules.Objects
Imports DrataVia.Globalization
Imports System.Web.UI.WebControls

Namespace WFWorkflow.Modules.UI
Public Class HierarquiaSet
    Inherits ComponentEditorFactory

  Public Overrides ReadOnly Property ModuloGuid As String
    Get
      Return "49E8621B-E087-45B7-856B-F00A632B37A4"
    End Get
  End Property

  Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

    ' Runs only on the first request; on postback, refilling would overwrite the name the user
    ' typed into txtnome.
    If Not IsPostBack Then

      TrataRegionalization()

      RecuperaNome()

      BindList()

    End If
  End Sub

  Private Sub TrataRegionalization()
    lblnome.Text = Glossary.GetText("name", Nothing)
    lblrole.Text = Glossary.GetText("group", Nothing)
    lblhiername.Text = MngGlossary.GetText("hier")
    btnadd.Text = String.Format(Glossary.GetText("add", Nothing), "")
    btnok.Text = Glossary.GetText("ok", Nothing)
    btncancel.Value = Glossary.GetText("cancel", Nothing)
    btncancel.Attributes.Add("onclick", "CancelEdit();")
    obrnome.ErrorMessage = Glossary.GetText("required", Nothing)
  End Sub

  Private Sub RecuperaNome()

    Dim act As Global.DrataVia.WFWorkflow.Objects.Atividade = Global.DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(ItemId)

    If act Is Nothing OrElse act.Id < 1 Then CancelWindow()

    txtnome.Text = act.Nome

  End Sub

  Private Sub BindList()

    ' Reloads from the store on every bind, using the same query that btnadd_Click uses for its
    ' duplicate check.
    lsthier.DataSource = Global.DrataVia.WFWorkflow.Modules.Domain.Hierarquia.List(ProcessId, ItemId, 0, True)
    lsthier.DataBind()

  End Sub

  Private Sub lsthier_ItemDataBound(sender As Object, e As DataListItemEventArgs) Handles lsthier.ItemDataBound


    ' Header, footer and separator rows have no data item and no lnkDelete or lblmapping control,
    ' so they are skipped.
    If e.Item.ItemType <> ListItemType.AlternatingItem And e.Item.ItemType <> ListItemType.Item Then Return

    Dim lnk As LinkButton = CType(e.Item.FindControl("lnkDelete"), LinkButton)
    ' The entry's Codigo is carried in the button and read back with CInt in lsthier_ItemCommand.
    lnk.CommandArgument = CType(e.Item.DataItem, Global.DrataVia.WFWorkflow.Modules.Objects.Hierarquia).Codigo

    Dim lbl As Label = CType(e.Item.FindControl("lblmapping"), Label)
    Dim rng As IRole

    rng = RoleManagement.GetRole(CType(e.Item.DataItem, Global.DrataVia.WFWorkflow.Modules.Objects.Hierarquia).RoleId)

    ' Both parts are HTML-encoded, so role "Sales" and name "Manager" show as "Sales ->Manager";
    ' if the role is not found, the label stays blank.
    If Not rng Is Nothing Then lbl.Text = HttpUtility.HtmlEncode(rng.Name) & " ->" & HttpUtility.HtmlEncode(CType(e.Item.DataItem, Global.DrataVia.WFWorkflow.Modules.Objects.Hierarquia).Nome)


  End Sub

  Private Sub lsthier_ItemCommand(source As Object, e As DataListCommandEventArgs) Handles lsthier.ItemCommand

    ' ToUpper makes the command name match regardless of its case.
    If e.CommandName.ToUpper = "DELETE" Then

      Global.DrataVia.WFWorkflow.Modules.Domain.Hierarquia.Delete(CInt(e.CommandArgument))

      BindList()

    End If

  End Sub

  Private Sub btnadd_Click(sender As Object, e As EventArgs) Handles btnadd.Click

    ' Requires a nonzero role and a non-empty name; a name of only spaces still passes this check.
    If CInt(rpkRole.SelectedValue) = 0 OrElse txthiername.Text = "" Then Exit Sub

    Dim hier As IEnumerable(Of Global.DrataVia.WFWorkflow.Modules.Objects.Hierarquia) = Global.DrataVia.WFWorkflow.Modules.Domain.Hierarquia.List(ProcessId, ItemId, 0, True)

    For i As Int32 = 0 To hier.Count - 1

      ' Names are compared after trimming but with case kept, so " Boss" matches "Boss" while
      ' "boss" does not.
      If hier(i).Nome.Trim = txthiername.Text.Trim Then
        Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & MngGlossary.GetText("duphier") & "');", True)
        Exit Sub
      End If


    Next

    Dim r As New Global.DrataVia.WFWorkflow.Modules.Objects.Hierarquia

    With r
      .AtividadeId = ItemId
      .Nome = txthiername.Text
      .RoleId = CInt(rpkRole.SelectedValue)
      .Parent = 0
      .ProcessoId = ProcessId
    End With

    ' A result below 1 means the entry was not created.
    If Global.DrataVia.WFWorkflow.Modules.Domain.Hierarquia.Create(r) < 1 Then
      Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & MngGlossary.GetText("errhier") & "');", True)
      Exit Sub
    End If

    BindList()

  End Sub

  Protected Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click

    ' The activity is read again so that only its name changes.
    Dim act As Global.DrataVia.WFWorkflow.Objects.Atividade = Global.DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(ItemId)

    If act Is Nothing OrElse act.Id < 1 Then CancelWindow()

    act.Nome = txtnome.Text

    ' CloseAndRefresh sits inside the Try, so the window stays open if Update throws.
    Try
      Global.DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.Update(act)
      CloseAndRefresh()

    Catch ex As Exception

      Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & String.Format(Glossary.GetText("errupdatem", Nothing), MngGlossary.GetText("hier")) & "');", True)

    End Try

  End Sub

End Class
End Namespace
