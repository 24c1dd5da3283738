// Plain stand-in of the CAD host: the runner. It opens a drawing (plain XML), loads add-ins, calls their
// IExtensionApplication.Initialize, runs their [CommandMethod] commands and answers prompts from the
// script and then standard input, prints the command strings the add-ins send, and prints the drawing.
// Usage: AcadHost.exe [--open drawing.xml] [--script run.scr] addin.dll ...
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml.Linq;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Runtime;
using WinForms = System.Windows.Forms;

namespace AcadHost
{
    public static class Host
    {
        private static readonly Dictionary<string, List<MethodInfo>> commands = new Dictionary<string, List<MethodInfo>>(StringComparer.OrdinalIgnoreCase);
        private static readonly Dictionary<Document, Dictionary<Type, object>> instances = new Dictionary<Document, Dictionary<Type, object>>();
        private static readonly List<Assembly> loaded = new List<Assembly>();

        public static Document Document => Application.DocumentManager.MdiActiveDocument;

        /// <summary>Opens a new active document: empty, or read from a drawing file.</summary>
        public static Document Open(string path = null)
        {
            var db = new Database(true, false) { Filename = path ?? "Drawing1.xml" };
            var doc = Application.DocumentManager.Add(db, Path.GetFileName(db.Filename));
            if (path != null) DrawingXml.Read(db, XDocument.Load(path));
            return doc;
        }

        /// <summary>Loads an add-in: registers its commands and initializes its extension application.</summary>
        public static void Load(Assembly assembly)
        {
            if (loaded.Contains(assembly)) return;
            loaded.Add(assembly);
            Type[] types;
            try { types = assembly.GetTypes(); } catch (ReflectionTypeLoadException e) { types = e.Types.Where(t => t != null).ToArray(); }
            // Types whose base class cannot load here (WPF windows under Mono) are left out.
            types = types.Where(t => { try { t.GetMethods(); return true; } catch (TypeLoadException) { return false; } }).ToArray();
            foreach (var m in types.SelectMany(t => t.GetMethods(BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Static)))
                foreach (var a in m.GetCustomAttributes<CommandMethodAttribute>())
                {
                    if (!commands.TryGetValue(a.GlobalName, out var list)) commands[a.GlobalName] = list = new List<MethodInfo>();
                    list.Add(m);
                }
            foreach (var t in types.Where(t => typeof(IExtensionApplication).IsAssignableFrom(t) && !t.IsAbstract))
                ((IExtensionApplication)Activator.CreateInstance(t)).Initialize();
        }

        public static bool IsCommand(string name) => commands.ContainsKey(name);

        /// <summary>Runs one command by name (any case); an unknown name is reported.</summary>
        public static void Execute(string name)
        {
            var doc = Document;
            if (name.Equals("REGEN", StringComparison.OrdinalIgnoreCase)) { Overrule.Regen(doc.Database).ForEach(d => Console.WriteLine(DrawingXml.Element(d))); return; }
            if (!commands.TryGetValue(name, out var methods))
            {
                Console.WriteLine("Unknown command \"" + name.ToUpperInvariant() + "\".");
                return;
            }
            var m = methods[0];
            doc.RaiseCommandWillStart(name.ToUpperInvariant());
            try
            {
                object target = null;
                if (!m.IsStatic)
                {
                    if (!instances.TryGetValue(doc, out var perClass)) instances[doc] = perClass = new Dictionary<Type, object>();
                    if (!perClass.TryGetValue(m.DeclaringType, out target)) perClass[m.DeclaringType] = target = Activator.CreateInstance(m.DeclaringType);
                }
                m.Invoke(target, null);
            }
            catch (TargetInvocationException e)
            {
                Console.WriteLine("\n" + e.InnerException.GetType().Name + ": " + e.InnerException.Message);
            }
            doc.RaiseCommandEnded(name.ToUpperInvariant());
            RunSent(doc);
        }

        /// <summary>Prints the command strings sent to the host; runs those that name a loaded command.</summary>
        private static void RunSent(Document doc)
        {
            while (doc.SentCommands.Count > 0)
            {
                var sent = doc.SentCommands.Dequeue();
                Console.WriteLine("Command: " + sent.TrimEnd());
                var first = sent.Trim().Split(' ', '\n', '\r').FirstOrDefault()?.TrimStart('.', '_', '-', '\'') ?? "";
                if (IsCommand(first)) Execute(first);
            }
        }

        /// <summary>Reads lines: each names a command, whose prompts take the lines that follow.</summary>
        public static void Run(IEnumerable<string> lines)
        {
            using (var e = lines.GetEnumerator())
            {
                Editor.Input = prompt => e.MoveNext() ? e.Current : null;
                while (e.MoveNext())
                {
                    var line = e.Current.Trim();
                    if (line.Length == 0) continue;
                    Console.WriteLine("Command: " + line);
                    Execute(line);
                    Console.WriteLine();
                }
            }
        }

        public static void Print(TextWriter writer) => DrawingXml.Write(Document.Database).Save(writer);

        /// <summary>Lines of standard input; while it waits for one, open forms keep working.</summary>
        private static IEnumerable<string> ReadLines(TextReader reader)
        {
            var lines = new System.Collections.Concurrent.BlockingCollection<string>();
            new System.Threading.Thread(() =>
            {
                string l;
                while ((l = reader.ReadLine()) != null) lines.Add(l);
                lines.CompleteAdding();
            }) { IsBackground = true }.Start();
            while (!lines.IsCompleted)
            {
                if (lines.TryTake(out var line, 20)) yield return line;
                if (WinForms.Application.OpenForms.Count > 0) WinForms.Application.DoEvents();
                RunSent(Document);
            }
        }

        [STAThread]
        public static int Main(string[] args)
        {
            string open = null, script = null;
            var addins = new List<string>();
            for (int i = 0; i < args.Length; i++)
            {
                if (args[i] == "--open") open = args[++i];
                else if (args[i] == "--script") script = args[++i];
                else addins.Add(args[i]);
            }
            Open(open);
            foreach (var a in addins) Load(Assembly.LoadFrom(a));
            var lines = script == null ? Enumerable.Empty<string>() : File.ReadAllLines(script);
            Run(lines.Concat(ReadLines(Console.In)));
            while (WinForms.Application.OpenForms.Cast<WinForms.Form>().Any(f => f.Visible))
            {
                WinForms.Application.DoEvents();
                System.Threading.Thread.Sleep(20);
            }
            Console.WriteLine();
            Print(Console.Out);
            Console.WriteLine();
            return 0;
        }
    }
}
