// Stands in for SelectPdf: HtmlToPdf (options: cookies, authentication, CSS media type, margins; ConvertUrl),
// PdfDocument (Save, Close), GlobalProperties.LicenseKey and HtmlToPdfCssMediaType. The page is read over HTTP
// and laid out with iTextSharp's simple HTML parser, which knows text, tables and lists but not CSS layout.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using iTextSharp.text;
using iTextSharp.text.html.simpleparser;
using iTextSharp.text.pdf;

namespace SelectPdf
{
    public enum HtmlToPdfCssMediaType { Screen, Print }

    public static class GlobalProperties
    {
        /// <summary>
        /// The key is only stored. Nothing in this stub reads it, so no SelectPdf licensing takes
        /// place.
        /// </summary>
        public static string LicenseKey { get; set; }
    }

    public class HtmlToPdfAuthenticationOptions
    {
        public string Username { get; set; }
        public string Password { get; set; }
    }

    public class HtmlToPdfOptions
    {
        public Dictionary<string, string> HttpCookies { get; } = new Dictionary<string, string>();
        public HtmlToPdfAuthenticationOptions Authentication { get; } = new HtmlToPdfAuthenticationOptions();
        /// <summary>
        /// ConvertUrl never reads this option, so the page is laid out the same for Screen and
        /// Print. SelectPdf renders with the chosen CSS media type.
        /// </summary>
        public HtmlToPdfCssMediaType CssMediaType { get; set; } = HtmlToPdfCssMediaType.Screen;
        /// <summary>Margins in points.</summary>
        public int MarginLeft { get; set; }
        public int MarginRight { get; set; }
        public int MarginTop { get; set; }
        public int MarginBottom { get; set; }
    }

    public class HtmlToPdf
    {
        public HtmlToPdfOptions Options { get; } = new HtmlToPdfOptions();

        public PdfDocument ConvertUrl(string url)
        {
            using (var client = new WebClient())
            {
                client.Encoding = System.Text.Encoding.UTF8;
                if (Options.HttpCookies.Count > 0)
                    client.Headers.Add(HttpRequestHeader.Cookie, string.Join("; ", Options.HttpCookies.Select(c => c.Key + "=" + c.Value)));
                if (!string.IsNullOrEmpty(Options.Authentication.Username))
                    client.Credentials = new NetworkCredential(Options.Authentication.Username, Options.Authentication.Password);
                return ConvertHtmlString(client.DownloadString(url));
            }
        }

        private PdfDocument ConvertHtmlString(string html)
        {
            var output = new MemoryStream();
            var document = new Document(PageSize.A4, Options.MarginLeft, Options.MarginRight, Options.MarginTop, Options.MarginBottom);
            var writer = PdfWriter.GetInstance(document, output);
            document.Open();
            foreach (var element in HtmlWorker.ParseToList(new StringReader(html ?? string.Empty), new StyleSheet()))
                document.Add(element);
            // An empty page still gives a valid document.
            writer.PageEmpty = false;
            document.Close();
            return new PdfDocument(output.ToArray());
        }
    }

    public class PdfDocument
    {
        private byte[] _content;

        internal PdfDocument(byte[] content) { _content = content; }

        public void Save(string fileName) { File.WriteAllBytes(fileName, _content); }


        public void Close() { _content = null; }
    }
}
