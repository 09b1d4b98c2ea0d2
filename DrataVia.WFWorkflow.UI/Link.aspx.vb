' Edits the status text of a workflow event. On first load it fetches the event by the page's item
' id and shows its status. On OK it fetches the event again, overwrites the status from the text
' box, saves the event and closes the window, or shows a localized alert if saving throws.
Imports DrataVia.Globalization.Glossary
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services
Imports EventoConfig = DrataVia.WFWorkflow.Services.Processo.Configuration.Evento

Public Class Link
    Inherits ComponentEditorFactory

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            ' The object kind is set to LINK only on the first request, before the link is
            ' restored.
            ObjectType = "LINK"

            TrataRegionalization()
            RestoreLink()
        End If
        Page.Title = String.Format(GetText("edition"), MngGlossary.GetText("link").ToLower)
    End Sub

    Private Sub TrataRegionalization()
        lblstatus.Text = MngGlossary.GetText("status")
        btnok.Text = GetText("ok")
        btncancel.Value = GetText("cancel")
        btncancel.Attributes.Add("onclick", "CancelEdit();")
    End Sub

    Private Sub RestoreLink()
        Dim eventoAtual As Evento = EventoConfig.GetInfo(Me.ItemId)
        If eventoAtual Is Nothing OrElse eventoAtual.Id < 1 Then CancelWindow()
        txtstatus.Text = eventoAtual.Status
    End Sub

    Protected Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        ' The event is reloaded instead of being kept from the first request, so only Status
        ' changes and every other field keeps its stored value.
        Dim eventoAtual As Evento = EventoConfig.GetInfo(Me.ItemId)
        If eventoAtual Is Nothing OrElse eventoAtual.Id < 1 Then CancelWindow() : Exit Sub

        eventoAtual.Status = txtstatus.Text

        Try
            EventoConfig.Update(eventoAtual)
            CloseAndRefresh()
        Catch ex As Exception
            Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & String.Format(GetText("errupdatem"), MngGlossary.GetText("link")) & "');", True)
        End Try
    End Sub
End Class
