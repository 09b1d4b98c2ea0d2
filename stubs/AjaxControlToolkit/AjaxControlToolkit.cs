// Stands in for AjaxControlToolkit's CascadingDropDown helpers (the name/value pairs that the cascading-list
// web services return, and the parsing of the "key:value;key:value;" string the client sends them) and for
// the AutoCompleteExtender type that DrataVia.SelbeRa.UI's DatePicker keeps a slot for.
using System;
using System.Collections.Specialized;
using System.Web.UI;

namespace AjaxControlToolkit
{
    /// <summary>One entry of a cascading list: the text shown and the value posted.</summary>
    [Serializable]
    public class CascadingDropDownNameValue
    {
        public string name;
        public string value;
        public CascadingDropDownNameValue(string name, string value) { this.name = name; this.value = value; }
    }

    public static class CascadingDropDown
    {
        /// <summary>The values chosen in the parent lists, sent as "category:value;category:value;", by category.</summary>
        public static StringDictionary ParseKnownCategoryValuesString(string knownCategoryValues)
        {
            var result = new StringDictionary();
            if (knownCategoryValues == null) return result;
            foreach (var pair in knownCategoryValues.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
            {
                int colon = pair.IndexOf(':');
                if (colon > 0) result[pair.Substring(0, colon)] = pair.Substring(colon + 1);
            }
            return result;
        }
    }

    /// <summary>An extender that offers completions for a text box; the project only keeps a reference to one.</summary>
    public class AutoCompleteExtender : Control { }
}
