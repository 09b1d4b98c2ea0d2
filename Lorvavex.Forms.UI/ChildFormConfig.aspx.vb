' The page picks a child form and which of its fields become grid columns, and stores the result
' in the current configuration of the EditorModal master page. On the first request it sets
' localized texts, restores any saved setup and fills the form list. The column list is kept in
' control state across postbacks. Choosing a form or ticking section checkboxes rebinds the field
' dropdown. Adding a field moves it from the dropdown into the grid, deleting it moves it back,
' and dragging rows reorders the grid. Every rebuild first runs UpdateGridValues so that edits
' typed into grid rows are not lost, and Save writes everything back through the master.
Imports Telerik.Web.UI
Imports Lorvavex.Forms.Engine.Configuration
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Structs
Imports Lorvavex.Forms.Management

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class ChildFormConfig
    Inherits Page

#Region " StateManagment "

    ''' <summary>
    ''' Serializable wrapper that carries the column list together with the base control state.
    ''' ASP.NET keeps control state even when view state is disabled.
    ''' </summary>
    <Serializable()>
    Private Class OutputsControlState

        Public Property GridColumns As List(Of ControlConfig.GridColumn)
        Public Property [BaseState] As Object

    End Class

    ''' <summary>
    ''' Stores the backing field rather than the property, so a list that was never created is saved
    ''' as Nothing instead of as an empty list.
    ''' </summary>
    Protected Overrides Function SaveControlState() As Object
        Return New OutputsControlState With {
            .BaseState = MyBase.SaveControlState(),
            .GridColumns = _GridColumns
        }
    End Function

    ''' <summary>
    ''' When the saved state is not the wrapper, it is passed to the base class unchanged. Otherwise
    ''' the wrapper is unwrapped first and the column list is restored.
    ''' </summary>
    Protected Overrides Sub LoadControlState(savedState As Object)
        Dim _ParentState As Object = savedState
        Dim cs = TryCast(savedState, OutputsControlState)

        If Not cs Is Nothing Then
            _ParentState = cs.BaseState
            _GridColumns = cs.GridColumns
        End If

        MyBase.LoadControlState(_ParentState)
    End Sub

    Protected Overrides Sub OnInit(e As EventArgs)
        ' Without this registration ASP.NET never calls SaveControlState or LoadControlState, and
        ' the column list would be lost on every postback.
        Page.RegisterRequiresControlState(Me)
        MyBase.OnInit(e)
    End Sub

#End Region

#Region " Private Properties "

    ''' <summary>
    ''' CType throws InvalidCastException if the page runs under a master page that is not an
    ''' EditorModal.
    ''' </summary>
    Public ReadOnly Property FormControl As EditorModal
        Get
            Return CType(Master, EditorModal)
        End Get
    End Property

    ''' <summary>
    ''' True only when the ChildMode property is exactly "GRID", which is a case-sensitive match. A
    ''' missing property falls back to "POPUP" and gives False.
    ''' </summary>
    Public ReadOnly Property IsFormGrid() As Boolean
        Get
            Return (FormControl.CurrentConfig.GetPropertyValue(Of String)("ChildMode", "POPUP") = "GRID")
        End Get
    End Property

    Private _GridColumns As List(Of ControlConfig.GridColumn)
    ''' <summary>
    ''' The getter creates an empty list when the field is Nothing, so callers going through the
    ''' property never get Nothing. AddFieldToGrid and SaveControlState read the field directly
    ''' instead.
    ''' </summary>
    Public Property GridColumns() As List(Of ControlConfig.GridColumn)
        Get
            If _GridColumns Is Nothing Then
                _GridColumns = New List(Of ControlConfig.GridColumn)
            End If

            Return _GridColumns
        End Get
        Set(value As List(Of ControlConfig.GridColumn))
            _GridColumns = value
        End Set
    End Property

#End Region

#Region " Page Events "

    ''' <summary>
    ''' Setup runs only on the first request. Postbacks rely on control state and on the controls'
    ''' own view state. The cache headers are sent on every response, so the browser does not reuse
    ''' a stale copy of the editor.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then
            TrataRegionalization()
            LoadConfiguration()
            LoadFormsList()
        End If

        Response.Cache.SetExpires(DateTime.Now.AddMinutes(-1))
        Response.Cache.SetCacheability(HttpCacheability.Private)
        Response.Cache.SetValidUntilExpires(False)
        Response.Cache.SetNoStore()
    End Sub

    ''' <summary>
    ''' Sets labels, buttons and grid headers from glossary keys and hides the section panel. It
    ''' then binds an empty field list, which leaves only the placeholder entry in the dropdown.
    ''' </summary>
    Private Sub TrataRegionalization()
        lblFormSel.Text = MngGlossary.GetText("selectform")
        btnCancel.Text = MngGlossary.GetText("B2")
        btnSave.Text = MngGlossary.GetText("B1")
        btnAddField.Text = MngGlossary.GetText("addfield")
        btnAddAll.Text = MngGlossary.GetText("addall")
        grdFields.MasterTableView.NoMasterRecordsText = MngGlossary.GetText("errnofield")
        grdFields.Columns.FindByUniqueNameSafe("Name").HeaderText = MngGlossary.GetText("T77")
        grdFields.Columns.FindByUniqueNameSafe("Title").HeaderText = MngGlossary.GetText("T54")
        grdFields.Columns.FindByUniqueNameSafe("Counter").HeaderText = MngGlossary.GetText("count")
        grdFields.Columns.FindByUniqueNameSafe("ShowSum").HeaderText = MngGlossary.GetText("sum")
        grdFields.Columns.FindByUniqueNameSafe("SortOrder").HeaderText = MngGlossary.GetText("sortorder")
        grdFields.Columns.FindByUniqueNameSafe("Tooltip").HeaderText = MngGlossary.GetText("tooltip")
        phSelDIVs.Visible = False
        lblseldivs.Text = MngGlossary.GetText("seldivs")
        BindFields(Nothing)
    End Sub

    ''' <summary>
    ''' Fills ddlChildForm with the forms of the area that the edited form belongs to.
    ''' </summary>
    Private Sub LoadFormsList()
        EditorTools.UpdateFormsDropDownList(ddlChildForm, FormControl.FormConfigInfo.AreaId)
    End Sub

    Private Sub ddlChildForm_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlChildForm.SelectedIndexChanged
        LoadFields()
    End Sub

    ''' <summary>
    ''' Resets the field dropdown and the section checkboxes, then loads the last published version
    ''' of the selected form. If that form has selectable sections, the panel is shown and the
    ''' sections named in seldivs are ticked, matched by text against the semicolon-separated list.
    ''' Only the fields of those sections are then bound. A form without sections binds all of its
    ''' fields. UpdateControls runs in every case, including when no form is selected.
    ''' </summary>
    Private Sub LoadFields(Optional seldivs As String = Nothing)
        BindFields(Nothing)
        phSelDIVs.Visible = False
        chkDIVs.DataSource = Nothing
        chkDIVs.DataBind()

        If Not String.IsNullOrWhiteSpace(ddlChildForm.SelectedValue) Then
            Dim frm = PublishedForm.GetLastPublished(ddlChildForm.SelectedValue)

            If Not frm Is Nothing AndAlso Not String.IsNullOrWhiteSpace(frm.Configuration) Then
                Dim ctrlcol = ConfigurationManager.GetSelectableDIVS(frm)

                If If(ctrlcol?.Any(), False) Then
                    chkDIVs.DataTextField = "Apelido"
                    chkDIVs.DataValueField = "Identifier"
                    chkDIVs.DataSource = ctrlcol
                    chkDIVs.DataBind()
                    phSelDIVs.Visible = True

                    If Not String.IsNullOrWhiteSpace(seldivs) Then
                        For Each s In seldivs.Split(";"c)
                            If chkDIVs.Items.FindByText(s) IsNot Nothing Then
                                chkDIVs.Items.FindByText(s).Selected = True
                            End If
                        Next
                    Else
                        ' Passes the same "-" value that LoadDIVs uses when no checkbox is ticked.
                        seldivs = "-"
                    End If

                    BindFields(GetDIVChildControls(frm, seldivs))
                Else
                    BindFields(GetFieldsConfiguration(frm))
                End If
            End If
        End If

        UpdateControls()
    End Sub

    ''' <summary>
    ''' Rebinds the dropdown with the fields sorted by Apelido, shown as text with Identifier as
    ''' value, and puts a placeholder with an empty value at index 0. It then drops any column whose
    ''' field name is no longer in the dropdown. Columns already in the grid are still listed at
    ''' this point, because UpdateControls removes them only afterwards.
    ''' </summary>
    Private Sub BindFields(fields As IEnumerable(Of ControlConfig))
        ddlfields.Items.Clear()
        Dim hasFields = True

        If fields Is Nothing OrElse Not fields.Any() Then
            ddlfields.DataSource = New List(Of ControlConfig)
            ddlfields.DataBind()
            hasFields = False
        Else
            ddlfields.DataTextField = "Apelido"
            ddlfields.DataValueField = "Identifier"
            ddlfields.DataSource = fields.Select(Function(f) f).OrderBy(Function(f) f.Apelido)
            ddlfields.DataBind()
        End If

        ddlfields.Items.Insert(0, New ListItem(MngGlossary.GetText("seladd"), String.Empty))

        ' Not applies to the whole comparison, so together with the getter's non-Nothing list this
        ' is true only when there are fields and at least one column.
        If hasFields AndAlso Not GridColumns?.Any() = False Then
            If ddlfields.Items.Count = 1 Then
                GridColumns = New List(Of ControlConfig.GridColumn)
                Exit Sub
            End If

            Dim columns As New List(Of String)

            For Each c In GridColumns.Select(Function(col) col).OrderBy(Function(col) col.Order)
                ' The dropdown text is Apelido, which is the same value AddFieldToGrid stores as
                ' FieldName, so matching by text finds existing columns.
                If ddlfields.Items.FindByText(c.FieldName) Is Nothing Then
                    columns.Add(c.FieldName)
                End If
            Next

            If columns?.Any() Then
                ' Keeps the surviving columns and renumbers their Order. Example: columns X, Y, Z
                ' with orders 1, 2, 3 where Y is missing from the dropdown become X, Z with orders
                ' 1, 2. If no column survives, the list is emptied.
                Dim grdItms = (From g In GridColumns Where Not (columns.Contains(g.FieldName)) Select g)

                If grdItms?.Any() Then
                    GridColumns = grdItms.ToList()
                    For i As Integer = 0 To GridColumns.Count - 1
                        GridColumns(i).Order = i + 1
                    Next

                    Exit Sub
                End If

                GridColumns = New List(Of ControlConfig.GridColumn)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Looks up the field's module by identifier and returns its ShowOnFormGrid flag. It is used to
    ''' filter fields in grid mode.
    ''' </summary>
    Private Function ShowOnGrid(moduleGUID As String) As Boolean
        Dim mod1 = FormModule.GetModule(moduleGUID)

        Return mod1.ShowOnFormGrid
    End Function
    Private Sub chkDIVs_SelectedIndexChanged(sender As Object, e As EventArgs) Handles chkDIVs.SelectedIndexChanged
        LoadDIVs()
    End Sub

    ''' <summary>
    ''' Rebinds the dropdown with the fields of the ticked sections, joined with ";", or with "-"
    ''' when none is ticked. It reloads the last published form each time.
    ''' </summary>
    Private Sub LoadDIVs()
        Dim [params] As IEnumerable(Of String) = (From chk As ListItem In chkDIVs.Items.Cast(Of Object)() Where chk.Selected Select chk.Text)
        Dim frm = PublishedForm.GetLastPublished(ddlChildForm.SelectedValue)
        Dim seldivs As String = "-"

        If [params]?.Any() Then
            seldivs = String.Join(";", [params])
        End If

        BindFields(GetDIVChildControls(frm, seldivs))
        UpdateControls()
    End Sub

    ''' <summary>
    ''' Runs only when the saved configuration already has columns. The form dropdown is reduced to
    ''' the saved form and disabled, so it cannot be changed. GridColumns is restored before
    ''' LoadFields so that BindFields prunes against it and UpdateControls removes the used fields
    ''' from the dropdown.
    ''' </summary>
    Private Sub LoadConfiguration()
        If If(FormControl.CurrentConfig.GridColumns?.Any(), False) Then
            Dim alias1 As String = FormControl.CurrentConfig.GetPropertyValue(Of String)("ChildFormAlias", String.Empty)

            If Not String.IsNullOrWhiteSpace(alias1) Then
                Dim frm = FormManagement.GetByAlias(alias1)

                If Not frm Is Nothing Then
                    ddlChildForm.Items.Clear()
                    ddlChildForm.Items.Add(New ListItem(frm.Titulo, frm.Apelido))
                    ddlChildForm.SelectedIndex = 0
                    ddlChildForm.Enabled = False
                    GridColumns = FormControl.CurrentConfig.GridColumns.ToList()
                    LoadFields(FormControl.CurrentConfig.GetPropertyValue(Of String)("ChildFormDIVs", String.Empty))
                    UpdateControls()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Starts at index 1 to skip the placeholder. Each listed field is matched by Apelido against
    ''' the full field configuration of the published form, and any entry with no match is skipped.
    ''' UpdateControls then removes the added fields from the dropdown.
    ''' </summary>
    Private Sub btnAddAll_Click(sender As Object, e As EventArgs) Handles btnAddAll.Click
        If ddlfields.Items.Count > 1 Then
            Dim ctr = PublishedForm.GetLastPublished(ddlChildForm.SelectedValue)
            Dim ctrlcol = GetFieldsConfiguration(ctr)

            If If(ctrlcol?.Any(), False) Then
                For i As Integer = 1 To ddlfields.Items.Count - 1
                    Dim lit = ddlfields.Items(i).Text
                    Dim ctrl = ctrlcol.Where(Function(f) f.Apelido.Equals(lit)).Select(Function(f) f).FirstOrDefault()

                    If Not ctrl Is Nothing Then
                        AddFieldToGrid(ctrl)
                    End If
                Next

                UpdateControls()
            End If
        End If
    End Sub

    ''' <summary>
    ''' An empty SelectedValue means the placeholder is selected. The field is then found by the
    ''' selected item's text, not by its value.
    ''' </summary>
    Private Sub btnAddField_Click(sender As Object, e As EventArgs) Handles btnAddField.Click
        If Not String.IsNullOrWhiteSpace(ddlfields.SelectedValue) Then
            Dim ctr = PublishedForm.GetLastPublished(ddlChildForm.SelectedValue)
            Dim ctrlcol = GetFieldsConfiguration(ctr)

            If Not ctrlcol Is Nothing AndAlso ctrlcol.Any() Then
                Dim ctrl = ctrlcol.Where(Function(f) f.Apelido.Equals(ddlfields.SelectedItem.Text)).Select(Function(f) f).FirstOrDefault()

                If Not ctrl Is Nothing Then
                    AddFieldToGrid(ctrl)
                    UpdateControls()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' New columns are appended with Order set to Count + 1, so orders stay 1..n. Example: with two
    ''' columns already present, the new one gets 3. The Required flag is copied from the field, and
    ''' SortOrder starts at 0.
    ''' </summary>
    Private Sub AddFieldToGrid(newField As ControlConfig)
        If _GridColumns Is Nothing Then
            _GridColumns = New List(Of ControlConfig.GridColumn)
        End If

        _GridColumns.Add(New ControlConfig.GridColumn() With {
                                .DBType = newField.DBType,
                                .FieldName = newField.Apelido,
                                .FieldTitle = newField.TituloOuApelido,
                                .Order = _GridColumns.Count + 1,
                                .SortOrder = 0,
                                .Required = newField.Obrigatorio
                            })
    End Sub

    ''' <summary>
    ''' UpdateGridValues must run before the grid is rebound, because DataBind replaces the rows
    ''' that hold the user's unsaved edits.
    ''' </summary>
    Private Sub UpdateControls()
        UpdateGridValues()

        If GridColumns?.Any() Then

            For Each fdfld In GridColumns
                Dim lit = ddlfields.Items.FindByText(fdfld.FieldName)

                If Not lit Is Nothing Then
                    ddlfields.Items.Remove(lit)
                End If
            Next

            grdFields.DataSource = _GridColumns
            grdFields.DataBind()
        Else
            grdFields.DataSource = New List(Of ControlConfig.GridColumn)
            grdFields.DataBind()
        End If

    End Sub

    ''' <summary>
    ''' Matches each grid row to its column through the lblAlias label. A blank title falls back to
    ''' the field name, a blank order becomes 0, and any other order text is converted with CInt.
    ''' </summary>
    Private Sub UpdateGridValues()
        For Each itm As GridDataItem In grdFields.Items
            Dim lblName = DirectCast(itm.FindControl("lblAlias"), Label)
            Dim field = GridColumns?.Where(Function(c) c.FieldName.Equals((lblName.Text))).Select(Function(c) c).FirstOrDefault()

            If Not field Is Nothing Then
                Dim txtTitle = DirectCast(itm.FindControl("txtTitle"), TextBox)
                field.FieldTitle = If(String.IsNullOrWhiteSpace(txtTitle.Text), lblName.Text, txtTitle.Text)
                Dim chkCntr = DirectCast(itm.FindControl("chkCounter"), CheckBox)
                field.AddCounter = chkCntr.Checked
                Dim chkSum = DirectCast(itm.FindControl("chkSum"), CheckBox)
                field.AddSum = chkSum.Checked
                Dim txtSort = DirectCast(itm.FindControl("txtOrder"), TextBox)
                field.SortOrder = If(String.IsNullOrWhiteSpace(txtSort.Text), 0, CInt(txtSort.Text))
                Dim txtTool = DirectCast(itm.FindControl("txtTooltip"), TextBox)
                field.Tooltip = txtTool.Text
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fills each row from its column. The sum checkbox is shown only for int and decimal types,
    ''' the order box is rendered as an HTML number input, and the delete button carries the field
    ''' name as its command argument.
    ''' </summary>
    Private Sub grdFields_ItemDataBound(sender As Object, e As GridItemEventArgs) Handles grdFields.ItemDataBound
        If e.Item.ItemType = GridItemType.Item OrElse e.Item.ItemType = GridItemType.AlternatingItem Then
            Dim field1 = CType(e.Item.DataItem, ControlConfig.GridColumn)
            Dim lblName = DirectCast(e.Item.FindControl("lblAlias"), Label)
            lblName.Text = field1.FieldName
            Dim hidRequired = DirectCast(e.Item.FindControl("hidRequired"), HiddenField)
            hidRequired.Value = field1.Required.ToString()
            Dim txtTitle = DirectCast(e.Item.FindControl("txtTitle"), TextBox)
            txtTitle.Text = field1.FieldTitle
            Dim chkCntr = DirectCast(e.Item.FindControl("chkCounter"), CheckBox)
            chkCntr.Checked = field1.AddCounter
            Dim chkSum = DirectCast(e.Item.FindControl("chkSum"), CheckBox)
            chkSum.Visible = IsNumericType(field1.DBType)
            chkSum.Checked = field1.AddSum
            Dim txtSort = DirectCast(e.Item.FindControl("txtOrder"), TextBox)
            txtSort.Attributes.Add("type", "number")
            txtSort.Text = field1.SortOrder.ToString()
            Dim txtTool = DirectCast(e.Item.FindControl("txtTooltip"), TextBox)
            txtTool.Text = field1.Tooltip
            Dim btnDel = DirectCast(e.Item.FindControl("btnDel"), ImageButton)
            btnDel.CommandName = "DELITEM"
            btnDel.CommandArgument = field1.FieldName
        End If
    End Sub

    ''' <summary>
    ''' Each dragged row is removed from highest index to lowest, so the indexes still to be removed
    ''' stay valid. Inserting each one at position 0 keeps the dragged rows in their original order.
    ''' Every removal before the drop point moves that point back by one. Example: with
    ''' A,B,C,D, dropping B below D gives 4, then 3 after removing B, so the result is A,C,D,B.
    ''' </summary>
    Private Sub grdFields_RowDrop(sender As Object, e As GridDragDropEventArgs) Handles grdFields.RowDrop
        ' Captures pending edits first, because UpdateControls at the end rebinds the grid. Order
        ' values are not renumbered here; UpdatColumnOrder does that at save time from the row
        ' order.
        UpdateGridValues()

        Dim lst = GridColumns
        Dim insertIndex = e.DestDataItem.ItemIndex

        If e.DropPosition = GridItemDropPosition.Below Then
            insertIndex += 1
        End If

        Dim draggedLines As New List(Of ControlConfig.GridColumn)

        For Each dragedItem As GridDataItem In e.DraggedItems.OrderByDescending(Function(i) i.ItemIndex)
            Dim index = dragedItem.ItemIndex
            draggedLines.Insert(0, lst(index))
            lst.RemoveAt(index)
            If index < insertIndex Then insertIndex -= 1
        Next

        ' Clamps the index to 0..Count, because InsertRange throws outside that range.
        insertIndex = Math.Max(0, Math.Min(lst.Count, insertIndex))
        lst.InsertRange(insertIndex, draggedLines)
        GridColumns = lst

        UpdateControls()
    End Sub

    ''' <summary>
    ''' The column is put back at the end of the dropdown with its name as both text and value.
    ''' Later matching goes by text, so the value only needs to be non-empty. Columns after the
    ''' deleted one move up by one to keep orders contiguous. Example: orders 1, 2, 3, deleting 2,
    ''' give 1, 2.
    ''' </summary>
    Private Sub grdFields_ItemCommand(sender As Object, e As GridCommandEventArgs) Handles grdFields.ItemCommand
        If e.CommandName = "DELITEM" Then
            UpdateGridValues()
            Dim field1 = GridColumns.Where(Function(c) c.FieldName.Equals((e.CommandArgument))).Select(Function(c) c).FirstOrDefault()

            If Not field1 Is Nothing Then
                'Adds it back to combo
                ddlfields.Items.Add(New ListItem(field1.FieldName, field1.FieldName))
                Dim nOrder = field1.Order
                _GridColumns.Remove(field1)

                For Each f As ControlConfig.GridColumn In (From g1 In GridColumns Where g1.Order > nOrder Select g1)
                    f.Order -= 1
                Next

                UpdateControls()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Trimmed, case-insensitive comparison against "int" and "decimal" only.
    ''' </summary>
    Private Function IsNumericType(dbType As String) As Boolean
        If String.IsNullOrWhiteSpace(dbType) Then
            Return False
        Else
            Return (dbType.ToLower().Trim().Equals("int") OrElse dbType.ToLower().Trim().Equals("decimal"))
        End If
    End Function

    ''' <summary>
    ''' Validation failures show a glossary message through a startup alert and stop the save. The
    ''' sections property is written only when the section panel is visible; otherwise its previous
    ''' value is left as it was. After saving, the client script CancelEdit is run.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        If String.IsNullOrWhiteSpace(ddlChildForm.SelectedValue) Then
            ClientScript.RegisterStartupScript(GetType(String), "ValidationError", $"alert('{MngGlossary.GetText("errselform")}');", True)
            Exit Sub
        End If

        If GridColumns Is Nothing OrElse GridColumns.Count = 0 Then
            ClientScript.RegisterStartupScript(GetType(String), "ValidationError", $"alert('{MngGlossary.GetText("errselcol")}');", True)
            Exit Sub
        End If

        FormControl.CurrentConfig.SetPropertyValue("ChildFormAlias", ddlChildForm.SelectedValue)

        If phSelDIVs.Visible Then
            Dim [params] As IEnumerable(Of String) = (From chk As ListItem In chkDIVs.Items.Cast(Of Object)() Where chk.Selected Select chk.Text)

            If If([params]?.Any(), False) Then
                FormControl.CurrentConfig.SetPropertyValue("ChildFormDIVs", String.Join(";", [params]))
            Else
                FormControl.CurrentConfig.SetPropertyValue("ChildFormDIVs", String.Empty)
            End If
        End If

        UpdateGridValues()
        UpdatColumnOrder()
        FormControl.CurrentConfig.GridColumns = GridColumns
        FormControl.SaveCurrentConfig()
        Page.ClientScript.RegisterStartupScript(Page.GetType(), "ClosePage", "CancelEdit();", True)
    End Sub

    ''' <summary>
    ''' Numbers the columns 1..n in the order their rows appear in the grid, so a drag reordering is
    ''' saved. First() throws if a row has no matching column.
    ''' </summary>
    Private Sub UpdatColumnOrder()
        Dim nOrder As Integer = 1

        For Each row1 As GridDataItem In grdFields.MasterTableView.Items
            Dim lblName = DirectCast(row1.FindControl("lblAlias"), Label)
            GridColumns.Where(Function(c) c.FieldName.Equals((lblName.Text))).Select(Function(c) c).First().Order = nOrder
            nOrder += 1
        Next

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Page.ClientScript.RegisterStartupScript(Page.GetType(), "ClosePage", "CancelEdit();", True)
    End Sub

    ''' <summary>
    ''' Runs after the event handlers, so both add buttons reflect the final dropdown. They are
    ''' enabled only when something besides the placeholder is listed.
    ''' </summary>
    Private Sub ChildFormConfig_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        btnAddField.Enabled = (ddlfields.Items.Count > 1)
        btnAddAll.Enabled = btnAddField.Enabled
    End Sub

    ''' <summary>
    ''' In grid mode, asks ConfigurationManager with False and keeps only fields whose module has
    ''' ShowOnFormGrid set. Otherwise it passes True and applies no filter.
    ''' </summary>
    Private Function GetFieldsConfiguration(formInfo As IFormConfigInfo) As IEnumerable(Of ControlConfig)
        If IsFormGrid Then
            Return ConfigurationManager.GetFieldsConfiguration(formInfo, False).Where(Function(f) ShowOnGrid(f.ModuleIdentifier)).Select(Function(f) f)
        Else
            Return ConfigurationManager.GetFieldsConfiguration(formInfo, True)
        End If
    End Function

    ''' <summary>
    ''' Same filtering as GetFieldsConfiguration, applied to the fields of the sections named in
    ''' divAlias. divAlias is either a ";"-joined list of names or "-".
    ''' </summary>
    Private Function GetDIVChildControls(formInfo As IFormConfigInfo, divAlias As String) As IEnumerable(Of ControlConfig)

        If IsFormGrid Then
            Return ConfigurationManager.GetDIVChildControls(formInfo, divAlias, False).Where(Function(f) ShowOnGrid(f.ModuleIdentifier)).Select(Function(f) f)
        Else
            Return ConfigurationManager.GetDIVChildControls(formInfo, divAlias, True)
        End If
    End Function

#End Region

End Class
