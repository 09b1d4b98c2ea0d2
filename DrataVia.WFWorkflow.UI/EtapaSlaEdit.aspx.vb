' Edit dialog for one SLA record, opened from the list page with the encoded id in the query
' string. On the first load the id is decoded into ViewState, the labels are localized and the
' stored values are copied into the form. The OK button reloads the record, applies the form
' values and either creates or updates it. On success it registers CloseAndRebind(); on failure it
' shows an alert and leaves the dialog open.
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services.Processo
Imports DrataVia.WFWorkflow.Services.Processo.Configuration
Imports DrataVia.ValdaRex.PortalCore.Security
Imports DrataVia.Library.Encryption
Imports DrataVia.Globalization

Partial Public Class EtapaSlaEdit
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Kept in ViewState so the id survives postbacks. Zero means a new record.
    ''' </summary>
    Private Property EtapaSlaId As Integer
        Get
            If ViewState("EtapaSlaId") Is Nothing Then Return 0
            Return ViewState("EtapaSlaId")
        End Get
        Set(value As Integer)
            ViewState.Add("EtapaSlaId", value)
        End Set
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ValdaRex.PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/WFWorkflow/EtapaSla.aspx")
        If Not IsPostBack Then
            ' Without an id the property stays 0, which later leads to a create.
            If Not String.IsNullOrEmpty(Request("id")) Then EtapaSlaId = DecNumber(Request("id"))
            TrataRegionalization()
            RestoreValues()
        End If

        Page.Title = String.Format(Glossary.GetText("edition", Nothing), MngGlossary.GetText("msgsla").ToLower)
    End Sub



    Private Sub RestoreValues()
        Dim eItem As Objects.EtapaSla = SLA.GetInfo(EtapaSlaId)
        ' For id 0, or an id that does not resolve, GetInfo may return Nothing, and the fields
        ' then stay at their markup defaults.
        If eItem IsNot Nothing Then
            With eItem
                txtNome.Text = .Nome
                cpkCor.Text = .Cor
                chkAtraso.Checked = .GeraAtraso
                txtOrdem.Text = .Ordem.ToString
            End With
        End If
    End Sub

    Private Sub TrataRegionalization()
        lblNome.Text = Glossary.GetText("name", Nothing)
        lblCor.Text = MngGlossary.GetText("color")
        obrnome.Text = Glossary.GetText("required", Nothing)
        btnok.Text = Glossary.GetText("ok", Nothing)
        btncancel.Value = Glossary.GetText("cancel", Nothing)
        chkAtraso.Text = MngGlossary.GetText("defdelay")
        reqOrdem.Text = Glossary.GetText("required", Nothing)
        vlOrdem.Text = MngGlossary.GetText("errnumeric")
        lblOrdem.Text = MngGlossary.GetText("order")
    End Sub

    Protected Sub btnok_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnok.Click
        Try
            ' The record is re-read so any properties the form does not show keep their stored
            ' values.
            Dim eItem As Objects.EtapaSla = SLA.GetInfo(EtapaSlaId)
            If eItem Is Nothing OrElse eItem.Id = 0 Then eItem = New Objects.EtapaSla
            ' A non-numeric order is ignored, and the loaded (or default) order stays.
            If IsNumeric(txtOrdem.Text) Then eItem.Ordem = CInt(txtOrdem.Text)
            With eItem
                .GeraAtraso = chkAtraso.Checked
                .Nome = txtNome.Text
                .Cor = cpkCor.Text
                ' Colour is required. The check comes after assignment but before saving, so
                ' nothing is written and the dialog stays open.
                If String.IsNullOrWhiteSpace(.Cor) Then
                    Page.ClientScript.RegisterStartupScript(Page.GetType, "Close", String.Format("alert('{0}');", MngGlossary.GetText("errnocolor")), True)
                    Exit Sub
                End If
                ' Id 0 marks a new object, so it goes to Create. Otherwise it goes to Update.
                If .Id = 0 Then
                    SLA.Create(eItem)
                Else
                    SLA.Update(eItem)
                End If
            End With
            Page.ClientScript.RegisterStartupScript(Page.GetType, "Close", "CloseAndRebind();", True)
        Catch e1 As Objects.EtapaSla.FaltaAtraso
            ' Every outcome registers under the same "Close" key, so at most one of these scripts
            ' runs per request.
            Page.ClientScript.RegisterStartupScript(Page.GetType, "Close", String.Format("alert('{0}');", MngGlossary.GetText("errnodelay")), True)
        Catch ex As Exception
            Page.ClientScript.RegisterStartupScript(Page.GetType, "Close", String.Format("alert('{0}');", String.Format(Glossary.GetText("errupdatem", Nothing), MngGlossary.GetText("msgsla"))), True)
        End Try
    End Sub

End Class
