' Lists workflow items for a control panel in a Telerik RadGrid and runs bulk delete, finish,
' detach and attach actions on the selected rows. The host WFPainel, four parents up, supplies
' list fields, page size, feature flags and list refresh. CarregarLista or the public BindList set
' the process, step, SLA, user, item and search filters, which the private BindList passes to
' Services.Listagens.PainelControle. Those filters, the sort field and the back-navigation
' referrer live in auto-properties that SaveViewState and LoadViewState carry across postbacks
' inside one serializable object. Client script from AddScripts asks for confirmation and writes
' markers into PostBackHidden; a REFRESH marker makes Page_Load drop the listing cache and ask the
' host to reload.
Imports DrataVia.AccessManagement
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.ValdaRex.ValueObjects.Modules
Imports DrataVia.WFWorkflow.Domain
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects.Listagem
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Services.Configuration

Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.UI
#Region " Imports "

Imports System.Collections.Generic
Imports System.Text
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI

#End Region

''' <summary>
''' User control nested inside a WFPainel. Between requests it keeps only its child controls' state,
''' the properties that SaveViewState packs and the MaximumRows view-state entry.
''' </summary>
Public Class WFPainelItems
    Inherits System.Web.UI.UserControl

    Protected WithEvents navigation As Global.System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents btnGoBack As Global.System.Web.UI.WebControls.Button
    Protected WithEvents lblFilterDescription As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Holds "refresh" after a priority change; BindList and every bound row empty it again, and an
    ''' empty value is what lets BindList run a full reload.
    ''' </summary>
    Protected WithEvents PriorityRefresh As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents grdListagem As Global.Telerik.Web.UI.RadGrid
    Protected WithEvents PostBackHidden As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents listReassign As Global.System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents lblattribuser As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Supplies the user id and display text that the ATTACH command assigns to each selected step
    ''' entry.
    ''' </summary>
    Protected WithEvents attribUser As Global.DrataVia.ServerControls.UserPicker
    Protected WithEvents btnatribuir As Global.System.Web.UI.WebControls.Button
    Protected WithEvents phActions As Global.System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents btndelitems As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnfinishitems As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btndetach As Global.System.Web.UI.WebControls.Button
    Protected WithEvents myTooltipManager As Global.Telerik.Web.UI.RadToolTipManager

#Region "Propriedades"
    ''' <summary>
    ''' Climbs exactly four levels up the control tree to the hosting panel. CType throws
    ''' InvalidCastException if that ancestor is not a WFPainel, so changing the markup nesting
    ''' breaks every member that reads panel settings.
    ''' </summary>
    Private ReadOnly Property PanelControl As WFPainel
        Get
            Return CType(Parent.Parent.Parent.Parent, WFPainel)
        End Get
    End Property

    ''' <summary>
    ''' Serializable snapshot written to view state by SaveViewState; BaseState wraps the control's
    ''' own base view state so both travel as one object. A new filter property must be added here
    ''' and to both SaveViewState and LoadViewState, or it resets on every postback.
    ''' </summary>
    <Serializable()> _
    Private Class ControlPanelState
        Public Property BaseState As Object
        Public Property CurrentProcess As Integer
        Public Property CurrentProcessSLA As Integer
        Public Property CurrentStep As Integer
        Public Property CurrentStepSLA As Integer
        Public Property CurrentUser As Integer
        Public Property CurrentSearch As String
        Public Property CurrentItem As Integer
        Public Property Referrer As String
        Public Property TipoUser As ExibirListaEventArgs.UserType
        Public Property Initialized As Boolean
        Public Property SortField As String
    End Class

    ''' <summary>
    ''' The filter values below are plain auto-properties that persist only because SaveViewState
    ''' copies them. A negative CurrentProcess means the process whose id is its absolute value,
    ''' listed with the step columns hidden and a different filter text.
    ''' </summary>
    Private Property CurrentProcess As Integer

    Private Property CurrentStep As Integer

    Private Property CurrentUser As Integer

    Private Property CurrentProcessSLA As Integer

    Private Property CurrentStepSLA As Integer

    Private Property CurrentSearch As String

    Private Property CurrentItem As Integer

    Private Property Referrer As String

    Private Property SortField As String

    ''' <summary>
    ''' Stays NotSet until CarregarLista assigns a user type.
    ''' </summary>
    Private Property TipoUser As ExibirListaEventArgs.UserType = ExibirListaEventArgs.UserType.NotSet

    ''' <summary>
    ''' Makes LoadLabels run once; it is saved in view state so later postbacks skip relabelling,
    ''' and CarregarLista also sets it to True.
    ''' </summary>
    Private Property Initialized As Boolean = False
#End Region

    ''' <summary>
    ''' Restores the filter properties before handing the nested base state to MyBase. If savedState
    ''' is not a ControlPanelState, for example Nothing, it is passed on unchanged and the
    ''' properties keep their defaults.
    ''' </summary>
    Protected Overrides Sub LoadViewState(ByVal savedState As Object)

        Dim nestedState As Object = savedState

        Dim panelState As ControlPanelState = TryCast(savedState, ControlPanelState)

        If (Not panelState Is Nothing) Then

            nestedState = panelState.BaseState

            Me.CurrentProcess = panelState.CurrentProcess

            Me.CurrentStep = panelState.CurrentStep

            Me.CurrentUser = panelState.CurrentUser

            Me.CurrentProcessSLA = panelState.CurrentProcessSLA

            Me.CurrentStepSLA = panelState.CurrentStepSLA

            Me.CurrentSearch = panelState.CurrentSearch

            Me.CurrentItem = panelState.CurrentItem

            Me.Referrer = panelState.Referrer

            Me.TipoUser = panelState.TipoUser

            Me.Initialized = panelState.Initialized

            Me.SortField = panelState.SortField

        End If

        ' The base class receives only what SaveViewState stored as BaseState, never the wrapper
        ' object.
        MyBase.LoadViewState(nestedState)
    End Sub

    ''' <summary>
    ''' Builds a new wrapper on every save, even when the base state is Nothing, so LoadViewState
    ''' finds the filters on the next postback.
    ''' </summary>
    Protected Overrides Function SaveViewState() As Object
        Dim panelState As New ControlPanelState

            panelState.BaseState = MyBase.SaveViewState()
            panelState.CurrentProcess = Me.CurrentProcess
            panelState.CurrentStep = Me.CurrentStep
            panelState.CurrentUser = Me.CurrentUser
            panelState.CurrentProcessSLA = Me.CurrentProcessSLA
            panelState.CurrentStepSLA = Me.CurrentStepSLA
            panelState.CurrentSearch = Me.CurrentSearch
            panelState.CurrentItem = Me.CurrentItem
            panelState.Referrer = Referrer
            panelState.TipoUser = Me.TipoUser
            panelState.Initialized = Me.Initialized
            panelState.SortField = Me.SortField

        Return panelState
    End Function

#Region "Eventos"
    ''' <summary>
    ''' Raised by btnGoBack_Click so the host can switch back to the summary or to the process view;
    ''' ExibirSumario is raised with an ExibirProcessoEventArgs instance passed as plain EventArgs.
    ''' </summary>
    Friend Event ExibirSumario As EventHandler
    Friend Event ExibirProcesso As EventHandler(Of ExibirProcessoEventArgs)
#End Region
#Region " Events "

    ''' <summary>
    ''' Labels are set only on the first request. Scripts are registered on every request because
    ''' page script registrations do not carry over between postbacks.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Me.IsPostBack Then
            LoadLabels()
        End If

        AddScripts()

        ' The RefreshGrid script writes REFRESH plus a millisecond timestamp before posting back,
        ' so only the prefix is tested. The DELETEITEMS, FINISHITEMS, DETACHITEMS and ATTACHITEMS
        ' markers from the confirm functions never trigger a refresh here.
        If PostBackHidden.Value.StartsWith("REFRESH") Then
            RefreshControl()
        End If
    End Sub

#End Region

#Region "Métodos"

    ''' <summary>
    ''' Public hook for the host to show the navigation placeholder.
    ''' </summary>
    Public Sub PageLoad()
        Me.navigation.Visible = True
    End Sub

    ''' <summary>
    ''' Builds the client functions used by the action buttons and the grid. The two nested
    ''' conditions pass only when PanelControl.ShowTiles equals whether this control's ClientID
    ''' contains "tiles" in any letter case. With tiles on, an instance whose ClientID is
    ''' "ctlTilesList" registers and a plain one does not; with tiles off, the reverse happens.
    ''' </summary>
    Private Sub AddScripts()
        If PanelControl.ShowTiles OrElse Not Me.ClientID.ToLower().Contains("tiles") Then
            If Not PanelControl.ShowTiles OrElse Me.ClientID.ToLower().Contains("tiles") Then
                Dim scriptBuild As New StringBuilder()

                'Delete items confirmation
                scriptBuild.AppendLine("function confirmDeleteItems() {")
                ' Each confirm function first checks the grid's client-side selection. With rows
                ' selected it stores a marker in PostBackHidden and returns the confirm answer, so
                ' a false answer cancels the button postback; with no rows it shows an alert and
                ' returns false.
                scriptBuild.AppendFormat("    if ($find(""{0}"").get_masterTableView().get_selectedItems().length > 0)", grdListagem.ClientID)
                scriptBuild.AppendLine("{")
                scriptBuild.AppendFormat("        var hiddenField = $get('{0}'); ", PostBackHidden.ClientID)
                scriptBuild.AppendLine()
                scriptBuild.AppendLine("        if (hiddenField) {hiddenField.value = 'DELETEITEMS';}")
                ' Glossary texts are placed inside single-quoted JavaScript strings as they are,
                ' so entries used here must not contain an apostrophe or a line break.
                scriptBuild.AppendFormat("        return confirm('{0}')", String.Format(Globalization.Glossary.GetText("msgsuremp"), Services.MngGlossary.GetText("items").ToLower))
                scriptBuild.AppendLine()
                scriptBuild.AppendLine("    } else {")
                scriptBuild.AppendFormat("        alert('{0}');", Services.MngGlossary.GetText("selectitem"))
                scriptBuild.AppendLine("        return false;")
                scriptBuild.AppendLine("    }")
                scriptBuild.AppendLine("}")

                scriptBuild.AppendLine("function confirmFinishItems() {")
                scriptBuild.AppendFormat("    if ($find(""{0}"").get_masterTableView().get_selectedItems().length > 0)", grdListagem.ClientID)
                scriptBuild.AppendLine("{")
                scriptBuild.AppendFormat("        var hiddenField = $get('{0}'); ", PostBackHidden.ClientID)
                scriptBuild.AppendLine()
                scriptBuild.AppendLine("        if (hiddenField) {hiddenField.value = 'FINISHITEMS';}")
                scriptBuild.AppendFormat("        return confirm('{0}')", Services.MngGlossary.GetText("msgfinish"))
                scriptBuild.AppendLine()
                scriptBuild.AppendLine("    } else {")
                scriptBuild.AppendFormat("        alert('{0}');", Services.MngGlossary.GetText("selectitem"))
                scriptBuild.AppendLine("        return false;")
                scriptBuild.AppendLine("    }")
                scriptBuild.AppendLine("}")

                scriptBuild.AppendLine("function confirmDetachItems() {")
                scriptBuild.AppendFormat("    if ($find(""{0}"").get_masterTableView().get_selectedItems().length > 0)", grdListagem.ClientID)
                scriptBuild.AppendLine("{")
                scriptBuild.AppendFormat("        var hiddenField = $get('{0}'); ", PostBackHidden.ClientID)
                scriptBuild.AppendLine()
                scriptBuild.AppendLine("        if (hiddenField) {hiddenField.value = 'DETACHITEMS';}")
                scriptBuild.AppendFormat("        return confirm('{0}')", Services.MngGlossary.GetText("msgdetach"))
                scriptBuild.AppendLine()
                scriptBuild.AppendLine("    } else {")
                scriptBuild.AppendFormat("        alert('{0}');", Services.MngGlossary.GetText("selectitem"))
                scriptBuild.AppendLine("        return false;")
                scriptBuild.AppendLine("    }")
                scriptBuild.AppendLine("}")

                scriptBuild.AppendLine("function confirmAttachItems() {")
                scriptBuild.AppendFormat("    if ($find(""{0}"").get_masterTableView().get_selectedItems().length > 0)", grdListagem.ClientID)
                scriptBuild.AppendLine("{")
                scriptBuild.AppendFormat("        var hiddenField = $get('{0}'); ", PostBackHidden.ClientID)
                scriptBuild.AppendLine()
                scriptBuild.AppendLine("        if (hiddenField) {hiddenField.value = 'ATTACHITEMS';}")
                scriptBuild.AppendFormat("        return confirm('{0}')", Services.MngGlossary.GetText("confirmattr"))
                scriptBuild.AppendLine()
                scriptBuild.AppendLine("    } else {")
                scriptBuild.AppendFormat("        alert('{0}');", Services.MngGlossary.GetText("selectitem"))
                scriptBuild.AppendLine("        return false;")
                scriptBuild.AppendLine("    }")
                scriptBuild.AppendLine("}")

                ' The function name carries the panel ID so several panels on one page each get
                ' their own refresh entry point; the timestamp makes the hidden value differ on
                ' every call.
                scriptBuild.AppendFormat("function RefreshGrid{0}() {{", PanelControl.ID)
                scriptBuild.AppendLine("")
                scriptBuild.AppendFormat(" var hiddenFieldID = '{0}';", PostBackHidden.ClientID)
                scriptBuild.AppendLine(" var hiddenField = $get(hiddenFieldID); ")
                scriptBuild.AppendLine(" if (hiddenField) {hiddenField.value ='REFRESH'+(new Date()).getTime();__doPostBack(hiddenFieldID,'');}}")

                ' The selectedIndexes array is suffixed with this control's ID. includeSelection
                ' starts at 0, and while it is 0 each selecting event empties the array and
                ' records only the clicked row index. With 1 it re-selects the stored rows and
                ' cancels the default selection when the click did not come from a checkbox input,
                ' then collects the indexes of all selected rows.
                scriptBuild.AppendLine("var includeSelection = 0;")
                scriptBuild.AppendFormat("var selectedIndexes{0} = [];", Me.ID)
                scriptBuild.AppendLine()
                scriptBuild.AppendFormat("function RowSelecting{0}(sender, eventArgs) {{", Me.ID)
                scriptBuild.AppendLine()
                scriptBuild.AppendLine("	if (includeSelection == 1) {")
                scriptBuild.AppendLine("		includeSelection = 0;")
                scriptBuild.AppendLine("		var e = eventArgs.get_domEvent();")
                scriptBuild.AppendLine("		var targetElement = e.srcElement || e.target;")
                scriptBuild.AppendLine("		var MasterTable = sender.get_masterTableView()")
                scriptBuild.AppendLine("		if (targetElement.tagName.toLowerCase() != ""input"" && (!targetElement.type || targetElement.type.toLowerCase() != ""checkbox"")){")
                scriptBuild.AppendFormat("			selectedIndexes{0}.push(eventArgs._itemIndexHierarchical);", Me.ID)
                scriptBuild.AppendLine()
                scriptBuild.AppendFormat("			var selIndexList = selectedIndexes{0};", Me.ID)
                scriptBuild.AppendLine()
                scriptBuild.AppendLine("			eventArgs.set_cancel(true);")
                scriptBuild.AppendLine("			for (var i = 0; i < selIndexList.length; i++) {")
                scriptBuild.AppendLine("				var row = MasterTable.get_dataItems()[selIndexList[i]];")
                scriptBuild.AppendLine("				row.set_selected(true);")
                scriptBuild.AppendFormat("		        selectedIndexes{0} = [];", Me.ID)
                scriptBuild.AppendLine()
                scriptBuild.AppendLine("			}")
                scriptBuild.AppendLine("		}")
                scriptBuild.AppendLine("		var selectedRows = MasterTable.get_selectedItems();")
                scriptBuild.AppendLine("		for (var i = 0; i < selectedRows.length; i++) {")
                scriptBuild.AppendLine("			var itemIndex = selectedRows[i]._itemIndexHierarchical;")
                scriptBuild.AppendFormat("			selectedIndexes{0}.push(itemIndex);", Me.ID)
                scriptBuild.AppendLine()
                scriptBuild.AppendLine("		}")
                scriptBuild.AppendLine("	} else {")
                scriptBuild.AppendFormat("		selectedIndexes{0} = [];", Me.ID)
                scriptBuild.AppendLine()
                scriptBuild.AppendLine("	}")
                scriptBuild.AppendFormat("	selectedIndexes{0}.push(eventArgs._itemIndexHierarchical);", Me.ID)
                scriptBuild.AppendLine()
                scriptBuild.AppendLine("}")
                ' Hooks the generated function into the grid under the same ID-suffixed name used
                ' in the script.
                grdListagem.ClientSettings.ClientEvents.OnRowSelecting = String.Format("RowSelecting{0}", Me.ID)

                ' The key includes the panel ID, and ClientScriptManager ignores a second
                ' registration with the same type and key, so each panel's block is emitted once
                ' per request.
                Page.ClientScript.RegisterClientScriptBlock(Me.Page.GetType(), String.Format("WFPainelItemsScript{0}", PanelControl.ID), scriptBuild.ToString, True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets button texts, click confirmations and grid header captions from the glossary, once,
    ''' guarded by Initialized. Every unique name looked up here must exist as a column in the grid
    ''' markup, because FindByUniqueName is used without the Safe variant.
    ''' </summary>
    Private Sub LoadLabels()
        If Not Me.Initialized Then
            Me.Initialized = True
            Me.btndelitems.Text = Services.MngGlossary.GetText("delete")
            Me.btndelitems.Attributes.Add("onclick", "return confirmDeleteItems();")

            Me.btnfinishitems.Text = Services.MngGlossary.GetText("finishitems")
            Me.btnfinishitems.Attributes.Add("onclick", "return confirmFinishItems();")

            Me.btndetach.Text = Services.MngGlossary.GetText("detach")
            Me.btndetach.Attributes.Add("onclick", "return confirmDetachItems();")

            grdListagem.Columns.FindByUniqueName("ITEMID").HeaderText = Services.MngGlossary.GetText("id")
            grdListagem.Columns.FindByUniqueName("NOMEITEM").HeaderText = Services.MngGlossary.GetText("itemname")

            grdListagem.Columns.FindByUniqueName("ETAPA").HeaderText = Services.MngGlossary.GetText("wfstep")
            grdListagem.Columns.FindByUniqueName("SUBPROCESSNAME").HeaderText = Services.MngGlossary.GetText("subprocess")

            grdListagem.Columns.FindByUniqueName("STATUS").HeaderText = Services.MngGlossary.GetText("status")
            grdListagem.Columns.FindByUniqueName("INICIO").HeaderText = Services.MngGlossary.GetText("startdate")
            grdListagem.Columns.FindByUniqueName("GERADOR").HeaderText = Services.MngGlossary.GetText("itemcreator")
            grdListagem.Columns.FindByUniqueName("INICIOETAPA").HeaderText = Services.MngGlossary.GetText("stepstart")
            grdListagem.Columns.FindByUniqueName("USUARIOVINCULADO").HeaderText = Services.MngGlossary.GetText("attacheduser")
            ' The ten item-parameter columns share the itemparam glossary entry, each passing its
            ' own number as the second argument.
            grdListagem.Columns.FindByUniqueName("ITEMPARAM1").HeaderText = Services.MngGlossary.GetText("itemparam", "1")
            grdListagem.Columns.FindByUniqueName("ITEMPARAM2").HeaderText = Services.MngGlossary.GetText("itemparam", "2")
            grdListagem.Columns.FindByUniqueName("ITEMPARAM3").HeaderText = Services.MngGlossary.GetText("itemparam", "3")
            grdListagem.Columns.FindByUniqueName("ITEMPARAM4").HeaderText = Services.MngGlossary.GetText("itemparam", "4")
            grdListagem.Columns.FindByUniqueName("ITEMPARAM5").HeaderText = Services.MngGlossary.GetText("itemparam", "5")
            grdListagem.Columns.FindByUniqueName("ITEMPARAM6").HeaderText = Services.MngGlossary.GetText("itemparam", "6")
            grdListagem.Columns.FindByUniqueName("ITEMPARAM7").HeaderText = Services.MngGlossary.GetText("itemparam", "7")
            grdListagem.Columns.FindByUniqueName("ITEMPARAM8").HeaderText = Services.MngGlossary.GetText("itemparam", "8")
            grdListagem.Columns.FindByUniqueName("ITEMPARAM9").HeaderText = Services.MngGlossary.GetText("itemparam", "9")
            grdListagem.Columns.FindByUniqueName("ITEMPARAM10").HeaderText = Services.MngGlossary.GetText("itemparam", "10")
            grdListagem.Columns.FindByUniqueName("DEADLINEETAPA").HeaderText = Services.MngGlossary.GetText("stepddline")
            grdListagem.Columns.FindByUniqueName("DEADLINEPROCESSO").HeaderText = Services.MngGlossary.GetText("processddline")

            grdListagem.Columns.FindByUniqueName("SLAETAPA").HeaderText = Services.MngGlossary.GetText("stepssla")
            grdListagem.Columns.FindByUniqueName("SLAPROCESSO").HeaderText = Services.MngGlossary.GetText("processsla")

            grdListagem.Columns.FindByUniqueName("MACROETAPA").HeaderText = Services.MngGlossary.GetText("macrostep")
            grdListagem.Columns.FindByUniqueName("PRIORIDADE").HeaderText = Services.MngGlossary.GetText("priority")

            ' Removes the " [{0}]" placeholder from the attribuser text so the label shows the
            ' sentence without a slot for a name.
            Me.lblattribuser.Text = Services.MngGlossary.GetText("attribuser").Replace(" [{0}]", String.Empty)
            Me.btnatribuir.Text = Services.MngGlossary.GetText("attach")
            Me.btnatribuir.Attributes.Add("onclick", "return confirmAttachItems();")

            ' The first column, styled "rowselector" in PreparaListagem, is shown only when the
            ' panel allows deletion or management.
            grdListagem.Columns(0).Visible = PanelControl.EnableDelete Or PanelControl.EnableManagement
            grdListagem.MasterTableView.NoMasterRecordsText = Services.MngGlossary.GetText("norecords")
        End If
    End Sub

    ''' <summary>
    ''' Chooses which grid columns show and how the grid scrolls and pages, then sets action-button
    ''' visibility from the current user's manager role on the current process. Runs before every
    ''' full reload in BindList; any exception is logged to Monitoring, and the grid keeps whatever
    ''' settings it had reached.
    ''' </summary>
    Private Sub PreparaListagem()
        Try


            grdListagem.Columns(0).ItemStyle.CssClass = "rowselector"

            Dim campos As String = Me.PanelControl.ListFields
            If String.IsNullOrWhiteSpace(campos) Then
                ' Falls back to the default value of the "listfields" metadata entry when the
                ' panel has no configured field list.
                campos = Me.PanelControl.MetadataCollection.Where(Function(m) m.PropertyName = "listfields").[Select](Function(m) m).FirstOrDefault.DefaultValue
            End If

            ' Esconde todas as colunas de dados, apenas para colunas fixas
            For i As Integer = 2 To (grdListagem.Columns.Count - 1)
                ' Columns 0 and 1 keep their visibility; every other column starts hidden and is
                ' shown again only if the configuration names it.
                grdListagem.Columns(i).Visible = False
            Next

            ' Mostra apenas as colunas da configuração
            Dim valor() As String = Split(campos, ";")
            ' For "ITEMID;STATUS;INICIO" the three matching columns become visible and get the CSS
            ' classes "itemid", "status" and "inicio". FindByUniqueNameSafe returns Nothing for a
            ' name without a column, and the IsSomething check skips it.
            For Each campo In valor
                Dim col As Telerik.Web.UI.GridColumn = grdListagem.Columns.FindByUniqueNameSafe(campo)
                If ValueHelper.IsSomething(col) Then
                    col.Visible = True
                    col.ItemStyle.CssClass = campo.ToLower ' Adiciona a classe com o nome do campo
                End If
            Next

            ' Scrolling is on only when ListHeight is positive, and that value then becomes the
            ' grid height; zero or less leaves the grid at its natural height without scrolling.
            grdListagem.ClientSettings.Scrolling.AllowScroll = False
            ' Configura controle para ser redimensionável dependendo da configuração de tamanho (no listheight)
            If PanelControl.ListHeight > 0 Then
                grdListagem.ClientSettings.Scrolling.AllowScroll = True
                grdListagem.Height = PanelControl.ListHeight
            End If

            ' A negative process id hides the step, step start, attached user, step deadline and
            ' step SLA columns, even when the configuration lists them.
            If CurrentProcess < 0 Then
                grdListagem.Columns.FindByUniqueName("ETAPA").Visible = False
                grdListagem.Columns.FindByUniqueName("INICIOETAPA").Visible = False
                grdListagem.Columns.FindByUniqueName("USUARIOVINCULADO").Visible = False

                grdListagem.Columns.FindByUniqueName("DEADLINEETAPA").Visible = False
                grdListagem.Columns.FindByUniqueName("SLAETAPA").Visible = False
            End If

            ' Clearing the sort expression means the grid offers no sorting on the attached-user
            ' and creator columns, so neither can reach SortField.
            grdListagem.Columns.FindByUniqueName("USUARIOVINCULADO").SortExpression = Nothing
            grdListagem.Columns.FindByUniqueName("GERADOR").SortExpression = Nothing
            ' Tratando exibição de Botões
            Dim IsManager As Boolean = AccessManagement.Security.IsInRoles(Services.Processo.GetInfo(Math.Abs(Me.CurrentProcess)).Gestores)
            btndelitems.Visible = IsManager
            btnfinishitems.Visible = IsManager
            btndetach.Visible = IsManager

            ' Tratando seleção de itens
            grdListagem.AllowMultiRowSelection = True

            grdListagem.PagerStyle.Mode = GridPagerMode.NumericPages
            grdListagem.PagerStyle.PagerTextFormat = Services.MngGlossary.GetText("Friendpager")

            ' These assignments replace the three above. The final visibility needs both the
            ' manager role and the matching panel flag: EnableDelete for deletion,
            ' EnableManagement for finish and detach.
            btndelitems.Visible = IsManager AndAlso PanelControl.EnableDelete
            btnfinishitems.Visible = IsManager AndAlso PanelControl.EnableManagement
            btndetach.Visible = IsManager AndAlso PanelControl.EnableManagement

            ' The priority column is forced visible with the "prioridade" class whenever the panel
            ' shows priority, whatever the configured field list says.
            If (PanelControl.ShowPriority) Then
                grdListagem.Columns.FindByUniqueName("PRIORIDADE").Visible = True
                grdListagem.Columns.FindByUniqueName("PRIORIDADE").HeaderText = Services.MngGlossary.GetText("priority")
                grdListagem.Columns.FindByUniqueName("PRIORIDADE").ItemStyle.CssClass = "prioridade"
            End If

        Catch ex As Exception
            Monitoring.Events.Raise(EventTypes.Error, "WFPainelControle.PreparaListagem", ex.Message.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Entry point for the host to apply a new filter set and reload. It leaves SortField, Referrer
    ''' and the page index untouched, and errors are logged instead of thrown.
    ''' </summary>
    Friend Sub BindList(ByVal processId As Integer, ByVal stepId As Integer, ByVal processSLAId As Integer, ByVal stepSLAId As Integer, ByVal userId As Integer, Optional ByVal ItemId As Integer = 0, Optional ByVal SearchText As String = Nothing)
        Try
            CurrentProcess = processId
            CurrentStep = stepId
            CurrentProcessSLA = processSLAId
            CurrentStepSLA = stepSLAId
            CurrentUser = userId
            CurrentSearch = SearchText
            CurrentItem = ItemId
            BindList()
        Catch ex As Exception
            Monitoring.Events.Raise(EventTypes.Error, "WFPainelControle.BindList", ex.Message.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Sets the MasterTableView page index used by the next bind.
    ''' </summary>
    Friend Sub SetCurrentPage(ByVal index As Integer)
        Me.grdListagem.MasterTableView.CurrentPageIndex = index
    End Sub

    ''' <summary>
    ''' Puts the control in its empty starting state: action and reassign panels hidden, labels and
    ''' columns prepared, and an empty list bound so the grid shows the emptyliststate text instead
    ''' of norecords.
    ''' </summary>
    Friend Sub Initialize()
        grdListagem.VirtualItemCount = 0
        phActions.Visible = False
        listReassign.Visible = False
        LoadLabels()
        PreparaListagem()

        grdListagem.DataSource = New List(Of PainelListagem)()
        grdListagem.MasterTableView.NoMasterRecordsText = Services.MngGlossary.GetText("emptyliststate")
        grdListagem.DataBind()
    End Sub

    ''' <summary>
    ''' Page size kept directly in ViewState. A value of 0 means not chosen yet, and BindList fills
    ''' it on its first full load. Once set it survives postbacks, so a later change to the panel's
    ''' ListPageSize does not reach this control.
    ''' </summary>
    Private Property MaximumRows As Integer
        Get
            If Me.ViewState("MaximumRows") Is Nothing Then
                Return 0
            Else
                Return CInt(Me.ViewState("MaximumRows"))
            End If
        End Get
        Set(value As Integer)
            Me.ViewState.Add("MaximumRows", value)
        End Set
    End Property

    ''' <summary>
    ''' Read from the settings on every access, giving 500 when the setting is absent.
    ''' </summary>
    Private ReadOnly Property MaxListSize As Integer
        Get
            MaxListSize = Library.Settings.GetSetting(Of Integer)("WF.Lorvavex.MaxControlPanelListSize", 500)
        End Get
    End Property

    ''' <summary>
    ''' Loads the list for the current filters. The full reload runs only when PriorityRefresh is
    ''' empty; when it holds a value, as ddlPrioridade_Changed leaves it, this call only clears the
    ''' field and the listing cache. On any failure the grid is rebound empty with the errlistload
    ''' text.
    ''' </summary>
    Private Sub BindList()
        Try
            If Me.PriorityRefresh.Value?.Equals("") OrElse False Then
                'Caso seja um refresh vindo de uma ação de mudança de prioridade, 
                'não recarrega toda a grid. 
                'Apenas a própria grid realiza um postback sem necessidade 
                'de carregar novamente todos os dados para exibição
                'Recarrega a listagem de acordo com os filtros selecionados

                'Prepara as colunas que estão visíveis
                PreparaListagem()
                grdListagem.DataSource = Nothing

                Dim counter As Integer = 0

                ' ItemDataBound adds a tooltip target for each unattached row, so the targets are
                ' cleared first to keep them from piling up across binds.
                Me.myTooltipManager.TargetControls.Clear()

                ' Example: ListPageSize 25 gives 25 rows per page; a ListPageSize of 1 or less
                ' falls back to MaxListSize, which is 500 by default.
                If MaximumRows() = 0 Then
                    If PanelControl.ListPageSize > 1 Then
                        MaximumRows() = PanelControl.ListPageSize
                    Else
                        MaximumRows() = MaxListSize
                    End If
                End If

                ' Paging starts off and is switched on only by SetListCounter, when the result is
                ' larger than one page.
                grdListagem.AllowPaging = False ' Voltar a paginação padrão por enquanto.
                grdListagem.AllowCustomPaging = False
                grdListagem.PageSize = MaximumRows
                grdListagem.VirtualItemCount = 0
                Dim lista As IEnumerable(Of PainelListagem)

                ' Se tiver filtrando por algum item, talvez seja melhor entrar em cache, mas somente se tiver filtrando pelo último fluxo, talvez fique pior o desempenho 
                If String.IsNullOrWhiteSpace(CurrentSearch) AndAlso CurrentItem = 0 AndAlso (MaximumRows() > 0) Then
                    ' Conta a quantidade de elementos por questão de performance        
                    Dim count As Integer = Services.Listagens.PainelControle.CountItens(CurrentProcess, CurrentStep, CurrentStepSLA, CurrentProcessSLA, CurrentUser)

                    ' e somente se o número de linhas for maior que o valor definido, ai faz a paginação
                    If count > MaximumRows() Then
                        ' Custom paging with the total as VirtualItemCount: 120 items at 25 per
                        ' page give five pager pages, while only one page of rows is fetched.
                        SetListCounter(count)
                    End If

                    ' Atenção, esta é a contagem de fato. O != acima foi considerado a título de performance
                    counter = MaximumRows() * grdListagem.CurrentPageIndex
                    ' Server-side paging path, taken with no search text and no item filter. The
                    ' service receives the page size and the offset, so 25 rows at page index 2
                    ' ask for 25 rows after the first 50. When the count fits on one page, paging
                    ' stays off and the offset comes from the current index, normally 0.
                    lista = Services.Listagens.PainelControle.ListItens(CurrentSearch, CurrentProcess, CurrentStep, CurrentStepSLA, CurrentProcessSLA, CurrentUser, CurrentItem, MaximumRows, counter, SortField)
                Else
                    ' Configura a query para trazer o máximo de itens permitidos (grdListagem.PageSize)
                    lista = Services.Listagens.PainelControle.ListItens(CurrentSearch, CurrentProcess, CurrentStep, CurrentStepSLA, CurrentProcessSLA, CurrentUser, CurrentItem, 0, 0, SortField)

                    ' Não verifica mais se ^recebeu o número máximo de linhas^, será assumido sempre que terá mais linhas

                    ' Se retornou algum dado aciona o paginador
                    If lista?.Any Then

                        ' Inicia o paginador
                        If lista.Count > MaximumRows Then
                            ' Search or single-item path: the whole result is fetched with 0, 0
                            ' and paged in memory, and the pager is enabled with the in-memory
                            ' total only if the result is larger than one page.
                            SetListCounter(lista.Count())
                        End If

                        ' Example with 60 results at 25 per page: index 2 skips 50 and takes the
                        ' last 10. Index 3 would skip 75, past the end, so the else branch shows
                        ' the first 25 and resets the index to 0.
                        counter = MaximumRows * grdListagem.CurrentPageIndex

                        If lista.Count > counter Then 'CurrentPage * "PageSize" ou MaximumRows
                            lista = lista.Skip(counter) _
                                         .Take(MaximumRows)
                        Else
                            ' Preveniu resultados inesperados, ai já que não tinha linha, retorna todos os ítens
                            lista = lista.Take(MaximumRows())
                            grdListagem.CurrentPageIndex = 0
                        End If
                    End If
                End If

                ' Restores the norecords text, replacing emptyliststate from Initialize or
                ' errlistload from an earlier failure.
                grdListagem.MasterTableView.NoMasterRecordsText = Services.MngGlossary.GetText("norecords")
                grdListagem.DataSource = lista
                grdListagem.DataBind()

                'Ajusta a ordem das colunas, para as colunas a partir da 4a 
                AjustaOrdem()

                ' Bulk actions appear only when rows came back; reassignment also needs both
                ' EnableListReassign and EnableManagement.
                phActions.Visible = Not lista Is Nothing AndAlso lista.Any

                listReassign.Visible = Not lista Is Nothing AndAlso lista.Any AndAlso PanelControl.EnableListReassign AndAlso PanelControl.EnableManagement
            Else
                ' Priority-change path: the grid is not reloaded, the marker is reset so the next
                ' call reloads in full, and the cached listing is dropped so that reload shows the
                ' new priority.
                PriorityRefresh.Value = ""
                Services.Listagens.PainelControle.ClearCache()
            End If
        Catch ex As Exception
            Monitoring.Events.Raise(EventTypes.Error, "WFPainelControle.BindList", ex.Message.ToString)
            ' Binding Nothing replaces any rows left from the previous load, so only the
            ' errlistload text remains.
            grdListagem.DataSource = Nothing
            grdListagem.MasterTableView.NoMasterRecordsText = Services.MngGlossary.GetText("errlistload")
            grdListagem.DataBind()
        End Try
    End Sub

    ''' <summary>
    ''' Switches the grid to custom paging: the grid holds one page of rows, while VirtualItemCount
    ''' tells the pager how many rows exist overall.
    ''' </summary>
    Private Sub SetListCounter(itemCount As Integer)
        grdListagem.AllowPaging = True
        grdListagem.AllowCustomPaging = True
        grdListagem.PageSize = MaximumRows()
        grdListagem.VirtualItemCount = itemCount
    End Sub

    ''' <summary>
    ''' Builds a CSS rgba string at 20% opacity, so #FF0000 becomes "RGBA(255,0,0,.2)". The alpha is
    ''' fixed, and the colour's own alpha is ignored.
    ''' </summary>
    Private Function RGBAConverter(c As System.Drawing.Color) As String
        Return "RGBA(" & c.R.ToString() & "," & c.G.ToString() & "," & c.B.ToString() & ",.2)"
    End Function

    ''' <summary>
    ''' Fills each data row with the SLA badges, the encrypted ids the bulk commands read back, the
    ''' popup link, the attached-user text and tooltip, and the priority dropdown. Header, footer
    ''' and pager items are skipped.
    ''' </summary>
    Private Sub grdListagem_ItemDataBound(ByVal sender As Object, ByVal e As Telerik.Web.UI.GridItemEventArgs) Handles grdListagem.ItemDataBound
        If TypeOf e.Item Is GridDataItem AndAlso Not e.Item.DataItem Is Nothing Then
            Dim info As PainelListagem = DirectCast(e.Item.DataItem, PainelListagem)
            Dim labelSLA As Label = CType(e.Item.FindControl("lblNomeSLAProc"), Label)
            If Not labelSLA Is Nothing Then
                Dim panelSLA As Panel = CType(e.Item.FindControl("pnlSLAProcesso"), Panel)
                labelSLA.Text = info.ItemSLAName

                ' The text colour comes from GetContrastColor, and the colour and its 20% tint are
                ' exposed as the CSS variables --sla-color and --sla-bg. ColorTranslator.FromHtml
                ' needs ItemSLAColor in an HTML colour form such as "#00A000".
                panelSLA.Attributes.Add("style", $"width:100%;height:100%;text-align:center;color:{PanelControl.GetContrastColor(info.ItemSLAColor)};background-color:{info.ItemSLAColor};--sla-color: {info.ItemSLAColor};--sla-bg:{RGBAConverter(System.Drawing.ColorTranslator.FromHtml(info.ItemSLAColor))};")
                CType(panelSLA.Parent, Telerik.Web.UI.GridTableCell).Height = 1
            End If

            Dim labelSLAEtapa As Label = CType(e.Item.FindControl("lblNomeSLAEtapa"), Label)
            If Not labelSLAEtapa Is Nothing Then
                labelSLAEtapa.Text = info.EtapaItemSLAName
                Dim panelSLAEtapa As Panel = CType(e.Item.FindControl("pnlSLAEtapa"), Panel)
                ' Same badge styling for the step SLA, using the step entry's SLA name and colour.
                panelSLAEtapa.Attributes.Add("style", $"width:100%;height:100%;text-align:center;color:{PanelControl.GetContrastColor(info.EtapaItemSLAColor)};background-color:{info.EtapaItemSLAColor};--sla-color: {info.EtapaItemSLAColor};--sla-bg:{RGBAConverter(System.Drawing.ColorTranslator.FromHtml(info.EtapaItemSLAColor))};")
                CType(panelSLAEtapa.Parent, Telerik.Web.UI.GridTableCell).Height = 1
            End If

            ' Clicking a row stores the encrypted item id in the page's MySelectedItem script
            ' variable.
            e.Item.Attributes.Add("onclick", "javascript:MySelectedItem = '" & Encryption.EncNumber(info.ItemId) & "';")
            Dim isAdmin As Boolean = False
            ' isAdmin means the user holds one of the item's process-manager roles and the panel
            ' enables management. Only then are the hidden ids filled that ExecCommand relies on.
            If AccessManagement.Security.IsInRoles(info.ProcessManagers) AndAlso PanelControl.EnableManagement Then
                isAdmin = True
                Dim hidden As HiddenField = CType(e.Item.FindControl("hiddenitemid"), HiddenField)
                If Not hidden Is Nothing Then
                    ' DEL_ marks a row that every bulk command may act on; ExecCommand strips the
                    ' prefix before decrypting.
                    hidden.Value = "DEL_" & Encryption.EncNumber(info.ItemWorkflowId)
                End If
                ' With DenyProtectedDelete enabled, a read-only item gets CLOSE_ instead, which
                ' ExecCommand accepts for finish, detach and attach but not for delete.
                If info.ReadOnly AndAlso Library.Settings.GetSetting(Of Boolean)("WFWorkflow.DenyProtectedDelete", False) Then
                    hidden.Value = "CLOSE_" & Encryption.EncNumber(info.ItemWorkflowId)
                End If

                ' Step entry id that ExecCommand reads for the ATTACH command.
                Dim hiddenetiid As HiddenField = CType(e.Item.FindControl("hiddenetiid"), HiddenField)
                If Not hiddenetiid Is Nothing Then
                    hiddenetiid.Value = "ETI_" & Encryption.EncNumber(info.EtapaItemId)
                End If
            Else
                ' For non-admin rows the first control in the third cell is hidden.
                CType(e.Item, TableRow).Cells(2).Controls(0).Visible = False
            End If

            Dim link As HyperLink = CType(e.Item.FindControl("itemLink"), HyperLink)
            If Not link Is Nothing Then
                link.Text = info.ItemName
                ' The link and the row double-click run the same LoadItemPopUp call.
                link.NavigateUrl = OpenItemCommand(info, isAdmin)
            End If
            Dim lblGerador As Label = CType(e.Item.FindControl("lblGerador"), Label)
            lblGerador.Text = info.UserOwnerName

            Dim lblResponsavel As Label = CType(e.Item.FindControl("lblResponsavel"), Label)
            If Not lblResponsavel Is Nothing Then
                ' A zero AttachedUserId shows the notattached text. When the row also has a step
                ' entry, the label becomes a tooltip target whose value is "ItemId|EtapaItemId",
                ' for example "42|7".
                If info.AttachedUserId <> 0 Then
                    lblResponsavel.Text = info.AttachedUserName
                Else
                    lblResponsavel.Text = Services.MngGlossary.GetText("notattached")
                    If info.EtapaItemId <> 0 Then
                        myTooltipManager.TargetControls.Add(lblResponsavel.ClientID, $"{info.ItemId}|{info.EtapaItemId}", True)
                    End If
                End If
            End If

            e.Item.Attributes.Add("onDblClick", OpenItemCommand(info, isAdmin))

            ' Encrypted item-process id that ddlPrioridade_Changed finds through the row to know
            ' which record to update.
            CType(e.Item.FindControl("hidItemProcessId"), System.Web.UI.WebControls.HiddenField).Value = Encryption.EncNumber(info.ItemProcessId)

            Dim ddlPrioridade As DropDownList = CType(e.Item.FindControl("ddlPrioridade"), DropDownList)
            ' The priority list is fetched and bound separately for each row, and the row's
            ' Prioridade is preselected, so it must match one of the Valor entries or ASP.NET
            ' rejects the selection.
            If PanelControl.ShowPriority Then
                ddlPrioridade.DataTextField = "Titulo"
                ddlPrioridade.DataValueField = "Valor"
                ddlPrioridade.DataSource = Services.Configuration.Prioridade.List()
                ddlPrioridade.DataBind()
                ddlPrioridade.SelectedValue = info.Prioridade
                ddlPrioridade.Visible = True
            End If

            ' Emptied on every bound row, so after a bind the field is empty and the next BindList
            ' does a full reload.
            PriorityRefresh.Value = ""
        End If

    End Sub

    ''' <summary>
    ''' Public so the dropdown markup can wire it. It finds the row through the dropdown's
    ''' NamingContainer, decrypts the row's item-process id, saves the new priority, and sets
    ''' PriorityRefresh so the next BindList skips the full grid reload.
    ''' </summary>
    Public Sub ddlPrioridade_Changed(sender As Object, e As EventArgs)
        Dim dd As DropDownList = DirectCast(sender, DropDownList)
        Dim item As IWItemProcesso = Services.ItemProcesso.GetInfo(Encryption.DecNumber(CType(CType(dd.NamingContainer, Telerik.Web.UI.GridDataItem).FindControl("hidItemProcessId"), HiddenField).Value))

        item.Prioridade = CInt(dd.SelectedValue)
        Services.ItemProcesso.Update(item)
        PriorityRefresh.Value = "refresh"

    End Sub

#End Region

    'Ajusta a ordem dos dados apresentados na grid, a partir da 4a, pois as 3 primeiras são fixas
    'Para quando grid carrega campos dinamicamente 
    Private Sub AjustaOrdem()
        ' Reorders the visible configured columns after binding. Positions start at 4 and advance
        ' only for names that match a column: for "STATUS;XYZ;INICIO", STATUS gets OrderIndex 4
        ' and INICIO 5, while XYZ uses no slot. Rebind then redraws the grid in the new order;
        ' errors are only logged.
        Try
            ' Define o order , a partir da 4ª posição
            Dim campos As String = Me.PanelControl.ListFields

            If String.IsNullOrWhiteSpace(campos) Then
                campos = Me.PanelControl.MetadataCollection.Where(Function(m) m.PropertyName = "listfields").[Select](Function(m) m).FirstOrDefault.DefaultValue
            End If

            Dim order As Integer = 4 ' Posição a partir da 4ª coluna   

            ' Mostra apenas as colunas da configuração
            Dim valor() As String = Split(campos, ";")
            For Each campo In valor
                Dim col As Telerik.Web.UI.GridColumn = grdListagem.Columns.FindByUniqueNameSafe(campo)
                If ValueHelper.IsSomething(col) Then
                    If col.OrderIndex <> order Then
                        col.OrderIndex = order
                    End If
                    order += 1
                End If
            Next
            grdListagem.Rebind()

        Catch ex As Exception
            Monitoring.Events.Raise(EventTypes.Error, "WFPainelControle.AjustaOrdem", ex.Message.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Cache of the encrypted popup configuration id. It lasts only for the current request,
    ''' because it is a plain field and is not saved in view state.
    ''' </summary>
    Private _ConfigString As String = Nothing

    ''' <summary>
    ''' Computed on first use in a request and reused for every row's popup command.
    ''' </summary>
    Private ReadOnly Property ConfigString() As String
        Get
            If String.IsNullOrWhiteSpace(_ConfigString) Then
                _ConfigString = Encryption.EncNumber(PanelControl.PopUpConfigId)
            End If
            Return _ConfigString
        End Get
    End Property

    ''' <summary>
    ''' Builds the javascript call that opens an item popup. With management enabled, an admin row
    ''' adds PROCESSMGMNT and STEPMGMNT, and a non-admin in the step-manager roles adds only
    ''' STEPMGMNT. In every other case the fragment stays empty and the third argument is ''.
    ''' </summary>
    Private Function OpenItemCommand(ByVal itemInfo As PainelListagem, ByVal isAdmin As Boolean) As String
        Dim extra As String = String.Empty
        If PanelControl.EnableManagement Then
            If isAdmin Then
                extra &= $"&PROCESSMGMNT={Encryption.EncNumber(itemInfo.ItemId)}&STEPMGMNT={Encryption.EncNumber(itemInfo.PainelId)}"
            Else
                If AccessManagement.Security.IsInRoles(itemInfo.StepManagers) Then
                    extra &= $"&STEPMGMNT={Encryption.EncNumber(itemInfo.PainelId)}"
                End If
            End If
        End If

        'OBS: Abaixo, no listener de LoadItemPopUp, está sendo passado os últimos parâmetros de acordo com a seguinte ordem.
        'Se for alterar ou reordenar aqui, lembrar de também ajustar a função LoadItemPopUp.
        Return $"javascript:LoadItemPopUp('{Encryption.EncNumber(itemInfo.ItemId)}','{Encryption.EncNumber(itemInfo.ProcessId)}', '{extra}','{ConfigString}');"

    End Function

    ''' <summary>
    ''' Each button maps to one ExecCommand name; its client confirm in onclick returned true, or
    ''' the postback would not have happened.
    ''' </summary>
    Private Sub btndelitems_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btndelitems.Click
        ExecCommand("DELETE")
    End Sub
    Private Sub btnfinishitems_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnfinishitems.Click
        ExecCommand("CLOSE")
    End Sub
    Private Sub btndetach_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btndetach.Click
        ExecCommand("DETACH")
    End Sub
    Private Sub btnatribuir_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnatribuir.Click
        ExecCommand("ATTACH")
    End Sub

    ''' <summary>
    ''' Runs one bulk command over the grid's selected rows; itemRow counts the selected rows and
    ''' counter the rows actually processed. With nothing selected it shows noItemSelected and still
    ''' clears the cache and rebinds. With rows selected but none processed it shows noitemproc and
    ''' returns without rebinding. Otherwise it clears the listing cache, rebinds this list and asks
    ''' the host to refresh its other lists.
    ''' </summary>
    Private Sub ExecCommand(commandName As String)
        Try
            Dim counter As Integer = 0
            Dim itemRow As Integer = 0
            For Each row As GridItem In Me.grdListagem.SelectedItems
                itemRow += 1
                Dim hidValue As String = DirectCast(row.FindControl("hiddenitemid"), HiddenField).Value
                ' Both prefixes are stripped before decrypting, so either form yields the
                ' item-workflow id.
                Dim itemWorkflowId As Integer = Encryption.DecNumber(hidValue.Replace("DEL_", String.Empty).Replace("CLOSE_", String.Empty))
                Dim etiValue As String = DirectCast(row.FindControl("hiddenetiid"), HiddenField).Value.Replace("ETI_", String.Empty)
                Dim etapaItemId As Integer = Encryption.DecNumber(etiValue)
                ' The prefix comes back from the browser, so the item's own processes are checked
                ' too, as the row's binding decides when it writes DEL_ or CLOSE_: management is on
                ' and the user manages the process.
                Dim permitido As Boolean = PanelControl.EnableManagement AndAlso itemWorkflowId > 0 AndAlso Services.ItemProcesso.List(itemWorkflowId).Any(Function(p) AccessManagement.Security.IsInRoles(Services.Processo.GetInfo(p.ProcessoId).Gestores))

                ' DELETE needs the DEL_ prefix, so read-only items marked CLOSE_ are skipped; the
                ' other commands accept either prefix.
                If commandName = "DELETE" Then
                    If hidValue.StartsWith("DEL_") AndAlso permitido Then
                        Services.ItemWorkflow.Delete(itemWorkflowId)
                        counter += 1
                    End If
                ElseIf commandName = "CLOSE" Then
                    If (hidValue.StartsWith("DEL_") OrElse hidValue.StartsWith("CLOSE_")) AndAlso permitido Then
                        FinalizaItem(itemWorkflowId)
                        counter += 1
                    End If
                ElseIf commandName = "DETACH" Then
                    If (hidValue.StartsWith("DEL_") OrElse hidValue.StartsWith("CLOSE_")) AndAlso permitido Then
                        DesvinculaItem(itemWorkflowId)
                        counter += 1
                    End If
                ElseIf commandName = "ATTACH" Then
                    ' ATTACH also needs a user picked in attribUser, and it works on the step
                    ' entry id instead of the item-workflow id.
                    If Not String.IsNullOrWhiteSpace(attribUser.SelectedValue) AndAlso (hidValue.StartsWith("DEL_") OrElse hidValue.StartsWith("CLOSE_")) AndAlso permitido Then
                        AtribuiItem(etapaItemId)
                        counter += 1
                    End If
                End If
            Next

            If itemRow < 1 Then
                PanelControl.DisplayMessage(Services.MngGlossary.GetText("noItemSelected"))
            ElseIf (counter < 1) Then
                PanelControl.DisplayMessage(Services.MngGlossary.GetText("noitemproc"))
                Return
            End If

            Services.Listagens.PainelControle.ClearCache()

            Me.BindList()

            PanelControl.RefreshLists()
        Catch ex As Exception
            ' On failure the trace keeps the full exception and the user sees errcmdexec. The list
            ' is still reloaded, so rows changed before the error show their new state.
            Library.Trace.Write("ExecCommand", ex.ToString)
            PanelControl.DisplayMessage(Services.MngGlossary.GetText("errcmdexec"))
            Services.Listagens.PainelControle.ClearCache()
            Me.BindList()
        End Try
    End Sub

    ''' <summary>
    ''' Calls Engine.DesvinculaItem for every step entry of every item process of the workflow item,
    ''' passing the current user's id. A workflow item with no item processes is left alone.
    ''' </summary>
    Private Sub DesvinculaItem(ByVal itemWorkflowId As Integer)
        Dim listaItemProcesso = Services.ItemProcesso.List(itemWorkflowId)

        If listaItemProcesso?.Any Then
            For Each item In listaItemProcesso
                Dim listaEtapa = Services.ItemProcesso.EtapaItem.List(item.Id)
                For i = 0 To listaEtapa.Count - 1
                    Engine _
                        .DesvinculaItem(listaEtapa(i).Id, ValdaRex.Management.Settings.CurrentUser.Id)
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Sets the step entry's attached user to the id chosen in attribUser and saves it. It then
    ''' writes a step-level history entry whose assignedstep text is formatted with the chosen
    ''' user's display text.
    ''' </summary>
    Private Sub AtribuiItem(ByVal etapaItemId As Integer)
        Dim etapaItemInfo As Objects.EtapaItem = Services.ItemProcesso.EtapaItem.GetInfo(etapaItemId)
        etapaItemInfo.UsuVinculado = CInt(attribUser.SelectedValue)
        Services.ItemProcesso.EtapaItem.Update(etapaItemInfo)
        Services.ItemWorkflow.Historico.Create(etapaItemInfo, Services.ItemProcesso.GetInfo(etapaItemInfo.ItemProcessoId), String.Format(Services.MngGlossary.GetText("assignedstep"), attribUser.SelectedItem.Text), Constantes.HistoryLogLevel.Step, Constantes.ComponenteProcesso.NaoIdentificado, 0, 0, ValdaRex.Management.Settings.CurrentUser.Id)
    End Sub

    ''' <summary>
    ''' Finishes each item process of the workflow item whose runtime type is exactly
    ''' Objects.ItemProcesso; any other IWItemProcesso implementation, derived types included, is
    ''' skipped.
    ''' </summary>
    Private Sub FinalizaItem(ByVal itemWorkflowId As Integer)
        Dim etapaItemInfo As Objects.EtapaItem = Nothing
        Dim ListaitemProcesso As IEnumerable(Of IWItemProcesso) = Services.ItemProcesso.List(itemWorkflowId)
        If ListaitemProcesso?.Any Then
            For Each item As IWItemProcesso In ListaitemProcesso.Where(Function(i) i.GetType Is GetType(Objects.ItemProcesso))
                Library.Trace.Write("FinalizaItem", $"ItemProcesso {item.Id}")
                etapaItemInfo = Nothing
                ' Recupera as etapas em execução e chama a execução do evento no portfólio de processos                
                Dim listaEtapa As IEnumerable(Of Objects.EtapaItem) = Services.ItemProcesso.EtapaItem.List(item.Id)

                ' grava localmente uma etapa item para execução
                For i = 0 To listaEtapa.Count - 1
                    ' The first step entry is kept in memory before all entries are deleted, so it
                    ' can still describe the current step to the engine after its record is gone.
                    If i = 0 Then etapaItemInfo = listaEtapa(i)
                    Services.ItemProcesso.EtapaItem.Delete(listaEtapa(i).Id)
                Next

                ' History is written and the item is marked finished and saved before the engine
                ' call. ExecParametros carries the process, the first step's configuration
                ' (Nothing when the item had no step entries) and the PainelControle component.
                Services.ItemWorkflow.Historico.Create(Nothing, item, Services.MngGlossary.GetText("adminfinish"), Constantes.HistoryLogLevel.ProcessMilestone, Constantes.ComponenteProcesso.NaoIdentificado, 0, 0, AdvancedManagement.UserInfoManager.CurrentUser.Id)
                item.Finalizado = True
                Services.ItemProcesso.Update(item)
                Dim processInfo As Objects.Processo = Services.Processo.GetInfo(item.ProcessoId)
                Dim etapaProcessoInfo As Objects.EtapaProcesso = Nothing
                If Not etapaItemInfo Is Nothing Then etapaProcessoInfo = Services.Processo.Configuration.Etapa.GetInfo(etapaItemInfo.EtapaId)
                Dim execParametros As New ExecParametros(New ItemParametro(item, etapaItemInfo, processInfo, etapaProcessoInfo), Constantes.ComponenteProcesso.PainelControle)
                Engine.FinalizaItem(execParametros)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Clearing PostBackHidden first stops later postbacks from seeing the REFRESH marker again;
    ''' the host's RefreshLists then reloads with an empty listing cache.
    ''' </summary>
    Private Sub RefreshControl()
        PostBackHidden.Value = String.Empty
        Services.Listagens.PainelControle.ClearCache()

        PanelControl.RefreshLists()
    End Sub

    ''' <summary>
    ''' Sets the filters and header text for a new listing, then loads it; the sort is always reset.
    ''' With keepFilters, only non-zero arguments replace the current filters: idProcesso 0 with
    ''' idEtapa 7 keeps the process and switches the step to 7. Without it, every filter is
    ''' replaced, zeros included, and SearchText is replaced in both cases.
    ''' </summary>
    Friend Sub CarregarLista(ByVal referrerInfo As String, ByVal idProcesso As Integer, ByVal idEtapa As Integer, ByVal idSLAEtapa As Integer, ByVal idSLAProcesso As Integer, ByVal idUser As Integer, ByVal gestorProcessoId As Integer, ByVal gestorEtapaId As Integer, ByVal seltipoUser As ExibirListaEventArgs.UserType, ByVal SearchText As String, keepFilters As Boolean)
        SortField = String.Empty
        Me.Initialized = True
        Me.Referrer = referrerInfo
        If keepFilters Then
            If idProcesso <> 0 Then
                Me.CurrentProcess = idProcesso
            End If

            If idEtapa <> 0 Then
                Me.CurrentStep = idEtapa
            End If

            If idSLAEtapa <> 0 Then
                Me.CurrentStepSLA = idSLAEtapa
            End If
            If idSLAProcesso <> 0 Then
                Me.CurrentProcessSLA = idSLAProcesso
            End If

            If idUser <> 0 Then
                Me.CurrentUser = idUser
            End If

            ' A user type whose underlying value is 0 keeps the previous one.
            If seltipoUser <> 0 Then
                TipoUser = seltipoUser
            End If

        Else
            Me.CurrentProcess = idProcesso

            Me.CurrentStep = idEtapa

            Me.CurrentStepSLA = idSLAEtapa

            Me.CurrentProcessSLA = idSLAProcesso

            Me.CurrentUser = idUser

            TipoUser = seltipoUser
        End If

        Me.CurrentSearch = SearchText
        ' A Referrer of "PROCESS" labels the back button for returning to the process; any other
        ' value, Nothing included, labels it for the summary.
        Select Case Referrer
            Case "PROCESS"
                btnGoBack.Text = Services.MngGlossary.GetText("backtoprocess")
            Case Else
                btnGoBack.Text = Services.MngGlossary.GetText("backtosum")
        End Select

        ' The back button is hidden while a search text is active.
        btnGoBack.Visible = String.IsNullOrWhiteSpace(CurrentSearch)

        Dim filteredText As New StringBuilder()
        ' Builds the active-filter description from glossary format strings, with each name
        ' wrapped in <b> tags.
        filteredText.Append(Services.MngGlossary.GetText("pnllist"))

        If Me.CurrentProcess > 0 Then
            filteredText.AppendFormat(Services.MngGlossary.GetText("pnllistproc"), String.Format("<b>{0}</b>", Services.Processo.GetInfo(Me.CurrentProcess).Nome))
        ElseIf Me.CurrentProcess < 0 Then
            ' A negative process id uses the pnllistprocst text and looks up the process by its
            ' absolute value.
            filteredText.AppendFormat(Services.MngGlossary.GetText("pnllistprocst"), String.Format("<b>{0}</b>", Services.Processo.GetInfo(-1 * Me.CurrentProcess).Nome))
        End If

        If Me.CurrentStep > 0 Then
            filteredText.AppendFormat(Services.MngGlossary.GetText("pnlliststep"), String.Format("<b>{0}</b>", Services.Processo.Configuration.Etapa.GetInfo(Me.CurrentStep).Nome))
        End If

        If Me.CurrentProcessSLA > 0 Then
            ' Both SLA filters use the pnllistslastep format; GetSLAName shows N/A for an SLA it
            ' cannot find.
            filteredText.AppendFormat(Services.MngGlossary.GetText("pnllistslastep"), String.Format("<b>{0}</b>", GetSLAName(Me.CurrentProcessSLA)))
        End If

        If Me.CurrentStepSLA > 0 Then
            filteredText.AppendFormat(Services.MngGlossary.GetText("pnllistslastep"), String.Format("<b>{0}</b>", GetSLAName(Me.CurrentStepSLA)))
        End If

        If Me.CurrentUser > 0 Then
            filteredText.AppendFormat(Services.MngGlossary.GetText("pnllistuser"), String.Format("<b>{0}</b>", Tools.GetUserName(Me.CurrentUser)))
            ' BindList below runs PreparaListagem on a full reload, and that sets
            ' btndetach.Visible again from the manager role and EnableManagement.
            btndetach.Visible = True
        End If

        Me.lblFilterDescription.Text = filteredText.ToString

        Me.BindList()
    End Sub

    ''' <summary>
    ''' Returns the SLA name, or "N/A" when the lookup returns Nothing or an SLA whose Id is 0.
    ''' </summary>
    Private Function GetSLAName(ByVal SLAId As Integer) As String
        Dim objSla = Services.Processo.Configuration.SLA.GetInfo(SLAId)

        If objSla Is Nothing OrElse objSla.Id = 0 Then
            GetSLAName = "N/A"
        Else
            GetSLAName = objSla.Nome
        End If
    End Function

    ''' <summary>
    ''' Resets sorting and tells the host where to go back to; for "PROCESS" the current process id
    ''' is passed, and it may be negative.
    ''' </summary>
    Private Sub btnGoBack_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnGoBack.Click
        SortField = String.Empty
        Select Case Referrer
            Case "PROCESS"
                RaiseEvent ExibirProcesso(Me, New ExibirProcessoEventArgs With {.ProcessoId = CurrentProcess})
                btnGoBack.Text = Services.MngGlossary.GetText("backtoprocess")
            Case Else
                RaiseEvent ExibirSumario(Me, New ExibirProcessoEventArgs)
        End Select
    End Sub

    ''' <summary>
    ''' Stores the new page index, which BindList turns into the row offset.
    ''' </summary>
    Private Sub grdListagem_PageIndexChanged(sender As Object, e As GridPageChangedEventArgs) Handles grdListagem.PageIndexChanged
        grdListagem.CurrentPageIndex = e.NewPageIndex
        BindList()

    End Sub

    ''' <summary>
    ''' Goes back to the first page and stores the sort as expression plus direction, for example
    ''' "INICIO:DESC", which BindList passes to ListItens. Any order other than Ascending, none
    ''' included, gives ":DESC".
    ''' </summary>
    Private Sub grdListagem_SortCommand(sender As Object, e As Telerik.Web.UI.GridSortCommandEventArgs) Handles grdListagem.SortCommand
        grdListagem.CurrentPageIndex = 0
        If (e.NewSortOrder = Telerik.Web.UI.GridSortOrder.Ascending) Then
            Me.SortField = e.SortExpression & ":ASC"
        Else
            Me.SortField = e.SortExpression & ":DESC"
        End If

        BindList()
    End Sub
End Class
