' Lets a user pick which child form a control of a parent form shows, and which properties of that
' child appear as columns, storing the choice in the parent form's XML definition. On the first
' request CarregaCampos fills the dropdown and finds the control's element by the Controle name.
' It then selects the child named in that element's Facade, binds the grid through LoadGridControl
' and restores each saved Column. Changing the dropdown rebinds the grid, and saving replaces the
' Facade and Columns elements and writes the file back. FormID, PortalID, AreaID, Controle and
' ChildID live in ViewState between postbacks.
Imports DrataVia.SelbeRa.Engine
Imports DrataVia.SelbeRa.Structs
Imports DrataVia.SelbeRa.Management
Imports DrataVia.SelbeRa.Management.Ferramentas
Imports DrataVia.SelbeRa.Management.DataTools
Imports DrataVia.SelbeRa.Toolbox.Base
Imports DrataVia.SelbeRa.Toolbox.Web.UI.Base
Imports System.Web
Imports System.Web.UI.Page
Imports System.Xml
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Collections.Generic

Imports DrataVia
Imports DrataVia.Library
Imports DrataVia.Globalization
Imports DrataVia.Monitoring
Imports DrataVia.AccessManagement.AdvancedManagement

Namespace DrataVia.SelbeRa.UI
Partial Class FormsSubForms
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' These localized header texts are not kept in ViewState, so TrataRegionalization refills them
    ''' on every request before dtgFormChild_ItemDataBound reads them during any grid binding.
    ''' </summary>
    Private strCampoHeader As String
    Private strApelidoHeader As String
    Private strSelecaoHeader As String
    Private strToolTipHeader As String
    Private strCountHeader As String
    Private strSumHeader As String
    Private strOrderHeader As String
    Private strMsgErro As String

    ''' <summary>
    ''' Cell indexes of dtgFormChild rows. The Order cell holds both the txtOrder and txtSort boxes,
    ''' and the FieldName cell text is the property name saved as the campo attribute.
    ''' </summary>
    Private Enum Coluna
        Checked = 0
        FieldName = 1
        FieldAlias = 2
        ToolTip = 3
        Count = 4
        Sum = 5
        Order = 6
    End Enum
    ''' <summary>
    ''' Id of the child form whose properties are bound to the grid, or 0 when none is;
    ''' LoadGridControl compares it with the dropdown to skip rebinding the same form.
    ''' </summary>
    Private Property ChildID() As Integer
        Get
            If Not ViewState("ChildID") Is Nothing Then
                Return CType(ViewState("ChildID"), Integer)
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Integer)
            ViewState.Add("ChildID", value)
        End Set
    End Property
    ''' <summary>
    ''' Id of the parent form being edited, stored in ViewState as a string and parsed back, with 0
    ''' when unset. Page_Load overwrites it from the query string on every request.
    ''' </summary>
    Private Property FormID() As Integer
        Get
            If Not ViewState("FormID") Is Nothing Then
                Return Convert.ToInt32(ViewState("FormID"))
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Integer)
            ViewState.Add("FormID", value.ToString)
        End Set
    End Property
    ''' <summary>
    ''' Portal of the parent form, copied from its info on each load and used with AreaID and FormID
    ''' to locate its XML file.
    ''' </summary>
    Private Property PortalID() As Integer
        Get
            If Not ViewState("PortalID") Is Nothing Then
                Return Convert.ToInt32(ViewState("PortalID"))
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Integer)
            ViewState.Add("PortalID", value.ToString)
        End Set
    End Property
    Private Property AreaID() As Integer
        Get
            If Not ViewState("AreaID") Is Nothing Then
                Return Convert.ToInt32(ViewState("AreaID"))
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Integer)
            ViewState.Add("AreaID", value.ToString)
        End Set
    End Property
    ''' <summary>
    ''' Name of the element under Objetos that describes the control being configured. It is spliced
    ''' into XPath expressions and used as a tag name, so it must be a valid XML name; empty when
    ''' unset.
    ''' </summary>
    Private Property Controle() As String
        Get
            If Not ViewState("ControleID") Is Nothing Then
                Return ViewState("ControleID").ToString()
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            ViewState.Add("ControleID", value.ToString)
        End Set
    End Property

    ''' <summary>
    ''' Runs on every request, postbacks included, so the ids and header texts are ready before any
    ''' control event handler binds the grid.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        FormID = Encryption.DecNumber(Request.QueryString("FormID"))

        Dim dlFormularios As New DLFormulario
        Dim conf As New confFormulario

        conf = dlFormularios.GetInfo_FormID(FormID, CurrentUserId)
        PortalID = conf.PortalID
        AreaID = conf.AreaID

        Controle = Encryption.DecQueryStr(Request.QueryString("Controle"))

        TrataRegionalization()

        ' On postbacks the grid keeps its rows from the previous request, so the saved settings
        ' are loaded into it only once.
        If Not Page.IsPostBack Then
            CarregaCampos()
        End If
        ' Marks the response as already expired, private and not to be stored, so the browser
        ' fetches fresh settings each time the page opens.
        Response.Cache.SetExpires(System.DateTime.Now.AddMinutes(-1))
        Response.Cache.SetCacheability(HttpCacheability.Private)
        Response.Cache.SetValidUntilExpires(False)
        Response.Cache.SetNoStore()
    End Sub

    Private Sub TrataRegionalization()
        Page.Title = MngGlossary.GetText("T38")
        btnCancela.Text = MngGlossary.GetText("B2")
        btnSalvar.Text = MngGlossary.GetText("B4")

        strCampoHeader = MngGlossary.GetText("T77")
        strApelidoHeader = MngGlossary.GetText("T18")
        strSelecaoHeader = MngGlossary.GetText("T78")
        strToolTipHeader = MngGlossary.GetText("T11")
        strCountHeader = MngGlossary.GetText("count")
        strSumHeader = MngGlossary.GetText("sum")
        strMsgErro = MngGlossary.GetText("E16")
    End Sub

    ''' <summary>
    ''' Resetting ChildID to 0 makes the next LoadGridControl call bind again, even if the same form
    ''' is reselected.
    ''' </summary>
    Private Sub ClearDataGrid()
        ChildID = 0
        dtgFormChild.DataSource = Nothing
        dtgFormChild.DataBind()
    End Sub

    ''' <summary>
    ''' Binds one grid row per public property of the selected child's value object, found by
    ''' loading the child's prototype user control.
    ''' </summary>
    Private Sub LoadGridControl()
        Dim insform As Object
        Dim strFileName As String

        Try

            ' Skipping when the child is already bound keeps the rows, and whatever the user typed
            ' in them, from being replaced.
            If ChildID = SelectedFormId() Then
                Exit Sub
            End If
            ' ChildID is set before loading, so a failure below, which calls ClearDataGrid, puts
            ' it back at 0.
            ChildID = SelectedFormId()

            Dim dlFormularios As New DLFormulario
            Dim info As New confFormulario
            info = dlFormularios.GetInfo_FormID(SelectedFormId, CurrentUserId)
            strFileName = Diretorios.GetPathName(info.PortalID, info.AreaID, info.Id, CurrentUserId, False)
            ' The control file is the child's directory plus its Apelido and ProtoType.ascx; for
            ' Apelido Pedido the path ends in PedidoProtoType.ascx.
            strFileName &= info.Apelido & "ProtoType.ascx"
            insform = Me.LoadControl(strFileName)
            ' insform is typed Object, so CloneValueObject is resolved at run time. The grid's
            ' data items are PropertyInfo objects, which ItemDataBound relies on.
            dtgFormChild.DataSource = insform.CloneValueObject().GetType().GetProperties()
            dtgFormChild.DataBind()
        Catch ex As Exception
            ClearDataGrid()
        End Try
    End Sub

    ''' <summary>
    ''' Header rows get the localized texts, and data rows record a number format for Decimal
    ''' properties.
    ''' </summary>
    Private Sub dtgFormChild_ItemDataBound(sender As Object, e As DataGridItemEventArgs) Handles dtgFormChild.ItemDataBound
        If e.Item.ItemType = ListItemType.Header Then
            e.Item.Cells(Coluna.FieldName).Text = strCampoHeader
            CType(e.Item.FindControl("lblApelido"), Label).Text = strApelidoHeader
            CType(e.Item.FindControl("lblSelecao"), Label).Text = strSelecaoHeader
            CType(e.Item.FindControl("lblToolTip"), Label).Text = strToolTipHeader
            CType(e.Item.FindControl("lblCount"), Label).Text = strCountHeader
            CType(e.Item.FindControl("lblSum"), Label).Text = strSumHeader
            CType(e.Item.FindControl("lblOrder"), Label).Text = MngGlossary.GetText("column")
            CType(e.Item.FindControl("lblSort"), Label).Text = MngGlossary.GetText("sortorder")
        ElseIf e.Item.ItemType = ListItemType.Item OrElse e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim hidField As HiddenField = CType(e.Item.FindControl("hidFieldFormat"), HiddenField)
            If hidField IsNot Nothing Then
                Dim propertyInfo As Reflection.PropertyInfo = CType(e.Item.DataItem, Reflection.PropertyInfo)
                ' Only exactly Decimal matches, so a Nullable Decimal property gets no format.
                If propertyInfo.PropertyType Is GetType(Decimal) Then
                    ' The attribute is matched by its simple type name, so any attribute class
                    ' named Scale counts, whatever its namespace.
                    Dim attribute = propertyInfo.CustomAttributes.Where(
                        Function(c As Reflection.CustomAttributeData) c.AttributeType.Name = "Scale").Select(
                        Function(c) c).FirstOrDefault()
                    If attribute IsNot Nothing AndAlso attribute.ConstructorArguments?.Any() Then
                        ' The first constructor argument becomes the format: a property marked
                        ' with Scale(2) yields DECIMAL_2, which SalvarDados saves as formato.
                        ' Without the attribute the field keeps its markup value.
                        hidField.Value = $"DECIMAL_{attribute.ConstructorArguments(0).Value}"
                    End If
                End If
            End If

        End If
    End Sub


    ''' <summary>
    ''' Rewrites the control's element in the parent form's XML. Facade gets the child's Apelido,
    ''' and Columns is emptied and then refilled with one Column per checked row. If the control
    ''' element is absent nothing changes, but the file is still saved.
    ''' </summary>
    Private Sub SalvarDados()
        Dim strFileName As String = Ferramentas.Diretorios.GetPathName(PortalID, AreaID, FormID, DataTools.CurrentUserId, Ferramentas.Diretorios.TipoArquivo.xml_formularios)
        Dim objXML As New XmlDocument
        objXML.Load(strFileName)

        Dim dlFormularios As New DLFormulario
        Dim infForm As New confFormulario
        infForm = dlFormularios.GetInfo_FormID(SelectedFormId(), CurrentUserId)

        GravarPropriedadeXML(objXML, Controle, "Facade", infForm.Apelido)
        ' Clearing comes first because the next call creates Columns only when it is missing;
        ' together the two calls leave an empty Columns under the control.
        RemoveColumns(objXML, Controle)
        GravarPropriedadeXML(objXML, Controle, "Columns", "")

        For i As Integer = 0 To dtgFormChild.Items.Count - 1
            Dim chkItemChecked As CheckBox = CType(dtgFormChild.Items(i).FindControl("chkCheckField"), CheckBox)
            If Not chkItemChecked Is Nothing AndAlso chkItemChecked.Checked Then
                Dim hidFieldFormat As HiddenField = CType(dtgFormChild.Items(i).Cells(Coluna.FieldAlias).FindControl("hidFieldFormat"), HiddenField)
                Dim txtItemAlias As TextBox = CType(dtgFormChild.Items(i).Cells(Coluna.FieldAlias).FindControl("txtFieldAlias"), TextBox)
                Dim txtItemTooltip As TextBox = CType(dtgFormChild.Items(i).Cells(Coluna.ToolTip).FindControl("txtFieldTooltip"), TextBox)
                Dim chkItemCount As CheckBox = CType(dtgFormChild.Items(i).Cells(Coluna.Count).FindControl("chkFieldCount"), CheckBox)
                Dim chkItemSum As CheckBox = CType(dtgFormChild.Items(i).Cells(Coluna.Sum).FindControl("chkFieldSum"), CheckBox)
                Dim txtOrder As TextBox = CType(dtgFormChild.Items(i).Cells(Coluna.Order).FindControl("txtOrder"), TextBox)
                Dim txtSort As TextBox = CType(dtgFormChild.Items(i).Cells(Coluna.Order).FindControl("txtSort"), TextBox)

                Dim campo As String = dtgFormChild.Items(i).Cells(Coluna.FieldName).Text

                ' count and sum are saved as True or False, which Boolean.Parse reads back in
                ' CarregaCampos. formato is empty unless ItemDataBound set it.
                Dim props As New Dictionary(Of String, String) From {
                    {"value", txtItemAlias.Text},
                    {"campo", campo},
                    {"count", chkItemCount.Checked.ToString},
                    {"sum", chkItemSum.Checked.ToString},
                    {"formato", hidFieldFormat.Value}
                    }

                Dim value As Integer = 0
                ' Blank or non-integer text is stored as 0, so 3 stays 3 and abc becomes 0.
                ' CarregaCampos shows 0 as an empty box, so 0 means no position.
                If Not String.IsNullOrWhiteSpace(txtOrder.Text) AndAlso Integer.TryParse(txtOrder.Text, value) Then
                    props.Add("order", value.ToString)
                Else
                    props.Add("order", "0")
                End If

                ' value is reused here, but TryParse overwrites it, so the order number never
                ' carries over into sort.
                If Not String.IsNullOrWhiteSpace(txtSort.Text) AndAlso Integer.TryParse(txtSort.Text, value) Then
                    props.Add("sort", value.ToString)
                Else
                    props.Add("sort", "0")
                End If

                ' The tooltip text becomes the Column's inner text rather than an attribute.
                If Not txtItemAlias Is Nothing AndAlso Not txtItemTooltip Is Nothing Then
                    GravarFilho(objXML, Controle, txtItemTooltip.Text, props)
                End If
            End If
        Next

        objXML.Save(strFileName)
        objXML = Nothing

    End Sub

    ''' <summary>
    ''' Sets the text of the first child named strNodeName under the control's element, creating
    ''' that child when it is missing. The path is root, then Objetos, then the control, so a
    ''' control placed elsewhere in the file is not found and nothing is written.
    ''' </summary>
    Private Sub GravarPropriedadeXML(ByRef objXML As XmlDocument, ByVal strControle As String, ByVal strNodeName As String, ByVal strValor As String)
        Dim objNode As XmlElement
        objNode = objXML.SelectSingleNode("*/Objetos/" & strControle)
        If Not objNode Is Nothing Then
            If objNode.SelectNodes(strNodeName).Count > 0 Then
                ' Assigning InnerText also drops any child elements, so for Columns with an empty
                ' value this empties it.
                objNode(strNodeName).InnerText = strValor
            Else
                Dim objnewNode As XmlElement
                objnewNode = objXML.CreateElement(strNodeName)
                objnewNode.InnerText = strValor
                objNode.AppendChild(objnewNode)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Appends a Column under the control's Columns, turning each dictionary entry into an
    ''' attribute and strValor into its text, such as campo="Valor" sum="True". Nothing is added
    ''' when Columns is missing, which is why SalvarDados creates it first.
    ''' </summary>
    Private Sub GravarFilho(ByRef objXML As XmlDocument,
                        ByVal strControle As String,
                        ByVal strValor As String,
                        ByVal atributos As Dictionary(Of String, String))

        Dim objNode As XmlNode
        Dim objNode3 As XmlElement
        objNode = objXML.SelectSingleNode("*/Objetos/" & strControle & "/Columns")
        If Not objNode Is Nothing Then
            objNode3 = objXML.CreateElement("Column")

            For i = 0 To atributos.Count - 1
                Dim xAttr As XmlAttribute = objXML.CreateAttribute(atributos.ElementAt(i).Key)
                xAttr.Value = atributos.ElementAt(i).Value
                objNode3.Attributes.Append(xAttr)
            Next

            objNode3.InnerText = strValor
            objNode.AppendChild(objNode3)
        End If
    End Sub

    Private Sub RemoveColumns(ByRef objXML As XmlDocument, ByVal strControle As String)
        Dim lstdet As XmlNode

        lstdet = objXML.SelectSingleNode("*/Objetos/" & strControle & "/Columns")
        If Not lstdet Is Nothing Then
            ' RemoveAll drops the children and attributes of Columns but keeps the element itself.
            lstdet.RemoveAll()
        End If
    End Sub

    Private Sub ddlForm_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlForm.SelectedIndexChanged
        ' SelectedFormId returns 0 for the placeholder item, so comparing with Nothing here is
        ' comparing with 0.
        If SelectedFormId() = Nothing Then
            ClearDataGrid()
        Else
            LoadGridControl()
        End If
    End Sub

    Private Sub btnSalvar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSalvar.Click
        SalvarDados()
        ' Uses the same script key as cancel, so the page is rendered with a CancelEdit call after
        ' the file is written.
        Page.ClientScript.RegisterStartupScript(Page.GetType, "ClosePage", "CancelEdit();", True)
    End Sub

    Private Sub btnCancela_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancela.Click
        Page.ClientScript.RegisterStartupScript(Page.GetType, "ClosePage", "CancelEdit();", True)
    End Sub

    ''' <summary>
    ''' Runs on the first request only. Any exception is logged and the page shows whatever was
    ''' filled before it. This includes a missing file, a missing campo or value attribute, or a
    ''' count or sum that is not True or False.
    ''' </summary>
    Private Sub CarregaCampos()
        Dim strArquivoXML As String = Diretorios.GetPathName(PortalID, AreaID, FormID, CurrentUserId, Diretorios.TipoArquivo.xml_formularios)
        Dim objXML As New XmlDocument
        Dim objNodeList As XmlNodeList
        Dim objFacade As XmlElement
        Dim objcolumnNode As XmlNode

        Dim strFacade As String

        Dim i As Integer

        Try
            LoadForms()

            objXML.Load(strArquivoXML)
            ' GetElementsByTagName searches the whole document and takes the first match, unlike
            ' the fixed path used when saving.
            objNodeList = objXML.GetElementsByTagName(Controle)

            If objNodeList.Count > 0 Then
                objFacade = CType(objNodeList(0), XmlElement)
                If objFacade.GetElementsByTagName("Facade").Count > 0 Then
                    strFacade = objFacade("Facade").InnerText

                    'carregar informações do formulário filho
                    Dim dlFormularios As New DLFormulario
                    Dim info As New confFormulario
                    info = dlFormularios.GetInfo_Apelido(strFacade, CurrentUserId)

                    ' A child missing from the dropdown's list is added as an item so it can still
                    ' be selected.
                    If Not ddlForm.Items.FindByValue(info.Id) Is Nothing Then
                        ddlForm.ClearSelection()
                        ddlForm.Items.FindByValue(info.Id).Selected = True
                    Else
                        ddlForm.Items.Add(New ListItem(info.Titulo, info.Id))
                        ddlForm.ClearSelection()
                        ddlForm.Items.FindByValue(info.Id).Selected = True
                    End If
                    ' Binding must come before restoring, since the restore writes into the new
                    ' rows.
                    LoadGridControl()
                    objNodeList = objFacade.GetElementsByTagName("Columns")
                    ' Without a Columns element the checkboxes keep their template state. With
                    ' one, every row is unchecked first, so only saved columns end up checked.
                    If objNodeList.Count > 0 Then
                        For i = 0 To dtgFormChild.Items.Count - 1
                            Dim checkInItem As CheckBox = CType(dtgFormChild.Items(i).FindControl("chkCheckField"), CheckBox)
                            checkInItem.Checked = False
                        Next
                        ' Each saved Column is matched to a row by comparing its campo with the
                        ' FieldName cell. The first match wins, and columns whose property no
                        ' longer exists are ignored.
                        For Each objcolumnNode In objNodeList(0).ChildNodes
                            For i = 0 To dtgFormChild.Items.Count - 1
                                If dtgFormChild.Items(i).Cells(Coluna.FieldName).Text = objcolumnNode.Attributes("campo").Value Then
                                    Dim txtItemAlias As TextBox = CType(dtgFormChild.Items(i).Cells(Coluna.FieldAlias).FindControl("txtFieldAlias"), TextBox)
                                    Dim txtItemTooltip As TextBox = CType(dtgFormChild.Items(i).Cells(Coluna.ToolTip).FindControl("txtFieldTooltip"), TextBox)
                                    Dim chkFieldCount As CheckBox = CType(dtgFormChild.Items(i).Cells(Coluna.Count).FindControl("chkFieldCount"), CheckBox)
                                    Dim chkFieldSum As CheckBox = CType(dtgFormChild.Items(i).Cells(Coluna.Sum).FindControl("chkFieldSum"), CheckBox)
                                    Dim txtOrder As TextBox = CType(dtgFormChild.Items(i).Cells(Coluna.Order).FindControl("txtOrder"), TextBox)
                                    Dim txtSort As TextBox = CType(dtgFormChild.Items(i).Cells(Coluna.Order).FindControl("txtSort"), TextBox)

                                    TryCast(dtgFormChild.Items(i).FindControl("chkCheckField"), CheckBox).Checked = True

                                    txtItemAlias.Text = objcolumnNode.Attributes("value").Value
                                    txtItemTooltip.Text = objcolumnNode.InnerText

                                    If String.IsNullOrWhiteSpace(objcolumnNode.Attributes("count")?.Value) Then
                                        chkFieldCount.Checked = False
                                    Else
                                        chkFieldCount.Checked = Boolean.Parse(objcolumnNode.Attributes("count").Value)
                                    End If

                                    If String.IsNullOrWhiteSpace(objcolumnNode.Attributes("sum")?.Value) Then
                                        chkFieldSum.Checked = False
                                    Else
                                        chkFieldSum.Checked = Boolean.Parse(objcolumnNode.Attributes("sum").Value)
                                    End If


                                    ' A stored 0 or blank order or sort appears as an empty box,
                                    ' mirroring how SalvarDados saves empty input as 0.
                                    If String.IsNullOrWhiteSpace(objcolumnNode.Attributes("order")?.Value) OrElse objcolumnNode.Attributes("order").Value.Equals("0") Then
                                        txtOrder.Text = String.Empty
                                    Else
                                        txtOrder.Text = objcolumnNode.Attributes("order").Value
                                    End If

                                    If String.IsNullOrWhiteSpace(objcolumnNode.Attributes("sort")?.Value) OrElse objcolumnNode.Attributes("sort").Value.Equals("0") Then
                                        txtSort.Text = String.Empty
                                    Else
                                        txtSort.Text = objcolumnNode.Attributes("sort").Value
                                    End If

                                    Exit For
                                End If
                            Next
                        Next

                    End If
                End If
            End If

        Catch ex As Exception
            Monitoring.Events.Raise(EventTypes.APLICATION_INFO,
                                    "SelbeRa.UI.FormsSubForms.CarregaCampos",
                                    ex.ToString,
                                    EventCodes.OBJECT_EXCEPTION,
                                    Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the dropdown value as an integer, or 0 (Nothing for Integer) when it is empty or not
    ''' numeric, as with the placeholder item.
    ''' </summary>
    Private Function SelectedFormId() As Integer
        If Not (ddlForm.SelectedValue Is Nothing) AndAlso IsNumeric(ddlForm.SelectedValue) Then
            Return CInt(ddlForm.SelectedValue)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Fills the dropdown with the forms listed for the parent form's area.
    ''' </summary>
    Private Sub LoadForms()
        Dim dlFormularios As New DLFormulario
        Dim infoFormulario = dlFormularios.GetInfo_FormID(FormID, AccessManagement.AdvancedManagement.UserBaseManager.CurrentUser.Id())

        ddlForm.DataSource = dlFormularios.List(AccessManagement.AdvancedManagement.UserBaseManager.CurrentUser.Id(),
                                                infoFormulario.AreaID, False, True, True)

        ddlForm.DataTextField = "FOR_C_TITULO"
        ddlForm.DataValueField = "FOR_N_CODIGO"
        ddlForm.DataBind()

        ' The placeholder is inserted after binding so it sits first, and its empty value makes
        ' SelectedFormId return 0.
        ddlForm.Items.Insert(0, New ListItem(Glossary.GetText("msgselect", Nothing), ""))
    End Sub
End Class
End Namespace
