' Supplies the menu items of one alias as hierarchical data for data-bound controls. Items come
' from ObjectList.GetMenuObjects for the current culture and the admin flag. An item's place in
' the tree is encoded in its Hierarchy string, three characters per level, so "001002" is a child
' of "001". A view's Select returns either the top level or the direct children of its view path,
' and each node finds its children, parent and descendants by scanning the full item list it was
' built with. Nodes reached by navigating are shared through a per-request cache keyed by alias
' and item Id.
Imports System.Web.UI
Imports System.ComponentModel
Imports DrataVia.Menu
Imports DrataVia.Objects
Imports DrataVia.Menu.Render
Imports DrataVia.Monitoring

Public Class MenuDataSource
    Inherits HierarchicalDataSourceControl

#Region " Properties "
    Private _MenuAlias As String
    ''' <summary>
    ''' Passed through to GetMenuObjects together with the alias.
    ''' </summary>
    Private _AdminView As Boolean = False

    Public Property MenuAlias() As String
        Get
            Return _MenuAlias
        End Get
        Set(ByVal value As String)
            _MenuAlias = value
        End Set
    End Property

    Public Property AdminView() As Boolean
        Get
            Return _AdminView
        End Get
        Set(ByVal value As Boolean)
            _AdminView = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Restores from the array written by SaveViewState: index 0 is the base state, 1 the alias and
    ''' 2 the admin flag. Both methods must agree on this layout.
    ''' </summary>
    Protected Overrides Sub LoadViewState(ByVal savedState As Object)

        Dim d() As Object = savedState
        Me._AdminView = d(2)
        Me._MenuAlias = d(1)
        MyBase.LoadViewState(d(0))

    End Sub

    Protected Overrides Function SaveViewState() As Object

        Return New Object() {MyBase.SaveViewState(), _MenuAlias, _AdminView}

    End Function

    ''' <summary>
    ''' Views cached per control instance by view path, with a blank path stored under "ROOTITEM".
    ''' </summary>
    Dim _View As System.Collections.Generic.Dictionary(Of String, MenuDataSourceView)
    Protected Overrides Function GetHierarchicalView(ByVal viewPath As String) As System.Web.UI.HierarchicalDataSourceView

        ' Without an alias, an empty view is returned and nothing is cached or logged; its Select
        ' yields no items.
        If String.IsNullOrEmpty(_MenuAlias) Then Return New MenuDataSourceView(String.Empty, String.Empty, False)

        Dim RetVal As MenuDataSourceView = Nothing
        ' The start and end events bracket only the view lookup; the items are loaded later, when
        ' Select runs.
        DrataVia.Monitoring.Events.Raise(EventTypes.PerformanceMonitor, "MenuDataSource", "Start MenuDataSource reading for " & MenuAlias, EventCodes.General, Nothing)

        'return saved view with the menudatasource

        If _View Is Nothing Then _View = New System.Collections.Generic.Dictionary(Of String, MenuDataSourceView)

        Dim viewpathkey As String = viewPath
        If String.IsNullOrWhiteSpace(viewpathkey) Then viewpathkey = "ROOTITEM"
        If _View.ContainsKey(viewpathkey) Then
            RetVal = _View(viewpathkey)
        Else
            ' The cached view keeps the alias and admin flag it was built with.
            RetVal = New MenuDataSourceView(_MenuAlias, viewPath, _AdminView)
            _View.Add(viewpathkey, RetVal)
        End If

        DrataVia.Monitoring.Events.Raise(EventTypes.PerformanceMonitor, "MenuDataSource", "End MenuDataSource reading for " & MenuAlias, EventCodes.General, Nothing)
        Return RetVal
    End Function

    Private Class MenuDataSourceView
        Inherits HierarchicalDataSourceView

        Private _MenuAlias As String
        Private _ViewPath As String
        Private _AdminView As Boolean
        Public Sub New(ByVal MenuAlias As String, ByVal ViewPath As String, ByVal AdminView As Boolean)
            _MenuAlias = MenuAlias
            _ViewPath = ViewPath
            _AdminView = AdminView
        End Sub

        ''' <summary>
        ''' Loads the whole menu on each call and keeps the full list, because every node created
        ''' here needs it to find its relatives.
        ''' </summary>
        Public Overrides Function [Select]() As System.Web.UI.IHierarchicalEnumerable

            Dim _MenuItems As IEnumerable(Of MenuItem)

            If String.IsNullOrWhiteSpace(_MenuAlias) Then
                _MenuItems = New List(Of MenuItem)
            Else
                _MenuItems = ObjectList.GetMenuObjects(_MenuAlias, DrataVia.Library.Settings.CurrentCulture, _AdminView)
            End If

            Dim m As MenuItem
            Dim ldmc As New MenuHierarchicalEnumerable

            For Each m In _MenuItems

                ' With no path, only top-level items are taken. Int of Length / 3 is 1 for
                ' lengths 3 to 5, e.g. "001" gives 1. With a path, only its direct children are
                ' taken: "001" takes "001002" but not "001002003".
                If String.IsNullOrWhiteSpace(_ViewPath) And Int(m.Hierarchy.Length / 3) = 1 Then
                    ldmc.Add(New MenuHierarchyData(m, _MenuItems, _MenuAlias))
                ElseIf Not String.IsNullOrWhiteSpace(_ViewPath) And m.Hierarchy.StartsWith(_ViewPath) AndAlso m.Hierarchy <> _ViewPath AndAlso m.Hierarchy.Length = _ViewPath.Length + 3 Then
                    ldmc.Add(New MenuHierarchyData(m, _MenuItems, _MenuAlias))
                End If

            Next

            Return ldmc

        End Function

        Private Class MenuHierarchicalEnumerable
            Inherits System.Collections.ArrayList
            Implements System.Web.UI.IHierarchicalEnumerable

            Public Overridable Function GetHierarchyData(ByVal enumeratedItem As Object) As System.Web.UI.IHierarchyData Implements System.Web.UI.IHierarchicalEnumerable.GetHierarchyData
                Return enumeratedItem
            End Function

        End Class

        <Serializable()> _
        Private Class MenuHierarchyData
            Implements IHierarchyData

            Private _menuitems As IEnumerable(Of MenuItem)
            Private _currentitem As MenuItem
            Private _MenuAlias As String

            ''' <summary>
            ''' Per-request store in HttpContext.Items under the alias plus ".AddedItems", so all
            ''' nodes of one alias share it during a request and it ends with the request. The
            ''' getter creates the dictionary on first use.
            ''' </summary>
            Private Property AddedItems() As Dictionary(Of Integer, MenuHierarchyData)
                Get
                    If (System.Web.HttpContext.Current.Items(_MenuAlias & ".AddedItems") Is Nothing) Then
                        Dim l As New Dictionary(Of Integer, MenuHierarchyData)
                        System.Web.HttpContext.Current.Items.Add(_MenuAlias & ".AddedItems", l)
                    End If
                    Return System.Web.HttpContext.Current.Items(_MenuAlias & ".AddedItems")
                End Get
                Set(ByVal value As Dictionary(Of Integer, MenuHierarchyData))
                    If (System.Web.HttpContext.Current.Items(_MenuAlias & ".AddedItems") Is Nothing) Then
                        Dim l As New Dictionary(Of Integer, MenuHierarchyData)
                        System.Web.HttpContext.Current.Items.Add(_MenuAlias & ".AddedItems", l)
                    End If
                    System.Web.HttpContext.Current.Items(_MenuAlias & ".AddedItems") = value
                End Set
            End Property

            ''' <summary>
            ''' Returns the node for an item Id and creates it only once per request, so repeated
            ''' GetChildren or GetParent calls hand back the same instances. Nodes made in Select
            ''' are not stored here, so a top-level node reached through GetParent is a different
            ''' instance from the one Select returned.
            ''' </summary>
            Private Function GetMenuHierarchyData(ByVal MenuItem As MenuItem, ByVal MenuItems As IEnumerable(Of MenuItem)) As MenuHierarchyData
                If Not Me.AddedItems.ContainsKey(MenuItem.Id) Then AddedItems.Add(MenuItem.Id, New MenuHierarchyData(MenuItem, MenuItems, _MenuAlias))
                Return Me.AddedItems.Item(MenuItem.Id)
            End Function

            Public Sub New(ByVal MenuItem As MenuItem, ByVal MenuItems As IEnumerable(Of MenuItem), ByVal MenuAlias As String)
                _currentitem = MenuItem
                _menuitems = MenuItems
                _MenuAlias = MenuAlias
            End Sub

            Public Overrides Function ToString() As String
                ' Text built from id, name and URL, such as <ID="5" NAME="Home" URL="/">.
                Return String.Format("<ID=""{0}"" NAME=""{1}"" URL=""{2}"">", _currentitem.Id, _currentitem.Name, _currentitem.Url)
            End Function

            Public Overridable ReadOnly Property Type As String Implements System.Web.UI.IHierarchyData.Type
                Get
                    Return GetType(MenuItem).ToString()
                End Get
            End Property

            ''' <summary>
            ''' Returns direct children only: a child's Hierarchy must start with this node's value
            ''' and be exactly three characters longer. For "001", "001004" is taken, but
            ''' "001004001" and "002004" are not.
            ''' </summary>
            Public Overridable Function GetChildren() As System.Web.UI.IHierarchicalEnumerable Implements System.Web.UI.IHierarchyData.GetChildren
                Dim ldmc As New MenuHierarchicalEnumerable
                Dim m As MenuItem
                For Each m In _menuitems
                    If m.Hierarchy.StartsWith(_currentitem.Hierarchy) And m.Hierarchy <> _currentitem.Hierarchy And m.Hierarchy.Length = _currentitem.Hierarchy.Length + 3 Then
                        ldmc.Add(GetMenuHierarchyData(m, _menuitems))
                    End If
                Next
                Return ldmc
            End Function

            ''' <summary>
            ''' Items with a Hierarchy of length 3 to 5 are top-level and have no parent. Otherwise
            ''' the last three characters are dropped and the item with exactly that Hierarchy is
            ''' looked up, so "001002003" finds "001002". If no such item exists, Nothing is
            ''' returned.
            ''' </summary>
            Public Overridable Function GetParent() As System.Web.UI.IHierarchyData Implements System.Web.UI.IHierarchyData.GetParent
                If Int(_currentitem.Hierarchy.Length / 3) = 1 Then Return Nothing
                Dim m As MenuItem
                For Each m In _menuitems
                    If m.Hierarchy = _currentitem.Hierarchy.Substring(0, _currentitem.Hierarchy.Length - 3) And m.Hierarchy <> _currentitem.Hierarchy Then
                        Return GetMenuHierarchyData(m, _menuitems)
                    End If
                Next
                Return Nothing
            End Function

            Public ReadOnly Property Item() As Object Implements System.Web.UI.IHierarchyData.Item
                Get
                    Return _currentitem
                End Get
            End Property

            Public ReadOnly Property Id As String
                Get
                    Return _currentitem.Id
                End Get
            End Property

            Public ReadOnly Property Image As String
                Get
                    Return _currentitem.Image
                End Get
            End Property

            ''' <summary>
            ''' The display text falls back from the name to the image, then to the status-bar text,
            ''' then to "Item " plus the Id, such as "Item 12" when all three are blank.
            ''' </summary>
            Public ReadOnly Property Text As String
                Get
                    If Not String.IsNullOrWhiteSpace(_currentitem.Name) Then Return _currentitem.Name
                    If Not String.IsNullOrWhiteSpace(_currentitem.Image) Then Return _currentitem.Image
                    If Not String.IsNullOrWhiteSpace(_currentitem.Statusbar) Then Return _currentitem.Statusbar
                    Return "Item " & _currentitem.Id
                End Get
            End Property

            Public ReadOnly Property Tooltip As String
                Get
                    Return _currentitem.Statusbar
                End Get
            End Property

            Public ReadOnly Property Target As String
                Get
                    Return _currentitem.Target
                End Get
            End Property

            Public ReadOnly Property Url As String
                Get
                    Return _currentitem.Url
                End Get
            End Property

            ''' <summary>
            ''' The Hierarchy code doubles as the node path, and it is the value a view path is
            ''' matched against in Select.
            ''' </summary>
            Public ReadOnly Property Path As String Implements System.Web.UI.IHierarchyData.Path
                Get
                    Return _currentitem.Hierarchy
                End Get
            End Property

            ''' <summary>
            ''' True when any other item, judged by Id, has a Hierarchy that starts with this one.
            ''' So a grandchild such as "001002003" counts for "001" even when there is no "001002".
            ''' </summary>
            Public ReadOnly Property HasChildren As Boolean Implements System.Web.UI.IHierarchyData.HasChildren
                Get
                    Dim m As MenuItem
                    For Each m In _menuitems
                        If m.Hierarchy.StartsWith(_currentitem.Hierarchy) And m.Id <> _currentitem.Id Then Return True
                    Next
                    Return False
                End Get
            End Property

        End Class

    End Class

End Class
