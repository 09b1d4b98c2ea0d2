' A drop-down list that the form framework fills and selects through the observer Update and
' Refresh calls. Update keeps a value that came from the database in ValueDB, which then takes
' priority over later non-database values. Once real options exist, Update adds the value as an
' option if it is missing, sorts the options by the XML config and drops duplicates. It then puts
' the placeholder back on top and applies dependencies only when the selection differs from the
' index stored in SelIndex. Load sets the placeholder, permissions and client-side required
' markers. A selection change refreshes the linked controls first and then refreshes the list
' itself with a forced dependency pass.
Imports System.ComponentModel
Imports System.Data
Imports System.Data.Common
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml
Imports DrataVia.SelbeRa.Management.MngGlossary
Imports DrataVia.SelbeRa.Toolbox.Entity
Imports DrataVia.Library.Objects
Imports DrataVia.Library

<ToolboxData("<SelbeRa:DropDownList runat=""server""></SelbeRa:DropDownList>"),
DefaultProperty("Text")>
Public Class DropDownList
    Inherits System.Web.UI.WebControls.DropDownList
    Implements IObserver
    Implements IDivObserver

#Region "-- Attributes Declaration --"

    ''' <summary>
    ''' Last value given to Update; GetControlValue returns it only when the list has no items.
    ''' </summary>
    Private objValue As Object
    Private strDataSourceProperty As String
    Private strPermission As String
    Private strValidator As String
    ''' <summary>
    ''' Loaded lazily from FormsControl1; if none is found it stays an empty document, so every
    ''' query on it returns Nothing.
    ''' </summary>
    Private objXmlConfig As XmlDocument
    ''' <summary>
    ''' Once non-blank, this replaces any value that Update receives without the database flag.
    ''' Refresh and the selection handler overwrite it with the user's choice only when it is
    ''' already non-blank.
    ''' </summary>
    Private ValueDB As String

#End Region

#Region "-- Properties --"

    <Category("Validation"),
    NotifyParentProperty(True),
    Bindable(True)>
    Public Property Validator() As String
        Get
            Return strValidator
        End Get
        Set(ByVal Value As String)
            strValidator = Value
        End Set
    End Property

    <Category("Permission"),
    NotifyParentProperty(True),
    Bindable(True)>
    Public Property Permission() As String
        Get
            Return strPermission
        End Get
        Set(ByVal Value As String)
            strPermission = Value
        End Set
    End Property

    Public Property DataSourceProperty() As String Implements IObserver.DataSourceProperty
        Get
            Return Me.strDataSourceProperty
        End Get
        Set(ByVal Value As String)
            Me.strDataSourceProperty = Value
        End Set
    End Property

    'works like a track for disabled items
    Public Property SelIndex As Integer
        Get
            If (Me.ViewState("SelIndex") Is Nothing) Then
                ' -2 differs from every real SelectedIndex (-1 or higher), so the first Update
                ' always counts as a selection change and applies dependencies.
                Return -2
            Else
                Return CInt(Me.ViewState("SelIndex"))
            End If
        End Get
        Set(ByVal value As Integer)
            Me.ViewState.Add("SelIndex", value)
        End Set
    End Property

    Public Overrides Property Enabled() As Boolean _
                Implements IObserver.Enabled
        Get
            Return MyBase.Enabled
        End Get
        Set(ByVal Value As Boolean)
            MyBase.Enabled = Value
        End Set
    End Property

    Private Property UpdatedItemValue As Boolean

    Private Property SelectedText As String

#End Region

#Region "-- Public Methods --"
    ''' <summary>
    ''' Gives a text that Update uses, ignoring case, to pick an item when it finishes with no
    ''' selected value.
    ''' </summary>
    Public Sub SetSelection(selValue As String)
        SelectedText = selValue
    End Sub
    Public Sub Update(ByVal Value As Object) _
        Implements IDivObserver.Update, IObserver.Update

        Update(Value, False, False)

    End Sub

    Public Sub Update(ByVal Value As Object, ByVal isValueFromDB As Boolean) _
        Implements IDivObserver.Update, IObserver.Update

        Update(Value, isValueFromDB, False)

    End Sub


    Private Sub Update(ByVal Value As Object, ByVal isValueFromDB As Boolean, dependenciesOnly As Boolean)
        ' Guarantees at least the placeholder, so the check below depends only on whether the
        ' placeholder is alone.
        If items.Count = 0 Then
            items.Insert(0, New ListItem(GetText("T103"), ""))
        End If
        ' Example: after Update("12", True), a call to Update("7") or Update(Nothing) proceeds
        ' with "12".
        If Not (Value Is Nothing) AndAlso isValueFromDB Then
            ValueDB = Value.ToString
        ElseIf Not String.IsNullOrWhiteSpace(ValueDB) Then
            Value = ValueDB
        End If
        Dim loadDataBaseOnly As Boolean = False
        If (Not HttpContext.Current Is Nothing AndAlso HttpContext.Current.Items("LoadDataBaseOnly")) Then
            ' The request item must hold the text "True" or "False" for Boolean.Parse.
            loadDataBaseOnly = Boolean.Parse(CStr(HttpContext.Current.Items("LoadDataBaseOnly")))
        End If

        Me.objValue = Value
        ' Only the placeholder means the options are not loaded yet; the value is added only when
        ' loading from the database or when hidden, and SelIndex is left untouched.
        If items.Count = 0 OrElse (items.Count = 1 AndAlso items(0).Text = GetText("T103")) Then
            If (loadDataBaseOnly OrElse Not Visible) AndAlso Not Value Is Nothing AndAlso Not String.IsNullOrWhiteSpace(Value.ToString) Then
                Items.Add(New ListItem(Value.ToString, Value.ToString))
                Me.SelectedValue = Value.ToString
                If AutoPostBack Then
                    OnSelectedIndexChanged(Nothing)
                End If
            End If
        Else

            If (objXmlConfig Is Nothing) Then
                objXmlConfig = New XmlDocument
                Dim oForms As FormsControl = FindChildObject(Of FormsControl)(FindParentObject(Of HtmlControls.HtmlForm)(Me, String.Empty), "FormsControl1")
                If oForms IsNot Nothing Then
                    objXmlConfig.LoadXml(oForms.XmlConfig)
                End If
            End If
            ' Options are sorted when the Sorted node is absent or holds exactly "True"; any other
            ' text keeps their current order.
            Dim xSorted As XmlNode = objXmlConfig.SelectSingleNode("//Objetos/" & ID & "/Sorted")
            Dim xItems As XmlNodeList = objXmlConfig.SelectNodes("//Objetos/" & ID & "/Items/Item")

            If Not objValue Is Nothing AndAlso Not String.IsNullOrWhiteSpace(objValue.ToString) Then
                If items.FindByValue(CType(objValue, String)) Is Nothing Then
                    ' A value not among the options becomes an option whose text equals its value,
                    ' so it can still be selected.
                    Items.Add(New ListItem(objValue.ToString, objValue.ToString))
                    ' Gambiarra para propagar dados do Banco de Dados para tela)
                End If
                If (Me.SelectedValue <> objValue) Then
                    Me.SelectedValue = CType(objValue, String)
                    If Me.AutoPostBack Then
                        OnSelectedIndexChanged(Nothing)
                    End If
                End If
                If Enabled Then
                    ' ControlPermission may lock the list once a value has been set.
                    Enabled = Not ControlPermission.DisableAfterEdit(Me)
                End If
            End If

            Dim listItemCollection As List(Of ListItem) = New List(Of ListItem)
            If xSorted Is Nothing OrElse xSorted.InnerXml = "True" Then
                listItemCollection = (From list As ListItem In Items Select list Order By list.Text).ToList
            Else
                listItemCollection = (From list As ListItem In Items Select list).ToList
            End If

            ' The list is rebuilt from the snapshot, walking backwards and inserting at index 0,
            ' which keeps the snapshot's order.
            Items.Clear()

            If listItemCollection IsNot Nothing Then
                For i As Integer = listItemCollection.Count - 1 To 0 Step -1
                    ' Drops the placeholder, meaning an item with its text and an empty value. An
                    ' item is skipped only when both its value and its text already exist, so of
                    ' two identical copies the one nearer the end is kept.
                    If (listItemCollection(i).Text <> GetText("T103") OrElse listItemCollection(i).Value <> String.Empty) Then
                        If Items.FindByValue(listItemCollection(i).Value) Is Nothing OrElse Items.FindByText(listItemCollection(i).Text) Is Nothing Then
                            Items.Insert(0, listItemCollection(i))
                        End If
                    End If
                Next
            End If

            ' Removes duplicates that were created by adding a value as its own text. counter
            ' holds the indexes of items whose value and text both equal Value, and contains marks
            ' an item with that value but different text. Example: with ("Red","5") and ("5","5"),
            ' the "5" copy is removed and "Red" is selected. Without a real item, the last copy is
            ' kept. Items are removed from the highest index down so earlier indexes stay valid.
            If (loadDataBaseOnly OrElse Not Visible) Then
                If Not Value Is Nothing AndAlso Not String.IsNullOrWhiteSpace(Value.ToString) Then
                    If items.FindByValue(CType(Value, String)) Is Nothing Then
                        Items.Add(New ListItem(Value.ToString, Value.ToString))
                        Me.SelectedValue = Value.ToString
                    Else
                        Dim counter As New List(Of Integer)
                        Dim contains As Boolean = False
                        For i As Integer = 0 To Items.Count - 1
                            If (Items.Item(i).Value = Value) Then
                                If (Items.Item(i).Text = Value) Then
                                    counter.Add(i)
                                Else
                                    contains = True
                                End If
                            End If
                        Next
                        If counter.Count > 0 Then
                            If Not contains Then
                                counter.RemoveAt(counter.Count - 1)
                            End If
                            For j As Integer = counter.Count - 1 To 0 Step -1
                                Items.RemoveAt(counter(j))
                            Next
                            ClearSelection()
                            Me.SelectedValue = CType(Value, String)
                        End If
                    End If
                End If
            End If

            ' The placeholder was filtered out during the rebuild, so it is put back at the top
            ' here.
            If Items(0).Text <> GetText("T103") Then
                'Inclui item Selecione
                Items.Insert(0, New ListItem(GetText("T103"), ""))
            End If

            'Dependence is loaded if:
            'it's an user selection
            '-- floated controls call all methods in this part and some times this part can be performed more then one time
            If (dependenciesOnly OrElse SelIndex <> SelectedIndex) Then
                'If control is not in a Page postback, change default value for ApplyDependencies from settings.
                'Geralmente aplicação de dependências deve ser realizada no client-side, o que acontece quando o controle é atualizado no DB.
                'No entanto, há a funcionalidade de filtragem de dependências para o server-side, que pode ser habilitada pela configuraçào
                ' WF.Alvitix.ApplyDependenciesOnLoad.
                Dim dvApplyDependencies As Boolean = True
                ' Outside a postback the application setting decides; on postbacks dependencies
                ' are always applied server-side.
                If Page Is Nothing OrElse Not Page.IsPostBack Then
                    dvApplyDependencies = Settings.GetSetting(Of Boolean)("WF.Alvitix.ApplyDependenciesOnLoad", True)
                End If
                If dvApplyDependencies = True Then
                    FormsControl.ApplyDependencies(Me, Me.GetType, objXmlConfig, xItems)
                Else
                    ' When dependencies are not applied now, AutoPostBack is switched on if any
                    ' configured item mentions DependencyValue, so a later user change posts back
                    ' and applies them.
                    If xItems IsNot Nothing Then
                        For idx As Integer = 0 To xItems.Count - 1
                            If xItems(idx).OuterXml.Contains("DependencyValue") Then
                                AutoPostBack = True
                                Exit For
                            End If
                        Next
                    End If

                End If
            End If
            ' Falls back to the text given through SetSelection when nothing ended up selected.
            If String.IsNullOrWhiteSpace(SelectedValue) AndAlso Not String.IsNullOrWhiteSpace(SelectedText) Then
                Dim selItem As ListItem = items.Cast(Of Object).Where(Function(i) CType(i, ListItem).Text.Equals(SelectedText, StringComparison.InvariantCultureIgnoreCase)).Select(Function(i) i).FirstOrDefault
                If selItem IsNot Nothing Then
                    SelectedValue = selItem.Value
                End If

            End If
            ' Storing the index means another Update with an unchanged selection skips the
            ' dependency pass unless dependenciesOnly is set.
            SelIndex = SelectedIndex

        End If
    End Sub

    Public Function GetControlValue() As Object Implements IObserver.GetControlValue
        ' Any item, even the lone placeholder, makes this return SelectedValue, which is an empty
        ' string for the placeholder.
        If items.Count > 0 Then
            Return SelectedValue
        End If
        Return objValue
    End Function

#End Region

#Region "-- Private Methods --"
    Public Property IsLinkableRefresh As Boolean Implements IDivObserver.IsLinkableRefresh, IObserver.IsLinkableRefresh
    Private Property ItemAlreadyChanged As Boolean Implements IDivObserver.ItemAlreadyChanged

    Public Sub Refresh(Optional ByVal dependenciesOnly As Boolean = False) Implements IObserver.Refresh, IDivObserver.Refresh
        ' Nonzero Count converts to True, so an empty list is never refreshed.
        If items IsNot Nothing AndAlso items.Count Then
            ' In a linked refresh the user's current selection replaces the stored value before
            ' Update runs again.
            If (IsLinkableRefresh) AndAlso Not String.IsNullOrWhiteSpace(SelectedValue) Then
                If Not String.IsNullOrWhiteSpace(ValueDB) Then
                    ValueDB = SelectedValue
                End If
                objValue = SelectedValue
            End If
            Update(objValue, False, dependenciesOnly)
        End If
    End Sub
    ''' <summary>
    ''' Handles 'load' event.
    ''' </summary>
    ''' <param name="sender">Sender.</param>
    ''' <param name="e">Event args.</param>
    ''' <remarks>Sets 'enabled' and 'visible' properties according to the user permission.</remarks>
    Private Sub DropDownList_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Runs on every load, postbacks included, so the placeholder is always first before Update
        ' runs.
        If Items.Count = 0 OrElse Items(0).Text <> GetText("T103") Then
            'Inclua item Selecione
            Items.Insert(0, New ListItem(GetText("T103"), ""))
        End If

        If Me.Enabled Then
            Enabled = ControlPermission.EnableVerify(Me)
        End If

        ' Permission can only hide the list; one hidden on purpose stays hidden.
        If Not ControlPermission.AccessVerify(Me) Then
            Visible = False
        End If

        Dim parentControl As Object = Me.Parent
        ' Applies only when the parent's type is exactly DIV, and because the list is already
        ' enabled it can only turn it off.
        If parentControl.GetType() Is GetType(DIV) AndAlso Enabled Then
            Enabled = CBool(parentControl.Enabled)
        End If

        ' Passing True registers the list; the selection handler passes False to get the linked
        ' controls back.
        FormsControl.DivLinkableControls(Me, True)

        If (objXmlConfig Is Nothing) Then
            objXmlConfig = New XmlDocument
            Dim oForms As FormsControl = FindChildObject(Of FormsControl)(FindParentObject(Of HtmlControls.HtmlForm)(Me, String.Empty), "FormsControl1")
            If oForms IsNot Nothing Then
                objXmlConfig.LoadXml(oForms.XmlConfig)
            End If
        End If
        If Settings.GetSetting(Of Boolean)("SelbeRa.EnableJavascriptControlValidation", False) Then
            Dim nodeRequired = objXmlConfig.SelectSingleNode("*/Objetos/" & ID & "/Obrigatorio")
            If nodeRequired IsNot Nothing AndAlso CBool(nodeRequired.InnerText) Then
                ' The class check stops repeated loads from prefixing it twice. The message comes
                ' from ObrigatorioMsg, then ToolTip, then Apelido, and otherwise stays empty.
                If Not CssClass.Contains("wfRequiredDdl") Then
                    CssClass = "wfRequiredDdl " & CssClass
                    Dim reqMsg As String = String.Empty
                    Dim nodeReqMessage = objXmlConfig.SelectSingleNode("*/Objetos/" & ID & "/ObrigatorioMsg")
                    If nodeReqMessage IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(nodeReqMessage.InnerText) Then
                        reqMsg = nodeReqMessage.InnerText
                    End If
                    If String.IsNullOrWhiteSpace(reqMsg) Then
                        Dim nodeTooltip = objXmlConfig.SelectSingleNode("*/Objetos/" & ID & "/ToolTip")
                        If nodeTooltip IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(nodeTooltip.InnerText) Then
                            reqMsg = nodeTooltip.InnerText
                        End If
                    End If
                    If String.IsNullOrWhiteSpace(reqMsg) Then
                        Dim nodeNickname = objXmlConfig.SelectSingleNode("*/Objetos/" & ID & "/Apelido")
                        If nodeNickname IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(nodeNickname.InnerText) Then
                            reqMsg = nodeNickname.InnerText
                        End If
                    End If
                    Attributes.Add("reqText", reqMsg)
                End If
            End If
        End If


        Dim xDisabled As XmlNode = objXmlConfig.SelectSingleNode("*/Objetos/" & ID & "/Enabled")
        If xDisabled IsNot Nothing Then
            ' An Enabled node of exactly "False" disables the element in the browser only, while
            ' the server-side Enabled property is unchanged.
            If xDisabled.InnerText = "False" Then
                Attributes.Add("disabled", "true")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles the control's selected index changed event.
    ''' </summary>
    ''' <param name="sender">The object that raised the event.</param>
    ''' <param name="e">The event data.</param>
    ''' <remarks></remarks>
    Private Sub DropDownList_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.SelectedIndexChanged

        Dim linkedControls As List(Of Control) = FormsControl.DivLinkableControls(Me, False)

        If Not String.IsNullOrWhiteSpace(ValueDB) Then
            ValueDB = Me.SelectedValue
        End If
        If linkedControls IsNot Nothing AndAlso linkedControls.Any Then
            For i As Integer = 0 To linkedControls.Count - 1
                ' Skips itself, and flags each other control so its Refresh adopts its own current
                ' selection. Every linked control is cast to both interfaces.
                If Not linkedControls(i).ClientID.Equals(Me.ClientID) Then
                    DirectCast(linkedControls(i), IDivObserver).IsLinkableRefresh = True
                    DirectCast(linkedControls(i), IObserver).Refresh()
                End If
            Next
        End If

        ' Resets the shared flag before the list's own pass; Refresh(True) forces dependencies
        ' even when SelIndex already matches.
        FormsControl.MethodAlreadyStarted = False
        IsLinkableRefresh = True
        Refresh(True)


    End Sub

#End Region

End Class
