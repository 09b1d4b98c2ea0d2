// Stands in for Telerik.Web.UI's RadTreeView, its nodes, context menus (RadTreeViewContextMenu, RadMenuItem)
// and event args. The tree binds hierarchical data (DataSourceID/DataSource), raising NodeDataBound for each
// node, keeps its nodes in view state and renders them as nested lists. Each node's context-menu items and
// a dragged node dropped on another post back, raising ContextMenuItemClick and NodeDrop.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Telerik.Web.UI
{
    public enum RadTreeViewDropPosition { Over, Above, Below }

    public class RadTreeNode : ControlItem
    {
        public RadTreeNode() { Nodes = new RadTreeNodeCollection(this); }
        public RadTreeNode(string text) : this() { Text = text; }
        public RadTreeNode(string text, string value) : this() { Text = text; Value = value; }
        public RadTreeNodeCollection Nodes { get; }
        /// <summary>The node holding this one; Nothing for a node at the root of the tree.</summary>
        public new RadTreeNode Parent => Owner as RadTreeNode;
        public bool Expanded { get => (bool?)ViewState["Expanded"] ?? false; set => ViewState["Expanded"] = value; }
        public string ContextMenuID { get => (string)ViewState["Ctx"] ?? ""; set => ViewState["Ctx"] = value; }
        public object DataItem { get; set; }
        internal string Path => (Parent == null ? "" : Parent.Path + "_") + Index;

        internal override object[] SaveItem() => base.SaveItem().Concat(new object[] { Expanded, ContextMenuID, Nodes.Save() }).ToArray();
        internal override void LoadItem(object[] s) { base.LoadItem(s); Expanded = (bool)s[4]; ContextMenuID = (string)s[5]; Nodes.Load(s[6]); }
    }

    public class RadTreeNodeCollection : ControlItemCollection<RadTreeNode>
    {
        internal RadTreeNodeCollection(object owner) : base(owner) { }
    }

    public class RadMenuItem : ControlItem
    {
        public RadMenuItem() { }
        public RadMenuItem(string text) { Text = text; }
        public bool PostBack { get => (bool?)ViewState["PostBack"] ?? true; set => ViewState["PostBack"] = value; }
    }

    public class RadTreeViewContextMenu : WebControl
    {
        public List<RadMenuItem> Items { get; } = new List<RadMenuItem>();
    }

    public class RadTreeNodeEventArgs : EventArgs
    {
        public RadTreeNodeEventArgs(RadTreeNode node) { Node = node; }
        public RadTreeNode Node { get; }
    }
    public delegate void RadTreeNodeEventHandler(object sender, RadTreeNodeEventArgs e);

    public class RadTreeNodeDragDropEventArgs : EventArgs
    {
        public RadTreeNode SourceDragNode { get; internal set; }
        public RadTreeNode DestDragNode { get; internal set; }
        public RadTreeViewDropPosition DropPosition { get; internal set; }
    }
    public delegate void RadTreeNodeDragDropEventHandler(object sender, RadTreeNodeDragDropEventArgs e);

    public class RadTreeViewContextMenuEventArgs : EventArgs
    {
        public RadTreeViewContextMenuEventArgs(RadTreeNode node, RadMenuItem item) { Node = node; MenuItem = item; }
        public RadTreeNode Node { get; }
        public RadMenuItem MenuItem { get; }
    }
    public delegate void RadTreeViewContextMenuEventHandler(object sender, RadTreeViewContextMenuEventArgs e);

    public class RadTreeView : HierarchicalDataBoundControl, IPostBackEventHandler, INamingContainer
    {
        static readonly object EvBound = new object(), EvDrop = new object(), EvCtx = new object();
        public RadTreeView() { Nodes = new RadTreeNodeCollection(this); }
        public RadTreeNodeCollection Nodes { get; }
        public List<RadTreeViewContextMenu> ContextMenus { get; } = new List<RadTreeViewContextMenu>();
        public string DataTextField { get; set; } = "";
        public string DataValueField { get; set; } = "";
        public string OnClientContextMenuItemClicking { get; set; } = "";
        public event RadTreeNodeEventHandler NodeDataBound { add => Events.AddHandler(EvBound, value); remove => Events.RemoveHandler(EvBound, value); }
        public event RadTreeNodeDragDropEventHandler NodeDrop { add => Events.AddHandler(EvDrop, value); remove => Events.RemoveHandler(EvDrop, value); }
        public event RadTreeViewContextMenuEventHandler ContextMenuItemClick { add => Events.AddHandler(EvCtx, value); remove => Events.RemoveHandler(EvCtx, value); }

        IEnumerable<RadTreeNode> GetAllNodes() => All(Nodes);
        static IEnumerable<RadTreeNode> All(RadTreeNodeCollection nodes) => nodes.SelectMany(n => new[] { n }.Concat(All(n.Nodes)));
        public RadTreeNode FindNodeByValue(string value) => GetAllNodes().FirstOrDefault(n => n.Value == value);
        RadTreeNode NodeAt(string path)
        {
            RadTreeNode node = null;
            foreach (var i in path.Split('_').Select(int.Parse)) node = (node == null ? Nodes : node.Nodes)[i];
            return node;
        }

        protected override void PerformDataBinding()
        {
            base.PerformDataBinding();
            Nodes.Clear();
            var data = GetData("")?.Select();
            if (data != null) Bind(data, Nodes);
        }

        void Bind(IHierarchicalEnumerable data, RadTreeNodeCollection into)
        {
            foreach (var item in data)
            {
                var h = data.GetHierarchyData(item);
                string text = DataTextField.Length > 0 ? DataHelper.Text(item, DataTextField) : (item as INavigateUIData)?.Name ?? item.ToString();
                var node = new RadTreeNode(text, DataValueField.Length > 0 ? DataHelper.Text(item, DataValueField) : text) { DataItem = h?.Item ?? item };
                into.Add(node);
                (Events[EvBound] as RadTreeNodeEventHandler)?.Invoke(this, new RadTreeNodeEventArgs(node));
                if (h != null && h.HasChildren) Bind(h.GetChildren(), node.Nodes);
            }
        }

        protected override object SaveViewState() => new[] { base.SaveViewState(), Nodes.Save() };
        protected override void LoadViewState(object savedState)
        {
            if (savedState is object[] s && s.Length == 2) { base.LoadViewState(s[0]); Nodes.Load(s[1]); }
            else base.LoadViewState(savedState);
        }

        /// <summary>"Ctx$node$menu$item" from a context-menu link, "Drop$source$dest" from a dropped node, "Toggle$node".</summary>
        public void RaisePostBackEvent(string eventArgument)
        {
            var p = eventArgument.Split('$');
            switch (p[0])
            {
                case "Toggle": var t = NodeAt(p[1]); t.Expanded = !t.Expanded; break;
                case "Ctx":
                    var node = NodeAt(p[1]);
                    (Events[EvCtx] as RadTreeViewContextMenuEventHandler)?.Invoke(this, new RadTreeViewContextMenuEventArgs(node, ContextMenus[int.Parse(p[2])].Items[int.Parse(p[3])]));
                    break;
                case "Drop":
                    var e = new RadTreeNodeDragDropEventArgs { SourceDragNode = NodeAt(p[1]), DestDragNode = NodeAt(p[2]), DropPosition = (RadTreeViewDropPosition)Enum.Parse(typeof(RadTreeViewDropPosition), p[3]) };
                    if (e.SourceDragNode != e.DestDragNode) (Events[EvDrop] as RadTreeNodeDragDropEventHandler)?.Invoke(this, e);
                    break;
            }
        }

        protected override HtmlTextWriterTag TagKey => HtmlTextWriterTag.Div;
        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            base.AddAttributesToRender(writer);
            writer.AddAttribute(HtmlTextWriterAttribute.Class, ("RadTreeView " + CssClass).Trim());
        }
        protected override void RenderContents(HtmlTextWriter writer)
        {
            bool drop = Events[EvDrop] != null && Page != null;
            if (drop)
                writer.Write($"<script type=\"text/javascript\">window.RadTreeDrop_{ClientID}=function(e,d){{var s=e.dataTransfer.getData('text');if(s!==''){{e.preventDefault();var r=e.target.getBoundingClientRect(),y=e.clientY-r.top;" +
                    $"__doPostBack('{UniqueID}','Drop$'+s+'$'+d+'$'+(y<r.height/4?'Above':y>r.height*3/4?'Below':'Over'));}}}};</script>");
            RenderNodes(writer, Nodes, drop);
        }

        void RenderNodes(HtmlTextWriter writer, RadTreeNodeCollection nodes, bool drop)
        {
            writer.Write("<ul class=\"rtUL\">");
            foreach (var n in nodes)
            {
                writer.Write($"<li class=\"rtLI{(n.Selected ? " rtSelected" : "")}\">");
                // Expanding or collapsing a node posts back here, and the children of a collapsed
                // node are not rendered at all. Telerik's RadTreeView by default renders the whole
                // tree and expands nodes in the browser with no postback.
                if (n.Nodes.Count > 0) writer.Write($"<a class=\"rtToggle\" href=\"{Page?.ClientScript.GetPostBackClientHyperlink(this, "Toggle$" + n.Path)}\">{(n.Expanded ? "&minus;" : "+")}</a> ");
                string dnd = drop ? $" draggable=\"true\" ondragstart=\"event.dataTransfer.setData('text','{n.Path}')\" ondragover=\"event.preventDefault()\" ondrop=\"RadTreeDrop_{ClientID}(event,'{n.Path}')\"" : "";
                writer.Write($"<span class=\"rtIn\"{dnd}>{HttpUtility.HtmlEncode(n.Text)}</span>");
                int m = n.ContextMenuID.Length > 0 ? ContextMenus.FindIndex(c => c.ID == n.ContextMenuID) : ContextMenus.Count > 0 ? 0 : -1;
                // The chosen menu's items are written as links beside every node, always visible.
                // Telerik shows a RadTreeViewContextMenu as a popup when a node is right-clicked.
                if (m >= 0 && Page != null)
                    for (int i = 0; i < ContextMenus[m].Items.Count; i++)
                    {
                        var item = ContextMenus[m].Items[i];
                        string img = item.ImageUrl.Length > 0 ? $"<img src=\"{HttpUtility.HtmlAttributeEncode(ResolveUrl(item.ImageUrl))}\" alt=\"\" />" : "";
                        // The client handler gets null as its sender and an argument object with
                        // only get_node().get_text(), get_menuItem().get_value() and set_cancel.
                        // Telerik passes the tree's client object as the sender and fuller event
                        // arguments.
                        string click = OnClientContextMenuItemClicking.Length > 0
                            ? $" onclick=\"var a={{get_node:function(){{return {{get_text:function(){{return '{HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(n.Text))}';}}}};}},get_menuItem:function(){{return {{get_value:function(){{return '{HttpUtility.JavaScriptStringEncode(item.Value)}';}}}};}},cancel:false,set_cancel:function(c){{this.cancel=c;}}}};if(window['{OnClientContextMenuItemClicking}'])window['{OnClientContextMenuItemClicking}'](null,a);return !a.cancel;\"" : "";
                        // Each menu item's link posts back whatever its PostBack property holds,
                        // so PostBack false has no effect here. In Telerik, an item with PostBack
                        // false does not post back when clicked.
                        writer.Write($" <a class=\"rtCtx\" href=\"{Page.ClientScript.GetPostBackClientHyperlink(this, $"Ctx${n.Path}${m}${i}")}\"{click}>{img}{HttpUtility.HtmlEncode(item.Text)}</a>");
                    }
                if (n.Nodes.Count > 0 && n.Expanded) RenderNodes(writer, n.Nodes, drop);
                writer.Write("</li>");
            }
            writer.Write("</ul>");
        }
    }
}
