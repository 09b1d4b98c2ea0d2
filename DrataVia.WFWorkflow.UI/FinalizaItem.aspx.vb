' Edits an activity's name and a Boolean "propagacao" flag bound to the chkRelated checkbox. The
' first load sets the labels and then reads both values. btnok_Click reloads the activity, writes
' the name and flag back, and saves through Atividade.Update, closing the window only on success.
Imports DrataVia.Globalization
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services

Public Class FinalizaItem
    Inherits ComponentEditorFactory

#Region "Properties"
    Public Overrides ReadOnly Property ModuloGuid As String
        Get
            Return "D7841B5B-FDFE-40B8-9A4B-2B01935236C6"
        End Get
    End Property
#End Region

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Me.IsPostBack Then
            TrataRegionalization()
            RecuperaItem()
        End If
    End Sub

    Private Sub TrataRegionalization()
        lblnome.Text = MngGlossary.GetText("name")
        chkRelated.Text = MngGlossary.GetText("cancelrelated")
        btnok.Text = Glossary.GetText("ok", Nothing)
        btncancel.Value = Glossary.GetText("cancel", Nothing)
        btncancel.Attributes.Add("onclick", "CancelEdit();")
    End Sub

    Private Sub RecuperaItem()
        Dim atividade = Services.Processo.Configuration.Atividade.GetInfo(Me.AtividadeId)
        If atividade IsNot Nothing AndAlso atividade.Id >= 1 Then
            txtnome.Text = atividade.Nome
            ' A missing setting reads as False, which leaves the box unchecked.
            chkRelated.Checked = atividade.LeConfiguracao(Of Boolean)("propagacao", False)
        End If
    End Sub

    Protected Sub btnok_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnok.Click
        Dim atividade = Services.Processo.Configuration.Atividade.GetInfo(Me.AtividadeId)
        ' No input check comes before the save, since the checkbox always yields True or False.
        ' Only a missing activity stops the save, and then the window is cancelled.
        If (atividade Is Nothing OrElse atividade.Id < 1) Then
            CancelWindow()
            Return
        Else
            atividade.Nome = txtnome.Text

            atividade.GravaConfiguracao("propagacao", chkRelated.Checked)

            ' If Update throws, the alert uses the "cancelitem" text and the window stays open.
            Try
                Services.Processo.Configuration.Atividade.Update(atividade)
                Me.CloseAndRefresh()
            Catch ex As Exception
                Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" + String.Format(Glossary.GetText("errupdatem", Nothing), MngGlossary.GetText("cancelitem")) + "');", True)
            End Try
        End If
    End Sub
End Class
