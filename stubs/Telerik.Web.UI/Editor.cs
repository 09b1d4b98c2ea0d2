// Stands in for Telerik.Web.UI's RadEditor, its tools, snippets, file-manager settings and the
// Widgets.FileSystemContentProvider its file dialogs use. The editor holds its HTML Content in view state,
// renders it in a <textarea> (or as HTML when only Preview mode is on), posted encoded in a hidden field, with its snippets and drop-down
// tools as pickers that insert their value and its other tools (from its tools file or added) as buttons
// that run the page's client command of that name, takes the posted HTML back (dropping <script> blocks
// unless scripts are allowed) and raises TextChanged.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Telerik.Web.UI
{
    [Flags] public enum EditModes { Design = 1, Html = 2, Preview = 4, All = 7 }
    public enum EditorNewLineModes { Br, P }
    public enum EditorToolbarMode { Default, Floating }
    [Flags]
    public enum EditorFilters { RemoveScripts = 1, ConvertToXhtml = 2, IndentHTMLContent = 4, EncodeScripts = 8, ConvertCharactersToEntities = 16, RemoveExtraBrakes = 32, FixNestedLists = 64 }

    public class EditorTool
    {
        public EditorTool() { }
        public EditorTool(string name) { Name = name; }
        public string Name { get; set; } = "";
        public string Text { get; set; } = "";
        public string ImageUrl { get; set; } = "";
        public bool ShowText { get; set; }
        public Dictionary<string, string> Attributes { get; } = new Dictionary<string, string>();
    }

    public class EditorNameValueItem
    {
        public EditorNameValueItem(string name, string value) { Name = name; Value = value; }
        public string Name { get; set; }
        public string Value { get; set; }
    }

    public class EditorNameValueCollection : List<EditorNameValueItem>
    {
        public void Add(string name, string value) => Add(new EditorNameValueItem(name, value));
    }

    public class EditorDropDown : EditorTool
    {
        public EditorDropDown(string name) : base(name) { }
        public EditorNameValueCollection Items { get; } = new EditorNameValueCollection();
    }

    public class EditorToolGroup
    {
        public string Tag { get; set; } = "";
        public Dictionary<string, string> Attributes { get; } = new Dictionary<string, string>();
        public List<EditorTool> Tools { get; } = new List<EditorTool>();
        public EditorTool FindTool(string name) => Tools.FirstOrDefault(t => t.Name == name);
    }

    public class EditorSnippet : EditorNameValueItem { public EditorSnippet(string name, string value) : base(name, value) { } }
    public class EditorSnippetCollection : List<EditorSnippet>
    {
        public void Add(string name, string value) => Add(new EditorSnippet(name, value));
    }

    public class EditorModule { public string Name { get; set; } = ""; }
    public class SpellCheckSettings { public bool AllowAddCustom { get; set; } = true; }

    /// <summary>Settings of one of the editor's file dialogs.</summary>
    public class FileManagerDialogConfiguration
    {
        public string[] ViewPaths { get; set; } = new string[0];
        public string[] UploadPaths { get; set; } = new string[0];
        public string[] DeletePaths { get; set; } = new string[0];
        public string[] SearchPatterns { get; set; } = new[] { "*.*" };
        public int MaxUploadFileSize { get; set; } = 204800;
        public string ContentProviderTypeName { get; set; } = "";
    }
    public class ImageManagerDialogConfiguration : FileManagerDialogConfiguration { public bool EnableImageEditor { get; set; } = true; }

    public class RadEditor : WebControl, IPostBackDataHandler
    {
        static readonly object EvChanged = new object();
        public RadEditor() : base(HtmlTextWriterTag.Div) { }

        /// <summary>The HTML the editor holds.</summary>
        public virtual string Content { get => (string)ViewState["Content"] ?? ""; set => ViewState["Content"] = value; }
        public string Html { get => Content; set => Content = value; }
        public string Text => Regex.Replace(Content, "<[^>]*>", "");
        public EditModes EditModes { get => (EditModes?)ViewState["EditModes"] ?? EditModes.All; set => ViewState["EditModes"] = value; }
        public EditorNewLineModes NewLineMode { get => (EditorNewLineModes?)ViewState["NLM"] ?? EditorNewLineModes.P; set => ViewState["NLM"] = value; }
        public EditorToolbarMode ToolbarMode { get; set; }
        public bool AllowScripts { get => (bool?)ViewState["AllowScripts"] ?? false; set => ViewState["AllowScripts"] = value; }
        public bool EnableResize { get; set; } = true;
        public string Language { get; set; } = "en-US";
        public string LocalizationPath { get; set; } = "";
        public string ToolsFile { get; set; } = "";
        public string OnClientLoad { get; set; } = "";
        public string OnClientModeChange { get; set; } = "";
        public string OnClientPasteHtml { get; set; } = "";
        public string OnClientSelectionChange { get; set; } = "";
        public string OnClientCommandExecuting { get; set; } = "";
        EditorFilters ContentFilters { get => (EditorFilters?)ViewState["Filters"] ?? EditorFilters.RemoveScripts | EditorFilters.ConvertToXhtml | EditorFilters.EncodeScripts; set => ViewState["Filters"] = value; }
        public void EnableFilter(EditorFilters filter) => ContentFilters |= filter;
        public void DisableFilter(EditorFilters filter) => ContentFilters &= ~filter;

        /// <summary>The tool groups: those of the tools file (its &lt;tools name tag&gt; with their &lt;tool name&gt;s), read on first use, and those added.</summary>
        public List<EditorToolGroup> Tools { get { if (tools == null) tools = ReadToolsFile(); return tools; } }
        List<EditorToolGroup> tools;
        List<EditorToolGroup> ReadToolsFile()
        {
            var groups = new List<EditorToolGroup>();
            string file = ToolsFile.Length > 0 && HttpContext.Current != null ? HttpContext.Current.Server.MapPath(ToolsFile) : null;
            if (file == null || !File.Exists(file)) return groups;
            var doc = new System.Xml.XmlDocument();
            doc.Load(file);
            foreach (System.Xml.XmlElement t in doc.DocumentElement.SelectNodes("tools"))
            {
                var group = new EditorToolGroup { Tag = t.GetAttribute("tag") };
                foreach (System.Xml.XmlElement tool in t.SelectNodes("tool")) group.Tools.Add(new EditorTool(tool.GetAttribute("name")) { Text = tool.GetAttribute("text") });
                groups.Add(group);
            }
            return groups;
        }
        /// <summary>(Mono's System.Web has no Control.ValidateRequestMode; the editor keeps the setting.)</summary>
        public new ValidateRequestMode ValidateRequestMode { get; set; }
        public EditorTool FindTool(string name) => Tools.Select(g => g.FindTool(name)).FirstOrDefault(t => t != null);
        public EditorSnippetCollection Snippets { get; } = new EditorSnippetCollection();
        public List<EditorModule> Modules { get; } = new List<EditorModule>();
        public SpellCheckSettings SpellCheckSettings { get; } = new SpellCheckSettings();
        public ImageManagerDialogConfiguration ImageManager { get; set; } = new ImageManagerDialogConfiguration();
        public FileManagerDialogConfiguration DocumentManager { get; set; } = new FileManagerDialogConfiguration();
        public FileManagerDialogConfiguration FlashManager { get; set; } = new FileManagerDialogConfiguration();
        public FileManagerDialogConfiguration MediaManager { get; set; } = new FileManagerDialogConfiguration();
        public FileManagerDialogConfiguration TemplateManager { get; set; } = new FileManagerDialogConfiguration();

        public event EventHandler TextChanged { add => Events.AddHandler(EvChanged, value); remove => Events.RemoveHandler(EvChanged, value); }

        protected override void OnInit(EventArgs e) { base.OnInit(e); Page?.RegisterRequiresPostBack(this); }

        public bool LoadPostData(string postDataKey, NameValueCollection postCollection)
        {
            string posted = postCollection[UniqueID];
            if (posted == null) return false;
            posted = Uri.UnescapeDataString(posted);
            if (!AllowScripts && (ContentFilters & EditorFilters.RemoveScripts) != 0)
                posted = Regex.Replace(posted, @"<script\b[^>]*>[\s\S]*?</script\s*>", "", RegexOptions.IgnoreCase);
            if (posted == Content) return false;
            Content = posted;
            return true;
        }
        public void RaisePostDataChangedEvent() => (Events[EvChanged] as EventHandler)?.Invoke(this, EventArgs.Empty);

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            base.AddAttributesToRender(writer);
            writer.AddAttribute(HtmlTextWriterAttribute.Class, ("RadEditor " + CssClass).Trim());
        }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            if (EditModes == EditModes.Preview || !Enabled) { writer.Write(Content); return; }
            string area = ClientID + "_content";
            string Picker(string label, IEnumerable<EditorNameValueItem> items) =>
                $"<select onchange=\"var t=document.getElementById('{area}'),p=t.selectionStart||t.value.length;t.value=t.value.slice(0,p)+this.value+t.value.slice(p);this.selectedIndex=0;\">" +
                $"<option value=\"\">{HttpUtility.HtmlEncode(label)}</option>" +
                string.Concat(items.Select(i => $"<option value=\"{HttpUtility.HtmlAttributeEncode(i.Value)}\">{HttpUtility.HtmlEncode(i.Name)}</option>")) + "</select>";
            var pickers = new List<string>();
            if (Snippets.Count > 0) pickers.Add(Picker("Snippets", Snippets));
            foreach (var dd in Tools.SelectMany(g => g.Tools).OfType<EditorDropDown>().Where(d => d.Items.Count > 0)) pickers.Add(Picker(dd.Text.Length > 0 ? dd.Text : dd.Name, dd.Items));
            // tool buttons run the page's client command of the tool's name (Telerik.Web.UI.Editor.CommandList[name]) on the editor
            foreach (var tool in Tools.SelectMany(g => g.Tools).Where(t => !(t is EditorDropDown) && t.Name.Length > 0))
                pickers.Add($"<button type=\"button\" title=\"{HttpUtility.HtmlAttributeEncode(tool.Text)}\" onclick=\"Telerik.Web.UI.Editor.CommandList[{HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(tool.Name, true))}]({HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(tool.Name, true))},RadEditors['{ClientID}'],{{}});\">" +
                    (tool.ImageUrl.Length > 0 ? $"<img src=\"{HttpUtility.HtmlAttributeEncode(tool.ImageUrl)}\" alt=\"\" /> " : "") + HttpUtility.HtmlEncode(tool.Text.Length > 0 ? tool.Text : tool.Name) + "</button>");
            if (pickers.Count > 0) writer.Write("<div class=\"reToolbar\">" + string.Join(" ", pickers) + "</div>");
            // the HTML is posted encoded (encodeURIComponent) in a hidden field, as Telerik's editor posts it, past request validation
            writer.Write($"<input type=\"hidden\" id=\"{area}_posted\" name=\"{UniqueID}\" value=\"{HttpUtility.HtmlAttributeEncode(Uri.EscapeDataString(Content))}\" />");
            writer.AddAttribute(HtmlTextWriterAttribute.Id, area);
            writer.AddAttribute("oninput", "document.getElementById(this.id+'_posted').value=encodeURIComponent(this.value);");
            writer.AddStyleAttribute(HtmlTextWriterStyle.Width, "100%");
            writer.AddAttribute(HtmlTextWriterAttribute.Rows, "15");
            writer.RenderBeginTag(HtmlTextWriterTag.Textarea);
            writer.WriteEncodedText(Content);
            writer.RenderEndTag();
            // the editor's client object (get_html, set_html, pasteHtml at the caret, get_textArea), and the page's OnClientLoad
            writer.Write("<script type=\"text/javascript\">window.Telerik=window.Telerik||{};Telerik.Web=Telerik.Web||{};Telerik.Web.UI=Telerik.Web.UI||{};" +
                "Telerik.Web.UI.Editor=Telerik.Web.UI.Editor||{CommandList:{}};window.RadEditors=window.RadEditors||{};" +
                $"(function(t){{var e=RadEditors['{ClientID}']={{get_textArea:function(){{return t;}},get_html:function(){{return t.value;}},set_html:function(h){{t.value=h;t.oninput();}}," +
                "pasteHtml:function(h){var p=t.selectionStart||t.value.length;t.value=t.value.slice(0,p)+h+t.value.slice(p);t.oninput();}};" +
                (OnClientLoad.Length > 0 ? $"if(window['{OnClientLoad}'])window['{OnClientLoad}'](e);" : "") + $"}})(document.getElementById('{area}'));</script>");
        }
    }
}

namespace Telerik.Web.UI.Widgets
{
    /// <summary>A folder as the file dialogs see it: its name, virtual path, files and sub-folders.</summary>
    public class DirectoryItem
    {
        public DirectoryItem(string name, string path, string[] files, DirectoryItem[] directories) { Name = name; Path = path; Files = files; Directories = directories; }
        public string Name { get; }
        public string Path { get; }
        public string[] Files { get; }
        public DirectoryItem[] Directories { get; }
    }

    /// <summary>Reads and stores the editor's files in the site's own folders.</summary>
    public class FileSystemContentProvider
    {
        protected HttpContext Context { get; }
        public string[] SearchPatterns { get; }
        public string[] ViewPaths { get; }
        public string[] UploadPaths { get; }
        public string[] DeletePaths { get; }

        public FileSystemContentProvider(HttpContext context, string[] searchPatterns, string[] viewPaths, string[] uploadPaths, string[] deletePaths, string selectedUrl, string selectedItemTag)
        {
            Context = context; SearchPatterns = searchPatterns ?? new[] { "*.*" }; ViewPaths = viewPaths ?? new string[0];
            UploadPaths = uploadPaths ?? new string[0]; DeletePaths = deletePaths ?? new string[0];
        }

        /// <summary>The folder at a virtual path, with the files that match the search patterns and its sub-folders.</summary>
        public virtual DirectoryItem ResolveDirectory(string path)
        {
            string physical = Context.Server.MapPath(path);
            if (!Directory.Exists(physical)) return null;
            string root = path.TrimEnd('/') + "/";
            var files = SearchPatterns.SelectMany(p => Directory.GetFiles(physical, p)).Select(System.IO.Path.GetFileName).Distinct().OrderBy(f => f).ToArray();
            var dirs = Directory.GetDirectories(physical).Select(d => new DirectoryItem(System.IO.Path.GetFileName(d), root + System.IO.Path.GetFileName(d) + "/", new string[0], new DirectoryItem[0])).ToArray();
            return new DirectoryItem(System.IO.Path.GetFileName(physical.TrimEnd(System.IO.Path.DirectorySeparatorChar)), root, files, dirs);
        }

        /// <summary>Saves an uploaded file in the folder at a virtual path; returns the file's virtual path.</summary>
        public virtual string StoreFile(UploadedFile file, string path, string name, params string[] arguments)
        {
            string target = System.IO.Path.Combine(Context.Server.MapPath(path), System.IO.Path.GetFileName(name));
            file.SaveAs(target, true);
            return path.TrimEnd('/') + "/" + System.IO.Path.GetFileName(name);
        }
    }
}
