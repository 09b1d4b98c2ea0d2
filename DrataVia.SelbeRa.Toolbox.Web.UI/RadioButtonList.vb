' Radio list whose items and selection are driven through the observer interfaces and by an XML
' configuration taken from a FormsControl named "FormsControl1" on the enclosing HtmlForm. Both
' public Update overloads funnel into a private Update. It remembers a database value, merges the
' value into the items, sorts and deduplicates them, selects the value and applies the configured
' dependencies. Load narrows enabled state and visibility by permission, follows a parent DIV's
' enabled state and can mark required lists for client validation. A selection change refreshes
' the other linkable controls first and then refreshes this one with dependenciesOnly. The
' objValue, ValueDB and SelIndex state ties these calls together, and objXmlConfig is loaded by
' whichever of Load or Update runs first.
Imports System.ComponentModel
Imports System.Linq
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports DrataVia.Library
Imports DrataVia.Entities
Imports DrataVia.SelbeRa.Structs

<ToolboxData("<{0}:RadioButtonList runat=""server""></{0}:RadioButtonList>")> _
Public Class RadioButtonList
    Inherits System.Web.UI.WebControls.RadioButtonList
    Implements IObserver
    Implements IDivObserver

    ''' <summary>
    ''' Last value handed to the private Update. GetControlValue returns it while the list has no
    ''' items.
    ''' </summary>
    Dim objValue As Object
    Dim strDataSourceProperty As String
    Dim strPermission As String
    Dim strValidator As String
    ''' <summary>
    ''' Set by Refresh and by the selection handler, and read in Update so the SelectedIndexChanged
    ''' raised there is not raised again during a refresh.
    ''' </summary>
    Dim _ItemAlreadyChanged As Boolean

    <Category("Validation")> _
    Property Validator() As String
        Get
            Return strValidator
        End Get
        Set(ByVal Value As String)
            strValidator = Value
        End Set
    End Property

    <Category("Permission")> _
    <NotifyParentPropertyAttribute(True)> _
    <Bindable(True)> _
    Property Permission() As String
        Get
            Return strPermission
        End Get
        Set(ByVal Value As String)
            strPermission = Value
        End Set
    End Property

    Public Property DataSourceProperty() As String Implements IObserver.DataSourceProperty
        Get
            Return strDataSourceProperty
        End Get
        Set(ByVal Value As String)
            strDataSourceProperty = Value
        End Set
    End Property

    Public Property SelIndex() As Integer
        Get
            If (ViewState("SelIndex") Is Nothing) Then
                ' -2 can never equal SelectedIndex, which is -1 with no selection, so the first
                ' Update always counts as a change and applies dependencies.
                Return (-2)
            End If
            Return CInt(ViewState("SelIndex"))
        End Get

        Set(ByVal Value As Integer)
            Me.ViewState.Add("SelIndex", Value)
        End Set
    End Property

    Private Sub RadioButtonList_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Permission can only turn enabled off, so a list disabled in markup stays disabled.
        If Me.Enabled Then
            Me.Enabled = ControlPermission.EnableVerify(Me)
        End If

        ' Permission can only hide the list, so a list hidden on purpose stays hidden. The check
        ' runs even while a parent hides it, so a parent shown later cannot reveal it.
        If Not ControlPermission.AccessVerify(Me) Then
            Me.Visible = False
        End If

        Dim parentobject As Object

        parentobject = Me.Parent

        ' The parent must be exactly DIV, not a subclass. A disabled DIV then disables the list,
        ' but an enabled DIV never re-enables it.
        If parentobject.GetType Is GetType(DIV) Then
            If Me.Enabled Then
                Me.Enabled = parentobject.Enabled
            End If
        End If

        ' The returned list is discarded here; the selection handler iterates the list returned
        ' for False.
        FormsControl.DivLinkableControls(Me, True)

        ' The XML is loaded once per instance. If no FormsControl is found, the document stays
        ' empty, so every later node lookup finds nothing and no required marking or dependency
        ' applies.
        If objXmlConfig Is Nothing Then
            objXmlConfig = New System.Xml.XmlDocument

            Dim frmCtrl As FormsControl = Library.Objects.FindChildObject(Of FormsControl)(Library.Objects.FindParentObject(Of HtmlForm)(Me, ""), "FormsControl1")

            If Not frmCtrl Is Nothing Then
                objXmlConfig.LoadXml(frmCtrl.XmlConfig)
            End If

        End If

        If DrataVia.Library.Settings.GetSetting(Of Boolean)("SelbeRa.EnableJavascriptControlValidation", False) Then

            ' The Contains check keeps the class from being prefixed twice when CssClass already
            ' carries it.
            If Not objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/Obrigatorio") Is Nothing AndAlso CBool(objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/Obrigatorio").InnerText) _
              AndAlso Not Me.CssClass.Contains("wfRequiredRdb") Then
                Me.CssClass = "wfRequiredRdb " & Me.CssClass

                ' The message is taken from the first non-blank of ObrigatorioMsg, ToolTip and
                ' Apelido. If all three are blank, reqText is rendered empty.
                Dim requiredMsg As String = String.Empty

                If (Not objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/ObrigatorioMsg") Is Nothing AndAlso
                    Not String.IsNullOrWhiteSpace(objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/ObrigatorioMsg").InnerText)) Then

                    requiredMsg = objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/ObrigatorioMsg").InnerText
                End If

                If (String.IsNullOrWhiteSpace(requiredMsg) AndAlso Not objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/ToolTip") Is Nothing AndAlso
                    Not String.IsNullOrWhiteSpace(objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/ToolTip").InnerText)) Then

                    requiredMsg = objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/ToolTip").InnerText
                End If

                If (String.IsNullOrWhiteSpace(requiredMsg) AndAlso Not objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/Apelido") Is Nothing AndAlso
                    Not String.IsNullOrWhiteSpace(objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/Apelido").InnerText)) Then

                    requiredMsg = objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/Apelido").InnerText
                End If


                Me.Attributes.Add("reqText", requiredMsg)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Shared by Load and Update, and passed to ApplyDependencies.
    ''' </summary>
    Private objXmlConfig As System.Xml.XmlDocument
    ''' <summary>
    ''' Value last received from the database, which later non-database updates fall back to.
    ''' </summary>
    Private ValueDB As String

    Dim _SelectedText As String
    Private Property SelectedText As String
        Get
            Return _SelectedText
        End Get
        Set(ByVal value As String)
            _SelectedText = value
        End Set
    End Property
    ''' <summary>
    ''' The stored text is used only at the end of Update, to pick an item by case-insensitive text
    ''' when no value ended up selected.
    ''' </summary>
    Public Sub SetSelection(selValue As String)
        SelectedText = selValue
    End Sub

    Public Sub Update(ByVal Value As Object) Implements IObserver.Update, IDivObserver.Update
        Update(Value, False, False)
    End Sub

    Public Sub Update(ByVal Value As Object, ByVal isValueFromDB As Boolean) Implements IObserver.Update, IDivObserver.Update
        Update(Value, isValueFromDB, False)
    End Sub

    Public Overrides Property Enabled() As Boolean Implements IObserver.Enabled
        Get
            Return MyBase.Enabled
        End Get
        Set(ByVal Value As Boolean)
            MyBase.Enabled = Value
        End Set
    End Property
    Private Sub Update(ByVal value As Object, ByVal isValueFromDB As Boolean, ByVal dependenciesOnly As Boolean)
        ' Once ValueDB is set, any call without a database value uses it instead. For example,
        ' Update("B", True) stores "B", and a later Update("C") selects "B". Refresh and the
        ' selection handler overwrite ValueDB with the user's choice to keep it current.
        If value IsNot Nothing AndAlso isValueFromDB Then
            ValueDB = value.ToString
        ElseIf Not String.IsNullOrWhiteSpace(ValueDB) Then
            value = ValueDB
        End If

        Dim Carregar_do_DB As Boolean = False

        If HttpContext.Current IsNot Nothing AndAlso HttpContext.Current.Items("LoadDataBaseOnly") Then
            Carregar_do_DB = Boolean.Parse(HttpContext.Current.Items("LoadDataBaseOnly"))
        End If
        objValue = value

        ' With no items, the value becomes a single item (text and value both the value) only when
        ' loading from the database only or when the list is hidden. In every other case the list
        ' stays empty, and only objValue keeps the value.
        If Me.Items.Count < 1 Then
            If (Carregar_do_DB OrElse Not Me.Visible) AndAlso value IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(value.ToString) Then
                Me.Items.Add(New ListItem(value.ToString, value.ToString))
                Me.SelectedValue = value.ToString

            End If

        Else
            If objXmlConfig Is Nothing Then
                objXmlConfig = New System.Xml.XmlDocument

                Dim frmCtrl As FormsControl = Library.Objects.FindChildObject(Of FormsControl)(Library.Objects.FindParentObject(Of HtmlForm)(Me, ""), "FormsControl1")

                If Not frmCtrl Is Nothing Then
                    objXmlConfig.LoadXml(frmCtrl.XmlConfig)
                End If

            End If

            Dim XmlNode As System.Xml.XmlNode, XmlNodeListdependents As System.Xml.XmlNodeList, XmlNodeAux As System.Xml.XmlNode

            ' A missing Sorted node or the text "True" sorts items by Text; any other content
            ' keeps the current order.
            XmlNode = objXmlConfig.SelectSingleNode("//Objetos/" & Me.ID & "/Sorted")
            XmlNodeListdependents = objXmlConfig.SelectNodes("//Objetos/" & Me.ID & "/Items/Item")

            If objValue IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(objValue.ToString) Then

                ' A value missing from the items is added with the value as its text, so it can
                ' always be selected.
                If Me.Items.FindByValue(CType(objValue, String)) Is Nothing Then
                    Me.Items.Add(New ListItem(objValue.ToString, objValue.ToString))
                End If

                Me.SelectedValue = CType(objValue, String)

                ' Raising the event runs the selection handler, which calls Refresh and then this
                ' Update again. That nested call sees ItemAlreadyChanged set and does not raise
                ' the event a second time.
                If Me.AutoPostBack AndAlso Not ItemAlreadyChanged Then
                    Me.OnSelectedIndexChanged(Nothing)
                End If

                If Me.Enabled Then
                    Me.Enabled = Not ControlPermission.DisableAfterEdit(Me)
                End If

            End If

            'referencia regra para ordenação dos itens conforme configuração
            Dim listOrd As List(Of ListItem) = New List(Of ListItem)

            If XmlNode Is Nothing OrElse XmlNode.InnerXml = "True" Then
                listOrd = (From list In Me.Items.Cast(Of ListItem)() Select list Order By list.Text).ToList
            Else
                listOrd = (From list In Me.Items.Cast(Of ListItem)() Select list).ToList
            End If

            ' Items are re-inserted from last to first at index 0, so the final order equals
            ' listOrd. An item is skipped when its value and its text are each already present,
            ' even on different items. For example, [A/1, B/2, A/1] ends as [B/2, A/1].
            Me.Items.Clear()

            If Not listOrd Is Nothing Then

                For i As Integer = listOrd.Count - 1 To 0 Step -1
                    If Me.Items.FindByValue(listOrd.Item(i).Value) Is Nothing OrElse Me.Items.FindByText(listOrd.Item(i).Text) Is Nothing Then
                        Me.Items.Insert(0, listOrd.Item(i))
                    End If
                Next

            End If

            If (Carregar_do_DB OrElse Not Me.Visible) Then

                If value IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(value.ToString) Then

                    If Me.Items.FindByValue(CType(value, String)) Is Nothing Then
                        Me.Items.Add(New ListItem(value.ToString, value.ToString))
                        Me.SelectedValue = value.ToString
                    Else
                        ' Items whose value matches and whose text also equals the value are
                        ' collected, while mudar records that a matching item with a different
                        ' text exists. Without such an item, the last collected one is kept. For
                        ' value "1", the items ["1"/"1", One/"1"] lose index 0 and keep One/"1";
                        ' two "1"/"1" items keep only the second.
                        Dim indexItemDel As List(Of Integer) = New List(Of Integer)

                        Dim mudar As Boolean = False

                        For z As Integer = 0 To Me.Items.Count - 1
                            If Me.Items(z).Value = value Then
                                If Me.Items(z).Text = value Then
                                    indexItemDel.Add(z)
                                Else
                                    mudar = True
                                End If
                            End If
                        Next

                        If indexItemDel.Count > 0 Then
                            If Not mudar Then
                                indexItemDel.RemoveAt(indexItemDel.Count - 1)
                            End If

                            ' Removal runs from the highest index down, so the earlier indexes
                            ' stay valid.
                            For y As Integer = indexItemDel.Count - 1 To 0 Step -1
                                Me.Items.RemoveAt(indexItemDel(y))
                            Next
                            Me.ClearSelection()
                            Me.SelectedValue = CType(value, String)
                        End If

                    End If
                End If
            End If

            ' Dependencies run when forced or when the selection moved since the last Update. On a
            ' first request the ApplyDependenciesOnLoad setting decides, defaulting to True. When
            ' it is off, AutoPostBack is switched on if any item's XML contains "DependencyValue",
            ' so a later choice posts back and applies them then.
            If dependenciesOnly OrElse SelIndex <> Me.SelectedIndex Then
                Dim applyDep As Boolean = True
                If Me.Page Is Nothing OrElse Not Me.Page.IsPostBack Then
                    applyDep = DrataVia.Library.Settings.GetSetting(Of Boolean)("WF.Alvitix.ApplyDependenciesOnLoad", True)
                End If
                If applyDep Then
                    FormsControl.ApplyDependencies(Me, Me.GetType, objXmlConfig, XmlNodeListdependents)
                Else
                    If Not XmlNodeListdependents Is Nothing Then
                        For i As Integer = 0 To XmlNodeListdependents.Count - 1
                            If XmlNodeListdependents.Item(i).OuterXml.Contains("DependencyValue") Then
                                Me.AutoPostBack = True
                                Exit For
                            End If
                        Next

                    End If
                End If
            End If


            If String.IsNullOrWhiteSpace(Me.SelectedValue) AndAlso Not String.IsNullOrWhiteSpace(SelectedText) Then
                Dim item As ListItem = Me.Items.Cast(Of Object)().Where(Function(i) DirectCast(i, ListItem).Text.Equals(SelectedText, StringComparison.InvariantCultureIgnoreCase)).Select(Function(i) i).FirstOrDefault()
                If item IsNot Nothing Then
                    Me.SelectedValue = item.Value
                End If
            End If

            ' SelIndex must be recorded after every selection change above, or the next Update
            ' would compare against a stale index.
            SelIndex = Me.SelectedIndex

        End If
    End Sub

    ''' <summary>
    ''' With an empty list the last value given to Update is returned, so a value can round-trip
    ''' even when the list has nothing to select.
    ''' </summary>
    Public Function GetControlValue() As Object Implements IObserver.GetControlValue

        If Me.Items.Count = 0 Then
            Return objValue
        End If

        If Me.SelectedValue Is Nothing Then
            Return objValue
        End If

        Return Me.SelectedValue
    End Function

    Public Property IsLinkableRefresh As Boolean Implements IDivObserver.IsLinkableRefresh, IObserver.IsLinkableRefresh
    Private Property ItemAlreadyChanged As Boolean Implements IDivObserver.ItemAlreadyChanged
        Get
            Return _ItemAlreadyChanged
        End Get
        Set(ByVal value As Boolean)
            _ItemAlreadyChanged = value
        End Set
    End Property
    ''' <summary>
    ''' ItemAlreadyChanged is set first so the Update this triggers does not raise the selection
    ''' event. When IsLinkableRefresh is set, the current selection replaces objValue (and ValueDB,
    ''' if one exists), so the refresh keeps the user's choice instead of the earlier value.
    ''' </summary>
    Public Overloads Sub Refresh(Optional ByVal dependenciesOnly As Boolean = False) Implements IObserver.Refresh, IDivObserver.Refresh
        ItemAlreadyChanged = True
        If Me.Items Is Nothing OrElse Me.Items.Count = 0 Then
            Return
        End If
        If IsLinkableRefresh AndAlso Not String.IsNullOrWhiteSpace(Me.SelectedValue) Then
            If Not String.IsNullOrWhiteSpace(ValueDB) Then
                ValueDB = Me.SelectedValue
            End If
            objValue = Me.SelectedValue
        End If
        Update(objValue, False, dependenciesOnly)
    End Sub

    ''' <summary>
    ''' Every other linkable control is marked IsLinkableRefresh and refreshed before this one, and
    ''' each must implement IObserver for the cast to succeed. The final Refresh passes
    ''' dependenciesOnly, which forces dependencies even when SelIndex already matches.
    ''' </summary>
    Private Sub RadioButtonList_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.SelectedIndexChanged
        ItemAlreadyChanged = True
        With FormsControl.DivLinkableControls(Me, False)
            If Not String.IsNullOrWhiteSpace(ValueDB) Then
                ValueDB = Me.SelectedValue
            End If
            If .Any Then
                For i = 0 To .Count - 1
                    If Not .Item(i).ClientID.Equals(Me.ClientID) Then
                        CType(.Item(i), IObserver).IsLinkableRefresh = True
                        CType(.Item(i), IObserver).Refresh()
                    End If
                Next
            End If
        End With
        FormsControl.MethodAlreadyStarted = False

        IsLinkableRefresh = True

        Refresh(dependenciesOnly:=True)
    End Sub

End Class
