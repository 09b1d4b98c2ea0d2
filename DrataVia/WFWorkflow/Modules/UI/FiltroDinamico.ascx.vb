' Provides an editor for the dynamic-filter settings of a workflow activity: the activity name, a
' step, the execution or management type, replace-versus-restrict behaviour and a list of user and
' role entries. On the first request, Page_Load localises the controls, binds the step list and
' loads any saved record. Later postbacks add or remove entries in ListFilter, which lives in
' ViewState so the list survives between requests. btnok_Click saves the activity name first, then
' creates or updates the filter record. The filter is stored as the entries joined by ";".
Imports System.Linq.Enumerable
Imports DrataVia.WFWorkflow.Modules.Domain
Imports DrataVia.WFWorkflow.Modules.Objects
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services.Processo
Imports DrataVia.WFWorkflow.Services.UI
Imports DrataVia.AccessManagement
Imports DrataVia.Objects
Imports DrataVia.Globalization

Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.WFWorkflow.Domain.Metadata
Imports DrataVia.WFWorkflow.Domain
Namespace WFWorkflow.Modules.UI
    Partial Public Class FiltroDinamico
        Inherits ComponentEditorFactory

        ''' <summary>
        ''' Holds the working filter entries across postbacks. A role entry is a bare role id, and a
        ''' user entry is "u" followed by the user id or text, e.g. {"12","u7"}.
        ''' </summary>
        Public Property ListFilter() As List(Of String)
            Get
                ' When ViewState has no list, a fresh empty list is returned. Any change made to
                ' it is kept only if it is assigned back through the setter, as
                ' btnSaveFilter_Click and BindFilter do.
                Dim result As New List(Of String)
                If ViewState("ListFilter") IsNot Nothing Then
                    result = CType(ViewState("ListFilter"), List(Of String))
                End If
                Return result
            End Get
            Set
                ViewState.Add("ListFilter", value)
            End Set
        End Property

        Public Overrides ReadOnly Property ModuloGuid As String
            Get
                'é o guid cadastrado no db para o módulo
                Return "A8A069BF-2730-481A-A85A-FD2F37DF4A1D"
            End Get
        End Property

        ''' <summary>
        ''' Runs only on the first request. Later postbacks rely on ViewState for the control
        ''' contents and ListFilter. The order matters: the steps must be bound before RecuperaItem
        ''' selects the saved step.
        ''' </summary>
        Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
            If IsPostBack = False Then
                TrataRegionalization()
                LoadCombos()
                RecuperaItem()
            End If
        End Sub

        ''' <summary>
        ''' The radio items are also created here. Because this runs only once, later postbacks keep
        ''' them through ViewState. The defaults are index 0 ("fixed") for the format and index 1
        ''' ("ROLE") for the dynamic entry type.
        ''' </summary>
        Private Sub TrataRegionalization()
            lblnome.Text = Glossary.GetText("name")
            lbletapa.Text = MngGlossary.GetText("filterstep")

            lblfiltro.Text = MngGlossary.GetText("filter")
            btnok.Text = Glossary.GetText("ok")
            btncancel.Value = Glossary.GetText("cancel")
            btncancel.Attributes.Add("onclick", "CancelEdit();")
            obrnome.ErrorMessage = Glossary.GetText("required")

            selreplace.Text = MngGlossary.GetText("substitution")
            selrestricao.Text = MngGlossary.GetText("restrition")
            lblfiltertype.Text = MngGlossary.GetText("filtertype")
            lblformat.Text = MngGlossary.GetText("filterformat")
            rbformat.Items.Add(New ListItem(MngGlossary.GetText("fixed"), "fixed"))
            rbformat.Items.Add(New ListItem(MngGlossary.GetText("dynamic"), "dynamic"))
            rbformat.AutoPostBack = True
            rbformat.SelectedIndex = 0
            lblacesso.Text = MngGlossary.GetText("filter")
            rbfiltertype.Items.Add(New ListItem(MngGlossary.GetText("user"), "USER"))
            rbfiltertype.Items.Add(New ListItem(MngGlossary.GetText("role"), "ROLE"))
            rbfiltertype.SelectedIndex = 1
            btnSaveFilter.Text = MngGlossary.GetText("savefilter")

            lbllegend.Text = MngGlossary.GetText("filteradd")
            lblType.Text = MngGlossary.GetText("filteruse")
            rblExec.Text = MngGlossary.GetText("exec")
            rblMgmnt.Text = MngGlossary.GetText("management")
            lblFilter.Text = MngGlossary.GetText("filters")
            lblNoFilter.Text = MngGlossary.GetText("nofilters")
            ' Syncs the fixed and dynamic panels with the default format just set.
            CheckFormat()
        End Sub

        Private Sub rbformat_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles rbformat.SelectedIndexChanged
            CheckFormat()
        End Sub

        ''' <summary>
        ''' Index 0 is "fixed". Exactly one of the two panels is visible at any time.
        ''' </summary>
        Private Sub CheckFormat()
            phFixed.Visible = rbformat.SelectedIndex = 0
            phDynamic.Visible = Not phFixed.Visible
        End Sub

        Private Sub LoadCombos()
            'carrega as etapas
            lstetapa.Items.Clear()
            lstetapa.DataTextField = "Nome"
            lstetapa.DataValueField = "Id"
            ' Lists the steps of the current process, showing Nome and using Id as the value that
            ' btnok_Click later converts with CInt.
            lstetapa.DataSource = Configuration.Etapa.List(ProcessId)
            lstetapa.DataBind()

            ' Passes the process to the dynamic selector so it can offer its own values.
            ddlFiltro.ProcessId = ProcessId
        End Sub

        Private Sub RecuperaItem()
            'é uma edição
            Dim item As WFWorkflow.Objects.Atividade = Configuration.Atividade.GetInfo(ItemId)
            If item Is Nothing OrElse item.Id < 1 Then
                CancelWindow()
            End If

            ' Loads the activity name. The filter record below is looked up by the same ItemId, so
            ' both parts share one key.
            txtnome.Text = item.Nome
            Dim edtItem As Objects.FiltroDinamico = Domain.FiltroDinamico.GetInfo(ItemId)
            If edtItem IsNot Nothing Then
                ' The saved step is selected only if it still exists in the bound list; otherwise
                ' the list keeps its default selection.
                If lstetapa.Items.FindByValue(CStr(edtItem.EtapaId)) IsNot Nothing Then
                    lstetapa.ClearSelection()
                    lstetapa.Items.FindByValue(CStr(edtItem.EtapaId)).Selected = True
                End If

                selreplace.Checked = edtItem.SubstituiFiltro
                ' Replace and restriction are kept mutually exclusive.
                selrestricao.Checked = Not selreplace.Checked

                ' The comparison ignores case, so a stored "EXEC" matches. Any other value counts
                ' as management.
                rblExec.Checked = edtItem.Tipo.Equals("exec", StringComparison.InvariantCultureIgnoreCase)
                rblMgmnt.Checked = Not rblExec.Checked
                ' Applies the type before the filter list is shown. In management mode this
                ' overrides the replace choice loaded above.
                CheckType()
                If Not String.IsNullOrWhiteSpace(edtItem.Filtro) Then
                    ' A stored value such as "12;;u7;" splits into blank parts as well. BindFilter
                    ' removes them, leaving {"12","u7"}.
                    ListFilter = edtItem.Filtro.Split(";"c).ToList()
                    BindFilter()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Management mode forces "replace", clears "restriction" and locks both. Execution mode
        ''' unlocks both without changing their values.
        ''' </summary>
        Private Sub CheckType()
            If rblExec.Checked Then
                selrestricao.Enabled = True
                selreplace.Enabled = True
                lblfiltertype.CssClass = Nothing
                selrestricao.CssClass = Nothing
                selreplace.CssClass = Nothing
            Else
                selrestricao.Enabled = False
                selreplace.Enabled = False
                selrestricao.Checked = False
                selreplace.Checked = True
                lblfiltertype.CssClass = "disabledControls"
                selrestricao.CssClass = "disabledControls"
                selreplace.CssClass = "disabledControls"
            End If
        End Sub

        Protected Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
            'atualiza a parte comum da atividade
            Dim item As WFWorkflow.Objects.Atividade = Configuration.Atividade.GetInfo(ItemId)
            If item Is Nothing OrElse item.Id < 1 Then
                CancelWindow()
            End If

            ' The activity name is saved before the filter is checked. If the filter is later
            ' rejected or fails to save, the new name has still been stored.
            item.Nome = txtnome.Text
            Try
                Configuration.Atividade.Update(item)
            Catch ex As Exception
                Page.ClientScript.RegisterStartupScript(Page.[GetType](), "Error", "alert('" & String.Format(Glossary.GetText("errupdatem"), MngGlossary.GetText("dynfilter")) & "');", True)
                Return
            End Try

            'agora cuida da parte específica de atribui acesso a dado
            Dim bCreated As Boolean = False
            Dim edtItem As Objects.FiltroDinamico = Domain.FiltroDinamico.GetInfo(ItemId)
            ' A missing record, or one without an activity id, is treated as new and is created
            ' rather than updated.
            If edtItem Is Nothing OrElse edtItem.AtividadeId < 1 Then
                edtItem = New Objects.FiltroDinamico()
                bCreated = True
            End If

            edtItem.AtividadeId = ItemId
            ' Assumes a step is selected; CInt fails on an empty value.
            edtItem.EtapaId = CInt(lstetapa.SelectedValue)

            If ListFilter.Any() Then
                ' Joins the entries with ";". For example, {"12","u7"} is stored as "12;u7", the
                ' same format that RecuperaItem splits.
                edtItem.Filtro = String.Join(";", ListFilter)
            Else
                edtItem.Filtro = String.Empty
            End If

            ' In management mode CheckType has already forced this box to be checked.
            edtItem.SubstituiFiltro = selreplace.Checked

            'Execução ou gerenciamento
            If rblMgmnt.Checked Then
                edtItem.Tipo = "MGMNT"
            Else
                edtItem.Tipo = "EXEC"
            End If

            ' Saving requires at least one entry; otherwise an alert is shown and nothing is
            ' written.
            If edtItem.Filtro = "" Then
                Page.ClientScript.RegisterStartupScript(Page.[GetType](), "Error", "alert('" & MngGlossary.GetText("undefinedfilter") & "');", True)
                Return
            End If

            If bCreated Then
                ' Create is treated as successful only when it returns a positive value. Otherwise
                ' control falls through to the shared error alert.
                If Domain.FiltroDinamico.Create(edtItem) > 0 Then
                    CloseAndRefresh()
                    Return
                End If
            Else
                ' An exception from Update is swallowed here, so control reaches the same error
                ' alert below.
                Try
                    Domain.FiltroDinamico.Update(edtItem)
                    CloseAndRefresh()
                    Return
                Catch ex As Exception
                End Try
            End If
            Page.ClientScript.RegisterStartupScript(Page.[GetType](), "Error", "alert('" & String.Format(Glossary.GetText("errupdatem"), MngGlossary.GetText("dynfilter")) & "');", True)
        End Sub

        Private Sub BindFilter()
            ' Drops blank entries and stores the result back into ViewState before binding, so the
            ' shown list and the saved list match.
            ListFilter = ListFilter.Where(Function(f) Not String.IsNullOrWhiteSpace(f)).Select(Function(f) f).ToList
            rptFilters.DataSource = ListFilter
            rptFilters.DataBind()
            If ListFilter?.Any Then
                lblNoFilter.Visible = False
            Else
                lblNoFilter.Visible = True
            End If
        End Sub

        ''' <summary>
        ''' Adds the chosen entries to the working list without creating duplicates. Fixed mode
        ''' takes the several values selected in listaacesso, and dynamic mode takes the single
        ''' value from ddlFiltro.
        ''' </summary>
        Private Sub btnSaveFilter_Click(sender As Object, e As EventArgs) Handles btnSaveFilter.Click
            Dim filters As List(Of String) = ListFilter
            If rbformat.SelectedValue = "fixed" Then
                ' SelectedValues is a ";"-separated string. Blank parts and values already in the
                ' list are skipped.
                Dim acessos = listaacesso.SelectedValues.Split(";"c)
                For Each a In acessos
                    If Not String.IsNullOrWhiteSpace(a) Then
                        If Not filters.Contains(a) Then
                            filters.Add(a)
                        End If
                    End If
                Next
                listaacesso.SelectedValues = String.Empty
            Else
                Dim slct = ddlFiltro.GetSelectedValue()

                If rbfiltertype.SelectedValue = "USER" Then
                    ' User entries get the "u" prefix, so a selected "7" becomes "u7". Role values
                    ' are stored as they are.
                    slct = $"u{slct}"
                End If

                If Not filters.Contains(slct) Then
                    filters.Add(slct)
                End If

                ' Clears the selector so the next addition starts empty. Any empty value added
                ' above is removed by BindFilter.
                ddlFiltro.Text = String.Empty
                ddlFiltro.ClearSelection()
            End If

            ListFilter = filters
            BindFilter()
        End Sub

        Private Sub rptFilters_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rptFilters.ItemDataBound
            If e.Item.ItemType = ListItemType.Item OrElse e.Item.ItemType = ListItemType.AlternatingItem Then

                ' Decodes an entry for display. "u7" shows the full name of user 7, "uabc" shows
                ' "abc", and "12" shows the name of role 12. If a lookup returns nothing, the raw
                ' entry is shown.
                Dim slct As String = e.Item.DataItem.ToString
                Dim lbltext As String = slct

                Dim text As HtmlControls.HtmlGenericControl = CType(e.Item.FindControl("text"), HtmlControls.HtmlGenericControl)
                If slct.StartsWith("u") Then
                    text.Attributes.Add("class", "wfacl-item wfacl-user")
                    If IsNumeric(slct.Substring(1)) Then
                        Dim usr As User = UserManager.GetUser(slct.Substring(1), False)
                        If usr IsNot Nothing Then lbltext = usr.FullName
                    Else
                        lbltext = lbltext.Substring(1)
                    End If
                Else
                    text.Attributes.Add("class", "wfacl-item wfacl-role")
                    If IsNumeric(slct) Then
                        Dim rle As DrataVia.Objects.Interfaces.IRole = RoleManager.RoleManagement.GetRole(CInt(slct))
                        If rle IsNot Nothing Then lbltext = rle.Name
                    End If
                End If

                CType(e.Item.FindControl("lbltext"), Label).Text = lbltext

                Dim btnDelete As LinkButton = CType(e.Item.FindControl("btnDeleteRule"), LinkButton)
                btnDelete.CommandName = "DELETE"
                ' The raw entry is the delete argument, so ItemCommand can remove exactly this
                ' value from ListFilter.
                btnDelete.CommandArgument = slct
            End If
        End Sub

        Private Sub rptFilters_ItemCommand(ByVal source As Object, ByVal e As RepeaterCommandEventArgs) Handles rptFilters.ItemCommand
            If e.CommandName = "DELETE" Then
                ' Removes the first entry equal to the argument. Duplicates are not expected,
                ' because additions skip existing values.
                ListFilter.Remove(e.CommandArgument.ToString)
                BindFilter()
            End If
        End Sub

        ''' <summary>
        ''' Both radio handlers reapply CheckType, keeping the replace and restriction boxes in line
        ''' with the chosen type.
        ''' </summary>
        Private Sub rblExec_CheckedChanged(sender As Object, e As EventArgs) Handles rblExec.CheckedChanged
            CheckType()
        End Sub

        Private Sub rblMgmnt_CheckedChanged(sender As Object, e As EventArgs) Handles rblMgmnt.CheckedChanged
            CheckType()
        End Sub
    End Class
End Namespace
