' Configures a workflow activity that fills in a form: the user picks a form, decides which record
' it targets and maps each form field to a value, and the choices are saved into the activity's
' configuration. On first load the dropdowns are filled and any saved configuration is read back.
' After that, postback events edit the FormFields list, which lives in ViewState so the mappings
' survive between requests. LoadFormFields builds that list by reflection over the form's
' prototype control, BindFormFields splits it into unmapped fields (dropdown) and mapped ones
' (repeater), and btnok_Click writes the mapped entries out and updates the activity.
Imports DrataVia.WFWorkflow.Services.UI
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services.Processo
Imports DrataVia.Library.ContextManagement
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.SelbeRa.Management

Partial Public Class FormFiller
    Inherits Global.DrataVia.WFWorkflow.Services.UI.ComponentEditorFactory

    ''' <summary>
    ''' One mappable form field: its name, its property type and the value mapped to it, where an
    ''' empty or null FieldValue means unmapped; it is serializable because the list of these is
    ''' kept in ViewState.
    ''' </summary>
    <Serializable>
    Public Class FormFieldContent
        Public Property FieldName() As String
        Public Property FieldType() As Type
        Public Property FieldValue() As String

        ''' <summary>
        ''' Two entries are equal when their FieldName matches ignoring case, so list lookups such
        ''' as Contains or IndexOf match by name alone.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            Dim _obj = CType(obj, FormFieldContent)

            Return _obj.FieldName.Equals(Me.FieldName, StringComparison.InvariantCultureIgnoreCase)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return FieldName.GetHashCode
        End Function
    End Class

    ''' <summary>
    ''' Fixed identifier this editor reports for its module; it is returned unchanged on every call.
    ''' </summary>
    Public Overrides ReadOnly Property ModuloGuid As String
        Get
            Return "CCD110AE-A4B9-4974-B4EC-F446A296BE28"
        End Get
    End Property

    ''' <summary>
    ''' Lazily resolves the list: it first uses the field, then ViewState, and only then creates an
    ''' empty list and registers it. Because ViewState holds the list reference itself, changing
    ''' FieldValue on an item is saved without calling the setter again.
    ''' </summary>
    Public Property FormFields As List(Of FormFieldContent)
        Get
            If _FormFields Is Nothing Then
                If Me.ViewState("FormFields") Is Nothing Then
                    _FormFields = New List(Of FormFieldContent)
                    Me.ViewState.Add("FormFields", _FormFields)
                Else
                    _FormFields = CType(Me.ViewState("FormFields"), List(Of FormFieldContent))
                End If
            End If

            Return _FormFields
        End Get
        Set(ByVal value As List(Of FormFieldContent))
            _FormFields = value
            ' StateBag.Add replaces any earlier entry under the same key, so assigning twice keeps
            ' only the latest list.
            Me.ViewState.Add("FormFields", value)
        End Set
    End Property
    Private _FormFields As List(Of FormFieldContent)
    ''' <summary>
    ''' Looked up by ItemId once and cached in ViewState; when the lookup returns Nothing it is not
    ''' cached, so every access repeats the lookup and yields Nothing.
    ''' </summary>
    Public ReadOnly Property CurrentActivity As Atividade
        Get
            If Me.ViewState("CurrentActivity") Is Nothing Then
                Dim _activity = Global.DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(Me.ItemId)
                If _activity Is Nothing Then
                    Return Nothing
                End If
                Me.ViewState.Add("CurrentActivity", _activity)
            End If
            Return CType(Me.ViewState("CurrentActivity"), Atividade)
        End Get
    End Property
    ''' <summary>
    ''' Context variables of the activity's process, cached only for the current request in _Fields
    ''' and used to show friendly names for mapped paths.
    ''' </summary>
    Private ReadOnly Property Fields() As IEnumerable(Of ContextVariable)
        Get
            If _Fields Is Nothing Then
                _Fields = Global.DrataVia.WFWorkflow.Services.Tools.ListProcessContextData(Me.CurrentActivity.ProcessoId)
            End If
            Return _Fields
        End Get
    End Property
    Private _Fields As IEnumerable(Of ContextVariable)

    ''' <summary>
    ''' Set by LoadFormFields and not kept in ViewState, so it has a value only in requests where
    ''' LoadFormFields has already run.
    ''' </summary>
    Private _FormAliasValue As String = Nothing
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.Page.Title = MngGlossary.GetText("formfiller")
        ' Defaults and saved configuration are loaded only on the first request; on postbacks the
        ' controls restore their own state from ViewState.
        If Not Me.IsPostBack Then
            LoadDefaults()
        End If
    End Sub

    Private Sub LoadDefaults()
        Me.lblformname.Text = MngGlossary.GetText("T92")

        Me.btnok.Text = Globalization.Glossary.GetText("ok", Nothing)

        Me.btncancel.Value = Globalization.Glossary.GetText("cancel", Nothing)
        Me.btncancel.Attributes.Add("onclick", "CancelEdit();")

        Me.lblFields.Text = MngGlossary.GetText("fields")
        Me.lblItemSelect.Text = MngGlossary.GetText("recordselect")

        ' The parent-update option is shown only when this item belongs to a subprocess.
        If Me.IsSubProcessItem Then
            Me.chkUpdateParent.Text = MngGlossary.GetText("updateroot")
            Me.chkUpdateParent.Visible = True
        Else
            Me.chkUpdateParent.Visible = False
        End If


        ' The glossary text is used as a format string, and any placeholder in it is filled with
        ' an empty string.
        Me.btnAdd.Text = String.Format(Globalization.Glossary.GetText("save", Nothing), String.Empty)
        Me.btnCancelEdit.Text = Globalization.Glossary.GetText("cancel", Nothing)

        ' Both child controls get the process id before LoadExistingConfig, which may call
        ' SetSelectedValue on them.
        Me.ddlItemId.ProcessId = Me.ProcessId
        Me.formFieldValue.ProcessId = Me.ProcessId

        ' Must run before LoadExistingConfig, which looks up the saved form id among ddlForm's
        ' items and sets ddlItemSelect's value.
        LoadDropDownValues()
        LoadExistingConfig()


    End Sub

    Public Sub LoadDropDownValues()
        Me.ddlItemSelect.Items.Add(New ListItem(MngGlossary.GetText("usecurrent"), Tools.FormFillType.GetCurrent))
        Me.ddlItemSelect.Items.Add(New ListItem(MngGlossary.GetText("createnew"), Tools.FormFillType.AddNew))
        Me.ddlItemSelect.Items.Add(New ListItem(MngGlossary.GetText("selectrecord"), Tools.FormFillType.FindItem))

        Dim formData As New DrataVia.SelbeRa.Management.DLFormulario()
        Dim oConfFormulario As New SelbeRa.Structs.confFormulario()
        Dim currentProcess As DrataVia.WFWorkflow.Objects.Processo = DrataVia.WFWorkflow.Services.Processo.GetInfo(Me.ProcessId)

        Dim formList As DataTable = formData.List(DataTools.CurrentUserId(), -1, False, True, True)

        Dim Area = DrataVia.ValdaRex.Management.Area.GetInfo(currentProcess.AreaId)

        ' A portal id of -1 means the global portal, which binds every listed form; any other
        ' portal keeps only forms whose portal column is -1 or matches this portal.
        If Area.Portal.Id = -1 Then ''portal global

            Me.ddlForm.DataSource = formList
            Me.ddlForm.DataTextField = "FOR_C_TITULO"
            Me.ddlForm.DataValueField = "FOR_N_CODIGO"
            Me.ddlForm.DataBind()

        Else
            For Each _element As DataRow In formList.Rows
                If (CType(_element("FOR_N_POR_N_CODIGO"), Integer) = -1 OrElse CType(_element("FOR_N_POR_N_CODIGO"), Integer) = Area.Portal.Id) Then
                    Me.ddlForm.Items.Add(New ListItem(CType(_element("FOR_C_TITULO"), String), CType(_element("FOR_N_CODIGO"), String)))
                End If

            Next
        End If

        ' The placeholder at index 0 has the value "0", which LoadFormFields treats as no form and
        ' btnok_Click rejects because it is below 1.
        Me.ddlForm.Items.Insert(0, New ListItem(MngGlossary.GetText("T58"), "0"))

    End Sub

    Private Sub ddlItemSelect_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlItemSelect.SelectedIndexChanged
        LoadItemSelection(CType(Me.ddlItemSelect.SelectedValue, Tools.FormFillType))
    End Sub

    Public Sub LoadItemSelection(ByVal selectedType As Tools.FormFillType, Optional ByVal selectedValue As String = Nothing)
        Me.ddlItemId.Visible = False

        If selectedType = Tools.FormFillType.FindItem Then
            Me.ddlItemId.Visible = True
            If (Not String.IsNullOrWhiteSpace(selectedValue)) Then
                Me.ddlItemId.SetSelectedValue(selectedValue)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Choosing another form rebuilds FormFields from scratch, so every mapping made for the
    ''' previous form is dropped.
    ''' </summary>
    Private Sub ddlForm_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlForm.SelectedIndexChanged
        LoadFormFields(CType(Me.ddlForm.SelectedValue, Integer))
        BindFormFields()
    End Sub

    Private Sub LoadFormFields(ByVal formId As Integer)
        Dim fieldList As New List(Of FormFieldContent)

        ' Form 0 is the placeholder: the field panel is hidden and FormFields becomes an empty
        ' list.
        If formId = 0 Then
            Me.phFields.Visible = False
            Me.FormFields = fieldList

            Return
        End If

        Dim oForm As New SelbeRa.Management.DLFormulario()
        ' This reads ddlForm's selected value rather than formId, so callers must select the form
        ' first, as LoadExistingConfig does before calling here.
        Dim oConfForm As SelbeRa.Structs.confFormulario = oForm.GetInfo_FormID(CType(Me.ddlForm.SelectedValue, Integer), Management.DataTools.CurrentUserId())
        Dim Path As String = Ferramentas.Diretorios.GetPathName(oConfForm.PortalID, oConfForm.AreaID, formId, SelbeRa.Management.DataTools.CurrentUserId(), False) & oConfForm.Apelido & "ProtoType.ascx"

        Dim _formControl As Object = MyBase.LoadControl(Path)

        ' _formControl is typed Object, so this call is late-bound at run time.
        Dim formObject = _formControl.CloneValueObject

        ' Each public property except GUID and CodigoAutomatico becomes a mappable field.
        For Each prop In formObject.GetType.GetProperties.Where(Function(p) (Not p.Name.Equals("GUID")) AndAlso Not p.Name.Equals("CodigoAutomatico")).Select(Function(p) p)
            fieldList.Add(New FormFieldContent With {.FieldName = prop.Name, .FieldType = prop.PropertyType})

            ' Only the first ControlType attribute is examined. An "upload" control adds two
            ' string companions, so a property named Foto yields Foto, Foto-BASE64 and
            ' Foto-FILENAME.
            Dim attribs As Object() = prop.GetCustomAttributes(GetType(Toolbox.Entity.Attribute.ControlType), True)
            If attribs IsNot Nothing AndAlso attribs.Length > 0 Then
                Dim conType As Toolbox.Entity.Attribute.ControlType = CType(attribs(0), Toolbox.Entity.Attribute.ControlType)
                If (conType.ControlType IsNot Nothing) AndAlso conType.ControlType.Equals("upload", StringComparison.InvariantCultureIgnoreCase) Then
                    fieldList.Add(New FormFieldContent With {.FieldName = $"{prop.Name}-BASE64", .FieldType = GetType(String)})
                    fieldList.Add(New FormFieldContent With {.FieldName = $"{prop.Name}-FILENAME", .FieldType = GetType(String)})
                End If
            End If
        Next

        _FormAliasValue = oConfForm.Apelido

        Me.FormFields = fieldList

        Me.phFields.Visible = True

    End Sub

    ''' <summary>
    ''' Restores a saved configuration. A form id of 0 means nothing is saved, and a saved form that
    ''' is missing from ddlForm (for example filtered out by portal) stops the restore before any
    ''' field is loaded.
    ''' </summary>
    Public Sub LoadExistingConfig()
        Dim activity = Me.CurrentActivity

        Dim formId As Integer = activity.LeConfiguracao(Of Integer)("formid", 0)
        If formId = 0 Then
            Return
        End If

        Dim updateParent As Boolean = activity.LeConfiguracao(Of Boolean)("updateparent", Nothing)

        Me.chkUpdateParent.Checked = updateParent

        If Me.ddlForm.Items.FindByValue(CType(formId, String)) IsNot Nothing Then
            Me.ddlForm.ClearSelection()
            Me.ddlForm.Items.FindByValue(formId.ToString).Selected = True
            ' Also sets _FormAliasValue, which the current-item check below depends on.
            LoadFormFields(formId)
        Else
            Return
        End If

        Dim fieldSelection As Tools.FormFillType = activity.LeConfiguracao(Of Tools.FormFillType)("itemselection", Tools.FormFillType.Undefined)
        Dim itemValue As String = activity.LeConfiguracao(Of String)("itemid", String.Empty)

        ' Older configurations may lack itemselection. It is then inferred from itemid: empty or
        ' "0" gives AddNew, and anything else gives FindItem.
        If fieldSelection = Tools.FormFillType.Undefined Then
            If String.IsNullOrWhiteSpace(itemValue) OrElse itemValue.Trim = "0" Then
                fieldSelection = Tools.FormFillType.AddNew
            Else
                fieldSelection = Tools.FormFillType.FindItem
            End If
        End If

        ' A FindItem whose item id is the automatic-code expression of this same form means the
        ' current record. With alias "Pedido" the expected text is
        ' "%%[pedido]PEDIDO/Item/@CodigoAutomatico%%", compared ignoring case.
        If fieldSelection = Tools.FormFillType.FindItem AndAlso itemValue.Equals(String.Format("%%[{0}]{1}/Item/@CodigoAutomatico%%", _FormAliasValue.ToLower, _FormAliasValue.ToUpper), StringComparison.InvariantCultureIgnoreCase) Then
            fieldSelection = Tools.FormFillType.GetCurrent
        End If


        Me.ddlItemSelect.SelectedValue = CType(fieldSelection, String)

        LoadItemSelection(fieldSelection, itemValue)

        ' Each field's saved value is read under its own name; an empty default leaves the field
        ' unmapped.
        For Each _field In Me.FormFields
            _field.FieldValue = activity.LeConfiguracao(Of String)(_field.FieldName, String.Empty)
        Next

        BindFormFields()
    End Sub

    ''' <summary>
    ''' Unmapped fields go to the dropdown, sorted by name, and mapped fields go to the repeater, so
    ''' each field appears in only one of them. When FormFields is empty, only the dropdown is
    ''' cleared.
    ''' </summary>
    Public Sub BindFormFields()
        Me.ddlFormFields.Items.Clear()
        If Me.FormFields?.Any Then
            For Each _field In Me.FormFields.Where(Function(f) String.IsNullOrWhiteSpace(f.FieldValue)).OrderBy(Function(f) f.FieldName).ToArray
                Me.ddlFormFields.Items.Add(New ListItem(_field.FieldName, _field.FieldName))

            Next

            ' The blank-valued first entry matches no field name, so adding with it selected shows
            ' the missing-field alert in btnAdd_Click.
            Me.ddlFormFields.Items.Insert(0, New ListItem("Selecione", String.Empty))

            Me.rptFields.DataSource = Me.FormFields.Where(Function(f) (Not String.IsNullOrWhiteSpace(f.FieldValue))).ToArray
            Me.rptFields.DataBind()
        End If
    End Sub

    Private Sub rptFields_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rptFields.ItemDataBound
        ' Header, footer and separator rows carry no field, so only data rows are filled.
        If (e.Item.ItemType = ListItemType.Item) OrElse (e.Item.ItemType = ListItemType.AlternatingItem) Then
            Dim _field As FormFieldContent = CType(e.Item.DataItem, FormFieldContent)
            Dim lblFieldName As Label = CType(e.Item.FindControl("lblFieldName"), Label)
            lblFieldName.Text = _field.FieldName

            Dim _image As Image = CType(e.Item.FindControl("imgIcon"), Image)
            Dim _label As Label = CType(e.Item.FindControl("lblFieldValue"), Label)

            ' A value equal to a context variable's path (ignoring case) is shown with that
            ' variable's icon and name; any other value is shown as literal text.
            Dim _currentField As ContextVariable = Me.Fields.Where(Function(f) f.Path.Equals(_field.FieldValue, StringComparison.InvariantCultureIgnoreCase)).Select(Function(f) f).FirstOrDefault

            If _currentField IsNot Nothing Then
                _image.Visible = True
                _image.ImageUrl = _currentField.Icon
                _label.Text = _currentField.Name
            Else
                _image.Visible = False
                _label.Text = _field.FieldValue
            End If

            Dim editFieldButton As ImageButton = CType(e.Item.FindControl("editField"), ImageButton)
            editFieldButton.CommandName = "EDITFIELD"
            ' The field name travels as CommandArgument so rptFields_ItemCommand can find the same
            ' entry on postback.
            editFieldButton.CommandArgument = _field.FieldName

            Dim removeFieldButton As ImageButton = CType(e.Item.FindControl("removeField"), ImageButton)
            removeFieldButton.CommandName = "REMOVEFIELD"
            removeFieldButton.CommandArgument = _field.FieldName
        End If
    End Sub

    Private Sub btnAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        ' In edit mode the dropdown is hidden and the name comes from the label; in add mode the
        ' dropdown's selection wins.
        Dim fieldName As String = Me.lblEditFieldName.Text

        If Me.ddlFormFields.Visible Then
            fieldName = Me.ddlFormFields.SelectedValue
        End If

        ' The entry is taken by reference from the ViewState-backed list, so assigning FieldValue
        ' below persists on its own.
        Dim _field = Me.FormFields.Where(Function(f) f.FieldName = fieldName).Select(Function(f) f).FirstOrDefault

        If _field Is Nothing Then
            ScriptManager.RegisterStartupScript(Me, GetType(String), "ErrorInsert", String.Format("alert('{0}');", MngGlossary.GetText("errfieldmissing")), True)
            Return
        End If

        If String.IsNullOrWhiteSpace(Me.formFieldValue.GetSelectedValue) Then
            ScriptManager.RegisterStartupScript(Me, GetType(String), "ErrorInsert", String.Format("alert('{0}');", MngGlossary.GetText("errvaluemissing")), True)
            Return
        End If

        _field.FieldValue = Me.formFieldValue.GetSelectedValue

        ' Returns to add mode before rebinding, so the field now leaves the dropdown and appears
        ' in the repeater.
        CloseEdit()

        BindFormFields()
    End Sub

    Private Sub btnCancelEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancelEdit.Click
        CloseEdit()
    End Sub

    ''' <summary>
    ''' Restores add mode: dropdown visible, cancel hidden, edit label cleared and value picker
    ''' reset.
    ''' </summary>
    Public Sub CloseEdit()
        Me.ddlFormFields.Visible = True
        Me.btnCancelEdit.Visible = False

        Me.lblEditFieldName.Visible = False
        Me.lblEditFieldName.Text = String.Empty

        Me.formFieldValue.ClearSelection()
    End Sub

    Private Sub rptFields_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rptFields.ItemCommand
        Dim _field = Me.FormFields.Where(Function(f) f.FieldName = e.CommandArgument).Select(Function(f) f).FirstOrDefault
        If _field Is Nothing Then
            Return
        End If

        ' Removing clears the value, which moves the field back into the dropdown. Any other
        ' command enters edit mode with the current value preselected.
        If e.CommandName = "REMOVEFIELD" Then
            _field.FieldValue = Nothing
            BindFormFields()
        Else
            Me.ddlFormFields.Visible = False
            Me.btnCancelEdit.Visible = True

            Me.lblEditFieldName.Visible = True
            Me.lblEditFieldName.Text = _field.FieldName

            Me.formFieldValue.SetSelectedValue(_field.FieldValue)

        End If
    End Sub

    Private Sub btnok_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnok.Click

        Dim activity As Atividade = Me.CurrentActivity

        ' The placeholder's value "0" fails this check, so a real form must be chosen before
        ' anything is written.
        If CDbl(Me.ddlForm.SelectedValue) < 1 Then
            Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" & MngGlossary.GetText("E36") & " !');", True)
            Return
        End If

        ' Clearing first ensures that keys from an earlier form or from unmapped fields do not
        ' linger.
        activity.ClearConfig()

        activity.GravaConfiguracao("formid", Me.ddlForm.SelectedValue)
        activity.GravaConfiguracao("updateparent", Me.chkUpdateParent.Checked)

        activity.GravaConfiguracao("itemselection", CType(Me.ddlItemSelect.SelectedValue, Integer))

        ' itemid is stored only when the item selection's value is 2.
        If CType(Me.ddlItemSelect.SelectedValue, Integer) = 2 Then
            activity.GravaConfiguracao("itemid", Me.ddlItemId.GetSelectedValue())
        End If

        Dim hasFields As Boolean = False

        ' Only mapped fields are written, each under its own field name, which is the key
        ' LoadExistingConfig reads back.
        For Each _field In Me.FormFields.Where(Function(f) (Not String.IsNullOrWhiteSpace(f.FieldValue)))
            hasFields = True
            activity.GravaConfiguracao(_field.FieldName, _field.FieldValue)
        Next

        ' With no mapped field the method returns here, so the Update call below is skipped.
        If Not hasFields Then
            Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", String.Format("alert('{0}');", MngGlossary.GetText("errselfield")), True)
            Return
        End If

        ' The activity takes the form's title as its name, and its attachment alias and format
        ' come from the form's configuration.
        activity.Nome = Me.ddlForm.SelectedItem.Text

        Dim formConf As SelbeRa.Structs.confFormulario = Tools.GetFormConfig(Me.ddlForm.SelectedValue)


        activity.AliasAnexo = formConf.Apelido
        activity.FormatoAnexo = Tools.GetFormatoAnexo(Me.Page, formConf)

        DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.Update(activity)

        MyBase.CloseAndRefresh()
    End Sub

End Class
