' Editor for a workflow activity that offers one attachment for download. On first load it
' localizes the labels, fills the attachment list from the process's activities, then loads the
' activity name and preselects the saved attachment. LoadCombos must run before RecuperaItem,
' because the preselection looks up values already in the list. The OK handler saves the name and
' creates or updates the stored download record, then closes and refreshes. Any failure is logged
' as an alert event and shown to the user as a localized message.
Imports DrataVia.WFWorkflow.Objects.Exceptions
Imports DrataVia.WFWorkflow.Services


Namespace WFWorkflow.Modules.UI
Public Class DownloadFile
    Inherits Services.UI.ComponentEditorFactory

    Public Overrides ReadOnly Property ModuloGuid() As String
        Get
            Return "0E91097C-C199-4C77-8727-65B1A6EA8833"
        End Get
    End Property

    Protected Sub Page_Load(ByVal sender As Object, _
      ByVal e As System.EventArgs) Handles MyBase.Load
        ' Only on the first request, so a postback does not reset the typed name or the chosen
        ' attachment.
        If (Not IsPostBack) Then
            TrataRegionalization()
            LoadCombos()
            RecuperaItem()
        End If
    End Sub

    Private Sub TrataRegionalization()

        Me.lblSelectFile.Text = DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("selectfile")
        Me.lblnome.Text = Globalization.Glossary.GetText("name")
        btnok.Text = Globalization.Glossary.GetText("ok")
        btncancel.Value = Globalization.Glossary.GetText("cancel")
        ' Cancel is handled in the browser by CancelEdit rather than by a server event.
        btncancel.Attributes.Add("onclick", "CancelEdit();")

        obrnome.ErrorMessage = DrataVia.Globalization.Glossary.GetText("required")

    End Sub
    Private Sub LoadCombos()

        Me.lstAttachment.Items.Clear()

        Dim objects = Services.Processo.Configuration.Atividade.List(Me.ProcessId)

        Dim objectsidentification = New List(Of String)

        For i As Integer = 0 To objects.Count - 1

            ' Activities with no attachment format produce no list entry.
            If (String.IsNullOrWhiteSpace(objects(i).FormatoAnexo)) Then Continue For

            Dim lbltext As String
            Dim lblidentification As String

            ' An alias serves as both text and value, so activities sharing an alias collapse to
            ' one entry. For example, two activities aliased "Contract" yield a single "Contract"
            ' item. Without an alias, the name is shown and the Id is the value.
            If (Not String.IsNullOrWhiteSpace(objects(i).AliasAnexo)) Then
                lbltext = objects(i).AliasAnexo.Trim
                lblidentification = objects(i).AliasAnexo.Trim

            Else

                lbltext = objects(i).Nome
                lblidentification = objects(i).Id

            End If

            If (Not objectsidentification.Contains(lblidentification)) Then

                Me.lstAttachment.Items.Add(New ListItem(lbltext, lblidentification))
                objectsidentification.Add(lblidentification)
            End If

        Next

    End Sub

    Private Sub RecuperaItem()

        Dim obj = Services.Processo.Configuration.Atividade.GetInfo(Me.ItemId)
        If (obj Is Nothing OrElse obj.Id < 1) Then Me.CancelWindow()

        Me.txtnome.Text = obj.Nome


        Dim objDownload = Modules.Domain.DownloadFile.GetInfo(Me.ItemId)

        ' Preselects only when a record exists and its identifier is still in the list; otherwise
        ' the list keeps its default selection.
        If (Not objDownload Is Nothing AndAlso objDownload.AtividadeId >= 1 AndAlso Me.lstAttachment.Items.FindByValue(objDownload.AnexoIdentifier) IsNot Nothing) Then

            Me.lstAttachment.ClearSelection()
            Me.lstAttachment.Items.FindByValue(objDownload.AnexoIdentifier).Selected = True

        End If

    End Sub


    Protected Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click

        Try

            ' An empty list or no selection raises an error, which is reported through the catch
            ' block below.
            If (Me.lstAttachment.Items.Count = 0 OrElse String.IsNullOrWhiteSpace(Me.lstAttachment.SelectedValue)) Then

                Throw New Exception("Attachment not found!")

            End If
            Dim obj = Services.Processo.Configuration.Atividade.GetInfo(Me.ItemId)
            If (obj Is Nothing OrElse obj.Id < 1) Then Me.CancelWindow()

            obj.Nome = Me.txtnome.Text
            Services.Processo.Configuration.Atividade.Update(obj)

            Dim objDownload = Modules.Domain.DownloadFile.GetInfo(Me.ItemId)


            ' With no stored record for this activity, a new one is created; otherwise the
            ' existing record is updated.
            If (objDownload Is Nothing OrElse objDownload.AtividadeId < 1) Then

                objDownload = New Modules.Objects.DownloadFile
                objDownload.AtividadeId = Me.ItemId

                objDownload.AnexoIdentifier = Me.lstAttachment.SelectedValue
                Domain.DownloadFile.Create(objDownload)

            Else
                objDownload.AnexoIdentifier = Me.lstAttachment.SelectedValue


                Domain.DownloadFile.Update(objDownload)
            End If

            Me.CloseAndRefresh()
        Catch ex As Exception

            Monitoring.Events.Raise(Monitoring.EventTypes.Alert, "DownloadFile", ex.ToString, Monitoring.EventCodes.Workflow)
            Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & String.Format(Globalization.Glossary.GetText("errupdatem"), Domain.MngGlossary.GetText("downloadfile")) & "');", True)

        End Try

    End Sub


End Class
End Namespace
