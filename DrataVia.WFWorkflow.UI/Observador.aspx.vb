' Edits one observer record. On the first load it localizes the labels, then loads the record by
' ItemId and picks between an access-list panel and a context panel. ToggleViewMode keeps the two
' option buttons and their panels in opposite states. On save, the visible panel decides which
' control supplies ListaAcesso, and the record is then validated, renamed, updated and the window
' closed.
Imports DrataVia.Globalization
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Services.UI
Imports SELVILOR.License
Partial Public Class Observador
    Inherits ComponentEditorFactory

#Region "Properties"
    Public Overrides ReadOnly Property ModuloGuid() As String
        Get
            Return "47795C45-C5ED-4085-84F7-C455B8E3939D"
        End Get
    End Property
#End Region

#Region "Load"
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            TrataRegionalization()
            RecuperaItem()
        End If
        ' Runs on every request, postbacks included, and formats the "edition" template with the
        ' lowercased observer term.
        Me.Page.Title = String.Format(Glossary.GetText("edition"), MngGlossary.GetText("observ").ToLower)
    End Sub
    Private Sub TrataRegionalization()
        lblnome.Text = MngGlossary.GetText("name")
        lblrole.Text = Glossary.GetText("accesslist")
        btnok.Text = Glossary.GetText("ok")
        btncancel.Value = Glossary.GetText("cancel")
        btncancel.Attributes.Add("onclick", "CancelEdit();")
        obrnome.ErrorMessage = Glossary.GetText("required")

        'Context
        lblContextObserver.Text = Glossary.GetText("accesslist")
        ' Scopes the context dropdown to the current process before RecuperaItem selects any value
        ' in it.
        ddlContextValue.ProcessId = ProcessId
        btnUseAccessList.Text = MngGlossary.GetText("useaccesslist")
        btnUseContext.Text = MngGlossary.GetText("usecontext")
        ' Defaults to the access-list view, and RecuperaItem may switch it afterwards, so this
        ' must run first.
        ToggleViewMode(True)
    End Sub


    Private Sub RecuperaItem()
        Dim info As Objects.Observador = Processo.Configuration.Observador.GetInfo(ItemId)
        ' A missing record or a negative Id closes the window without filling any field.
        If (info Is Nothing OrElse info.Id < 0) Then
            CancelWindow()
            Exit Sub
        End If

        txtnome.Text = info.Nome
        ' An empty or whitespace value keeps the default access-list view with nothing selected.
        If Not String.IsNullOrWhiteSpace(info.ListaAcesso) Then
            ' A value containing "%" is loaded into the context dropdown, and any other value
            ' fills listaacesso.
            If info.ListaAcesso.Contains("%") Then 'Context Observer
                ToggleViewMode(False)
                ddlContextValue.SetSelectedValue(info.ListaAcesso)
            Else
                ToggleViewMode(True)
                listaacesso.SelectedValues = info.ListaAcesso
            End If
        End If
    End Sub

#End Region 'Recupera item 

#Region "Salvar informações"
        ''' <summary>
        ''' Keeps the choices exclusive, so exactly one button is checked and only its panel is
        ''' visible.
        ''' </summary>
        Private Sub ToggleViewMode(ByVal isAccessList As Boolean)
            btnUseAccessList.Checked = isAccessList
            pnlAccessList.Visible = isAccessList
            btnUseContext.Checked = Not isAccessList
            pnlContext.Visible = Not isAccessList
        End Sub
        Private Sub btnUseAccessList_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles btnUseAccessList.CheckedChanged
            ToggleViewMode(btnUseAccessList.Checked)
        End Sub
        Private Sub btnUseContext_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles btnUseContext.CheckedChanged
            ' Both handlers take the mode from btnUseAccessList.Checked.
            ToggleViewMode(btnUseAccessList.Checked)
        End Sub
        Protected Sub btnok_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnok.Click
        Try
            ' The record is read again on save instead of being kept from load, and only
            ' ListaAcesso and Nome are changed on it.
            Dim info As Objects.Observador = Processo.Configuration.Observador.GetInfo(ItemId)
            If (info Is Nothing OrElse info.Id < 0) Then
                CancelWindow()
                Exit Sub
            End If
            info.ListaAcesso = String.Empty
            ' Panel visibility, set by ToggleViewMode, chooses which control supplies the value.
            If pnlAccessList.Visible Then
                info.ListaAcesso = listaacesso.SelectedValues
                If String.IsNullOrWhiteSpace(listaacesso.SelectedValues) Then
                    ' An empty selection shows a localized alert and returns before Update and
                    ' CloseAndRefresh.
                    Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" + MngGlossary.GetText("erraccesslist") + "');", True)
                    Exit Sub
                End If
            Else
                info.ListaAcesso = ddlContextValue.GetSelectedValue
            If String.IsNullOrWhiteSpace(info.ListaAcesso) Then
                Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" + MngGlossary.GetText("invalidcontextformat") + "');", True)
                    Exit Sub
                End If
            End If

            info.Nome = txtnome.Text

            Processo.Configuration.Observador.Update(info)
        Catch ex As Exception
            ' An exception from the lookup or from Update shows an alert, and execution then
            ' continues to CloseAndRefresh.
            Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" + String.Format(Glossary.GetText("errupdatem"), MngGlossary.GetText("observ")) + "');", True)
        End Try
        CloseAndRefresh()
        End Sub

#End Region 'Salvar informações

End Class
