' Web Forms editor for a workflow activity that shows a message: it loads the activity and its
' stored text, lets the user pick a message type, and saves both. On first load, localized labels
' and the three type items are filled before the activity is read, because reading the activity
' selects one of those items. ShowControls shows the plain text box for ALERT and the HTML editor
' for every other type, and runs again whenever the type changes. On OK, the activity's type and
' name are saved first, then the text record is inserted or updated, and any failure shows a
' localized alert.
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Modules.Objects
Namespace WFWorkflow.Modules.UI
Public Class Texto
    Inherits DrataVia.WFWorkflow.Services.UI.ComponentEditorFactory
    Public Overrides ReadOnly Property ModuloGuid As String
        Get
            Return "368BE043-E052-4e8e-A6A8-1B242960EEC8"
        End Get
    End Property

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load

        ' Running these on postbacks would add the type items again and overwrite what the user
        ' typed with stored values.
        If Not IsPostBack Then
            TrataRegionalization()
            RecuperaItem()

            ' Runs after RecuperaItem, so FEED replaces whatever type was stored and the list is
            ' locked.
            If PrazoId <> 0 Then
                PreparaPrazo()
            End If
        End If


    End Sub

    Private Sub PreparaPrazo()
        selMsgType.ClearSelection()
        ' FindByValue returns Nothing for a missing value; FEED is present only because
        ' TrataRegionalization added it earlier.
        selMsgType.Items.FindByValue("FEED").Selected = True
        selMsgType.Enabled = False
        ShowControls()
    End Sub

    Private Sub TrataRegionalization()

        'Montagem do Painel
        lblnome.Text = Globalization.Glossary.GetText("name")
        btnok.Text = Globalization.Glossary.GetText("ok")
        btncancel.Value = Globalization.Glossary.GetText("cancel")
        ' Cancel runs only the client script CancelEdit, with no server event.
        btncancel.Attributes.Add("onclick", "CancelEdit();")

        obrnome.ErrorMessage = Globalization.Glossary.GetText("required")

        'Montagem da Tela de Configuração (Tela de Tarefa)
        selMsgType.Items.Add(New ListItem(Domain.MngGlossary.GetText("msgitem"), "MESSAGE"))
        selMsgType.Items.Add(New ListItem(Domain.MngGlossary.GetText("showalert"), "ALERT"))
        selMsgType.Items.Add(New ListItem(Domain.MngGlossary.GetText("msgfeed"), "FEED"))
    End Sub

    Private Sub RecuperaItem()
        Dim objAtividade As DrataVia.WFWorkflow.Objects.Atividade = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(ItemId)

        ' A missing activity, or one with Id below 1, closes the window without filling the form.
        If objAtividade Is Nothing OrElse objAtividade.Id < 1 Then
            Me.CancelWindow()
            Return
        End If

        'Retrocompatibilidade
        Dim TipoMensagem As String = "MESSAGE"

        ' An explicit msgType wins; otherwise the older showalert flag maps to ALERT; otherwise
        ' MESSAGE. For example, an empty msgType with showalert True gives ALERT.
        If Not (String.IsNullOrWhiteSpace(objAtividade.LeConfiguracao(Of String)("msgType", ""))) Then
            TipoMensagem = objAtividade.LeConfiguracao(Of String)("msgType", "")
        ElseIf objAtividade.LeConfiguracao(Of Boolean)("showalert", False) Then
            TipoMensagem = "ALERT"
        End If

        ' A stored type that is not in the list leaves the current selection unchanged.
        If selMsgType.Items.FindByValue(TipoMensagem) IsNot Nothing Then
            selMsgType.ClearSelection()
            selMsgType.Items.FindByValue(TipoMensagem).Selected = True
        End If
        ' Called after the selection so the matching editor is visible.
        ShowControls()

        txtnome.Text = objAtividade.Nome

        Dim objTexto As DrataVia.WFWorkflow.Modules.Objects.Texto = DrataVia.WFWorkflow.Modules.Domain.Texto.GetInfo(ItemId)

        ' The text goes into the editor that ShowControls made visible for this type.
        If objTexto IsNot Nothing AndAlso objTexto.AtividadeId >= 1 Then
            If TipoMensagem = "ALERT" Then
                txtMessage.Text = objTexto.Texto
            Else
                HTMLContent.Content = objTexto.Texto
            End If
        End If

    End Sub

    Protected Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        'Recupera Atividade
        Dim objAtividade As DrataVia.WFWorkflow.Objects.Atividade = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(ItemId)

        If objAtividade Is Nothing OrElse objAtividade.Id < 1 Then
            Me.CancelWindow()
            Return
        End If

        'Grava tipo de mensagem
        objAtividade.GravaConfiguracao("msgType", selMsgType.SelectedValue)


        'Atualiza Título
        objAtividade.Nome = txtnome.Text
        ' If the activity update fails, the text record is left untouched.
        Try
            DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.Update(objAtividade)
        Catch ex As Exception
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & String.Format(Globalization.Glossary.GetText("errupdatem"), Domain.MngGlossary.GetText("message")) & "');", True)
            Return
        End Try

        Dim objTexto As DrataVia.WFWorkflow.Modules.Objects.Texto = DrataVia.WFWorkflow.Modules.Domain.Texto.GetInfo(ItemId)
        Dim bolInsert As Boolean = False

        ' No record, or AtividadeId below 1, means a new record is inserted for ItemId.
        If objTexto Is Nothing OrElse objTexto.AtividadeId < 1 Then
            bolInsert = True
            objTexto = New DrataVia.WFWorkflow.Modules.Objects.Texto
        End If

        objTexto.AtividadeId = ItemId

        'Recupera Valor
        If selMsgType.SelectedValue = "ALERT" Then
            objTexto.Texto = txtMessage.Text
        Else
            objTexto.Texto = Me.HTMLContent.Content
        End If

        'Decide entre inserção e uptade
        If bolInsert Then
            ' Only a result above zero counts as success; otherwise control falls through to the
            ' error alert.
            If DrataVia.WFWorkflow.Modules.Domain.Texto.Create(objTexto) > 0 Then
                Me.CloseAndRefresh()
                Return
            End If
        Else
            ' Update exceptions are caught here, so failure reaches the alert below.
            Try
                DrataVia.WFWorkflow.Modules.Domain.Texto.Update(objTexto)
                Me.CloseAndRefresh()
                Return
            Catch ex As Exception
            End Try
        End If
        ' Reached only when the insert returned zero or less, or the update threw.
        Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & String.Format(Globalization.Glossary.GetText("errupdatem"), Domain.MngGlossary.GetText("message")) & "');", True)

    End Sub

    Private Sub selMsgType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles selMsgType.SelectedIndexChanged
        ShowControls()
    End Sub

    Private Sub ShowControls()
        ' Any value other than ALERT, including MESSAGE and FEED, shows the HTML editor.
        If selMsgType.SelectedValue = "ALERT" Then
            txtMessage.Visible = True
            HTMLContent.Visible = False
        Else
            HTMLContent.Visible = True
            txtMessage.Visible = False
        End If
    End Sub
End Class
End Namespace
