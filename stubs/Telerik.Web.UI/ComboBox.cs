// Stands in for Telerik.Web.UI's RadComboBox and its items, event args and web-service data types:
// a data-bound drop-down built on System.Web's DataBoundControl. It holds its items in view state,
// renders a <select> (with a text box where custom text is allowed), takes the posted choice back,
// raises SelectedIndexChanged when it changed, and asks ItemsRequested for load-on-demand items.
// Where its items load on demand from a web service (WebServiceSettings: Path and Method), its client script
// posts {"context":{"Text":...,"NumberOfItems":...}} to Path/Method as the user types in its box (or opens it), lists
// the items of the answer ({"d":{"Items":[{"Text","Value","Enabled"}],"EndOfItems","Message"}}), asks the next ones
// from its "more results" box or when its list is scrolled to the end, and a chosen item posts as its value and text.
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
    public class RadComboBoxItem : ControlItem
    {
        public RadComboBoxItem() { }
        public RadComboBoxItem(string text) { Text = text; }
        public RadComboBoxItem(string text, string value) { Text = text; Value = value; }
        public object DataItem { get; set; }
    }

    public class RadComboBoxItemCollection : ControlItemCollection<RadComboBoxItem>
    {
        public RadComboBoxItemCollection(object owner) : base(owner) { }
        public void Add(string text) => Add(new RadComboBoxItem(text));
    }

    /// <summary>One item returned by a web-service method that feeds a combo box.</summary>
    public class RadComboBoxItemData
    {
        public string Text { get; set; }
        public string Value { get; set; }
        public bool Enabled { get; set; } = true;
        public Dictionary<string, object> Attributes { get; } = new Dictionary<string, object>();
    }

    /// <summary>What a combo box web-service method returns: the items, whether they are the last, a message.</summary>
    public class RadComboBoxData
    {
        public RadComboBoxItemData[] Items { get; set; }
        public bool EndOfItems { get; set; }
        public string Message { get; set; }
    }

    public class RadComboBoxSelectedIndexChangedEventArgs : EventArgs
    {
        public RadComboBoxSelectedIndexChangedEventArgs(string text, string value) { Text = text; Value = value; }
        public string Text { get; }
        public string Value { get; }
    }
    public delegate void RadComboBoxSelectedIndexChangedEventHandler(object sender, RadComboBoxSelectedIndexChangedEventArgs e);

    public class RadComboBoxItemsRequestedEventArgs : EventArgs
    {
        public string Text { get; set; } = "";
        public int NumberOfItems { get; set; }
        public bool EndOfItems { get; set; }
        public string Message { get; set; }
        public IDictionary<string, object> Context { get; } = new Dictionary<string, object>();
    }
    public delegate void RadComboBoxItemsRequestedEventHandler(object sender, RadComboBoxItemsRequestedEventArgs e);

    public class WebServiceSettings
    {
        public string Path { get; set; } = "";
        public string Method { get; set; } = "";
    }

    public class RadComboBox : DataBoundControl, IPostBackDataHandler, INamingContainer
    {
        // The client side of load on demand from a web service: RadComboBoxAsk(box, more) asks the service for the items
        // that match the box's text (more: the next ones, after those listed), RadComboBoxScroll(list) asks the next ones
        // when the list is scrolled to its end, RadComboBoxPick(list) puts the chosen item's text in the box.
        const string ServiceScript =
            "function RadComboBoxAsk(b,more){var t=b.querySelector('input'),l=b.querySelector('select'),m=b.querySelector('.rcbMoreResults'),x=new XMLHttpRequest(),n;" +
            "if(more&&(b.ended||b.asking))return;n=b.asked=(b.asked||0)+1;b.asking=true;if(!more){l.options.length=0;l.add(new Option('',''));}" +
            "x.open('POST',b.getAttribute('data-service'));x.setRequestHeader('Content-Type','application/json; charset=utf-8');" +
            "x.onload=function(){if(n!==b.asked)return;b.asking=false;var d=x.responseText?JSON.parse(x.responseText).d:null;if(!d)return;" +
            "(d.Items||[]).forEach(function(i){var o=new Option(i.Text,i.Value);o.disabled=i.Enabled===false;l.add(o);});" +
            "b.ended=d.EndOfItems;l.size=Math.max(2,Math.min(l.options.length,10));if(m)m.textContent=d.Message||'';};" +
            "x.send(JSON.stringify({context:{Text:t.value,NumberOfItems:more?l.options.length-1:0}}));}" +
            "function RadComboBoxScroll(l){if(l.scrollTop+l.clientHeight>=l.scrollHeight-2)RadComboBoxAsk(l.parentNode,true);}" +
            "function RadComboBoxPick(l){var b=l.parentNode,o=l.options[l.selectedIndex];if(o&&o.value!==''){b.querySelector('input').value=o.text;l.size=1;}}";

        static readonly object EvChanged = new object(), EvRequested = new object();
        public RadComboBox() { Items = new RadComboBoxItemCollection(this); }

        public RadComboBoxItemCollection Items { get; }
        public string DataTextField { get => (string)ViewState["DTF"] ?? ""; set => ViewState["DTF"] = value; }
        public string DataValueField { get => (string)ViewState["DVF"] ?? ""; set => ViewState["DVF"] = value; }
        public string EmptyMessage { get => (string)ViewState["Empty"] ?? ""; set => ViewState["Empty"] = value; }
        public string LoadingMessage { get => (string)ViewState["Loading"] ?? ""; set => ViewState["Loading"] = value; }
        public bool AllowCustomText { get => (bool?)ViewState["Custom"] ?? false; set => ViewState["Custom"] = value; }
        public bool AutoPostBack { get => (bool?)ViewState["APB"] ?? false; set => ViewState["APB"] = value; }
        public bool EnableLoadOnDemand { get => (bool?)ViewState["LOD"] ?? false; set => ViewState["LOD"] = value; }
        public bool EnableVirtualScrolling { get => (bool?)ViewState["EVS"] ?? false; set => ViewState["EVS"] = value; }
        public bool ShowMoreResultsBox { get => (bool?)ViewState["SMR"] ?? false; set => ViewState["SMR"] = value; }
        public bool MarkFirstMatch { get => (bool?)ViewState["MFM"] ?? false; set => ViewState["MFM"] = value; }
        public bool EnableItemCaching { get => (bool?)ViewState["EIC"] ?? false; set => ViewState["EIC"] = value; }
        public int ItemsPerRequest { get => (int?)ViewState["IPR"] ?? -1; set => ViewState["IPR"] = value; }
        public int ItemRequestTimeout { get => (int?)ViewState["IRT"] ?? 300; set => ViewState["IRT"] = value; }
        public int MaxLength { get => (int?)ViewState["MaxLength"] ?? 0; set => ViewState["MaxLength"] = value; }
        public string OnClientDropDownOpened { get => (string)ViewState["OCDDO"] ?? ""; set => ViewState["OCDDO"] = value; }
        public string OnClientTextChange { get => (string)ViewState["OCTC"] ?? ""; set => ViewState["OCTC"] = value; }
        public string OnClientSelectedIndexChanged { get => (string)ViewState["OCSIC"] ?? ""; set => ViewState["OCSIC"] = value; }
        public RenderMode RenderMode { get => (RenderMode?)ViewState["RM"] ?? RenderMode.Classic; set => ViewState["RM"] = value; }
        public WebServiceSettings WebServiceSettings { get; } = new WebServiceSettings();

        public event RadComboBoxSelectedIndexChangedEventHandler SelectedIndexChanged { add => Events.AddHandler(EvChanged, value); remove => Events.RemoveHandler(EvChanged, value); }
        public event RadComboBoxItemsRequestedEventHandler ItemsRequested { add => Events.AddHandler(EvRequested, value); remove => Events.RemoveHandler(EvRequested, value); }

        public int SelectedIndex
        {
            get { for (int i = 0; i < Items.Count; i++) if (Items[i].Selected) return i; return -1; }
            set { for (int i = 0; i < Items.Count; i++) Items[i].Selected = i == value; ViewState["Text"] = null; }
        }
        public RadComboBoxItem SelectedItem => SelectedIndex >= 0 ? Items[SelectedIndex] : null;

        /// <summary>The chosen item's value; set to a value not yet in the list, it is chosen once that item comes.</summary>
        public virtual string SelectedValue
        {
            get => SelectedItem?.Value ?? (string)ViewState["PendingValue"] ?? "";
            set
            {
                var item = Items.FindItemByValue(value);
                ViewState["PendingValue"] = item == null ? value : null;
                SelectedIndex = item?.Index ?? -1;
            }
        }

        /// <summary>The text shown: typed text where custom text is allowed, else the chosen item's text.</summary>
        public virtual string Text
        {
            get => (string)ViewState["Text"] ?? SelectedItem?.Text ?? "";
            set { ViewState["Text"] = value; var item = Items.FindItemByText(value); if (item != null) { SelectedIndex = item.Index; ViewState["Text"] = value; } }
        }

        public virtual void ClearSelection() { foreach (var i in Items) i.Selected = false; ViewState["Text"] = null; ViewState["PendingValue"] = null; }

        protected override void PerformDataBinding(IEnumerable data)
        {
            base.PerformDataBinding(data);
            if (data == null) return;
            string pending = (string)ViewState["PendingValue"];
            foreach (var row in data)
                Items.Add(new RadComboBoxItem(DataHelper.Text(row, DataTextField), DataHelper.Text(row, DataValueField.Length > 0 ? DataValueField : DataTextField)) { DataItem = row });
            if (pending != null) SelectedValue = pending;
        }

        protected override void OnInit(EventArgs e) { base.OnInit(e); Page?.RegisterRequiresPostBack(this); }

        protected override object SaveViewState() => new[] { base.SaveViewState(), Items.Save() };
        protected override void LoadViewState(object savedState)
        {
            if (savedState is object[] s && s.Length == 2) { base.LoadViewState(s[0]); Items.Load(s[1]); }
            else base.LoadViewState(savedState);
        }

        string oldText, oldValue;
        public bool LoadPostData(string postDataKey, NameValueCollection postCollection)
        {
            oldText = Text; oldValue = SelectedValue;
            string value = postCollection[UniqueID], text = postCollection[UniqueID + "$Input"];
            if (value == null && text == null) return false;
            var item = value != null ? Items.FindItemByValue(value) : null;
            // Load on demand: an item the client was sent (by the web service) and chose, which the list doesn't hold yet.
            if (item == null && !string.IsNullOrEmpty(value) && EnableLoadOnDemand) { Items.Add(new RadComboBoxItem(text ?? value, value)); item = Items[Items.Count - 1]; }
            if (item != null) { SelectedIndex = item.Index; ViewState["PendingValue"] = null; }
            else if (value != null && value.Length == 0) ClearSelection();
            // an item its client loaded on demand (from its web service), which the server's items don't hold
            else if (value != null && EnableLoadOnDemand) ViewState["PendingValue"] = value;
            if (text != null && (AllowCustomText || EnableLoadOnDemand) && text != (SelectedItem?.Text ?? "")) ViewState["Text"] = text;
            return Text != oldText || SelectedValue != oldValue;
        }
        public void RaisePostDataChangedEvent() =>
            (Events[EvChanged] as RadComboBoxSelectedIndexChangedEventHandler)?.Invoke(this, new RadComboBoxSelectedIndexChangedEventArgs(Text, SelectedValue));

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            // Load on demand: the items are asked for here, for the text the box holds.
            if (EnableLoadOnDemand && Items.Count == 0 && Events[EvRequested] is RadComboBoxItemsRequestedEventHandler h)
                h(this, new RadComboBoxItemsRequestedEventArgs { Text = (string)ViewState["Text"] ?? "" });
            // registered through the page's script manager where it has one, so that a combo an update panel brings has it too
            if (AsksService && Page != null)
            {
                if (ScriptManager.GetCurrent(Page) != null) ScriptManager.RegisterClientScriptBlock(this, typeof(RadComboBox), "RadComboBoxAsk", ServiceScript, true);
                else Page.ClientScript.RegisterClientScriptBlock(typeof(RadComboBox), "RadComboBoxAsk", ServiceScript, true);
            }
        }

        protected override HtmlTextWriterTag TagKey => HtmlTextWriterTag.Span;
        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID);
            writer.AddAttribute(HtmlTextWriterAttribute.Class, ("RadComboBox " + CssClass).Trim());
            if (AsksService) writer.AddAttribute("data-service", WebServiceSettings.Path.TrimEnd('/') + "/" + WebServiceSettings.Method.TrimStart('/'));
        }

        /// <summary>Whether its items load on demand from the web service its settings name (path and method).</summary>
        bool AsksService => EnableLoadOnDemand && WebServiceSettings.Path.Length > 0 && WebServiceSettings.Method.Length > 0;

        protected override void RenderContents(HtmlTextWriter writer)
        {
            if (AllowCustomText || EnableLoadOnDemand)
            {
                writer.AddAttribute(HtmlTextWriterAttribute.Type, "text");
                writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID + "$Input");
                writer.AddAttribute(HtmlTextWriterAttribute.Value, Text);
                if (EmptyMessage.Length > 0) writer.AddAttribute("placeholder", EmptyMessage);
                if (MaxLength > 0) writer.AddAttribute(HtmlTextWriterAttribute.Maxlength, MaxLength.ToString());
                if (OnClientTextChange.Length > 0) writer.AddAttribute(HtmlTextWriterAttribute.Onchange, $"if(window['{OnClientTextChange}'])window['{OnClientTextChange}'](this,{{}});");
                if (AsksService) { writer.AddAttribute("oninput", "RadComboBoxAsk(this.parentNode)"); writer.AddAttribute("onfocus", "if(!this.parentNode.querySelector('select').value)RadComboBoxAsk(this.parentNode)"); writer.AddAttribute("autocomplete", "off"); }
                writer.RenderBeginTag(HtmlTextWriterTag.Input);
                writer.RenderEndTag();
            }
            writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID);
            if (!Enabled) writer.AddAttribute(HtmlTextWriterAttribute.Disabled, "disabled");
            string change = OnClientSelectedIndexChanged.Length > 0 ? $"if(window['{OnClientSelectedIndexChanged}'])window['{OnClientSelectedIndexChanged}'](this,{{}});" : "";
            if (AsksService)
            {
                change = "RadComboBoxPick(this);" + change;
                if (EnableVirtualScrolling) writer.AddAttribute("onscroll", "RadComboBoxScroll(this)");
            }
            if (AutoPostBack && Page != null) change += Page.ClientScript.GetPostBackEventReference(this, "");
            if (change.Length > 0) writer.AddAttribute(HtmlTextWriterAttribute.Onchange, change);
            writer.RenderBeginTag(HtmlTextWriterTag.Select);
            if (SelectedIndex < 0) writer.Write($"<option value=\"\" selected=\"selected\">{HttpUtility.HtmlEncode(EmptyMessage)}</option>");
            foreach (var item in Items)
                writer.Write($"<option value=\"{HttpUtility.HtmlAttributeEncode(item.Value)}\"{(item.Selected ? " selected=\"selected\"" : "")}{(item.Enabled ? "" : " disabled=\"disabled\"")}>{HttpUtility.HtmlEncode(item.Text)}</option>");
            writer.RenderEndTag();
            // the "more results" box: the service's message, and a click asks the next items
            if (AsksService && ShowMoreResultsBox) writer.Write("<a href=\"#\" class=\"rcbMoreResults\" onclick=\"RadComboBoxAsk(this.parentNode,true);return false;\"></a>");
        }
    }
}
