' Configures a workflow activity that moves an attachment. The page lists the process's
' attachment-producing activities, lets the user pick one and a destination, and stores that
' choice for the activity. On first load it localises the labels, fills the list, then restores
' the saved name, attachment and destination. LoadCombos must run before RecuperaItem, because
' restoring finds list items by value and uses the destination control's ProcessId. Saving renames
' the activity, then creates or updates its MoveAnexo record.
Imports System.Linq
Imports System.Web.UI.WebControls
Imports DrataVia.Monitoring
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Modules.Domain
Imports DrataVia.WFWorkflow.Modules.Objects
Imports DrataVia.WFWorkflow.Services.UI
Imports DrataVia.WFWorkflow.Services.Processo.Configuration
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.WFWorkflow.Services.Configuration
Imports DrataVia.Globalization
Namespace WFWorkflow.Modules.UI
Partial Public Class MoveAnexo
    Inherits ComponentEditorFactory

    Public Overrides ReadOnly Property ModuloGuid As String
        Get
            Return "F63F5263-4B61-4B89-BE5F-470B6FC788FF"
        End Get
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Runs only on the first request, so postbacks keep the user's edits instead of reloading
        ' the stored values.
        If Not IsPostBack Then
            Call TrataRegionalization()
            Call LoadCombos()
            Call RecuperaItem()
        End If
    End Sub

    Private Sub TrataRegionalization()

        lblSelectFile.Text = MngGlossary.GetText("selectfile")
        lblSelectDestination.Text = MngGlossary.GetText("selectdestination")
        lblnome.Text = Glossary.GetText("name", Nothing)
        btnok.Text = Glossary.GetText("ok", Nothing)
        btncancel.Value = Glossary.GetText("cancel", Nothing)
        btncancel.Attributes.Add("onclick", "CancelEdit();")
        obrnome.ErrorMessage = Glossary.GetText("required", Nothing)
    End Sub

    Private Sub LoadCombos()

        lstAttachment.Items.Clear()

        Dim lista = Atividade.List(ProcessId, "", "", Nothing)
        Dim meuModulo = Modulo.GetInfo("3AAA48DC-9426-4270-9B3B-407C8C094769")
        ' The fallback object lets the filter below read meuModulo.Id without a null check.
        If meuModulo Is Nothing Then meuModulo = New WFWorkflow.Objects.Modulo

        ' Keeps activities of the module found above, or whose attachment format contains "<FILE"
        ' in any case. In VB, <> Nothing on a string also rejects empty strings.
        lista = (From l In lista Where l.ModuloId = meuModulo.Id OrElse (l.FormatoAnexo <> Nothing AndAlso l.FormatoAnexo.ToUpper.Contains("<FILE")) Select l).ToList

        Dim values As New List(Of String)
        ddlDestination.ProcessId = ProcessId
        For i As Integer = 0 To lista.Count - 1
            If Not String.IsNullOrWhiteSpace(lista(i).FormatoAnexo) Then

                Dim texto As String
                Dim valor As String
                ' When an alias is set, it becomes both the text and the value, so activities
                ' sharing one alias collapse into a single entry. Otherwise the activity's name
                ' and Id are used.
                If Not String.IsNullOrWhiteSpace(lista(i).AliasAnexo) Then
                    texto = lista(i).AliasAnexo.Trim
                    valor = lista(i).AliasAnexo.Trim
                Else
                    texto = lista(i).Nome
                    valor = lista(i).Id
                End If


                ' Two activities aliased "Contract" yield one item, labelled by the first one met.
                If Not values.Contains(valor) Then
                    lstAttachment.Items.Add(New ListItem(texto, valor))
                    values.Add(valor)
                End If

            End If
        Next

    End Sub

    Private Sub RecuperaItem()

        Dim item = Atividade.GetInfo(ItemId)
        If item Is Nothing OrElse item.Id < 1 Then CancelWindow()

        txtnome.Text = item.Nome

        Dim anexoConfig = Domain.MoveAnexo.GetInfo(ItemId)
        If Not anexoConfig Is Nothing AndAlso anexoConfig.AtividadeId >= 1 Then
            ' The saved identifier is selected only if it is still in the list; otherwise the
            ' list's default selection stays.
            If lstAttachment.Items.FindByValue(anexoConfig.AnexoIdentifier) IsNot Nothing Then
                lstAttachment.ClearSelection()
                lstAttachment.Items.FindByValue(anexoConfig.AnexoIdentifier).Selected = True
            End If
            ddlDestination.SetSelectedValue(anexoConfig.Destino)
        End If

    End Sub

    Protected Sub btnok_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnok.Click
        Try

            ' The throw reaches the Catch below, which logs and alerts instead of saving.
            If lstAttachment.Items.Count = 0 OrElse String.IsNullOrWhiteSpace(lstAttachment.SelectedValue) OrElse String.IsNullOrWhiteSpace(ddlDestination.GetSelectedValue) Then Throw New Exception("Attachment not selected or destination not defined!")

            Dim item = Atividade.GetInfo(ItemId)
            If item Is Nothing OrElse item.Id < 1 Then CancelWindow()

            ' The new name is stored before the attachment record, so a later failure leaves the
            ' new name in place.
            item.Nome = txtnome.Text
            Atividade.Update(item)

            Dim anexoConfig = Domain.MoveAnexo.GetInfo(ItemId)
            ' A missing record, or one with AtividadeId below 1, counts as new and is created for
            ' this activity.
            If anexoConfig Is Nothing OrElse anexoConfig.AtividadeId < 1 Then
                anexoConfig = New Objects.MoveAnexo
                anexoConfig.AtividadeId = ItemId
                anexoConfig.Destino = ddlDestination.GetSelectedValue
                anexoConfig.AnexoIdentifier = lstAttachment.SelectedValue
                Domain.MoveAnexo.Create(anexoConfig)
            Else
                anexoConfig.Destino = ddlDestination.GetSelectedValue
                anexoConfig.AnexoIdentifier = lstAttachment.SelectedValue
                Domain.MoveAnexo.Update(anexoConfig)
            End If

            CloseAndRefresh()
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.Error, "MoveAnexo", ex.ToString, EventCodes.ImproviseError, Nothing)
            ' The alert fills the localised update-error format with the localised "movefile"
            ' label.
            Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" & String.Format(Glossary.GetText("errupdatem", Nothing), MngGlossary.GetText("movefile")) & "');", True)
        End Try
    End Sub

End Class
End Namespace
