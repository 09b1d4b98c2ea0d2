// Stands in for Telerik.Web.UI's RadTabStrip, RadTab, RadMultiPage and RadPageView. The tab strip renders
// its tabs as links that post back; a click selects the tab, shows its page view (the tab's PageViewID, or
// the page of the same index in the MultiPageID multipage) and raises TabClick. The multipage shows the
// selected page view and keeps the others in the page, hidden, so their fields still post back.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Telerik.Web.UI
{
    public class RadTab : ControlItem
    {
        public RadTab() { }
        public RadTab(string text) { Text = text; }
        public RadTab(string text, string value) { Text = text; Value = value; }
        public string PageViewID { get => (string)ViewState["PageViewID"] ?? ""; set => ViewState["PageViewID"] = value; }
        public string NavigateUrl { get => (string)ViewState["NavigateUrl"] ?? ""; set => ViewState["NavigateUrl"] = value; }
        /// <summary>False: a click switches the view in the browser; the choice reaches the server with the next postback.</summary>
        public bool PostBack { get => (bool?)ViewState["PostBack"] ?? true; set => ViewState["PostBack"] = value; }
        internal override object[] SaveItem() => base.SaveItem().Concat(new object[] { PageViewID, NavigateUrl, Enabled, Visible, PostBack }).ToArray();
        internal override void LoadItem(object[] s) { base.LoadItem(s); PageViewID = (string)s[4]; NavigateUrl = (string)s[5]; Enabled = (bool)s[6]; Visible = (bool)s[7]; PostBack = (bool)s[8]; }
    }

    public class RadTabCollection : ControlItemCollection<RadTab>
    {
        internal RadTabCollection(object owner) : base(owner) { }
    }

    public class RadTabStripEventArgs : EventArgs
    {
        public RadTabStripEventArgs(RadTab tab) { Tab = tab; }
        public RadTab Tab { get; }
    }
    public delegate void RadTabStripEventHandler(object sender, RadTabStripEventArgs e);

    [ParseChildren(true), PersistChildren(false)]
    public class RadTabStrip : WebControl, IPostBackEventHandler, IPostBackDataHandler
    {
        static readonly object EvClick = new object();
        public RadTabStrip() : base(HtmlTextWriterTag.Div) { Tabs = new RadTabCollection(this); }

        [PersistenceMode(PersistenceMode.InnerProperty)] public RadTabCollection Tabs { get; }
        public string MultiPageID { get => (string)ViewState["MultiPageID"] ?? ""; set => ViewState["MultiPageID"] = value; }
        public int SelectedIndex
        {
            get => Tabs.FirstOrDefault(t => t.Selected)?.Index ?? -1;
            set { foreach (var t in Tabs) t.Selected = t.Index == value; }
        }
        public RadTab SelectedTab => SelectedIndex >= 0 && SelectedIndex < Tabs.Count ? Tabs[SelectedIndex] : null;
        public RadTab FindTabByText(string text) => Tabs.FindItemByText(text);

        protected override object SaveViewState() => new[] { base.SaveViewState(), Tabs.Save() };
        protected override void LoadViewState(object savedState)
        {
            if (savedState is object[] s && s.Length == 2) { base.LoadViewState(s[0]); Tabs.Load(s[1]); }
            else base.LoadViewState(savedState);
        }

        public event RadTabStripEventHandler TabClick { add => Events.AddHandler(EvClick, value); remove => Events.RemoveHandler(EvClick, value); }

        // The page view a tab shows: its PageViewID's, else the one of its index in the MultiPageID multipage.
        RadPageView ViewOf(RadTab tab)
        {
            if (tab.PageViewID.Length > 0) return NamingContainer?.FindControl(tab.PageViewID) as RadPageView;
            var views = MultiPageID.Length > 0 ? (NamingContainer?.FindControl(MultiPageID) as RadMultiPage)?.PageViews : null;
            return views != null && tab.Index < views.Count ? views[tab.Index] : null;
        }

        void Select(int index)
        {
            if (index < 0 || index >= Tabs.Count) return;
            SelectedIndex = index;
            var view = ViewOf(Tabs[index]);
            if (view?.Parent is RadMultiPage owner) owner.SelectedIndex = owner.PageViews.IndexOf(view);
        }

        public void RaisePostBackEvent(string eventArgument)
        {
            int index = int.Parse(eventArgument);
            if (index < 0 || index >= Tabs.Count) return;
            Select(index);
            (Events[EvClick] as RadTabStripEventHandler)?.Invoke(this, new RadTabStripEventArgs(Tabs[index]));
        }

        protected override void OnInit(EventArgs e) { base.OnInit(e); Page?.RegisterRequiresPostBack(this); }
        public bool LoadPostData(string postDataKey, System.Collections.Specialized.NameValueCollection postCollection)
        {
            if (int.TryParse(postCollection[UniqueID], out int index) && index != SelectedIndex) Select(index);
            return false;
        }
        public void RaisePostDataChangedEvent() { }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            base.AddAttributesToRender(writer);
            writer.AddAttribute(HtmlTextWriterAttribute.Class, ("RadTabStrip " + CssClass).Trim());
        }
        protected override void RenderContents(HtmlTextWriter writer)
        {
            int selected = SelectedIndex;
            writer.Write($"<input type=\"hidden\" id=\"{ClientID}_sel\" name=\"{UniqueID}\" value=\"{selected}\" /><ul class=\"rtsUL\">");
            foreach (var tab in Tabs.Where(t => t.Visible))
            {
                // Each tab whose PostBack is left true renders as a postback link here, and only
                // PostBack false switches the page view in the browser. Telerik's RadTabStrip
                // switches tabs in the browser and posts back on a tab click only when its
                // AutoPostBack is set.
                var view = tab.PostBack ? null : ViewOf(tab);
                string href = tab.NavigateUrl.Length > 0 ? ResolveUrl(tab.NavigateUrl)
                    : view != null ? $"javascript:void((function(){{var v=document.getElementById('{view.ClientID}'),c=v.parentNode.children;for(var i=0;i<c.length;i++)c[i].style.display=c[i]===v?'':'none';" +
                        $"document.getElementById('{ClientID}_sel').value='{tab.Index}';}})())"
                    : Page?.ClientScript.GetPostBackClientHyperlink(this, tab.Index.ToString());
                writer.Write($"<li class=\"rtsLI{(tab.Index == selected ? " rtsSelected" : "")}\">");
                writer.Write(tab.Enabled ? $"<a class=\"rtsLink\" href=\"{HttpUtility.HtmlAttributeEncode(href)}\">{HttpUtility.HtmlEncode(tab.Text)}</a>"
                                         : $"<span class=\"rtsLink rtsDisabled\">{HttpUtility.HtmlEncode(tab.Text)}</span>");
                writer.Write("</li>");
            }
            writer.Write("</ul>");
        }
    }

    /// <summary>One page of a RadMultiPage: a container of controls.</summary>
    public class RadPageView : Panel
    {
        public bool Selected
        {
            get => Parent is RadMultiPage mp && mp.SelectedPageView == this;
            set { if (value && Parent is RadMultiPage mp) mp.SelectedIndex = mp.PageViews.IndexOf(this); }
        }
        public int Index => Parent is RadMultiPage mp ? mp.PageViews.IndexOf(this) : -1;
    }

    /// <summary>The page views of a multipage: its child controls of that type.</summary>
    public class RadPageViewCollection : IEnumerable<RadPageView>
    {
        readonly RadMultiPage owner;
        internal RadPageViewCollection(RadMultiPage owner) { this.owner = owner; }
        List<RadPageView> Views => owner.Controls.OfType<RadPageView>().ToList();
        public int Count => Views.Count;
        public RadPageView this[int index] => Views[index];
        public int IndexOf(RadPageView view) => Views.IndexOf(view);
        public void Add(RadPageView view) => owner.Controls.Add(view);
        public IEnumerator<RadPageView> GetEnumerator() => Views.GetEnumerator();
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => GetEnumerator();
    }

    [ParseChildren(false), PersistChildren(true)]
    public class RadMultiPage : WebControl
    {
        public RadMultiPage() : base(HtmlTextWriterTag.Div) { }
        public RadPageViewCollection PageViews => new RadPageViewCollection(this);
        public int SelectedIndex { get => (int?)ViewState["SelectedIndex"] ?? 0; set => ViewState["SelectedIndex"] = value; }
        internal RadPageView SelectedPageView { get { var v = PageViews; return SelectedIndex >= 0 && SelectedIndex < v.Count ? v[SelectedIndex] : null; } }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            var selected = SelectedPageView;
            foreach (Control c in Controls)
            {
                if (c is RadPageView v) { if (v == selected) v.Style.Remove("display"); else v.Style["display"] = "none"; }
                c.RenderControl(writer);
            }
        }
    }
}
