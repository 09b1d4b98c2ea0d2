using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Web;

namespace Lorvavex.APIs.Util
{
    /// <summary>
    /// Exports go out as a zip of JSON files: "policy-repository.json" for a policy repository,
    /// "rule-repository.json" for a rule repository (numbered when there are several).
    /// </summary>
    public static class ExportHelper
    {
        public static HttpResponseMessage Export(string name, string[] contents, int id, bool isPolicy = false)
        {
            string entryName = isPolicy ? "policy-repository.json" : "rule-repository.json";
            var zip = new MemoryStream();
            using (var archive = new ZipArchive(zip, ZipArchiveMode.Create, true))
            {
                for (int i = 0; i < contents.Length; i++)
                {
                    ZipArchiveEntry entry = archive.CreateEntry(contents.Length == 1 ? entryName : (i + 1) + "-" + entryName);
                    using (var writer = new StreamWriter(entry.Open(), new UTF8Encoding(false)))
                    {
                        writer.Write(contents[i]);
                    }
                }
            }
            zip.Position = 0;
            var response = new HttpResponseMessage(HttpStatusCode.OK) { Content = new StreamContent(zip) };
            response.Content.Headers.ContentType = new MediaTypeHeaderValue("application/zip");
            response.Content.Headers.ContentDisposition = new ContentDispositionHeaderValue("attachment") { FileName = name + "-" + id + ".zip" };
            return response;
        }
    }

    /// <summary>
    /// Reads an uploaded export: Import saves the files of the upload (each file of a zip, or the
    /// upload itself) in a folder of its own under the temporary folder and gives their paths;
    /// GetJson reads one of them.
    /// </summary>
    public static class ImportHelper
    {
        public static IEnumerable<string> Import(string fileKey)
        {
            HttpPostedFile file = HttpContext.Current.Request.Files[fileKey];
            string folder = Path.Combine(Path.GetTempPath(), "lorvavex-import-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            var paths = new List<string>();
            if (file.FileName.EndsWith(".zip", StringComparison.OrdinalIgnoreCase))
            {
                using (var archive = new ZipArchive(file.InputStream, ZipArchiveMode.Read))
                {
                    // Only the entry's file name is kept, so no entry is written outside the folder.
                    foreach (ZipArchiveEntry entry in archive.Entries.Where(e => !string.IsNullOrEmpty(e.Name)))
                    {
                        string path = Path.Combine(folder, entry.Name);
                        using (Stream source = entry.Open())
                        using (FileStream target = File.Create(path))
                        {
                            source.CopyTo(target);
                        }
                        paths.Add(path);
                    }
                }
            }
            else
            {
                string path = Path.Combine(folder, Path.GetFileName(file.FileName));
                file.SaveAs(path);
                paths.Add(path);
            }
            return paths;
        }

        public static string GetJson(string path)
        {
            return File.ReadAllText(path, Encoding.UTF8);
        }
    }
}
