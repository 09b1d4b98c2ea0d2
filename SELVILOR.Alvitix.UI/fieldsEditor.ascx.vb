' Lets a user manage the fields of one mobile form shown in a Telerik grid: add fields by type,
' delete them, reorder them by drag and drop, and open a field's configuration. The form id and
' the owning AlvitixMobileEdit are both found through the parent chain. Every change goes through
' Management.FormField and then reloads the grid through LoadFields. Client script from
' PageScripts posts back through lnkRefreshGrid so the page can refresh the grid after editing
' elsewhere.
Imports System.Text
Imports System.Web.UI.WebControls
Imports DrataVia.Library
Imports DrataVia.Globalization
Imports DrataVia.Monitoring
Imports telerikGridEvents = Telerik.Web.UI
Imports SELVILOR.Alvitix.Objects
Imports SELVILOR.Alvitix.Management

Partial Public Class fieldsEditor
    Inherits System.Web.UI.UserControl

    Private ReadOnly Property FormId As Integer
        Get
            Return EditorForm.FormId
        End Get
    End Property

    Public ReadOnly Property EditorForm() As AlvitixMobileEdit
        Get
            ' The control must sit exactly four levels below a AlvitixMobileEdit; any other nesting
            ' makes this cast throw InvalidCastException.
            Return CType(Me.Parent.Parent.Parent.Parent, AlvitixMobileEdit)
        End Get
    End Property


    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' The grid is bound only on the first request; on postbacks it keeps its state until an
        ' add, delete, drop or refresh rebinds it. A FormId of zero or less binds nothing.
        If Not Page.IsPostBack Then
            LoadGlobalization()
            If FormId > 0 Then LoadFields()
        End If
    End Sub

    Private Sub LoadGlobalization()
        Me.grdFields.Columns.FindByUniqueNameSafe("FIELDTYPE").HeaderText = MngGlossary.GetText("controltype")
        Me.grdFields.Columns.FindByUniqueNameSafe("TITLE").HeaderText = MngGlossary.GetText("title")
        Me.grdFields.Columns.FindByUniqueNameSafe("COLUMNNAME").HeaderText = MngGlossary.GetText("columnname")
        Me.grdFields.Columns.FindByUniqueNameSafe("GROUPNAME").HeaderText = MngGlossary.GetText("groupname")

        ' LoadFields calls this again, so headers are reset before every rebind.
        Me.grdFields.MasterTableView.NoMasterRecordsText = MngGlossary.GetText("nofields")
    End Sub

    Public Function PageScripts() As String

        Dim sb As New StringBuilder

        sb.AppendLine("function RefreshControlGrid() {")
        ' UniqueID gives the server-side postback target, so calling RefreshControlGrid raises
        ' lnkRefreshGrid.Click, which reloads the fields.
        sb.AppendFormat(" __doPostBack('{0}','');", Me.lnkRefreshGrid.UniqueID)
        sb.AppendLine("}")

        Return sb.ToString
    End Function

    Public Function AddControl(ByVal controlType As String) As String

        ' Matching is case-insensitive through ToLower. An unrecognised type creates nothing and
        ' returns Nothing.
        Select Case controlType.ToLower

            Case "actionfield"
                Return CreateNewField("SELVILOR.Alvitix.Objects.ActionField", MngGlossary.GetText("action"))

            Case "checkboxfield"
                Return CreateNewField("SELVILOR.Alvitix.Objects.CheckBoxField", MngGlossary.GetText("checkbox"))

            Case "datetimefield"
                Return CreateNewField("SELVILOR.Alvitix.Objects.DateTimeField", MngGlossary.GetText("dttime"))

            Case "groupdelimeter"
                Return CreateNewField("SELVILOR.Alvitix.Objects.GroupDelimeter", MngGlossary.GetText("delimeter"))

            Case "labelfield"
                Return CreateNewField("SELVILOR.Alvitix.Objects.LabelField", MngGlossary.GetText("label"))

            Case "locationfield"
                Return CreateNewField("SELVILOR.Alvitix.Objects.LocationField", MngGlossary.GetText("location"))

            Case "mapfield"
                Return CreateNewField("SELVILOR.Alvitix.Objects.MapField", MngGlossary.GetText("map"))

            Case "qrcodefield"
                Return CreateNewField("SELVILOR.Alvitix.Objects.QRCodeField", MngGlossary.GetText("qrcode"))

            Case "scalefield"
                Return CreateNewField("SELVILOR.Alvitix.Objects.ScaleField", MngGlossary.GetText("slider"))

            Case "selectionfield"
                Return CreateNewField("SELVILOR.Alvitix.Objects.SelectionField", MngGlossary.GetText("selection"))

            Case "attachmentfield"
                Return CreateNewField("SELVILOR.Alvitix.Objects.AttachmentField", MngGlossary.GetText("attachment"))

            Case "textboxfield"
                Return CreateNewField("SELVILOR.Alvitix.Objects.TextBoxField", MngGlossary.GetText("txtbox"))

            Case Else
                Return Nothing

        End Select

    End Function

    ''' <summary>
    ''' Returns Nothing on success, or a localized error message for the caller to show.
    ''' </summary>
    Private Function CreateNewField(ByVal controlClass As String, ByVal fieldName As String) As String

        Try

            Dim frmFields As IEnumerable(Of Objects.FormField) = Management.FormField.List(FormId, True, Nothing, True)
            Dim fieldPos As Integer = 1

            If Not frmFields Is Nothing Then
                ' The suffix counts existing fields of the same class, so with two TextBoxField
                ' rows already present the new one gets position 3.
                fieldPos = (From f In frmFields Where f.ControlClass = controlClass Select f).Count + 1
            End If

            Dim newFld As Objects.FormField = New Objects.FormField() With {.Title = String.Format("{0} {1}", Text.ClearString(fieldName).ToUpper, fieldPos),
                                                            .Name = String.Format("{0}{1}", Text.ClearString(fieldName).ToUpper, fieldPos)}
            newFld.ColumnName = newFld.Name
            newFld.ControlClass = controlClass
            newFld.DefaultValue = String.Empty
            newFld.Delete = False
            newFld.FieldType = Objects.Constants.FieldTypeValues.UserDefined
            newFld.FormId = FormId
            newFld.IsRequired = False
            ' The grid's row count plus one places the new field after every listed row.
            newFld.Order = grdFields.Items.Count + 1

            Management.FormField.Create(newFld, Me.EditorForm.CompatibleMode)

            LoadFields()

            Return Nothing

        Catch ex As Objects.Exceptions.FieldExistsException
            ' A duplicate field gets its own message. Any other failure is logged and reported as
            ' a generic save error.
            Return MngGlossary.GetText("errdupfield")
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.Error, "Alvitix.Fields.CreateNewField", ex.ToString, EventCodes.AlvitixSaveFieldError, Nothing)
            Return MngGlossary.GetText("errssaveform")
        End Try

    End Function

    Public Sub LoadFields()

        LoadGlobalization()

        Dim fields As IEnumerable(Of Objects.FormField) = Management.FormField.List(FormId, True, Nothing, True)

        ' Fields whose class ends in "SystemField" are hidden, and the rest are sorted by Order.
        ' IndexAndLoad applies the same filter when renumbering.
        Me.grdFields.DataSource = (From f In fields Where Not f.ControlClass.EndsWith("SystemField") Select f Order By f.Order)
        Me.grdFields.DataBind()

    End Sub

    Private Sub grdFields_ItemCommand(ByVal sender As Object, ByVal e As telerikGridEvents.GridCommandEventArgs) Handles grdFields.ItemCommand

        If e.CommandName = "DELETEFIELD" Then
            Management.FormField.Delete(CInt(e.CommandArgument))
            ' Passing index 0 renumbers the remaining fields so no gap is left by the deleted one.
            IndexAndLoad(CInt(e.CommandArgument), 0)
            EditorForm.ClearFieldsConfig()
        End If

    End Sub

    Private Sub grdFields_ItemDataBound(ByVal sender As Object, ByVal e As Telerik.Web.UI.GridItemEventArgs) Handles grdFields.ItemDataBound

        ' Only data rows are filled. Header, footer and other grid items have no FormField data
        ' item.
        If e.Item.ItemType = Telerik.Web.UI.GridItemType.AlternatingItem OrElse e.Item.ItemType = Telerik.Web.UI.GridItemType.Item Then

            Dim field As Objects.FormField = e.Item.DataItem

            Dim imagen As Image = e.Item.FindControl("imgTipo")
            imagen.ImageUrl = EditorForm.GetClassImage(field.ControlClass)

            ' Seteo el link del Delete

            Dim btn As Button = e.Item.FindControl("btnDel")
            ' The browser confirm dialog cancels the postback when the user declines.
            btn.Attributes.Add("onclick", String.Format("return confirm('{0}');", MngGlossary.GetText("confdelcontrol")))
            btn.CommandArgument = field.Id.ToString
            btn.CommandName = "DELETEFIELD"
            ' The glossary text is used as a format string; filling its placeholder with an empty
            ' string and trimming leaves the bare label.
            btn.Text = String.Format(Glossary.GetText("delete", Nothing), String.Empty).Trim

            btn.ToolTip = btn.Text

            ' Seteo el fieldId usando el field oculto
            Dim fldId As HiddenField = e.Item.FindControl("fieldId")
            ' grdFields_RowDrop reads this hidden value to know which field was dragged.
            fldId.Value = field.Id.ToString

            ' Pongo el nombre de la columna
            Dim lblColumn As Label = e.Item.FindControl("lblColumnName")
            Dim frm As Objects.FormField = TypeConverter.GetTypedObj(field)
            ' A column name is shown only when the typed field object has data fields behind it.
            If frm.DataFields Is Nothing OrElse frm.DataFields.Count = 0 Then
                lblColumn.Text = String.Empty
            Else
                lblColumn.Text = frm.ColumnName
            End If

            ' cargo el modelo del control cuando hago click en cualquier celda de la fila

            e.Item.Cells(3).Attributes.Add("onclick", String.Format("ShowControlConfig('{0}')", Encryption.EncNumber(field.Id)))
            ' Cells 3 to 6 all open the same configuration, with the id passed in encrypted form.
            e.Item.Cells(4).Attributes.Add("onclick", String.Format("ShowControlConfig('{0}')", Encryption.EncNumber(field.Id)))
            e.Item.Cells(5).Attributes.Add("onclick", String.Format("ShowControlConfig('{0}')", Encryption.EncNumber(field.Id)))
            e.Item.Cells(6).Attributes.Add("onclick", String.Format("ShowControlConfig('{0}')", Encryption.EncNumber(field.Id)))

        End If

    End Sub

    Private Sub grdFields_RowDrop(ByVal sender As Object, ByVal e As Telerik.Web.UI.GridDragDropEventArgs) Handles grdFields.RowDrop

        Dim newIndex As Integer

        ' Dropping past the last row gives no destination, so the field goes to the last position.
        If e.DestDataItem Is Nothing Then

            newIndex = grdFields.Items.Count
        Else

            ' ItemIndex is zero-based and Order is one-based, so dropping on the first row gives
            ' order 1.
            newIndex = e.DestDataItem.ItemIndex + 1
        End If

        Dim fldId As HiddenField = e.DraggedItems.FirstOrDefault.FindControl("fieldId")

        IndexAndLoad(CInt(fldId.Value), newIndex)

    End Sub

    ''' <summary>
    ''' Moves one field to newIndex and shifts the fields between its old and new places, or
    ''' renumbers every field when newIndex is 0. It always finishes by reloading the grid.
    ''' </summary>
    Public Sub IndexAndLoad(ByVal fieldId As Integer, ByVal newIndex As Integer)

        Dim fields As IEnumerable(Of Objects.FormField) = Management.FormField.List(FormId, True, Nothing, True)

        Dim fld As Objects.FormField = (From f In fields Where f.Id = fieldId Select f).FirstOrDefault

        ' Dropping a field back on its own position changes nothing, so only the grid is reloaded.
        If Not fld Is Nothing AndAlso fld.Order = newIndex Then
            ' no hay que actualizar
            LoadFields()
            Exit Sub
        End If

        Dim oldIndex As Integer

        oldIndex = 0
        If Not fld Is Nothing Then
            oldIndex = fld.Order
            fld.Order = newIndex
            Management.FormField.Update(fld, EditorForm.CompatibleMode)
        End If

        Dim i As Integer

        If newIndex = 0 Then
            i = 0
            ' The fields are numbered 1, 2, 3 and so on in their current Order.
            For Each f As Objects.FormField In (From ff In fields Where Not ff.ControlClass.EndsWith("SystemField") Select ff Order By ff.Order)
                i += 1
                f.Order = i
                Management.FormField.Update(f, EditorForm.CompatibleMode)
            Next
        ElseIf oldIndex > newIndex Then
            ' Moving up, for example from 5 to 2: the other fields at orders 2 to 4 become 3 to 5.
            For Each f As Objects.FormField In (From ff In fields Where Not ff.ControlClass.EndsWith("SystemField") AndAlso ff.Id <> fieldId AndAlso ff.Order >= newIndex AndAlso ff.Order <= oldIndex Select ff Order By ff.Order)
                f.Order += 1
                Management.FormField.Update(f, EditorForm.CompatibleMode)
            Next
        Else
            ' Moving down, for example from 2 to 5: the other fields at orders 3 to 5 become 2 to
            ' 4.
            For Each f As Objects.FormField In (From ff In fields Where Not ff.ControlClass.EndsWith("SystemField") AndAlso ff.Id <> fieldId AndAlso ff.Order <= newIndex AndAlso ff.Order >= oldIndex Select ff Order By ff.Order)
                f.Order -= 1
                Management.FormField.Update(f, EditorForm.CompatibleMode)
            Next
        End If

        LoadFields()

    End Sub

    Private Sub lnkRefreshGrid_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkRefreshGrid.Click
        ' This is the target of the RefreshControlGrid script built in PageScripts.
        LoadFields()
    End Sub

End Class
