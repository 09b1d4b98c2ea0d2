' Shows the child records of an enclosing parent form in the ListChild grid and lets the user add,
' edit, view or delete them through a child-form URL opened on the client. Update receives an
' XmlElement describing the child form, keeps its XML in ViewState and calls LoadDataGrid.
' LoadDataGrid uses GetDataSource and GetFacade to build the bound columns and _ColumnsProperties
' and to fetch the children by the parent GUID, then binds. Binding runs ItemCreated (column
' visibility, a leading action cell) and ItemDataBound (formatting, file links, sum and count
' totals), and PreRender turns the totals into client script. On postback Page_Load restores the
' XML, handles a pending delete from hndRemoveChild and rebinds before the click and command
' handlers run.
Option Explicit On
Imports System.Collections.Generic
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web
Imports System.Xml
Imports DrataVia.SelbeRa
Imports DrataVia.SelbeRa.Toolbox.Web.UI
Imports System.Linq
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.ValdaRex
Imports DrataVia.SelbeRa.Toolbox.Entity
Imports DrataVia.Library

Namespace DrataVia.SelbeRa.UI
Partial Public Class FormsChild
    Inherits UserControl
    Implements IObserver

    ''' <summary>
    ''' Hashtable field created with the control; GetDataSource declares a local Dictionary of the
    ''' same name, so that method does not touch this field.
    ''' </summary>
    Private objColumnList As Hashtable = New Hashtable
    ''' <summary>
    ''' Visibility of each original bound column, filled from the header row in ItemCreated. Item
    ''' rows read it by position: ItemCreated uses the same index before the action cell exists,
    ''' while ItemDataBound shifts by one because index 0 is then the action cell.
    ''' </summary>
    Private objVisibleList As Boolean()
    ''' <summary>
    ''' Child-form configuration element; GetFacade, GetDataSource and LoadDataGrid read its Facade,
    ''' Columns and Apelido children, so it has to be set through Update or Page_Load before the
    ''' grid is loaded.
    ''' </summary>
    Private XmlNode As XmlElement
    ''' <summary>
    ''' Virtual path of the child form's .ascx, set by GetFacade and encrypted into ChildURI by
    ''' LoadDataGrid, which therefore has to run GetDataSource first.
    ''' </summary>
    Private strFormsChildASCX As String
    ''' <summary>
    ''' Set by the Enabled setter when the control is disabled; PreRender then hides the last two
    ''' grid columns if their headers are blank.
    ''' </summary>
    Private hideEditColumns As Boolean = False
    ''' <summary>
    ''' One entry per displayed column. Index is the cell position inside a rendered row and is
    ''' shifted when cells are inserted at position 0; Sum and Count start at 0 when the column has
    ''' that total and at Nothing otherwise, and are accumulated while rows are bound. GetDataSource
    ''' rebuilds the list on each load.
    ''' </summary>
    Private _ColumnsProperties As New List(Of ColumnFooterProperties)
    ''' <summary>
    ''' File viewers keyed by extension, used to pick the icon shown next to a downloadable file.
    ''' </summary>
    Private _MyReaders As Dictionary(Of String, Reader) = ValdaRex.Management.Settings.Readers.GetReaders

    ''' <summary>
    ''' Marked Serializable so an instance can be kept in ViewState by the LorvavexContext property
    ''' and survive postbacks.
    ''' </summary>
    <Serializable()>
    Private Class LorvavexContextProps
        Public Property ItemProcessId As Integer
        Public Property StepItemId As Integer
        Public Property StepId As Integer
        Public Property ItemSubProcessId As Integer
        Private Property _addicionalQueryString As String

        ''' <summary>
        ''' Builds the extra query string once and keeps it in the private field; only ids greater
        ''' than zero are added, each encrypted with EncQueryStr. For example, ItemProcessId 12 and
        ''' StepId 0 give only "&amp;IPRID=" plus the encrypted 12. When every id is zero the result
        ''' stays empty and is rebuilt on each read.
        ''' </summary>
        Public ReadOnly Property AddicionalQueryString As String
            Get
                If String.IsNullOrWhiteSpace(_addicionalQueryString) Then
                    _addicionalQueryString = String.Empty
                    If Me.ItemProcessId > 0 Then
                        _addicionalQueryString &= $"&IPRID={Library.Encryption.EncQueryStr(ItemProcessId)}"
                    End If
                    If Me.StepItemId > 0 Then
                        _addicionalQueryString &= $"&ETIID={Library.Encryption.EncQueryStr(StepItemId)}"
                    End If
                    If Me.StepId > 0 Then
                        _addicionalQueryString &= $"&ETAID={Library.Encryption.EncQueryStr(StepId)}"
                    End If
                    If Me.ItemSubProcessId > 0 Then
                        _addicionalQueryString &= $"&ISPID={Library.Encryption.EncQueryStr(ItemSubProcessId)}"
                    End If
                End If
                Return _addicionalQueryString
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Per-column layout and footer data. ColumnName is the header shown, ColumnOriginalName the
    ''' bound field, and Type the kind of value last found while summing, which decides how
    ''' GetStringSumValue formats the total.
    ''' </summary>
    Private Class ColumnFooterProperties
        Public Property Index As Integer
        Public Property ColumnOriginalName As String
        Public Property ColumnName As String
        Public Property ColumnOrder As Integer
        Public Property IsCurrencyFormat As Boolean
        Public Property FieldFormat As String
        Public Property ToolTip As String
        Public Property JSVariableName As String
        ''' <summary>
        ''' Nothing means the column has no sum footer; GetDataSource sets it to 0 for summed
        ''' columns and ItemDataBound adds each parsed cell value to it.
        ''' </summary>
        Public Property Sum As Double?
        Public Property Count As Integer?
        Public Property Type As Type

        ''' <summary>
        ''' Formats the accumulated Sum according to Type and returns an empty string when the
        ''' column has no sum. With Type Integer a Sum of 7.0 gives "7"; with Decimal and
        ''' IsCurrencyFormat the current UI culture's currency format is used; Decimal without
        ''' currency gives two decimals, so 1234.5 becomes "1234.50"; any other Type falls back to
        ''' the Double's own ToString.
        ''' </summary>
        Public Function GetStringSumValue() As String
            Dim strResponse As String = String.Empty
            If Me.Sum IsNot Nothing Then
                If Me.Type = GetType(Integer) Then
                    Dim interResponse As Integer = 0
                    ' The nullable Double is turned into text and parsed back; a failed parse
                    ' leaves the value at 0.
                    Integer.TryParse(Me.Sum, interResponse)
                    strResponse = interResponse.ToString
                ElseIf Me.Type = GetType(Double) Then
                    Dim interResponse As Double = 0
                    Double.TryParse(Me.Sum, interResponse)
                    strResponse = interResponse.ToString(System.Globalization.CultureInfo.CurrentUICulture)
                ElseIf Me.Type = GetType(Decimal) Then
                    Dim decResponse As Decimal = 0
                    Decimal.TryParse(Me.Sum, decResponse)
                    If IsCurrencyFormat Then
                        strResponse = decResponse.ToString("C", System.Globalization.CultureInfo.CurrentUICulture)
                    Else
                        strResponse = String.Format("{0:F2}", decResponse)
                    End If
                Else
                    strResponse = Me.Sum.ToString()
                End If
            End If
            Return strResponse
        End Function
    End Class

    ''' <summary>
    ''' One sorting key read from a column's "sort" attribute; lower Order values end up as the
    ''' stronger sort key in GetDataSource.
    ''' </summary>
    Private Class OrderByField
        Public Property FieldName As String
        Public Property Order As String
    End Class

    Private Class CellConfig
        Public Property ColumnOrder As Integer
        Public Property ColumnName As String
        Public Property ColumnDataField As String
        Public Property IsCurrencyFormat As Boolean
        Public Property FormChildColumnItem As FormsChildColumn
    End Class

    ''' <summary>
    ''' Values parsed from one child node of the Columns element before they are copied into a
    ''' ColumnFooterProperties entry.
    ''' </summary>
    Private Class FormsChildColumn
        Public Property Description As String
        Public Property FieldName As String
        Public Property ToolTip As String
        Public Property Count As Boolean
        Public Property Sum As Boolean
        Public Property Order As Integer
        Public Property FieldFormat As String
    End Class
    ''' <summary>
    ''' Walks up through Parent and at most the next nine ancestors, ten controls in all, and
    ''' returns the first ID that parses as a positive integer, or Nothing when none does.
    ''' </summary>
    Private Function GetModuleContentId() As Integer?
        Dim ctrl As Control = Parent
        Dim id As Integer
        Dim i As Integer = 0
        Do While ctrl Is Nothing = False AndAlso i <= 9
            If Integer.TryParse(ctrl.ID, id) AndAlso id > 0 Then
                Return id
            Else
                ctrl = ctrl.Parent
                i += 1
            End If
        Loop
        Return Nothing
    End Function
    ''' <summary>
    ''' Backing document for objXmlConfig; it lives only for the current request because it is not
    ''' kept in ViewState.
    ''' </summary>
    Private _objXmlConfig As New XmlDocument
    ''' <summary>
    ''' Loads the form's XML configuration on first use from the FormsControl1 found inside the
    ''' nearest parent Panel, and reloads it whenever the document is still empty.
    ''' </summary>
    Private ReadOnly Property objXmlConfig As XmlDocument
        Get
            If IsNothing(_objXmlConfig) OrElse String.IsNullOrWhiteSpace(_objXmlConfig.OuterXml) Then
                Dim fc As DrataVia.SelbeRa.Toolbox.Web.UI.FormsControl = Library.Objects.FindChildObject(Of DrataVia.SelbeRa.Toolbox.Web.UI.FormsControl)(Library.Objects.FindParentObject(Of System.Web.UI.WebControls.Panel)(Me, String.Empty), "FormsControl1")
                _objXmlConfig.LoadXml(fc.XmlConfig)
            End If
            Return _objXmlConfig
        End Get
    End Property

    ''' <summary>
    ''' Popup width read from the Objetos/&lt;control ID&gt;/WindowWidth node of the form
    ''' configuration and cached as text in ViewState, so the configuration is read only on the
    ''' first access. A missing or blank node gives 640.
    ''' </summary>
    Private ReadOnly Property WindowWidth() As Integer
        Get
            If String.IsNullOrWhiteSpace(ViewState.Item("WindowWidth")) Then
                Dim strReturn As String = String.Empty

                If Not objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/WindowWidth") Is Nothing AndAlso
               Not String.IsNullOrWhiteSpace(objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/WindowWidth").InnerText) Then
                    strReturn = objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/WindowWidth").InnerText
                End If

                If String.IsNullOrWhiteSpace(strReturn) Then
                    ' The number is stored as the text "640", which keeps the ViewState value a
                    ' string like the one read from XML.
                    strReturn = 640
                End If
                ViewState.Add("WindowWidth", strReturn)
            End If

            Return CInt(ViewState.Item("WindowWidth"))
        End Get
    End Property

    Private ReadOnly Property WindowHeight() As Integer
        Get
            If String.IsNullOrWhiteSpace(ViewState.Item("WindowHeight")) Then
                Dim strReturn As String = String.Empty

                If Not objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/WindowHeight") Is Nothing AndAlso
               Not String.IsNullOrWhiteSpace(objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/WindowHeight").InnerText) Then
                    strReturn = objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/WindowHeight").InnerText
                End If

                If String.IsNullOrWhiteSpace(strReturn) Then
                    strReturn = 480
                End If
                ViewState.Add("WindowHeight", strReturn)
            End If

            Return CInt(ViewState.Item("WindowHeight"))
        End Get
    End Property

    ''' <summary>
    ''' True only when the SaveParent node text equals "TRUE" in any letter case; "yes" or "1" give
    ''' False. The result is cached in ViewState, so later reads on postback skip the XML.
    ''' </summary>
    Private ReadOnly Property SaveParent() As Boolean
        Get
            If Me.ViewState.Item("SaveParent") Is Nothing Then
                Dim blnReturn As Boolean = False

                If Not objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/SaveParent") Is Nothing AndAlso
               Not String.IsNullOrWhiteSpace(objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/SaveParent").InnerText) AndAlso
               objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/SaveParent").InnerText.ToUpper().Equals("TRUE") Then
                    blnReturn = True
                End If

                Me.ViewState.Add("SaveParent", blnReturn)
            End If

            Return CBool(Me.ViewState.Item("SaveParent"))
        End Get
    End Property

    ''' <summary>
    ''' Same lookup and caching as SaveParent; when true, OpenChild is given the client ID of an
    ''' element in place of null as its fourth argument.
    ''' </summary>
    Private ReadOnly Property OpenChildInline() As Boolean
        Get
            If Me.ViewState.Item("OpenChildInline") Is Nothing Then
                Dim blnReturn As Boolean = False

                If Not objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/OpenChildInline") Is Nothing AndAlso
               Not String.IsNullOrWhiteSpace(objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/OpenChildInline").InnerText) AndAlso
               objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/OpenChildInline").InnerText.ToUpper().Equals("TRUE") Then
                    blnReturn = True
                End If

                Me.ViewState.Add("OpenChildInline", blnReturn)
            End If

            Return CBool(Me.ViewState.Item("OpenChildInline"))
        End Get
    End Property

    ''' <summary>
    ''' Part of the observer contract; the getter returns an empty string and the setter discards
    ''' its value.
    ''' </summary>
    Public Property DataSourceProperty() As String Implements Toolbox.Web.UI.IObserver.DataSourceProperty
        Get
            Return String.Empty
        End Get
        Set(ByVal Value As String)

        End Set
    End Property

    Public WriteOnly Property CssClass() As String
        Set(ByVal Value As String)
            ListChild.CssClass = Value
        End Set
    End Property

    Private strValidator As String
    Public Property Validator() As String
        Get
            Return strValidator
        End Get

        Set(ByVal Value As String)
            strValidator = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored in ViewState under a key built from the parent's ID and this control's ID, or just
    ''' this ID when there is no parent, so sibling child lists keep separate flags. When nothing
    ''' has been stored the control counts as enabled.
    ''' </summary>
    Public Property Enabled() As Boolean Implements IObserver.Enabled
        Get
            If Me.Parent Is Nothing Then
                If ViewState("FormChildEnabled" & Me.ID) Is Nothing Then
                    Return True
                Else
                    Return CBool(ViewState("FormChildEnabled" & Me.ID))
                End If
            Else
                If ViewState("FormChildEnabled" & Parent.ID & Me.ID) Is Nothing Then
                    Return True
                Else
                    Return CBool(ViewState("FormChildEnabled" & Parent.ID & Me.ID))
                End If
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Me.Parent Is Nothing Then
                ViewState("FormChildEnabled" & Me.ID) = Value
            Else
                ViewState("FormChildEnabled" & Parent.ID & Me.ID) = Value
            End If
            ' Depends on how many grid columns exist when the setter runs; with two or fewer
            ' columns the edit columns are not flagged for hiding.
            If Value = False AndAlso ListChild.Columns.Count > 2 Then
                hideEditColumns = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The identifiers below hold data for the current request only; PortalId, AreaId and FormId
    ''' are filled by GetFacade and used by ItemDataBound to locate uploaded files.
    ''' </summary>
    Private Property ItemProcessId As Integer
    Private Property StepId As Integer
    Private Property AttachId As Integer
    Private Property WorkflowContextQueryString As String
    Private Property PortalId As Integer
    Private Property AreaId As Integer
    Private Property FormId As Integer
    Private Property CurrentUserId As Integer
    ''' <summary>
    ''' The two footer flags are set by LoadDataGrid from _ColumnsProperties; when both are true
    ''' HasMultiFooterLines makes each footer cell carry two lines separated by NewLineHTML.
    ''' </summary>
    Private Property HasSumFooterLine As Boolean = False
    Private Property HasCountFooterLine As Boolean = False
    Private Property HasMultiFooterLines As Boolean = False
    ''' <summary>
    ''' Set by ItemCreated once a data row has received the action cell, so the footer also gets a
    ''' leading cell and stays aligned.
    ''' </summary>
    Private Property AddEditColumn As Boolean = False
    ''' <summary>
    ''' Separator placed between the count line and the sum line inside one footer cell.
    ''' </summary>
    Private Property NewLineHTML As String = "<br/><hr class=""hrFormsChild"" style=""margin:0 -0.5em;"" />"

    ''' <summary>
    ''' Only mirrors the last value read from ViewState by LorvavexContext.
    ''' </summary>
    Private Property _lorvavexContext As LorvavexContextProps
    ''' <summary>
    ''' Kept in ViewState so the workflow ids gathered on the first load are still available on
    ''' postbacks; Page_Load fills it only while ViewState holds nothing.
    ''' </summary>
    Private Property LorvavexContext As LorvavexContextProps
        Get
            _lorvavexContext = TryCast(ViewState("LorvavexContext"), LorvavexContextProps)
            Return _lorvavexContext
        End Get
        Set(value As LorvavexContextProps)
            If ViewState("LorvavexContext") Is Nothing Then
                ViewState.Add("LorvavexContext", value)
            Else
                ViewState("LorvavexContext") = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Order matters here: captions and the current user come first, then on postback the XML is
    ''' restored, any delete is carried out and the grid is rebound, all before postback event
    ''' handlers such as btnInsert_Click and ItemCommand run, so they work with the rebuilt grid.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim xmlDoc As XmlDocument
        TrataRegionalization()
        Me.CurrentUserId = Management.DataTools.CurrentUserId

        ' On the first request nothing is bound here; the grid is filled when the observer calls
        ' Update with the configuration element.
        If Me.Page.IsPostBack Then
            If Not ViewState("Xml" & ClientID) Is Nothing AndAlso ViewState("Xml" & ClientID) <> "" Then
                xmlDoc = New XmlDocument
                xmlDoc.LoadXml(CStr(ViewState("Xml" & ClientID)))
                XmlNode = xmlDoc.DocumentElement

                ' hndRemoveChild holds "<record key>@<ClientID>", the shape built by the delete
                ' icon in ItemCreated. The part after "@", up to any comma, must equal this
                ' control's ClientID, so among several child lists on a page only the targeted one
                ' deletes; "57@ctl00_Child1" deletes record 57 only in the control whose ClientID
                ' is ctl00_Child1.
                If Request.Form("hndRemoveChild") <> "" Then
                    If Request.Form("hndRemoveChild").IndexOf("@") <> -1 Then
                        If Split(Split(Request.Form("hndRemoveChild"), "@")(1), ",")(0) = ClientID AndAlso
                           Me.Enabled AndAlso
                           Toolbox.Web.UI.ControlPermission.DeleteVerify(Me) Then
                            DeleteListChild(Split(Request.Form("hndRemoveChild"), "@")(0))
                        End If
                    End If
                End If

                ' Rebuilds the columns, totals and row controls from the restored XML on each
                ' postback, after any deletion.
                Update(XmlNode)
            End If
        End If

        ' Sets this control's visibility and the insert button's state from the permission checks.
        CheckPermission()

        Dim objParent As Object = Parent
        ' When placed directly in a toolbox DIV, the insert button follows the DIV's Enabled value
        ' unless this control's Enabled attribute is explicitly false; the late-bound call reads
        ' Enabled from the DIV object.
        If objParent.GetType Is GetType(DrataVia.SelbeRa.Toolbox.Web.UI.DIV) Then
            If Not IsNothing(Me.Attributes.Item("Enabled")) Then
                If CType(Me.Attributes.Item("Enabled"), Boolean) = True Then
                    btnInsert.Enabled = CBool(objParent.Enabled)
                Else 'se o child tiver explicitamente setado que é Enabled = false, forçamos false, obedcendo assim a configuração explícita do child
                    btnInsert.Enabled = False
                End If
            End If
        End If


        ' The workflow parameters come from the HttpContext item "WFLParams"; each id stays 0 when
        ' the matching part is missing, and AddicionalQueryString then leaves it out of the URL.
        If LorvavexContext Is Nothing Then
            If Not HttpContext.Current Is Nothing AndAlso
       Not HttpContext.Current.Items Is Nothing AndAlso
       (Not HttpContext.Current.Items.Item("WFLParams") Is Nothing) Then
                Dim ctxParams As WFWorkflow.Objects.Execucao.ItemParametro = TryCast(HttpContext.Current.Items.Item("WFLParams"), WFWorkflow.Objects.Execucao.ItemParametro)
                Dim itemProcess As Integer = 0
                Dim stepItem As Integer = 0
                Dim stepNumber As Integer = 0
                Dim itemSubProcess As Integer = 0

                If Not ctxParams Is Nothing Then
                    If Not ctxParams.ItemProcesso Is Nothing Then
                        itemProcess = ctxParams.ItemProcesso.Id
                    End If
                    If Not ctxParams.Etapa Is Nothing Then
                        stepNumber = ctxParams.Etapa.Id
                    End If
                    If Not ctxParams.EtapaItem Is Nothing Then
                        stepItem = ctxParams.EtapaItem.Id
                    End If
                    If Not ctxParams.SubProcessId = Nothing Then
                        itemSubProcess = ctxParams.SubProcessId
                    End If
                End If

                ' Stored through the property setter, which places the object in ViewState for
                ' later postbacks.
                Me.LorvavexContext = New LorvavexContextProps With {
                    .ItemProcessId = itemProcess,
                    .ItemSubProcessId = ctxParams.SubProcessId,
                    .StepId = stepNumber,
                    .StepItemId = stepItem
                }
            End If
        End If

    End Sub

    ''' <summary>
    ''' Runs after all event handling, so its choices about the insert button, edit columns and row
    ''' count override those made earlier in the request.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        If Not Me.btnInsert Is Nothing Then
            Me.btnInsert.Visible = (Me.Enabled AndAlso ControlPermission.EnableVerify(Me))
        End If
        ' Only columns with blank headers are hidden, which spares data columns whose headers have
        ' text.
        If hideEditColumns Then
            If String.IsNullOrWhiteSpace(ListChild.Columns(ListChild.Columns.Count - 1).HeaderText) Then
                ListChild.Columns(ListChild.Columns.Count - 1).Visible = False
            End If

            If String.IsNullOrWhiteSpace(ListChild.Columns(ListChild.Columns.Count - 2).HeaderText) Then
                ListChild.Columns(ListChild.Columns.Count - 2).Visible = False
            End If
        End If

        Trace.Write("PAGE_PRERENDER_1", String.Format("Me.ListChild.Items.Count = [{0}]", ListChild.Items.Count))
        If ListChild.Items.Count = 0 Then
            ' não há registros. limpar o TextBox deixando o validador invisível
            txtValidatorField.Text = String.Empty
            ListChild.Visible = False
        Else
            txtValidatorField.Text = CStr(ListChild.Items.Count)
            ListChild.Visible = True
        End If

        ' Emits one JavaScript variable per summed or counted column and a call to a page function
        ' named after it, run only if that function exists. With Apelido "Pedido", field "Valor"
        ' and sum 1234.5 the script holds "var Pedido_Valor = '1234.5';" and
        ' "if(window.sumPedido_Valor) {sumPedido_Valor(Pedido_Valor);}".
        If _ColumnsProperties.Any() Then
            Dim strMultiSumLine As New System.Text.StringBuilder
            Dim strSumStartupScript As New System.Text.StringBuilder
            Dim strMultiCountLine As New System.Text.StringBuilder
            Dim strCountStartupScript As New System.Text.StringBuilder
            For i As Integer = 0 To _ColumnsProperties.Count - 1
                Dim strColumnName As String = _ColumnsProperties(i).JSVariableName
                If _ColumnsProperties(i).Sum.HasValue Then
                    ' The en-US culture keeps "." as the decimal point in the script whatever the
                    ' user's culture.
                    strMultiSumLine.AppendFormat("    var {0} = '{1}';", strColumnName, _ColumnsProperties(i).Sum.Value.ToString(New System.Globalization.CultureInfo("en-US")))
                    strMultiSumLine.AppendLine()
                    strSumStartupScript.AppendFormat("    if(window.sum{0}) {{sum{0}({0});}}", strColumnName)
                    strSumStartupScript.AppendLine()
                End If

                If _ColumnsProperties(i).Count.HasValue Then
                    strMultiCountLine.AppendFormat("    var {0}Count = '{1}';", strColumnName, _ColumnsProperties(i).Count.Value.ToString)
                    strMultiCountLine.AppendLine()
                    strCountStartupScript.AppendFormat("    if(window.count{0}) {{count{0}({0}Count);}}", strColumnName)
                    strCountStartupScript.AppendLine()
                End If

            Next
            SetModuleStartupScript("SUMScript", strMultiSumLine.ToString)
            SetModuleStartupScript("SUMStartScript", strSumStartupScript.ToString)
            SetModuleStartupScript("COUNTScript", strMultiCountLine.ToString)
            SetModuleStartupScript("COUNTStartScript", strCountStartupScript.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Shapes each grid row as it is created: the header decides which columns are shown, data rows
    ''' get the action icons, and the footer receives the totals.
    ''' </summary>
    Private Sub ListChild_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles ListChild.ItemCreated
        Dim objSaveParent As TableCell = Nothing
        ' Header cells start hidden and are shown only when their text matches a ColumnName in
        ' _ColumnsProperties, ignoring case; a matched cell gets the display name, tooltip, and an
        ' ID equal to the bound field name.
        If e.Item.ItemType = ListItemType.Header Then
            ReDim objVisibleList(e.Item.Cells.Count - 1)

            For i As Integer = 0 To e.Item.Cells.Count - 1
                Dim columnOriginalName = e.Item.Cells(i).Text
                Dim colProp As ColumnFooterProperties = _ColumnsProperties.Where(Function(x) Not String.IsNullOrWhiteSpace(x.ColumnName) AndAlso x.ColumnName.Equals(columnOriginalName, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault
                e.Item.Cells(i).Visible = False
                objVisibleList(i) = False
                If Not colProp Is Nothing Then
                    e.Item.Cells(i).Visible = True
                    objVisibleList(i) = e.Item.Cells(i).Visible
                    e.Item.Cells(i).Text = colProp.ColumnName
                    e.Item.Cells(i).ToolTip = colProp.ToolTip
                    e.Item.Cells(i).ID = colProp.ColumnOriginalName
                End If
            Next

            ' The empty first header cell lines the header up with the action cell that data rows
            ' receive at position 0.
            Dim cell As New TableCell
            cell.Text = ""
            e.Item.Cells.AddAt(0, cell)
        Else
            ' Visibility is applied by position here, before the action cell is inserted, so index
            ' i of objVisibleList matches cell i.
            If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
                For i As Integer = 0 To e.Item.Cells.Count - 1
                    e.Item.Cells(i).Visible = objVisibleList(i)
                    If objVisibleList(i) AndAlso
                       IsDate(e.Item.Cells(i).Text) AndAlso
                       e.Item.Cells(i).Text.Split("/").Count = 3 Then
                        Format(CDate(e.Item.Cells(i).Text), "dd/MM/yyyy")
                    End If
                Next

                ' DataItem is set only while the grid is being data-bound, so the action icons are
                ' built only during binding.
                If Not e.Item.DataItem Is Nothing Then
                    ' The action column starts at 30 pixels and widens by 25 for each delete or
                    ' edit icon; delete plus edit gives 80. The width is applied only in the view
                    ' branch below.
                    Dim objColumnWidth As New Unit(30)
                    If Toolbox.Web.UI.ControlPermission.DeleteVerify(Me) AndAlso
                       Me.Enabled Then
                        objSaveParent = New TableCell
                        Dim objRemoveImage As HtmlImage = New HtmlImage

                        objRemoveImage.Src = DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.Root & "WFResources/Common/Images/Icons/delete.png"
                        objRemoveImage.Style.Add("cursor", "hand")
                        ' The confirm text comes from glossary key Q1; the value passed to the
                        ' client is "<CodigoAutomatico>@<ClientID>", the shape that Page_Load
                        ' reads from hndRemoveChild.
                        objRemoveImage.Attributes.Add("OnClick", "if ((confirm('" & Management.MngGlossary.GetText("Q1") & "')) == true) { AlvitixWeb.RemoveChild('" & CType(e.Item.DataItem, IValueObject).GetProperty("CodigoAutomatico") & "@" & ClientID & "'); }")
                        objSaveParent.Controls.Add(objRemoveImage)

                        objColumnWidth = New Unit(objColumnWidth.Value + 25)

                        ' When the page's Mode query value decrypts to "RO" the icon is hidden but
                        ' stays in the cell.
                        If Not Request.QueryString.Item("Mode") Is Nothing Then
                            objRemoveImage.Visible = Not Encryption.DecQueryStr(Request.QueryString.Item("Mode")).Equals("RO")
                        End If

                    End If


                    Dim strURIChild As String
                    ' Each row URL is ChildURI plus the encrypted CodigoAutomatico as RecordID and
                    ' the row GUID as RecordGUID. The workflow query string is added only when
                    ' ChildURI does not already contain it; an empty query string is always
                    ' contained, so nothing is added then.
                    strURIChild = $"{Me.ChildURI}&RecordID={Encryption.EncQueryStr(CType(e.Item.DataItem, IValueObject).GetProperty("CodigoAutomatico"))}&RecordGUID={CType(e.Item.DataItem, IValueObject).GetProperty("GUID")}"
                    If Not LorvavexContext Is Nothing AndAlso Not Me.ChildURI.Contains(LorvavexContext.AddicionalQueryString) Then
                        strURIChild &= LorvavexContext.AddicionalQueryString
                    End If
                    ' Keeps the URL from before Mode is added, so the view link can carry its own
                    ' Mode.
                    Dim strURIView As String = strURIChild

                    ' The fourth OpenChild argument is the JavaScript literal null, or the quoted
                    ' client ID of pnInlineChildForm, falling back to btnInsert when the panel
                    ' does not exist.
                    Dim strJavascriptNull As String = If(OpenChildInline = False, "null",
                                                         $"'{If(Me.pnInlineChildForm?.ClientID, Me.btnInsert?.ClientID)}'")

                    'Verifica se tem permissão para alterar
                    If Toolbox.Web.UI.ControlPermission.EnableVerify(Me) AndAlso
                       Me.Enabled = True Then
                        If objSaveParent Is Nothing Then
                            objSaveParent = New TableCell
                        End If

                        ' Edit links carry the encrypted mode "ED".
                        strURIChild &= $"&Mode={Encryption.EncQueryStr("ED")}"
                        ' In save-parent mode the edit icon is a server ImageButton whose command
                        ' argument is the edit URL, so ItemCommand can save the parent form before
                        ' opening the child; otherwise a client-only image calls OpenChild
                        ' directly and returns false to stop a postback.
                        If Me.SaveParent = True Then
                            Dim LinkButton As New ImageButton
                            LinkButton.ImageUrl = DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.Root & "WFResources/Common/Images/Icons/edit.png"
                            LinkButton.Style.Add("cursor", "hand")
                            LinkButton.CommandName = "SAVEEDIT"
                            LinkButton.CommandArgument = strURIChild
                            objSaveParent.Controls.Add(LinkButton)

                            objColumnWidth = New Unit(objColumnWidth.Value + 25)

                            If Not Request.QueryString.Item("Mode") Is Nothing Then
                                LinkButton.Visible = Not Encryption.DecQueryStr(Request.QueryString.Item("Mode")).Equals("RO")
                            End If
                        Else
                            Dim objEditImage As HtmlImage = New HtmlImage

                            objEditImage.Src = DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.Root & "WFResources/Common/Images/Icons/edit.png"
                            objEditImage.Style.Add("cursor", "hand")
                            objEditImage.Attributes.Add("OnClick", String.Format("AlvitixWeb.OpenChild('{0}', '{1}', '{2}', {3}, event);return false;", strURIChild, Me.WindowWidth, Me.WindowHeight, strJavascriptNull))
                            objSaveParent.Controls.Add(objEditImage)
                            objColumnWidth = New Unit(objColumnWidth.Value + 25)

                            If Not Request.QueryString.Item("Mode") Is Nothing Then
                                objEditImage.Visible = Not Encryption.DecQueryStr(Request.QueryString.Item("Mode")).Equals("RO")
                            End If
                        End If
                    End If

                    'Verifica se tem permissão para ler
                    If Toolbox.Web.UI.ControlPermission.AccessVerify(Me) Then
                        ' The edit link has already copied the URL with Mode ED, so it is
                        ' unaffected. The view link starts again from the URL before Mode ED was
                        ' added, so it carries only Mode RO and the FormsContainer flag.
                        strURIChild = $"{strURIView}&Mode={Encryption.EncQueryStr("RO")}"
                        If objSaveParent Is Nothing Then
                            objSaveParent = New TableCell
                        End If

                        Dim objViewImage As HtmlImage
                        objViewImage = New HtmlImage
                        objViewImage.Src = DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.Root & "WFResources/common/images/icons/view.png"
                        objViewImage.Style.Add("cursor", "hand")

                        strURIChild = $"{strURIChild}&FormsContainer={Encryption.EncQueryStr("True")}"
                        objViewImage.Attributes.Add("OnClick", String.Format("AlvitixWeb.OpenChild('{0}', '{1}', '{2}', {3}, event);return false;", strURIChild, Me.WindowWidth, Me.WindowHeight, strJavascriptNull))
                        objSaveParent.Controls.Add(objViewImage)

                        'acerta coluna de aces
                        objSaveParent.Width = objColumnWidth

                        ' The action cell goes in front of the data cells, moving every data cell
                        ' one position to the right.
                        e.Item.Cells.AddAt(0, objSaveParent)

                        ' The shift of _ColumnsProperties happens only once: with three columns
                        ' the first row has four cells, so an unnamed placeholder is inserted and
                        ' every Index is increased (0..2 become 1..3); later rows have four cells
                        ' against four entries and change nothing. The placeholder has no name,
                        ' sum or count, so the other loops pass over it.
                        If e.Item.Cells.Count > _ColumnsProperties.Count Then
                            Me._ColumnsProperties.Insert(0, New ColumnFooterProperties)
                            For i As Integer = 0 To _ColumnsProperties.Count - 1
                                _ColumnsProperties.ElementAt(i).Index += 1
                            Next
                        End If
                        AddEditColumn = True
                    End If
                End If
            ElseIf e.Item.ItemType = ListItemType.Footer Then

                ' The footer needs the same leading cell as the data rows; if no data row has
                ' already shifted _ColumnsProperties (for example when the grid has no rows), the
                ' footer does the shift itself.
                If AddEditColumn OrElse
                    Me.HasCountFooterLine OrElse
                    Me.HasSumFooterLine Then
                    If _ColumnsProperties IsNot Nothing AndAlso _ColumnsProperties.Count > 0 Then
                        e.Item.Cells.AddAt(0, New TableCell)
                    End If
                    If e.Item.Cells.Count > _ColumnsProperties.Count Then
                        Me._ColumnsProperties.Insert(0, New ColumnFooterProperties)
                        For i As Integer = 0 To _ColumnsProperties.Count - 1
                            _ColumnsProperties.ElementAt(i).Index += 1
                        Next
                    End If
                End If
                ' The footer is created after every item has been bound, so AddFooterLines sees
                ' the final sums and counts. Cell 0 then gets the row labels, split by NewLineHTML
                ' when both lines are shown.
                AddFooterLines(e)
                e.Item.Cells.Item(0).Text = String.Empty
                If Me.HasCountFooterLine Then e.Item.Cells.Item(0).Text &= "<b>Número de itens</b>"
                If Me.HasSumFooterLine Then
                    If Me.HasMultiFooterLines Then e.Item.Cells.Item(0).Text &= Me.NewLineHTML
                    e.Item.Cells.Item(0).Text &= "<b>Total</b>"
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles the save-parent edit button: the parent form is saved first and only on success is
    ''' the child form opened with the row's edit URL.
    ''' </summary>
    Private Sub ListChild_ItemCommand(source As Object, e As DataGridCommandEventArgs) Handles ListChild.ItemCommand
        If e.CommandName = "SAVEEDIT" Then
            If Me.SaveParent = True Then
                ' Fills txtValidatorField so it is not empty during the page validation in
                ' SaveData.
                txtValidatorField.Text = CStr(1)

                If Not Me.SaveData() Then
                    Exit Sub
                End If
            End If
            ' Unlike ItemCreated, the inline target here is btnInsert's client ID; the script is
            ' registered as a startup script, so OpenChild runs when the postback response loads.
            Dim strJavascriptNull As String = If(OpenChildInline = False, "null", $"'{btnInsert.ClientID}'")
            Dim strScriptName As String = String.Format("AlvitixWeb.OpenChild('{0}', '{1}', '{2}', {3}, event);", e.CommandArgument, Me.WindowWidth, Me.WindowHeight, strJavascriptNull)
            Me.SetModuleStartupScript("OpenModal", strScriptName)
        End If

    End Sub

    ''' <summary>
    ''' Writes each column's footer cell at its Index: the count when count lines are shown, the
    ''' separator when both lines are shown, then the formatted sum or an empty inline-block span
    ''' that keeps the line's place. With both lines, Count 3 and an Integer Sum of 10 the cell
    ''' reads "3", separator, "10"; a column with neither still gets the separator and empty span.
    ''' </summary>
    Private Function AddFooterLines(ByRef e As DataGridItemEventArgs) As Boolean
        For i As Integer = 0 To _ColumnsProperties.Count - 1
            e.Item.Cells.Item(_ColumnsProperties(i).Index).Text = String.Empty
            If Me.HasCountFooterLine AndAlso _ColumnsProperties.ElementAt(i).Count IsNot Nothing Then e.Item.Cells.Item(_ColumnsProperties(i).Index).Text &= _ColumnsProperties.ElementAt(i).Count.Value.ToString
            If Me.HasMultiFooterLines Then e.Item.Cells.Item(_ColumnsProperties.ElementAt(i).Index).Text &= Me.NewLineHTML
            Dim strSumValue As String = (_ColumnsProperties.ElementAt(i)).GetStringSumValue
            ' A column without a sum still receives a placeholder so the lines of neighbouring
            ' cells stay level.
            If String.IsNullOrWhiteSpace(strSumValue) Then strSumValue = "<span style=""display: inline-block;""></span>"
            e.Item.Cells.Item(_ColumnsProperties.ElementAt(i).Index).Text &= strSumValue
        Next
        Return True
    End Function

    ''' <summary>
    ''' Formats each bound cell, turns stored file names into download links, and adds the row's
    ''' values to the column totals.
    ''' </summary>
    Private Sub ListChild_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles ListChild.ItemDataBound
        If e.Item.ItemType = ListItemType.Item OrElse
           e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim i As Integer

            ' Starts at 1 to skip the action cell inserted at position 0 in ItemCreated; the
            ' length check guards against rows with more cells than the header recorded.
            For i = 1 To e.Item.Cells.Count - 1
                If objVisibleList.Length > (i - 1) Then
                    e.Item.Cells(i).Visible = objVisibleList(i - 1)

                    ' Treats text as a date only when it has no comma, parses as a date and has
                    ' three "/"-separated parts; DateTime.MinValue becomes blank, a midnight time
                    ' shows day/month/year only, any other time adds hours and minutes.
                    If objVisibleList(i - 1) AndAlso
                       e.Item.Cells(i).Text.IndexOf(",") = -1 AndAlso
                       IsDate(e.Item.Cells(i).Text) AndAlso
                       e.Item.Cells(i).Text.Split("/").Count = 3 Then
                        If CDate(e.Item.Cells(i).Text) = System.DateTime.MinValue Then
                            e.Item.Cells(i).Text = String.Empty
                        Else
                            Dim dt As Date = CDate(e.Item.Cells(i).Text)
                            If dt.TimeOfDay.Ticks = 0 Then
                                e.Item.Cells(i).Text = Format(CDate(e.Item.Cells(i).Text), "dd/MM/yyyy")
                            Else
                                e.Item.Cells(i).Text = Format(CDate(e.Item.Cells(i).Text), "dd/MM/yyyy HH:mm")
                            End If
                        End If
                    End If
                    ' The character þ in stored text marks line breaks.
                    e.Item.Cells(i).Text = e.Item.Cells(i).Text.Replace("þ", "<br />")
                    'Trata dados "segredos" que eventualmente eram extraidos em claro
                    If e.Item.Cells(i).Text.StartsWith("!@9!") Then
                        e.Item.Cells(i).Text = Library.Encryption.Decrypt(e.Item.Cells(i).Text)
                    End If

                    'Trata links de visualização de documentos
                    Dim strExt As String = e.Item.Cells(i).Text.Substring(e.Item.Cells(i).Text.LastIndexOf(".") + 1)
                    Dim objReader As Reader = Nothing
                    Dim strDiretorio As String = String.Empty
                    Dim strFilePhysicalPath As String = String.Empty
                    ' The extension is the text after the last "."; text without a dot is taken
                    ' whole as the extension and looked up the same way.
                    If Not String.IsNullOrWhiteSpace(strExt) Then
                        objReader = GetReaderInfo(strExt)
                        strDiretorio = Management.Ferramentas.Diretorios.GetPathName(PortalId, AreaId, FormId, CurrentUserId, False)
                        Try
                            ' The form directory is resolved to a full physical path ending in a
                            ' separator; the row file, under the row GUID folder, is accepted only
                            ' when its resolved path starts with that directory path. A failure
                            ' while mapping leaves strFilePhysicalPath empty, and the cell is then
                            ' shown as text.
                            Dim strFormPhysicalPath As String = IO.Path.GetFullPath(Page.Server.MapPath(strDiretorio)).TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
                            strDiretorio = IO.Path.Combine(strDiretorio, CType(e.Item.DataItem, IValueObject).GetProperty("GUID"), e.Item.Cells(i).Text)
                            If IO.Path.GetFullPath(Page.Server.MapPath(strDiretorio)).StartsWith(strFormPhysicalPath, StringComparison.OrdinalIgnoreCase) Then
                                strFilePhysicalPath = Page.Server.MapPath(strDiretorio)
                            End If
                        Catch ex As Exception

                        End Try
                    End If

                    ' Only a file that exists on disk becomes a link; strDiretorio now holds its
                    ' virtual path, which is given to the download handler.
                    If Not String.IsNullOrWhiteSpace(strFilePhysicalPath) AndAlso
                        IO.File.Exists(strFilePhysicalPath) Then

                        If objReader Is Nothing Then
                            objReader = GetReaderInfo(strExt)
                        End If

                        Dim ImagemTile As String = ""
                        If objReader Is Nothing Then
                            ImagemTile = ValdaRex.Management.Settings.AppSettings.Paths.Root & "WFResources/Common/Readers/filetile.gif"
                        Else
                            ImagemTile = ValdaRex.Management.Settings.AppSettings.Paths.Root & "WFResources/Common/Readers/" & objReader.Tile
                        End If


                        Dim lnkV As New HyperLink
                        Dim cidInt As Integer
                        ' The content id is this control's ID when it parses as an integer,
                        ' otherwise 0.
                        Integer.TryParse(Me.ID, cidInt)
                        Dim dlsc As New DrataVia.Providers.FileDownloadSourceContext With {.ContentId = cidInt}
                        ' Builds a download link with a fixed handler key that stays valid for one
                        ' hour from now, opened in a new window.
                        lnkV.NavigateUrl = PortalCore.Handlers.DownloadHandler.GetLink(strDiretorio,
                                                                                    New Guid("E3DFBF27-FD95-48E1-869B-5221974E70A8"),
                                                                                    dlsc,
                                                                                    Now.AddHours(1),
                                                                                    String.Empty)
                        lnkV.Target = "_blank"

                        Dim objImg As New System.Web.UI.WebControls.Image
                        objImg.Width = Unit.Pixel(25)
                        objImg.ImageUrl = ImagemTile

                        lnkV.Controls.Add(objImg)

                        Dim objLabel As New Toolbox.Web.UI.Label
                        ' The label shows only the part of the stored name after the last "/".
                        objLabel.Text = e.Item.Cells(i).Text.Substring(e.Item.Cells(i).Text.LastIndexOf("/") + 1)
                        lnkV.Controls.Add(objLabel)

                        e.Item.Cells(i).Text = String.Empty
                        e.Item.Cells(i).Controls.Add(lnkV)
                    ElseIf e.Item.Cells(i).Text <> "&nbsp;" Then
                        e.Item.Cells(i).Text = HttpUtility.HtmlAttributeEncode(e.Item.Cells(i).Text).Replace("&lt;br />", "<br />")
                    End If
                End If
            Next


            ' Reads each column's cell after formatting, so DataFormatString output such as
            ' currency text is what gets parsed.
            For i = 0 To _ColumnsProperties.Count - 1
                Dim strColumnValue As String = e.Item.Cells.Item(_ColumnsProperties.ElementAt(i).Index).Text
                ' A "$" in the text is taken as a currency-formatted value.
                Dim containsCurrency As Boolean = strColumnValue.Trim.Contains("$") 'FormatCurrency
                If _ColumnsProperties.ElementAt(i).Sum.HasValue AndAlso
                    Not String.IsNullOrWhiteSpace(strColumnValue) Then
                    ' Decides the value kind per cell, and the last parsed row sets the footer
                    ' format: "$" text is parsed as currency in the UI culture and marks the
                    ' column Decimal and currency; text with exactly two decimals, such as
                    ' "1.234,56" or "1234.56", is Decimal; "42" is Integer; "3.5" is Double;
                    ' anything else is String and adds nothing.
                    If IsNumeric(strColumnValue) OrElse
                        containsCurrency Then
                        Dim dblSumValue As Double = 0
                        Dim intSumValue As Integer = 0
                        Dim blnConversionOK As Boolean = False
                        If containsCurrency Then
                            If Double.TryParse(strColumnValue, System.Globalization.NumberStyles.Currency, System.Globalization.CultureInfo.CurrentUICulture, dblSumValue) Then
                                blnConversionOK = True
                            End If
                            _ColumnsProperties.ElementAt(i).Type = GetType(Decimal)
                            _ColumnsProperties.ElementAt(i).IsCurrencyFormat = True
                        ElseIf System.Text.RegularExpressions.Regex.IsMatch(strColumnValue, "^[+-]?[0-9]{1,3}(?:[0-9]*(?:[.,][0-9]{2})+|(?:,[0-9]{3})*(?:\.[0-9]{2})+|(?:\.[0-9]{3})*(?:,[0-9]{2})+)$") AndAlso
                        Double.TryParse(strColumnValue, dblSumValue) Then
                            _ColumnsProperties.ElementAt(i).Type = GetType(Decimal)
                            blnConversionOK = True
                        ElseIf Integer.TryParse(strColumnValue, intSumValue) Then
                            blnConversionOK = True
                            dblSumValue = intSumValue
                            _ColumnsProperties.ElementAt(i).Type = GetType(Integer)
                        ElseIf Double.TryParse(strColumnValue, dblSumValue) Then
                            blnConversionOK = True
                            _ColumnsProperties.ElementAt(i).Type = GetType(Double)
                        Else
                            _ColumnsProperties.ElementAt(i).Type = GetType(String)
                        End If
                        If blnConversionOK Then
                            If _ColumnsProperties.ElementAt(i).Sum Is Nothing Then _ColumnsProperties.ElementAt(i).Sum = 0
                            _ColumnsProperties.ElementAt(i).Sum += dblSumValue
                        End If
                    End If
                End If

                ' Counts bound rows, one per row whatever the cell holds.
                If _ColumnsProperties.ElementAt(i).Count.HasValue Then
                    _ColumnsProperties.ElementAt(i).Count += 1
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Hides the whole control without read permission; the insert button's enabled state changes
    ''' only when the Enabled attribute is present, and its visibility then follows that state until
    ''' PreRender recalculates it.
    ''' </summary>
    Private Sub CheckPermission()
        Me.Visible = ControlPermission.AccessVerify(Me)
        Dim blnCheckPermission As Boolean = ControlPermission.EnableVerify(Me)

        If Not Me.Attributes.Item("Enabled") Is Nothing Then
            If CType(Me.Attributes.Item("Enabled"), Boolean) = True Then
                btnInsert.Enabled = blnCheckPermission
            Else
                btnInsert.Enabled = False
            End If
        End If
        btnInsert.Visible = btnInsert.Enabled
    End Sub

    ''' <summary>
    ''' The insert caption comes from glossary key B8.
    ''' </summary>
    Private Sub TrataRegionalization()
        btnInsert.Text = Management.MngGlossary.GetText("B8")
    End Sub

    ''' <summary>
    ''' The child list contributes no single value to the parent form, so Nothing is returned.
    ''' </summary>
    Public Function GetControlValue() As Object Implements IObserver.GetControlValue
        Return Nothing
    End Function

    Public Property IsLinkableRefresh As Boolean Implements IObserver.IsLinkableRefresh

    Public Sub Refresh(Optional dependenciesOnly As Boolean = False) Implements IObserver.Refresh
    End Sub

    ''' <summary>
    ''' The isValueFromDB flag is ignored; both overloads load the grid the same way.
    ''' </summary>
    Public Sub Update(ByVal Value As Object, ByVal isValueFromDB As Boolean) Implements IObserver.Update
        Update(Value)
    End Sub

    ''' <summary>
    ''' Only an XmlElement is accepted; other value types are ignored.
    ''' </summary>
    Public Sub Update(ByVal Value As Object) Implements IObserver.Update
        If Value.GetType() Is GetType(XmlElement) Then
            XmlNode = CType(Value, XmlElement)
            ' Kept under "Xml" plus ClientID so Page_Load can rebuild the grid on postback.
            ViewState("Xml" & ClientID) = CType(Value, XmlElement).OuterXml()
            LoadDataGrid()
        End If
    End Sub

    ''' <summary>
    ''' Finds the GUID of the nearest ancestor implementing IFormsModel and caches it in ViewState,
    ''' including an empty result when no such ancestor exists; later calls return the cached value
    ''' without walking the tree again.
    ''' </summary>
    Private Function GetParentGUID() As String
        Dim strReturn As String = ""

        If ViewState.Item("ParentGUID") Is Nothing Then
            Dim objParent As Control = Parent
            While strReturn = "" AndAlso
                  Not objParent Is Nothing
                If Not objParent.GetType.GetInterface("IFormsModel") Is Nothing Then
                    strReturn = CType(objParent, IFormsModel).GUID
                    objParent = Nothing
                Else
                    objParent = objParent.Parent
                End If
            End While
            ViewState("ParentGUID") = strReturn
        End If

        Return CType(ViewState.Item("ParentGUID"), String)
    End Function

    ''' <summary>
    ''' Returns the nearest ancestor implementing IFormsModel, converted to FormsBase, or Nothing
    ''' when none exists.
    ''' </summary>
    Private Function GetParentForm() As FormsBase
        Dim objParent As Control = Parent

        While Not objParent Is Nothing
            If Not objParent.GetType.GetInterface("IFormsModel") Is Nothing Then
                Return objParent
            Else
                objParent = objParent.Parent
            End If
        End While

        Return Nothing
    End Function

    ''' <summary>
    ''' Looks up the form configuration by the Facade alias from the XML and, as side effects, fills
    ''' PortalId, AreaId, FormId and strFormsChildASCX. It then loads "&lt;alias&gt;Prototype.ascx"
    ''' from the form directory and returns its CloneFacade result through late binding.
    ''' </summary>
    Private Function GetFacade()
        Dim objDLF As New Management.DLFormulario
        Dim objConf As New DrataVia.SelbeRa.Structs.confFormulario

        objConf = objDLF.GetInfo_Apelido(XmlNode.Item("Facade").InnerText, CurrentUserId)
        PortalId = objConf.PortalID
        AreaId = objConf.AreaID
        FormId = objConf.Id
        Dim strDiretorio As String = Management.Ferramentas.Diretorios.GetPathName(PortalId, AreaId, FormId, CurrentUserId, False)

        strFormsChildASCX = strDiretorio & XmlNode.Item("Facade").InnerText & ".ascx"

        Return CType(LoadControl(strDiretorio & XmlNode.Item("Facade").InnerText & "Prototype.ascx"), Object).CloneFacade
    End Function

    ''' <summary>
    ''' Turns the Columns configuration into bound grid columns and _ColumnsProperties, then fetches
    ''' the children of the parent GUID and applies any configured sort.
    ''' </summary>
    Private Function GetDataSource() As ValueObjectList
        Dim objFacade As Object = GetFacade()
        Dim objColumn As FormsChildColumn
        Dim objColumnList As New Dictionary(Of String, Integer)
        Dim objColumnReverseList As New Dictionary(Of String, Integer)
        Dim blnCurrencyFormat As Boolean = False
        Dim objNewBoundColumn As BoundColumn = Nothing
        _ColumnsProperties = New List(Of ColumnFooterProperties)
        Dim objOrderByFieldList As List(Of OrderByField) = New List(Of OrderByField)


        ' Each child node supplies value (header text), campo (bound field), inner text (tooltip)
        ' and optional count, sum, formato, order and sort attributes; count and sum must be
        ' "true" or "false" when present.
        For i As Integer = 0 To XmlNode.Item("Columns").ChildNodes.Count - 1
            blnCurrencyFormat = False
            objColumn = New FormsChildColumn

            objColumn.Description = XmlNode.Item("Columns").ChildNodes(i).Attributes("value").Value
            objColumn.FieldName = XmlNode.Item("Columns").ChildNodes(i).Attributes("campo").Value
            objColumn.ToolTip = XmlNode.Item("Columns").ChildNodes(i).InnerText
            ' A leading "$" in the tooltip marks the column as currency and is removed from the
            ' tooltip.
            If objColumn.ToolTip.StartsWith("$") Then
                objColumn.ToolTip = objColumn.ToolTip.Substring(1)
                blnCurrencyFormat = True
            End If

            If String.IsNullOrWhiteSpace(XmlNode?.Item("Columns")?.ChildNodes(i)?.Attributes("count")?.Value) Then
                objColumn.Count = False
            Else
                objColumn.Count = Boolean.Parse(XmlNode.Item("Columns").ChildNodes(i).Attributes("count").Value)
            End If
            If String.IsNullOrWhiteSpace(XmlNode?.Item("Columns")?.ChildNodes(i)?.Attributes("sum")?.Value) Then
                objColumn.Sum = False
            Else
                objColumn.Sum = Boolean.Parse(XmlNode.Item("Columns").ChildNodes(i).Attributes("sum").Value)
            End If


            objColumn.FieldFormat = If(String.IsNullOrWhiteSpace(XmlNode?.Item("Columns")?.ChildNodes(i)?.Attributes("formato")?.Value),
                                       Nothing, XmlNode.Item("Columns").ChildNodes(i).Attributes("formato").Value)
            Dim intOrder As Integer = 0
            If Not String.IsNullOrWhiteSpace(XmlNode?.Item("Columns")?.ChildNodes(i)?.Attributes("order")?.Value) AndAlso
               Integer.TryParse(XmlNode.Item("Columns").ChildNodes(i).Attributes("order").Value, intOrder) Then
                objColumn.Order = intOrder
            End If

            ' Only a positive integer sort value adds the field to the sort list.
            If Not String.IsNullOrWhiteSpace(XmlNode?.Item("Columns")?.ChildNodes(i)?.Attributes("sort")?.Value) AndAlso
               Integer.TryParse(XmlNode.Item("Columns").ChildNodes(i).Attributes("sort").Value, intOrder) AndAlso
               intOrder > 0 Then
                objOrderByFieldList.Add(New OrderByField With {.Order = intOrder, .FieldName = objColumn.FieldName})
            End If
            If String.IsNullOrWhiteSpace(objColumn.Description) Then
                objColumn.Description = objColumn.FieldName
            End If

            Dim newColumnFooterProperties As New ColumnFooterProperties With {.Index = i,
                                                                            .ColumnOriginalName = objColumn.FieldName,
                                                                            .FieldFormat = objColumn.FieldFormat}
            ' A tooltip of exactly "SUM" also enables the sum and is replaced by the column
            ' description; currency columns start with Type Decimal so their total is shown as
            ' currency.
            If objColumn.Sum OrElse
                        objColumn.ToolTip.ToUpperInvariant = "SUM" Then
                If objColumn.ToolTip.ToUpperInvariant = "SUM" Then objColumn.ToolTip = objColumn.Description
                If blnCurrencyFormat Then
                    newColumnFooterProperties.Type = GetType(Decimal)
                End If
                newColumnFooterProperties.Sum = 0.0
            End If

            ' "COUNT" as tooltip enables the count in the same way.
            If objColumn.Count OrElse
                        objColumn.ToolTip.ToUpperInvariant = "COUNT" Then
                If objColumn.ToolTip.ToUpperInvariant = "COUNT" Then objColumn.ToolTip = objColumn.Description
                newColumnFooterProperties.Count = 0
            End If

            Dim localColumnName As String = objColumn.Description
            If String.IsNullOrWhiteSpace(localColumnName) Then
                localColumnName = objColumn.FieldName
            End If
            newColumnFooterProperties.ColumnName = localColumnName
            newColumnFooterProperties.ColumnOrder = objColumn.Order
            newColumnFooterProperties.ToolTip = objColumn.ToolTip
            newColumnFooterProperties.IsCurrencyFormat = blnCurrencyFormat
            _ColumnsProperties.Add(newColumnFooterProperties)
        Next

        ' Columns are shown by their order value, then by display name; a column without order
        ' counts as 0 and comes first.
        Me._ColumnsProperties = _ColumnsProperties.OrderBy(Function(l) l.ColumnOrder).ThenBy(Function(l) l.ColumnName).Select(Function(l) l).ToList

        ListChild.Columns.Clear()
        For i As Integer = 0 To _ColumnsProperties.Count - 1
            objNewBoundColumn = New BoundColumn
            objNewBoundColumn.HeaderText = _ColumnsProperties.ElementAt(i).ColumnName
            If Not String.IsNullOrWhiteSpace(_ColumnsProperties.ElementAt(i).FieldFormat) Then
                Dim fld As String = _ColumnsProperties.ElementAt(i).FieldFormat
                ' "DECIMAL_2" gives the format "{0:N2}", while "DECIMAL_0" gives "{0:#,#}", with
                ' group separators and no decimals. Any other formato value sets no format and
                ' also skips the currency format below.
                If fld.StartsWith("DECIMAL_") Then
                    Dim cti As Integer = CInt(fld.Split("_"c)(1)) 'quantidade de casas decimais
                    Dim ctiformat As String = "#,#"
                    If cti > 0 Then
                        ctiformat = $"N{cti}"
                    End If
                    objNewBoundColumn.DataFormatString = $"{{0:{ctiformat}}}"
                End If
            Else
                If _ColumnsProperties.ElementAt(i).IsCurrencyFormat Then
                    objNewBoundColumn.DataFormatString = "{0:c}"
                End If
            End If
            objNewBoundColumn.DataField = _ColumnsProperties.ElementAt(i).ColumnOriginalName
            ListChild.Columns.AddAt(i, objNewBoundColumn)

            ' Index is reset to the column's display position after sorting.
            _ColumnsProperties.ElementAt(i).Index = i
            ' The script variable name is the form alias, an underscore and the field name, as
            ' used by PreRender.
            _ColumnsProperties.ElementAt(i).JSVariableName = XmlNode.Item("Apelido").InnerText & "_" & _ColumnsProperties.ElementAt(i).ColumnOriginalName
        Next

        ' The facade call is late-bound on the object returned by GetFacade.
        Dim objReturn As ValueObjectList = objFacade.ListByFormParentID(GetParentGUID)
        ' Sorting is applied only when sort fields exist and there are at least two rows.
        If objOrderByFieldList.Any() AndAlso
             Not objReturn Is Nothing AndAlso
             objReturn.Count > 1 Then
            ' ToList copies the rows first, so clearing objReturn before the lazy sort is
            ' enumerated does not empty its source.
            Dim objReturnAsIEnumerable As IEnumerable(Of Object) = objReturn.Cast(Of Object).ToList
            ' Keys are applied from the highest sort number down with OrderBy, which is stable, so
            ' the key with sort 1 ends as the primary order and the others break ties; with sort 1
            ' on Nome and 2 on Data, rows are ordered by Nome and then by Data. Fields that are
            ' not properties of the value object are skipped, and all orders are ascending.
            For Each orderByItem In objOrderByFieldList.OrderByDescending(Function(s) s.Order).ToList
                Dim reflection_property As Reflection.PropertyInfo = objFacade.CloneValueObject.GetType.GetProperty(orderByItem.FieldName)
                If Not reflection_property Is Nothing Then
                    objReturnAsIEnumerable = objReturnAsIEnumerable.OrderBy(Function(r) reflection_property.GetValue(r))
                End If
            Next
            objReturn.Clear()
            For Each item In CType(objReturnAsIEnumerable, System.Collections.IEnumerable)
                objReturn.Add(CType(item, IValueObject))
            Next
        End If

        Return objReturn
    End Function

    ''' <summary>
    ''' Kept in ViewState so row links and the insert button keep the same child URL across
    ''' postbacks; empty when never set.
    ''' </summary>
    Private Property ChildURI As String
        Get
            If String.IsNullOrWhiteSpace(Me.ViewState("ChildURI")) Then
                Return String.Empty
            Else
                Return CStr(Me.ViewState("ChildURI"))
            End If
        End Get
        Set(value As String)
            Me.ViewState.Add("ChildURI", value)
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds the grid: columns and data from GetDataSource, then the child URL, footer flags,
    ''' pruning of columns the data lacks, binding, the insert button script and the required-field
    ''' marker.
    ''' </summary>
    Private Sub LoadDataGrid()
        Dim objReturn As ValueObjectList
        objReturn = GetDataSource()
        Dim objDLF As New Management.DLFormulario
        Dim objConf As New DrataVia.SelbeRa.Structs.confFormulario

        objConf = objDLF.GetInfo_Apelido(XmlNode.Item("Facade").InnerText, CurrentUserId)
        Dim strParentID As String = GetParentGUID()
        ' The URL holds the encrypted child .ascx path, the parent GUID, the encrypted form id and
        ' the form title.
        ChildURI = ValdaRex.Management.Settings.AppSettings.Paths.Modules & "SelbeRa/FormsChildContainer.aspx?Child=" & Encryption.EncQueryStr(strFormsChildASCX) &
                           "&ParentGUID=" & strParentID &
                           "&FormID=" & Encryption.EncNumber(objConf.Id) &
                           "&Titulo=" & objConf.Titulo
        ' Stores a cache entry keyed by the parent GUID and the current user id.
        Library.CacheManagement.SaveToCache($"ParentValidation.{strParentID}.{Structs.Tools.GetCurrentUserID}", True)
        If Not Me.LorvavexContext Is Nothing Then
            ChildURI &= Me.LorvavexContext.AddicionalQueryString
        End If

        ' The result has the form "<scheme>://<server name><modules
        ' path>SelbeRa/FormsChildContainer.aspx?Child=...".
        ChildURI = Request.ServerVariables("SERVER_NAME") & ChildURI
        ChildURI = $"{DrataVia.ValdaRex.Management.Settings.GetResponseScheme}://{ChildURI}"

        ' The footer is shown when any column has a sum or a count.
        Me.HasSumFooterLine = _ColumnsProperties.Where(Function(x) x.Sum IsNot Nothing).Any
        Me.HasCountFooterLine = _ColumnsProperties.Where(Function(x) x.Count IsNot Nothing).Any
        If Me.HasSumFooterLine OrElse
                        Me.HasCountFooterLine Then
            ListChild.ShowFooter = True
            If Me.HasSumFooterLine AndAlso
             Me.HasCountFooterLine Then
                Me.HasMultiFooterLines = True
            End If
        End If

        Trace.Write("LOAD_DATAGRID_1", String.Format("objReturn.Count = [{0}]", objReturn.Count))
        ' Columns are checked against the first row's type only when there are rows.
        If objReturn.Count > 0 Then
            If ListChild.Columns.Count > 0 Then
                Dim reflector_type As Type = objReturn(0).GetType
                ' Walks backwards so removing a column keeps the remaining indexes valid; the
                ' matching property entry is dropped and later entries move down, so with A, B and
                ' C where B is missing, C goes from index 2 to 1.
                For i As Integer = ListChild.Columns.Count - 1 To 0 Step -1
                    Dim boundCol As BoundColumn = CType(ListChild.Columns.Item(i), BoundColumn)
                    If reflector_type.GetProperty(boundCol.DataField) Is Nothing Then
                        ListChild.Columns.RemoveAt(i)
                        Dim intRemovedIndex As Integer = i
                        _ColumnsProperties.RemoveAll(Function(x) x.Index = intRemovedIndex)
                        For Each objProp As ColumnFooterProperties In _ColumnsProperties.Where(Function(x) x.Index > intRemovedIndex)
                            objProp.Index -= 1
                        Next
                    End If
                Next
            End If

            ListChild.DataSource = objReturn
            ListChild.DataBind()
        Else
            ' Binding Nothing clears any rows left from an earlier bind.
            ListChild.DataSource = Nothing
            ListChild.DataBind()
        End If

        ' Without save-parent the insert button opens the child form on the client and returns
        ' false to skip the postback; in save-parent mode no onclick is added and the click posts
        ' back to btnInsert_Click. Clearing first removes the attribute added by an earlier bind.
        If Not Me.SaveParent Then
            btnInsert.Attributes.Clear()
            Dim strJavascriptNull As String = If(OpenChildInline = False, "null", $"'{btnInsert.ClientID}'")
            btnInsert.Attributes.Add("onclick", String.Format("AlvitixWeb.OpenChild('{0}', '{1}', '{2}', {3}, event);return false;", ChildURI, WindowWidth, WindowHeight, strJavascriptNull))
        End If
        ' When the setting is on and the Obrigatorio node is true, the wrapper gets the
        ' wfRequiredSub class once, and its reqText attribute takes the first non-blank of
        ' ObrigatorioMsg, ToolTip and Apelido.
        If Library.Settings.GetSetting("SelbeRa.EnableJavascriptControlValidation", False) Then
            If Not objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/Obrigatorio") Is Nothing AndAlso
               CBool(objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/Obrigatorio").InnerText) AndAlso
               Not If(divControl.Attributes.Item("class"), String.Empty).Contains("wfRequiredSub") Then
                divControl.Attributes.Item("class") = "wfRequiredSub " & divControl.Attributes.Item("class")
                Dim strMsg As String = String.Empty
                If Not objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/ObrigatorioMsg") Is Nothing AndAlso
                   Not String.IsNullOrWhiteSpace(objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/ObrigatorioMsg").InnerText) Then
                    strMsg = objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/ObrigatorioMsg").InnerText
                End If

                If String.IsNullOrWhiteSpace(strMsg) AndAlso
                   Not objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/ToolTip") Is Nothing AndAlso
                   Not String.IsNullOrWhiteSpace(objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/ToolTip").InnerText) Then
                    strMsg = objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/ToolTip").InnerText
                End If

                If String.IsNullOrWhiteSpace(strMsg) AndAlso
                       Not objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/Apelido") Is Nothing AndAlso
                       Not String.IsNullOrWhiteSpace(objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/Apelido").InnerText) Then
                    strMsg = objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/Apelido").InnerText
                End If

                divControl.Attributes.Add("reqText", strMsg)
            End If
        End If

        Trace.Write("LOAD_DATAGRID_2", String.Format("Me.ListChild.Items.Count = [{0}]", ListChild.Items.Count))
        If ListChild.Items.Count = 0 Then
            ListChild.Visible = False
        Else
            ListChild.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Looks up the viewer by extension and returns Nothing when none matches, in which case
    ''' callers use the generic file icon.
    ''' </summary>
    Private Function GetReaderInfo(ByVal Extension As String) As Reader
        If _MyReaders.ContainsKey(Extension) Then
            Return _MyReaders(Extension)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Deletes only when the key belongs to one of the current parent's children, compared as text;
    ''' an unknown key deletes nothing. The grid is reloaded in either case.
    ''' </summary>
    Private Sub DeleteListChild(ByVal lngPk As Integer)
        Dim objFacade As Object = GetFacade()
        Dim objChildren As ValueObjectList = objFacade.ListByFormParentID(GetParentGUID)
        Dim blnBelongsToParent As Boolean = False

        If Not objChildren Is Nothing Then
            For Each objItem As Object In CType(objChildren, System.Collections.IEnumerable)
                If String.Equals(Convert.ToString(CType(objItem, IValueObject).GetProperty("CodigoAutomatico")), lngPk.ToString()) Then
                    blnBelongsToParent = True
                    Exit For
                End If
            Next
        End If

        If blnBelongsToParent Then
            Dim objValueObject As IValueObject = objFacade.CloneValueObject

            objValueObject.SetProperty("CodigoAutomatico", lngPk)
            objFacade.DeleteByPK(objValueObject)
        End If

        LoadDataGrid()
    End Sub


    ''' <summary>
    ''' Runs only in save-parent mode, where the insert button posts back: the parent form is saved
    ''' first and, if that succeeds, the child form is opened by startup script.
    ''' </summary>
    Private Sub btnInsert_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnInsert.Click
        If Me.Enabled AndAlso
           Toolbox.Web.UI.ControlPermission.EnableVerify(Me) AndAlso
           Me.SaveParent = True Then
            txtValidatorField.Text = CStr(1)

            If Me.SaveData() Then
                ' ChildURI lives in ViewState, so an appended workflow query string is kept for
                ' later postbacks as well.
                If Not Me.LorvavexContext Is Nothing AndAlso Not Me.ChildURI.Contains(Me.LorvavexContext.AddicionalQueryString) Then
                    Me.ChildURI &= Me.LorvavexContext.AddicionalQueryString
                End If

                Dim strJavascriptNull As String = If(OpenChildInline = False, "null", $"'{btnInsert.ClientID}'")
                Dim strScriptName As String = String.Format("AlvitixWeb.OpenChild('{0}', '{1}', '{2}', {3}, event);", ChildURI, WindowWidth, WindowHeight, strJavascriptNull)
                SetModuleStartupScript("OpenModal", strScriptName)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Inside an UpdatePanel the script goes through ScriptManager so it also runs after partial
    ''' postbacks; otherwise it is registered on the page. The script tags are added by the
    ''' registration call.
    ''' </summary>
    Public Sub SetModuleStartupScript(ByVal scriptKey As String, ByVal startupContent As String)
        Dim objUpdatePanel As UpdatePanel = GetParentUpdatePanel()

        If Not objUpdatePanel Is Nothing Then
            ScriptManager.RegisterStartupScript(objUpdatePanel, objUpdatePanel.GetType, scriptKey, startupContent, True)
        Else
            Page.ClientScript.RegisterStartupScript(Me.Page.GetType, scriptKey, startupContent, True)
        End If
    End Sub

    ''' <summary>
    ''' Returns the nearest ancestor whose type is exactly UpdatePanel, so a subclass of it is not
    ''' matched; Nothing when none exists.
    ''' </summary>
    Private Function GetParentUpdatePanel() As UpdatePanel
        Dim objParent As Object = Me
        Dim objReturn As UpdatePanel = Nothing

        While Not objParent.Parent Is Nothing
            objParent = objParent.Parent
            If objParent.GetType Is GetType(UpdatePanel) Then
                objReturn = CType(objParent, UpdatePanel)
                Exit While
            End If
        End While

        Return objReturn
    End Function

    ''' <summary>
    ''' Validates the whole page. When it is valid the parent is saved; when it is not, the error
    ''' messages of invalid validators inside the enclosing user control are collected and shown in
    ''' an alert, and the save is skipped. Any exception is logged and reported as False.
    ''' </summary>
    Private Function SaveData() As Boolean
        Dim strBindingError As String
        Me.Page.Validate()

        Try
            If Me.Page.IsValid Then
                ' Save Code goes here
                Me.Save()
            Else
                ' Only validators under the nearest enclosing user control are inspected.
                Dim objUserControlFromParent As UserControl = GetUserControlFromParent(Me.Parent)
                ' Messages are joined as "-" plus message plus a literal "\n", so two invalid
                ' fields give "-Name\n-Date\n" and the alert shows them on separate lines.
                FindControlByType(GetType(BaseValidator), objUserControlFromParent, strBindingError)
                FindControlByType(GetType(BaseCompareValidator), objUserControlFromParent, strBindingError)

                If strBindingError <> "" Then
                    Me.SetModuleStartupScript("OpenModal", "alert('" & strBindingError & "');")

                    Return False
                Else
                    ' If the page is invalid but none of the inspected validators reports an
                    ' error, the save still happens.
                    Me.Save()
                End If
            End If

            Return True
        Catch ex As Exception
            ' The error is logged under a fixed source name and event code before False is
            ' returned.
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.Toolbox.Web.UI.Button.Button_Click", ex.ToString, Monitoring.EventCodes.Button_Click, Nothing)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Climbs the parents until the runtime type name contains "_ascx", as the compiled class of a
    ''' user control does.
    ''' </summary>
    Private Function GetUserControlFromParent(ByVal objControl As Object) As UserControl
        If objControl.GetType.Name.ToString.ToLower.Contains("_ascx") Then
            Return CType(objControl, UserControl)
        End If

        Return GetUserControlFromParent(objControl.Parent)
    End Function

    ''' <summary>
    ''' Matches only controls whose direct base type is objType, so SaveData calls it once for
    ''' BaseValidator and once for BaseCompareValidator; IsValid and ErrorMessage are read through
    ''' late binding.
    ''' </summary>
    Private Sub FindControlByType(ByVal objType As Type, ByVal objControl As Control, ByRef strMessage As String)
        If objControl.GetType.BaseType Is objType Then
            If Not CType(objControl, Object).IsValid Then
                strMessage = strMessage & "-" & CType(objControl, Object).ErrorMessage & "\n"
            End If
        Else
            For Each objChildControl As Control In objControl.Controls
                If objChildControl.GetType.BaseType Is objType Then
                    If Not CType(objChildControl, Object).IsValid Then
                        strMessage = strMessage & "-" & CType(objChildControl, Object).ErrorMessage & "\n"
                    End If
                ElseIf objChildControl.HasControls OrElse
                        objChildControl.GetType.FullName.ToUpper = "ASP.WFCONTROLS_SELBERA_TEXTBOX_ASCX" OrElse
                        objChildControl.GetType.FullName.ToUpper = "DRATAVIA.SELBERA.TOOLBOX.WEB.UI.TEXTBOX" Then

                    ' Recurses into controls that have children and into the two textbox types
                    ' listed above.
                    FindControlByType(objType, objChildControl, strMessage)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Saves the parent form through the btnSalvar button of the enclosing user control, then
    ''' copies the saved item's id and GUID to the nearest IFormsModel ancestor.
    ''' </summary>
    Private Sub Save()
        Dim objFormButton As DrataVia.SelbeRa.Toolbox.Web.UI.Button = Library.Objects.FindChildObject(Of SelbeRa.Toolbox.Web.UI.Button)(GetUserControlFromParent(Me.Parent), "btnSalvar")
        Dim intItemID As Integer
        Dim strItemGUID As String
        ' Save(False) is given False as its only argument.
        If Not objFormButton Is Nothing Then objFormButton.Save(False)
        intItemID = objFormButton.ItemId
        strItemGUID = objFormButton.ItemGuid

        Dim objParent As Control = Parent
        ' Only the first IFormsModel ancestor is updated; setting objParent to Nothing ends the
        ' loop.
        Do While Not objParent Is Nothing
            If Not objParent.GetType.GetInterface("IFormsModel") Is Nothing Then
                CType(objParent, IFormsModel).GUID = strItemGUID
                CType(objParent, IFormsModel).CodigoAutomatico = intItemID
                objParent = Nothing
            Else
                objParent = objParent.Parent
            End If
        Loop
    End Sub
End Class
End Namespace
