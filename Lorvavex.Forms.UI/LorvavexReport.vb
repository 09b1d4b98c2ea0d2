' Renders a configurable report over the records of a published form. It offers optional filter
' controls, chart controls and a RadGrid with paging, plus insert and edit (inline or pop-up),
' delete, and CSV/Excel export. The JSON report configuration comes from module metadata; it is
' cached in ViewState together with the resolved form, while field mappings and field
' configurations are cached in fields for one request. On first load the control checks the
' license, prepares its panels and builds filters, charts and grid; on postbacks it rebuilds the
' dynamic filter controls so their posted values can be read. PreRender binds whatever is visible
' but still unbound. All data reads go through GetBaseList, which builds System.Linq.Dynamic.Core
' Where clauses from the configured fixed filters and the user's filter controls, and decrypts
' sensitive fields when needed.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.Library
Imports DrataVia.AccessManagement
Imports DrataVia.ValdaRex.Controls
Imports DrataVia.Monitoring
Imports DrataVia.DataMapper
Imports System.Text
Imports System.Linq.Dynamic.Core
Imports Telerik.Web.UI
Imports Lorvavex.Forms.Engine.ServerControls
Imports Lorvavex.Forms.Engine.DataSources
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Objects
Imports Lorvavex.Forms.Structs
Imports Lorvavex.Forms.Toolbox
Imports DrataVia.Library.ContextManagement
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Globalization

Public Class LorvavexReport
    Inherits ModulesFactory
    Implements DrataVia.ValdaRex.ValueObjects.Modules.ILicensedModule

    ''' <summary>
    ''' Set FormId and Version from CurrentForm before each CRUDController call, as GetBaseList,
    ''' LoadGridList and the delete command all do.
    ''' </summary>
    Protected WithEvents fdcDataControl As FormDataController
    Protected WithEvents pnlTitle As Panel
    Protected WithEvents litTitle As Literal
    Protected WithEvents phReportScript As PlaceHolder
    Protected WithEvents pnlFilters As Panel
    Protected WithEvents phFilters As PlaceHolder
    Protected WithEvents btnsearch As Button
    Protected WithEvents pnlCharts As Panel
    Protected WithEvents phCharts As PlaceHolder
    Protected WithEvents PopUpWindows As RadWindowManager
    Protected WithEvents ReportDialog As RadWindow
    Protected WithEvents pnlGrid As Panel
    Protected WithEvents pnlAdd As Panel
    Protected WithEvents btnAdd As Button
    Protected WithEvents pnlFormEdit As Panel
    Protected WithEvents flFormEdit As FormLoader
    Protected WithEvents grdItems As RadGrid
    Protected WithEvents lnkRefresh As LinkButton
    Protected WithEvents btnExportCSV As Button
    Protected WithEvents btnExportXLS As Button

    ''' <summary>
    ''' Maps a form field alias to the data property name used in dynamic expressions and grid
    ''' DataField values. It is filled lazily by FieldsMapping and lives only for the current
    ''' request.
    ''' </summary>
    Private _FieldsMapping As Dictionary(Of String, String) = Nothing
    Private _FormFields As IEnumerable(Of Structs.ControlConfig) = Nothing
    ''' <summary>
    ''' Set by LoadGridList and LoadCharts so that PreRender binds the grid or charts only when no
    ''' earlier step in the same request already did.
    ''' </summary>
    Private ListBinded As Boolean = False
    Private ChartsBinded As Boolean = False

#Region "Properties"

    Public Overrides ReadOnly Property Interactive As Boolean
        Get
            Return True
        End Get
    End Property

#Region "Metadata"
    Public Overrides ReadOnly Property ModuleGUID As String
        Get
            Return "6573ED14-FBF3-4270-AE4F-61FC7212ACF5"
        End Get
    End Property
    Public Overrides ReadOnly Property ModuleName() As String
        Get
            ' Both parts go through GetText, so a missing glossary entry falls back to the key
            ' itself, giving "selbera | report".
            Return $"{GetText(Category)} | {GetText("report")}"
        End Get
    End Property
    Public Overrides ReadOnly Property Category() As String
        Get
            Return "selbera"
        End Get
    End Property
    Public Overrides ReadOnly Property ModuleOwner() As String
        Get
            Return "96907245-3529-4D2A-A8AC-26FA7510A0D7"
        End Get
    End Property
    Public Overrides ReadOnly Property ConfigPage() As String
        Get
            Return "LorvavexReport.aspx"
        End Get
    End Property
    Public Overrides ReadOnly Property HideMetadataEditor As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' The single text entry "zurireportconfig" holds the JSON that ModuleConfig deserializes; the
    ''' generic metadata editor is hidden and ConfigPage names the page that edits it.
    ''' </summary>
    Public Overrides ReadOnly Property MetadataCollection As List(Of DrataVia.ValdaRex.ValueObjects.Modules.Metadata)
        Get
            Dim mColl As New List(Of DrataVia.ValdaRex.ValueObjects.Modules.Metadata)
            MyBase.AddMetaData(mColl, DrataVia.ValdaRex.ValueObjects.Modules.Metadata.InputTypes.Text, "zurireportconfig", "zurireportconfig", "")
            Return mColl
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Both conditions must hold: the "UseLorvavexForms" setting (False when absent) and the
    ''' feature license. The Load handler checks only the feature license.
    ''' </summary>
    Public Function LicenseOK() As Boolean Implements DrataVia.ValdaRex.ValueObjects.Modules.ILicensedModule.LicenseOK
        If DrataVia.Library.Settings.GetSetting(Of Boolean)("Lorvavex.Forms.UseLorvavexForms", False) Then
            Return SELVILOR.License.Manager.IsFeatureLicensed("502B4428-8C02-4fcf-AC19-A0CC2505BD96")
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns the key itself when the glossary yields an empty or whitespace text. IIf evaluates
    ''' both arguments before choosing.
    ''' </summary>
    Public Overrides Function GetText(nameKey As String) As String
        Dim text = Management.MngGlossary.GetText(nameKey)
        Return IIf(String.IsNullOrWhiteSpace(text), nameKey, text)
    End Function

    ''' <summary>
    ''' Deserialized once and kept in ViewState, so postbacks reuse it instead of re-reading
    ''' metadata. Returns Nothing when the metadata is blank; nothing is cached then, so each access
    ''' reads the metadata again. LoadReport, GetBaseList, NeedsEmptyList and the grid methods read
    ''' its members directly and need it to be set.
    ''' </summary>
    Friend ReadOnly Property ModuleConfig() As ReportModuleConfig
        Get
            If ViewState("ModuleConfig") Is Nothing Then
                Dim metastr As String = GetMetaValue("zurireportconfig")
                If String.IsNullOrWhiteSpace(metastr) Then Return Nothing
                ViewState.Add("ModuleConfig", Newtonsoft.Json.JsonConvert.DeserializeObject(Of ReportModuleConfig)(metastr))
            End If
            Return ViewState("ModuleConfig")
        End Get
    End Property
    ''' <summary>
    ''' Resolves the last published version of the form named by the configuration's FormAlias. It
    ''' is stored in ViewState under "CurentForm", so postbacks keep the version resolved on the
    ''' first request.
    ''' </summary>
    Private ReadOnly Property CurrentForm() As Objects.PublishedForm
        Get
            If ViewState("CurentForm") Is Nothing Then
                If ModuleConfig Is Nothing Then Return Nothing
                Dim frm = Management.PublishedForm.GetLastPublished(ModuleConfig.FormAlias)
                ViewState.Add("CurentForm", frm)
            End If
            Return ViewState("CurentForm")
        End Get
    End Property
    ''' <summary>
    ''' Built from CurrentForm on first use in each request, then reused by filtering, sorting,
    ''' distinct values and grid columns.
    ''' </summary>
    Friend ReadOnly Property FieldsMapping() As Dictionary(Of String, String)
        Get
            If _FieldsMapping Is Nothing Then
                _FieldsMapping = Engine.Configuration.ConfigurationManager.GetKeyFieldsMapping(CurrentForm)
            End If
            Return _FieldsMapping
        End Get
    End Property
    ''' <summary>
    ''' Field configurations of CurrentForm. GetTypedValue reads their DBType and OpenInlineForm
    ''' their Identifier, both matched by alias.
    ''' </summary>
    Friend ReadOnly Property FormFields() As IEnumerable(Of Structs.ControlConfig)
        Get
            If _FormFields Is Nothing Then
                _FormFields = Engine.Configuration.ConfigurationManager.GetFieldsConfiguration(CurrentForm, False)
            End If
            Return _FormFields
        End Get
    End Property

#End Region

    Private Sub LorvavexForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' First request: check the feature license, then prepare the panels and build the report.
        If Not Page.IsPostBack Then
            If Not SELVILOR.License.Manager.IsFeatureLicensed("502B4428-8C02-4fcf-AC19-A0CC2505BD96") Then
                DrataVia.Monitoring.Events.Raise(EventTypes.Warning, "SelbeRa Container", "Client license not found for SelbeRa module", EventCodes.WFPLoad, Nothing)
                ' Hiding returns before AttachHandlers, so an unlicensed instance wires no editor
                ' events.
                HideMe()
                Return
            End If
            PrepareControl()
            ' Without a resolved form the "report not configured" title set by PrepareControl
            ' stays as the only visible content.
            If CurrentForm IsNot Nothing Then
                LoadReport()
            End If
        Else
            ' Postbacks recreate the dynamic filter controls before event handlers run. This lets
            ' search, paging and export see the posted filter values through GetBaseList. Charts
            ' are recreated later in PreRender when their panel is visible.
            LoadFilters()
        End If
        ' Handlers added with AddHandler do not survive a postback, so the inline editor's events
        ' are rewired on every load.
        AttachHandlers()
    End Sub

#Region "UI Preparation"

    ''' <summary>
    ''' Starts from a hidden state with the "not configured" title; LoadReport, LoadFilters,
    ''' LoadGrid and LoadCharts then reveal what the configuration calls for.
    ''' </summary>
    Private Sub PrepareControl()
        pnlFilters.Visible = False
        pnlCharts.Visible = False
        pnlGrid.Visible = False
        pnlAdd.Visible = False
        btnExportCSV.Visible = False
        btnExportXLS.Visible = False
        pnlTitle.Visible = True
        litTitle.Text = Management.MngGlossary.GetText("repnotcfg")
        btnAdd.Text = Management.MngGlossary.GetText("newitem")
        btnExportCSV.Text = Management.MngGlossary.GetText("expcsv")
        btnExportXLS.Text = Management.MngGlossary.GetText("expxls")
        grdItems.MasterTableView.NoMasterRecordsText = Management.MngGlossary.GetText("noitems")
        grdItems.PagerStyle.PagerTextFormat = Management.MngGlossary.GetText("pagertext")

        If ModuleConfig IsNot Nothing Then
            ' The add panel follows CanAddRecord, and the button is disabled while the page is in
            ' edit mode.
            pnlAdd.Visible = CanAddRecord()
            btnAdd.Enabled = Not DrataVia.ValdaRex.Management.Settings.Request.IsEditMode
            If Not String.IsNullOrWhiteSpace(ModuleConfig.ItemInsertText) Then
                btnAdd.Text = ModuleConfig.ItemInsertText
            End If

            btnExportCSV.Visible = ModuleConfig.AllowExportCSV
            btnExportXLS.Visible = ModuleConfig.AllowExportXLS
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Filters are built first so the filter controls already sit in phFilters when charts and grid
    ''' query GetBaseList. On first load their values are empty and filter nothing. A blank
    ''' configured title hides the title panel.
    ''' </summary>
    Private Sub LoadReport()
        LoadFilters()
        LoadCharts()
        LoadGrid()
        If Not String.IsNullOrWhiteSpace(ModuleConfig.Title) Then
            pnlTitle.Visible = True
            litTitle.Text = ModuleConfig.Title
        Else
            pnlTitle.Visible = False
        End If
    End Sub

#Region "BaseList handling"

    ''' <summary>
    ''' Builds the filtered query used by the grid, the count and distinct values. When decryptInfo
    ''' is False, decryption happens only if a filter touches a sensitive field; GetListCount relies
    ''' on that. Decryption turns the query into an in-memory array, so Where clauses added
    ''' afterwards compare decrypted values. This is why decryption runs before the first filter on
    ''' a sensitive field.
    ''' </summary>
    Friend Function GetBaseList(decryptInfo As Boolean) As IQueryable(Of Object)
        Try
            fdcDataControl.FormId = CurrentForm.FormId
            fdcDataControl.Version = CurrentForm.Version
            Dim baseList = fdcDataControl.CRUDController.GetBaseList()
            ' True until some step has decrypted the list, so the final step does not decrypt
            ' again.
            Dim shouldDecrypt = True

            Dim sensibleFields = Engine.Configuration.ConfigurationManager.GetSensibleFields(CurrentForm)
            ' Fixed filters from the configuration. The alias is mapped to its property name and
            ' Operation is inserted verbatim. For example, alias "Status" mapped to "Col1" with
            ' operation "==" and value "Open" gives Where("Col1 == @0", "Open").
            If ModuleConfig.Filters?.Any Then
                For Each flt In ModuleConfig.Filters
                    Dim fld = flt.Alias
                    ' This check ignores shouldDecrypt, so a second sensitive fixed filter
                    ' decrypts again. Values already decrypted no longer start with "!@" and are
                    ' left as they are.
                    If sensibleFields.Contains(fld) Then
                        DecryptBaseList(baseList, sensibleFields)
                        shouldDecrypt = False
                    End If
                    If FieldsMapping.ContainsKey(fld) Then
                        fld = FieldsMapping(fld)
                    End If
                    ' The two marker values compare the field with NULL using the configured
                    ' operation, for example "Col1 == NULL".
                    If flt.Value.ToString = "%%EMPTY%%" OrElse flt.Value.ToString = "%%NULL%%" Then
                        baseList = baseList.Where($"{fld} {flt.Operation} NULL")
                    Else
                        Dim fltValue As Object = Nothing
                        ' A value starting with "%" is looked up as a context value; if the lookup
                        ' gives Nothing, the literal value is used instead.
                        If flt.Value.ToString.StartsWith("%") Then
                            fltValue = ContextManager.GetContextValue(flt.Value.ToString)
                        End If
                        If fltValue Is Nothing Then fltValue = flt.Value
                        ' Typed with the unmapped alias, because FormFields is matched on aliases,
                        ' not on mapped property names.
                        fltValue = GetTypedValue(flt.Alias, fltValue.ToString)
                        baseList = baseList.Where($"{fld} {flt.Operation} @0", fltValue)
                    End If
                Next
            End If

            ' The cast applies to every child, so phFilters must hold only LorvavexReportFilter
            ' controls, as LoadFilters creates them.
            For Each ctrl As LorvavexReportFilter In phFilters.Controls
                Dim fld = ctrl.PropertyName
                If shouldDecrypt AndAlso sensibleFields.Contains(fld) Then
                    DecryptBaseList(baseList, sensibleFields)
                    shouldDecrypt = False
                End If
                If FieldsMapping.ContainsKey(fld) Then
                    fld = FieldsMapping(fld)
                End If
                ' Filters left blank add no clause. For RANGE, a blank lower bound also skips the
                ' upper bound.
                If Not String.IsNullOrWhiteSpace(ctrl.PropertyValue) Then
                    Dim fltValue = GetTypedValue(ctrl.PropertyName, ctrl.PropertyValue)
                    Select Case ctrl.FilterType
                        ' Strings use a substring match; typed values use equality. For example,
                        ' "42" on an int field gives Where("Col == @0", 42).
                        Case "SEARCH"
                            If TypeOf fltValue Is String Then
                                baseList = baseList.Where($"{fld}.Contains(@0)", fltValue)
                            Else
                                baseList = baseList.Where($"{fld} == @0", fltValue)
                            End If
                        ' Both bounds are inclusive. For a datetime field, "2/1" and "3/1" parse
                        ' to DateTime values through GetTypedValue, and an unparsable bound
                        ' becomes 1900-01-01.
                        Case "RANGE"
                            baseList = baseList.Where($"{fld} >= @0", fltValue)
                            If Not String.IsNullOrWhiteSpace(ctrl.PropertyValue2) Then
                                Dim fltValue2 = GetTypedValue(ctrl.PropertyName, ctrl.PropertyValue2)
                                baseList = baseList.Where($"{fld} <= @0", fltValue2)
                            End If
                        ' Exact match against one of the distinct values the filter offered.
                        Case "VALUES"
                            baseList = baseList.Where($"{fld} == @0", fltValue)
                    End Select
                End If
            Next

            ' Decrypts at the end only when no filter has done so already and the caller asked for
            ' plaintext.
            If shouldDecrypt Then
                If decryptInfo Then
                    DecryptBaseList(baseList, sensibleFields)
                End If
            End If

            Return baseList
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.Error, "LorvavexReport.GetBaseList", ex.ToString, EventCodes.WFPLoad, Nothing)
            ScriptManager.RegisterStartupScript(Page, GetType(String), "ADDNEW", $"alert('{Management.MngGlossary.GetText("errloadlist")}');", True)
            Dim formData = fdcDataControl.CRUDController.GetInfo(0)
            Return GetEmptyList(formData).AsQueryable
        End Try
    End Function

    ''' <summary>
    ''' Materializes the query and, for each sensitive property present on the item type, decrypts
    ''' string values that start with "!@" in place. The query is then replaced with one over the
    ''' in-memory array; ByRef carries that replacement back to the caller. If the list of sensitive
    ''' fields is empty or Nothing, the query is left as it is.
    ''' </summary>
    Private Sub DecryptBaseList(ByRef baseList As IQueryable(Of IFormsDataObject), sensibleFields As IEnumerable(Of String))
        If sensibleFields?.Any Then
            Dim lst = baseList.ToArray
            For Each item In lst
                For Each fld In sensibleFields
                    Dim prop = item.GetType.GetProperty(fld)
                    If prop IsNot Nothing Then
                        Dim val As String = prop.GetValue(item)
                        If Not String.IsNullOrWhiteSpace(val) AndAlso val.StartsWith("!@") Then
                            prop.SetValue(item, Encryption.Decrypt(val))
                        End If
                    End If
                Next
            Next
            baseList = lst.AsQueryable
        End If
    End Sub

    ''' <summary>
    ''' Converts a filter value using the field's DBType, matching the alias without regard to case.
    ''' An unknown field, an unknown type or an exception returns the string unchanged. For datetime
    ''' fields, blank or unparsable input gives 1900-01-01 (TryParse uses the current culture). For
    ''' int, non-numeric input gives 0. For decimal, the value becomes a Double, so "12.5" gives
    ''' 12.5 and "abc" gives 0.
    ''' </summary>
    Private Function GetTypedValue(fieldName As String, value As String) As Object
        Try
            Dim nameMatch = FormFields.Where(Function(f) f.Apelido IsNot Nothing AndAlso f.Apelido.Equals(fieldName, StringComparison.OrdinalIgnoreCase)).Select(Function(f) f).FirstOrDefault
            If nameMatch Is Nothing Then Return value
            Select Case nameMatch.DBType.ToLower
                Case "nvarchar"
                    Return value
                Case "datetime", "datetimefull"
                    If String.IsNullOrWhiteSpace(value) Then
                        Return New System.DateTime(1900, 1, 1)
                    Else
                        Dim dt As System.DateTime
                        If System.DateTime.TryParse(value, dt) Then
                            Return dt
                        Else
                            Return New System.DateTime(1900, 1, 1)
                        End If
                    End If
                Case "int"
                    If IsNumeric(value) Then
                        Return CInt(value)
                    Else
                        Return 0
                    End If
                Case "decimal"
                    If IsNumeric(value) Then
                        Return CDbl(value)
                    Else
                        Return 0
                    End If
                Case Else
                    Return value
            End Select
        Catch ex As Exception
            Return value
        End Try
    End Function
#End Region

    ''' <summary>
    ''' The first report instance in a request marks HttpContext.Items. Later instances on the same
    ''' page hide their script placeholder and window manager, so the pop-up script and windows are
    ''' emitted only once. Then any visible grid or chart panel not yet bound in this request is
    ''' bound, for example after a save or cancel that only reset the editor.
    ''' </summary>
    Private Sub LorvavexReport_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        If HttpContext.Current.Items("REPORTADDED") IsNot Nothing Then
            phReportScript.Visible = False
            PopUpWindows.Visible = False
            PopUpWindows.Windows.Clear()
        Else
            HttpContext.Current.Items.Add("REPORTADDED", True)
        End If
        If pnlGrid.Visible AndAlso Not ListBinded Then
            LoadGrid()
        End If
        If pnlCharts.Visible AndAlso Not ChartsBinded Then
            LoadCharts()
        End If
    End Sub

#Region "Filters"

    ''' <summary>
    ''' Shows the filter panel when there are filters, or when ListOnLoad is off so the search
    ''' button can trigger the first listing. Controls are created only while the placeholder is
    ''' empty, so a second call in the same request adds no duplicates. IDs come from Order so
    ''' posted values map back on postbacks.
    ''' </summary>
    Private Sub LoadFilters()
        If ModuleConfig IsNot Nothing Then
            btnsearch.Text = "Buscar"
            Dim lstFilters = From f In ModuleConfig.Fields
                             Where Not String.IsNullOrWhiteSpace(f.FilterType) AndAlso f.FilterType.ToLower <> "none"
                             Select f
                             Order By f.Order
            pnlFilters.Visible = lstFilters.Any OrElse Not ModuleConfig.ListOnLoad
            Dim hasFilters = lstFilters?.Any
            If hasFilters Then
                If phFilters.Controls.Count = 0 Then
                    For Each cfg In lstFilters
                        Try
                            Dim ctrl As LorvavexReportFilter = Page.LoadControl("/WFContent/Modules/LorvavexForms/Reports/LorvavexReportFilter.ascx")
                            ctrl.ID = $"RPTFLT_{cfg.Order}"
                            ' Added to the placeholder before being configured; a dynamically
                            ' added control catches up with the page lifecycle once it joins the
                            ' tree.
                            phFilters.Controls.Add(ctrl)

                            ctrl.FilterType = cfg.FilterType
                            ctrl.PropertyName = cfg.Alias
                            ctrl.PropertyType = If(String.IsNullOrWhiteSpace(cfg.DBType), String.Empty, cfg.DBType)
                            If cfg.FilterType = "VALUES" Then
                                ' Calls GetBaseList while phFilters is still being filled, so only
                                ' the filter controls already added take part in this query.
                                ctrl.Values = GetDistinctValues(cfg.Alias)
                            End If
                            ctrl.PropertyTitle = If(String.IsNullOrWhiteSpace(cfg.Title), cfg.Alias, cfg.Title)
                            ctrl.Initialize()
                        Catch ex As Exception
                            DrataVia.Monitoring.Events.Raise(EventTypes.Error, "LorvavexReport.LoadFilters", ex.ToString, EventCodes.WFPLoad, Nothing)
                        End Try
                    Next
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Maps the alias, drops nulls, takes distinct values, sorts them and returns strings. It uses
    ''' the decrypted list, so sensitive fields offer plaintext choices.
    ''' </summary>
    Private Function GetDistinctValues(fieldName As String) As String()
        If FieldsMapping.ContainsKey(fieldName) Then
            fieldName = FieldsMapping(fieldName)
        End If
        Dim dynArray = GetBaseList(True).Where($"{fieldName} != null").Select(fieldName).Distinct.ToDynamicArray.OrderBy(Function(a) a).Select(Function(a) CStr(a))
        Return dynArray.ToArray
    End Function

    ''' <summary>
    ''' Returns to the first page because the new filter can yield fewer pages, then rebuilds charts
    ''' and grid with the posted filter values.
    ''' </summary>
    Private Sub btnsearch_Click(sender As Object, e As EventArgs) Handles btnsearch.Click
        grdItems.MasterTableView.CurrentPageIndex = 0
        LoadCharts()
        LoadGrid()
    End Sub
#End Region

#Region "Grid"
    ''' <summary>
    ''' The grid is shown in every report mode except OnlyCharts.
    ''' </summary>
    Private Sub LoadGrid()
        If ModuleConfig IsNot Nothing AndAlso ModuleConfig.ReportMode <> ReportModes.OnlyCharts Then
            pnlGrid.Visible = True
            LoadGridList(False)
        End If
    End Sub

    ''' <summary>
    ''' Recreates the configured columns each time: a column with the same unique name is removed
    ''' before the new one is inserted at Order + 2, after the first two columns. For example, Order
    ''' 0 goes to index 2. A format of "date" or "datetime" becomes the current culture's short
    ''' patterns; any other format is used as is, so "N2" gives "{0:N2}".
    ''' </summary>
    Private Sub PrepareGrid(isExport As Boolean)
        For Each cfg In ModuleConfig.Fields.Select(Function(f) f).OrderBy(Function(f) f.Order)
            If grdItems.Columns.FindByUniqueNameSafe(cfg.Alias) IsNot Nothing Then
                grdItems.Columns.Remove(grdItems.Columns.FindByUniqueNameSafe(cfg.Alias))
            End If
            Dim col As New GridBoundColumn()
            col.HeaderText = cfg.Title
            col.UniqueName = cfg.Alias
            If Not String.IsNullOrWhiteSpace(cfg.Format) Then
                Dim frm = cfg.Format
                If cfg.Format.Equals("date", StringComparison.OrdinalIgnoreCase) Then
                    frm = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern
                ElseIf cfg.Format.Equals("datetime", StringComparison.OrdinalIgnoreCase) Then
                    frm = $"{System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern} {System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern}"
                End If
                col.DataFormatString = $"{{0:{frm}}}"
            End If
            If FieldsMapping.ContainsKey(cfg.Alias) Then
                col.DataField = FieldsMapping(cfg.Alias)
            Else
                col.DataField = cfg.Alias
            End If
            grdItems.Columns.AddAt(cfg.Order + 2, col)
        Next
        ' All three action columns are reset to visible before the rules below, because column
        ' visibility persists from earlier calls.
        grdItems.Columns.FindByUniqueName("EDTCTRL").Visible = True
        grdItems.Columns.FindByUniqueName("DELCTRL").Visible = True
        grdItems.Columns.FindByUniqueName("VIEWCTRL").Visible = True

        ' Exports hide all action columns. ListOnly and Charts modes hide edit and delete. In
        ' other modes a role list, when set, limits each column, and a blank list leaves it
        ' visible.
        If isExport Then
            grdItems.Columns.FindByUniqueName("EDTCTRL").Visible = False
            grdItems.Columns.FindByUniqueName("DELCTRL").Visible = False
            grdItems.Columns.FindByUniqueName("VIEWCTRL").Visible = False
        Else
            If ModuleConfig.ReportMode = ReportModes.ListOnly OrElse ModuleConfig.ReportMode = ReportModes.Charts Then
                grdItems.Columns.FindByUniqueName("EDTCTRL").Visible = False
                grdItems.Columns.FindByUniqueName("DELCTRL").Visible = False
            Else
                If Not String.IsNullOrWhiteSpace(ModuleConfig.CanEdit) Then
                    grdItems.Columns.FindByUniqueName("EDTCTRL").Visible = DrataVia.AccessManagement.Security.IsInRoles(ModuleConfig.CanEdit)
                End If
                If Not String.IsNullOrWhiteSpace(ModuleConfig.CanDelete) Then
                    grdItems.Columns.FindByUniqueName("DELCTRL").Visible = DrataVia.AccessManagement.Security.IsInRoles(ModuleConfig.CanDelete)
                End If
            End If
        End If
        ' Applied last, so the view column stays hidden in every case when detail view is off.
        If Not ModuleConfig.AllowViewDetail Then
            grdItems.Columns.FindByUniqueName("VIEWCTRL").Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Binds an empty list in page edit mode, or on first load when ListOnLoad is off. Otherwise it
    ''' uses custom paging: VirtualItemCount is the full filtered count, while LoadGridContent
    ''' fetches only the current page. Results that are not empty are converted to a DataTable,
    ''' which ItemDataBound needs in order to read "Id" from a DataRowView.
    ''' </summary>
    Private Sub LoadGridList(isExport As Boolean)
        ListBinded = True
        PrepareGrid(isExport)
        Dim gridData As IEnumerable(Of Object)
        If NeedsEmptyList() Then
            fdcDataControl.FormId = CurrentForm.FormId
            fdcDataControl.Version = CurrentForm.Version
            Dim form = fdcDataControl.CRUDController.GetInfo(0)
            grdItems.DataSource = GetEmptyList(form)
            grdItems.DataBind()
        Else
            If ModuleConfig.PageSize > 0 Then
                grdItems.AllowPaging = True
                grdItems.AllowCustomPaging = True
                grdItems.PageSize = ModuleConfig.PageSize
                grdItems.VirtualItemCount = GetListCount()
                grdItems.PagerStyle.Mode = GridPagerMode.NumericPages
            Else
                grdItems.AllowPaging = False
                grdItems.AllowCustomPaging = False
            End If
            gridData = LoadGridContent(isExport)
            If gridData?.Any Then
                grdItems.DataSource = DSTools.ToDataTable(gridData)
            Else
                grdItems.DataSource = gridData
            End If
            grdItems.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' For each data row, reads "Id" and builds a read-only pop-up URL for the view link (Enabled
    ''' and ShowCancel both False). The row id is given to the edit and delete buttons as their
    ''' CommandArgument. Delete asks for confirmation with the glossary text "Q1" before posting
    ''' back.
    ''' </summary>
    Private Sub grdItems_ItemDataBound(sender As Object, e As Telerik.Web.UI.GridItemEventArgs) Handles grdItems.ItemDataBound
        If e.Item.ItemType = GridItemType.AlternatingItem OrElse e.Item.ItemType = GridItemType.Item Then
            Dim id = CInt(DirectCast(e.Item.DataItem, System.Data.DataRowView)("Id"))
            Dim viewLnk = e.Item.FindControl("lnkView")
            Dim viewconfig As New Engine.Configuration.FormPopupControl.FormOpenConfiguration With {
                .Enabled = False,
                .FormAlias = CurrentForm.Apelido,
                .FormId = CurrentForm.FormId,
                .FormItemId = id,
                .FormVersion = CurrentForm.Version,
                .ShowCancel = False,
                .ShowSections = If(String.IsNullOrEmpty(ModuleConfig.ShowSections), {}, ModuleConfig.ShowSections.Split(";"))
            }

            CType(viewLnk, HyperLink).NavigateUrl = $"javascript:OpenReportPopUp('{Engine.Configuration.FormPopupControl.GetPopupURL(viewconfig)}', '{HttpUtility.JavaScriptStringEncode(CurrentForm.FormTitle)}', '1024px', '768px','');"

            Dim btn = e.Item.FindControl("btnEdit")
            CType(btn, ImageButton).CommandName = "EDTITEM"
            CType(btn, ImageButton).CommandArgument = id.ToString

            btn = e.Item.FindControl("btnDel")
            CType(btn, ImageButton).CommandName = "DELITEM"
            CType(btn, ImageButton).CommandArgument = id.ToString
            CType(btn, ImageButton).Attributes.Add("onclick", $"return confirm('{Management.MngGlossary.GetText("Q1")}');")
        End If
    End Sub

    ''' <summary>
    ''' Edit opens the editor that suits the report mode; delete removes the record by id and
    ''' rebinds the grid right away.
    ''' </summary>
    Private Sub grdItems_ItemCommand(sender As Object, e As Telerik.Web.UI.GridCommandEventArgs) Handles grdItems.ItemCommand
        If e.CommandName = "EDTITEM" Then
            OpenEditForm(CInt(e.CommandArgument))
        ElseIf e.CommandName = "DELITEM" Then
            fdcDataControl.FormId = CurrentForm.FormId
            fdcDataControl.Version = CurrentForm.Version
            fdcDataControl.CRUDController.Delete(CInt(e.CommandArgument))
            LoadGridList(False)
        End If
    End Sub

    ''' <summary>
    ''' Page edit mode always shows an empty grid. Without ListOnLoad, the first request is empty
    ''' until a search posts back; any postback shows data.
    ''' </summary>
    Private Function NeedsEmptyList() As Boolean
        If DrataVia.ValdaRex.Management.Settings.Request.IsEditMode Then
            Return True
        Else
            If Not Page.IsPostBack AndAlso Not ModuleConfig.ListOnLoad Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' The argument only supplies the type, so the empty list has the same item type as the form
    ''' data.
    ''' </summary>
    Public Function GetEmptyList(Of T)(baseObject As T) As List(Of T)
        Return New List(Of T)
    End Function

    ''' <summary>
    ''' Sorting follows the configured keys with mapped names and " desc" for descending order. "Id"
    ''' is appended unless one key maps to it, which keeps page boundaries stable. For example, Date
    ''' descending (mapped to "Col2") then Name gives "Col2 desc, Name, Id". Paging skips
    ''' CurrentPageIndex × PageSize: page index 2 with size 20 skips 40 and takes 20. Exports take
    ''' every row.
    ''' </summary>
    Private Function LoadGridContent(isExport As Boolean) As IEnumerable(Of Object)
        Dim subset = GetBaseList(True)

        Dim srtBy As New StringBuilder
        If ModuleConfig.OrderBy?.Any Then
            Dim hasId = False
            For Each srt In ModuleConfig.OrderBy
                If srtBy.Length > 0 Then srtBy.Append(", ")
                If FieldsMapping.ContainsKey(srt.Alias) Then
                    If FieldsMapping(srt.Alias).Equals("Id") Then
                        hasId = True
                    End If
                    srtBy.Append(FieldsMapping(srt.Alias))
                Else
                    srtBy.Append(srt.Alias)
                End If

                If Not srt.Ascending Then
                    srtBy.Append(" desc")
                End If
            Next
            If Not hasId Then
                If srtBy.Length > 0 Then srtBy.Append(", ")
                srtBy.Append("Id")
            End If
            subset = subset.OrderBy(srtBy.ToString)
        Else
            subset = subset.OrderBy("Id")
        End If

        If Not isExport AndAlso ModuleConfig.PageSize > 0 Then
            Dim pageIndex As Integer = grdItems.MasterTableView.CurrentPageIndex * ModuleConfig.PageSize
            subset = subset.Skip(pageIndex).Take(ModuleConfig.PageSize)
        End If
        Return subset.ToArray
    End Function

    ''' <summary>
    ''' Passes False so counting decrypts only when a sensitive filter requires it.
    ''' </summary>
    Private Function GetListCount() As Integer
        Return GetBaseList(False).Count
    End Function

    ''' <summary>
    ''' Stores the new index, which LoadGridContent reads to choose the rows to skip, then rebinds.
    ''' </summary>
    Private Sub grdItems_PageIndexChanged(sender As Object, e As GridPageChangedEventArgs) Handles grdItems.PageIndexChanged
        grdItems.CurrentPageIndex = e.NewPageIndex
        LoadGrid()
    End Sub

    ''' <summary>
    ''' Runs after the inline editor saves or cancels. It hides the editor and restores the add
    ''' panel according to permissions; PreRender then rebinds the visible grid.
    ''' </summary>
    Private Sub ResetView()
        pnlFormEdit.Visible = False
        flFormEdit.Visible = False
        pnlAdd.Visible = CanAddRecord()
    End Sub

    ''' <summary>New records are offered when the module allows them, to the insert roles when it names any.</summary>
    Private Function CanAddRecord() As Boolean
        Return ModuleConfig IsNot Nothing AndAlso ModuleConfig.AllowAddNewRecord AndAlso (String.IsNullOrWhiteSpace(ModuleConfig.CanInsert) OrElse DrataVia.AccessManagement.Security.IsInRoles(ModuleConfig.CanInsert))
    End Function

#Region "Insert/Update"
    ''' <summary>
    ''' Item id 0 opens the form for a new record.
    ''' </summary>
    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        OpenEditForm(0)
    End Sub

    ''' <summary>
    ''' Grid mode edits inline and limits the editor to the report's fields. GridPopUp edits inline
    ''' with the full form. Any other mode opens the pop-up through a startup script and passes
    ''' lnkRefresh's UniqueID as the last argument, which the view link leaves blank.
    ''' </summary>
    Private Sub OpenEditForm(formItemId As Integer)
        Select Case ModuleConfig.ReportMode
            Case ReportModes.Grid
                OpenInlineForm(formItemId, True)
            Case ReportModes.GridPopUp
                OpenInlineForm(formItemId, False)
            Case Else
                Dim formupd As New Engine.Configuration.FormPopupControl.FormOpenConfiguration With {
                    .Enabled = True,
                    .FormAlias = CurrentForm.Apelido,
                    .FormId = CurrentForm.FormId,
                    .FormItemId = formItemId,
                    .FormVersion = CurrentForm.Version,
                    .ShowCancel = True,
                    .ShowSections = If(String.IsNullOrEmpty(ModuleConfig.ShowSections), {}, ModuleConfig.ShowSections.Split(";"))
                }
                ScriptManager.RegisterStartupScript(Page, GetType(String), "ADDNEW", $"OpenReportPopUp('{Engine.Configuration.FormPopupControl.GetPopupURL(formupd)}', '{HttpUtility.JavaScriptStringEncode(CurrentForm.FormTitle)}', '1024px', '768px','{lnkRefresh.UniqueID}');", True)
        End Select
    End Sub
#End Region

#Region "Handling Grid.Inline upsert"

    ''' <summary>
    ''' Clears and configures the form loader for the item. ShowSections is a semicolon-separated
    ''' list turned into the sections to hide. In grid mode, the editor is limited to the control
    ''' identifiers of the report fields, without duplicates, and fields with no matching
    ''' configuration are skipped. The events are wired here for this request; AttachHandlers wires
    ''' them again on later postbacks.
    ''' </summary>
    Private Sub OpenInlineForm(formItemId As Integer, gridMode As Boolean)
        pnlAdd.Visible = False
        pnlFormEdit.Visible = True
        Dim s As String = "margin-bottom:1em;"
        pnlFormEdit.Attributes.Add("style", s)
        flFormEdit.ClearFormControl()
        flFormEdit.Visible = True
        flFormEdit.FormId = CurrentForm.FormId
        flFormEdit.FormVersion = CurrentForm.Version
        flFormEdit.FormItemId = formItemId
        If Not String.IsNullOrWhiteSpace(ModuleConfig.ShowSections) Then
            flFormEdit.HiddenSections = Engine.Configuration.FormPopupControl.ListHiddenSections(CurrentForm.Apelido, ModuleConfig.ShowSections.Split(";"))
        Else
            flFormEdit.HiddenSections = {}
        End If
        flFormEdit.EnableCancel = True
        flFormEdit.IsFormGrid = False
        flFormEdit.GridControls = Nothing

        If gridMode Then
            Dim grdCtrls As New List(Of String)
            For Each fld As ReportField In ModuleConfig.Fields
                Dim cfg = FormFields.Where(Function(f) f.Apelido.Equals(fld.Alias, StringComparison.OrdinalIgnoreCase)).Select(Function(f) f).FirstOrDefault
                If cfg IsNot Nothing Then
                    If Not grdCtrls.Contains(cfg.Identifier) Then
                        grdCtrls.Add(cfg.Identifier)
                    End If
                End If
            Next
            flFormEdit.GridControls = grdCtrls.ToArray
            flFormEdit.IsFormGrid = True
        End If

        flFormEdit.Initialize()
        AddHandler flFormEdit.FormDataSaved, AddressOf FormControlDataSaved
        AddHandler flFormEdit.ExecCancelled, AddressOf ExecCancelled
    End Sub
#End Region

    ''' <summary>
    ''' Wires the editor events on every load while the editor panel is visible, so a save or cancel
    ''' on a later postback still reaches ResetView.
    ''' </summary>
    Private Sub AttachHandlers()
        If pnlFormEdit.Visible Then
            AddHandler flFormEdit.FormDataSaved, AddressOf FormControlDataSaved
            AddHandler flFormEdit.ExecCancelled, AddressOf ExecCancelled
        End If
    End Sub

    Private Sub FormControlDataSaved(formData As IFormsDataObject, isPartial As Boolean)
        ResetView()
    End Sub

    Private Sub ExecCancelled()
        ResetView()
    End Sub

    ''' <summary>
    ''' Rebinds in export mode, with all rows and no action columns, before exporting. With no rows,
    ''' no file is produced and the page shows the rebound grid.
    ''' </summary>
    Private Sub btnExportCSV_Click(sender As Object, e As EventArgs) Handles btnExportCSV.Click
        LoadGridList(True)
        grdItems.ExportSettings.IgnorePaging = True
        grdItems.ExportSettings.OpenInNewWindow = True
        grdItems.ExportSettings.FileName = "LorvavexReport"
        If grdItems.Items.Count > 0 Then
            grdItems.MasterTableView.ExportToCSV()
        End If
    End Sub

    ''' <summary>
    ''' Same export path as CSV, producing an Excel file instead.
    ''' </summary>
    Private Sub btnExportXLS_Click(sender As Object, e As EventArgs) Handles btnExportXLS.Click
        LoadGridList(True)
        grdItems.ExportSettings.IgnorePaging = True
        grdItems.ExportSettings.OpenInNewWindow = True
        grdItems.ExportSettings.FileName = "LorvavexReport"
        If grdItems.Items.Count > 0 Then
            grdItems.MasterTableView.ExportToExcel()
        End If
    End Sub
#End Region

#Region "Charts"
    ''' <summary>
    ''' Marks charts as bound even in modes without charts, so PreRender does not try again. Charts
    ''' appear in the OnlyCharts, Charts and ChartWithFilters modes. Chart controls are created once
    ''' per request in Order, each with an ID from its Order, and each receives its own chart
    ''' configuration.
    ''' </summary>
    Private Sub LoadCharts()
        ChartsBinded = True
        If ModuleConfig IsNot Nothing Then
            If ModuleConfig.ReportMode = ReportModes.OnlyCharts OrElse
               ModuleConfig.ReportMode = ReportModes.Charts OrElse
               ModuleConfig.ReportMode = ReportModes.ChartWithFilters Then
                If ModuleConfig.Charts?.Any Then
                    pnlCharts.Visible = True
                    If phCharts.Controls.Count = 0 Then
                        For Each Chart In ModuleConfig.Charts.Select(Function(c) c).OrderBy(Function(c) c.Order)
                            Dim ctrl As LorvavexReportChart = Page.LoadControl("/WFContent/Modules/LorvavexForms/Reports/LorvavexReportChart.ascx")
                            ctrl.ID = $"RPTCHT_{Chart.Order}"
                            phCharts.Controls.Add(ctrl)
                            ctrl.ChartConfig = Chart
                        Next
                    End If
                End If
            End If
        End If
    End Sub
#End Region
End Class
