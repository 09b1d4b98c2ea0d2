// Stands in for Telerik.Web.UI's smaller controls that the project uses: RadRotator (a templated, data-bound
// strip of items), RadImageGallery, RadMediaPlayer, RadToolTipManager, RadAutoCompleteBox, RadCalendar
// (over System.Web's Calendar), RadDatePicker and RadColorPicker. Each holds, binds and renders plainly what
// its callers give it and raises the events they handle.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using WebCalendar = System.Web.UI.WebControls.Calendar;

namespace Telerik.Web.UI
{
    // ---- rotator ----
    public enum RotatorScrollDirection { Left = 1, Up = 4 }

    public class RadRotatorItem : ControlItem, INamingContainer, IDataItemContainer
    {
        public object DataItem { get; set; }
        int IDataItemContainer.DataItemIndex => Index;
        int IDataItemContainer.DisplayIndex => Index;
        protected override HtmlTextWriterTag TagKey => HtmlTextWriterTag.Li;
    }

    public class RadRotatorEventArgs : EventArgs
    {
        public RadRotatorEventArgs(RadRotatorItem item) { Item = item; }
        public RadRotatorItem Item { get; }
    }
    public delegate void RadRotatorEventHandler(object sender, RadRotatorEventArgs e);

    /// <summary>Shows one item of its data at a time, turning to the next every FrameDuration milliseconds.</summary>
    public class RadRotator : DataBoundControl, INamingContainer
    {
        static readonly object EvCreated = new object(), EvBound = new object();
        public List<RadRotatorItem> Items { get; } = new List<RadRotatorItem>();
        [PersistenceMode(PersistenceMode.InnerProperty), TemplateContainer(typeof(RadRotatorItem)), System.ComponentModel.Browsable(false)]
        public ITemplate ItemTemplate { get; set; }
        public int FrameDuration { get => (int?)ViewState["FD"] ?? 2000; set => ViewState["FD"] = value; }
        public Unit ItemHeight { get => (Unit?)ViewState["IH"] ?? Unit.Empty; set => ViewState["IH"] = value; }
        public Unit ItemWidth { get => (Unit?)ViewState["IW"] ?? Unit.Empty; set => ViewState["IW"] = value; }
        /// <summary>
        /// ScrollDirection is stored but never read here: items are swapped by hiding one and
        /// showing the next. Telerik scrolls them in the given direction.
        /// </summary>
        public RotatorScrollDirection ScrollDirection { get => (RotatorScrollDirection?)ViewState["SD"] ?? RotatorScrollDirection.Left; set => ViewState["SD"] = value; }
        public event RadRotatorEventHandler ItemCreated { add => Events.AddHandler(EvCreated, value); remove => Events.RemoveHandler(EvCreated, value); }
        public event RadRotatorEventHandler ItemDataBound { add => Events.AddHandler(EvBound, value); remove => Events.RemoveHandler(EvBound, value); }

        protected override void CreateChildControls()
        {
            Controls.Clear(); Items.Clear();
            int count = (int?)ViewState["Count"] ?? 0;
            for (int i = 0; i < count; i++) AddItem(null, i);
        }

        RadRotatorItem AddItem(object data, int index)
        {
            var item = new RadRotatorItem { DataItem = data, Index = index };
            ItemTemplate?.InstantiateIn(item);
            (Events[EvCreated] as RadRotatorEventHandler)?.Invoke(this, new RadRotatorEventArgs(item));
            Controls.Add(item); Items.Add(item);
            return item;
        }

        protected override void PerformDataBinding(IEnumerable data)
        {
            base.PerformDataBinding(data);
            Controls.Clear(); Items.Clear();
            ChildControlsCreated = true;
            int i = 0;
            foreach (var row in data ?? new object[0])
            {
                var item = AddItem(row, i++);
                item.DataBind();
                (Events[EvBound] as RadRotatorEventHandler)?.Invoke(this, new RadRotatorEventArgs(item));
            }
            ViewState["Count"] = i;
        }

        protected override HtmlTextWriterTag TagKey => HtmlTextWriterTag.Div;
        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            base.AddAttributesToRender(writer);
            writer.AddAttribute(HtmlTextWriterAttribute.Class, ("RadRotator " + CssClass).Trim());
            writer.AddStyleAttribute(HtmlTextWriterStyle.Overflow, "hidden");
        }
        protected override void RenderContents(HtmlTextWriter writer)
        {
            writer.Write("<ul style=\"list-style:none;margin:0;padding:0\">");
            foreach (var item in Items)
            {
                if (!ItemHeight.IsEmpty) item.Height = ItemHeight;
                if (!ItemWidth.IsEmpty) item.Width = ItemWidth;
                if (item.Index > 0) item.Style["display"] = "none";
                item.RenderControl(writer);
            }
            writer.Write("</ul>");
            if (Items.Count > 1 && FrameDuration > 0)
                writer.Write($"<script type=\"text/javascript\">(function(){{var r=document.getElementById('{ClientID}'),n=0;setInterval(function(){{var l=r.getElementsByTagName('ul')[0].children;" +
                    $"l[n].style.display='none';n=(n+1)%l.length;l[n].style.display='';}},{FrameDuration});}})();</script>");
        }
    }

    // ---- image gallery, media player ----
    public enum ImageGalleryResizeMode { Fit, Stretch }

    public class ImageGalleryItem
    {
        public string ImageUrl { get; set; }
        public string ThumbnailUrl { get; set; }
        public string Title { get; set; }
        public string Description { get; set; }
    }
    public class ImageGalleryTemplateItem : ImageGalleryItem { public ITemplate ContentTemplate { get; set; } }

    public class ImageGalleryImageAreaSettings { public ImageGalleryResizeMode ResizeMode { get; set; } public bool ShowDescriptionBox { get; set; } = true; }
    public class ImageGalleryThumbnailsAreaSettings { public Unit Height { get; set; } public Unit ThumbnailHeight { get; set; } public Unit ThumbnailWidth { get; set; } }
    public class ImageGalleryToolbarSettings
    {
        public string EnterFullScreenButtonText { get; set; } public string ExitFullScreenButtonText { get; set; }
        public string HideThumbnailsButtonText { get; set; } public string ShowThumbnailsButtonText { get; set; }
        public string ItemsCounterFormat { get; set; } public string PauseButtonText { get; set; } public string PlayButtonText { get; set; }
    }
    public class ImageGalleryAnimationSettings { public int SlideshowSlideDuration { get; set; } = 3000; }
    public class ImageGalleryClientSettings { public ImageGalleryAnimationSettings AnimationSettings { get; } = new ImageGalleryAnimationSettings(); }

    /// <summary>Shows its images (and template items) one at a time over a strip of thumbnails.</summary>
    public class RadImageGallery : WebControl, INamingContainer
    {
        public RadImageGallery() : base(HtmlTextWriterTag.Div) { }
        public List<ImageGalleryItem> Items { get; } = new List<ImageGalleryItem>();
        public ImageGalleryImageAreaSettings ImageAreaSettings { get; } = new ImageGalleryImageAreaSettings();
        public ImageGalleryThumbnailsAreaSettings ThumbnailsAreaSettings { get; } = new ImageGalleryThumbnailsAreaSettings();
        /// <summary>
        /// ToolbarSettings, ClientSettings and ThumbnailsAreaSettings.Height are never read in this
        /// stub, so there is no toolbar and no slideshow. Telerik's gallery uses these settings for
        /// those parts.
        /// </summary>
        public ImageGalleryToolbarSettings ToolbarSettings { get; } = new ImageGalleryToolbarSettings();
        public ImageGalleryClientSettings ClientSettings { get; } = new ImageGalleryClientSettings();

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            Controls.Clear();
            int n = 0;
            foreach (var item in Items)
            {
                var frame = new Panel { CssClass = "rigItem" };
                if (n++ > 0) frame.Style["display"] = "none";
                if (item is ImageGalleryTemplateItem t && t.ContentTemplate != null) t.ContentTemplate.InstantiateIn(frame);
                else
                {
                    var img = new System.Web.UI.WebControls.Image { ImageUrl = item.ImageUrl, AlternateText = item.Title ?? "" };
                    if (ImageAreaSettings.ResizeMode == ImageGalleryResizeMode.Stretch) { img.Width = Unit.Percentage(100); img.Height = Unit.Percentage(100); }
                    frame.Controls.Add(img);
                    if (ImageAreaSettings.ShowDescriptionBox) frame.Controls.Add(new LiteralControl($"<div class=\"rigDescription\"><b>{HttpUtility.HtmlEncode(item.Title)}</b> {HttpUtility.HtmlEncode(item.Description)}</div>"));
                }
                Controls.Add(frame);
            }
        }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            writer.Write("<div class=\"rigImageArea\">");
            base.RenderContents(writer);
            writer.Write("</div><div class=\"rigThumbnailsArea\">");
            int n = 0;
            foreach (var item in Items)
                writer.Write($"<a href=\"#\" onclick=\"var f=this.parentNode.previousSibling.children;for(var i=0;i<f.length;i++)f[i].style.display=i=={n++}?'':'none';return false;\">" +
                    $"<img src=\"{HttpUtility.HtmlAttributeEncode(ResolveUrl(item.ThumbnailUrl ?? ""))}\" width=\"{ThumbnailsAreaSettings.ThumbnailWidth}\" height=\"{ThumbnailsAreaSettings.ThumbnailHeight}\" alt=\"\" /></a>");
            writer.Write("</div>");
        }
    }

    public class MediaPlayerToolBar
    {
        public WebControl HDButton { get; } = new WebControl(HtmlTextWriterTag.Span);
        public WebControl SubtitlesButton { get; } = new WebControl(HtmlTextWriterTag.Span);
    }

    /// <summary>Plays its Source in the browser's own video player.</summary>
    public class RadMediaPlayer : WebControl
    {
        /// <summary>
        /// The browser's plain video element is rendered, and ToolBar and RenderMode are ignored.
        /// Telerik draws its own player and toolbar.
        /// </summary>
        public RadMediaPlayer() : base("video") { }
        public string Source { get; set; } = "";
        public string Title { get; set; } = "";
        public RenderMode RenderMode { get; set; }
        public MediaPlayerToolBar ToolBar { get; } = new MediaPlayerToolBar();
        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            base.AddAttributesToRender(writer);
            writer.AddAttribute("controls", "controls");
            writer.AddAttribute(HtmlTextWriterAttribute.Src, ResolveUrl(Source));
            writer.AddAttribute(HtmlTextWriterAttribute.Title, Title);
        }
    }

    // ---- tooltips ----
    public class ToolTipTargetControl
    {
        public ToolTipTargetControl(string targetControlID, string value, bool isClientID) { TargetControlID = targetControlID; Value = value; IsClientID = isClientID; }
        internal string TargetControlID { get; }
        public string Value { get; }
        internal bool IsClientID { get; }
    }
    public class ToolTipTargetControlCollection : List<ToolTipTargetControl>
    {
        public void Add(string targetControlID, string value, bool isClientID) => Add(new ToolTipTargetControl(targetControlID, value, isClientID));
    }

    /// <summary>Gives each target element its value as a data-tooltip-value attribute and tooltip.</summary>
    public class RadToolTipManager : WebControl
    {
        public ToolTipTargetControlCollection TargetControls { get; } = new ToolTipTargetControlCollection();
        /// <summary>
        /// This stub only sets the title and a data attribute on each target, with no styled popup.
        /// Telerik's manager shows its own tooltip for each target.
        /// </summary>
        protected override void Render(HtmlTextWriter writer)
        {
            if (TargetControls.Count == 0) return;
            writer.Write("<script type=\"text/javascript\">(function(){var t=" +
                "[" + string.Join(",", TargetControls.Select(c => $"[{HttpUtility.JavaScriptStringEncode(c.IsClientID ? c.TargetControlID : (NamingContainer.FindControl(c.TargetControlID)?.ClientID ?? c.TargetControlID), true)},{HttpUtility.JavaScriptStringEncode(c.Value, true)}]")) + "];" +
                "var go=function(){for(var i=0;i<t.length;i++){var e=document.getElementById(t[i][0]);if(e){e.setAttribute('data-tooltip-value',t[i][1]);if(!e.title)e.title=t[i][1];}}};" +
                "if(document.readyState!=='loading')go();else document.addEventListener('DOMContentLoaded',go);})();</script>");
        }
    }

    // ---- auto complete ----
    public class AutoCompleteBoxEntry
    {
        public AutoCompleteBoxEntry() { }
        public AutoCompleteBoxEntry(string text, string value) { Text = text; Value = value; }
        public string Text { get; set; } = "";
        public string Value { get; set; } = "";
    }

    /// <summary>The reply of an auto-complete web method; the program only declares a field of it.</summary>
    public class AutoCompleteBoxData { }

    public class AutoCompleteEntryEventArgs : EventArgs
    {
        public AutoCompleteEntryEventArgs(AutoCompleteBoxEntry entry) { Entry = entry; }
        public AutoCompleteBoxEntry Entry { get; }
    }
    public delegate void AutoCompleteEntryEventHandler(object sender, AutoCompleteEntryEventArgs e);

    /// <summary>A box of entries: typed text becomes an entry (with the value of the matching data row, if any).</summary>
    public class RadAutoCompleteBox : WebControl, IPostBackDataHandler, IPostBackEventHandler
    {
        static readonly object EvAdded = new object(), EvRemoved = new object();
        public RadAutoCompleteBox() : base(HtmlTextWriterTag.Div) { }
        public List<AutoCompleteBoxEntry> Entries { get; private set; } = new List<AutoCompleteBoxEntry>();
        public object DataSource { get; set; }
        public string DataTextField { get; set; } = "";
        public string DataValueField { get; set; } = "";
        /// <summary>Text typed in the box that is not an entry yet.</summary>
        public string Text { get => (string)ViewState["Text"] ?? ""; set => ViewState["Text"] = value; }
        public event AutoCompleteEntryEventHandler EntryAdded { add => Events.AddHandler(EvAdded, value); remove => Events.RemoveHandler(EvAdded, value); }
        public event AutoCompleteEntryEventHandler EntryRemoved { add => Events.AddHandler(EvRemoved, value); remove => Events.RemoveHandler(EvRemoved, value); }

        protected override void OnInit(EventArgs e) { base.OnInit(e); Page?.RegisterRequiresPostBack(this); }
        protected override object SaveViewState() => new object[] { base.SaveViewState(), Entries.Select(x => new[] { x.Text, x.Value }).ToArray() };
        protected override void LoadViewState(object savedState)
        {
            var s = (object[])savedState;
            base.LoadViewState(s[0]);
            Entries = ((string[][])s[1]).Select(x => new AutoCompleteBoxEntry(x[0], x[1])).ToList();
        }

        AutoCompleteBoxEntry added;
        public bool LoadPostData(string postDataKey, NameValueCollection postCollection)
        {
            string typed = postCollection[UniqueID]?.Trim();
            if (string.IsNullOrEmpty(typed)) { Text = ""; return false; }
            var choices = ViewState["Choices"] as Pair[] ?? new Pair[0];
            var match = choices.FirstOrDefault(c => string.Equals((string)c.First, typed, StringComparison.CurrentCultureIgnoreCase));
            added = new AutoCompleteBoxEntry(match != null ? (string)match.First : typed, match != null ? (string)match.Second : "");
            Entries.Add(added);
            Text = "";
            return true;
        }
        public void RaisePostDataChangedEvent() => (Events[EvAdded] as AutoCompleteEntryEventHandler)?.Invoke(this, new AutoCompleteEntryEventArgs(added));

        public void RaisePostBackEvent(string eventArgument)
        {
            int i = int.Parse(eventArgument);
            if (i < 0 || i >= Entries.Count) return;
            var entry = Entries[i];
            Entries.RemoveAt(i);
            (Events[EvRemoved] as AutoCompleteEntryEventHandler)?.Invoke(this, new AutoCompleteEntryEventArgs(entry));
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            // Every row of DataSource is sent with the page as a datalist and filtered by the
            // browser. Telerik looks up matches as the user types.
            if (DataSource != null)
                ViewState["Choices"] = DataHelper.Rows(DataSource).Cast<object>()
                    .Select(r => new Pair(DataHelper.Text(r, DataTextField), DataHelper.Text(r, DataValueField.Length > 0 ? DataValueField : DataTextField))).ToArray();
        }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            for (int i = 0; i < Entries.Count; i++)
                writer.Write($"<span class=\"racToken\">{HttpUtility.HtmlEncode(Entries[i].Text)} <a href=\"{Page?.ClientScript.GetPostBackClientHyperlink(this, i.ToString())}\">&#10005;</a></span> ");
            writer.Write($"<input type=\"text\" name=\"{UniqueID}\" value=\"{HttpUtility.HtmlAttributeEncode(Text)}\" list=\"{ClientID}_list\" />");
            writer.Write($"<datalist id=\"{ClientID}_list\">");
            foreach (Pair c in ViewState["Choices"] as Pair[] ?? new Pair[0]) writer.Write($"<option value=\"{HttpUtility.HtmlAttributeEncode((string)c.First)}\"></option>");
            writer.Write("</datalist>");
        }
    }

    // ---- calendar and date picker ----
    /// <summary>A month calendar: System.Web's Calendar, with Telerik's events and selected dates.</summary>
    public class RadCalendar : WebControl, INamingContainer
    {
        static readonly object EvDay = new object(), EvSel = new object(), EvView = new object();
        readonly WebCalendar inner = new WebCalendar { ID = "cal" };
        public RadCalendar()
        {
            inner.DayRender += (s, e) => (Events[EvDay] as Calendar.DayRenderEventHandler)?.Invoke(this, new Calendar.DayRenderEventArgs(e.Cell, new Calendar.RadCalendarDay(e.Day.Date)));
            inner.SelectionChanged += (s, e) => (Events[EvSel] as Calendar.SelectedDatesEventHandler)?.Invoke(this, new Calendar.SelectedDatesEventArgs(SelectedDates));
            inner.VisibleMonthChanged += (s, e) => (Events[EvView] as Calendar.DefaultViewChangedEventHandler)?.Invoke(this,
                new Calendar.DefaultViewChangedEventArgs(new Calendar.View.MonthView(e.NewDate)));
        }
        protected override void CreateChildControls() { Controls.Clear(); Controls.Add(inner); }
        public DateTime FocusedDate { get { EnsureChildControls(); return inner.VisibleDate == DateTime.MinValue ? (inner.SelectedDate == DateTime.MinValue ? DateTime.Today : inner.SelectedDate) : inner.VisibleDate; } set { EnsureChildControls(); inner.VisibleDate = value; } }
        public DateTime SelectedDate { get { EnsureChildControls(); return inner.SelectedDate; } set { EnsureChildControls(); inner.SelectedDate = value; } }
        public Calendar.DateTimeCollection SelectedDates { get { EnsureChildControls(); return new Calendar.DateTimeCollection(inner.SelectedDates.Cast<DateTime>()); } }
        public event Calendar.DayRenderEventHandler DayRender { add => Events.AddHandler(EvDay, value); remove => Events.RemoveHandler(EvDay, value); }
        public event Calendar.SelectedDatesEventHandler SelectionChanged { add => Events.AddHandler(EvSel, value); remove => Events.RemoveHandler(EvSel, value); }
        public event Calendar.DefaultViewChangedEventHandler DefaultViewChanged { add => Events.AddHandler(EvView, value); remove => Events.RemoveHandler(EvView, value); }
    }

    public class DateInput { public string Text { get; set; } = ""; public string DateFormat { get; set; } = CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern; }
    public class DatePickerClientEvents { public string OnDateSelected { get; set; } = ""; }

    /// <summary>A date box: shows SelectedDate in DateInput.DateFormat and reads the posted text back within MinDate..MaxDate.</summary>
    [ValidationProperty("ValidationDate")]
    public class RadDatePicker : WebControl, IPostBackDataHandler
    {
        public RadDatePicker() : base(HtmlTextWriterTag.Span) { }
        /// <summary>What validators read: the chosen date, or "" without one.</summary>
        public string ValidationDate => SelectedDate?.ToString("yyyy-MM-dd-HH-mm-ss") ?? "";
        public DateInput DateInput { get; } = new DateInput();
        public DatePickerClientEvents ClientEvents { get; } = new DatePickerClientEvents();
        public RenderMode RenderMode { get; set; }
        public DateTime MinDate { get => (DateTime?)ViewState["Min"] ?? new DateTime(1980, 1, 1); set => ViewState["Min"] = value; }
        public DateTime MaxDate { get => (DateTime?)ViewState["Max"] ?? new DateTime(2099, 12, 31); set => ViewState["Max"] = value; }
        public DateTime? SelectedDate
        {
            get => (DateTime?)ViewState["Date"];
            set { ViewState["Date"] = value; DateInput.Text = value?.ToString(DateInput.DateFormat) ?? ""; }
        }

        protected override void OnInit(EventArgs e) { base.OnInit(e); Page?.RegisterRequiresPostBack(this); }
        public bool LoadPostData(string postDataKey, NameValueCollection postCollection)
        {
            string text = postCollection[UniqueID];
            if (text == null) return false;
            var old = SelectedDate;
            DateTime d;
            bool ok = DateTime.TryParseExact(text.Trim(), DateInput.DateFormat, CultureInfo.CurrentCulture, DateTimeStyles.None, out d) || DateTime.TryParse(text, out d);
            ViewState["Date"] = ok && d >= MinDate && d <= MaxDate ? d : (DateTime?)null;
            DateInput.Text = text;
            return old != SelectedDate;
        }
        /// <summary>
        /// This body is empty and the stub has no SelectedDateChanged event. Telerik's picker
        /// raises that event here when the posted date differs.
        /// </summary>
        public void RaisePostDataChangedEvent() { }
        protected override void RenderContents(HtmlTextWriter writer)
        {
            string change = ClientEvents.OnDateSelected.Length > 0 ? $" onchange=\"if(window['{ClientEvents.OnDateSelected}'])window['{ClientEvents.OnDateSelected}'](this,null);\"" : "";
            // Only a text box is rendered, without the popup calendar button of Telerik's picker.
            writer.Write($"<input type=\"text\" id=\"{ClientID}_dateInput\" name=\"{UniqueID}\" value=\"{HttpUtility.HtmlAttributeEncode(DateInput.Text.Length > 0 ? DateInput.Text : SelectedDate?.ToString(DateInput.DateFormat) ?? "")}\" placeholder=\"{HttpUtility.HtmlAttributeEncode(DateInput.DateFormat)}\"{change}{(Enabled ? "" : " disabled=\"disabled\"")} />");
        }
    }

    // ---- color picker ----
    [Flags] public enum PaletteModes { WebPalette = 1, HSV = 8 }
    public class ColorPickerLocalization
    {
        public string ApplyButtonText { get; set; } public string BlankColorText { get; set; } public string CancelButtonText { get; set; }
        public string CurrentColorText { get; set; } public string CustomColor { get; set; } public string NoColorText { get; set; }
        public string OkButtonText { get; set; } public string PickColorText { get; set; } public string RecentColors { get; set; }
    }

    /// <summary>A color box: renders the browser's color input and reads the chosen color back.</summary>
    public class RadColorPicker : WebControl, IPostBackDataHandler
    {
        public RadColorPicker() : base(HtmlTextWriterTag.Span) { }
        public Color SelectedColor { get => (Color?)ViewState["Color"] ?? Color.Empty; set => ViewState["Color"] = value; }
        /// <summary>
        /// PaletteModes, ShowIcon, RenderMode and Localization are only stored, and the browser's
        /// own color chooser stands in for Telerik's palette.
        /// </summary>
        public PaletteModes PaletteModes { get; set; } = PaletteModes.WebPalette;
        public bool ShowIcon { get; set; }
        public RenderMode RenderMode { get; set; }
        public ColorPickerLocalization Localization { get; } = new ColorPickerLocalization();
        protected override void OnInit(EventArgs e) { base.OnInit(e); Page?.RegisterRequiresPostBack(this); }
        public bool LoadPostData(string postDataKey, NameValueCollection postCollection)
        {
            string v = postCollection[UniqueID];
            if (string.IsNullOrEmpty(v)) return false;
            SelectedColor = ColorTranslator.FromHtml(v);
            // This method always returns false, so no change event follows a post. Telerik's
            // picker raises ColorChanged when the color changes.
            return false;
        }
        public void RaisePostDataChangedEvent() { }
        protected override void RenderContents(HtmlTextWriter writer) =>
            writer.Write($"<input type=\"color\" name=\"{UniqueID}\" value=\"{(SelectedColor.IsEmpty ? "#000000" : "#" + SelectedColor.R.ToString("x2") + SelectedColor.G.ToString("x2") + SelectedColor.B.ToString("x2"))}\" />");
    }
}

namespace Telerik.Web.UI.Calendar
{
    public class RadDate { public RadDate(DateTime date) { Date = date; } public DateTime Date { get; } }
    public class RadCalendarDay { public RadCalendarDay(DateTime date) { Date = date; } public DateTime Date { get; } }

    public class DateTimeCollection : IEnumerable<RadDate>
    {
        readonly List<RadDate> dates;
        internal DateTimeCollection(IEnumerable<DateTime> dates) { this.dates = dates.Select(d => new RadDate(d)).ToList(); }
        public int Count => dates.Count;
        public RadDate this[int index] => dates[index];
        public RadDate this[RadDate date] => dates.FirstOrDefault(d => d.Date == date.Date);
        public IEnumerator<RadDate> GetEnumerator() => dates.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class DayRenderEventArgs : EventArgs
    {
        public DayRenderEventArgs(TableCell cell, RadCalendarDay day) { Cell = cell; Day = day; }
        public TableCell Cell { get; }
        public RadCalendarDay Day { get; }
    }
    public delegate void DayRenderEventHandler(object sender, DayRenderEventArgs e);

    public class SelectedDatesEventArgs : EventArgs
    {
        public SelectedDatesEventArgs(DateTimeCollection selectedDates) { SelectedDates = selectedDates; }
        public DateTimeCollection SelectedDates { get; }
    }
    public delegate void SelectedDatesEventHandler(object sender, SelectedDatesEventArgs e);

    public class DefaultViewChangedEventArgs : EventArgs
    {
        public DefaultViewChangedEventArgs(View.MonthView newView) { NewView = newView; }
        public View.MonthView NewView { get; }
    }
    public delegate void DefaultViewChangedEventHandler(object sender, DefaultViewChangedEventArgs e);
}

namespace Telerik.Web.UI.Calendar.View
{
    public class MonthView
    {
        public MonthView(DateTime date) { MonthStartDate = new DateTime(date.Year, date.Month, 1); }
        public DateTime MonthStartDate { get; }
    }
}
