' Edits an existing PontoEntrada record in an ASP.NET page. On the first request it localizes the
' labels and fills the form from the record selected by ItemId. On OK it reloads that record and
' rejects a name already used by another entry point of the same process. It then saves the name
' and status and copies the new name to the linked EtapaProcesso.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.Globalization

Public Class Entrada
    Inherits ComponentEditorFactory

    Protected WithEvents lblModuleName As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblnome As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtnome As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents obrnome As Global.System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents lblstatus As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtstatus As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnok As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btncancel As Global.System.Web.UI.HtmlControls.HtmlInputButton

    'Fabrica
    Public Overrides ReadOnly Property ModuloGuid() As String
        Get
            Return "3CBDA469-9A77-4C8E-AB36-C594AC38CD07"
        End Get
    End Property

    'Codigo do Usuario
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Runs only on the first request, because on postback the text boxes already hold the
        ' posted values, which a reload would overwrite.
        If Not IsPostBack Then
            'tratamento da variação de linguagem
            TrataRegionalization()

            'recuperar item
            RestoreItem()
        End If

        ' Page.Title is not kept across postbacks, so it is set on every request.
        Page.Title = String.Format(Glossary.GetText("edition"), MngGlossary.GetText("entrypnt").ToLower)
    End Sub

    Private Sub TrataRegionalization()
        lblnome.Text = MngGlossary.GetText("name")
        lblstatus.Text = MngGlossary.GetText("status")
        btnok.Text = Glossary.GetText("ok")
        btncancel.Value = Glossary.GetText("cancel")
        ' The cancel control is a plain HTML button, so cancelling runs client script and does not
        ' post back.
        btncancel.Attributes.Add("onclick", "CancelEdit();")
        obrnome.ErrorMessage = Glossary.GetText("required")
    End Sub

    Private Sub RestoreItem()
        Dim Entrada As PontoEntrada = Services.Processo.Configuration.PontoEntrada.GetInfo(Me.ItemId)
        ' A missing record, or an Id below 1, is treated as not found and the window is cancelled.
        If Entrada Is Nothing OrElse Entrada.Id < 1 Then
            Me.CancelWindow()
            Exit Sub
        End If
        txtnome.Text = Entrada.Nome
        txtstatus.Text = Entrada.Status
    End Sub

    Protected Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        'recupera contexto de edicao
        Dim Entrada As PontoEntrada = Services.Processo.Configuration.PontoEntrada.GetInfo(Me.ItemId)
        ' The record is fetched again because nothing from the first load is kept between
        ' requests.
        If Entrada Is Nothing OrElse Entrada.Id < 1 Then
            Me.CancelWindow()
            Exit Sub
        End If

        Dim coll = Services.Processo.Configuration.PontoEntrada.List(Me.ProcessId, 0)
        For i = 0 To coll.Count - 1
            ' Names are trimmed and lowercased before comparing, so " Inicio " and "inicio"
            ' collide. The Id check skips the record being edited, so keeping its own name passes.
            If coll.ElementAtOrDefault(i).Nome.Trim.ToLower = txtnome.Text.Trim.ToLower And coll.ElementAtOrDefault(i).Id <> Me.ItemId Then
                Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & MngGlossary.GetText("errentry") & "');", True)
                Return
            End If
        Next

        Entrada.Nome = txtnome.Text
        Entrada.Status = txtstatus.Text

        Try
            Services.Processo.Configuration.PontoEntrada.Update(Entrada)

            ' The step found through EtapaID takes the same name, keeping the two in step.
            Dim etapa As EtapaProcesso = Services.Processo.Configuration.Etapa.GetInfo(Entrada.EtapaID)
            etapa.Nome = txtnome.Text
            Services.Processo.Configuration.Etapa.Update(etapa)

            Me.CloseAndRefresh()
        Catch ex As Exception
            ' If either update throws, a generic alert is shown. An entry point saved before the
            ' failure stays saved.
            Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & String.Format(Glossary.GetText("errupdatem"), MngGlossary.GetText("entrypnt")) & "');", True)
        End Try
    End Sub


End Class
