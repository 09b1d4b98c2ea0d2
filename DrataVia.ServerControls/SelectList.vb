''' <summary>
''' Provides a dual-list picker: items in the left box are available, items in the right box are
''' selected, and the two boxes transfer items between them. ConfigLists builds both boxes and a
''' hidden LinkButton once an ID exists, and SelectList_Load adds them as children. The item lists
''' of both boxes travel through control state, so they are rebuilt on each postback before the
''' public members read them. Code-side changes go through ListItems, SelectedValues and the
''' Add/Remove methods, most of which re-sort both boxes when Sorted is on. With AutoPostBack on, a
''' client transfer posts back through the hidden button, which raises SelectionChanged.
''' </summary>
Public Class SelectList
    Inherits System.Web.UI.WebControls.WebControl
    Implements System.Web.UI.INamingContainer

    Public LeftList As Telerik.Web.UI.RadListBox
    Public RightList As Telerik.Web.UI.RadListBox

    ''' <summary>
    ''' Hidden postback target: its Click is routed to SelectionChanged, and its Enabled flag is the
    ''' AutoPostBack setting.
    ''' </summary>
    Public ChangedEvent As System.Web.UI.WebControls.LinkButton

    Public Event SelectionChanged As EventHandler
    Private _Identifier As String
    Private _PanelsWidth As Integer?
    Private _PanelsHeight As Integer?

    ''' <summary>
    ''' Setting the ID is what creates the child lists, because ConfigLists does nothing while ID is
    ''' blank.
    ''' </summary>
    Public Overrides Property ID As String
        Get
            Return MyBase.ID
        End Get
        Set(ByVal value As String)
            MyBase.ID = value
            ConfigLists()
        End Set
    End Property

    ''' <summary>
    ''' Serializable so it can be written into control state; it holds the base state next to both
    ''' item snapshots.
    ''' </summary>
    <Serializable()>
    Private Class SelectListState
        Public Property State As Object
        Public Property LeftItems As IEnumerable(Of SelectListItem)
        Public Property RightItems As IEnumerable(Of SelectListItem)
    End Class

    <Serializable()>
    Private Class SelectListItem
        Public Property Name As String
        Public Property Value As String
        Public Sub New(ByVal itemName As String, ByVal itemValue As String)
            Me.Name = itemName
            Me.Value = itemValue
        End Sub
    End Class

    Protected Overrides Function SaveControlState() As Object
        ' Both boxes are flattened to name/value pairs, so their contents survive postback even
        ' with view state off.
        Return New SelectListState() With {.State = MyBase.SaveControlState(), .LeftItems = GetListItems(LeftList.Items), .RightItems = GetListItems(RightList.Items)}
    End Function

    ''' <summary>
    ''' Anything that is not a SelectListState is passed to the base class unchanged; otherwise each
    ''' box is data-bound again from its saved items.
    ''' </summary>
    Protected Overrides Sub LoadControlState(ByVal savedState As Object)
        Dim itemState As Object = savedState
        Dim selectState As SelectListState = TryCast(savedState, SelectListState)
        If (selectState IsNot Nothing) Then
            itemState = selectState.State
            LeftList.DataSource = selectState.LeftItems
            LeftList.DataTextField = "Name"
            LeftList.DataValueField = "Value"
            LeftList.DataBind()
            RightList.DataSource = selectState.RightItems
            RightList.DataTextField = "Name"
            RightList.DataValueField = "Value"
            RightList.DataBind()
        End If

        MyBase.LoadControlState(itemState)
    End Sub

    Private Function GetListItems(ByVal radListItems As IEnumerable(Of Telerik.Web.UI.RadListBoxItem)) As IEnumerable(Of SelectListItem)
        ' ToList takes a snapshot, so the saved state does not depend on the live item collection.
        Return radListItems.Select(Function(r) New SelectListItem(r.Text, r.Value)).ToList
    End Function

    ''' <summary>
    ''' Reads and writes ChangedEvent, so it can only be used after ConfigLists has run with a
    ''' non-blank ID.
    ''' </summary>
    Public Property AutoPostBack As Boolean
        Get
            Return ChangedEvent.Enabled
        End Get
        Set(value As Boolean)
            ChangedEvent.Enabled = value
            If value Then
                LoadPostBackScript()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read only when ConfigLists first builds the boxes; when null the boxes use percentage
    ''' widths.
    ''' </summary>
    Public Property PanelsWidth As Integer?
        Get
            Return _PanelsWidth
        End Get
        Set(value As Integer?)
            _PanelsWidth = value
        End Set
    End Property

    Public Property PanelsHeight As Integer?
        Get
            Return _PanelsHeight
        End Get
        Set(value As Integer?)
            _PanelsHeight = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to True when nothing has been stored in ViewState.
    ''' </summary>
    Public Property Sorted As Boolean
        Get
            Return If(Me.ViewState("Sorted") Is Nothing, True, CType(Me.ViewState("Sorted"), Boolean))
        End Get
        Set(value As Boolean)
            Me.ViewState.Add("Sorted", value)
        End Set
    End Property

    ''' <summary>
    ''' The getter reflects only the left box, while the setter applies to both.
    ''' </summary>
    Public Overrides Property Enabled As Boolean
        Get
            Return LeftList.Enabled
        End Get
        Set(value As Boolean)
            LeftList.Enabled = value
            RightList.Enabled = value
        End Set
    End Property

    Public Property AllowReorder As Boolean
        Get
            Return RightList.AllowReorder
        End Get
        Set(value As Boolean)
            RightList.AllowReorder = value
        End Set
    End Property

    Public Property ListItems As IEnumerable(Of System.Web.UI.WebControls.ListItem)
        Get
            ' Returns available items first and then selected ones, with no record of which box
            ' each came from.
            Dim items As List(Of System.Web.UI.WebControls.ListItem) = New List(Of System.Web.UI.WebControls.ListItem)()
            ConfigLists()
            items.AddRange((From i As Telerik.Web.UI.RadListBoxItem In LeftList.Items Select New System.Web.UI.WebControls.ListItem(i.Text, i.Value)))
            items.AddRange((From i As Telerik.Web.UI.RadListBoxItem In RightList.Items Select New System.Web.UI.WebControls.ListItem(i.Text, i.Value)))
            Return items
        End Get
        Set(ByVal value As IEnumerable(Of System.Web.UI.WebControls.ListItem))
            ' Every item is bound into the left box, so after this setter nothing is selected
            ' until SelectedValues is set.
            ConfigLists()
            LeftList.Items.Clear()
            RightList.Items.Clear()
            LeftList.DataTextField = "Text"
            LeftList.DataValueField = "Value"
            LeftList.DataSource = value
            LeftList.DataBind()
            SortLists()
        End Set
    End Property

    Public Property SelectedValues As IEnumerable(Of String)
        Get
            ConfigLists()
            Dim selectedList As List(Of String) = New List(Of String)()
            ' Selected items whose text is blank are left out of the result.
            selectedList.AddRange((From i As Telerik.Web.UI.RadListBoxItem In RightList.Items Where Not String.IsNullOrWhiteSpace(i.Text) Select i.Value))
            Return selectedList
        End Get
        Set(ByVal value As IEnumerable(Of String))
            ConfigLists()

            ' The right items are copied out first so the right box can be cleared before they go
            ' back to the left.
            Dim actives As List(Of Telerik.Web.UI.RadListBoxItem) = New List(Of Telerik.Web.UI.RadListBoxItem)()
            For Each i As Telerik.Web.UI.RadListBoxItem In RightList.Items
                actives.Add(i)
            Next

            RightList.Items.Clear()

            For Each r As Telerik.Web.UI.RadListBoxItem In actives
                LeftList.Items.Add(r)
            Next

            ' An empty or missing value leaves everything unselected and raises no event.
            If (value Is Nothing OrElse value.Count = 0) Then
                SortLists()
                Return
            End If

            ' Each value moves the first left item whose Value matches, ignoring case, and values
            ' that match nothing are skipped. Example: left {A,B}, right {C}; setting {"c","x"}
            ' returns C to the left, then moves it right again, and "x" is ignored.
            For Each selected As String In value
                Dim item As Telerik.Web.UI.RadListBoxItem = (From i As Telerik.Web.UI.RadListBoxItem In LeftList.Items Where i.Value.Equals(selected, StringComparison.InvariantCultureIgnoreCase) Select i).FirstOrDefault()
                If (item IsNot Nothing) Then
                    LeftList.Items.Remove(item)
                    RightList.Items.Add(item)
                End If
            Next

            SortLists()

            ' Raised with the string "SetValue" as sender, which lets handlers tell code changes
            ' apart from button postbacks.
            RaiseEvent SelectionChanged("SetValue", Nothing)

        End Set
    End Property

    Private Sub SelectList_Init(sender As Object, e As EventArgs) Handles Me.Init
        ' Registering for control state makes LoadControlState and SaveControlState run for this
        ' control.
        Me.Page.RegisterRequiresControlState(Me)
        ConfigLists()
    End Sub

    Public Sub AddItem(ByVal itemText As String, ByVal itemValue As String)
        If Not String.IsNullOrWhiteSpace(itemText) Then
            ' A match needs both value and text to agree, ignoring case; a blank text adds
            ' nothing.
            Dim FoundItem As Telerik.Web.UI.RadListBoxItem = (From i As Telerik.Web.UI.RadListBoxItem In LeftList.Items Where i.Value.Equals(itemValue, StringComparison.InvariantCultureIgnoreCase) AndAlso i.Text.Equals(itemText, StringComparison.InvariantCultureIgnoreCase) Select i).FirstOrDefault()
            If FoundItem Is Nothing Then
                FoundItem = (From i As Telerik.Web.UI.RadListBoxItem In RightList.Items Where i.Value.Equals(itemValue, StringComparison.InvariantCultureIgnoreCase) AndAlso i.Text.Equals(itemText, StringComparison.InvariantCultureIgnoreCase) Select i).FirstOrDefault()
                ' An existing selected item is moved back to available, and in that branch no
                ' re-sort happens.
                If FoundItem IsNot Nothing Then
                    LeftList.Items.Add(FoundItem)
                    RightList.Items.Remove(FoundItem)
                Else
                    LeftList.Items.Add(New Telerik.Web.UI.RadListBoxItem(itemText, itemValue))
                    SortLists()
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Works like AddItem in the other direction: it selects a matching available item, or adds a
    ''' new selected item if neither box has it.
    ''' </summary>
    Public Sub AddSelectedItem(ByVal itemText As String, ByVal itemValue As String)

        If Not String.IsNullOrWhiteSpace(itemText) Then
            Dim FoundItem As Telerik.Web.UI.RadListBoxItem = (From i As Telerik.Web.UI.RadListBoxItem In LeftList.Items Where i.Value.Equals(itemValue, StringComparison.InvariantCultureIgnoreCase) AndAlso i.Text.Equals(itemText, StringComparison.InvariantCultureIgnoreCase) Select i).FirstOrDefault()
            If FoundItem IsNot Nothing Then
                LeftList.Items.Remove(FoundItem)
                RightList.Items.Add(FoundItem)
            Else
                FoundItem = (From i As Telerik.Web.UI.RadListBoxItem In RightList.Items Where i.Value.Equals(itemValue, StringComparison.InvariantCultureIgnoreCase) AndAlso i.Text.Equals(itemText, StringComparison.InvariantCultureIgnoreCase) Select i).FirstOrDefault()
                If FoundItem Is Nothing Then
                    RightList.Items.Add(New Telerik.Web.UI.RadListBoxItem(itemText, itemValue))
                    SortLists()
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Matches on value only and removes just the first hit, looking in the left box before the
    ''' right; both boxes are re-sorted even when nothing is found.
    ''' </summary>
    Public Sub RemoveItem(ByVal itemvalue As String)
        Dim FoundItem As Telerik.Web.UI.RadListBoxItem = (From i As Telerik.Web.UI.RadListBoxItem In LeftList.Items Where i.Value.Equals(itemvalue, StringComparison.InvariantCultureIgnoreCase) Select i).FirstOrDefault()
        If FoundItem IsNot Nothing Then
            LeftList.Items.Remove(FoundItem)
        Else
            FoundItem = (From i As Telerik.Web.UI.RadListBoxItem In RightList.Items Where i.Value.Equals(itemvalue, StringComparison.InvariantCultureIgnoreCase) Select i).FirstOrDefault()
            If FoundItem IsNot Nothing Then
                RightList.Items.Remove(FoundItem)
            End If
        End If
        SortLists()
    End Sub

    Public Sub New()
        ' The base ID is still unset at this point, so this call builds nothing; the boxes appear
        ' when ID is assigned or at Init.
        ConfigLists()
        Me.EnableViewState = True
    End Sub

    Private Sub ConfigLists()
        If String.IsNullOrWhiteSpace(ID) = False Then
            ' This guard makes ConfigLists safe to call repeatedly, since the boxes and button are
            ' created only once.
            If LeftList Is Nothing Then
                LeftList = New Telerik.Web.UI.RadListBox()
                With LeftList
                    ' Child IDs come from the control ID: ID "Roles" gives "Roles_LEFTLST", and
                    ' the left box transfers into "Roles_RIGHTLST".
                    .ID = String.Format("{0}_LEFTLST", ID)
                    .RenderMode = Telerik.Web.UI.RenderMode.Lightweight
                    If PanelsWidth IsNot Nothing Then
                        .Width = System.Web.UI.WebControls.Unit.Pixel(PanelsWidth.Value)
                    Else
                        ' Default widths of 55% and 45% split the space; the left box is wider
                        ' because it also holds the 40px button area.
                        .Width = System.Web.UI.WebControls.Unit.Percentage(55)
                    End If
                    If PanelsHeight IsNot Nothing Then
                        .Height = System.Web.UI.WebControls.Unit.Pixel(PanelsHeight.Value)
                    Else
                        .Height = System.Web.UI.WebControls.Unit.Pixel(150)
                    End If
                    .AllowTransfer = True
                    .TransferToID = String.Format("{0}_RIGHTLST", ID)
                    .EnableDragAndDrop = True
                    .AllowReorder = False
                    .SelectionMode = Telerik.Web.UI.ListBoxSelectionMode.Multiple
                End With

                RightList = New Telerik.Web.UI.RadListBox()
                With RightList
                    .ID = String.Format("{0}_RIGHTLST", ID)
                    .RenderMode = Telerik.Web.UI.RenderMode.Lightweight

                    If PanelsWidth IsNot Nothing Then
                        .Width = System.Web.UI.WebControls.Unit.Pixel(PanelsWidth.Value)
                    Else
                        .Width = System.Web.UI.WebControls.Unit.Percentage(45)
                    End If

                    ' The right box copies the left box's height, so both are always the same
                    ' height.
                    .Height = LeftList.Height
                    .EnableDragAndDrop = True
                    .AllowReorder = AllowReorder
                    .SelectionMode = Telerik.Web.UI.ListBoxSelectionMode.Multiple

                End With

                LeftList.ButtonSettings.AreaWidth = System.Web.UI.WebControls.Unit.Pixel(40)
                ' Captions for the four transfer buttons are looked up by key.
                Dim lg As New LocalGlossary
                LeftList.Localization.AllToLeft = lg.GetText("removeall", Nothing)
                LeftList.Localization.AllToRight = lg.GetText("addall", Nothing)
                LeftList.Localization.ToLeft = lg.GetText("remove", Nothing)
                LeftList.Localization.ToRight = lg.GetText("add", Nothing)

                ' The button's ID follows the same pattern, e.g. "Roles_CHANGED".
                ChangedEvent = New System.Web.UI.WebControls.LinkButton() With {.ID = String.Format("{0}_CHANGED", ID), .Text = "UPDATE"}
                AddHandler ChangedEvent.Click, AddressOf ControlChange
            End If
        End If
    End Sub

    Private Sub SelectList_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' When Width is set, a wrapper inline-block div of that width encloses the two boxes.
        If Me.Width.IsEmpty = False Then
            Me.Controls.Add(New System.Web.UI.LiteralControl(String.Format("<div style=""width:{0};display:inline-block;"">", Me.Width.ToString())))
        End If

        Me.Controls.Add(Me.LeftList)
        Me.Controls.Add(Me.RightList)
        If Me.Width.IsEmpty = False Then
            Me.Controls.Add(New System.Web.UI.LiteralControl("</div>"))
        End If

        ' The button is rendered so it can be a postback target, but it sits inside a div that
        ' hides it.
        Me.Controls.Add(New System.Web.UI.LiteralControl("<div style=""visibility:hidden;display:none;"">"))
        Me.Controls.Add(Me.ChangedEvent)
        Me.Controls.Add(New System.Web.UI.LiteralControl("</div>"))
        ' Done again on Load because script registration applies to each request.
        If (AutoPostBack) Then
            LoadPostBackScript()
        End If
    End Sub


    Private Sub SortLists()
        ' Sorted only controls whether the order is changed; when it is off, items stay in
        ' insertion order.
        If (Sorted) Then
            LeftList.Sort = Telerik.Web.UI.RadListBoxSort.Ascending
            LeftList.SortItems()
            RightList.Sort = Telerik.Web.UI.RadListBoxSort.Ascending
            RightList.SortItems()
        End If
    End Sub

    Private Sub ControlChange(sender As Object, args As EventArgs)
        RaiseEvent SelectionChanged(sender, args)
    End Sub

    Private Sub LoadPostBackScript()
        ' A transfer in either box calls the script function, whose name includes the ClientID so
        ' that several instances on one page do not collide.
        LeftList.OnClientTransferred = String.Format("UpdateSelected_{0}", Me.ClientID())
        RightList.OnClientTransferred = String.Format("UpdateSelected_{0}", Me.ClientID())
        ' The script key also uses the ClientID, so each instance registers its function only
        ' once.
        System.Web.UI.ScriptManager.RegisterClientScriptBlock(Me, GetType(String), String.Format("{0}_Script", Me.ClientID), GetPostbackFunction(), True)
    End Sub

    ''' <summary>
    ''' Builds a small client function that posts back as if the hidden button had been clicked,
    ''' which raises the Click that ControlChange handles.
    ''' </summary>
    Private Function GetPostbackFunction() As String
        Dim postbackScript As New System.Text.StringBuilder
        postbackScript.AppendLine(String.Format("function UpdateSelected_{0}(sender, e){{", Me.ClientID()))
        postbackScript.AppendFormat("__doPostBack('{0}','');", ChangedEvent.UniqueID())
        postbackScript.AppendLine("}")
        Return postbackScript.ToString()
    End Function
End Class
