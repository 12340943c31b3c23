// Stand-in for the AxScript scripting component. No VBScript engine runs on this machine, so Run
// compiles the script file as Visual Basic in memory, with the served Roslyn compiler, and calls
// the named function with Parameter1 as its argument expression.
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using Microsoft.CodeAnalysis;
using Microsoft.CodeAnalysis.VisualBasic;

namespace AxScript
{
    public interface XScripting
    {
        string ScriptFile { get; set; }
        string Function { get; set; }
        string Parameter1 { get; set; }
        void Clear();
        XCompletion Run();
    }

    public class XCompletion
    {
        public int CompletionCode { get; internal set; }
        public string CompletionDescription { get; internal set; }
        public string FunctionReturnString { get; internal set; } = "";
        public double FunctionReturnNumber { get; internal set; }
        public string CompletionErrorSource { get; internal set; } = "";
        public string CompletionErrorDescription { get; internal set; } = "";
        public int CompletionErrorLine { get; internal set; }
        public int CompletionErrorChar { get; internal set; }
        public int CompletionErrorCode { get; internal set; }

        internal static XCompletion Failed(string step, string source, string description, int code, int line = 0, int character = 0) =>
            new XCompletion
            {
                CompletionCode = code, CompletionDescription = step, CompletionErrorSource = source,
                CompletionErrorDescription = description, CompletionErrorCode = code,
                CompletionErrorLine = line, CompletionErrorChar = character
            };
    }

    public class XScriptingClass : XScripting
    {
        public string ScriptFile { get; set; } = "";
        public string Function { get; set; } = "";
        public string Parameter1 { get; set; } = "";

        public void Clear()
        {
            ScriptFile = Function = Parameter1 = "";
        }

        public XCompletion Run()
        {
            string path = ScriptFile.Replace('\\', '/');
            if (!File.Exists(path))
                return XCompletion.Failed("Script file not found", "AxScript", "File not found: " + ScriptFile, unchecked((int)0x80070002));

            string script = File.ReadAllText(path);
            // CreateObject in this stub makes only the classes of this library whose ProgId
            // attribute matches, through ScriptObjects.Create. VBScript's CreateObject, by
            // contrast, creates any registered COM class. An unmatched ProgId here raises a
            // run-time error from the script.
            string header = "Module Script\nFunction CreateObject(ProgId) As Object\nReturn AxScript.ScriptObjects.Create(ProgId)\nEnd Function\n"
                + "Function Run__() As Object\nReturn " + Function + "(" + Parameter1 + ")\nEnd Function\n";
            string source = header + script + "\nEnd Module\n";
            string runtime = Path.GetDirectoryName(typeof(object).Assembly.Location);
            var references = new[] { "System.Private.CoreLib.dll", "System.Runtime.dll", "Microsoft.VisualBasic.Core.dll" }
                .Select(name => MetadataReference.CreateFromFile(Path.Combine(runtime, name)))
                .Append(MetadataReference.CreateFromFile(typeof(XScriptingClass).Assembly.Location));
            var options = new VisualBasicCompilationOptions(OutputKind.DynamicallyLinkedLibrary,
                globalImports: GlobalImport.Parse("System", "Microsoft.VisualBasic"), optionStrict: OptionStrict.Off);
            var compilation = VisualBasicCompilation.Create("Script", new[] { VisualBasicSyntaxTree.ParseText(source) }, references, options);

            using var image = new MemoryStream();
            var emitted = compilation.Emit(image);
            var error = emitted.Diagnostics.FirstOrDefault(d => d.Severity == DiagnosticSeverity.Error);
            if (error != null)
            {
                var start = error.Location.GetLineSpan().StartLinePosition;
                // The header's lines come before the script's own in the compiled source.
                int line = start.Line + 1 - header.Count(c => c == '\n');
                return XCompletion.Failed("Compile error", "Visual Basic compilation error", error.GetMessage(),
                    int.Parse(error.Id.Substring(2)), line > 0 ? line : 0, line > 0 ? start.Character + 1 : 0);
            }

            object value;
            try
            {
                value = Assembly.Load(image.ToArray()).GetType("Script").GetMethod("Run__").Invoke(null, null);
            }
            catch (TargetInvocationException e)
            {
                var inner = e.InnerException;
                return XCompletion.Failed("Run-time error", inner.Source ?? "Script", inner.Message, inner.HResult);
            }
            string text = Convert.ToString(value);
            return new XCompletion
            {
                CompletionDescription = "Success",
                FunctionReturnString = text,
                FunctionReturnNumber = double.TryParse(text, out double number) ? number : 0
            };
        }
    }

    // The objects that CreateObject makes within a script: the classes of this library that carry
    // the ProgId asked for.
    public static class ScriptObjects
    {
        public static object Create(string progId)
        {
            var type = typeof(ScriptObjects).Assembly.GetTypes()
                .FirstOrDefault(t => t.GetCustomAttribute<ProgIdAttribute>()?.Value == progId);
            if (type == null)
                throw new Exception("Cannot create ActiveX component.");
            return Activator.CreateInstance(type);
        }
    }

    [ProgId("Scripting.FileSystemObject")]
    public class FileSystemObject
    {
        public Folder GetFolder(string path)
        {
            string folder = path.Replace('\\', '/');
            if (!Directory.Exists(folder))
                throw new DirectoryNotFoundException("Path not found: " + path);
            return new Folder(folder);
        }
    }

    public class Folder
    {
        readonly string path;

        internal Folder(string path)
        {
            this.path = path;
        }

        // The total bytes of all files in the folder and its subfolders.
        public long Size => new DirectoryInfo(path).EnumerateFiles("*", SearchOption.AllDirectories).Sum(f => f.Length);
    }
}
