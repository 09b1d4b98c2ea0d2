// Stands in for Telerik.Web.UI's shared pieces: ControlItem (the base of tabs, combo/list items, nodes,
// rotator items), the RenderMode setting, and the data-source helpers the controls share.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Telerik.Web.UI
{
    public enum RenderMode { Auto, Classic, Lightweight, Native }

    /// <summary>An item held by a list-like control: text, value, selection and its place in the list.</summary>
    public class ControlItem : WebControl
    {
        public ControlItem() : base(HtmlTextWriterTag.Span) { }
        public virtual string Text { get => (string)ViewState["Text"] ?? ""; set => ViewState["Text"] = value; }
        public virtual string Value { get => (string)ViewState["Value"] ?? ""; set => ViewState["Value"] = value; }
        public bool Selected { get => (bool?)ViewState["Selected"] ?? false; set => ViewState["Selected"] = value; }
        public string ImageUrl { get => (string)ViewState["ImageUrl"] ?? ""; set => ViewState["ImageUrl"] = value; }
        public int Index { get; internal set; } = -1;
        internal object Owner;

        // Plain state for owners that keep their items in their own view state.
        internal virtual object[] SaveItem() => new object[] { Text, Value, Selected, ImageUrl };
        internal virtual void LoadItem(object[] s) { Text = (string)s[0]; Value = (string)s[1]; Selected = (bool)s[2]; ImageUrl = (string)s[3]; }
    }

    /// <summary>Items of one control, kept in order; each item knows its index and owner.</summary>
    public class ControlItemCollection<T> : Collection<T> where T : ControlItem, new()
    {
        internal readonly object Owner;
        internal ControlItemCollection(object owner) { Owner = owner; }
        protected override void InsertItem(int index, T item) { item.Owner = Owner; base.InsertItem(index, item); Reindex(); }
        protected override void RemoveItem(int index) { base.RemoveItem(index); Reindex(); }
        protected override void SetItem(int index, T item) { item.Owner = Owner; base.SetItem(index, item); Reindex(); }
        protected override void ClearItems() { base.ClearItems(); }
        void Reindex() { for (int i = 0; i < Count; i++) this[i].Index = i; }
        public void AddRange(IEnumerable<T> items) { foreach (var i in items.ToList()) Add(i); }
        public T FindItemByValue(string value) => this.FirstOrDefault(i => i.Value == value);
        public T FindItemByText(string text) => this.FirstOrDefault(i => i.Text == text);

        internal object Save() => this.Select(i => (object)i.SaveItem()).ToArray();
        // Items declared in markup are there already: their state is laid over them; others are made anew.
        internal void Load(object state)
        {
            if (!(state is object[] all)) return;
            if (Count != all.Length) { Clear(); foreach (object[] s in all) { var i = new T(); i.LoadItem(s); Add(i); } }
            else for (int n = 0; n < all.Length; n++) this[n].LoadItem((object[])all[n]);
        }
    }

    internal static class DataHelper
    {
        /// <summary>The rows of a data source: a DataTable's or DataSet's first table's rows, a list, any enumerable.</summary>
        public static IEnumerable Rows(object source)
        {
            switch (source)
            {
                case null: return new object[0];
                case DataSet ds: return ds.Tables.Count > 0 ? (IEnumerable)ds.Tables[0].DefaultView : new object[0];
                case DataTable dt: return dt.DefaultView;
                case IListSource ls: return ls.GetList();
                case IEnumerable e: return e;
                default: return new[] { source };
            }
        }

        public static object Eval(object item, string field)
        {
            if (item == null || string.IsNullOrEmpty(field)) return item;
            if (item is DataRowView rv) return rv.Row.Table.Columns.Contains(field) ? rv[field] : null;
            if (item is DataRow r) return r.Table.Columns.Contains(field) ? r[field] : null;
            if (item is IDictionary d) return d.Contains(field) ? d[field] : null;
            return DataBinder.Eval(item, field);
        }

        public static string Text(object item, string field, string format = null)
        {
            object v = Eval(item, field);
            if (v == null || v == DBNull.Value) return "";
            return string.IsNullOrEmpty(format) ? Convert.ToString(v) : string.Format(format, v);
        }
    }
}
