// Stands in for vbnc, Mono's Visual Basic compiler (Debian's Mono has none and no registry serves one).
// Mono's VBCodeProvider (CodeDom) runs "vbnc" from PATH with a vbc-style command line
// (/quiet /target:library /out:x.dll /r:System.dll ... source.vb); this compiles it with Roslyn's Visual Basic
// compiler, reading vbnc.rsp beside it as vbc reads vbc.rsp, and prints each diagnostic as
// "file(line,col) : Error BC30451: message", the form Mono's VBCodeCompiler reads back into CompilerErrors.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using Microsoft.CodeAnalysis;
using Microsoft.CodeAnalysis.Emit;
using Microsoft.CodeAnalysis.Text;
using Microsoft.CodeAnalysis.VisualBasic;

namespace Vbnc
{
    internal static class Program
    {
        private static int Main(string[] argv)
        {
            try
            {
                return Compile(argv);
            }
            catch (Exception ex)
            {
                Console.WriteLine(": Error BC2000: " + Flat(ex.ToString()));
                return 1;
            }
        }

        private static int Compile(string[] argv)
        {
            string baseDir = Directory.GetCurrentDirectory();
            string sdkDir = RuntimeEnvironment.GetRuntimeDirectory();
            string exeDir = AppDomain.CurrentDomain.BaseDirectory;

            // the default options file, unless /noconfig says otherwise
            var all = new List<string>();
            string rsp = Path.Combine(exeDir, "vbnc.rsp");
            if (File.Exists(rsp) && !argv.Any(a => a.Equals("/noconfig", StringComparison.OrdinalIgnoreCase) || a.Equals("-noconfig", StringComparison.OrdinalIgnoreCase)))
                all.Add("@" + rsp);
            all.AddRange(argv);

            VisualBasicCommandLineArguments args = VisualBasicCommandLineParser.Default.Parse(all, baseDir, sdkDir, null);
            bool failed = Report(args.Errors);
            if (failed) return 1;
            if (args.SourceFiles.Length == 0)
            {
                Console.WriteLine(": Error BC2008: no input sources specified");
                return 1;
            }

            var trees = new List<SyntaxTree>();
            foreach (CommandLineSourceFile file in args.SourceFiles)
            {
                SourceText text;
                using (var stream = File.OpenRead(file.Path))
                    text = SourceText.From(stream, args.Encoding, args.ChecksumAlgorithm);
                trees.Add(VisualBasicSyntaxTree.ParseText(text, args.ParseOptions, file.Path));
            }

            var searchDirs = new List<string> { baseDir };
            searchDirs.AddRange(args.ReferencePaths);
            searchDirs.Add(sdkDir);
            searchDirs.Add(Path.Combine(sdkDir, "Facades"));
            var references = new List<MetadataReference>();
            var seen = new HashSet<string>(StringComparer.Ordinal);
            foreach (CommandLineReference reference in args.MetadataReferences)
            {
                string path = Resolve(reference.Reference, searchDirs);
                if (path == null)
                {
                    Console.WriteLine(": Error BC2017: could not find library '" + reference.Reference + "'");
                    failed = true;
                }
                else if (seen.Add(path))
                {
                    references.Add(MetadataReference.CreateFromFile(path, reference.Properties));
                }
            }
            if (failed) return 1;
            // the parser keeps the core library apart from the other references
            if (!all.Any(a => a.StartsWith("/nostdlib", StringComparison.OrdinalIgnoreCase) || a.StartsWith("-nostdlib", StringComparison.OrdinalIgnoreCase)))
            {
                string corlib = Path.Combine(sdkDir, "mscorlib.dll");
                if (seen.Add(corlib)) references.Insert(0, MetadataReference.CreateFromFile(corlib));
            }

            string outName = args.OutputFileName ?? Path.GetFileNameWithoutExtension(args.SourceFiles[0].Path) +
                (args.CompilationOptions.OutputKind == OutputKind.DynamicallyLinkedLibrary ? ".dll" : ".exe");
            string outPath = Path.Combine(args.OutputDirectory ?? baseDir, outName);
            string name = args.CompilationName ?? Path.GetFileNameWithoutExtension(outName);

            VisualBasicCompilationOptions options = args.CompilationOptions
                .WithAssemblyIdentityComparer(DesktopAssemblyIdentityComparer.Default)
                .WithStrongNameProvider(new DesktopStrongNameProvider(args.KeyFileSearchPaths));
            VisualBasicCompilation compilation = VisualBasicCompilation.Create(name, trees, references, options);

            // Windows PDBs can't be written off Windows; Mono reads portable ones
            EmitOptions emitOptions = args.EmitOptions;
            if (emitOptions.DebugInformationFormat == DebugInformationFormat.Pdb)
                emitOptions = emitOptions.WithDebugInformationFormat(DebugInformationFormat.PortablePdb);
            string pdbPath = args.PdbPath ?? Path.ChangeExtension(outPath, ".pdb");

            EmitResult result;
            using (var pe = new MemoryStream())
            using (var pdb = new MemoryStream())
            {
                result = compilation.Emit(pe, args.EmitPdb ? pdb : null, options: emitOptions,
                    manifestResources: args.ManifestResources);
                if (result.Success)
                {
                    File.WriteAllBytes(outPath, pe.ToArray());
                    if (args.EmitPdb) File.WriteAllBytes(pdbPath, pdb.ToArray());
                }
            }
            failed = Report(result.Diagnostics);
            return failed || !result.Success ? 1 : 0;
        }

        // A bare name is looked for in the base directory, the /libpath folders, the runtime folder and its
        // Facades, without regard to case (callers write "system.xml.dll").
        private static string Resolve(string reference, List<string> dirs)
        {
            if (Path.IsPathRooted(reference)) return File.Exists(reference) ? reference : null;
            string file = reference.EndsWith(".dll", StringComparison.OrdinalIgnoreCase) ||
                          reference.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) ? reference : reference + ".dll";
            foreach (string dir in dirs.Where(Directory.Exists))
            {
                string path = Path.GetFullPath(Path.Combine(dir, file));
                if (File.Exists(path)) return path;
                if (Path.GetDirectoryName(file) != "") continue;
                string found = Directory.EnumerateFiles(dir).FirstOrDefault(f =>
                    string.Equals(Path.GetFileName(f), file, StringComparison.OrdinalIgnoreCase));
                if (found != null) return found;
            }
            return null;
        }

        // Errors and warnings, one line each; true when there was an error.
        private static bool Report(IEnumerable<Diagnostic> diagnostics)
        {
            bool errors = false;
            foreach (Diagnostic d in diagnostics)
            {
                if (d.Severity != DiagnosticSeverity.Error && d.Severity != DiagnosticSeverity.Warning) continue;
                if (d.IsSuppressed) continue;
                bool error = d.Severity == DiagnosticSeverity.Error;
                errors |= error;
                string where = "";
                if (d.Location.IsInSource)
                {
                    FileLinePositionSpan span = d.Location.GetMappedLineSpan();
                    where = string.Format("{0}({1},{2}) ", span.Path, span.StartLinePosition.Line + 1, span.StartLinePosition.Character + 1);
                }
                Console.WriteLine("{0}: {1} {2}: {3}", where, error ? "Error" : "Warning", d.Id, Flat(d.GetMessage()));
            }
            return errors;
        }

        // One line, and no ": " inside, which the reader would take for the end of the error number.
        private static string Flat(string message)
        {
            return string.Join(" ", message.Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries)
                .Select(s => s.Trim())).Replace(": ", " - ");
        }
    }
}
