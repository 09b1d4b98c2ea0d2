' Edit page for one decision record. On the first request it fills the labels, button and
' validator messages with localized text, then loads the decision identified by ItemId into the
' input fields. On OK it reloads the same record, copies the field values onto it and saves it. A
' missing record closes the window in both paths, and a failed save shows an alert.
Imports DrataVia.DataMapper
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.ValdaRex.UI
Imports DrataVia.Globalization

Public Partial Class Decisao
    Inherits ComponentEditorFactory

    ''' <summary>
    ''' Overrides the base class's identifier with a fixed string.
    ''' </summary>
    Public Overrides ReadOnly Property ModuloGuid() As String
        Get
            Return "BBBC9B8A-85BE-4046-AF9B-E5FEAE6912C3"
        End Get
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Runs only on the first request, so on postback the posted field values are not
        ' overwritten by stored ones.
        If (Not IsPostBack) Then
            TrataRegionalization()
            RestoreItem()
        End If
        ' Set on every request, including postbacks.
        Page.Title = String.Format(Glossary.GetText("edition"), MngGlossary.GetText("decision").ToLower)
    End Sub

    Private Sub TrataRegionalization()
        lbldecisao.Text = MngGlossary.GetText("decision")
        lblqtdassina.Text = MngGlossary.GetText("quantity")
        lblordem.Text = MngGlossary.GetText("order")
        chkassinatura.Text = MngGlossary.GetText("reqpwd")
        lblstatus.Text = MngGlossary.GetText("status")

        btnok.Text = Glossary.GetText("ok")
        btncancel.Value = Glossary.GetText("cancel")
        btncancel.Attributes.Add("onclick", "CancelEdit();")

        obrdecisao.ErrorMessage = Glossary.GetText("required")
        vlqtdassina.ErrorMessage = Glossary.GetText("errnumber")
        vlordem.ErrorMessage = Glossary.GetText("errnumber")
    End Sub

    Private Sub RestoreItem()
        Dim objCurrentDecision As Global.DrataVia.WFWorkflow.Objects.Decisao = Services.Processo.Configuration.Decisao.GetInfo(Me.ItemId)
        ' A missing record or an Id below 1 closes the window instead of showing an empty form.
        If objCurrentDecision Is Nothing OrElse objCurrentDecision.Id < 1 Then
            CancelWindow()
            Exit Sub
        End If

        txtdecisao.Text = objCurrentDecision.Nome
        txtstatus.Text = objCurrentDecision.Status
        txtqtdassina.Text = CStr(CInt(objCurrentDecision.QtdUsers))
        txtordem.Text = CStr(CInt(objCurrentDecision.Ordem))
        chkassinatura.Checked = objCurrentDecision.Assinar
    End Sub

    Protected Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        ' A name made only of a number, such as "12", is rejected before anything is loaded or
        ' saved.
        If IsNumeric(txtdecisao.Text) Then
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" + MngGlossary.GetText("errdecnumeric") + "');", True)
            Exit Sub
        End If
        ' The record is fetched again rather than carried between requests, with the same guard as
        ' RestoreItem.
        Dim objCurrentDecision As Global.DrataVia.WFWorkflow.Objects.Decisao = Services.Processo.Configuration.Decisao.GetInfo(Me.ItemId)
        If objCurrentDecision Is Nothing OrElse objCurrentDecision.Id < 1 Then
            CancelWindow()
            Exit Sub
        End If

        objCurrentDecision.Nome = txtdecisao.Text
        objCurrentDecision.Status = txtstatus.Text
        ' Blank fields get defaults: a quantity of "  " becomes 0, and a blank order becomes 1.
        objCurrentDecision.QtdUsers = CShort(IIf(txtqtdassina.Text.Trim() <> "", txtqtdassina.Text, 0))
        objCurrentDecision.Ordem = CShort(IIf(txtordem.Text.Trim() <> "", txtordem.Text, 1))
        objCurrentDecision.Assinar = chkassinatura.Checked
        Try
            Services.Processo.Configuration.Decisao.Update(objCurrentDecision)
            ' The window closes only after Update returns without an exception.
            Me.CloseAndRefresh()
        Catch ex As Exception
            ' On failure the window stays open with the user's edits in place.
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" + String.Format(Glossary.GetText("errupdatem"), MngGlossary.GetText("decision")) + "');", True)
        End Try
    End Sub
End Class
