' Lists news items in a paged admin grid, filtered by title, publication date range and section,
' with client-side links to add, edit, delete, refresh and export. On first load the page checks a
' feature license and admin access, localizes labels, wires the links' JavaScript and fills the
' filters; the first bind then happens in Page_LoadComplete. Later actions reach the server
' through a hidden field: the injected script writes either a DELETE prefix plus the selected
' row's encrypted id, or a timestamp, into it and posts back, and Page_Load chooses between
' deleting and rebinding. BindList is the one path that queries Management.Noticia.ListAdm, using
' the sections the user may edit, which are cached in ViewState.
Imports SELVILOR.License
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.BaseModules.Management
Imports DrataVia.ValdaRex.PortalCore.Security
Imports Telerik.Web.UI
Imports DrataVia.ValdaRex.BaseModules.ValueObjects
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.Library
Imports DrataVia.Objects.Interfaces
Imports DrataVia.AccessManagement
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.Globalization
Imports Settings = DrataVia.ValdaRex.Management.Settings
Imports MngGlossary = DrataVia.ValdaRex.BaseModules.Management.MngGlossary

Partial Class Noticia
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Per-request cache from creator id to display name, so each creator is looked up once while
    ''' rows are created; it is not kept in ViewState and starts empty on every request.
    ''' </summary>
    Private _Users As New Dictionary(Of Integer, String)

    Protected Overridable ReadOnly Property ListPageUrl() As String
        Get
            Return "/WFAdmin/Modules/CentralNoticias/Noticia.aspx"
        End Get
    End Property

    Protected Overridable ReadOnly Property EditPageName() As String
        Get
            Return "NoticiaEdit.aspx"
        End Get
    End Property

    ''' <summary>
    ''' Total row count kept in ViewState across postbacks; BindList hands it to ListAdm and then to
    ''' the grid as its virtual item count. Reads 0 until a value is stored.
    ''' </summary>
    Public Property TotalCount() As Integer
        Get
            If Me.ViewState("TotalCount") Is Nothing Then
                Return 0
            Else
                Return CInt(Me.ViewState("TotalCount"))
            End If
        End Get

        Set(ByVal value As Integer)
            Me.ViewState.Add("TotalCount", value)
        End Set

    End Property

    ''' <summary>
    ''' A lista de editorias que o usuario logado tem permissão
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property EditoriasUser() As ArrayList
        Get
            ' Built once and then reused from ViewState. A section is added when the current user
            ' is in its Editors roles, and any section the user cannot edit sets EditNews. If the
            ' user can edit every section, an empty list is stored and EditoriasNone stays unset.
            ' Otherwise the editable ids are stored, and EditoriasNone is set to True when there
            ' are none. Example: with three sections and the user an editor of none, the list is
            ' empty, EditoriasNone is True, and BindList shows no rows.
            If Me.ViewState("EditoriasUser") Is Nothing Then

                Dim list As New ArrayList
                Dim EditNews As Boolean = False

                For Each Editoria As DrataVia.ValdaRex.BaseModules.ValueObjects.Editoria In BaseModules.Management.Editoria.List

                    If DrataVia.ValdaRex.PortalCore.Security.User.IsInRoles(Editoria.Editors) Then
                        list.Add(Integer.Parse(Editoria.Id))
                    Else
                        EditNews = True
                    End If

                Next

                If EditNews = False Then
                    Me.ViewState.Add("EditoriasUser", New ArrayList())
                Else
                    Me.ViewState.Add("EditoriasUser", list)
                    Me.ViewState.Add("EditoriasNone", list.Count = 0)
                End If

            End If

            Return CType(Me.ViewState("EditoriasUser"), ArrayList)
        End Get

    End Property

    ''' <summary>
    ''' Page_Load 
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not IsPostBack Then

            ' Without the licensed feature, the request is redirected to the access-denied page
            ' before any setup runs.
            If Not (SELVILOR.License.Manager.IsFeatureLicensed("48B88648-9379-4986-BFBC-313AE5334C12")) Then
                Response.Redirect(Settings.AppSettings.Paths.Root & "AccessDenied.htm")
            End If

            DrataVia.ValdaRex.PortalCore.Security.User.CheckAdminItemAccess(ListPageUrl)
            TrataRegionalization()
            DefinirBotoes()
            LoadFilter()

        Else

            ' Postbacks delete and rebind, so the access check runs on them too.
            DrataVia.ValdaRex.PortalCore.Security.User.CheckAdminItemAccess(ListPageUrl)

            ' A value starting with DEL is handled as a delete. Any other non-empty value, such as
            ' the timestamp written by postBackHiddenField, rebinds the current page.
            If PostBackHidden.Value.StartsWith("DEL") Then

                ' The DELETE prefix is removed and the rest is decrypted back to the number that
                ' grdNoticia_ItemCreated encrypted into MySelectedItem.
                DeleteItem(Library.Encryption.DecNumber(PostBackHidden.Value.Replace("DELETE", "")))
                PostBackHidden.Value = String.Empty

            ElseIf Not String.IsNullOrEmpty(PostBackHidden.Value.Trim) Then

                ' Passing False makes BindList fall back to the one-month default window wherever
                ' a date picker is empty.
                BindList(gridNoticia.CurrentPageIndex, False)

                PostBackHidden.Value = String.Empty

            End If

        End If

        ' Title, client script and default button are set on every request, because a script block
        ' registration does not carry over between requests. The default button makes Enter run
        ' the search.
        Me.Page.Title = MngGlossary.GetText("noticia")
        InicializaScripts()
        gridNoticia.MasterTableView.AllowNaturalSort = False
        Me.Form.DefaultButton = btnbuscar.UniqueID

    End Sub

    Private Sub Page_LoadComplete(sender As Object, e As EventArgs) Handles Me.LoadComplete
        If Not Page.IsPostBack Then

            ' The initial bind runs here, after Page_Load has filled the section list and date
            ' pickers, so BindList reads the defaults that LoadFilter set.
            BindList(0, False)

        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the section dropdown as a placeholder followed by all sections sorted by name, then
    ''' resets the dates to one month back through tomorrow. Example: on 15 March the range is 15
    ''' February to 16 March.
    ''' </summary>
    Private Sub LoadFilter()

        ' populando o dropDownList de editorias
        ddlEditoriasSearch.ClearSelection()
        ddlEditoriasSearch.Items.Clear()
        Dim editorias As IEnumerable(Of ValueObjects.Editoria) = Management.Editoria.List

        Dim listEditorias As New List(Of ValueObjects.Editoria)
        ' The placeholder is always at index 0, which BindList reads as no section chosen.
        listEditorias.Add(New ValueObjects.Editoria With {.Id = 0, .Nome = "Selecione uma editoria"})
        If editorias IsNot Nothing Then
            listEditorias.AddRange(editorias.OrderBy(Function(x) x.Nome))
        End If

        ddlEditoriasSearch.DataSource = listEditorias
        ddlEditoriasSearch.DataTextField = "Nome"
        ddlEditoriasSearch.DataValueField = "Id"
        ddlEditoriasSearch.DataBind()

        ddlEditoriasSearch.SelectedIndex = 0
        datefrom.SelectedDate = Date.Now.AddMonths(-1)
        dateto.SelectedDate = Date.Now.AddDays(1)

    End Sub

    ''' <summary>
    ''' Headers are assigned by column position, so this depends on the grid's first four columns
    ''' being news, date, section and creator, in that order.
    ''' </summary>
    Private Sub TrataRegionalization()

        lnkadd.Text = String.Format(Glossary.GetText("add", Nothing), String.Empty).Trim
        lnkedit.Text = String.Format(Glossary.GetText("edit", Nothing), String.Empty).Trim
        lnkdelete.Text = String.Format(Glossary.GetText("delete", Nothing), String.Empty).Trim
        lnkrefresh.Text = Glossary.GetText("refresh", Nothing).ToLower
        lnkExport.Text = Glossary.GetText("export", Nothing).ToLower
        gridNoticia.Columns(0).HeaderText = MngGlossary.GetText("noticia")
        gridNoticia.Columns(1).HeaderText = MngGlossary.GetText("pubdate")
        gridNoticia.Columns(2).HeaderText = MngGlossary.GetText("editoria")
        gridNoticia.Columns(3).HeaderText = MngGlossary.GetText("publishedby")
        gridNoticia.PagerStyle.PagerTextFormat = MngGlossary.GetText("pagertext")
        gridNoticia.SortingSettings.SortToolTip = MngGlossary.GetText("clicksort")
        gridNoticia.MasterTableView.NoMasterRecordsText = MngGlossary.GetText("nenhumanoticia")

        Page.Header.Title = "Notícias"


    End Sub

    ''' <summary>
    ''' MySelectedItem holds the encrypted id of the last clicked row. ShowNewForm and ShowEditForm
    ''' open the edit page in a radopen window named EditDialog, and the edit form passes the id in
    ''' the query string or alerts when nothing is selected.
    ''' </summary>
    Private Sub InicializaScripts()

        With New StringBuilder
            .AppendLine("var MySelectedItem = '';")
            .AppendLine("    function ShowNewForm() {")
            .AppendFormat("         var oWindow = window.radopen(""{0}"", ""EditDialog"");", EditPageName)
            .AppendLine()
            .AppendLine("    }")
            .AppendLine("    function ShowEditForm(){")
            .AppendLine("      if (MySelectedItem != ''){")
            .AppendFormat("        var oWindow = window.radopen(""{0}?Id="" + MySelectedItem, ""EditDialog"");", EditPageName)
            .AppendLine()
            .Append("    } else { ")
            .AppendFormat("alert('{0}') ", MngGlossary.GetText("selectitem"))
            .AppendLine("}};")
            .AppendLine("    function postBackDelete(hiddenFieldID) {")
            .AppendLine("        var hiddenField = $get(hiddenFieldID);")
            .AppendLine("        if (hiddenField) {")
            ' The prefix plus the selected id is the value Page_Load tests for on the postback.
            ' The selection is cleared afterwards.
            .AppendLine("            hiddenField.value = 'DELETE' + MySelectedItem ;")
            .AppendLine("            __doPostBack(hiddenFieldID,'');")
            .AppendLine("            MySelectedItem ='';")
            .AppendLine("        }")
            .AppendLine("    }")
            .AppendLine("    function postBackHiddenField(hiddenFieldID) {")
            .AppendLine("        var hiddenField = $get(hiddenFieldID);")
            .AppendLine("        if (hiddenField) {")
            ' A timestamp makes the value non-empty and different on each call, which Page_Load
            ' treats as a refresh.
            .AppendLine("            hiddenField.value = (new Date()).getTime();")
            .AppendLine("            __doPostBack(hiddenFieldID,'');")
            .AppendLine("        }")
            .AppendLine("    }")
            .AppendLine("    function refreshGrid(){")
            .AppendFormat("        postBackHiddenField('{0}');", PostBackHidden.ClientID)
            .AppendLine("}")
            Me.Page.ClientScript.RegisterClientScriptBlock(Me.Page.GetType(), "Scripts", .ToString, True)
        End With

    End Sub

    Private Sub DefinirBotoes()

        ' Refresh just posts the hidden field. Delete first requires a selection and a localized
        ' confirm dialog before calling postBackDelete.
        Dim scriptRefresh As String = "javascript: valor='';postBackHiddenField('" & PostBackHidden.ClientID & "');"
        Dim scriptDelete As String = "javascript: if (MySelectedItem != ''){ if (confirm('" &
                            String.Format(Glossary.GetText("msgsuref", Nothing), MngGlossary.GetText("noticia").ToLower) &
                            "')){postBackDelete('" & PostBackHidden.ClientID & "')}}else{alert('" & MngGlossary.GetText("selectitem") & "')};"

        lnkdelete.NavigateUrl = scriptDelete
        lnkadd.NavigateUrl = "javascript:ShowNewForm();"
        lnkedit.NavigateUrl = "javascript:ShowEditForm();"
        lnkrefresh.NavigateUrl = scriptRefresh

    End Sub

    Private Sub DeleteItem(ByVal ItemId As Integer)

        ' An id of 0 is ignored and nothing is deleted or rebound.
        If ItemId = 0 Then
            Exit Sub
        End If

        PostBackHidden.Value = ""

        If Management.Noticia.Delete(ItemId) Then

            ' Deleting the only row on a page other than the first steps back one page before
            ' rebinding. Example: with 21 items at page size 10, removing the one row on page
            ' index 2 rebinds page index 1.
            If (gridNoticia.Items.Count = 1 And gridNoticia.CurrentPageIndex > 0) Then
                gridNoticia.CurrentPageIndex -= 1
            End If

            BindList(gridNoticia.CurrentPageIndex)

            ' In JavaScript, 0 != '' is false, so the selection checks in ShowEditForm and the
            ' delete link treat this value as no selection.
            ScriptManager.RegisterStartupScript(UpdatePanel, UpdatePanel.GetType(), "ResetSelection", "MySelectedItem = 0;", True)
        Else
            ScriptManager.RegisterStartupScript(UpdatePanel, UpdatePanel.GetType(), "ErrorMsg", "alert('" & Glossary.GetText("errdelete", Nothing) & "')", True)
        End If

    End Sub

    ''' <summary>
    ''' NewIndex is the grid's 0-based page, and ListAdm receives NewIndex + 1. A filled date picker
    ''' always overrides the default, truncated to midnight. When isPagePostBack is True and a
    ''' picker is empty, that bound stays Nothing.
    ''' </summary>
    Private Sub BindList(ByVal NewIndex As Integer, Optional ByVal isPagePostBack As Boolean = True)

        Dim publishDateFrom As Nullable(Of Date) = Nothing
        Dim publishDateTo As Nullable(Of Date) = Nothing

        If Not isPagePostBack Then

            publishDateFrom = Date.Now.AddMonths(-1)
            publishDateTo = Date.Now.AddDays(1)

        End If

        If Me.datefrom.SelectedDate.HasValue Then

            publishDateFrom = New Date(Me.datefrom.SelectedDate.Value.Year, Me.datefrom.SelectedDate.Value.Month, Me.datefrom.SelectedDate.Value.Day)

        End If

        If Me.dateto.SelectedDate.HasValue Then

            publishDateTo = New Date(Me.dateto.SelectedDate.Value.Year, Me.dateto.SelectedDate.Value.Month, Me.dateto.SelectedDate.Value.Day)

        End If

        ' Fix to avoid deprecated Enim filter
        Dim NoticiasList As IEnumerable(Of NoticiaList) = Nothing

        ' Three cases. A section chosen in the dropdown filters by that id alone. A restricted
        ' user with no editable section gets an empty list and a total of 0 without any query.
        ' Otherwise EditoriasUser is passed, which is empty for a user who can edit every section.
        If ddlEditoriasSearch.SelectedIndex > 0 Then
            Dim selectedList As List(Of Integer) = New List(Of Integer)
            selectedList.Add(Integer.Parse(ddlEditoriasSearch.SelectedValue))
            NoticiasList = Management.Noticia.ListAdm(Me.TotalCount, NewIndex + 1, Me.gridNoticia.PageSize, txtTitleSearch.Text, publishDateFrom, publishDateTo, New System.Collections.ArrayList(selectedList.ToArray()))
        ElseIf Me.EditoriasUser().Count = 0 AndAlso True.Equals(Me.ViewState("EditoriasNone")) Then
            Me.TotalCount = 0
            NoticiasList = New List(Of NoticiaList)
        Else
            NoticiasList = Management.Noticia.ListAdm(Me.TotalCount, NewIndex + 1, Me.gridNoticia.PageSize, txtTitleSearch.Text, publishDateFrom, publishDateTo, Me.EditoriasUser())
        End If
        ' END - Fix to avoid deprecated Enim filter

        gridNoticia.CurrentPageIndex = NewIndex
        ' The virtual count lets the pager show every page while the data source holds only the
        ' current one.
        gridNoticia.MasterTableView.VirtualItemCount = TotalCount
        gridNoticia.DataSource = NoticiasList
        gridNoticia.DataBind()

    End Sub

    Protected Sub btnbuscar_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnbuscar.Click

        Call BindList(0, True)

    End Sub

    ''' <summary>
    ''' Only data rows that are being bound carry a DataItem. Each one gets a click handler storing
    ''' its encrypted id and a double-click handler opening the edit form. Its section names are
    ''' joined, for example sections A and B display as "A / B", and its creation date and time plus
    ''' the creator name are filled in.
    ''' </summary>
    Private Sub grdNoticia_ItemCreated(ByVal sender As Object, ByVal e As Telerik.Web.UI.GridItemEventArgs) Handles gridNoticia.ItemCreated

        If TypeOf ((e.Item)) Is GridDataItem And e.Item.DataItem IsNot Nothing Then

            Dim Noticia As NoticiaList = CType(e.Item.DataItem, NoticiaList)
            e.Item.Attributes.Add("onclick", "javascript:MySelectedItem = '" & Library.Encryption.EncNumber(Noticia.Id) & "';")
            e.Item.Attributes.Add("onDblClick", "return ShowEditForm();")

            Dim lbleditorias As Label = CType(e.Item.FindControl("lbleditorias"), Label)
            lbleditorias.Text = ""
            For i As Integer = 0 To Noticia.Editorias.Count - 1

                If lbleditorias.Text <> "" Then
                    lbleditorias.Text &= " / "
                End If

                lbleditorias.Text &= Noticia.Editorias.Item(i).Nome

            Next

            lbleditorias = CType(e.Item.FindControl("lblpublish"), Label)
            lbleditorias.Text = Library.DateTime.ToShortDate(Noticia.Criacao) & " - " & Noticia.Criacao.ToShortTimeString

            lbleditorias = CType(e.Item.FindControl("lblcriador"), Label)
            If lbleditorias IsNot Nothing Then

                If Noticia.Criador > 0 Then

                    ' An unknown creator is looked up once, and a missing user is cached as "N/A",
                    ' so later rows with the same id skip the lookup. Creator ids of 0 or less
                    ' leave the label untouched.
                    If Not _Users.ContainsKey(Noticia.Criador) Then

                        Dim usuId As IUserInfo = Nothing
                        usuId = UserInfoManager.GetUser(Noticia.Criador)

                        If usuId IsNot Nothing Then
                            _Users.Add(Noticia.Criador, usuId.FullName)
                        Else
                            _Users.Add(Noticia.Criador, "N/A")
                        End If

                    End If

                    If Not _Users.ContainsKey(Noticia.Criador) Then
                        lbleditorias.Text = "N/A"
                    Else
                        lbleditorias.Text = _Users.Item(Noticia.Criador)
                    End If

                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' exporta para excel todo o conteudo filtrado.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub imgExport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkExport.Click

        ' Export runs only when the current page has rows. The page size is raised to
        ' Integer.MaxValue and the grid is rebound from the first page, so every filtered row is
        ' exported. The original size is then restored.
        If Me.gridNoticia.Items.Count > 0 Then

            Dim pagesize As Integer = gridNoticia.PageSize

            Me.gridNoticia.PageSize = Integer.MaxValue
            BindList(0, True)
            Me.gridNoticia.MasterTableView.ExportToExcel()
            Me.gridNoticia.PageSize = pagesize

        End If

    End Sub

    ''' <summary>
    ''' A pager change rebinds the requested page with the current filter values.
    ''' </summary>
    Private Sub gridNoticia_PageIndexChanged(ByVal source As Object, ByVal e As Telerik.Web.UI.GridPageChangedEventArgs) Handles gridNoticia.PageIndexChanged
        Call BindList(e.NewPageIndex)
    End Sub

    ''' <summary>
    ''' Sorting rebinds the current page from ListAdm. Natural sort is turned off in Page_Load.
    ''' </summary>
    Private Sub gridNoticia_SortCommand(ByVal source As Object, ByVal e As Telerik.Web.UI.GridSortCommandEventArgs) Handles gridNoticia.SortCommand
        BindList(gridNoticia.CurrentPageIndex)
    End Sub

End Class
