' Code-behind for an admin page that maintains holidays per location on a Telerik calendar, plus
' two public routines that scan workflow data folders for orphaned process and item directories.
' LoadCalendar fetches one month's holidays for the selected location and records, per day, a key
' such as "D7" whose value is "SINGLE" or "RECURRENT" followed by the holiday Id. That table lives
' in ViewState as MonthDates and is read by DayRender to colour cells, by CheckButtons to fill the
' editor, and by btnSalvar to choose between create and update. CurrentMonth, also in ViewState,
' remembers which month was last loaded so a save only proceeds when the selected date belongs to
' it. ValidaExpurgo reports what would be removed and the space freed, while ExecutaExpurgo walks
' the same folders and deletes them; both stop once itemCount removals are counted.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI

Imports DrataVia.ValdaRex.PortalCore.Security.User
Imports DrataVia.WFWorkflow.Services.Configuration
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.AccessManagement
Imports DrataVia.Globalization
Imports System.IO
Imports DrataVia.Library
Imports DrataVia.ValdaRex.PortalCore.Settings
Imports System.Resources
Imports System.Drawing
Imports DrataVia.DataMapper
Public Class Feriados
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Captions for recurring and single-year holidays, filled by LoadCalendar and read by
    ''' DayRender and the repeater binding. As plain instance fields they are not kept across
    ''' postbacks, so they hold text only in a request where LoadCalendar has already run.
    ''' </summary>
    Private _RecurringText As String
    Private _HolidayText As String

#Region "Propriedades"

    ''' <summary>
    ''' Day key to "SINGLE&lt;Id&gt;" or "RECURRENT&lt;Id&gt;" map for the month on screen. When
    ''' nothing is stored, the getter returns a new empty table without saving it, so changes to
    ''' that instance are lost unless the property is assigned again.
    ''' </summary>
    Private Property MonthDates() As Hashtable
        Get
            If ViewState.Item("MonthDates") Is Nothing Then
                Return New Hashtable
            Else
                Return CType(ViewState.Item("MonthDates"), Hashtable)
            End If
        End Get
        Set(ByVal value As Hashtable)
            ViewState.Add("MonthDates", value)
        End Set
    End Property

    ''' <summary>
    ''' Month number (1 to 12) passed to the last LoadCalendar call, or 0 before any month has been
    ''' loaded.
    ''' </summary>
    Private Property CurrentMonth() As Int16
        Get
            If ViewState.Item("CurrentMonth") Is Nothing Then
                Return 0
            Else
                Return CType(ViewState.Item("CurrentMonth"), Int16)
            End If
        End Get
        Set(ByVal value As Int16)
            ViewState.Add("CurrentMonth", value)
        End Set
    End Property

    ''' <summary>
    ''' Nothing when the calendar has no selection, otherwise the selected date with its time part
    ''' removed.
    ''' </summary>
    Private ReadOnly Property SelectedDate() As System.DateTime?
        Get
            If calFeriados.SelectedDates.Count > 0 Then
                Return calFeriados.SelectedDates(calFeriados.SelectedDates(0)).Date
            Else
                Return Nothing
            End If
        End Get
    End Property

#End Region

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' The access check runs on every request, before any initialisation or event handling.
        CheckAdminItemAccess("/WFAdmin/WFWorkflow/Feriados.aspx")
        If Not IsPostBack Then

            '' Traduz labels e mensagens
            TrataRegionalization()

            '' Exibe os controles conforme a seleção
            ControlaVisibilidade(True)

            '' Carrega a lista de filiais
            LoadLocations()

            ' Index 0 holds the "select" placeholder added by LoadLocations, so a count above 1
            ' means at least one real location exists, and index 1 is the first one
            ' alphabetically.
            If lstlocal.Items.Count > 1 Then

                '' Seleciona a primeira filial, carrega o calendário com os feriados cadastrados e exibe os controles conforme a seleção
                lstlocal.SelectedIndex = 1
                calFeriados.SelectedDate = Now.Date
                ' Loads today's month before the visibility switch and CheckButtons, because both
                ' rely on MonthDates and the captions that this call sets.
                LoadCalendar(Now.Date)
                ControlaVisibilidade(False)
                CheckButtons()

            End If

        End If

        Me.Page.Title = WFWorkflow.Services.MngGlossary.GetText("holidays")

    End Sub

#Region "Funções"

    ''' <summary>
    ''' Binds only when the list is empty; ViewState keeps the items on later postbacks. Results are
    ''' sorted by Name, and a placeholder with value "-1" is inserted at index 0, which the rest of
    ''' the page treats as "no location".
    ''' </summary>
    Private Sub LoadLocations()

        '' Carrega a lista de filiais
        If lstlocal.Items.Count <= 0 Then

            lstlocal.DataTextField = "Name"
            lstlocal.DataValueField = "Id"
            lstlocal.DataSource = LocationManager.ListLocations(Sort.CreateSortList("Name", True), Nothing, 0, 0)
            lstlocal.DataBind()
            lstlocal.Items.Insert(0, New ListItem(Glossary.GetText("msgselect", Nothing), "-1"))

        End If

    End Sub

    ''' <summary>
    ''' Loads holidays for the selected location in the month and year of BaseDate. It fills
    ''' MonthDates, the repeater listing that month's holidays and the no-records label, and fills
    ''' the editor when BaseDate falls in the current month and today is a holiday.
    ''' </summary>
    Private Sub LoadCalendar(BaseDate As Date)

        Dim listaFeriados As IEnumerable(Of Feriado)
        Dim feriadoHoje As Feriado
        Dim month_dates As Hashtable
        Dim day_name As String

        '' Captura o mês a ser exibido
        CurrentMonth = BaseDate.Month

        '' Variaveis
        month_dates = New Hashtable
        lblDataSelecionada.Text = BaseDate.ToShortDateString

        '' Salva o literal
        _HolidayText = MngGlossary.GetText("holiday")
        _RecurringText = MngGlossary.GetText("holidayr")

        '' Traduz os labels
        lblFeriadosCadastradosMes.Text = String.Format(MngGlossary.GetText("holidaysInMonth"), BaseDate.ToString("MMMM"))

        '' Carrega os feriados
        listaFeriados = Services.Configuration.WorkDays.ListHolidays(lstlocal.SelectedValue, -1, CShort(BaseDate.Month), CShort(BaseDate.Year))

        If Not listaFeriados Is Nothing AndAlso listaFeriados.Any Then
            ' Sorting by year puts entries with Ano 0 before year-specific ones. Because only the
            ' first entry for a day is kept in the table below, a recurring holiday takes the key
            ' when a day has both kinds.
            listaFeriados = listaFeriados.OrderBy(Function(x) x.Ano)
        End If

        For day_item As Integer = 0 To listaFeriados.Count - 1

            ' The key is "D" plus the day without padding, for example "D7", matching the keys
            ' built in DayRender, CheckButtons and btnSalvar.
            day_name = "D" & listaFeriados(day_item).Dia

            '' Verifica se é recorrente
            If listaFeriados(day_item).Ano <> 0 And listaFeriados(day_item).Ano = BaseDate.Year Then

                If Not month_dates.ContainsKey(day_name) Then
                    month_dates.Add(day_name, "SINGLE" & listaFeriados(day_item).Id)
                End If

            Else
                If Not month_dates.ContainsKey(day_name) Then
                    month_dates.Add(day_name, "RECURRENT" & listaFeriados(day_item).Id)
                End If
            End If

        Next

        '' Preenche os detalhes do dia de hoje
        feriadoHoje = (From i In listaFeriados Where BaseDate.Month = Date.Today.Month AndAlso BaseDate.Year = Date.Today.Year AndAlso i.Dia = Date.Today.Day AndAlso (i.Ano = Date.Today.Year OrElse i.Ano = 0) Select i).FirstOrDefault

        If Not feriadoHoje Is Nothing Then
            txtDescricao.Text = feriadoHoje.Nome
            If feriadoHoje.Ano = 0 Then
                ' "FR" marks a recurring holiday stored with Ano 0, while "F" marks a holiday for
                ' one specific year. btnSalvar applies the same mapping when saving.
                rdbTipoFeriado.SelectedValue = "FR"
            Else
                rdbTipoFeriado.SelectedValue = "F"
            End If
            pnlEdicaoFeriado.Visible = True
        End If

        '' Carrega os feriados cadastrados no mês
        listaFeriados = listaFeriados.OrderBy(Function(obj) obj.Dia)
        rptFeriadosMes.DataSource = listaFeriados
        rptFeriadosMes.DataBind()

        '' Exibe a mensagem de feriados não encontrados
        If Not listaFeriados Is Nothing AndAlso listaFeriados.Any Then
            lblNoRecords.Visible = False
        Else
            lblNoRecords.Visible = True
        End If

        '' Cria propriedade para utilização no Render do calendário
        MonthDates = month_dates

    End Sub

    ''' <summary>
    ''' Sets translated texts from the glossary. It runs only on the first request because ViewState
    ''' keeps the values on postbacks. Item 0 of the radio list is the single-year type and item 1
    ''' is the recurring type.
    ''' </summary>
    Private Sub TrataRegionalization()

        txtDescricao.Attributes.Add("placeholder", MngGlossary.GetText("holidayNamePlaceholder"))

		lbllocal.Text = MngGlossary.GetText("location")

		rdbTipoFeriado.Items(0).Text = MngGlossary.GetText("holiday")
        rdbTipoFeriado.Items(1).Text = MngGlossary.GetText("holidayr")
        lblNoRecords.Text = MngGlossary.GetText("msgHolidaysNotFound")

        lblholiday.Text = MngGlossary.GetText("holiday")
        lblrholiday.Text = MngGlossary.GetText("holidayr")

    End Sub

    ''' <summary>
    ''' True resets the page: the calendar, legend, add button and month list are shown only when a
    ''' real location is chosen, and the description box and editor are hidden. False shows
    ''' everything except the editor panel, whose visibility is left as it is. In both cases the add
    ''' button's CSS class then follows the editor panel's visibility.
    ''' </summary>
    Private Sub ControlaVisibilidade(novo As Boolean)

        If novo Then
            If lstlocal.SelectedIndex < 1 Then
                calFeriados.Visible = False
                divLegenda.Visible = False
                btnCadastrarFeriado.Visible = False
                pnlFeriadosCadastradosMes.Visible = False
            Else
                btnCadastrarFeriado.Visible = True
                calFeriados.Visible = True
                divLegenda.Visible = True
                pnlFeriadosCadastradosMes.Visible = True
            End If
            txtDescricao.Visible = False
            pnlEdicaoFeriado.Visible = False
        Else
            pnlFeriadosCadastradosMes.Visible = True
            divLegenda.Visible = True
            calFeriados.Visible = True
            txtDescricao.Visible = True
            btnCadastrarFeriado.Visible = True
        End If

        If pnlEdicaoFeriado.Visible Then
            btnCadastrarFeriado.CssClass = "btnAddHoliday-visible"
        Else
            btnCadastrarFeriado.CssClass = "btnAddHoliday-hidden"
        End If

    End Sub

    ''' <summary>
    ''' Prepares the editor for the selected date. It clears the description and defaults the type
    ''' to single-year. When MonthDates has a key for that day, it queries that exact day and loads
    ''' the first holiday's name and type into the editor. Otherwise it hides the editor.
    ''' </summary>
    Private Sub CheckButtons()

        Dim listaFeriados As IEnumerable(Of Feriado)

        txtDescricao.Text = String.Empty
        txtDescricao.Focus()

        ' With no selection, only the description is cleared, and both the date label and the
        ' editor panel keep their previous state.
        If SelectedDate.HasValue Then

            lblDataSelecionada.Text = SelectedDate.Value.ToShortDateString

            rdbTipoFeriado.SelectedValue = "F"

            ' MonthDates covers the month last loaded. If the selection lies in another month, a
            ' matching day number there still triggers the lookup, which is then made for the
            ' selected date itself.
            If MonthDates.ContainsKey("D" & SelectedDate.Value.Day) Then

                listaFeriados = Services.Configuration.WorkDays.ListHolidays(lstlocal.SelectedValue, SelectedDate.Value.Day, SelectedDate.Value.Month, SelectedDate.Value.Year)

                If Not listaFeriados Is Nothing AndAlso listaFeriados.Any Then
                    txtDescricao.Text = listaFeriados.FirstOrDefault.Nome
                    If listaFeriados.FirstOrDefault.Ano = 0 Then
                        rdbTipoFeriado.SelectedValue = "FR"
                    Else
                        rdbTipoFeriado.SelectedValue = "F"
                    End If
                    pnlEdicaoFeriado.Visible = True
                End If

            Else
                pnlEdicaoFeriado.Visible = False
            End If


        End If

    End Sub

#End Region

#Region "Events"

    ''' <summary>
    ''' Month navigation hides the editor and reloads for the first day of the new view. This also
    ''' updates CurrentMonth, so a date still selected in the old month can no longer be saved.
    ''' </summary>
    Protected Sub calFeriados_DefaultViewChanged(ByVal sender As Object, ByVal e As Telerik.Web.UI.Calendar.DefaultViewChangedEventArgs) Handles calFeriados.DefaultViewChanged
        pnlEdicaoFeriado.Visible = False
        '' A seleção do usuário mudule de um mês/ano para outro
        LoadCalendar(CType(e.NewView, Telerik.Web.UI.Calendar.View.MonthView).MonthStartDate)
    End Sub

    Protected Sub lstlocal_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstlocal.SelectedIndexChanged

        ' Choosing the placeholder hides the calendar. Choosing a location reloads today's month
        ' for it, in the same order Page_Load uses.
        If lstlocal.SelectedIndex < 1 Then
            '' Oculta a agenda quando opção Selecione Filial é escolhida
            ControlaVisibilidade(True)
        Else
            calFeriados.SelectedDate = Now.Date
            LoadCalendar(Now.Date)
            ControlaVisibilidade(False)
            CheckButtons()
        End If

    End Sub

    Protected Sub calFeriados_DayRender(sender As Object, e As Telerik.Web.UI.Calendar.DayRenderEventArgs) Handles calFeriados.DayRender

        ' Days from neighbouring months, shown to fill out the grid, are disabled so they cannot
        ' be selected or styled as holidays.
        If e.Day.Date.Month <> calFeriados.FocusedDate.Month Then

            e.Cell.Enabled = False
            e.Cell.CssClass = "cell-other-month"

        Else
            ' Convert.ToInt32 leaves the day number unchanged, so the key has the same form as
            ' those built in LoadCalendar, for example "D25".
            If MonthDates.ContainsKey("D" & Convert.ToInt32(e.Day.Date.Day).ToString) Then
                ' SINGLE entries are drawn bold red with the single-holiday caption. Every other
                ' entry in the table is drawn bold teal with the recurring caption.
                If MonthDates(("D" & Convert.ToInt32(e.Day.Date.Day).ToString)).ToString.StartsWith("SINGLE") Then
                    e.Cell.ForeColor = Color.Red
                    e.Cell.Font.Bold = True
                    e.Cell.ToolTip = _HolidayText
                    e.Cell.CssClass = "cell-single-holiday"
                Else
                    e.Cell.ForeColor = Color.Teal
                    e.Cell.Font.Bold = True
                    e.Cell.ToolTip = _RecurringText
                    e.Cell.CssClass = "cell-recurrent-holiday"
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Refreshes the editor first, then shows the calendar area. The editor panel's state comes
    ''' from CheckButtons, because ControlaVisibilidade(False) does not change it.
    ''' </summary>
    Protected Sub calFeriados_SelectionChanged(ByVal sender As Object, ByVal e As Telerik.Web.UI.Calendar.SelectedDatesEventArgs) Handles calFeriados.SelectionChanged

        '' A seleção do usuário mudou
        CheckButtons()
        ControlaVisibilidade(False)

    End Sub

    ''' <summary>
    ''' Saves only when a date is selected and its month equals CurrentMonth. Otherwise the click
    ''' does nothing and shows no message.
    ''' </summary>
    Protected Sub btnSalvar_Click(sender As Object, e As EventArgs) Handles btnSalvar.Click

        Dim ano As Int16
        Dim holiday As Feriado

        If SelectedDate.HasValue Then

            '' Garante que a data de atualização e a data exibida no calendário coincidem
            '' Evita que usuário altere data exibida e não atualize
            If CurrentMonth = SelectedDate.Value.Month Then

                '' Salva ou atualiza informações
                ano = 0
                ' Any value other than "F" is stored with year 0, which is how recurring holidays
                ' are represented throughout the page.
                If rdbTipoFeriado.SelectedValue.Equals("F") Then
                    ano = SelectedDate.Value.Year
                End If

                holiday = New Feriado
                With holiday
                    .Ano = ano
                    .Dia = SelectedDate.Value.Day
                    .Mes = SelectedDate.Value.Month
                    .Nome = txtDescricao.Text
                    ' LocalId is the selected value of the location list. When the placeholder is
                    ' selected, this is "-1".
                    .LocalId = lstlocal.SelectedValue

                End With

                ' The choice between create and update depends only on whether the selected day
                ' already has a key in MonthDates. Updating therefore reuses the Id of the entry
                ' that holds that day.
                If Not MonthDates.ContainsKey("D" & SelectedDate.Value.Day) Then
                    '' Salva
                    Services.Configuration.WorkDays.CreateHoliday(holiday)
                Else
                    '' Atualiza
                    holiday.Id = CInt(MonthDates("D" & SelectedDate.Value.Day).ToString.Replace("RECURRENT", "").Replace("SINGLE", ""))
                    Services.Configuration.WorkDays.UpdateHoliday(holiday)
                End If

                ' Reloading updates MonthDates and the list before CheckButtons reads them. The
                ' editor is then hidden regardless of what CheckButtons set.
                LoadCalendar(SelectedDate.Value)
                CheckButtons()
                pnlEdicaoFeriado.Visible = False
                btnCadastrarFeriado.CssClass = "btnAddHoliday-hidden"

            End If

        End If

    End Sub

    ''' <summary>
    ''' Formats each repeater row. Header, footer and separator rows are skipped because they have
    ''' no Feriado data item.
    ''' </summary>
    Protected Sub rptFeriadosMes_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rptFeriadosMes.ItemDataBound

        If e.Item.ItemType = ListItemType.Item OrElse e.Item.ItemType = ListItemType.AlternatingItem Then

            Dim holiday As Feriado
            Dim btnMonth As LinkButton
            Dim btnDelete As LinkButton
            Dim lblDescription As Label

            '' Captura os controles
            holiday = CType(e.Item.DataItem, Feriado)
            btnMonth = DirectCast(e.Item.FindControl("btnMonth"), LinkButton)
            btnDelete = DirectCast(e.Item.FindControl("btnRemoveHoliday"), LinkButton)
            lblDescription = DirectCast(e.Item.FindControl("lblHolidayDescription"), Label)

            '' Define o label e ToolTip dos botões
            btnMonth.Text = String.Format("{0} de {1}", holiday.Dia, MonthName(holiday.Mes, False))
            ' Ano 0 marks a recurring holiday, which picks the recurring caption for both the row
            ' tooltip and the delete tooltip.
            If holiday.Ano = 0 Then
                btnMonth.ToolTip = _RecurringText
                btnDelete.ToolTip = String.Format("{0} {1}", MngGlossary.GetText("delete"), _RecurringText)
            Else
                btnMonth.ToolTip = _HolidayText
                btnDelete.ToolTip = String.Format("{0} {1}", MngGlossary.GetText("delete"), _HolidayText)
            End If

            '' Adiciona a descrição do botão
            If Not String.IsNullOrWhiteSpace(holiday.Nome) Then
                btnMonth.Text &= " - "
                lblDescription.Text &= holiday.Nome
            End If

        End If

    End Sub

    ''' <summary>
    ''' Handles the delete and edit links of each row. CommandArgument holds the holiday Id, and Ids
    ''' of 0 or less are ignored.
    ''' </summary>
    Protected Sub rptFeriadosMes_ItemCommand(source As Object, e As RepeaterCommandEventArgs) Handles rptFeriadosMes.ItemCommand

        Dim holidayId As Integer
        Dim holiday As Feriado

        '' Remove o feriado informado e atualiza a página
        If e.CommandName.Equals("RemoveHoliday") Then

            holidayId = Convert.ToInt32(e.CommandArgument.ToString)
            If holidayId > 0 Then
                Services.Configuration.WorkDays.DeleteHoliday(holidayId)
                ' After a delete, the selected date is reloaded only when it lies in the month and
                ' year shown on the calendar. Otherwise the focused month is reloaded, so the
                ' visible month does not jump.
                If SelectedDate.HasValue AndAlso SelectedDate.Value.Month = calFeriados.FocusedDate.Month AndAlso SelectedDate.Value.Year = calFeriados.FocusedDate.Year Then
                    LoadCalendar(SelectedDate.Value)
                Else
                    LoadCalendar(calFeriados.FocusedDate)
                End If
                CheckButtons()
            End If

        End If

        '' Seleciona o feriado informado no Calendário para possível edição
        If e.CommandName.Equals("EditHoliday") Then

            holidayId = Convert.ToInt32(e.CommandArgument.ToString)
            If holidayId > 0 Then

                holiday = Services.Configuration.WorkDays.GetHoliday(holidayId)

                If Not holiday Is Nothing Then
                    ' A recurring holiday has no year of its own, so it is placed in the current
                    ' year to build a calendar date. This changes only the fetched copy and is not
                    ' saved.
                    If holiday.Ano = 0 Then
                        holiday.Ano = Now.Year
                    End If
                    ' New Date raises an error if the stored day does not exist in that month and
                    ' year, for example day 29 of February in a non-leap year.
                    calFeriados.SelectedDate = New Date(holiday.Ano, holiday.Mes, holiday.Dia)
                    ' The panel is made visible before ControlaVisibilidade(False), which keeps
                    ' it, and before CheckButtons, which may hide it again if the day has no key
                    ' in MonthDates.
                    pnlEdicaoFeriado.Visible = True
                    ControlaVisibilidade(False)
                    CheckButtons()
                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Toggles the editor panel and keeps the add button's CSS class in step, as
    ''' ControlaVisibilidade does.
    ''' </summary>
    Protected Sub btnCadastrarFeriado_Click(sender As Object, e As EventArgs) Handles btnCadastrarFeriado.Click

        '' Exibe/Oculta a área de inserção de feriados
        pnlEdicaoFeriado.Visible = Not pnlEdicaoFeriado.Visible

        If pnlEdicaoFeriado.Visible Then
            btnCadastrarFeriado.CssClass = "btnAddHoliday-visible"
        Else
            btnCadastrarFeriado.CssClass = "btnAddHoliday-hidden"
        End If

    End Sub

#End Region

#Region "Expurgo de arquivos"

    ''' <summary>
    ''' Dry run of the purge. It walks each portal and area, and inside its Workflow folder looks at
    ''' process folders whose name ends in "_&lt;number&gt;". It lists a whole folder when the
    ''' process no longer exists, and lists item subfolders when their item no longer exists, adding
    ''' up their sizes. Nothing is deleted.
    ''' </summary>
    Public Function ValidaExpurgo(itemCount As Integer) As List(Of String)

        Dim linhas As New List(Of String)
        Dim appDataPath As String
        Dim mbTotais As Double = 0
        Dim contador As Integer = 0

        linhas.Add("####    VALIDACAO DO EXPURGO    ####")

        For Each portalInfo As DrataVia.ValdaRex.ValueObjects.Portal In DrataVia.ValdaRex.Management.Portal.List(Nothing, Nothing)
            For Each areaInfo As DrataVia.ValdaRex.ValueObjects.Area In DrataVia.ValdaRex.Management.Area.List(Nothing, Nothing, portalInfo.Id)

                linhas.Add(String.Format("# SUBPORTAL: {0} - AREA: {1}", portalInfo.Name, areaInfo.Name))

                ' Builds "<AppDataPhysical><portal folder>\<area folder>\" and turns forward
                ' slashes into backslashes. Spaces are removed from the whole path, including the
                ' configured root.
                appDataPath = String.Format("{0}{1}\{2}\", DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.AppDataPhysical, portalInfo.Folder, areaInfo.Folder).Replace("/", "\").Replace(" ", "")
                ' The first five characters are kept as they are, so a leading "\\" network prefix
                ' survives. The two passes then collapse repeated backslashes in the rest, for
                ' example four into two and then one.
                appDataPath = appDataPath.Substring(0, 5) & appDataPath.Substring(5).Replace("\\", "\").Replace("\\", "\")

                linhas.Add(String.Format("# APPDATAPATH : {0}", appDataPath))

                If IO.Directory.Exists(String.Format("{0}Workflow\", appDataPath)) Then

                    '' Verificar todas as pastas de processos
                    For Each dirName As String In Directory.EnumerateDirectories(String.Format("{0}Workflow\", appDataPath))

                        '' Apenas pastas de processos
                        If dirName.Contains("_") AndAlso IsNumeric(dirName.Substring(dirName.LastIndexOf("_") + 1)) Then

                            '' Se o processo não existir a pasta inteira pode ser removida
                            Dim processoInfo As WFWorkflow.Objects.Processo = WFWorkflow.Services.Processo.GetInfo(dirName.Substring(dirName.LastIndexOf("_") + 1))

                            If (processoInfo Is Nothing) OrElse (processoInfo.Id = 0) Then

                                Dim dinfo As DirectoryInfo = New DirectoryInfo(dirName)
                                ' Adds up the length of every file at any depth and converts to
                                ' megabytes. For example, 3,145,728 bytes gives 3, printed as
                                ' "03.00".
                                Dim mb As Double = dinfo.EnumerateFiles("*", SearchOption.AllDirectories).Sum(Function(fi) fi.Length) / 1024 ^ 2

                                mbTotais += mb
                                linhas.Add(String.Format("# REMOVER PASTA INTEIRA : {0} [{1} MB]", dirName, mb.ToString("00.00")))

                                contador += 1
                                ' contador counts removable folders, both whole processes and
                                ' items. Once it reaches itemCount, each loop level exits in turn
                                ' through the matching checks below.
                                If contador >= itemCount Then Exit For

                            Else

                                linhas.Add(String.Format("# PROCESSO : {0}", processoInfo.Nome))

                                '' Apenas pastas de itens
                                For Each itemName As String In Directory.EnumerateDirectories(dirName)
                                    If itemName.Contains("_") AndAlso IsNumeric(itemName.Substring(itemName.LastIndexOf("_") + 1)) Then

                                        '' Item Não existe podem remover pasta
                                        Dim oItem As WFWorkflow.Objects.Interfaces.IWItemWorkflow
                                        oItem = WFWorkflow.Services.ItemWorkflow.GetInfo(itemName.Substring(itemName.LastIndexOf("_") + 1), New List(Of String))
                                        If (oItem Is Nothing) OrElse (oItem.Id = 0) Then

                                            Dim dinfo As DirectoryInfo = New DirectoryInfo(itemName)
                                            Dim mb As Double = dinfo.EnumerateFiles("*", SearchOption.AllDirectories).Sum(Function(fi) fi.Length) / 1024 ^ 2

                                            mbTotais += mb

                                            linhas.Add(String.Format("# REMOVER ITEM : {0} [{1} MB]", itemName, mb.ToString("00.00")))

                                            contador += 1

                                        End If
                                        ' This check sits inside the item-folder test, so it runs
                                        ' only after an item folder has been examined.
                                        If contador >= itemCount Then Exit For

                                    End If
                                Next

                                If contador >= itemCount Then Exit For

                            End If

                        End If

                    Next

                End If

                ' With an itemCount of 0 or less, this check is already true after the first area,
                ' so the scan stops there even when nothing was counted.
                If contador >= itemCount Then Exit For

            Next

            If contador >= itemCount Then Exit For

        Next


        ' The total covers only the folders counted before the limit stopped the scan.
        linhas.Add(String.Format("## TOTAL LIBERADO : {0} MB", mbTotais.ToString("00.00")))

        Return linhas

    End Function

    ''' <summary>
    ''' Walks the same structure as ValidaExpurgo with the same path building, filters and itemCount
    ''' limit. Instead of measuring, it deletes each orphaned process or item folder through
    ''' Library.Folders.Delete and logs it. Running ValidaExpurgo first with the same itemCount
    ''' should list the same folders, as long as nothing changes in between.
    ''' </summary>
    Public Function ExecutaExpurgo(itemCount As Integer) As List(Of String)

        Dim linhas As New List(Of String)
        Dim appDataPath As String
        Dim contador As Integer = 0

        linhas.Add("####    EXECUCAO DO EXPURGO    ####")

        For Each portalInfo As DrataVia.ValdaRex.ValueObjects.Portal In DrataVia.ValdaRex.Management.Portal.List(Nothing, Nothing)
            For Each areaInfo As DrataVia.ValdaRex.ValueObjects.Area In DrataVia.ValdaRex.Management.Area.List(Nothing, Nothing, portalInfo.Id)

                linhas.Add(String.Format("# SUBPORTAL: {0} - AREA: {1}", portalInfo.Name, areaInfo.Name))

                appDataPath = String.Format("{0}{1}\{2}\", DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.AppDataPhysical, portalInfo.Folder, areaInfo.Folder).Replace("/", "\").Replace(" ", "")
                appDataPath = appDataPath.Substring(0, 5) & appDataPath.Substring(5).Replace("\\", "\").Replace("\\", "\")

                linhas.Add(String.Format("# APPDATAPATH : {0}", appDataPath))

                If IO.Directory.Exists(String.Format("{0}Workflow\", appDataPath)) Then

                    '' Verificar todas as pastas de processos
                    For Each dirName As String In Directory.EnumerateDirectories(String.Format("{0}Workflow\", appDataPath))

                        '' Apenas pastas de processos
                        If dirName.Contains("_") AndAlso IsNumeric(dirName.Substring(dirName.LastIndexOf("_") + 1)) Then

                            '' Se o processo não existir a pasta inteira pode ser removida
                            Dim processoInfo As WFWorkflow.Objects.Processo = WFWorkflow.Services.Processo.GetInfo(dirName.Substring(dirName.LastIndexOf("_") + 1))
                            If (processoInfo Is Nothing) OrElse (processoInfo.Id = 0) Then
                                ' The whole process folder is deleted, including any item
                                ' subfolders, because the process itself no longer exists.
                                Library.Folders.Delete(dirName, Nothing)
                                linhas.Add(String.Format("# PASTA REMOVIDA : {0}", dirName))
                                contador += 1
                                If contador >= itemCount Then Exit For
                            Else
                                linhas.Add(String.Format("# PROCESSO : {0}", processoInfo.Nome))

                                '' Apenas pastas de itens
                                For Each itemName As String In Directory.EnumerateDirectories(dirName)
                                    If itemName.Contains("_") AndAlso IsNumeric(itemName.Substring(itemName.LastIndexOf("_") + 1)) Then

                                        '' Item Não existe podem remover pasta
                                        Dim oItem As WFWorkflow.Objects.Interfaces.IWItemWorkflow
                                        oItem = WFWorkflow.Services.ItemWorkflow.GetInfo(itemName.Substring(itemName.LastIndexOf("_") + 1), New List(Of String))
                                        If (oItem Is Nothing) OrElse (oItem.Id = 0) Then
                                            ' Only the item's folder is removed, and the process
                                            ' folder and its other items remain.
                                            Library.Folders.Delete(itemName, Nothing)
                                            linhas.Add(String.Format("# PASTA REMOVIDA : {0}", itemName))
                                            contador += 1

                                        End If
                                        If contador >= itemCount Then Exit For
                                    End If
                                Next

                                If contador >= itemCount Then Exit For

                            End If

                        End If

                    Next

                End If

                If contador >= itemCount Then Exit For

            Next

            If contador >= itemCount Then Exit For

        Next

        ' The count includes both removed process folders and removed item folders.
        linhas.Add(String.Format("## PASTAS REMOVIDAS: {0}", contador))

        Return linhas
    End Function

#End Region


End Class
