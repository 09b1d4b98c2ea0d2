// Stands in for Telerik.Web.UI's RadListBox and its items and event args: a data-bound list built on
// System.Web's DataBoundControl. It holds its items in view state, renders a <select> with its header and
// the transfer/reorder/delete buttons, takes the posted selection back, and on those buttons moves items
// to its TransferToID list, up or down, or out, raising Transferred, Reordered and Deleted.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Telerik.Web.UI
{
    public enum ListBoxSelectionMode { Single, Multiple }
    public enum RadListBoxSort { None, Ascending }

    public class RadListBoxItem : ControlItem
    {
        public RadListBoxItem() { }
        public RadListBoxItem(string text) { Text = text; }
        public RadListBoxItem(string text, string value) { Text = text; Value = value; }
    }

    public class RadListBoxItemCollection : ControlItemCollection<RadListBoxItem>
    {
        internal RadListBoxItemCollection(object owner) : base(owner) { }
        public void Add(string text) => Add(new RadListBoxItem(text, text));
    }

    public class RadListBoxEventArgs : EventArgs
    {
        public RadListBoxEventArgs(IList<RadListBoxItem> items) { Items = items; }
        public IList<RadListBoxItem> Items { get; }
    }
    public delegate void RadListBoxEventHandler(object sender, RadListBoxEventArgs e);

    public class RadListBoxTransferredEventArgs : RadListBoxEventArgs
    {
        public RadListBoxTransferredEventArgs(IList<RadListBoxItem> items) : base(items) { }
    }
    public delegate void RadListBoxTransferredEventHandler(object sender, RadListBoxTransferredEventArgs e);

    public class ListBoxButtonSettings { public Unit AreaWidth { get; set; } }
    public class ListBoxLocalization
    {
        public string ToRight { get; set; } = "&gt;";
        public string ToLeft { get; set; } = "&lt;";
        public string AllToRight { get; set; } = "&gt;&gt;";
        public string AllToLeft { get; set; } = "&lt;&lt;";
    }

    public class RadListBox : DataBoundControl, IPostBackDataHandler, IPostBackEventHandler, INamingContainer
    {
        static readonly object EvChanged = new object(), EvTransferred = new object(), EvReordered = new object(), EvDeleted = new object();
        public RadListBox() { Items = new RadListBoxItemCollection(this); }

        public RadListBoxItemCollection Items { get; }
        public PlaceHolder Header { get; } = new PlaceHolder();
        /// <summary>
        /// AreaWidth is never read in this stub, so the button area has no set width; Telerik uses
        /// ButtonSettings.AreaWidth to size the button area.
        /// </summary>
        public ListBoxButtonSettings ButtonSettings { get; } = new ListBoxButtonSettings();
        public ListBoxLocalization Localization { get; } = new ListBoxLocalization();
        public string DataTextField { get => (string)ViewState["DTF"] ?? ""; set => ViewState["DTF"] = value; }
        public string DataValueField { get => (string)ViewState["DVF"] ?? ""; set => ViewState["DVF"] = value; }
        public ListBoxSelectionMode SelectionMode { get => (ListBoxSelectionMode?)ViewState["SM"] ?? ListBoxSelectionMode.Single; set => ViewState["SM"] = value; }
        public RadListBoxSort Sort { get => (RadListBoxSort?)ViewState["Sort"] ?? RadListBoxSort.None; set => ViewState["Sort"] = value; }
        public bool AllowReorder { get => (bool?)ViewState["Reorder"] ?? false; set => ViewState["Reorder"] = value; }
        public bool AllowTransfer { get => (bool?)ViewState["Transfer"] ?? false; set => ViewState["Transfer"] = value; }
        /// <summary>
        /// AutoPostBackOnTransfer is only stored here, and every transfer button posts back and
        /// raises Transferred. Telerik moves items in the browser and posts back on a transfer only
        /// when this is true.
        /// </summary>
        public bool AutoPostBackOnTransfer { get => (bool?)ViewState["APBT"] ?? false; set => ViewState["APBT"] = value; }
        public bool AutoPostBack { get => (bool?)ViewState["APB"] ?? false; set => ViewState["APB"] = value; }
        /// <summary>
        /// EnableDragAndDrop, OnClientTransferred and RenderMode are only stored and change nothing
        /// in this stub. Telerik uses them for dragging items, for a client handler called after a
        /// transfer, and for its rendering.
        /// </summary>
        public bool EnableDragAndDrop { get => (bool?)ViewState["DnD"] ?? false; set => ViewState["DnD"] = value; }
        public string TransferToID { get => (string)ViewState["TTID"] ?? ""; set => ViewState["TTID"] = value; }
        public string OnClientTransferred { get => (string)ViewState["OCT"] ?? ""; set => ViewState["OCT"] = value; }
        public RenderMode RenderMode { get => (RenderMode?)ViewState["RM"] ?? RenderMode.Classic; set => ViewState["RM"] = value; }

        public event EventHandler SelectedIndexChanged { add => Events.AddHandler(EvChanged, value); remove => Events.RemoveHandler(EvChanged, value); }
        public event RadListBoxTransferredEventHandler Transferred { add => Events.AddHandler(EvTransferred, value); remove => Events.RemoveHandler(EvTransferred, value); }
        public event RadListBoxEventHandler Reordered { add => Events.AddHandler(EvReordered, value); remove => Events.RemoveHandler(EvReordered, value); }
        public event RadListBoxEventHandler Deleted { add => Events.AddHandler(EvDeleted, value); remove => Events.RemoveHandler(EvDeleted, value); }

        public IList<RadListBoxItem> SelectedItems => Items.Where(i => i.Selected).ToList();
        public int SelectedIndex
        {
            get => Items.FirstOrDefault(i => i.Selected)?.Index ?? -1;
            set { foreach (var i in Items) i.Selected = i.Index == value; }
        }
        public RadListBoxItem SelectedItem => Items.FirstOrDefault(i => i.Selected);
        public string SelectedValue
        {
            get => SelectedItem?.Value ?? "";
            set { foreach (var i in Items) i.Selected = i.Value == value; }
        }
        public void ClearSelection() { foreach (var i in Items) i.Selected = false; }

        /// <summary>Puts the items in the order that Sort names, by text.</summary>
        public void SortItems()
        {
            if (Sort == RadListBoxSort.None) return;
            var sorted = Items.OrderBy(i => i.Text, StringComparer.CurrentCulture).ToList();
            Items.Clear();
            Items.AddRange(sorted);
        }

        protected override void PerformDataBinding(IEnumerable data)
        {
            base.PerformDataBinding(data);
            if (data != null)
                foreach (var row in data)
                    Items.Add(new RadListBoxItem(DataHelper.Text(row, DataTextField), DataHelper.Text(row, DataValueField.Length > 0 ? DataValueField : DataTextField)));
        }

        protected override void OnInit(EventArgs e) { base.OnInit(e); Page?.RegisterRequiresPostBack(this); }
        protected override void CreateChildControls() { Controls.Clear(); Controls.Add(Header); }

        protected override object SaveViewState() => new[] { base.SaveViewState(), Items.Save() };
        protected override void LoadViewState(object savedState)
        {
            if (savedState is object[] s && s.Length == 2) { base.LoadViewState(s[0]); Items.Load(s[1]); }
            else base.LoadViewState(savedState);
        }

        public bool LoadPostData(string postDataKey, NameValueCollection postCollection)
        {
            if (postCollection[UniqueID + "$posted"] == null) return false;
            var values = new HashSet<string>(postCollection.GetValues(UniqueID) ?? new string[0]);
            bool changed = false;
            foreach (var i in Items) { bool s = values.Contains(i.Value); changed |= s != i.Selected; i.Selected = s; }
            return changed;
        }
        public void RaisePostDataChangedEvent() => (Events[EvChanged] as EventHandler)?.Invoke(this, EventArgs.Empty);

        /// <summary>The buttons: ToRight/AllToRight move to TransferToID's list, ToLeft/AllToLeft bring back, Up/Down reorder, Delete removes.</summary>
        public void RaisePostBackEvent(string eventArgument)
        {
            var target = NamingContainer?.FindControl(TransferToID) as RadListBox;
            switch (eventArgument)
            {
                case "ToRight": case "AllToRight": if (target != null) Move(this, target, eventArgument == "AllToRight"); break;
                case "ToLeft": case "AllToLeft": if (target != null) Move(target, this, eventArgument == "AllToLeft"); break;
                case "Up": case "Down":
                    var moved = SelectedItems;
                    if (moved.Count == 0) return;
                    var order = Items.ToList();
                    foreach (var i in eventArgument == "Up" ? moved : moved.Reverse())
                    {
                        int at = order.IndexOf(i), to = eventArgument == "Up" ? at - 1 : at + 1;
                        if (to < 0 || to >= order.Count || moved.Contains(order[to])) continue;
                        order.RemoveAt(at); order.Insert(to, i);
                    }
                    Items.Clear(); Items.AddRange(order);
                    (Events[EvReordered] as RadListBoxEventHandler)?.Invoke(this, new RadListBoxEventArgs(moved));
                    break;
                case "Delete":
                    var removed = SelectedItems;
                    foreach (var i in removed) Items.Remove(i);
                    (Events[EvDeleted] as RadListBoxEventHandler)?.Invoke(this, new RadListBoxEventArgs(removed));
                    break;
            }
        }

        void Move(RadListBox from, RadListBox to, bool all)
        {
            var items = all ? from.Items.ToList() : from.SelectedItems.ToList();
            foreach (var i in items) { from.Items.Remove(i); to.Items.Add(i); }
            if (from.Sort != RadListBoxSort.None) from.SortItems();
            if (to.Sort != RadListBoxSort.None) to.SortItems();
            (Events[EvTransferred] as RadListBoxTransferredEventHandler)?.Invoke(this, new RadListBoxTransferredEventArgs(items));
        }

        protected override HtmlTextWriterTag TagKey => HtmlTextWriterTag.Div;
        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID);
            writer.AddAttribute(HtmlTextWriterAttribute.Class, ("RadListBox " + CssClass).Trim());
            writer.AddStyleAttribute(HtmlTextWriterStyle.Display, "inline-block");
            if (!Width.IsEmpty) writer.AddStyleAttribute(HtmlTextWriterStyle.Width, Width.ToString());
        }
        protected override void RenderContents(HtmlTextWriter writer)
        {
            Header.RenderControl(writer);
            writer.Write($"<input type=\"hidden\" name=\"{UniqueID}$posted\" value=\"1\" />");
            writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID);
            if (SelectionMode == ListBoxSelectionMode.Multiple) writer.AddAttribute(HtmlTextWriterAttribute.Multiple, "multiple");
            writer.AddAttribute(HtmlTextWriterAttribute.Size, Math.Max(2, Items.Count).ToString());
            writer.AddStyleAttribute(HtmlTextWriterStyle.Width, AllowTransfer ? "80%" : "100%");
            if (!Height.IsEmpty) writer.AddStyleAttribute(HtmlTextWriterStyle.Height, Height.ToString());
            if (AutoPostBack && Page != null) writer.AddAttribute(HtmlTextWriterAttribute.Onchange, Page.ClientScript.GetPostBackEventReference(this, "Select"));
            // A plain select element with one option per item is rendered. Telerik renders its
            // items as a styled list driven by its client script.
            writer.RenderBeginTag(HtmlTextWriterTag.Select);
            foreach (var item in Items)
                writer.Write($"<option value=\"{HttpUtility.HtmlAttributeEncode(item.Value)}\"{(item.Selected ? " selected=\"selected\"" : "")}>{HttpUtility.HtmlEncode(item.Text)}</option>");
            writer.RenderEndTag();
            var buttons = new List<(string arg, string text)>();
            if (AllowTransfer) buttons.AddRange(new[] { ("ToRight", Localization.ToRight), ("AllToRight", Localization.AllToRight), ("ToLeft", Localization.ToLeft), ("AllToLeft", Localization.AllToLeft) });
            if (AllowReorder) buttons.AddRange(new[] { ("Up", "&#9650;"), ("Down", "&#9660;") });
            // The delete button appears whenever a Deleted handler is attached, because this stub
            // has no AllowDelete. Telerik shows it only when AllowDelete is true.
            if (Events[EvDeleted] != null) buttons.Add(("Delete", "&#10005;"));
            if (buttons.Count == 0 || Page == null) return;
            writer.Write("<span class=\"rlbButtonArea\" style=\"display:inline-block;vertical-align:top\">");
            foreach (var (arg, text) in buttons)
                writer.Write($"<a href=\"{Page.ClientScript.GetPostBackClientHyperlink(this, arg)}\" class=\"rlbButton\" style=\"display:block\">{text}</a>");
            writer.Write("</span>");
        }
    }
}
