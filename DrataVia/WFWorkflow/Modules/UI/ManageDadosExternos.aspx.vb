' Edits a workflow activity so that it draws its attachment data from another process in the same
' area. On the first request it fills captions from the glossaries, lists the candidate processes
' and restores any saved link, loading that process's attachment options into the dependent combo.
' When the process choice changes, the ItemRequest handler refills those options through the same
' LoadItemsCollection routine. On OK the chosen option is resolved to a source activity, whose
' format and alias are copied onto the edited activity, and then the link record is created or
' updated.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports Telerik.Web.UI

Imports DrataVia.Globalization

Imports DrataVia.WFWorkflow.Modules.Domain
Imports DrataVia.WFWorkflow.Modules.Objects
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services.UI

Imports ProcessoService = DrataVia.WFWorkflow.Services.Processo
Imports AtividadeService = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade
Imports DadosExternosService = DrataVia.WFWorkflow.Modules.Domain.DadosExternos

Namespace WFWorkflow.Modules.UI
    Partial Public Class DadosExternos
        Inherits ComponentEditorFactory

        Public Overrides ReadOnly Property ModuloGuid() As String
            Get
                Return "C9D1B328-6F78-4322-8952-287866F17E5B"
            End Get
        End Property

        ''' <summary>
        ''' The combos are filled and the saved item restored only on the first request, so
        ''' postbacks keep the user's choices. LoadCombos must run before RecuperaItem, because
        ''' RecuperaItem looks for the saved process among the items LoadCombos added.
        ''' </summary>
        Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
            If Not IsPostBack Then
                TrataRegionalization()
                LoadCombos()
                RecuperaItem()
            End If
            ' This runs on every request, postbacks included, and ties the attachment combo to the
            ' process list's client id as its parent.
            lstdados.ParentDDLClientID = lstprocesso.ClientID
        End Sub

        Private Sub TrataRegionalization()
            lblnome.Text = Glossary.GetText("name", Nothing)
            lblprocesso.Text = MngGlossary.GetText("process")
            lbldado.Text = MngGlossary.GetText("attachment")
            btnok.Text = Glossary.GetText("ok", Nothing)
            btncancel.Value = Glossary.GetText("cancel", Nothing)
            btncancel.Attributes.Add("onclick", "CancelEdit();")
            obrnome.ErrorMessage = Glossary.GetText("required", Nothing)
        End Sub

        Private Sub LoadCombos()
            lstprocesso.Items.Clear()
            ' The current process is read only to get its area. Every process in that area is then
            ' offered except the current one and any with an id of 1 or lower.
            Dim tItem As Processo = ProcessoService.GetInfo(ProcessId)
            For Each tItem In ProcessoService.List(tItem.AreaId, False)
                If tItem.Id <> ProcessId AndAlso tItem.Id > 1 Then
                    lstprocesso.Items.Add(New ListItem(tItem.Nome, CStr(tItem.Id)))
                End If
            Next
        End Sub

        Private Sub RecuperaItem()
            Dim tItem As Atividade = AtividadeService.GetInfo(ItemId)
            If (tItem Is Nothing) OrElse (tItem.Id < 1) Then CancelWindow()
            txtnome.Text = tItem.Nome
            Dim omodule As Objects.DadosExternos = DadosExternosService.GetInfo(ItemId)
            ' An AtividadeId below 1 means no link has been saved yet, so the combos stay at their
            ' defaults.
            If (omodule IsNot Nothing) AndAlso (omodule.AtividadeId >= 1) Then
                If lstprocesso.Items.FindByValue(CStr(omodule.ProcessoId)) IsNot Nothing Then
                    lstprocesso.Items.FindByValue(CStr(omodule.ProcessoId)).Selected = True
                End If
                Dim items As New Dictionary(Of String, String)
                ' The options are rebuilt for the saved process before the stored alias is
                ' selected, so the saved value exists in the combo.
                LoadItemsCollection(omodule.ProcessoId, items)
                For Each ainfo As String In items.Keys
                    lstdados.Items.Add(New RadComboBoxItem(items(ainfo), ainfo))
                Next
                lstdados.SelectedValue = omodule.AliasAnexo
            End If
        End Sub

        Protected Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
            ' The save is rejected with a client alert when no process above id 1 or no attachment
            ' option is selected.
            If String.IsNullOrWhiteSpace(lstprocesso.SelectedValue) OrElse CInt(lstprocesso.SelectedValue) < 1 OrElse String.IsNullOrWhiteSpace(lstdados.SelectedValue) Then
                Me.Page.ClientScript.RegisterStartupScript(Me.Page.[GetType](), "Error", "alert('" + MngGlossary.GetText("selectattachment") + "');", True)
                Return
            End If
            Dim dtable As Atividade
            ' A numeric value is an activity id, which LoadItemsCollection uses for attachments
            ' without an alias. Any other value is an alias, passed to the list call together with
            ' the chosen process. The first activity returned with a non-empty attachment format
            ' is then used.
            If IsNumeric(lstdados.SelectedValue) Then
                dtable = AtividadeService.GetInfo(CInt(lstdados.SelectedValue))
            Else
                dtable = AtividadeService.List(CInt(lstprocesso.SelectedValue), lstdados.SelectedValue, "", Nothing).Where(Function(item As Atividade) Not String.IsNullOrWhiteSpace(item.FormatoAnexo)).FirstOrDefault()
            End If
            If dtable Is Nothing Then
                Me.Page.ClientScript.RegisterStartupScript(Me.Page.[GetType](), "Error", "alert('" + MngGlossary.GetText("selectattachment") + "');", True)
                Return
            End If
            Dim attividade As Atividade = AtividadeService.GetInfo(ItemId)
            If (attividade Is Nothing) OrElse (attividade.Id < 1) Then CancelWindow()
            ' When the name box is disabled, the edited activity takes the source activity's name
            ' instead.
            If txtnome.Enabled Then
                attividade.Nome = txtnome.Text
            Else
                attividade.Nome = dtable.Nome
            End If
            attividade.FormatoAnexo = dtable.FormatoAnexo
            attividade.AliasAnexo = dtable.AliasAnexo
            Try
                AtividadeService.Update(attividade)
            Catch ex As Exception
                Me.Page.ClientScript.RegisterStartupScript(Me.Page.[GetType](), "Error", "alert('" + String.Format(Glossary.GetText("errupdatem", Nothing), MngGlossary.GetText("extdata")) + "');", True)
                Return
            End Try
            ' A missing record, or one with AtividadeId below 1, is treated as new and created
            ' rather than updated.
            Dim isnew As Boolean = False
            Dim loadTable As Objects.DadosExternos = DadosExternosService.GetInfo(ItemId)
            If (loadTable Is Nothing) OrElse (loadTable.AtividadeId < 1) Then
                isnew = True
                loadTable = New Objects.DadosExternos
            End If
            loadTable.AtividadeId = ItemId
            loadTable.ProcessoId = CInt(lstprocesso.SelectedValue)
            loadTable.AliasAnexo = lstdados.SelectedValue
            If isnew Then
                ' Create must return a positive value to count as success. Otherwise control falls
                ' through to the error alert below.
                If DadosExternosService.Create(loadTable) > 0 Then
                    CloseAndRefresh()
                    Return
                End If
            Else
                Try
                    DadosExternosService.Update(loadTable)
                    CloseAndRefresh()
                    Return
                Catch ex As Exception
                    'nada
                End Try
            End If
            ' This is reached only when creation returned 0 or less, or when the update threw.
            Me.Page.ClientScript.RegisterStartupScript(Me.Page.[GetType](), "Error", "alert('" + String.Format(Glossary.GetText("errupdatem", Nothing), MngGlossary.GetText("extdata")) + "');", True)
        End Sub

        Private Sub lstdados_ItemRequest(ByVal parentValue As String, ByRef ItemsCollection As Dictionary(Of String, String)) Handles lstdados.ItemRequest
            ' Blank, non-numeric or zero parent values leave the collection empty.
            If Not String.IsNullOrWhiteSpace(parentValue) AndAlso IsNumeric(parentValue) AndAlso CInt(parentValue) <> 0 Then
                LoadItemsCollection(CInt(parentValue), ItemsCollection)
            End If
        End Sub

        ''' <summary>
        ''' This fills ItemsCollection with attachment key to display text, where the key is the
        ''' alias, or the activity id when the alias is blank. Only activities with at least one
        ''' attachment are scanned.
        ''' </summary>
        Private Sub LoadItemsCollection(ByVal processId As Integer, ByRef ItemsCollection As Dictionary(Of String, String))
            Dim processed As New List(Of String)
            Dim id As String
            Dim text As String
            For Each tatividade As Atividade In AtividadeService.List(processId, "", "", Nothing).Where(Function(a As Atividade) a.Anexos IsNot Nothing AndAlso a.Anexos.Count() > 0).Select(Function(a As Atividade) a)
                For Each tanexo As AtividadeAnexo In tatividade.Anexos
                    If Not String.IsNullOrWhiteSpace(tanexo.AliasAnexo) Then
                        id = tanexo.AliasAnexo
                        text = tatividade.Nome
                        ' A repeated activity name is given a suffix so that options can be told
                        ' apart. For example, activity "Contrato" with aliases "doc_a" and "doc_b"
                        ' yields "Contrato" and then "Contrato [b]", since only the text after the
                        ' first underscore is kept. A third alias "x_b" would also produce
                        ' "Contrato [b]" and is skipped.
                        If processed.Contains(text) Then
                            If tanexo.AliasAnexo.Contains("_") Then
                                text = String.Format("{0} [{1}]", text, tanexo.AliasAnexo.Substring(tanexo.AliasAnexo.IndexOf("_") + 1))
                            Else
                                text = String.Format("{0} [{1}]", text, tanexo.AliasAnexo)
                            End If
                            If processed.Contains(text) Then Continue For
                        End If
                        processed.Add(text)
                    Else
                        id = CStr(tatividade.Id)
                        ' Entries without an alias are shown as "Name [Id]" and are not recorded
                        ' in processed, so they never cause a name to take a suffix.
                        text = String.Format("{0} [{1}]", tatividade.Nome, tatividade.Id)
                    End If
                    ' When two attachments share a key, the first one keeps its text.
                    If Not ItemsCollection.ContainsKey(id) Then ItemsCollection.Add(id, text)
                Next
            Next
        End Sub

    End Class

End Namespace
