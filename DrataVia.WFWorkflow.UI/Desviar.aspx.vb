' Lets the user pick the step an activity diverts to, storing that step's Id under "etapaid" along
' with the activity name. On the first load MontaEtapas fills lstetapa before RecuperaItem selects
' the saved step, because the selection needs the items to be present. GetStepId also fills the
' name box as a side effect. btnok_Click requires a selected step, reloads the activity, writes
' both values and saves through Atividade.Update, closing the window only when the save succeeds.
Imports System.Web.UI.WebControls
Imports DrataVia.Globalization
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services

Public Class Desviar
    Inherits ComponentEditorFactory

#Region "Properties"
    Public Overrides ReadOnly Property ModuloGuid As String
        Get
            Return "B190949D-2519-4A59-BE72-3DD0F1033810"
        End Get
    End Property
#End Region

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Me.IsPostBack Then
            TrataRegionalization()
            MontaEtapas()
            RecuperaItem()
        End If
        Page.Title = String.Format(Glossary.GetText("edition", Nothing), MngGlossary.GetText("chgstep").ToLower)
    End Sub

    Private Sub TrataRegionalization()
        lblnome.Text = MngGlossary.GetText("name")
        lbldesviar.Text = MngGlossary.GetText("chgstep")
        btnok.Text = Glossary.GetText("ok", Nothing)
        btncancel.Value = Glossary.GetText("cancel", Nothing)
        btncancel.Attributes.Add("onclick", "CancelEdit();")
    End Sub

    ''' <summary>
    ''' Returns 0 when the activity is missing or has no saved step. A 0 matches no item unless some
    ''' step has Id 0, so in that case nothing is preselected.
    ''' </summary>
    Private Function GetStepId() As Integer
        Dim atividade = Services.Processo.Configuration.Atividade.GetInfo(Me.AtividadeId)
        If atividade Is Nothing OrElse atividade.Id < 1 Then Return 0
        ' RecuperaItem relies on this side effect; no other first-load code in this class sets the
        ' name.
        txtnome.Text = atividade.Nome
        Return atividade.LeConfiguracao(Of Integer)("etapaid", 0)
    End Function

    Private Sub MontaEtapas()
        Dim etapas = Services.Processo.Configuration.Etapa.ListOnScope(Me.AtividadeId)
        lstetapa.Items.Clear()
        If etapas IsNot Nothing Then
            For Each etapa In etapas
                ' The current step is not offered as a target. A saved etapaid equal to EtapaId
                ' therefore finds no item and is not reselected.
                If etapa.Id <> Me.EtapaId Then
                    ' Item values are the step Id as text; for example, Id 42 gives "42", which is
                    ' the same form RecuperaItem builds from GetStepId's number when matching.
                    lstetapa.Items.Add(New ListItem(etapa.Nome, CStr(etapa.Id)))
                End If
            Next
        End If
    End Sub

    Private Sub RecuperaItem()
        Dim selVal As String = CStr(GetStepId())
        If lstetapa.Items.FindByValue(selVal) IsNot Nothing Then
            lstetapa.ClearSelection()
            lstetapa.Items.FindByValue(selVal).Selected = True
        End If
    End Sub

    Protected Sub btnok_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnok.Click
        ' If no step is selected, an alert is registered and nothing is saved.
        If String.IsNullOrWhiteSpace(Me.lstetapa.SelectedValue) Then
            Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" + DrataVia.WFWorkflow.Services.MngGlossary.GetText("errselstep") + "');", True)
        Else
            Dim atividade = Services.Processo.Configuration.Atividade.GetInfo(Me.AtividadeId)
            If (atividade Is Nothing OrElse atividade.Id < 1) Then
                CancelWindow()
                Return
            Else
                atividade.Nome = txtnome.Text
                ' The Id is stored as the item's string, and GetStepId later reads it back as an
                ' Integer.
                atividade.GravaConfiguracao("etapaid", lstetapa.SelectedValue)
                Try
                    Services.Processo.Configuration.Atividade.Update(atividade)
                    Me.CloseAndRefresh()
                Catch ex As Exception
                    Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" + String.Format(Glossary.GetText("errupdatem", Nothing), MngGlossary.GetText("chgstep")) + "');", True)
                End Try
            End If

        End If
    End Sub
End Class
