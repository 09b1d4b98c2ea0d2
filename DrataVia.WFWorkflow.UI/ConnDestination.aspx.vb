' Edits the name and colour of the shortcut whose id comes from the inherited ItemId. On the first
' request, the labels are localized and the fields are filled from the stored record; the window
' is closed if no record is found. On OK, the record is read again and the trimmed form values are
' applied. The save is rejected when the colour is blank or the name clashes with another
' shortcut; otherwise the record is updated and the window closes with a refresh.
Imports DrataVia.Globalization

Public Class ConnDestination : Inherits ComponentEditorFactory

  Public Overrides ReadOnly Property ModuloGuid As String
    Get
      Return "37B6BBD5-491B-4BC1-9A8B-E8769A62BFDA"
    End Get
  End Property

  Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    ' Filling happens only on the first request so that, on postback, the values the user typed
    ' are not overwritten by the stored ones.
    If Not IsPostBack Then
      TrataRegionalization()
      RestoreItem()
    End If
    Page.Title = String.Format(Glossary.GetText("edition"), Services.MngGlossary.GetText("shortcut").ToLower())
  End Sub

  Private Sub TrataRegionalization()
    lblnome.Text = Services.MngGlossary.GetText("name")
    lblcor.Text = Services.MngGlossary.GetText("color")
    btnok.Text = Glossary.GetText("ok")
    btncancel.Value = Glossary.GetText("cancel")
    btncancel.Attributes.Add("onclick", "CancelEdit();")
    obrnome.ErrorMessage = Glossary.GetText("required")
  End Sub

  Private Sub RestoreItem()
    Dim item = Services.Processo.Configuration.Atalho.GetInfo(ItemId)
    ' An Id below 1 counts as no record, so the window is closed instead of showing an empty form.
    If item Is Nothing OrElse item.Id < 1 Then
      CancelWindow()
      Exit Sub
    End If
    txtnome.Text = item.Nome
    cpkCor.Text = item.Cor
  End Sub

  Protected Sub btnok_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnok.Click
    ' The record is read again here instead of being kept from the load, so only Nome and Cor come
    ' from the form and every other field keeps its stored value.
    Dim item = Services.Processo.Configuration.Atalho.GetInfo(ItemId)
    If item Is Nothing OrElse item.Id < 1 Then
      CancelWindow()
      Exit Sub
    End If
    item.Nome = txtnome.Text.Trim
    item.Cor = cpkCor.Text.Trim
    ' The check runs after trimming, so a colour made only of spaces is refused with an alert and
    ' nothing is saved.
    If String.IsNullOrWhiteSpace(item.Cor) Then
      Page.ClientScript.RegisterStartupScript(Page.GetType, "Close", String.Format("alert('{0}');", Services.MngGlossary.GetText("errnocolor")), True)
      Exit Sub
    End If
    ' A clash means the same process, same Direcao and same Nome, with the shortcut itself
    ' excluded. For example, renaming shortcut 5 to "A" fails if shortcut 7 in that direction is
    ' already "A", while keeping its own name passes.
    Dim itens = (From j In Services.Processo.Configuration.Atalho.List(item.ProcessoId) Where j.Direcao = item.Direcao AndAlso j.Nome = item.Nome AndAlso Not j.Id = item.Id)
    Dim itemsexist As Boolean = (From r As Objects.Atalho In itens Select r).Any()
    If itemsexist Then
      Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" & Services.MngGlossary.GetText("errshortcut") & "');", True)
      Exit Sub
    End If
    ' If Update throws, an alert is shown and the window stays open for another try.
    Try
      Services.Processo.Configuration.Atalho.Update(item)
      CloseAndRefresh()
    Catch ex As Exception
      Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" & String.Format(Glossary.GetText("errupdatem"), Services.MngGlossary.GetText("shortcut")) & "');", True)
    End Try

  End Sub

End Class
