Option Explicit On
Imports System.Xml
Imports System.Web.UI.WebControls
Imports DrataVia.Library

<System.Web.UI.ToolboxData("<{0}:CheckBoxList runat=""server""></{0}:CheckBoxList>")> _
Public Class CheckBoxList : Inherits System.Web.UI.WebControls.CheckBoxList : Implements IObserver, IDivObserver

    Private _ItemAlreadyChanged As Boolean
    Private _xmlConfig As XmlDocument
    Private _selItems As New List(Of String)
    Private newValue As Object
    Public Property IsLinkableRefresh As Boolean Implements IDivObserver.IsLinkableRefresh, IObserver.IsLinkableRefresh

    <System.ComponentModel.Category("Validation")> _
    Public Property Validator As String

    <System.ComponentModel.Category("Permission"), System.ComponentModel.NotifyParentProperty(True), System.ComponentModel.Bindable(True)> _
    Public Property Permission As String

    Public Property DataSourceProperty As String Implements IObserver.DataSourceProperty

    Private Property ItemAlreadyChanged As Boolean Implements IDivObserver.ItemAlreadyChanged
        Get
            Return _ItemAlreadyChanged
        End Get
        Set(value As Boolean)
            _ItemAlreadyChanged = value
        End Set
    End Property

    Public Overrides Property Enabled As Boolean Implements IObserver.Enabled
        Get
            Return MyBase.Enabled
        End Get
        Set(Value As Boolean)
            MyBase.Enabled = Value
        End Set
    End Property

    Public Sub Update(Value As Object) Implements IObserver.Update, IDivObserver.Update
        ' Only the first non-null value is kept in newValue. It is applied at once only if items
        ' exist; otherwise Refresh applies it later.
        If Value IsNot Nothing Then
            'Se deseja que atualize somente se tiver algum valor
            If Me.newValue Is Nothing Then
                newValue = Value
            End If
            If Me.Items.Count > 0 Then
                SelectItemValues(Value)
            End If
        End If
    End Sub

    Public Sub Update(Value As Object, isValueFromDB As Boolean) Implements IObserver.Update, IDivObserver.Update
        Me.Update(Value)
    End Sub

    Private Sub SelectItemValues(Value As Object)
        Dim arrTmp As String() = Tools.GetArrayElements(Convert.ToString(Value))
        Dim SetEnabled As Boolean = False
        If (arrTmp IsNot Nothing AndAlso arrTmp.Any()) Then
            ' The recorded selection is reset only when the incoming value has elements. An empty
            ' value leaves both the selection and _selItems unchanged.
            Me._selItems = New List(Of String)
            For Each toClear In Me.Items
                CType(toClear, ListItem).Selected = False
            Next
            ' The values are walked from last to first; the order only affects where missing
            ' values are appended and which duplicates survive.
            For intCounter As Integer = arrTmp.Length - 1 To 0 Step -1
                If arrTmp(intCounter) <> String.Empty Then
                    Dim ExistingItem As Boolean = False
                    Dim ItensToDelete As New List(Of Integer)
                    Dim ModifiedText As Boolean = False
                    If (Me.Items.FindByValue(arrTmp(intCounter)) Is Nothing) Then
                        'O item não existe na lista
                        Me.Items.Add(New ListItem(arrTmp(intCounter), arrTmp(intCounter)))
                    End If
                    For intValues As Integer = 0 To Me.Items.Count - 1
                        If Me.Items(intValues).Value = arrTmp(intCounter) Then
                            If Me.Items(intValues).Value = Me.Items(intValues).Text Then
                                'O item é custom, e seu texto é igual ao valor, não alterado
                                ItensToDelete.Add(intValues)
                            Else
                                'O item é custom, e seu texto foi alterado manualmente...
                                ModifiedText = True
                            End If
                            Me.Items(intValues).Selected = True
                            If Not Me._selItems.Contains(arrTmp(intCounter)) Then
                                Me._selItems.Add(arrTmp(intCounter))
                            End If
                            ExistingItem = True
                        End If
                    Next
                    If ItensToDelete.Count > 0 Then
                        'Encontrou 1 ou mais itens custom (Editáveis) cujo texto é igual ao valor
                        If Not ModifiedText Then
                            'Nenhum item com texto modificado, exceto o último, a remover
                            ItensToDelete.RemoveAt(ItensToDelete.Count - 1)
                        End If
                        ' Indices are removed from highest to lowest so that each removal leaves
                        ' the lower indices still pointing at the same items.
                        For i As Integer = ItensToDelete.Count - 1 To 0 Step -1
                            'Deleta os itens custom (Editáveis) cujo texto é igual ao valor, na ordem inversa
                            Me.Items.RemoveAt(ItensToDelete(i))
                        Next
                    Else
                        If Not ExistingItem Then
                            'Existem mais valores que items na lista, criamos um item para refletir todos os elementos do array
                            Me.Items.Add(New ListItem(arrTmp(intCounter), arrTmp(intCounter)))
                            Me.Items.FindByValue(arrTmp(intCounter)).Selected = True
                            If Not Me._selItems.Contains(arrTmp(intCounter)) Then
                                Me._selItems.Add(arrTmp(intCounter))
                            End If
                            ExistingItem = True
                        End If
                        'Informação relativa à depedências:
                        If ExistingItem AndAlso Me.Enabled AndAlso Not SetEnabled Then 'Se não é estático (Desabilitado definitivamente, p.ex.
                            Me.Enabled = Not ControlPermission.DisableAfterEdit(Me)
                            SetEnabled = True
                        End If

                    End If
                End If
            Next
            Me.ItemAlreadyChanged = True
            'Antes de atribuir true ao aplicar, verificamos se a propriedade ApplyDependenciesOnLoad está ativa (Para evitar depedências em Update)
            '  a) Se não está definida, é true (Aplica no Load)
            '  b) Em pós carregamento, o parâmetro é recalculado
            Dim ApplyDependenciesOnLoad As Boolean = True
            ' On a postback the setting is not read and dependencies are always applied. A control
            ' with no Page is treated as a first load.
            If (Me.Page Is Nothing OrElse Not Me.Page.IsPostBack) Then
                'Somente em pós-load. Em pós postback, o parâmetro será usado para rechecagem.
                ApplyDependenciesOnLoad = Library.Settings.GetSetting(Of Boolean)("WF.Alvitix.ApplyDependenciesOnLoad", True)
            End If
            ' Dependencies are read from Objetos/<ID>/Items/Item in the form config, so the
            ' control ID must match the node name.
            Dim ItensWithDependencies As XmlNodeList = objXmlConfig.SelectNodes("//Objetos/" + Me.ID + "/Items/Item")
            If (ApplyDependenciesOnLoad) Then
                FormsControl.ApplyDependencies(Me, Me.[GetType](), objXmlConfig, ItensWithDependencies)
            Else
                'Identifica se houve alguma configuração de dependência para poder definir o postBack automático
                If (ItensWithDependencies IsNot Nothing) Then
                    For intVal As Integer = 0 To ItensWithDependencies.Count - 1
                        If (ItensWithDependencies(intVal).OuterXml.Contains("DependencyValue") = True) Then
                            'Temos uma dependência. Ou seja, deve atualizar as depedências.
                            Me.AutoPostBack = True
                            ' Exit Sub leaves the whole method, not just the loop. Nothing follows
                            ' the loop, so the effect is the same as Exit For in Refresh.
                            Exit Sub
                        End If
                    Next
                End If
            End If
        End If
    End Sub

    Public Property SelectedValues() As IEnumerable(Of String)
        Get
            Return (From i As ListItem In Me.Items Where i.Selected Select i.Value).ToArray()
        End Get
        Set(value As IEnumerable(Of String))
            ' When items exist, value must not be Nothing, since Contains is called on it.
            If (((Me.Items IsNot Nothing) AndAlso (Me.Items.Count > 0))) Then
                For Each selected In From i As ListItem In Me.Items Where (i.Selected = True AndAlso Not value.Contains(i.Value))
                    selected.Selected = False
                Next
                For Each selected In From i As ListItem In Me.Items Where (i.Selected = False AndAlso value.Contains(i.Value))
                    selected.Selected = True
                Next

            End If
        End Set
    End Property

    Public Function GetControlValue() As Object Implements IObserver.GetControlValue
        Dim result As String = ""
        If Me.Items.Count > 0 Then
            For i As Integer = 0 To Me.Items.Count - 1
                If Me.Items(i).Selected Then
                    ' Selected values are joined with "þ", e.g. selected A and C gives "AþC". With
                    ' items but no selection the result is "", and with no items it is Nothing.
                    result += Me.Items(i).Value + "þ"
                End If
            Next
            If result.EndsWith("þ") Then
                'Remove string caracteres finais
                result = result.Substring(0, result.Length - 1)
            End If
        Else
            result = Nothing
        End If
        Return result
    End Function


    Public Sub Refresh(Optional dependenciesOnly As Boolean = False) Implements IObserver.Refresh, IDivObserver.Refresh
        ' DepInitialized lives in ViewState, so dependencies are set up once and not again on
        ' postbacks until SelectedIndexChanged clears the flag.
        If (Not Me.DepInitialized) Then
            If Me.Items.Count > 0 Then
                '  Carrega os itens com dependência e os executa
                Dim ItensWithDependencies As XmlNodeList = objXmlConfig.SelectNodes("//Objetos/" + Me.ID + "/Items/Item")
                Dim ApplyDependenciesOnLoad As Boolean = True
                ' Unlike SelectItemValues, this reads Me.Page without a null check, so the control
                ' must already be on a page.
                If (Not Me.Page.IsPostBack) Then
                    'Somente em pós-load. Em pós postback, o parâmetro será usado para rechecagem.
                    ApplyDependenciesOnLoad = Library.Settings.GetSetting(Of Boolean)("WF.Alvitix.ApplyDependenciesOnLoad", True)
                End If
                If (ApplyDependenciesOnLoad) Then
                    FormsControl.ApplyDependencies(Me, Me.[GetType](), objXmlConfig, ItensWithDependencies)
                Else
                    'Identifica se houve alguma configuração de dependência para poder definir o postBack automático
                    If (ItensWithDependencies IsNot Nothing) Then
                        For intVal As Integer = 0 To ItensWithDependencies.Count - 1
                            If (ItensWithDependencies(intVal).OuterXml.Contains("DependencyValue") = True) Then
                                'Temos uma dependência. Ou seja, deve atualizar as depedências.
                                Me.AutoPostBack = True
                                Exit For
                            End If
                        Next
                    End If
                End If
                Me.DepInitialized = True
            End If
        End If
        If Me.SelectedItem IsNot Nothing Then
            'Lo tomamos del control actualizado...
            newValue = Me.GetControlValue
        End If
        ' Re-applying the stored value also re-adds values missing from the item list.
        If (Not newValue Is Nothing AndAlso Not String.IsNullOrWhiteSpace(newValue)) Then
            'Reobtemos la configuración de valores seleccionados en postbacks...
            SelectItemValues(newValue)
        End If
        If (Not dependenciesOnly) Then
            'Si al ordenar no está definido un node de configuración, o el mismo tiene el valor True, se ordena.
            SortList()
        End If

    End Sub

    Private Sub SortList()
        Dim selectedNode As XmlNode = objXmlConfig.SelectSingleNode("//Objetos/" + Me.ID + "/Sorted")
        If (Me.Items.Count > 0) Then
            ' Sorting happens when the Sorted node is missing or its text is exactly "True"
            ' (case-sensitive). Any other text keeps the configured order.
            If (selectedNode Is Nothing OrElse selectedNode.InnerXml = "True") Then
                ' Items are ordered by display text, not by value.
                Dim z As List(Of ListItem) = (From list As ListItem In Me.Items Select list Order By list.Text).ToList()
                Me.Items.Clear()
                For intA As Integer = 0 To z.Count - 1
                    Me.Items.Insert(intA, z(intA))
                Next
            End If
        End If
    End Sub
    Private ReadOnly Property objXmlConfig As XmlDocument
        Get
            If _xmlConfig IsNot Nothing Then
                Return _xmlConfig
            Else
                ' The config is built once per instance. If no FormsControl1 is found on the form,
                ' the document stays empty, and every SelectNodes on it returns an empty list.
                _xmlConfig = New XmlDocument()
                Dim parent As FormsControl = Library.Objects.FindChildObject(Of FormsControl)(Library.Objects.FindParentObject(Of System.Web.UI.HtmlControls.HtmlForm)(Me, String.Empty), "FormsControl1")
                If (parent IsNot Nothing) Then
                    _xmlConfig.LoadXml(parent.XmlConfig)
                End If
                Return _xmlConfig
            End If
        End Get
    End Property
    Private Property DepInitialized As Boolean
        Get
            ' A missing ViewState entry reads as False, so a new control starts uninitialized.
            If Me.ViewState("DepInitialized") Is Nothing Then
                Return False
            Else
                Return Me.ViewState("DepInitialized")
            End If
        End Get
        Set(value As Boolean)
            Me.ViewState.Add("DepInitialized", value)
        End Set
    End Property

#Region "Events"
    Private Sub CheckBoxList_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Permissions can only turn an enabled control off here, never re-enable one already
        ' disabled.
        If Me.Enabled Then
            Me.Enabled = ControlPermission.EnableVerify(Me)
        End If

        ' Permission can only hide the control; one hidden on purpose stays hidden.
        If Not ControlPermission.AccessVerify(Me) Then
            Me.Visible = False
        End If
        Dim objParent As Object = Me.Parent
        ' Inside a DIV, a disabled container also disables this control.
        If objParent.[GetType]() Is GetType(DIV) Then
            If (Me.Enabled) Then
                Me.Enabled = objParent.Enabled
            End If
        End If

        '==================================================================================
        ' Agenda de actualización al DIV de su contenedor si se actualiza el control actual
        '==================================================================================
        FormsControl.DivLinkableControls(Me, True)

    End Sub
    Private Sub CheckBoxList_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SelectedIndexChanged
        ' Deselecting every item restores the last stored selection. The check on newValue avoids
        ' passing Nothing to SelectItemValues.
        If (Me.SelectedItem Is Nothing AndAlso Not newValue Is Nothing) Then
            'Cuando deselecciona todos los items, Lo actualiza con la última selección
            'Por eso, debemos evitar este juego para el caso de que newValue sea Nothing
            SelectItemValues(newValue)
        End If

        Dim oblResult As List(Of System.Web.UI.Control) = FormsControl.DivLinkableControls(Me, False)
        If (Not oblResult Is Nothing AndAlso oblResult.Any) Then
            For intRemote As Integer = 0 To oblResult.Count - 1
                ' The control itself is skipped here because it refreshes itself below, after its
                ' flags are reset.
                If Not oblResult(intRemote).ClientID.Equals(Me.ClientID) Then
                    CType(oblResult(intRemote), IDivObserver).IsLinkableRefresh = True
                    CType(oblResult(intRemote), IObserver).Refresh()
                End If
            Next
        End If

        'Update itself
        Me.DepInitialized = False
        ' Both flags are reset so that the following Refresh reapplies dependencies for the new
        ' selection.
        FormsControl.MethodAlreadyStarted = False
        Me.IsLinkableRefresh = True
        Me.Refresh()

        Me.ItemAlreadyChanged = True
    End Sub

    Private Sub CheckBoxList_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ' If nothing is selected at render time, the values recorded by SelectItemValues are
        ' selected again. Values no longer in the list are skipped.
        If (Me.Items IsNot Nothing) AndAlso (Me._selItems IsNot Nothing AndAlso Me._selItems.Any() AndAlso String.IsNullOrWhiteSpace(Me.GetControlValue())) Then
            For Each selected As String In Me._selItems
                If Me.Items.FindByValue(selected) IsNot Nothing Then
                    Me.Items.FindByValue(selected).Selected = True
                End If
            Next
        End If
    End Sub


#End Region

End Class
