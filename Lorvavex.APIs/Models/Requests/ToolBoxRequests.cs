using Lorvavex.APIs.Models.Interfaces;

namespace Lorvavex.APIs.Models.Requests
{
    /// <summary>
    /// Body of POST api/toolbox/fileupload: the attachment (file name) of item Itemid (encoded) to
    /// send to Url, with Parameters as request headers.
    /// </summary>
    public class FileUploadRequest : IFileUpload
    {
        public string Attachment { get; set; }
        public string Url { get; set; }
        public (string key, string value)[] Parameters { get; set; }
        public string Itemid { get; set; }
    }

    /// <summary>
    /// Body of api/toolbox/string/replace.
    /// </summary>
    public class StringRequest : IString
    {
        public string Value { get; set; }
        public string Replacefrom { get; set; }
        public string Replaceto { get; set; }
    }
}
