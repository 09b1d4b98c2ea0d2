' Links the shortcut from the inherited ItemId to a destination shortcut picked from a list. On
' the first request, the list is filled with the process's shortcuts that have destination
' direction and whose node scope is compatible with the edited shortcut's node. On OK, the chosen
' destination's name, id and colour are copied onto the edited shortcut and saved. OnPreRender
' runs last and disables the form with a message when the list ended up empty.
Imports DrataVia.Globalization
Imports DrataVia.ValdaRex.UI
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services

Public Class ConnOrigin : Inherits ComponentEditorFactory

  Public Overrides ReadOnly Property ModuloGuid As String
    Get
      Return "770201C8-9E53-43DC-815D-FD1488B80075"
    End Get
  End Property

  Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    If Not IsPostBack Then
      TrataRegionalization()
      MontaCombo()
    End If
    Page.Title = String.Format(Glossary.GetText("edition"), Services.MngGlossary.GetText("shortcut").ToLower())
  End Sub

  Private Sub TrataRegionalization()
    lbldestino.Text = Services.MngGlossary.GetText("shortcut")
    btnok.Text = Glossary.GetText("ok")
    btncancel.Value = Glossary.GetText("cancel")
    btncancel.Attributes.Add("onclick", "CancelEdit();")
  End Sub
#Region " Combo "
  Private Sub MontaCombo()
    Dim itens = Services.Processo.Configuration.Atalho.List(ProcessId)
    Dim item = Services.Processo.Configuration.Atalho.GetInfo(ItemId)
    ' A null or empty list, or a missing edited shortcut, leaves the list empty, and OnPreRender
    ' turns that into the disabled state.
    If itens?.Any AndAlso item IsNot Nothing Then
      lstDestino.ClearSelection()
      Dim node1 = Services.Processo.Configuration.Node.GetInfo(item.PartId)
      If node1 IsNot Nothing Then
        For Each obj In itens
          Dim nodeDest = Services.Processo.Configuration.Node.GetInfo(obj.PartId)
          ' Entries must point to an existing node and have Destino direction; origin-side
          ' shortcuts are never offered.
          If nodeDest IsNot Nothing AndAlso obj.Direcao = Constantes.DirecaoLink.Destino Then
            ' Scopes match when they are equal or either one is blank. For example, an origin
            ' scope "X" accepts destinations with scope "X" or blank scope, but not "Y".
            If String.IsNullOrWhiteSpace(node1.Scope) OrElse
              String.IsNullOrWhiteSpace(nodeDest.Scope) OrElse
              node1.Scope = nodeDest.Scope Then
              Dim li As New System.Web.UI.WebControls.ListItem(obj.Nome, CStr(obj.Id))
              li.Selected = obj.Id = item.ParentId
              lstDestino.Items.Add(li)
              ' Once the current parent is in the list, the list is locked, so an existing link is
              ' shown but cannot be switched here.
              If obj.Id = item.ParentId Then
                lstDestino.Enabled = False
              End If
            End If
          End If
        Next
      End If
    End If

  End Sub
#End Region

  Protected Sub btnok_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnok.Click
    Dim item As DrataVia.WFWorkflow.Objects.Atalho
    item = Services.Processo.Configuration.Atalho.GetInfo(ItemId)
    If item Is Nothing OrElse item.Id < 1 Then
      CancelWindow()
      Exit Sub
    End If
    ' When no shortcut matches the selected id, the edited item keeps its current values but is
    ' still saved.
    Dim old = Services.Processo.Configuration.Atalho.GetInfo(CInt(lstDestino.SelectedValue))
    If old IsNot Nothing Then
      item.Nome = old.Nome
      item.ParentId = old.Id
      item.Cor = old.Cor
    End If
    Try
      Services.Processo.Configuration.Atalho.Update(item)
      CloseAndRefresh()
    Catch ex As Exception
      Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" & String.Format(Glossary.GetText("errupdatem"), Services.MngGlossary.GetText("shortcut")) & "');", True)
    End Try
  End Sub

  Protected Overrides Sub OnPreRender(e As EventArgs)
    MyBase.OnPreRender(e)
    ' The list is checked after the click handlers have run, so the enabled state reflects the
    ' list as it will be rendered.
    If lstDestino.Items.Count = 0 Then
      btnok.Enabled = False
      lstDestino.Enabled = False
      If msgDestino IsNot Nothing Then
        msgDestino.Visible = True
        msgDestino.InnerText = Services.MngGlossary.GetText("nodestinationshortcuts")
      End If
    Else
      btnok.Enabled = True
      msgDestino.Visible = False
    End If
  End Sub
End Class
