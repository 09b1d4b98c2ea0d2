// Stands in for Telerik.Web.UI's RadAsyncUpload and UploadedFile. The control renders a file input (and makes
// its form multipart); on postback it takes the files posted under its name that pass AllowedFileExtensions
// and MaxFileSize, saves each in TemporaryFolder under its own name, raises FileUploaded, then saves it in
// TargetFolder. Folders starting with "~" or "/" are virtual paths of the site.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Telerik.Web.UI
{
    /// <summary>One file received by an upload control.</summary>
    public class UploadedFile
    {
        readonly HttpPostedFile posted;
        internal UploadedFile(HttpPostedFile posted) { this.posted = posted; }
        public string FileName => Path.GetFileName(posted.FileName);
        public string ContentType => posted.ContentType;
        public Stream InputStream => posted.InputStream;
        public void SaveAs(string fileName) => SaveAs(fileName, true);
        public void SaveAs(string fileName, bool overwrite)
        {
            if (!overwrite && File.Exists(fileName)) return;
            Directory.CreateDirectory(Path.GetDirectoryName(fileName));
            posted.InputStream.Position = 0;
            using (var f = File.Create(fileName)) posted.InputStream.CopyTo(f);
        }
    }

    public class FileUploadedEventArgs : EventArgs
    {
        public FileUploadedEventArgs(UploadedFile file) { File = file; }
        public UploadedFile File { get; }
        public bool IsValid { get; set; } = true;
    }
    public delegate void FileUploadedEventHandler(object sender, FileUploadedEventArgs e);

    public class AsyncUploadLocalization
    {
        public string Select { get; set; } = "Select";
        public string Remove { get; set; } = "Remove";
        public string Cancel { get; set; } = "Cancel";
    }

    public class RadAsyncUpload : WebControl, IPostBackDataHandler
    {
        static readonly object EvUploaded = new object();
        public RadAsyncUpload() : base(HtmlTextWriterTag.Span) { }
        public string[] AllowedFileExtensions { get => (string[])ViewState["Ext"] ?? new string[0]; set => ViewState["Ext"] = value; }
        public long MaxFileSize { get => (long?)ViewState["Max"] ?? 0; set => ViewState["Max"] = value; }
        public string TargetFolder { get => (string)ViewState["Target"] ?? ""; set => ViewState["Target"] = value; }
        public string TemporaryFolder { get => (string)ViewState["Temp"] ?? ""; set => ViewState["Temp"] = value; }
        /// <summary>
        /// OnClientFileUploaded and OnClientFileUploadRemoved are only stored and never rendered,
        /// so the named client functions never run in this stub. Telerik calls them in the browser
        /// when a file has finished uploading or has been removed.
        /// </summary>
        public string OnClientFileUploaded { get; set; } = "";
        public string OnClientFileUploadRemoved { get; set; } = "";
        public AsyncUploadLocalization Localization { get; } = new AsyncUploadLocalization();
        public IList<UploadedFile> UploadedFiles { get; } = new List<UploadedFile>();
        public event FileUploadedEventHandler FileUploaded { add => Events.AddHandler(EvUploaded, value); remove => Events.RemoveHandler(EvUploaded, value); }

        protected override void OnInit(EventArgs e) { base.OnInit(e); Page?.RegisterRequiresPostBack(this); }

        // A folder that stands on disk is taken as it is; otherwise "~/..." or "/..." is a path of the site.
        string Physical(string folder) => !Directory.Exists(folder) && (folder.StartsWith("~") || folder.StartsWith("/")) ? Context.Server.MapPath(folder) : folder;

        bool Allowed(HttpPostedFile f)
        {
            string ext = Path.GetExtension(f.FileName);
            return f.ContentLength > 0 && (MaxFileSize <= 0 || f.ContentLength <= MaxFileSize)
                && (AllowedFileExtensions.Length == 0 || AllowedFileExtensions.Any(a => string.Equals("." + a.TrimStart('.'), ext, StringComparison.OrdinalIgnoreCase)));
        }

        public bool LoadPostData(string postDataKey, NameValueCollection postCollection)
        {
            var files = Context?.Request.Files;
            if (files == null) return false;
            for (int i = 0; i < files.Count; i++)
                if (files.AllKeys[i] == UniqueID && Allowed(files[i])) UploadedFiles.Add(new UploadedFile(files[i]));
            return UploadedFiles.Count > 0;
        }

        public void RaisePostDataChangedEvent()
        {
            foreach (var file in UploadedFiles)
            {
                if (TemporaryFolder.Length > 0) file.SaveAs(Path.Combine(Physical(TemporaryFolder), file.FileName), true);
                var args = new FileUploadedEventArgs(file);
                (Events[EvUploaded] as FileUploadedEventHandler)?.Invoke(this, args);
                if (args.IsValid && TargetFolder.Length > 0 && Physical(TargetFolder) != Physical(TemporaryFolder))
                    file.SaveAs(Path.Combine(Physical(TargetFolder), file.FileName), true);
            }
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            if (Page?.Form != null) Page.Form.Enctype = "multipart/form-data";
        }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            writer.AddAttribute(HtmlTextWriterAttribute.Type, "file");
            writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID);
            writer.AddAttribute(HtmlTextWriterAttribute.Title, Localization.Select);
            if (AllowedFileExtensions.Length > 0) writer.AddAttribute("accept", string.Join(",", AllowedFileExtensions.Select(a => "." + a.TrimStart('.'))));
            writer.RenderBeginTag(HtmlTextWriterTag.Input);
            writer.RenderEndTag();
        }
    }
}
