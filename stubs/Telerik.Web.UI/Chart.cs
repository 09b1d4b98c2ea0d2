// Stands in for Telerik.Web.UI's RadHtmlChart and its series types. The chart holds its series (items given
// in code, or read from DataSource on DataBind through DataFieldY, NameField / XAxis.DataLabelsField and
// ColorField) and renders them plainly: its title, then one table per series of names and values.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Telerik.Web.UI
{
    public class SeriesItem
    {
        public SeriesItem() { }
        public SeriesItem(decimal? yValue) { YValue = yValue; }
        public decimal? YValue { get; set; }
        public string Name { get; set; }
        public System.Drawing.Color BackgroundColor { get; set; }
    }

    public class SeriesLabelsAppearance { public bool Visible { get; set; } = true; public string ClientTemplate { get; set; } = ""; public string DataFormatString { get; set; } = ""; }
    public class SeriesTooltipsAppearance { public bool Visible { get; set; } = true; public string ClientTemplate { get; set; } = ""; }
    public class FillStyle { public System.Drawing.Color BackgroundColor { get; set; } }
    public class SeriesAppearance { public FillStyle FillStyle { get; } = new FillStyle(); }

    /// <summary>What every series has: a name, items, the fields it is bound with, label and tooltip settings.</summary>
    public abstract class SeriesBase
    {
        public string Name { get; set; } = "";
        public List<SeriesItem> Items { get; } = new List<SeriesItem>();
        public string DataFieldY { get; set; } = "";
        public string ColorField { get; set; } = "";
        public SeriesLabelsAppearance LabelsAppearance { get; } = new SeriesLabelsAppearance();
        public SeriesTooltipsAppearance TooltipsAppearance { get; } = new SeriesTooltipsAppearance();
        internal virtual string NameFieldOrNull => null;
    }
    public class PieSeries : SeriesBase { public string NameField { get; set; } = ""; internal override string NameFieldOrNull => NameField; }
    /// <summary>
    /// HoleSize, like ColumnSeries' Gap, Spacing and GroupName, is only stored: this stub draws no
    /// hole, columns or bars, so these values have no effect on what it renders.
    /// </summary>
    public class DonutSeries : PieSeries { public int? HoleSize { get; set; } }
    public class ColumnSeries : SeriesBase { public double? Gap { get; set; } public double? Spacing { get; set; } public string GroupName { get; set; } = ""; }
    public class BarSeries : ColumnSeries { }
    public class LineSeries : SeriesBase { public SeriesAppearance Appearance { get; } = new SeriesAppearance(); }

    public class AxisLabelsAppearance { public int RotationAngle { get; set; } public int Step { get; set; } = 1; public string DataFormatString { get; set; } = ""; }
    public class AxisTitleAppearance { public string Text { get; set; } = ""; }
    internal class AxisItem { public AxisItem(string text) { LabelText = text; } public string LabelText { get; } }
    public enum AxisType { Category, Date }
    /// <summary>
    /// Of an axis, only XAxis.DataLabelsField is used here, to fill the row names when data is
    /// bound; the labels appearance, title, Type and the whole YAxis are never read, unlike in the
    /// real chart.
    /// </summary>
    public class ChartAxis
    {
        public AxisLabelsAppearance LabelsAppearance { get; } = new AxisLabelsAppearance();
        public AxisTitleAppearance TitleAppearance { get; } = new AxisTitleAppearance();
        public string DataLabelsField { get; set; } = "";
        public AxisType Type { get; set; }
        internal List<AxisItem> Items { get; } = new List<AxisItem>();
    }
    public class PlotArea
    {
        public List<SeriesBase> Series { get; } = new List<SeriesBase>();
        public ChartAxis XAxis { get; } = new ChartAxis();
        public ChartAxis YAxis { get; } = new ChartAxis();
    }
    public class ChartTitle { public string Text { get; set; } = ""; }
    public class LegendAppearance { public HtmlChart.ChartLegendPosition Position { get; set; } = HtmlChart.ChartLegendPosition.Right; public bool Visible { get; set; } = true; }
    public class ChartLegend { public LegendAppearance Appearance { get; } = new LegendAppearance(); }

    /// <summary>
    /// Unlike the real RadHtmlChart, which draws its chart in the browser with client script, this
    /// stub writes no graphic at all, only the markup its RenderContents builds.
    /// </summary>
    public class RadHtmlChart : DataBoundControl
    {
        public ChartTitle ChartTitle { get; } = new ChartTitle();
        public PlotArea PlotArea { get; } = new PlotArea();
        public ChartLegend Legend { get; } = new ChartLegend();
        /// <summary>
        /// The Legend settings, OnClientSeriesClicked and each series' LabelsAppearance and
        /// TooltipsAppearance are stored but never read here, so they change nothing in the output,
        /// while the real chart uses them for its legend, labels, tooltips and client click
        /// handler.
        /// </summary>
        public string OnClientSeriesClicked { get; set; } = "";

        // Series bound to data take their items from its rows.
        protected override void PerformDataBinding(IEnumerable data)
        {
            base.PerformDataBinding(data);
            var rows = (data ?? new object[0]).Cast<object>().ToList();
            string labels = PlotArea.XAxis.DataLabelsField;
            if (labels.Length > 0) { PlotArea.XAxis.Items.Clear(); PlotArea.XAxis.Items.AddRange(rows.Select(r => new AxisItem(DataHelper.Text(r, labels)))); }
            foreach (var s in PlotArea.Series.Where(s => s.DataFieldY.Length > 0))
            {
                s.Items.Clear();
                foreach (var r in rows)
                {
                    object y = DataHelper.Eval(r, s.DataFieldY);
                    string name = !string.IsNullOrEmpty(s.NameFieldOrNull) ? DataHelper.Text(r, s.NameFieldOrNull) : labels.Length > 0 ? DataHelper.Text(r, labels) : null;
                    string color = s.ColorField.Length > 0 ? DataHelper.Text(r, s.ColorField) : "";
                    s.Items.Add(new SeriesItem(y == null || y == DBNull.Value ? (decimal?)null : Convert.ToDecimal(y))
                    { Name = name, BackgroundColor = color.Length > 0 ? System.Drawing.ColorTranslator.FromHtml(color) : System.Drawing.Color.Empty });
                }
            }
        }

        protected override HtmlTextWriterTag TagKey => HtmlTextWriterTag.Div;
        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            base.AddAttributesToRender(writer);
            writer.AddAttribute(HtmlTextWriterAttribute.Class, ("RadHtmlChart " + CssClass).Trim());
        }
        protected override void RenderContents(HtmlTextWriter writer)
        {
            if (ChartTitle.Text.Length > 0) writer.Write($"<div class=\"rhcTitle\">{HttpUtility.HtmlEncode(ChartTitle.Text)}</div>");
            foreach (var s in PlotArea.Series)
            {
                writer.Write($"<table class=\"rhcSeries\"><caption>{HttpUtility.HtmlEncode(s.Name)}</caption>");
                for (int i = 0; i < s.Items.Count; i++)
                {
                    var item = s.Items[i];
                    string name = item.Name ?? (i < PlotArea.XAxis.Items.Count ? PlotArea.XAxis.Items[i].LabelText : (i + 1).ToString());
                    string color = item.BackgroundColor.IsEmpty ? "" : $" style=\"color:{System.Drawing.ColorTranslator.ToHtml(item.BackgroundColor)}\"";
                    writer.Write($"<tr{color}><th>{HttpUtility.HtmlEncode(name)}</th><td>{item.YValue}</td></tr>");
                }
                writer.Write("</table>");
            }
        }
    }
}

namespace Telerik.Web.UI.HtmlChart
{
    public enum ChartLegendPosition { Top, Bottom, Left, Right, Custom }
}
