' Shows the records of a child form that belong to the current parent record as a grid inside a
' parent form, and lets the user add, edit, view and delete them. SetupControl first resolves the
' last published child form, configures the grid columns from the control's settings, and stores
' the child form's id, version, title and column lists in ViewState so that later postbacks can
' rebuild the list. BindList loads the children by the parent's GUID, sorts them, decrypts and
' links file or sensitive values, and feeds them to the grid. Editing happens in a popup window or
' in an inline form editor, and every save, delete or refresh rebinds the list and raises
' ControlChanged. PreRender publishes the item count through a hidden field and applies the final
' visibility of the insert, edit, delete and view controls.
Imports System.Linq.Dynamic.Core
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI
Imports DrataVia.AccessManagement
Imports DrataVia.Globalization
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.ValdaRex.PortalCore.Handlers
Imports Lorvavex.Forms.Engine.Configuration
Imports Lorvavex.Forms.Engine.DataSources
Imports Lorvavex.Forms.Engine.ServerControls
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Objects
Imports Lorvavex.Forms.Structs
Imports Lorvavex.Forms.Toolbox.ControlDefinitions

Partial Public Class ZFFormChild
    Inherits System.Web.UI.UserControl
    Implements IFormControl

#Region "Eventos"
    ''' <summary>
    ''' Método montado com o {Identifier} do Controle
    ''' </summary>
    Public Event ControlChanged As IFormControl.ControlChangedEventHandler Implements IFormControl.ControlChanged
#End Region

#Region "Propriedades Privadas"
    ''' <summary>
    ''' Cached parent form module. It is resolved lazily by the FormControl property and lives only
    ''' for the current request.
    ''' </summary>
    Private _FormControl As IFormModule = Nothing
    ''' <summary>
    ''' Per-request cache of this control's configuration, looked up by the control's ID.
    ''' </summary>
    Private _ControlConfig As ZFormChild.Configuration
    Private _IdPropertyName As String = Nothing
    ''' <summary>
    ''' Per-request caches of the child form's field list, configuration and key mappings. They are
    ''' filled on first access from ChildFormId, which comes from ViewState.
    ''' </summary>
    Private _ChildFormFieldsConfig As IEnumerable(Of ControlConfig) = Nothing
    Private _ChildFormConfig As FormularioConfig
    Private _ChildMappings As Dictionary(Of String, String)
    ''' <summary>
    ''' Set by BindList once it gets past its guard clause. PreRender checks it so the grid is bound
    ''' at least once per request when a child form is configured.
    ''' </summary>
    Private _ListBinded As Boolean = False
#End Region

#Region "Propriedades Públicas"

#End Region

#Region "Propriedades WEBTools"
    Private ReadOnly Property FormControl As IFormModule
        Get
            ' Walks up the control tree until it finds the first ancestor implementing
            ' IFormModule. If there is none, the field stays Nothing and the walk repeats on the
            ' next access.
            If _FormControl Is Nothing Then
                Dim ctrl As Control = Me.Parent
                Do While Not ctrl Is Nothing AndAlso Not TypeOf (ctrl) Is IFormModule
                    ctrl = ctrl.Parent
                Loop
                _FormControl = CType(ctrl, IFormModule)
            End If
            Return _FormControl
        End Get
    End Property

    Private ReadOnly Property ControlConfig As ZFormChild.Configuration
        Get
            If _ControlConfig Is Nothing Then _ControlConfig = CType(FormControl.GetControlConfig(Me.ID), ZFormChild.Configuration)
            Return _ControlConfig
        End Get
    End Property

    ''' <summary>
    ''' Valor do Controle de Acordo com a necessidade da instância
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Property ControlValue As Object Implements IFormControl.ControlValue
        Get
            ' The value exposed to the form is the hidden field's text. PreRender sets it to the
            ' item count, or to an empty string when the grid has no items. Assigning a value has
            ' no effect.
            Return hidItemsCount.Text
        End Get
        Set(value As Object)
        End Set
    End Property
    'Texto do Controle caso existe especializaçao (Diferente de Value)
    Public Overloads Property ControlText As String Implements IFormControl.ControlText
        Get
            Return Nothing
        End Get
        Set(value As String)
        End Set
    End Property

    ''' <summary>
    ''' Retorna se o controle está habilitado, caso o controle seja composto por um intervalo de controles
    ''' Retorna "True" se a combinação está "Ativada"
    ''' </summary>
    Private ReadOnly Property IsEnabled As Boolean Implements IFormControl.IsEnabled
        Get
            ' Enabled state is taken from the insert button, which SetControlEnable, ToggleEnabled
            ' and PreRender all modify.
            Return btnInsert.Enabled
        End Get
    End Property

    '''' <summary>
    '''' Instrui os controles vinculados para que atualizem suas Datasources.
    '''' </summary>
    '''' <param name="dsName">o Identificador da datasources que foi atualizada. Nulo indica atualização completa.</param>
    Public Overloads Sub UpdateDataSourceValues(dsName As String) Implements IFormControl.UpdateDataSourceValues
    End Sub

    'Adiciona classe CSS ao controle "Container" do controle
    Public Overloads Sub SetControlClass(cssClass As String) Implements IFormControl.SetControlClass
        pnlcontrol.CssClass = cssClass
    End Sub

    'Adiciona ou Atualiza atributo do Container com valor
    Public Overloads Sub SetControlAttribute(attributeName As String, attributeValue As String) Implements IFormControl.SetControlAttribute
        ' Replaces the attribute when it already exists and adds it otherwise, so calling this
        ' twice with the same name leaves a single attribute.
        If pnlcontrol.Attributes.Item(attributeName) IsNot Nothing Then
            pnlcontrol.Attributes.Item(attributeName) = attributeValue
        Else
            pnlcontrol.Attributes.Add(attributeName, attributeValue)
        End If
    End Sub

    ''' <summary>
    ''' Define se o controle " A" dispara um renderizaçao na pagina para que seja sincronizado o ViewState
    ''' </summary>
    ''' <param name="isEnabled"></param>
    ''' <remarks></remarks>
    Public Overloads Sub SetAutoPostback(isEnabled As Boolean) Implements IFormControl.SetAutoPostback
        ' Kept in ViewState so that PreRender can still decide whether to raise ControlChanged on
        ' later postbacks.
        Me.HasAutoPostBack = isEnabled
    End Sub
    ''' <summary>
    ''' Desabilita os inputs do controle (Sem alterar seu status de " Bloqueado" enviado pelo Json)
    ''' Toda Validaçao de " Habilitado" pode/deve ser feito pelo IsEnabled acima.
    ''' Aguarda retorno, caso true, o desabilitamento Efetivo foi realizado com sucesso.
    ''' </summary>
    ''' <remarks></remarks>
    '<Will be called by the Form Builder to render disabled Controls>
    Public Overloads Sub ToggleEnabled(isEnabled As Boolean) Implements IFormControl.ToggleEnabled
        SetControlEnable(isEnabled)
    End Sub
    ''' <summary>
    ''' When the configuration enables the control, the insert button and the edit column follow
    ''' isEnabled. The delete column follows it only if no delete role list is configured or the
    ''' user is in those roles; otherwise the delete column is hidden. When the configuration
    ''' disables the control, the insert button and both action columns are hidden whatever
    ''' isEnabled is.
    ''' </summary>
    Private Sub SetControlEnable(isEnabled As Boolean)
        If ControlConfig.Enabled Then
            btnInsert.Enabled = isEnabled
            grdChildren.Columns.FindByUniqueName("EDITITEM").Visible = isEnabled
            If String.IsNullOrWhiteSpace(ControlConfig.DeleteAccessList) OrElse DrataVia.AccessManagement.Security.IsInRoles(ControlConfig.DeleteAccessList) Then
                grdChildren.Columns.FindByUniqueName("DELITEM").Visible = isEnabled
            Else
                grdChildren.Columns.FindByUniqueName("DELITEM").Visible = False
            End If
        Else
            btnInsert.Visible = False
            grdChildren.Columns.FindByUniqueName("EDITITEM").Visible = False
            grdChildren.Columns.FindByUniqueName("DELITEM").Visible = False
        End If
    End Sub

#Region "Global Propriedades Protegidas / Privadas"
    Private Property ChildFormId As Integer
        Get
            ' Returns 0 when nothing has been stored. BindList treats 0 as "no child form" and
            ' does nothing.
            If Me.ViewState("ChildFormId") Is Nothing Then
                Return 0
            End If
            Return CInt(Me.ViewState("ChildFormId"))
        End Get
        Set(value As Integer)
            Me.ViewState.Add("ChildFormId", value)
        End Set
    End Property

    Private Property ChildFormVersion As Integer
        Get
            If Me.ViewState("ChildFormVersion") Is Nothing Then
                Return 0
            End If
            Return CInt(Me.ViewState("ChildFormVersion"))
        End Get
        Set(value As Integer)
            Me.ViewState.Add("ChildFormVersion", value)
        End Set
    End Property

    Private Property ChildFormTitle As String
        Get
            ' Returns Nothing until SetupControl has found a published child form.
            Return CStr(Me.ViewState("ChildFormTitle"))
        End Get
        Set(value As String)
            Me.ViewState.Add("ChildFormTitle", value)
        End Set
    End Property

    Private ReadOnly Property IdPropertyName() As String
        Get
            ' While the backing field is Nothing, the name is read again from the parent form's id
            ' field configuration on every access.
            If _IdPropertyName Is Nothing Then
                Return Extensions.GetIdConfig(FormControl.ControlsConfig).Apelido
            Else
                Return _IdPropertyName
            End If
        End Get
    End Property

    Private ReadOnly Property ChildFormFieldsConfig() As IEnumerable(Of ControlConfig)
        Get
            If _ChildFormFieldsConfig Is Nothing Then
                ' Depends on ChildFormConfig, which in turn needs ChildFormId to have been set by
                ' SetupControl.
                _ChildFormFieldsConfig = ConfigurationManager.GetFieldsConfiguration(ChildFormConfig, False)
            End If

            Return _ChildFormFieldsConfig
        End Get
    End Property

    Private ReadOnly Property ChildFormConfig As FormularioConfig
        Get
            If _ChildFormConfig Is Nothing Then
                ' Loads the child form's configuration by the id kept in ViewState.
                _ChildFormConfig = FormConfigManager.GetInfo(ChildFormId)
            End If

            Return _ChildFormConfig
        End Get
    End Property

    Private ReadOnly Property ChildMappings() As Dictionary(Of String, String)
        Get
            If _ChildMappings Is Nothing Then
                _ChildMappings = ConfigurationManager.GetKeyFieldsMapping(_ChildFormConfig)
            End If
            Return _ChildMappings
        End Get
    End Property

    Private Property HasAutoPostBack() As Boolean
        Get
            ' Defaults to False when it has never been set.
            If ViewState("HasAutoPostBack") Is Nothing Then
                Return False
            Else
                Return CBool(ViewState("HasAutoPostBack"))
            End If
        End Get
        Set(value As Boolean)
            ViewState.Add("HasAutoPostBack", value)
        End Set
    End Property

    Private Property FileColumns As IEnumerable(Of String)
        Get
            ' Filled by PrepareColumns with the grid columns whose values are file references.
            ' When absent, an empty list is returned, so membership checks are always safe.
            If ViewState("FileColumns") Is Nothing Then
                Return New List(Of String)
            Else
                Return DirectCast(ViewState("FileColumns"), IEnumerable(Of String))
            End If
        End Get
        Set(value As IEnumerable(Of String))
            ViewState.Add("FileColumns", value)
        End Set
    End Property

    Private Property SensibleColumns As IEnumerable(Of String)
        Get
            ' Filled by PrepareColumns with the grid columns whose field is flagged sensitive.
            ' BindList decrypts these values before display.
            If ViewState("SensibleColumns") Is Nothing Then
                Return New List(Of String)
            Else
                Return DirectCast(ViewState("SensibleColumns"), IEnumerable(Of String))
            End If
        End Get
        Set(value As IEnumerable(Of String))
            ViewState.Add("SensibleColumns", value)
        End Set
    End Property

    Private Property AggregateMethods() As Dictionary(Of String, String)
        Get
            ' A new empty dictionary is returned when nothing is stored, so changes only persist
            ' if the caller assigns the dictionary back, as UpdateConfigs does. Keys are column
            ' unique names and values are "SUM" or "SUMCOUNT".
            If ViewState("AggregateMethods") Is Nothing Then
                Return New Dictionary(Of String, String)
            Else
                Return DirectCast(ViewState("AggregateMethods"), Dictionary(Of String, String))
            End If
        End Get
        Set(value As Dictionary(Of String, String))
            ViewState.Add("AggregateMethods", value)
        End Set
    End Property
#End Region
#End Region

#Region "Protected Methods"

#End Region

#Region "UserCodeBehind"
    ''' <summary>
    ''' Runs the setup in a fixed order: title and insert button text, validation mode, resolving
    ''' the child form into ViewState, column preparation, and then binding on the first load. The
    ''' child form must be resolved before PrepareColumns and BindList, which depend on ChildFormId
    ''' and the published form.
    ''' </summary>
    Public Sub SetupControl(isFormPostback As Boolean) Implements IFormControl.SetupControl
        If Not String.IsNullOrWhiteSpace(ControlConfig.Titulo) Then
            phtitle.Visible = True
            litTitle.Text = ControlConfig.Titulo
        End If
        If Not String.IsNullOrWhiteSpace(ControlConfig.AddText) Then
            btnInsert.Text = ControlConfig.AddText
        Else
            btnInsert.Text = MngGlossary.GetText("addnew")
        End If

        ' The insert button only triggers page validation when the parent is to be saved with
        ' validation. The match here ignores case.
        If ControlConfig.SaveParent.Equals("YESWITHVALIDATION", StringComparison.OrdinalIgnoreCase) Then
            btnInsert.CausesValidation = True
        Else
            btnInsert.CausesValidation = False
        End If
        ' If no published version exists, ChildFormId keeps its previous value, which is 0 on
        ' first load, so BindList will not bind anything.
        Dim publishedChild = Management.PublishedForm.GetLastPublished(ControlConfig.ChildFormAlias)
        If (Not publishedChild Is Nothing) Then
            ChildFormId = publishedChild.FormId
            ChildFormVersion = publishedChild.Version
            Dim childForm = FormManagement.GetInfo(publishedChild.FormId)
            ChildFormTitle = childForm.Titulo
        End If

        grdChildren.MasterTableView.NoMasterRecordsText = MngGlossary.GetText("noitemsadded")

        grdChildren.Columns.FindByUniqueName("ITEMID").Visible = False
        ' Passes the insert button's current state back in, so this only applies the configuration
        ' and delete-role rules without changing whether the control is enabled.
        SetControlEnable(Me.IsEnabled)
        PrepareColumns()
        ' On a postback the grid is fed by NeedDataSource or by the PreRender fallback instead.
        If Not isFormPostback Then
            pnlAdd.Visible = True
            BindList(True)
        End If

        ' Event handlers are not kept across postbacks. An inline editor left open from the
        ' previous request therefore needs its save and cancel handlers attached again before its
        ' events fire.
        If pnlFormEdit.Visible Then
            AddHandler flFormEdit.FormDataSaved, AddressOf FormControlDataSaved
            AddHandler flFormEdit.ExecCancelled, AddressOf ExecCancelled
        End If
    End Sub

    ''' <summary>
    ''' Builds or updates one bound column per configured grid column, in Order. At the same time it
    ''' collects the file and sensitive column names and stores them in ViewState for BindList. The
    ''' footer starts hidden and UpdateConfigs turns it on when a column needs a total or a count.
    ''' </summary>
    Private Sub PrepareColumns()
        Dim decimalSeparator = grdChildren.Culture.NumberFormat.NumberDecimalSeparator
        grdChildren.ShowFooter = False
        Dim fieldsconfig = ConfigurationManager.GetFieldsConfiguration(Management.PublishedForm.GetLastPublished(ControlConfig.ChildFormAlias), False)
        Dim fileColumnList As New List(Of String)
        Dim sensibleColumnList As New List(Of String)
        For Each col In ControlConfig.GridColumns.Select(Function(g) g).OrderBy(Function(g) g.Order)
            ' Matches the grid column to a child form field by alias. The match can be Nothing,
            ' and the column is then still added, just without type-based formatting.
            Dim fieldConfig = fieldsconfig?.Where(Function(f) f.Apelido.Equals(col.FieldName)).Select(Function(f) f).FirstOrDefault

            If Not fieldConfig Is Nothing Then
                ' A field the user may not view gets no column at all, and it is not recorded as a
                ' file or sensitive column either.
                If Not CanViewField(fieldConfig) Then Continue For
                If fieldConfig.Sensivel AndAlso Not sensibleColumnList.Contains(col.FieldName) Then sensibleColumnList.Add(col.FieldName)
                ' Fields whose module identifier equals this fixed value are recorded as file
                ' columns. BindList turns their values into download links.
                If fieldConfig.ModuleIdentifier.Equals("DE8A3AAA-D888-4117-860A-7CDE4DF3F3E3") AndAlso Not fileColumnList.Contains(col.FieldName) Then fileColumnList.Add(col.FieldName)
            End If

            ' An existing column with the same unique name is reconfigured instead of duplicated,
            ' so running this again on a postback does not add columns.
            Dim findColumn = grdChildren.Columns.FindByUniqueNameSafe(col.FieldName)
            If findColumn Is Nothing Then
                Dim newCol = New GridBoundColumn()
                UpdateFormatString(fieldConfig, newCol)
                UpdateConfigs(col, newCol)
                grdChildren.Columns.Add(newCol)
            Else
                UpdateFormatString(fieldConfig, CType(findColumn, GridBoundColumn))
                UpdateConfigs(col, CType(findColumn, GridBoundColumn))
            End If
        Next
        Me.FileColumns = fileColumnList
        Me.SensibleColumns = sensibleColumnList
        ' The hidden ITEMID column is bound to the "Id" field of each row, which ItemDataBound
        ' also reads.
        CType(grdChildren.Columns.FindByUniqueName("ITEMID"), GridBoundColumn).DataField = "Id"
    End Sub

    ''' <summary>
    ''' Picks a display format from the field's database type. For Decimal, precision 2 gives
    ''' "{0:N}" and precision 4 gives "{0:N4}". DateTime shows the short date, and DateTimeFull
    ''' shows the configured date format followed by " HH:mm:ss". Other types, or a missing
    ''' configuration, leave the format unchanged.
    ''' </summary>
    Private Sub UpdateFormatString(fieldconfig As ControlConfig, ByRef col As GridBoundColumn)
        If fieldconfig IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(fieldconfig.DBType) Then
            If fieldconfig.DBType.Equals("Decimal", StringComparison.OrdinalIgnoreCase) Then
                col.DataFormatString = "{0:N}"
                If (fieldconfig.GetPropertyValue("Precisao", 2) <> 2) Then
                    col.DataFormatString = String.Format("{{0:N{0}}}", fieldconfig.GetPropertyValue("Precisao", 2))
                End If
            ElseIf fieldconfig.DBType.Equals("DateTime", StringComparison.OrdinalIgnoreCase) Then
                col.DataFormatString = "{0:d}"
            ElseIf fieldconfig.DBType.Equals("DateTimeFull", StringComparison.OrdinalIgnoreCase) Then
                col.DataFormatString = String.Format("{{0:{0} HH:mm:ss}}", DrataVia.Globalization.Tools.GetDateFormat(False))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies the title and field name onto the column and uses the field name as the unique name,
    ''' which is what FindByUniqueNameSafe looks up. AddSum uses a custom aggregate that is computed
    ''' in CustomAggregate, with the mode recorded in AggregateMethods. AddCounter alone uses the
    ''' grid's built-in count. Either option turns the footer on.
    ''' </summary>
    Private Sub UpdateConfigs(grdcolumn As ControlConfig.GridColumn, ByRef col As GridBoundColumn)
        col.HeaderText = grdcolumn.FieldTitle
        col.DataField = grdcolumn.FieldName
        col.UniqueName = grdcolumn.FieldName
        col.ItemStyle.HorizontalAlign = HorizontalAlign.Center

        If grdcolumn.AddSum Then
            col.Aggregate = GridAggregateFunction.Custom
            grdChildren.ShowFooter = True
            Dim methodList = Me.AggregateMethods()

            If grdcolumn.AddCounter Then
                col.FooterText = String.Format("{0}/{1}: ", MngGlossary.GetText("T13"), MngGlossary.GetText("total"))
                ' Only the first registration of a column's mode is kept, so a mode stored in
                ' ViewState on an earlier request is not overwritten.
                If Not methodList.ContainsKey(col.UniqueName) Then
                    methodList.Add(col.UniqueName, "SUMCOUNT")
                End If
            Else
                col.FooterText = String.Format("{0}: ", MngGlossary.GetText("total"))
                If Not methodList.ContainsKey(col.UniqueName) Then
                    methodList.Add(col.UniqueName, "SUM")
                End If
            End If
            Me.AggregateMethods = methodList
        ElseIf grdcolumn.AddCounter Then
            col.Aggregate = GridAggregateFunction.Count
            col.FooterText = String.Format("{0}: ", MngGlossary.GetText("T13"))
            grdChildren.ShowFooter = True
        End If

    End Sub

    ''' <summary>
    ''' A field is visible when it has no configuration or no AC_VIEW role list. Otherwise the
    ''' current user must be in one of the listed roles.
    ''' </summary>
    Private Function CanViewField(fieldconfig As ControlConfig) As Boolean
        If fieldconfig Is Nothing Then Return True

        Dim acView = fieldconfig.GetPropertyValue("AC_VIEW", String.Empty)
        If String.IsNullOrWhiteSpace(acView) Then Return True

        Return DrataVia.AccessManagement.Security.IsInRoles(acView)
    End Function

    ''' <summary>
    ''' Loads the child records for the parent's current GUID, sorts them, prepares file and
    ''' sensitive values and assigns the grid's data source. The grid is bound immediately only when
    ''' forcebind is True. NeedDataSource passes False because the grid binds itself after that
    ''' event.
    ''' </summary>
    Private Sub BindList(forcebind As Boolean)
        If ControlConfig Is Nothing OrElse ChildFormId = 0 Then Exit Sub
        _ListBinded = True
        Me.fdlCRUD.FormId = Me.ChildFormId
        'Ordena As Colunas de Grid
        Dim displayColumns As New List(Of String)
        ' Only grid columns with a SortOrder above zero take part in sorting, ordered by
        ' SortOrder.
        For Each gridColumn As Structs.ControlConfig.GridColumn In ControlConfig.GridColumns.Where(Function(c) c.SortOrder > 0).Select(Function(c) c).OrderBy(Function(c) c.SortOrder)
            displayColumns.Add(gridColumn.FieldName)
        Next

        ' With no sort columns configured, the list is sorted by the child form's id field.
        If Not displayColumns.Any Then
            displayColumns.Add(Extensions.GetIdConfig(ChildFormFieldsConfig).Apelido)
        End If
        Dim lst = fdlCRUD.CRUDController.ListChildren(FormControl.CurrentGUID)
        'ordena a coluna se existir definida
        Dim ob = fdlCRUD.CRUDController.GetInfo(0)
        ' Sorts are applied from the last sort column to the first, so the first column's OrderBy
        ' is applied last and sets the primary order. For example, with A (SortOrder 1) and B
        ' (SortOrder 2), B is applied first and then A.
        For Each fieldConfig As String In displayColumns.AsEnumerable().Reverse()
            Dim prop = ob.GetType.GetProperty(fieldConfig)
            If prop IsNot Nothing Then
                lst = lst.OrderBy(Function(x) prop.GetValue(x, Nothing))
            End If
        Next

        ' Rewrites each file or sensitive column value on every record before binding. Values
        ' prefixed with "!@" are decrypted.
        For Each column In ControlConfig.GridColumns.Where(Function(c) FileColumns.Contains(c.FieldName) OrElse SensibleColumns.Contains(c.FieldName)).Select(Function(c) c)
            For Each item In lst
                Dim value = Extensions.ObjGetValue(item, column.FieldName).ToString()
                If value.StartsWith("!@") Then
                    value = DrataVia.Library.Encryption.Decrypt(value)
                End If
                ' A file value containing "/" becomes an anchor with a download link valid for 15
                ' minutes. The text shown is the part after the last "/", HTML-encoded. A value
                ' that is already an anchor is left as it is.
                If FileColumns.Contains(column.FieldName) AndAlso value.Contains("/") AndAlso Not value.StartsWith("<a href") Then
                    value = String.Format("<a href=""{0}"" target=""blank"">{1}</a>", System.Web.HttpUtility.HtmlAttributeEncode(DownloadHandler.GetLink(value, Now.AddMinutes(15), "")), System.Web.HttpUtility.HtmlEncode(value.Substring(value.LastIndexOf("/") + 1)))
                End If
                Extensions.ObjSetValue(item, column.FieldName, value)
            Next
        Next

        ' A non-empty list is converted to a DataTable, because ItemDataBound and CustomAggregate
        ' read each row as a DataRowView.
        If lst IsNot Nothing AndAlso lst.Any Then
            grdChildren.DataSource = DSTools.ToDataTable(lst)
        Else
            grdChildren.DataSource = lst.ToArray
        End If

        If forcebind Then grdChildren.DataBind()
    End Sub
    Private Sub grdChildren_NeedDataSource(sender As Object, e As GridNeedDataSourceEventArgs) Handles grdChildren.NeedDataSource
        BindList(False)
    End Sub
    Private Sub grdChildren_ItemDataBound(sender As Object, e As GridItemEventArgs) Handles grdChildren.ItemDataBound
        ' Only data rows are handled. Each row's "Id" is attached to its edit and delete buttons
        ' as the command argument and used to build its view link.
        If e.Item.ItemType = GridItemType.AlternatingItem OrElse e.Item.ItemType = GridItemType.Item Then
            Dim itemId As Integer = CInt(DirectCast(e.Item.DataItem, System.Data.DataRowView)("Id"))
            Dim btnEdit As ImageButton = CType(e.Item.FindControl("btnEdit"), ImageButton)
            btnEdit.CommandName = "ITEMEDIT"
            btnEdit.CommandArgument = itemId.ToString
            Dim btnEdit1 As ImageButton = CType(e.Item.FindControl("btnEdit"), ImageButton)
            btnEdit.CommandName = "ITEMEDIT"
            btnEdit.CommandArgument = itemId.ToString
            Dim litView As Literal = CType(e.Item.FindControl("litView"), Literal)
            ' The view link runs the read-only popup script for this item.
            litView.Text = String.Format("<a href=""javascript:{0}""><img src=""/WFResources/FormsWeb/Images/view.png"" style=""border-width:0px; width:20px;""></a>", GetPopupScript(itemId))
            Dim btnDelete As ImageButton = CType(e.Item.FindControl("btnDelete"), ImageButton)
            btnDelete.CommandName = "DELETEITEM"
            btnDelete.CommandArgument = itemId.ToString
        End If

    End Sub

    ''' <summary>
    ''' Builds the OpenPopUp call for a read-only view of the item (Enabled = False). When no window
    ''' size is configured it uses 1024px by 768px. The refresh link's UniqueID is also passed to
    ''' OpenPopUp, and a postback from that link runs lnkUpdate_Click. ChildFormDIVs is split on ";"
    ''' to give the sections to show.
    ''' </summary>
    Private Function GetPopupScript(itemId As Integer) As String
        Dim formOpenCfg As New FormPopupControl.FormOpenConfiguration() With {.Enabled = False, .FormAlias = ControlConfig.ChildFormAlias, .FormId = ChildFormId, .FormItemId = itemId, .FormVersion = ChildFormVersion, .ParentGUID = FormControl.CurrentGUID, .ShowCancel = True, .ShowSections = Nothing}
        If Not String.IsNullOrWhiteSpace(ControlConfig.ChildFormDIVs) Then formOpenCfg.ShowSections = ControlConfig.ChildFormDIVs.Split(";"c)

        Dim childFWidth As String = "1024px"
        If Not String.IsNullOrWhiteSpace(ControlConfig.WindowWidth) Then childFWidth = ControlConfig.WindowWidth
        Dim childFHeight As String = "768px"
        If Not String.IsNullOrWhiteSpace(ControlConfig.WindowHeight) Then childFHeight = ControlConfig.WindowHeight

        Return String.Format("OpenPopUp('{0}', '{1}', '{2}', '{3}','{4}');", FormPopupControl.GetPopupURL(formOpenCfg), ChildFormTitle, childFWidth, childFHeight, lnkUpdate.UniqueID)
    End Function

    Private Sub grdChildren_ItemCommand(sender As Object, e As GridCommandEventArgs) Handles grdChildren.ItemCommand
        ' Edit opens the item in the configured load mode.
        If e.CommandName = "ITEMEDIT" Then
            OpenEditForm(CInt(e.CommandArgument))
        ElseIf e.CommandName = "DELETEITEM" Then
            ' Checks the same configuration and delete-role conditions that hide the delete
            ' column, so a posted delete command is ignored whenever the column would be hidden.
            If Not ControlConfig.Enabled Then Exit Sub
            If Not String.IsNullOrWhiteSpace(ControlConfig.DeleteAccessList) AndAlso Not DrataVia.AccessManagement.Security.IsInRoles(ControlConfig.DeleteAccessList) Then Exit Sub
            fdlCRUD.FormId = Me.ChildFormId
            fdlCRUD.CRUDController.Delete(CInt(e.CommandArgument))
            BindList(True)
            ' The new item count is sent with the event after the list has been rebound.
            RaiseEvent ControlChanged(Me, grdChildren.MasterTableView.Items.Count)
        End If
    End Sub

    ''' <summary>
    ''' Counts the non-blank values of the column across the grid's rows and sums those that are
    ''' numeric. For example, the values 10, "" and 2.5 give counter 2 and total 12.5: a SUMCOUNT
    ''' column shows "2/12.5" and a SUM column shows "12.5". Any error is logged and the result
    ''' becomes "0".
    ''' </summary>
    Private Sub grdChildren_CustomAggregate(sender As Object, e As GridCustomAggregateEventArgs) Handles grdChildren.CustomAggregate
        Try
            Dim counter As Integer = 0
            Dim total As Double = 0
            Dim columnUniqueName = DirectCast(e.Column, GridBoundColumn).UniqueName
            For Each dataItem As GridDataItem In grdChildren.MasterTableView.Items
                Dim value = CType(dataItem.DataItem, System.Data.DataRowView)(columnUniqueName)
                If Not IsDBNull(value) AndAlso Not String.IsNullOrWhiteSpace(CStr(value)) Then
                    counter += 1
                    If IsNumeric(value) Then total += CDbl(value)
                End If
            Next
            If AggregateMethods.ContainsKey(columnUniqueName) AndAlso AggregateMethods(columnUniqueName) = "SUMCOUNT" Then
                e.Result = String.Format("{0}/{1}", counter, total)
            Else
                e.Result = total.ToString
            End If
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.Erro, "ChildForms.Aggregate", ex.ToString, CType(111000, EventCodes), Nothing)
            e.Result = "0"
        End Try
    End Sub

    ''' <summary>
    ''' Depending on SaveParent, the parent form is saved with or without validation before the
    ''' editor opens. If the save does not succeed, nothing opens. These comparisons are
    ''' case-sensitive.
    ''' </summary>
    Private Sub btnInsert_Click(sender As Object, e As EventArgs) Handles btnInsert.Click

        If ControlConfig.SaveParent = "YESNOVALIDATION" Then
            If FormControl.SaveForm(False).ExecResult <> IFormModule.ResultValue.Success Then
                Exit Sub
            End If
        ElseIf ControlConfig.SaveParent = "YESWITHVALIDATION" Then
            If FormControl.SaveForm(True).ExecResult <> IFormModule.ResultValue.Success Then
                Exit Sub
            End If
        End If
        ' 0 opens the child form to create a new item.
        OpenEditForm(0)
    End Sub

    Private Sub OpenEditForm(formItemId As Integer)
        ' Popup opens the child form in a window. InlineOver hides the list while the inline editor is
        ' shown. GridInline limits the editor to the controls of the grid columns.
        Select Case ControlConfig.LoadMode
            Case ZFormChild.Configuration.LoadModes.Popup
                Dim formOpenCfg As New FormPopupControl.FormOpenConfiguration() With {.Enabled = True, .FormAlias = ControlConfig.ChildFormAlias, .FormId = ChildFormId, .FormItemId = formItemId, .FormVersion = ChildFormVersion, .ParentGUID = FormControl.CurrentGUID, .ShowCancel = True, .ShowSections = Nothing}
                If Not String.IsNullOrWhiteSpace(ControlConfig.ChildFormDIVs) Then formOpenCfg.ShowSections = ControlConfig.ChildFormDIVs.Split(";"c)

                Dim childFWidth As String = "1024px"
                If Not String.IsNullOrWhiteSpace(ControlConfig.WindowWidth) Then childFWidth = ControlConfig.WindowWidth
                Dim childFHeight As String = "768px"
                If Not String.IsNullOrWhiteSpace(ControlConfig.WindowHeight) Then childFHeight = ControlConfig.WindowHeight

                ' The popup is opened by a startup script under a fixed key, so only one open call
                ' is registered per response.
                FormControl.RegisterStartupScript("CHILDFORMOPEN", String.Format("OpenPopUp('{0}', '{1}', '{2}', '{3}','{4}');", FormPopupControl.GetPopupURL(formOpenCfg), ChildFormTitle, childFWidth, childFHeight, lnkUpdate.UniqueID))

            Case ZFormChild.Configuration.LoadModes.Inline
                ' Inline mode shows the editor while keeping the grid visible.
                SetupInline(formItemId, False)
            Case ZFormChild.Configuration.LoadModes.InlineOver
                grdChildren.Visible = False
                SetupInline(formItemId, False)
            Case ZFormChild.Configuration.LoadModes.GridInline
                SetupInline(formItemId, True)
        End Select
    End Sub

    ''' <summary>
    ''' Hides the add panel and shows the inline editor, sized from the configuration. Width 600px
    ''' and height 400px give "width: 600px;height: 400px;overflow-y: scroll;". With neither set,
    ''' the style is "margin-bottom:1em;". With only a height set, the height is appended to the
    ''' margin.
    ''' </summary>
    Private Sub SetupInline(formItemId As Integer, gridMode As Boolean)
        pnlAdd.Visible = False
        pnlFormEdit.Visible = True
        Dim childFWidth As String = "margin-bottom:1em;"
        If Not String.IsNullOrWhiteSpace(ControlConfig.WindowWidth) Then childFWidth = $"width: {ControlConfig.WindowWidth};"
        If Not String.IsNullOrWhiteSpace(ControlConfig.WindowHeight) Then childFWidth = $"{childFWidth}height: {ControlConfig.WindowHeight};overflow-y: scroll;"
        pnlFormEdit.Attributes.Add("style", childFWidth)
        ' The editor is cleared before it is reconfigured, so nothing from a previously edited
        ' item carries over.
        flFormEdit.ClearFormControl()
        flFormEdit.Visible = True
        flFormEdit.FormId = Me.ChildFormId
        flFormEdit.FormVersion = Me.ChildFormVersion
        flFormEdit.FormItemId = formItemId
        flFormEdit.ParentGUID = FormControl.CurrentGUID
        If Not String.IsNullOrWhiteSpace(ControlConfig.ChildFormDIVs) Then
            flFormEdit.HiddenSections = FormPopupControl.ListHiddenSections(ControlConfig.ChildFormAlias, ControlConfig.ChildFormDIVs.Split(";"c))
        Else
            flFormEdit.HiddenSections = New String() {}
        End If

        flFormEdit.EnableCancel = True
        flFormEdit.IsFormGrid = False
        flFormEdit.GridControls = Nothing
        ' In grid mode only the child fields that match grid columns are editable. Their
        ' identifiers are collected in column Order without duplicates. IsFormGrid is set even
        ' when the child form configuration is not found, and GridControls then stays Nothing.
        If gridMode AndAlso ControlConfig.GridColumns?.Any Then
            Dim config = FormConfigManager.GetByAlias(ControlConfig.ChildFormAlias)
            If config IsNot Nothing Then
                Dim udfconfig = ConfigurationManager.GetFieldsConfiguration(config, False)
                Dim columnControls As New List(Of String)
                For Each column In ControlConfig.GridColumns.Select(Function(c) c).OrderBy(Function(c) c.Order)
                    Dim udfConfigProperty = udfconfig.Where(Function(c) c.Apelido = column.FieldName).Select(Function(c) c).FirstOrDefault
                    If (udfConfigProperty IsNot Nothing AndAlso Not columnControls.Contains(udfConfigProperty.Identifier)) Then columnControls.Add(udfConfigProperty.Identifier)
                Next
                flFormEdit.GridControls = columnControls.ToArray
            End If
            flFormEdit.IsFormGrid = True

        End If

        ' Initialize runs after every editor property has been set. The handlers attached here
        ' cover this request, and SetupControl attaches them again on later postbacks while the
        ' panel is visible.
        flFormEdit.Initialize()
        AddHandler flFormEdit.FormDataSaved, AddressOf FormControlDataSaved
        AddHandler flFormEdit.ExecCancelled, AddressOf ExecCancelled

    End Sub

    ''' <summary>
    ''' Posted back through the refresh link after the popup is used. It rebinds the list and
    ''' reports the new count.
    ''' </summary>
    Private Sub lnkUpdate_Click(sender As Object, e As EventArgs) Handles lnkUpdate.Click
        BindList(True)
        RaiseEvent ControlChanged(Me, grdChildren.MasterTableView.Items.Count)

    End Sub

    ''' <summary>
    ''' After a save in the inline editor, the list is rebound, the view returns to the list and the
    ''' new item count is raised.
    ''' </summary>
    Private Sub FormControlDataSaved(formData As IFormsDataObject, isPartial As Boolean)
        BindList(True)
        ResetView()
        RaiseEvent ControlChanged(Me, grdChildren.MasterTableView.Items.Count)
    End Sub

    Private Sub ExecCancelled()
        ResetView()
    End Sub

    ''' <summary>
    ''' Returns to the list: shows the add panel and the grid, and hides the inline editor.
    ''' </summary>
    Private Sub ResetView()
        pnlAdd.Visible = True
        grdChildren.Visible = True
        pnlFormEdit.Visible = False
        flFormEdit.Visible = False
    End Sub

    ''' <summary>
    ''' Publishes the item count in the hidden field and passes the container's client id as the
    ''' vlControlName attribute. With auto-postback on, a changed count raises ControlChanged as
    ''' "TXT|n". For example, a change from "2" to 3 items raises "TXT|3", and a change to no items
    ''' sets the field to empty and raises "TXT|0".
    ''' </summary>
    Private Sub ZFFormChild_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        hidItemsCount.Attributes.Add("vlControlName", pnlcontrol.ClientID)
        Dim lastHidValue = hidItemsCount.Text
        If grdChildren.Items.Count > 0 Then
            hidItemsCount.Text = grdChildren.Items.Count.ToString
        Else
            hidItemsCount.Text = String.Empty
        End If

        If Me.HasAutoPostBack Then
            If Not lastHidValue = hidItemsCount.Text Then
                Dim cValue As Integer = If(String.IsNullOrWhiteSpace(hidItemsCount.Text), 0, CInt(hidItemsCount.Text))
                RaiseEvent ControlChanged(Me, $"TXT|{cValue}")
            End If
        End If

        ' Binds now if neither setup, a command nor NeedDataSource bound the list in this request.
        If _ListBinded = False Then
            BindList(True)
        End If
        ' With DisableAfterEdit, one existing item is enough to stop further inserts.
        If ControlConfig.DisableAfterEdit AndAlso grdChildren.Items.Count > 0 Then
            btnInsert.Enabled = False
        End If
        ' When inserting is disabled, the insert button and the edit and delete columns are hidden
        ' and the view column is shown in their place. Otherwise the view column is hidden.
        If Not btnInsert.Enabled Then
            btnInsert.Visible = False
            grdChildren.Columns.FindByUniqueName("EDITITEM").Visible = False
            grdChildren.Columns.FindByUniqueName("DELITEM").Visible = False
            grdChildren.Columns.FindByUniqueName("VIEWITEM").Visible = True
        Else
            grdChildren.Columns.FindByUniqueName("VIEWITEM").Visible = False
        End If
    End Sub
#End Region

End Class
