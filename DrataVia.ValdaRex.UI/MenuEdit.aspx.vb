' Drives an admin page that edits one menu's settings (alias, editor and reader groups, languages)
' and then its items, which are shown in a Telerik RadTreeView. The page keeps its state in
' ViewState: PortalID, MenuId, CurrentItem and CurrentMenu. Setting MenuId or CurrentItem at once
' reloads the matching form from the stored record, so those setters also act as loaders. Each
' tree node's Value holds "id;hierarchy", where the hierarchy is a chain of three-digit position
' segments. Adding, deleting and drag-and-drop all recompute these strings and save them with
' MenuItem.Update. Saving the settings either creates the menu and opens the items tab, or updates
' it and runs a client script.
Imports System.Web.UI
Imports Telerik.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.Objects
Imports WFM = DrataVia.ValdaRex.Management
Imports WFC = DrataVia.ValdaRex.Controls
Imports WFPE = DrataVia.ValdaRex.PortalCore

Public Class MenuEdit
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Kept in ViewState, so the Menu object has to be serializable. BindMenuTree and CreateItem
    ''' read it for the alias and the parent menu. It stays Nothing until RestoreValues or
    ''' CreateMenu assigns it.
    ''' </summary>
    Private Property CurrentMenu As DrataVia.Objects.Menu
        Get
            Return ViewState("CurrentMenu")
        End Get
        Set(value As DrataVia.Objects.Menu)
            ViewState.Add("CurrentMenu", value)
        End Set
    End Property

    ''' <summary>
    ''' Returns 0 when no portal has been set. The setter also loads the portal, shows its name and
    ''' stores its folder as PortalPath.
    ''' </summary>
    Private Property PortalID As Integer
        Get
            If ViewState("PortalID") Is Nothing Then
                Return 0
            End If
            Return ViewState("PortalID")
        End Get
        Set(value As Integer)
            ViewState.Add("PortalID", value)
            ' Reads PortalID through the getter, which already returns the value stored on the
            ' previous line.
            Dim portal As DrataVia.ValdaRex.ValueObjects.Portal = DrataVia.ValdaRex.Management.Portal.GetInfo(PortalID)
            lblportal.Text = portal.Name
            ViewState.Add("PortalPath", portal.Folder)
        End Set
    End Property

    ''' <summary>
    ''' A value of 0 marks a menu that doesn't exist yet, and btnok_Click then chooses CreateMenu.
    ''' The setter calls RestoreValues, so any assignment reloads the settings form. CreateMenu
    ''' writes the ViewState key directly to avoid that reload.
    ''' </summary>
    Private Property MenuId As Integer
        Get
            If ViewState("MenuId") Is Nothing Then
                ' esta inllamando de nivel superior
                Return 0
            End If
            Return ViewState("MenuId")
        End Get
        Set(value As Integer)
            ViewState.Add("MenuId", value)
            RestoreValues()
        End Set
    End Property

    ''' <summary>
    ''' A value of 0 means no item is being edited, and btnokitem_Click then does nothing. The
    ''' setter calls RestoreItem, so assigning an id fills the item panel.
    ''' </summary>
    Private Property CurrentItem As Integer
        Get
            If ViewState("CurrentItem") Is Nothing Then
                Return 0
            Else
                Return ViewState("CurrentItem")
            End If
        End Get
        Set(value As Integer)
            ViewState.Add("CurrentItem", value)
            RestoreItem()
        End Set
    End Property

    ''' <summary>
    ''' Called only on the first request, from Page_Load. It also calls TrataRegionItem, which adds
    ''' the target options and the tree's context menu.
    ''' </summary>
    Private Sub TrataRegionalization()
        lblportaltit.Text = DrataVia.Globalization.Glossary.GetText("portal")
        lblalias.Text = DrataVia.Globalization.Glossary.GetText("msgalias")
        lbleditors.Text = DrataVia.Globalization.Glossary.GetText("groupsedit")
        lblreaders.Text = DrataVia.Globalization.Glossary.GetText("groupsaccess")
        lbllanguages.Text = DrataVia.ValdaRex.Management.MngGlossary.GetText("languages")
        reqalias.ErrorMessage = DrataVia.Globalization.Glossary.GetText("required")
        vlalias.ErrorMessage = DrataVia.ValdaRex.Management.MngGlossary.GetText("errformat")
        btnok.Text = DrataVia.Globalization.Glossary.GetText("ok")
        btncancel.Value = DrataVia.Globalization.Glossary.GetText("cancel")
        ' The cancel button is handled in the browser by CancelEdit() and doesn't post back.
        btncancel.Attributes.Add("onclick", "CancelEdit();")
        ' Tab 0 holds the menu settings and tab 1 holds the item tree. Tab 1 is switched on only
        ' once a menu exists.
        menutab.Tabs(0).Text = DrataVia.Globalization.Glossary.GetText("configuration")
        menutab.Tabs(1).Text = DrataVia.Globalization.Glossary.GetText("items")

        TrataRegionItem()
    End Sub

    ''' <summary>
    ''' Loads the menu for MenuId and fills the fields if it's found. The items tab is enabled and
    ''' selected, and CurrentMenu is assigned, even when the lookup returns Nothing. The data source
    ''' alias is set only for a found menu.
    ''' </summary>
    Private Sub RestoreValues()
        Dim menu As DrataVia.Objects.Menu = DrataVia.Menu.Management.MenuConfig.GetInfo(MenuId)
        If menu IsNot Nothing Then
            With menu
                txtalias.Text = .MenuAlias
                lsteditors.SelectedValues = .Editors
                lstreaders.SelectedValues = .Readers
                txtlanguages.Text = .Languages
            End With
        End If
        menutab.Tabs(1).Enabled = True
        ' The tab strip and the page view are given the same index, so the selected tab and the
        ' visible page stay in step.
        menutab.SelectedIndex = 1
        menupages.SelectedIndex = 1
        CurrentMenu = menu
        If menu IsNot Nothing Then DSMenuItems.MenuAlias = menu.MenuAlias
    End Sub

    ''' <summary>
    ''' Registers ClientContextClicked, which TrataRegionItem binds to the tree's client
    ''' context-menu event. For the DELETE entry it asks for confirmation using the node's text, and
    ''' calling set_cancel stops the postback. Page_Load calls this on every request, not only the
    ''' first.
    ''' </summary>
    Private Sub AddScripts()
        Dim script As String = "function ClientContextClicked(sender, args){" & vbCrLf
        ' The glossary text is joined inside a double-quoted JavaScript string, and the node text
        ' is added in the browser.
        script &= "if(args.get_menuItem().get_value()=='DELETE'){" & vbCrLf & "    if(!confirm( """ & WFM.MngGlossary.GetText("msgsure") & " "" + args.get_node().get_text() + ""?"")) args.set_cancel(true);}}"
        Page.ClientScript.RegisterClientScriptBlock(Page.GetType(), "ConfDelete", script, True)
    End Sub

#Region "Menu item property edition"

    ''' <summary>
    ''' Builds the item-editing labels, the link-target options and the right-click menu for the
    ''' tree.
    ''' </summary>
    Private Sub TrataRegionItem()
        lbltitle.Text = DrataVia.Globalization.Glossary.GetText("title")
        lblimage.Text = DrataVia.Globalization.Glossary.GetText("image")
        lbldescription.Text = WFM.MngGlossary.GetText("itemstyle")
        lblopen.Text = WFM.MngGlossary.GetText("opentype")
        lblitreaders.Text = DrataVia.Globalization.Glossary.GetText("groupsaccess")
        lblurl.Text = WFM.MngGlossary.GetText("url")
        lbllanguage.Text = DrataVia.Globalization.Glossary.GetText("strculture")
        lbllocal.Text = DrataVia.Globalization.Glossary.GetText("localonly")
        lblnamekey.Text = WFM.MngGlossary.GetText("namekey")
        btnokitem.Text = DrataVia.Globalization.Glossary.GetText("ok")
        btncancelitem.Text = DrataVia.Globalization.Glossary.GetText("cancel")
        ' The option values are HTML window target names, and btnokitem_Click stores the chosen
        ' one as item.Target.
        cmbopen.Items.Add(New ListItem(DrataVia.Globalization.Glossary.GetText("winself"), "_self"))
        cmbopen.Items.Add(New ListItem(DrataVia.Globalization.Glossary.GetText("winblank"), "_blank"))
        cmbopen.Items.Add(New ListItem(DrataVia.Globalization.Glossary.GetText("winparent"), "_parent"))
        cmbopen.Items.Add(New ListItem(DrataVia.Globalization.Glossary.GetText("winroot"), "_top"))
        lblroot.Text = DrataVia.ValdaRex.Management.MngGlossary.GetText("addroot")
        ' The Value strings EDIT, ADDCHILD and DELETE are the keys matched in
        ' menutree_ContextMenuItemClick and in the client script. PostBack = True makes a click
        ' raise the server event.
        Dim menuitemctx As New RadTreeViewContextMenu
        Dim mnuEdit As New RadMenuItem
        mnuEdit.PostBack = True
        mnuEdit.ImageUrl = "~/WFResources/Content/TreeView/edit.gif"
        mnuEdit.Value = "EDIT"
        ' Formatting with an empty argument and then trimming drops the placeholder, so a text
        ' such as "Edit {0}" becomes "Edit".
        mnuEdit.Text = String.Format(DrataVia.Globalization.Glossary.GetText("edit"), "").Trim
        Dim mnuAddChild As New RadMenuItem
        mnuAddChild.PostBack = True
        mnuAddChild.Value = "ADDCHILD"
        mnuAddChild.ImageUrl = "~/WFResources/Content/TreeView/addchild.gif"
        mnuAddChild.Text = DrataVia.ValdaRex.Management.MngGlossary.GetText("addchild")
        Dim mnuDel As New RadMenuItem
        mnuDel.PostBack = True
        mnuDel.Value = "DELETE"
        mnuDel.Text = String.Format(DrataVia.Globalization.Glossary.GetText("delete"), "").Trim
        mnuDel.ImageUrl = "~/WFResources/Content/TreeView/delete.gif"
        menuitemctx.Items.Add(mnuEdit)
        menuitemctx.Items.Add(mnuAddChild)
        menuitemctx.Items.Add(mnuDel)
        ' This ID has to match the ContextMenuID that menutree_NodeDataBound gives each node.
        menuitemctx.ID = "CTXMENU"
        menuitemctx.Width = 110
        menutree.OnClientContextMenuItemClicking = "ClientContextClicked"
        menutree.ContextMenus.Add(menuitemctx)
        ' Uploaded item images go under the content root, in the Menus/ folder.
        ItemImage.DestinationPath = WFM.Settings.AppSettings.Paths.RootContent & "Menus/"
    End Sub

#End Region

#Region "Menu item treeview edition"

    ''' <summary>
    ''' Deletes depth-first: each child's record goes before its parent's, and the id is taken from
    ''' the first part of the node Value. A system item makes it throw. The catch logs the error,
    ''' shows an alert and sets the ByRef flag, and every level of the recursion then exits. Records
    ''' already deleted stay deleted.
    ''' </summary>
    Private Sub DeleteTreeNode(ByVal TreeNode As RadTreeNode, ByRef DeleteError As Boolean)
        Try
            Dim item As DrataVia.Objects.MenuItem = DrataVia.Menu.Management.MenuItem.GetInfo(CInt(TreeNode.Value.Split(";")(0)))
            If item.SystemMenu = True Then
                Throw New Exception("Action not permitted. User tryed to delete a system menu item!")
            End If
            ' Only database records are deleted here, not tree nodes, so the child indexes stay
            ' valid during the loop.
            For j As Short = 0 To TreeNode.Nodes.Count - 1
                DeleteTreeNode(TreeNode.Nodes(j), DeleteError)
                If DeleteError Then Exit Sub
            Next
            DrataVia.Menu.Management.MenuItem.Delete(item.Id)
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "MenuConfig", ex.ToString, DrataVia.Monitoring.EventCodes.TraceError)
            ScriptManager.RegisterStartupScript(Page, Page.GetType, "ErrorMsg", "alert('" & DrataVia.Globalization.Glossary.GetText("errdelete") & "')", True)
            DeleteError = True
        End Try
    End Sub

    ''' <summary>
    ''' Rebinds the data source and the tree for CurrentMenu's alias, which must not be Nothing.
    ''' When an "id;hierarchy" value is given and found, every ancestor of that node is expanded and
    ''' the node is selected.
    ''' </summary>
    Private Sub BindMenuTree(Optional ByVal SelectedValue As String = "")
        DSMenuItems.MenuAlias = CurrentMenu.MenuAlias
        DSMenuItems.DataBind()
        menutree.DataBind()
        If SelectedValue <> "" Then
            Dim selectednode As RadTreeNode = menutree.FindNodeByValue(SelectedValue)
            If selectednode IsNot Nothing Then
                ' TryCast gives Nothing once the parent is no longer a RadTreeNode, and that ends
                ' the walk upward.
                Dim parent As Telerik.Web.UI.RadTreeNode = TryCast(selectednode.Parent, Telerik.Web.UI.RadTreeNode)
                While (parent IsNot Nothing)
                    parent.Expanded = True
                    parent = TryCast(parent.Parent, Telerik.Web.UI.RadTreeNode)
                End While
                selectednode.Selected = True
            End If
        End If

    End Sub

    Protected Sub btnaddroot_Click(sender As Object, e As ImageClickEventArgs) Handles btnaddroot.Click
        ' A new root takes the next position at the end. With four roots, hier is 5 and the new
        ' hierarchy is "005".
        Dim hier As Integer = menutree.Nodes.Count + 1
        CreateItem(hier.ToString("000"))
    End Sub

#End Region

#Region "Menu item edit"

    ''' <summary>
    ''' Clears the panel, then loads the item when CurrentItem isn't 0. The icon radio is set from
    ''' which of Image and Icon are not Nothing. If both are set, both radios get checked.
    ''' </summary>
    Private Sub RestoreItem()
        ClearItemInfo()
        Readers.Initialize()
        If CurrentItem <> 0 Then
            Dim item As DrataVia.Objects.MenuItem = DrataVia.Menu.Management.MenuItem.GetInfo(CurrentItem)
            ItemImage.ImageName = item.Image
            iconinput.Text = item.Icon
            txtlanguage.Text = item.Language
            chklocal.Checked = item.LocalOnly
            txttitle.Text = item.Name
            txtnamekey.Text = item.NameKey
            Readers.SelectedValues = item.Readers
            txtdescription.Text = item.CSSClass
            ' The stored target is selected only if it matches one of the four options. Otherwise
            ' the selection stays cleared.
            If cmbopen.Items.FindByValue(item.Target) IsNot Nothing Then
                cmbopen.ClearSelection()
                cmbopen.Items.FindByValue(item.Target).Selected = True
            End If
            ItemURL.PageURL = item.Url
            If item.Image IsNot Nothing Then
                customicon.Checked = True
            End If
            If item.Icon IsNot Nothing Then
                patternicon.Checked = True
            End If
            item = Nothing
        End If
    End Sub

    Private Sub ClearItemInfo()
        ItemImage.ImageName = ""
        txtlanguage.Text = ""
        chklocal.Checked = False
        txttitle.Text = ""
        txtnamekey.Text = ""
        Readers.SelectedValues = ""
        txtdescription.Text = ""
        cmbopen.ClearSelection()
        ItemURL.PageURL = ""
        simplesmenuitem.Checked = False
        patternicon.Checked = False
        customicon.Checked = False
    End Sub

    Protected Sub btncancelitem_Click(sender As Object, e As EventArgs) Handles btncancelitem.Click
        ItemEdit.Visible = False
    End Sub

    ''' <summary>
    ''' Reloads the item from storage and copies the form onto it. The three icon radios are tested
    ''' in order, so a later checked one overrides an earlier one. For example, with patternicon
    ''' checked, Icon takes iconinput's text and Image becomes Nothing. With none checked, Image
    ''' takes ImageName and Icon keeps its stored value. Any failure is logged and shown as an
    ''' alert, and the panel then stays open.
    ''' </summary>
    Protected Sub btnokitem_Click(sender As Object, e As EventArgs) Handles btnokitem.Click
        Try
            If CurrentItem = 0 Then Exit Sub
            Dim item As DrataVia.Objects.MenuItem = DrataVia.Menu.Management.MenuItem.GetInfo(CurrentItem)
            With item
                .Image = ItemImage.ImageName
                .Language = txtlanguage.Text
                .LocalOnly = chklocal.Checked
                .Name = txttitle.Text
                .NameKey = txtnamekey.Text
                .Readers = Readers.SelectedValues
                .CSSClass = txtdescription.Text
                .Target = cmbopen.SelectedValue
                ' The chosen page URL is passed through Settings.ClearSiteUrl together with the
                ' request's site URL before it is stored.
                .Url = WFM.Settings.ClearSiteUrl(ItemURL.PageURL, WFM.Settings.Request.SiteURL)
                If simplesmenuitem.Checked Then
                    .Image = Nothing
                    .Icon = Nothing
                End If
                If patternicon.Checked Then
                    .Icon = iconinput.Text
                    .Image = Nothing
                End If
                If customicon.Checked Then
                    .Image = ItemImage.ImageName
                    .Icon = Nothing
                End If
            End With
            DrataVia.Menu.Management.MenuItem.Update(item)
            ' Rebinding with the saved id and hierarchy reselects the item and expands its
            ' ancestors.
            BindMenuTree(item.Id & ";" & item.Hierarchy)
            ItemEdit.Visible = False
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "MenuConfig", ex.ToString, DrataVia.Monitoring.EventCodes.TraceError)
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & String.Format(DrataVia.Globalization.Glossary.GetText("errupdatem"), DrataVia.Globalization.Glossary.GetText("item").ToLower) & "');", True)
        End Try
    End Sub

#End Region

#Region "Menus tree events"

    ' se genera al apretar cada uno de los ítems del menú de botón derecho
    Private Sub menutree_ContextMenuItemClick(sender As Object, e As RadTreeViewContextMenuEventArgs) Handles menutree.ContextMenuItemClick
        ' Node values have the form "id;hierarchy", as set in menutree_NodeDataBound.
        Dim Action As String = e.MenuItem.Value
        Dim item As RadTreeNode = e.Node
        Dim ItemId As Integer = item.Value.Split(";")(0)
        Dim Hier As String = item.Value.Split(";")(1)

        Select Case Action
            Case "EDIT"
                ItemEdit.Visible = True
                ' The panel is shown first, and the CurrentItem setter then fills it through
                ' RestoreItem.
                CurrentItem = ItemId
            Case "DELETE"
                Dim DeleteError As Boolean
                ' If every record was deleted, RemoveMenuNode takes the node out and renumbers its
                ' siblings in storage, and then the tree is rebuilt from the data source.
                DeleteTreeNode(item, DeleteError)
                If DeleteError Then Exit Sub
                RemoveMenuNode(item)
                BindMenuTree()
            Case "ADDCHILD"
                ' The child is added after the existing children. A node "002" with three children
                ' gives "002004".
                Dim childIndex As Integer = item.Nodes.Count + 1
                CreateItem(Hier & childIndex.ToString("000"))
        End Select
    End Sub

    ''todos los que se generan en el menu
    Private Sub menutree_NodeDataBound(sender As Object, e As RadTreeNodeEventArgs) Handles menutree.NodeDataBound
        ' Every bound node gets the shared context menu and a Value in "id;hierarchy" form, which
        ' the rest of the page splits on ";".
        e.Node.ContextMenuID = "CTXMENU"
        Dim info As DrataVia.Objects.MenuItem = e.Node.DataItem
        e.Node.Value = info.Id & ";" & info.Hierarchy
    End Sub

    ''' <summary>
    ''' Creates an item with default fields under CurrentMenu at the given hierarchy. The Id is read
    ''' back after MenuItem.Add. Assigning CurrentItem loads the new item into the panel, the tree
    ''' is rebound with it selected, and the panel is shown.
    ''' </summary>
    Private Sub CreateItem(Hierarchy As String)
        Dim item As New DrataVia.Objects.MenuItem
        item.Hierarchy = Hierarchy
        item.Name = DrataVia.ValdaRex.Management.MngGlossary.GetText("newitem")
        item.Image = ""
        item.Language = ""
        item.LocalOnly = False
        item.NameKey = ""
        item.ParentMenu = CurrentMenu
        item.Readers = ""
        item.Statusbar = ""
        item.SystemMenu = False
        item.Target = ""
        item.Url = ""
        DrataVia.Menu.Management.MenuItem.Add(item)
        CurrentItem = item.Id
        BindMenuTree(item.Id & ";" & item.Hierarchy)
        ItemEdit.Visible = True
    End Sub

#Region "Tree nodes drag and drop"

    ''' <summary>
    ''' Has no declared return type, so it returns Object. When the node has no parent it returns
    ''' menutree, otherwise the parent node, and callers use the Nodes collection of either through
    ''' late binding.
    ''' </summary>
    Private Function GetItemParent(ByVal MenuItem As Telerik.Web.UI.RadTreeNode)
        If MenuItem.Parent Is Nothing Then
            Return menutree
        Else
            Return MenuItem.Parent
        End If
    End Function

    ''' <summary>
    ''' Returns the hierarchy part of an "id;hierarchy" node value.
    ''' </summary>
    Private Function GetHierString(ByVal Treenode As RadTreeNode) As String
        Return Treenode.Value.Split(";")(1)
    End Function

    ''' <summary>
    ''' Removes the source node from its parent, then places it: Over makes it the last child of the
    ''' target, Above puts it at the target's index, and Below puts it right after. The target's
    ''' index is read after the removal. For siblings A, B, C, dropping A below C gives B, C, A,
    ''' numbered 001, 002, 003. The source parent is then renumbered, and so is the target parent if
    ''' it's a different one.
    ''' </summary>
    Private Sub menutree_NodeDrop(sender As Object, e As RadTreeNodeDragDropEventArgs) Handles menutree.NodeDrop
        Dim sourceNode As Telerik.Web.UI.RadTreeNode = e.SourceDragNode
        Dim destNode As Telerik.Web.UI.RadTreeNode = e.DestDragNode
        Dim dropPosition As Telerik.Web.UI.RadTreeViewDropPosition = e.DropPosition
        Dim SourceParent, DestParent As Object
        SourceParent = GetItemParent(sourceNode)
        DestParent = GetItemParent(destNode)
        SourceParent.Nodes.Remove(sourceNode)
        Select Case dropPosition
            Case RadTreeViewDropPosition.Over
                destNode.Nodes.Add(sourceNode)
                DestParent = destNode
            Case RadTreeViewDropPosition.Above
                DestParent.Nodes.Insert(destNode.Index, sourceNode)
            Case RadTreeViewDropPosition.Below
                DestParent.Nodes.Insert(destNode.Index + 1, sourceNode)
        End Select
        UpdateTreeNodes(SourceParent)
        If SourceParent IsNot DestParent Then UpdateTreeNodes(DestParent)
    End Sub

    ''' <summary>
    ''' Renumbers the direct children of a tree or node. Each child's hierarchy becomes the parent's
    ''' hierarchy plus its padded index+1, and only the children whose value changes are written.
    ''' For example, under "004", the node at index 1 becomes "004002".
    ''' </summary>
    Private Sub UpdateTreeNodes(ByVal TreeItem As Object)
        Dim Nodes As Telerik.Web.UI.RadTreeNodeCollection = TreeItem.Nodes
        Dim ParentHier As String = ""
        ' Tells a node apart from the tree itself by its type name. Children of the tree get an
        ' empty prefix, so their hierarchies are single segments.
        If (TreeItem.GetType.ToString.IndexOf("RadTreeNode") <> -1) Then
            ParentHier = GetHierString(TreeItem)
        End If
        Dim HierLen As Integer = ParentHier.Length
        Dim i As Short
        Dim NewHier, CurrentHier, ItemHier As String
        Dim ItemId As Integer
        Dim TreeNode As RadTreeNode
        For i = 0 To Nodes.Count - 1
            TreeNode = Nodes(i)
            ItemId = TreeNode.Value.Split(";")(0)
            ItemHier = TreeNode.Value.Split(";")(1)
            Dim ii As Integer
            ii = TreeNode.Index + 1
            NewHier = ParentHier & ii.ToString("000")
            If NewHier <> ItemHier Then
                UpdateItemHier(TreeNode, NewHier, ItemHier)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Saves the new hierarchy, updates the node's Value, then recurses into the children, swapping
    ''' the old prefix for the new one. Moving "002" to "003" turns child "002001" into "003001".
    ''' Errors are only logged, so the rest of the subtree may keep its old hierarchies.
    ''' </summary>
    Private Sub UpdateItemHier(ByVal TreeNode As RadTreeNode, NewHierarchy As String, OldHierarchy As String)
        Try
            Dim nodeid As Integer = TreeNode.Value.Split(";")(0)
            If TreeNode.Value.Split(";")(1) = NewHierarchy Then Exit Sub
            Dim item As DrataVia.Objects.MenuItem = DrataVia.Menu.Management.MenuItem.GetInfo(nodeid)
            item.Hierarchy = NewHierarchy

            DrataVia.Menu.Management.MenuItem.Update(item)
            TreeNode.Value = TreeNode.Value.Split(";")(0) & ";" & NewHierarchy
            Dim i As Short
            Dim CurrentHier, NestedHier As String
            For i = 0 To TreeNode.Nodes.Count - 1
                CurrentHier = GetHierString(TreeNode.Nodes(i))
                ' Assumes each child's hierarchy starts with the parent's old one, so the part
                ' after that old length is kept.
                NestedHier = NewHierarchy & CurrentHier.Substring(OldHierarchy.Length)
                UpdateItemHier(TreeNode.Nodes(i), NestedHier, CurrentHier)
            Next
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "MenuConfig", ex.ToString, DrataVia.Monitoring.EventCodes.TraceError)
        End Try
    End Sub

    ''' <summary>
    ''' Takes a node out of its parent, tree or node, and renumbers the siblings that remain so that
    ''' the saved positions stay contiguous.
    ''' </summary>
    Private Sub RemoveMenuNode(ByVal TreeNode As RadTreeNode)
        Dim TreeParent As Object = GetItemParent(TreeNode)
        TreeParent.Nodes.Remove(TreeNode)
        UpdateTreeNodes(TreeParent)
    End Sub

#End Region

#End Region

#Region "Menu config edit"

    ''' <summary>
    ''' Runs three checks in order: at least one editor group must be chosen, the current user must
    ''' belong to the chosen editor roles, and the alias must not belong to another menu with a
    ''' positive Id. Any failed check shows an alert and saves nothing. A MenuId of 0 then leads to
    ''' a create, and any other value to an update.
    ''' </summary>
    Protected Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        If lsteditors.SelectedValues.Trim = "" Then
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & WFM.MngGlossary.GetText("erreditornotset") & "');", True)
            Exit Sub
        End If
        If Not WFPE.Security.User.IsInRoles(lsteditors.SelectedValues) Then
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & WFM.MngGlossary.GetText("errusereditor") & "');", True)
            Exit Sub
        End If
        Dim existentmenu As DrataVia.Objects.Menu = DrataVia.Menu.Management.MenuConfig.GetInfobyAlias(txtalias.Text)
        If existentmenu IsNot Nothing Then
            If existentmenu.Id > 0 AndAlso existentmenu.Id <> MenuId Then
                Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & WFM.MngGlossary.GetText("menuduplicated") & "');", True)
                Exit Sub
            End If
        End If
        If MenuId <> 0 Then
            UpdateMenu()
        Else
            CreateMenu()
        End If
    End Sub

    ''' <summary>
    ''' MenuConfig.Add is expected to fill in menu.Id, and a value of 0 or less is shown as an
    ''' error. On success the ViewState keys are written directly, so RestoreValues isn't called.
    ''' Setting CurrentItem to 0 clears the item panel, and the items tab then shows the empty tree
    ''' for the new alias.
    ''' </summary>
    Private Sub CreateMenu()
        Dim menu As New DrataVia.Objects.Menu
        menu.Editors = lsteditors.SelectedValues
        menu.Languages = txtlanguages.Text
        menu.MenuAlias = txtalias.Text
        menu.Owner = PortalID
        menu.Readers = lstreaders.SelectedValues
        menu.SystemMenu = False
        DrataVia.Menu.Management.MenuConfig.Add(menu)
        If menu.Id > 0 Then
            ViewState.Add("MenuId", menu.Id)
            ViewState.Add("CurrentMenu", menu)
            CurrentItem = 0
            menutab.Tabs(1).Enabled = True
            menutab.SelectedIndex = 1
            menupages.SelectedIndex = 1
            DSMenuItems.MenuAlias = txtalias.Text
            DSMenuItems.DataBind()
            menutree.DataBind()
        Else
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & String.Format(DrataVia.Globalization.Glossary.GetText("errupdatem"), WFM.MngGlossary.GetText("menu").ToLower) & "');", True)
        End If
    End Sub

    ''' <summary>
    ''' Reloads the stored menu and overwrites only the editable fields, so SystemMenu keeps its
    ''' stored value. After the save it calls the client function CloseAndRebind().
    ''' </summary>
    Private Sub UpdateMenu()
        Try
            Dim menu As DrataVia.Objects.Menu = DrataVia.Menu.Management.MenuConfig.GetInfo(MenuId)
            menu.Editors = lsteditors.SelectedValues
            menu.Languages = txtlanguages.Text
            menu.MenuAlias = txtalias.Text
            menu.Owner = PortalID
            menu.Readers = lstreaders.SelectedValues
            DrataVia.Menu.Management.MenuConfig.Update(menu)
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Close", "CloseAndRebind();", True)
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "MenuConfig", ex.ToString, DrataVia.Monitoring.EventCodes.TraceError)
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & String.Format(DrataVia.Globalization.Glossary.GetText("errupdatem"), WFM.MngGlossary.GetText("menu").ToLower) & "');", True)
        End Try
    End Sub

#End Region

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        ' The access check runs on every request, before the ids from the query string are decoded
        ' and loaded and before any postback changes the menu.
        WFPE.Security.User.CheckAdminItemAccess("/WFAdmin/Menus/Menus.aspx")
        ' Query values are read only on the first request. Later requests use ViewState. The
        ' labels are filled before MenuId is set, because its setter enables and selects the items
        ' tab.
        If Not IsPostBack Then
            TrataRegionalization()
            If Not String.IsNullOrEmpty(Request("portalid")) Then
                ' The portal and menu ids arrive encoded and are turned back into numbers with
                ' Encryption.DecNumber.
                PortalID = DrataVia.Library.Encryption.DecNumber(Request("portalid"))
            End If
            If Not String.IsNullOrEmpty(Request("id")) Then
                MenuId = DrataVia.Library.Encryption.DecNumber(Request("id"))
            End If
        End If
        ' Runs on every request, including postbacks, unlike the setup inside the IsPostBack
        ' check.
        AddScripts()
        Page.Title = String.Format(DrataVia.Globalization.Glossary.GetText("edition"), WFM.MngGlossary.GetText("menus").ToLower)

    End Sub
End Class
