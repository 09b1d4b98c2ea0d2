' Edits a workflow activity that filters users: it loads the activity name, a chosen step and a
' list of filter entries, lets the user add entries from a fixed access list or a dynamic
' dropdown, and saves everything. The entry list lives in view state between postbacks and is
' stored as one semicolon-joined string. On first load, labels are set, then the combos are
' filled, then the saved item is read. That order matters, because RecuperaItem selects a step in
' lstetapa, which LoadCombos fills.
Imports System.Web.UI.WebControls
Imports DrataVia.WFWorkflow.Objects
Imports Telerik.Web.UI
Imports DrataVia.Globalization
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Services.UI

Namespace WFWorkflow.Modules.UI
Partial Public Class FiltraUsuario1
    Inherits ComponentEditorFactory

#Region "Properties"

    ''' <summary>
    ''' If view state holds no list, the getter returns a new empty list that is not stored. Callers
    ''' that add entries must assign the list back, as btnSaveFilter_Click does.
    ''' </summary>
    Public Property ListFilter As List(Of String)
        Get
            Dim retorno As New List(Of String)
            If ViewState("ListFilter") IsNot Nothing Then
                retorno = CType(ViewState("ListFilter"), List(Of String))
            End If
            Return retorno
        End Get
        Set(value As List(Of String))
            ViewState.Add("ListFilter", value)
        End Set
    End Property

    Public Overrides ReadOnly Property ModuloGuid As String
        Get
            Return "80FB6BE8-B619-4118-BB67-54A57D2E4B47"
        End Get
    End Property


#End Region

#Region "Page Events and Controls"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Runs only on the first request. On postback the controls restore from view state, and
        ' running again would add the rbformat items a second time.
        If Not IsPostBack Then
            TrataRegionalization()
            LoadCombos()
            RecuperaItem()
        End If
    End Sub

    Private Sub TrataRegionalization()
        lblnome.Text = Glossary.GetText("name", Nothing)
        lbletapa.Text = Domain.MngGlossary.GetText("filterstep")
        lblfiltro.Text = Domain.MngGlossary.GetText("filter")
        btnok.Text = Glossary.GetText("ok", Nothing)
        btncancel.Value = Glossary.GetText("cancel", Nothing)
        btncancel.Attributes.Add("onclick", "CancelEdit();")
        obrnome.ErrorMessage = Glossary.GetText("required", Nothing)

        lblformat.Text = Domain.MngGlossary.GetText("filterformat")
        rbformat.Items.Add(New ListItem(Domain.MngGlossary.GetText("fixed"), "fixed"))
        rbformat.Items.Add(New ListItem(Domain.MngGlossary.GetText("dynamic"), "dynamic"))
        rbformat.AutoPostBack = True
        ' Index 0 is "fixed", so the fixed panel shows by default. CheckFormat relies on this
        ' mapping of index to format.
        rbformat.SelectedIndex = 0

        lblacesso.Text = Domain.MngGlossary.GetText("filter")
        btnSaveFilter.Text = Domain.MngGlossary.GetText("savefilter")
        lbllegend.Text = Domain.MngGlossary.GetText("filteradd")
        CheckFormat()
    End Sub

    Private Sub rbformat_SelectedIndexChanged(sender As Object, e As EventArgs) Handles rbformat.SelectedIndexChanged
        CheckFormat()
    End Sub

    Private Sub CheckFormat()
        ' Only index 0 shows the fixed panel. Any other index, including -1 when nothing is
        ' selected, shows the dynamic panel.
        phFixed.Visible = (rbformat.SelectedIndex = 0)
        phDynamic.Visible = Not phFixed.Visible
    End Sub

    Private Sub LoadCombos()
        lstetapa.Items.Clear()
        lstetapa.DataTextField = "Nome"
        lstetapa.DataValueField = "Id"
        lstetapa.DataSource = Services.Processo.Configuration.Etapa.List(ProcessId)
        lstetapa.DataBind()
        ddlFiltro.ProcessId = ProcessId
    End Sub

    Private Sub RecuperaItem()
        Dim obj = Services.Processo.Configuration.Atividade.GetInfo(ItemId)
        If obj Is Nothing OrElse obj.Id < 1 Then CancelWindow()

        txtnome.Text = obj.Nome

        Dim objFiltro = Domain.FiltroUsuario.GetInfo(ItemId)
        If objFiltro IsNot Nothing Then
            ' The saved step is selected only if its id is still among the loaded steps. Otherwise
            ' the list keeps its default selection.
            If lstetapa.Items.FindByValue(CStr(objFiltro.EtapaId)) IsNot Nothing Then
                lstetapa.ClearSelection()
                lstetapa.Items.FindByValue(CStr(objFiltro.EtapaId)).Selected = True
            End If
            If Not String.IsNullOrWhiteSpace(objFiltro.Filtro) Then
                ' The stored string is split on semicolons, the reverse of the join in
                ' btnok_Click. For example, "a;b" becomes two entries.
                ListFilter = objFiltro.Filtro.Split(";"c).ToList()
                BindFilter()
            End If
        End If
    End Sub

#End Region

#Region "Save"

    ''' <summary>
    ''' Saves in two stages: the activity name first, then the filter record. If the activity update
    ''' throws, the method stops before the filter is touched.
    ''' </summary>
    Protected Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        Dim obj = Services.Processo.Configuration.Atividade.GetInfo(ItemId)
        If obj Is Nothing OrElse obj.Id < 1 Then CancelWindow()
        obj.Nome = txtnome.Text

        Try
            Services.Processo.Configuration.Atividade.Update(obj)
        Catch ex As Exception
            Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" & String.Format(Glossary.GetText("errupdatem", Nothing), Domain.MngGlossary.GetText("userfilter")) & "');", True)
            Exit Sub
        End Try

        Dim novo As Boolean = False
        Dim objFiltro = Domain.FiltroUsuario.GetInfo(ItemId)
        ' A missing record, or one whose AtividadeId is below 1, counts as new, so Create is used
        ' instead of Update.
        If objFiltro Is Nothing OrElse objFiltro.AtividadeId < 1 Then
            objFiltro = New DrataVia.WFWorkflow.Modules.Objects.FiltroUsuario()
            novo = True
        End If

        objFiltro.AtividadeId = ItemId
        ' Expects a step to be selected, because CInt of an empty value throws.
        objFiltro.EtapaId = CInt(lstetapa.SelectedValue)

        If ListFilter.Any Then
            ' For example, ["a","b"] is stored as "a;b".
            objFiltro.Filtro = String.Join(";", ListFilter)
        Else
            objFiltro.Filtro = String.Empty
        End If

        ' nao vamos deixar guardar vazio
        If String.IsNullOrWhiteSpace(objFiltro.Filtro) Then
            Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" & Domain.MngGlossary.GetText("undefinedfilter") & "');", True)
            Exit Sub
        End If

        ' For an existing record, success closes the window. An exception falls through to the
        ' shared alert at the end. For a new record, a Create result above 0 counts as success.
        If Not novo Then
            Try
                Domain.FiltroUsuario.Update(objFiltro)
                CloseAndRefresh()
                Exit Sub
            Catch ex As Exception

            End Try
        Else
            If Domain.FiltroUsuario.Create(objFiltro) > 0 Then
                CloseAndRefresh()
                Exit Sub
            End If
        End If

        ' Reached only when Update threw or Create returned 0 or less.
        Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" & String.Format(Glossary.GetText("errupdatem", Nothing), Domain.MngGlossary.GetText("userfilter")) & "');", True)

    End Sub

#End Region

#Region "List"
    Private Sub BindFilter()
        rptFilters.DataSource = ListFilter
        rptFilters.DataBind()
    End Sub

    Private Sub btnSaveFilter_Click(sender As Object, e As EventArgs) Handles btnSaveFilter.Click
        Dim filters As List(Of String) = Me.ListFilter
        If rbformat.SelectedValue = "fixed" Then
            ' SelectedValues is a semicolon list. Blank values and values already present are
            ' skipped. For example, "1;2;;1" with existing ["2"] adds only "1".
            For Each idx As String In listaacesso.SelectedValues.Split(";"c)
                If Not String.IsNullOrWhiteSpace(idx) AndAlso Not filters.Contains(idx) Then
                    filters.Add(idx)
                End If
            Next
            listaacesso.SelectedValues = String.Empty
        Else
            ' Dynamic mode adds a single value from ddlFiltro, under the same non-blank,
            ' no-duplicate rule.
            Dim contexto As String = ddlFiltro.GetSelectedValue
            If Not String.IsNullOrWhiteSpace(contexto) AndAlso Not filters.Contains(contexto) Then
                filters.Add(contexto)
            End If
            ddlFiltro.Text = String.Empty
            ddlFiltro.ClearSelection()
        End If

        ' Assigning back stores the list even when the getter had created a fresh one.
        Me.ListFilter = filters
        BindFilter()
    End Sub

    Private Sub rptFilters_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rptFilters.ItemDataBound
        ' Header, footer and separator rows carry no data item, so they are skipped.
        If e.Item.ItemType = ListItemType.Item OrElse _
           e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim currFilter As String = e.Item.DataItem.ToString
            Dim text As String = currFilter
            ' The first character is dropped, and the rest, if numeric, is read as a user id. For
            ' example, "U42" looks up user "42" and shows that user's full name; otherwise the raw
            ' entry is shown.
            If IsNumeric(currFilter.Substring(1)) Then
                Dim usr = AccessManagement.UserManager.GetUser(currFilter.Substring(1), False)
                If usr IsNot Nothing Then
                    text = usr.FullName
                End If
            End If
            CType(e.Item.FindControl("lbltext"), Label).Text = text
            Dim btnDel As LinkButton = CType(e.Item.FindControl("btnDeleteRule"), LinkButton)
            btnDel.CommandName = "DELETE"
            ' Holds the raw entry, not the display text, so ItemCommand removes the exact stored
            ' string.
            btnDel.CommandArgument = currFilter
        End If
    End Sub

    Private Sub rptFilters_ItemCommand(ByVal source As Object, ByVal e As RepeaterCommandEventArgs) Handles rptFilters.ItemCommand
        If e.CommandName = "DELETE" Then
            ' When view state holds a list, the getter returns that list, so Remove changes it in
            ' place. Remove deletes only the first match, and adding skips duplicates.
            ListFilter.Remove(e.CommandArgument.ToString)
            BindFilter()
        End If
    End Sub

#End Region

End Class
End Namespace
