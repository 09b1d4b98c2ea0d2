' Code-behind for a page that picks a child form and sets which of its fields a grid shows for one
' control of the current form, with a title for each field and drag-and-drop ordering. The current
' form and control come from encrypted query-string values, and FormGrid reads and saves the
' settings by those two values. On first load the dropdown is filled with forms from the current
' form's area, and any saved child form and field list are restored. Choosing a form validates it
' and rebinds the grid. Between postbacks the grid rows hold the editable state: Fields reads the
' row controls back into a list and rebinding writes a list out.
Imports System.Web.UI
Imports Telerik.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.SelbeRa.Management
Imports DrataVia.Library
Imports DrataVia.SelbeRa.Structs
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.Globalization
Imports FormGrid = DrataVia.SelbeRa.Management.FormGrid
Imports DrataVia.ValdaRex.Management

Namespace DrataVia.SelbeRa.UI
Public Class FormGridConfig
    Inherits Page

    ''' <summary>
    ''' Cached decoded form id; 0 means not read yet, so a missing id is looked up again on each
    ''' access.
    ''' </summary>
    Private fid As Integer = 0
    Private cname As String = Nothing
    Private _FormManager As DLFormulario = Nothing

    ''' <summary>
    ''' Decodes the encrypted FormID query value, returning 0 when that value is blank.
    ''' </summary>
    Private Function ReadEncNumber(key As String) As Integer
        Dim result = 0

        Dim str = Request.QueryString("FormID")
        If String.IsNullOrWhiteSpace(str) = False Then result = Encryption.DecNumber(str)

        Return result
    End Function

    Private ReadOnly Property FormId As Integer
        Get
            If fid = 0 Then
                fid = ReadEncNumber("FormID")
            End If

            Return fid
        End Get
    End Property

    ''' <summary>
    ''' Decoded once from the "Controle" query value and cached while the result is non-blank.
    ''' </summary>
    Private ReadOnly Property ControlName As String
        Get
            If String.IsNullOrWhiteSpace(cname) Then
                cname = Encryption.DecQueryStr(Request.QueryString("Controle"))
            End If
            Return cname
        End Get
    End Property

    Private ReadOnly Property FormManager() As DLFormulario
        Get
            If _FormManager Is Nothing Then
                _FormManager = New DLFormulario
            End If

            Return _FormManager
        End Get
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Postbacks rely on the view state of the dropdown and grid, so translations and saved
        ' settings are applied only on the first request.
        If (Page.IsPostBack) = False Then
            LoadTranslations()
            LoadConfiguration()
        End If
    End Sub

    Private Sub ddlForm_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlForm.SelectedIndexChanged
        Dim config = FormGrid.ReadFormGridSettings(FormId, ControlName)
        ' The grid is rebuilt whenever a form is chosen, so the rows always belong to the
        ' selected form.
        If SelectedFormId() > 0 Then
            ' Saved field choices apply only when the chosen form is the one already stored; any
            ' other form starts from Nothing, so it is validated with no prior selection.
            Dim childFields = If(config.ChildFormId = SelectedFormId, config.Fields, Nothing)
            Dim selectedForm = FormManager.GetInfo_FormID(SelectedFormId, UserBaseManager.CurrentUser.Id)
            ' The portal id is looked up through the selected form's area, and the validation
            ' result feeds BindGrid, which shows either the rows or the error list.
            Dim result = FormGrid.ValidateForm(ValdaRex.Management.Area.GetInfo(selectedForm.AreaID).Portal.Id, selectedForm.AreaID, selectedForm.Id, childFields)
            btnSave.Enabled = True
            BindGrid(result)
        End If
    End Sub

    ''' <summary>
    ''' The placeholder item added in LoadForms has an empty value, so picking it yields 0 and the
    ''' save and rebind paths skip it.
    ''' </summary>
    Private Function SelectedFormId() As Integer
        If ddlForm.SelectedValue IsNot Nothing AndAlso IsNumeric(ddlForm.SelectedValue) Then
            Return CInt(ddlForm.SelectedValue)
        Else
            Return 0
        End If
    End Function

    Private Sub LoadTranslations()

        btnCancel.Text = DrataVia.SelbeRa.Management.MngGlossary.GetText("B2")
        btnSave.Text = DrataVia.SelbeRa.Management.MngGlossary.GetText("B4")

        grdFields.Columns.FindByUniqueNameSafe("Name").HeaderText = DrataVia.SelbeRa.Management.MngGlossary.GetText("T77")
        grdFields.Columns.FindByUniqueNameSafe("Display").HeaderText = DrataVia.SelbeRa.Management.MngGlossary.GetText("show")
        grdFields.Columns.FindByUniqueNameSafe("Title").HeaderText = DrataVia.SelbeRa.Management.MngGlossary.GetText("T54")
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        SaveConfiguration()
        ' After saving, a startup script calls the client-side CancelEdit function on the returned
        ' page.
        Page.ClientScript.RegisterStartupScript(Page.GetType, "ClosePage", "CancelEdit();", True)
    End Sub


    Private Sub LoadConfiguration()
        ' Save stays disabled until a child form is restored here or picked in the dropdown.
        btnSave.Enabled = False
        If FormId > 0 Then
            LoadForms()
            Dim config = FormGrid.ReadFormGridSettings(FormId, ControlName)
            If config.ChildFormId > 0 Then
                If ddlForm.Items.FindByValue(config.ChildFormId) IsNot Nothing Then
                    ddlForm.ClearSelection()
                    ddlForm.Items.FindByValue(config.ChildFormId).Selected = True
                Else
                    Dim form = FormManager.GetInfo_FormID(config.ChildFormId, UserBaseManager.CurrentUser.Id)
                    If form IsNot Nothing Then
                        ddlForm.Items.Add(New ListItem(form.Titulo, form.Id))
                        ddlForm.ClearSelection()
                        ddlForm.Items.FindByValue(config.ChildFormId).Selected = True
                    End If
                End If

                ' A restored configuration is bound through FormGrid.LoadConfiguration with the
                ' stored fields, rather than through the validation used when the selection
                ' changes.
                BindGrid(FormGrid.LoadConfiguration(config.ChildFormId, config.Fields))

                btnSave.Enabled = True
            End If
        End If
    End Sub

    Private Sub LoadForms()
        Dim currentForm = FormManager.GetInfo_FormID(FormId, UserBaseManager.CurrentUser.Id)
        ddlForm.DataSource = FormManager.List(UserBaseManager.CurrentUser.Id, currentForm.AreaID, False, True, True)
        ddlForm.DataTextField = "FOR_C_TITULO"
        ddlForm.DataValueField = "FOR_N_CODIGO"
        ddlForm.DataBind()
        ' Inserted after DataBind, so the placeholder stays first even though data binding
        ' replaces the items.
        ddlForm.Items.Insert(0, New ListItem(Glossary.GetText("msgselect", Nothing), String.Empty))
    End Sub

    Private Sub SaveConfiguration()
        If FormId > 0 AndAlso SelectedFormId() > 0 Then
            Dim config = FormGrid.ReadFormGridSettings(FormId, ControlName)
            config.ChildFormId = SelectedFormId
            Dim selectedFields = Fields
            If selectedFields?.Any Then
                ' Only rows with Show ticked are stored, as a Name-to-Title dictionary in the
                ' grid's current order; two rows with the same name would make ToDictionary throw.
                config.Fields = selectedFields.Where(Function(f) f.Show).ToDictionary(Function(f) f.Name, Function(f) f.Title)
            Else
                ' With no rows, the stored field list is cleared instead of keeping the old one.
                config.Fields = Nothing
            End If

            FormGrid.SaveFormGridSettings(FormId, config)
        End If
    End Sub

    Private Sub BindGrid(config As FormGrid.ChildGridConfiguration)
        ' Invalid configurations hide the grid and list each validation error as an item in msg
        ' instead.
        grdFields.Visible = config.IsValid
        If config.IsValid Then
            msg.Text = String.Empty

            ' Hidden fields are dropped, and key fields are never marked mandatory, so their Show
            ' box stays editable; assigning Fields rebinds the grid.
            Fields = config.Fields.Where(Function(f) f.Hidden = False).Select(Function(f) New SelectedField With {.Name = f.Name, .Title = f.Title, .Mandatory = f.Mandatory AndAlso f.IsKey = False, .Show = f.Selected}).ToList
        Else
            msg.Text = $"<ul class='error'><li>{String.Join("</li><li>", config.ValidationErrors)}</li></ul>"
        End If
    End Sub

    Private Sub grdFields_ItemDataBound(sender As Object, e As GridItemEventArgs) Handles grdFields.ItemDataBound
        If e.Item.ItemType = GridItemType.Item OrElse e.Item.ItemType = GridItemType.AlternatingItem Then
            Dim dataItem As SelectedField = TryCast(e.Item.DataItem, SelectedField)
            If dataItem IsNot Nothing Then
                Dim name = TryCast(e.Item.FindControl("lblName"), Label)
                Dim mandatory = TryCast(e.Item.FindControl("hdMandatory"), HiddenField)
                Dim row = TryCast(e.Item.FindControl("chkShow"), CheckBox)
                Dim title = TryCast(e.Item.FindControl("txtTitle"), TextBox)

                ' Stored as text in a hidden field so the flag survives postback and Fields can
                ' read it back.
                If mandatory IsNot Nothing Then mandatory.Value = dataItem.Mandatory
                If row IsNot Nothing Then row.Enabled = Not dataItem.Mandatory
                ' Mandatory rows are always shown ticked and locked, whatever their saved Show
                ' value.
                If row IsNot Nothing Then row.Checked = (dataItem.Show OrElse dataItem.Mandatory)
                If name IsNot Nothing Then name.Text = dataItem.Name
                If title IsNot Nothing Then title.Text = dataItem.Title
            End If
        End If
    End Sub

    Private Sub grdFields_RowDrop(sender As Object, e As GridDragDropEventArgs) Handles grdFields.RowDrop
        Dim items = Fields
        ' Example: rows A,B,C,D,E, with B (1) and D (3) dropped below C (2), gives destIndex 3.
        ' Removing D leaves it at 3. Removing B, which sits before it, lowers it to 2. Inserting
        ' [B,D] at 2 then gives A,C,B,D,E.
        Dim destIndex As Integer = e.DestDataItem.ItemIndex

        If e.DropPosition = GridItemDropPosition.Below Then
            destIndex += 1
        End If

        ' Because we remove the dragged items from the list, the destination index may need to shift up.
        Dim realizedDraggedItems = New List(Of SelectedField)
        ' Removing from the highest index down keeps the indexes of the rows still to be removed
        ' valid, and inserting at 0 puts the dragged rows back in their original order.
        For Each d As GridDataItem In e.DraggedItems.OrderByDescending(Function(i) i.ItemIndex)
            Dim index As Integer = d.ItemIndex
            realizedDraggedItems.Insert(0, items(index))
            items.RemoveAt(index)

            If index < destIndex Then
                destIndex -= 1
            End If
        Next

        ' Prevent artifacts from trying to drop beyond a valid index (blank rows at the end)
        destIndex = Math.Max(0, Math.Min(items.Count, destIndex))

        ' Because the dragged items are now one list, insertion is simple.
        items.InsertRange(destIndex, realizedDraggedItems)
        ' Rebinding the grid is what persists the new order, because Fields reads its state from
        ' the rows.
        Fields = items
    End Sub


    ''' <summary>
    ''' Reads each bound row's controls back into a list, so edits to titles and checkboxes made
    ''' since the last bind are kept; the setter rebinds the grid from a list.
    ''' </summary>
    Private Property Fields As List(Of SelectedField)
        Get
            Dim result As List(Of SelectedField) = Nothing

            If grdFields.Items IsNot Nothing Then
                result = New List(Of SelectedField)
                For Each dataRow As GridDataItem In grdFields.Items
                    Dim row = CType(dataRow, Control)
                    Dim name = TryCast(row.FindControl("lblName"), Label)
                    Dim mandatory = TryCast(row.FindControl("hdMandatory"), HiddenField)
                    Dim show = TryCast(row.FindControl("chkShow"), CheckBox)
                    Dim title = TryCast(row.FindControl("txtTitle"), TextBox)
                    ' The hidden field's "True"/"False" text, written in ItemDataBound, converts
                    ' back to Boolean here.
                    result.Add(New SelectedField With {.Name = name.Text, .Title = title.Text, .Mandatory = mandatory.Value, .Show = show.Checked})
                Next
            End If

            Return result
        End Get
        Set(value As List(Of SelectedField))
            grdFields.DataSource = value
            grdFields.DataBind()
        End Set
    End Property

    Public Class SelectedField
        Public Property Mandatory As Boolean
        Public Property Name As String
        Public Property Show As Boolean
        Public Property Title As String

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim item = TryCast(obj, SelectedField)

            ' Two fields are treated as equal when their names match, ignoring case.
            Return Name?.Equals(item?.Name, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class
End Class
End Namespace
