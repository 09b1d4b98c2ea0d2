' Edits the name and the "selroles" setting of one workflow activity, found through AtividadeId.
' On the first load Page_Load sets the labels, fills the field list and then reads the stored
' values, in that order because RecuperaItem selects among the items MontaCombos has just added.
' The setting holds either a field value from lstcampos or the access-list selection from
' listaAcesso. btnok_Click writes whichever one the user picked, giving the field precedence, and
' saves through Atividade.Update.
Imports System.Web.UI.WebControls
Imports DrataVia.Globalization
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services

Public Class DelegaGrupo
    Inherits ComponentEditorFactory

#Region "Properties"
    Public Overrides ReadOnly Property ModuloGuid As String
        Get
            Return "EA548DB4-4A99-469A-B932-460ADB345D18"
        End Get
    End Property
#End Region

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Me.IsPostBack Then
            TrataRegionalization()
            MontaCombos()
            RecuperaItem()
        End If
        ' This runs on every request, postbacks included, so the title is rebuilt each time: the
        ' "edition" text is a format string and the lower-cased "wfdelegate" text fills its
        ' placeholder.
        Page.Title = String.Format(Glossary.GetText("edition", Nothing), MngGlossary.GetText("wfdelegate").ToLower)
    End Sub

    Private Sub TrataRegionalization()
        lblnome.Text = MngGlossary.GetText("name")
        lblrole.Text = Glossary.GetText("accesslist", Nothing)
        btnok.Text = Glossary.GetText("ok", Nothing)
        btncancel.Value = Glossary.GetText("cancel", Nothing)
        ' The cancel button only runs the client-side CancelEdit script; no server handler for it
        ' exists in this class.
        btncancel.Attributes.Add("onclick", "CancelEdit();")
    End Sub

    Private Sub MontaCombos()
        Dim campos = Services.Tools.GetValueList(Me.ProcessId)
        ' When the process has no fields, the list is hidden and the access list is left as the
        ' only way to choose roles.
        If (campos.Keys.Count = 0) Then
            lstcampos.Visible = False
        Else
            lstcampos.Items.Clear()
            For Each campo In campos.Keys
                ' Each dictionary key becomes the shown text and its value becomes the item value,
                ' which is what btnok_Click saves as selroles.
                lstcampos.Items.Add(New ListItem(campo, campos.Item(campo)))
            Next
            ' The placeholder at index 0 has an empty value, so leaving it selected reads as "no
            ' field" in btnok_Click and the access list is used instead.
            lstcampos.Items.Insert(0, New ListItem(Glossary.GetText("msgselect", Nothing), ""))
        End If
    End Sub

    Private Sub RecuperaItem()
        Dim atividade = Services.Processo.Configuration.Atividade.GetInfo(Me.AtividadeId)
        If atividade IsNot Nothing AndAlso atividade.Id >= 1 Then
            txtnome.Text = atividade.Nome
            ' A missing setting yields String.Empty, which falls to the Else branch and reaches
            ' listaAcesso as an empty selection.
            Dim selroles As String = atividade.LeConfiguracao(Of String)("selroles", String.Empty).ToString
            ' A value beginning with "%%" is treated as a field reference and is selected only if
            ' an item with exactly that value exists. Any other value is handed to listaAcesso as
            ' its selection string.
            If selroles IsNot Nothing AndAlso selroles.StartsWith("%%") Then
                If lstcampos.Items.FindByValue(selroles) IsNot Nothing Then
                    lstcampos.ClearSelection()
                    lstcampos.Items.FindByValue(selroles).Selected = True
                End If
            Else
                listaAcesso.SelectedValues = selroles
            End If
            ' The name can be edited only when PrazoId is 0.
            If Me.PrazoId = 0 Then
                txtnome.Enabled = True
            Else
                txtnome.Enabled = False
            End If
        End If
    End Sub

    Protected Sub btnok_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnok.Click
        ' At least one of the two choices must be set; otherwise an alert is registered and
        ' nothing is saved.
        If String.IsNullOrWhiteSpace(Me.listaAcesso.SelectedValues) AndAlso String.IsNullOrWhiteSpace(Me.lstcampos.SelectedValue) Then
            Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" + DrataVia.WFWorkflow.Services.MngGlossary.GetText("erraccesslist") + "');", True)
        Else
            ' The activity is loaded again here rather than kept from the first load. If it no
            ' longer exists, the window is cancelled without saving.
            Dim atividade = Services.Processo.Configuration.Atividade.GetInfo(Me.AtividadeId)
            If (atividade Is Nothing OrElse atividade.Id < 1) Then
                CancelWindow()
                Return
            Else
                atividade.Nome = txtnome.Text

                ' A chosen field takes precedence, so when both are set the listaAcesso selection
                ' is discarded.
                If Not String.IsNullOrWhiteSpace(lstcampos.SelectedValue) Then
                    atividade.GravaConfiguracao("selroles", lstcampos.SelectedValue)
                Else
                    atividade.GravaConfiguracao("selroles", Me.listaAcesso.SelectedValues)
                End If

                ' CloseAndRefresh is reached only when Update returns. On an exception the alert
                ' is shown and the page stays open with the user's input.
                Try
                    Services.Processo.Configuration.Atividade.Update(atividade)
                    Me.CloseAndRefresh()
                Catch ex As Exception
                    Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" + String.Format(Glossary.GetText("errupdatem", Nothing), MngGlossary.GetText("wfdelegate")) + "');", True)
                End Try
            End If

        End If
    End Sub
End Class
