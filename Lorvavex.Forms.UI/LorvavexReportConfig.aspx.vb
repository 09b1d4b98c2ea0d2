' Keeps one content's report settings editable across postbacks, then saves them in one write. The
' first request fills the labels and the list of forms, then restores the stored JSON into the
' controls. Filters, sort keys and charts live in view state through their properties, and the
' column rows live in the repeater. Choosing a form rebuilds the column rows and every field
' dropdown through LoadForm. The add and delete handlers change a list, assign it back and rebind
' the three grids. Saving gathers the controls and the three lists into one ReportModuleConfig.
Imports System.Web.UI.WebControls
Imports DrataVia.Globalization
Imports Lorvavex.Forms.Structs
Imports Lorvavex.Forms.Management
Imports Newtonsoft.Json

''' <summary>
''' Configure page of the report module (LorvavexReport.ConfigPage), opened by the content's frame in the
''' page editor: the published form whose records the block lists, how it lists them (mode, page size, what a
''' visitor may do and who may edit, delete and add), the form's sections a record opens with, the columns
''' (with their titles, formats and search fields), the fixed filters, the sort keys and the charts. The
''' settings are kept as the content's meta value "zurireportconfig", as the module reads them.
''' </summary>
Partial Public Class LorvavexReportConfig
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Decoded from the "ID" request value on every read; the value is not cached between reads.
    ''' </summary>
    Private ReadOnly Property ContentId As Integer
        Get
            Return DrataVia.Library.Encryption.DecNumber(Request("ID"))
        End Get
    End Property

    ''' <summary>
    ''' When view state holds no list, the getter hands out a fresh empty one that is not stored,
    ''' which is why every handler assigns its list back through the setter. Setting Nothing clears
    ''' the entry, and the next read then yields an empty list.
    ''' </summary>
    Private Property Filters As List(Of ReportFilter)
        Get
            Return If(CType(ViewState("Filters"), List(Of ReportFilter)), New List(Of ReportFilter))
        End Get
        Set(value As List(Of ReportFilter))
            ViewState("Filters") = value
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as Filters; the add and delete handlers keep each key's Order numbered 1 to n,
    ''' and a delete finds its key by that number.
    ''' </summary>
    Private Property Orders As List(Of ReportOrder)
        Get
            Return If(CType(ViewState("Orders"), List(Of ReportOrder)), New List(Of ReportOrder))
        End Get
        Set(value As List(Of ReportOrder))
            ViewState("Orders") = value
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as Filters; each chart carries a GUID identifier, which its delete command
    ''' matches.
    ''' </summary>
    Private Property Charts As List(Of ReportChart)
        Get
            Return If(CType(ViewState("Charts"), List(Of ReportChart)), New List(Of ReportChart))
        End Get
        Set(value As List(Of ReportChart))
            ViewState("Charts") = value
        End Set
    End Property

    ''' <summary>
    ''' The columns of the settings being restored, which the field rows take when they are bound.
    ''' </summary>
    Private StoredFields As IEnumerable(Of ReportField)

    Private Sub LorvavexReportConfig_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Only an editor of the content opens its settings, as the content's other settings pages (ModuleConfig) check.
        If Not DrataVia.ValdaRex.PortalCore.Security.User.IsContentEditor(ContentId) Then
            ' The one-argument Redirect ends the response, so nothing below runs for a user who is
            ' not an editor.
            Response.Redirect(DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.Root & "AccessDenied.htm")
        End If
        ' Runs on the first request only; on a postback the controls keep what the editor changed,
        ' and restoring again would overwrite it.
        If Not Page.IsPostBack Then
            TrataRegionalization()
            ' The published forms of the area of the page the block stands on.
            EditorTools.UpdateFormsDropDownList(ddlForms, DrataVia.ValdaRex.Management.Settings.Request.CurrentPage.Area.Id)
            ' Must follow the forms list fill, since the stored form is only restored when it is
            ' among the listed items.
            RestoreValues()
        End If
        Page.Title = MngGlossary.GetText("form")
    End Sub

    Private Sub TrataRegionalization()
        lblFormSel.Text = MngGlossary.GetText("selectform")
        lblTitle.Text = MngGlossary.GetText("T54")
        lblSections.Text = MngGlossary.GetText("viewsections")
        chkAllowExportCSV.Text = MngGlossary.GetText("expcsv")
        chkAllowExportXLS.Text = MngGlossary.GetText("expxls")
        lblFilters.Text = MngGlossary.GetText("prefilters")
        btnAddFilter.Text = MngGlossary.GetText("addfilter")
        lblOrders.Text = MngGlossary.GetText("sortorder")
        ' Any {0} placeholder in the glossary text is filled with nothing, and Trim drops the
        ' space left behind.
        btnAddOrder.Text = String.Format(Glossary.GetText("add", Nothing), "").Trim()
        btnAddChart.Text = String.Format(Glossary.GetText("add", Nothing), "").Trim()
        btnok.Text = Glossary.GetText("ok", Nothing)
        btncancel.Value = Glossary.GetText("cancel", Nothing)
    End Sub

    Private Sub RestoreValues()
        Dim metaValues As Hashtable = DrataVia.ValdaRex.Management.Content.GetMetaValues(ContentId)
        ' A missing meta table or key gives Nothing through ?. and CStr, so the page keeps its
        ' defaults.
        Dim stored As String = CStr(metaValues?.Item("zurireportconfig"))
        If String.IsNullOrWhiteSpace(stored) Then Return
        Dim config As ReportModuleConfig = JsonConvert.DeserializeObject(Of ReportModuleConfig)(stored)
        txtTitle.Text = If(config.Title, String.Empty)
        ' The enum is written as its integer, matching how btnok_Click parses the dropdown back
        ' with CInt.
        ddlReportMode.SelectedValue = CStr(CInt(config.ReportMode))
        chkListOnLoad.Checked = config.ListOnLoad
        txtPageSize.Text = CStr(config.PageSize)
        chkAllowViewDetail.Checked = config.AllowViewDetail
        chkAllowAddNewRecord.Checked = config.AllowAddNewRecord
        txtItemInsertText.Text = If(config.ItemInsertText, String.Empty)
        chkAllowExportXLS.Checked = config.AllowExportXLS
        chkAllowExportCSV.Checked = config.AllowExportCSV
        lstCanEdit.SelectedValues = If(config.CanEdit, String.Empty)
        lstCanDelete.SelectedValues = If(config.CanDelete, String.Empty)
        lstCanInsert.SelectedValues = If(config.CanInsert, String.Empty)
        ' If the stored form is no longer listed, the general settings above are still restored
        ' but the columns, sections, filters, sort keys and charts are not.
        If ddlForms.Items.FindByValue(config.FormAlias) IsNot Nothing Then
            ddlForms.SelectedValue = config.FormAlias
            ' Must be set before LoadForm, because binding rptFields reads it in
            ' rptFields_ItemDataBound.
            StoredFields = If(config.Fields, Enumerable.Empty(Of ReportField))
            LoadForm()
            ' Sections are stored joined by ';', e.g. "secA;secB" selects the checkboxes whose
            ' values are secA and secB. Empty settings split to one empty entry, which selects
            ' nothing unless an item's value is empty.
            Dim sections = If(config.ShowSections, String.Empty).Split(";"c)
            For Each item As ListItem In chkSections.Items
                item.Selected = sections.Contains(item.Value)
            Next
            ' Copied into List so the add handlers can append to them.
            Filters = If(config.Filters?.ToList(), New List(Of ReportFilter))
            Orders = If(config.OrderBy?.ToList(), New List(Of ReportOrder))
            Charts = If(config.Charts?.ToList(), New List(Of ReportChart))
            BindLists()
        End If
    End Sub

    ''' <summary>
    ''' A form chosen anew starts with no filters, sort keys or charts, which name the fields of a form.
    ''' </summary>
    Private Sub ddlForms_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlForms.SelectedIndexChanged
        ' Without stored columns, every row starts unchecked, titled by the field and numbered by
        ' its position.
        StoredFields = Nothing
        LoadForm()
        Filters = Nothing
        Orders = Nothing
        Charts = Nothing
        BindLists()
    End Sub

    ''' <summary>
    ''' The chosen form's data fields (a row each, and the lists that name a field) and its sections.
    ''' </summary>
    Private Sub LoadForm()
        Dim form As Objects.PublishedForm = Nothing
        ' Only the last published version of the chosen alias is used.
        If Not String.IsNullOrWhiteSpace(ddlForms.SelectedValue) Then form = PublishedForm.GetLastPublished(ddlForms.SelectedValue)
        Dim fields As IEnumerable(Of ControlConfig) = Nothing
        Dim sections As IEnumerable(Of ControlConfig) = Nothing
        ' A form with empty configuration gives no fields or sections, yet the panel below is
        ' still shown because the form exists.
        If form IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(form.Configuration) Then
            fields = Engine.Configuration.ConfigurationManager.GetFieldsConfiguration(form, True)
            sections = Engine.Configuration.ConfigurationManager.GetSelectableDIVS(form)
        End If
        fields = If(fields, Enumerable.Empty(Of ControlConfig))

        rptFields.DataSource = fields
        rptFields.DataBind()
        ' All four dropdowns get the same items: the field's title as text and its alias as value,
        ' so filters, sort keys and charts store aliases.
        For Each fieldList As DropDownList In {ddlFilterField, ddlOrderField, ddlGroupBy, ddlValuesField}
            fieldList.Items.Clear()
            fieldList.Items.AddRange(fields.Select(Function(f) New ListItem(f.TituloOuApelido, f.Apelido)).ToArray())
        Next
        chkSections.Items.Clear()
        If sections IsNot Nothing Then chkSections.Items.AddRange(sections.Select(Function(d) New ListItem(d.Apelido, d.Apelido)).ToArray())
        ' The form-dependent settings are hidden when no published form was found.
        pnlForm.Visible = form IsNot Nothing
    End Sub

    Private Sub rptFields_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rptFields.ItemDataBound
        ' Header, footer and separator rows carry no data item.
        If e.Item.ItemType <> ListItemType.Item AndAlso e.Item.ItemType <> ListItemType.AlternatingItem Then Return
        Dim field = CType(e.Item.DataItem, ControlConfig)
        CType(e.Item.FindControl("hidAlias"), HiddenField).Value = field.Apelido
        CType(e.Item.FindControl("hidDBType"), HiddenField).Value = If(field.DBType, String.Empty)
        ' Encoded because a Label renders its text as raw HTML.
        CType(e.Item.FindControl("lblField"), Label).Text = System.Web.HttpUtility.HtmlEncode(field.TituloOuApelido)
        ' Stored columns are matched to fields by alias, ignoring case.
        Dim stored As ReportField = StoredFields?.FirstOrDefault(Function(f) field.Apelido.Equals(f.Alias, StringComparison.OrdinalIgnoreCase))
        CType(e.Item.FindControl("chkShow"), CheckBox).Checked = stored IsNot Nothing
        CType(e.Item.FindControl("txtFieldTitle"), TextBox).Text = If(stored?.Title, field.TituloOuApelido)
        ' An unstored row is numbered by its position, e.g. the third row gets 3.
        CType(e.Item.FindControl("txtFieldOrder"), TextBox).Text = If(stored IsNot Nothing, CStr(stored.Order), CStr(e.Item.ItemIndex + 1))
        CType(e.Item.FindControl("txtFormat"), TextBox).Text = If(stored?.Format, String.Empty)
        ' Stored filter types are upper-cased to match the dropdown's values; a blank one selects
        ' "NONE".
        CType(e.Item.FindControl("ddlFilterType"), DropDownList).SelectedValue = If(String.IsNullOrWhiteSpace(stored?.FilterType), "NONE", stored.FilterType.ToUpper())
    End Sub

    ''' <summary>
    ''' The columns shown, in the order given and numbered from 1 without gaps, as the module places each
    ''' column by its number.
    ''' </summary>
    Private Function ReadFields() As List(Of ReportField)
        ' Val reads a leading number and gives 0 for text without one, e.g. "2x" gives 2 and "abc"
        ' gives 0. Equal numbers keep the rows' order: checked rows numbered 5, 2, 2 at rows 0, 1,
        ' 2 come out as rows 1, 2, 0.
        Dim chosen = From row As RepeaterItem In rptFields.Items
                     Where CType(row.FindControl("chkShow"), CheckBox).Checked
                     Let order = Val(CType(row.FindControl("txtFieldOrder"), TextBox).Text)
                     Order By order, row.ItemIndex
                     Select New ReportField With {
                         .Alias = CType(row.FindControl("hidAlias"), HiddenField).Value,
                         .DBType = CType(row.FindControl("hidDBType"), HiddenField).Value,
                         .Title = CType(row.FindControl("txtFieldTitle"), TextBox).Text,
                         .Format = CType(row.FindControl("txtFormat"), TextBox).Text,
                         .FilterType = CType(row.FindControl("ddlFilterType"), DropDownList).SelectedValue}
        Dim fields = chosen.ToList()
        For i As Integer = 0 To fields.Count - 1
            ' Renumbered after sorting, so the numbers 5, 2, 2 above become 1, 2, 3.
            fields(i).Order = i + 1
        Next
        Return fields
    End Function

    Private Sub BindLists()
        ' Called after every change, so the grids always show the current view state lists.
        grdFilters.DataSource = Filters
        grdFilters.DataBind()
        grdOrders.DataSource = Orders
        grdOrders.DataBind()
        grdCharts.DataSource = Charts
        grdCharts.DataBind()
    End Sub

    Private Sub btnAddFilter_Click(sender As Object, e As EventArgs) Handles btnAddFilter.Click
        ' A filter needs both a field and a value; otherwise the click is ignored without a
        ' message.
        If String.IsNullOrWhiteSpace(ddlFilterField.SelectedValue) OrElse String.IsNullOrWhiteSpace(txtFilterValue.Text) Then Return
        Dim list = Filters
        ' The GUID lets a delete find this filter whatever its position in the grid.
        list.Add(New ReportFilter With {.Identifier = Guid.NewGuid().ToString(), .Alias = ddlFilterField.SelectedValue, .Operation = ddlOperation.SelectedValue, .Value = txtFilterValue.Text})
        Filters = list
        txtFilterValue.Text = String.Empty
        BindLists()
    End Sub

    Private Sub btnAddOrder_Click(sender As Object, e As EventArgs) Handles btnAddOrder.Click
        If String.IsNullOrWhiteSpace(ddlOrderField.SelectedValue) Then Return
        Dim list = Orders
        ' Appended after the last key, e.g. with two keys the new one gets 3.
        list.Add(New ReportOrder With {.Alias = ddlOrderField.SelectedValue, .Ascending = chkAscending.Checked, .Order = list.Count + 1})
        Orders = list
        BindLists()
    End Sub

    Private Sub btnAddChart_Click(sender As Object, e As EventArgs) Handles btnAddChart.Click
        If String.IsNullOrWhiteSpace(ddlGroupBy.SelectedValue) Then Return
        Dim list = Charts
        list.Add(New ReportChart With {.Identifier = Guid.NewGuid().ToString(), .Title = txtChartTitle.Text, .Order = list.Count + 1, .ChartType = ddlChartType.SelectedValue,
                                       .Width = txtChartWidth.Text, .Height = txtChartHeight.Text, .CSSClass = txtChartCss.Text, .LegendType = ddlLegendType.SelectedValue,
                                       .AddPct = chkAddPct.Checked, .GroupByField = ddlGroupBy.SelectedValue, .ValuesSource = ddlValuesSource.SelectedValue,
                                       .ValuesField = If(ddlValuesSource.SelectedValue = "COUNT", Nothing, ddlValuesField.SelectedValue)})
        Charts = list
        txtChartTitle.Text = String.Empty
        BindLists()
    End Sub

    ''' <summary>
    ''' A filter or a chart is deleted by its identifier, a sort key by its position; the sort keys after it move up.
    ''' </summary>
    Private Sub grdFilters_RowCommand(sender As Object, e As GridViewCommandEventArgs) Handles grdFilters.RowCommand
        If e.CommandName <> "DeleteItem" Then Return
        ' Removes only the filter whose GUID the row passed.
        Filters = Filters.Where(Function(f) f.Identifier <> CStr(e.CommandArgument)).ToList()
        BindLists()
    End Sub

    Private Sub grdOrders_RowCommand(sender As Object, e As GridViewCommandEventArgs) Handles grdOrders.RowCommand
        If e.CommandName <> "DeleteItem" Then Return
        ' The row passes the key's Order number; deleting 2 from keys 1, 2, 3 leaves 1 and 3,
        ' which the loop renumbers to 1 and 2.
        Dim list = Orders.Where(Function(o) o.Order <> CInt(e.CommandArgument)).ToList()
        For i As Integer = 0 To list.Count - 1
            list(i).Order = i + 1
        Next
        Orders = list
        BindLists()
    End Sub

    Private Sub grdCharts_RowCommand(sender As Object, e As GridViewCommandEventArgs) Handles grdCharts.RowCommand
        If e.CommandName <> "DeleteItem" Then Return
        Charts = Charts.Where(Function(c) c.Identifier <> CStr(e.CommandArgument)).ToList()
        BindLists()
    End Sub

    ''' <summary>
    ''' The settings are stored as the module reads them, as FormContainer1 stores the old form module's: the
    ''' content's meta values replaced by the block's settings as JSON.
    ''' </summary>
    Private Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        If String.IsNullOrWhiteSpace(ddlForms.SelectedValue) Then
            ' No form means nothing is saved; the glossary message is shown in a browser alert.
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & MngGlossary.GetText("errselform") & "');", True)
            Return
        End If
        ' Stops when any validator on the page failed, keeping the editor's input.
        If Not Page.IsValid Then Return
        Dim config As New ReportModuleConfig With {
            .ContentId = ContentId,
            .FormAlias = ddlForms.SelectedValue,
            .Title = txtTitle.Text,
            .ReportMode = CType(CInt(ddlReportMode.SelectedValue), ReportModes),
            .ListOnLoad = chkListOnLoad.Checked,
            .PageSize = If(String.IsNullOrWhiteSpace(txtPageSize.Text), 0, CInt(txtPageSize.Text)),
            .AllowViewDetail = chkAllowViewDetail.Checked,
            .AllowAddNewRecord = chkAllowAddNewRecord.Checked,
            .ItemInsertText = txtItemInsertText.Text,
            .AllowExportXLS = chkAllowExportXLS.Checked,
            .AllowExportCSV = chkAllowExportCSV.Checked,
            .CanEdit = lstCanEdit.SelectedValues,
            .CanDelete = lstCanDelete.SelectedValues,
            .CanInsert = lstCanInsert.SelectedValues,
            .ShowSections = String.Join(";", chkSections.Items.Cast(Of ListItem).Where(Function(i) i.Selected).Select(Function(i) i.Value)),
            .Fields = ReadFields(),
            .Filters = Filters,
            .OrderBy = Orders,
            .Charts = Charts}
        Dim contentConfig As DrataVia.ValdaRex.ValueObjects.ContentConfig = DrataVia.ValdaRex.Management.Content.Config.GetInfo(ContentId)
        ' The new table holds only this key, so it is what RestoreValues finds under
        ' "zurireportconfig"; the table is stored in binary form.
        contentConfig.MetaValues = DrataVia.Library.Objects.ConvertObjectToString(New Hashtable From {{"zurireportconfig", JsonConvert.SerializeObject(config)}}, System.Configuration.SettingsSerializeAs.Binary)
        If DrataVia.ValdaRex.Management.Content.Config.Update(contentConfig) Then
            ' The editor window closes and the page refreshes only when the update succeeded;
            ' otherwise a write error is shown and the dialog stays open.
            EditorManager1.CloseRefresh()
        Else
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & Glossary.GetText("errwrite", Nothing) & "');", True)
        End If
    End Sub

End Class
