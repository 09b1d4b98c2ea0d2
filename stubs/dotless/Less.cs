// Stands in for dotless (dotless.Core), the LESS compiler: Less.Parse(source[, DotlessConfiguration]), what the
// theme (DrataVia.ValdaRex.UI's ThemeController) and the mobile app's styles (DrataVia.WFWorkflow.UI's PWAController) call. Plainly: @import is read through
// the configured file reader (DotlessConfiguration.LessSource, an Input.IFileReader) and put in its place; lines
// that are // comments go; "@name: value;" declarations are taken out, the last one of a name winning, and each use
// of @name (or @{name}) is replaced by its value; the rest passes through as CSS, with /* comments */ and runs of
// white space taken out when MinifyOutput is set. No nesting, mixins, functions or arithmetic.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;

namespace dotless.Core
{
    namespace configuration
    {
        public class DotlessConfiguration
        {
            public bool MinifyOutput { get; set; }
            public bool StrictMath { get; set; }
            /// <summary>The Input.IFileReader type that reads imported files.</summary>
            public Type LessSource { get; set; }
        }
    }

    namespace Input
    {
        public interface IFileReader
        {
            byte[] GetBinaryFileContents(string fileName);
            string GetFileContents(string fileName);
            bool DoesFileExist(string fileName);
            bool UseCacheDependencies { get; }
        }

        /// <summary>Reads imported files from the file system, relative to the current directory.</summary>
        public class FileReader : IFileReader
        {
            public byte[] GetBinaryFileContents(string fileName) => File.ReadAllBytes(fileName);
            public string GetFileContents(string fileName) => File.ReadAllText(fileName);
            public bool DoesFileExist(string fileName) => File.Exists(fileName);
            public bool UseCacheDependencies => true;
        }
    }

    public static class Less
    {
        static readonly Regex Import = new Regex(@"@import\s+(?:url\()?\s*[""']?([^""'\)\s;]+)[""']?\s*\)?\s*;");
        static readonly Regex Declaration = new Regex(@"@([\w-]+)\s*:\s*([^;{}]*?)\s*;");

        public static string Parse(string source) => Parse(source, new configuration.DotlessConfiguration());

        public static string Parse(string source, configuration.DotlessConfiguration config)
        {
            var reader = (Input.IFileReader)Activator.CreateInstance(config?.LessSource ?? typeof(Input.FileReader), true);
            string less = Regex.Replace(Imports(source ?? string.Empty, reader, 0), @"(?m)^\s*//.*$", string.Empty);

            var variables = new Dictionary<string, string>();
            foreach (Match m in Declaration.Matches(less)) variables[m.Groups[1].Value] = m.Groups[2].Value;
            string css = Declaration.Replace(less, string.Empty);
            for (int pass = 0; pass < 10 && Regex.IsMatch(css, @"@\{?[\w-]+"); pass++)
            {
                string replaced = Regex.Replace(css, @"@\{([\w-]+)\}|@([\w-]+)", m =>
                {
                    string name = m.Groups[1].Success ? m.Groups[1].Value : m.Groups[2].Value;
                    return variables.TryGetValue(name, out var value) ? value : m.Value;
                });
                if (replaced == css) break;
                css = replaced;
            }

            if (config != null && config.MinifyOutput)
            {
                css = Regex.Replace(css, @"/\*.*?\*/", string.Empty, RegexOptions.Singleline);
                css = Regex.Replace(css, @"\s+", " ");
                css = Regex.Replace(Regex.Replace(css, @"\s*([{};,>])\s*", "$1"), @":\s+", ":").Replace(";}", "}").Trim();
            }
            return css;
        }

        /// <summary>Each @import in its place, read through the reader (imports of imports too).</summary>
        static string Imports(string less, Input.IFileReader reader, int depth) =>
            depth > 10 ? less : Import.Replace(less, m =>
            {
                string name = m.Groups[1].Value;
                if (!reader.DoesFileExist(name) && reader.DoesFileExist(name + ".less")) name += ".less";
                return name.EndsWith(".css", StringComparison.OrdinalIgnoreCase) || !reader.DoesFileExist(name)
                    ? m.Value
                    : Imports(reader.GetFileContents(name), reader, depth + 1);
            });
    }
}
