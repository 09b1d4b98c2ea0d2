' A web user control that wraps a multi-select list (selItems) and presents its selection to the
' forms framework as one semicolon-joined string. On the first request it walks up the control
' tree to the control named "FormsControl1" and reads that control's XML configuration for this
' control's ID: the required flag and message, sorting and, when the JavaScript validation setting
' is on, a CSS marker and a "reqText" attribute. The selection is held both in
' selItems.SelectedValues and in the private _SelectedValues list, and setters copy between them
' so that replacing the items keeps what was chosen. Values arrive through Update and Refresh and
' leave through GetControlValue, ListaAcessos and GetControlTextValue, while ControlPermission
' decides visibility and enabling on every load.
Imports DrataVia.SelbeRa.Toolbox.Web.UI
Imports DrataVia.ServerControls
Imports DrataVia.SelbeRa.Toolbox
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.Library

Namespace DrataVia.SelbeRa.UI
Public Class FormsAccessList
    Inherits System.Web.UI.UserControl
    Implements IObserver, IAutomation


    ''' <summary>
    ''' Raised by ControlChange, which Page_Load attaches to selItems.SelectionChanged, so listeners
    ''' get this control as sender.
    ''' </summary>
    Public Event SelectionChanged As EventHandler Implements IAutomation.SelectionChanged

#Region " Private Members "
    ''' <summary>
    ''' Refresh passes this value to Update; nothing in this class assigns it.
    ''' </summary>
    Public objValue As Object
#End Region

    ''' <summary>
    ''' Alias of ListaAcessos: reading gives the semicolon-joined selection and writing splits on
    ''' ';'.
    ''' </summary>
    Public Property SelectedValue As String
        Get
            Return ListaAcessos
        End Get
        Set(value As String)
            Me.ListaAcessos = value
        End Set
    End Property

    ''' <summary>
    ''' Backup copy of the selection, used when selItems has none and reapplied after the list items
    ''' are replaced.
    ''' </summary>
    Private Property _SelectedValues As List(Of String)
    Public Property SelectedValues As IEnumerable(Of String) Implements IAutomation.SelectedValues
        Get
            Return _SelectedValues
        End Get
        Set(value As IEnumerable(Of String))
            ' ToList throws when value is Nothing.
            Me._SelectedValues = value.ToList
            Me.selItems.SelectedValues = Me._SelectedValues
        End Set
    End Property

    Public Property AutoPostback As Boolean Implements IAutomation.AutoPostback
        Get
            Return selItems.AutoPostBack
        End Get
        Set(value As Boolean)
            selItems.AutoPostBack = value
        End Set
    End Property

    ''' <summary>
    ''' Runs before rendering, so the hidden field gets the final selection after all postback
    ''' handling; any exception, such as CBool failing on a non-boolean "noscroll", is swallowed and
    ''' leaves visibility unchanged.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        Try
            Me.lbxAceitosHidden.Text = Me.SelectedValue
            Dim strNoScroll As String = Me.Request.QueryString("noscroll")
            ' With noscroll=true the list is hidden and the two label/text pairs are shown; with
            ' no value or false the pairs are hidden, and selItems keeps its visibility.
            If Not String.IsNullOrEmpty(strNoScroll) AndAlso CBool(strNoScroll) Then

                Me.selItems.Visible = False

                Me.lblview1.Visible = True
                Me.lblview2.Visible = True
                Me.txtview1.Visible = True
                Me.txtview2.Visible = True

            Else
                Me.lblview1.Visible = False
                Me.lblview2.Visible = False
                Me.txtview1.Visible = False
                Me.txtview2.Visible = False
            End If
        Catch ex As Exception

        End Try
       
    End Sub

#Region " Private Properties "
    ''' <summary>
    ''' Kept in ViewState so that TrataTamanho runs once per page across postbacks; a missing entry
    ''' reads as False.
    ''' </summary>
    Private Property Inicializado() As Boolean
        Get
            If ViewState("Inicializado") Is Nothing Then
                Return False
            Else
                Return ViewState("Inicializado")
            End If
        End Get
        Set(ByVal Value As Boolean)
            ViewState.Add("Inicializado", Value)
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Instance field, so it starts as Nothing on every request and is loaded only on the first
    ''' (non-postback) one.
    ''' </summary>
    Private objXmlConfig As System.Xml.XmlDocument
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim objParent As Object

        If Not Page.IsPostBack Then
            If Me.objXmlConfig Is Nothing Then
                Me.objXmlConfig = New System.Xml.XmlDocument
                ' The search starts at the grandparent and climbs until some ancestor's
                ' FindControl locates "FormsControl1", which must be a FormsControl whose
                ' XmlConfig holds well-formed XML.
                Dim objControl As System.Web.UI.Control = Me.Parent.Parent
                While objControl.FindControl("FormsControl1") Is Nothing
                    objControl = objControl.Parent
                End While
                Me.objXmlConfig.LoadXml(CType(objControl.FindControl("FormsControl1"), FormsControl).XmlConfig)
            End If

            ' For an ID of "lstA" this selects the first "lstA/Obrigatorio" under any Objetos
            ' element in the document.
            Dim objXmlNode As System.Xml.XmlNode = objXmlConfig.SelectSingleNode("//Objetos/" & Me.ID & "/Obrigatorio")
            If Not objXmlNode Is Nothing Then
                Dim teste As String = objXmlNode.InnerXml
                ' The property is passed ByRef, so VB writes the result back: text "True" keeps it
                ' True, unparsable text such as "sim" sets it False, and a missing node leaves the
                ' default True.
                Boolean.TryParse(teste, Obrigatorio)
            End If

            objXmlNode = objXmlConfig.SelectSingleNode("//Objetos/" & Me.ID & "/ObrigatorioMsg")
            If Not objXmlNode Is Nothing AndAlso Not String.IsNullOrWhiteSpace(objXmlNode.InnerXml) Then
                Me.ObrigatorioMsg = objXmlNode.InnerXml
            End If

            objXmlNode = objXmlConfig.SelectSingleNode("//Objetos/" & Me.ID & "/Sorted")
            ' Sorting stays on unless the node exists with text other than exactly "True", so
            ' "true" in lower case turns sorting off.
            If objXmlNode Is Nothing OrElse objXmlNode.InnerXml = "True" Then
                selItems.Sorted = True
            Else
                selItems.Sorted = False
            End If
            If Library.Settings.GetSetting(Of Boolean)("SelbeRa.EnableJavascriptControlValidation", False) Then
                ' Para permitir validação JS habilitada em Configuração do ambiente, o usuário precisa desabilitar em
                ' XmlConfig eventualmente fazer isso cada uma que não queira validação JS
                If objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/Obrigatorio") IsNot Nothing AndAlso
                CBool(objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/Obrigatorio").InnerText) AndAlso
                Not If(Me.divControl.Attributes("class"), String.Empty).Contains("wfRequiredLst") Then
                    ' The marker class is prepended, and the Contains check keeps it from being
                    ' added twice.
                    Me.divControl.Attributes("class") = "wfRequiredLst " & Me.divControl.Attributes("class")

                    ' Message priority is ObrigatorioMsg, then ToolTip, then Apelido, and
                    ' whitespace-only text counts as missing, so the attribute may end up empty.
                    Dim reqText As String = String.Empty
                    If objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/ObrigatorioMsg") IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/ObrigatorioMsg").InnerText) Then
                        reqText = objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/ObrigatorioMsg").InnerText
                    End If
                    If String.IsNullOrWhiteSpace(reqText) AndAlso objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/ToolTip") IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/ToolTip").InnerText) Then
                        reqText = objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/ToolTip").InnerText
                    End If
                    If String.IsNullOrWhiteSpace(reqText) AndAlso objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/Apelido") IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/Apelido").InnerText) Then
                        reqText = objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/Apelido").InnerText
                    End If

                    Me.divControl.Attributes.Add("reqText", reqText)
                End If
            End If

            ViewState.Add("SelectedValues", String.Empty)
        End If

        ' EnableVerify is only consulted while the control is enabled, so permissions can turn it
        ' off but never turn a disabled control on; Visible is recomputed on every load.
        If Me.Enabled = True Then
            Me.Enabled = ControlPermission.EnableVerify(Me)
        End If
        Visible = ControlPermission.AccessVerify(Me)

        ' Sizing uses the item count present at first load; items bound later do not resize the
        ' panels.
        If Not Me.Inicializado Then
            Me.Inicializado = True

            Me.TrataTamanho()
        End If

        objParent = Parent
        ' The exact type must be DIV, not a subclass; the parent's Enabled is read late-bound
        ' through Object, passing a disabled container's state down.
        If objParent.GetType Is GetType(DIV) AndAlso Enabled = True Then
            Me.Enabled = objParent.Enabled
        End If

        ' The control is rebuilt on each request, so this attaches the handler once per request.
        AddHandler selItems.SelectionChanged, AddressOf ControlChange

    End Sub

    ''' <summary>
    ''' The getter returns a new collection, so adding to it does not change selItems; the setter
    ''' saves the current selection, swaps the items and reapplies the saved values.
    ''' </summary>
    Public Property Items As ListItemCollection Implements IAutomation.Items
        Get
            Dim result As New ListItemCollection
            result.AddRange(selItems.ListItems.ToArray)
            Return result
        End Get
        Set(value As ListItemCollection)
            Me._SelectedValues = Me.selItems.SelectedValues
            Dim SelectList As New List(Of ListItem)
            For Each o As Object In value
                SelectList.Add(CType(o, ListItem))
            Next
            selItems.ListItems = SelectList
            Me.selItems.SelectedValues = Me._SelectedValues
        End Set
    End Property

    ''' <summary>
    ''' The setter takes only the number and rounds it to whole pixels, ignoring the unit type, so
    ''' 50% becomes 50 pixels.
    ''' </summary>
    Public Property Height As Unit
        Get
            Return Unit.Pixel(selItems.PanelsHeight.Value)
        End Get
        Set(Value As Unit)
            selItems.PanelsHeight = CInt(Value.Value)
        End Set
    End Property

    Public Property Width() As Unit
        Get
            Return selItems.Width
        End Get
        Set(ByVal TheWidth As Unit)
            selItems.Width = TheWidth
        End Set
    End Property

    ''' <summary>
    ''' Prefers the live selection and falls back to _SelectedValues; selected values {"A","B"} give
    ''' "A;B".
    ''' </summary>
    Public Property ListaAcessos() As String
        Get
            If selItems.SelectedValues IsNot Nothing AndAlso selItems.SelectedValues.Any Then
                Return String.Join(";", selItems.SelectedValues)
            ElseIf Me._SelectedValues IsNot Nothing AndAlso Me._SelectedValues.Any Then
                Return String.Join(";", Me._SelectedValues)
            Else
                Return String.Empty
            End If

        End Get
        Set(ByVal value As String)
            ' Split keeps empty parts, so "" gives one empty value and "A;;B" gives three; Nothing
            ' throws.
            selItems.SelectedValues = value.Split(";"c)
            Me._SelectedValues = selItems.SelectedValues
        End Set
    End Property

    ''' <summary>
    ''' Only raises the panel height: 26 to 49 items give at least 200 and 50 or more give at least
    ''' 300, so 30 items at height 150 become 200, while 25 items or fewer leave it alone.
    ''' </summary>
    Private Sub TrataTamanho()
        ' The count goes into a Short, which overflows above 32767 items.
        Dim intNumeroItems As Short = selItems.ListItems.Count

        If intNumeroItems > 25 And intNumeroItems < 50 Then
            If selItems.PanelsHeight < 200 Then
                selItems.PanelsHeight = 200
            End If
        ElseIf intNumeroItems >= 50 Then
            If selItems.PanelsHeight < 300 Then
                selItems.PanelsHeight = 300
            End If
        End If
    End Sub


    Dim strValidator As String
    ''' <summary>
    ''' Appends one item with the given text and value to selItems.
    ''' </summary>
    Public Sub BindListRecusados(ByVal strText As String, ByVal strValue As String)
        selItems.AddItem(strText, strValue)
    End Sub

    Public Property Validator() As String
        Get
            Return strValidator
        End Get
        Set(ByVal Value As String)
            strValidator = Value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to True when unset; the ViewState key includes ClientID.
    ''' </summary>
    Public Property Obrigatorio() As Boolean
        Get
            If ViewState("LA.Obrigatorio" & Me.ClientID) Is Nothing Then
                Return True
            Else
                Return ViewState("LA.Obrigatorio" & Me.ClientID)
            End If
        End Get
        Set(ByVal Value As Boolean)
            ViewState("LA.Obrigatorio" & Me.ClientID) = Value
        End Set
    End Property

    Public Property ObrigatorioMsg() As String
        Get
            If ViewState("LA.ObrigatorioMsg" & Me.ClientID) Is Nothing Then
                Return ""
            Else
                Return ViewState("LA.ObrigatorioMsg" & Me.ClientID)
            End If
        End Get
        Set(ByVal Value As String)
            ViewState("LA.ObrigatorioMsg" & Me.ClientID) = Value
        End Set
    End Property


    Public Property Enabled As Boolean Implements IAutomation.Enabled, IObserver.Enabled
        Get
            Return selItems.Enabled
        End Get
        Set(ByVal Value As Boolean)
            selItems.Enabled = Value
        End Set
    End Property

    ''' <summary>
    ''' Visibility is always reset, but the enable result is applied only when the control carries
    ''' an "Enabled" attribute.
    ''' </summary>
    Private Sub CheckPermission()
        Visible = ControlPermission.AccessVerify(Me)
        Dim enabled As Boolean = ControlPermission.EnableVerify(Me)

        If Me.Attributes("Enabled") IsNot Nothing Then
            selItems.Enabled = enabled
        End If

    End Sub


    Private strDataSourceProperty As String
    Public Property DataSourceProperty As String Implements IObserver.DataSourceProperty
        Get
            Return Me.strDataSourceProperty
        End Get
        Set(Value As String)
            Me.strDataSourceProperty = Value
        End Set
    End Property

#Region "Data binding"

    Private _DataSource As Object
    Public Property DataSource As Object
        Get
            Return Me._DataSource
        End Get
        Set(value As Object)
            Me._DataSource = value
        End Set
    End Property

    Private _DataTextField As String
    Public Property DataTextField As String
        Get
            Return Me._DataTextField
        End Get
        Set(value As String)
            Me._DataTextField = value
        End Set
    End Property

    Private _DataValueField As String
    Public Property DataValueField As String
        Get
            Return Me._DataValueField
        End Get
        Set(value As String)
            Me._DataValueField = value
        End Set
    End Property

    ''' <summary>
    ''' A temporary DropDownList turns DataSource into ListItems through the text and value field
    ''' names, then the saved selection is reapplied; nothing happens when either field name is
    ''' blank or the source is Nothing.
    ''' </summary>
    Public Overrides Sub DataBind()
        If Not String.IsNullOrWhiteSpace(Me.DataTextField) AndAlso Not String.IsNullOrWhiteSpace(Me.DataValueField) AndAlso Me.DataSource IsNot Nothing Then
            Dim tmpDropDown As New Toolbox.Web.UI.DropDownList
            tmpDropDown.DataTextField = Me.DataTextField
            tmpDropDown.DataValueField = Me.DataValueField
            tmpDropDown.DataSource = Me.DataSource

            tmpDropDown.DataBind()

            Me.selItems.ListItems = tmpDropDown.Items.
                Cast(Of Object).
                Select(Function(i) DirectCast(i, ListItem)).
                Select(Function(i) i)
            Me.selItems.SelectedValues = Me._SelectedValues
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Returns Nothing and queues an alert when the control is required, enabled, visible and
    ''' empty, and otherwise returns the joined selection.
    ''' </summary>
    Public Function GetControlValue() As Object Implements IObserver.GetControlValue
        If Me.Obrigatorio AndAlso Me.Enabled AndAlso Me.ListaAcessos = "" AndAlso Me.Visible Then
            Dim msgControl As String = "Informe " & Me.DataSourceProperty
            If Not String.IsNullOrWhiteSpace(Me.ObrigatorioMsg) Then
                msgControl = Me.ObrigatorioMsg
            End If
            ' Apostrophes become ‘ so the message cannot close the JavaScript string; the fixed
            ' key means only the first failing control's alert is registered per request.
            Me.Page.ClientScript.RegisterStartupScript(GetType(String), "LA.Required", String.Format("alert('{0}');", msgControl.Replace("'", "‘")), True)

            Return Nothing
        Else
            Return Me.ListaAcessos
        End If
    End Function

    Public Property IsLinkableRefresh As Boolean Implements IObserver.IsLinkableRefresh
    ''' <summary>
    ''' dependenciesOnly is ignored, and objValue is simply fed back through Update.
    ''' </summary>
    Public Sub Refresh(Optional ByVal dependenciesOnly As Boolean = False) Implements IObserver.Refresh
        Me.Update(Me.objValue)
    End Sub

    ''' <summary>
    ''' Remembers the last value that came from the database; when not blank it overrides the value
    ''' passed to Update.
    ''' </summary>
    Private DBSelection As String = Nothing
    Public Sub Update(Value As Object, isValueFromDB As Boolean) Implements IObserver.Update
        If isValueFromDB Then
            DBSelection = Value
        End If
        Update(Value)
    End Sub

    ''' <summary>
    ''' Acts only while selItems has no selection, so a choice already made is not overwritten; with
    ''' DBSelection "X" and Value "Y", "X" is used.
    ''' </summary>
    Public Sub Update(ByVal Value As Object) Implements IObserver.Update
        If selItems.SelectedValues Is Nothing OrElse Not selItems.SelectedValues.Any Then
            If Not String.IsNullOrWhiteSpace(DBSelection) Then
                Value = DBSelection
            End If
            Dim stringValue As String = System.Convert.ToString(Value)
            If Not String.IsNullOrWhiteSpace(stringValue) Then
                If Me._SelectedValues Is Nothing Then
                    Me._SelectedValues = New List(Of String)
                End If

                ' Each non-blank element not already present is added, so existing entries in
                ' _SelectedValues are kept and duplicates are skipped.
                Dim selectionValues As String() = Tools.GetArrayElements(stringValue)
                For Each selectionValue As String In selectionValues
                    If Not String.IsNullOrWhiteSpace(selectionValue) AndAlso Not Me._SelectedValues.Contains(selectionValue) Then
                        Me._SelectedValues.Add(selectionValue)
                    End If
                Next
            End If
            ' Reapplied even when the incoming value is blank, so a previously saved selection is
            ' restored.
            selItems.SelectedValues = Me._SelectedValues

            ' ListItem.ToString gives the item text, so lblview1 lists all item texts and lblview2
            ' the selected values.
            Me.lblview1.Text = String.Join(", ", selItems.ListItems)
            Me.lblview2.Text = String.Join(", ", selItems.SelectedValues)
        End If
    End Sub

    Public Property Base() As String

    Private Sub ControlChange(sender As Object, args As EventArgs)
        RaiseEvent SelectionChanged(Me, args)
    End Sub

    Public Function GetControlTextValue() As String Implements IAutomation.GetControlTextValue
        If selItems.SelectedValues IsNot Nothing AndAlso selItems.SelectedValues.Any Then
            ' Maps selected values to their item texts, removes duplicates and joins them with
            ' ';'; when no value matches an item, it falls through to the raw values in
            ' _SelectedValues.
            Dim selectedTexts = selItems.ListItems.Where(Function(i) selItems.SelectedValues.Contains(i.Value)).Select(Function(i) i.Text).Distinct
            If selectedTexts.Any Then
                Return String.Join(";", selectedTexts)

            End If
        End If
        If Me._SelectedValues IsNot Nothing AndAlso Me._SelectedValues.Any Then
            Return String.Join(";", Me._SelectedValues)
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Gives the same string as ListaAcessos, without the required check done by GetControlValue.
    ''' </summary>
    Public Function GetParamValue() As String Implements IAutomation.GetParamValue
        Return Me.ListaAcessos
    End Function
End Class
End Namespace
