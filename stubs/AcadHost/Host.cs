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
            catch (System.Exception e) when (e is TargetInvocationException || e is TargetParameterCountException)
            {
                var error = e.InnerException ?? e;
                Console.WriteLine("\n" + error.GetType().Name + ": " + error.Message);
            }
            doc.RaiseCommandEnded(name.ToUpperInvariant());
            RunSent(doc);
        }

        /// <summary>Prints the command strings sent to the host; runs those that name a loaded command. For any other (a host
        /// command, not rebuilt here) it raises CommandWillStart and CommandEnded, so that add-in code waiting on it goes on.</summary>
        private static void RunSent(Document doc)
        {
            while (doc.SentCommands.Count > 0)
            {
                var sent = doc.SentCommands.Dequeue();
                Console.WriteLine("Command: " + sent.TrimEnd());
                var word = sent.Trim().Split(' ', '\n', '\r')[0];
                var first = word.TrimStart('.', '_', '\''); // a leading '-' is part of a command's name
                if (IsCommand(first)) Execute(first);
                else if (first.Length > 0)
                {
                    var name = word.TrimStart('.', '_', '\'').ToUpperInvariant();
                    doc.RaiseCommandWillStart(name);
                    doc.RaiseCommandEnded(name);
                }
            }
        }

        /// <summary>Reads lines: each names a command, whose prompts take the lines that follow.</summary>
        public static void Run(IEnumerable<string> lines)
        {
            using (var e = lines.GetEnumerator())
                Run(() => e.MoveNext() ? e.Current : null);
        }

        /// <summary>Runs the lines that next gives (null: input ended); a prompt, also one asked from an open form, takes the next line.</summary>
        public static void Run(Func<string> next)
        {
            Editor.Input = prompt => next();
            string line;
            while ((line = next()) != null)
            {
                line = line.Trim();
                if (line.Length == 0) continue;
                Console.WriteLine("Command: " + line);
                Execute(line);
                Console.WriteLine();
            }
        }

        public static void Print(TextWriter writer) => DrawingXml.Write(Document.Database).Save(writer);

        /// <summary>Gives the lines of standard input one a call (null at its end); while it waits for one, open forms
        /// keep working, and a prompt they ask takes the next line through the same call.</summary>
        private static Func<string> ReadLines(TextReader reader)
        {
            var lines = new System.Collections.Concurrent.BlockingCollection<string>();
            new System.Threading.Thread(() =>
            {
                string l;
                while ((l = reader.ReadLine()) != null) lines.Add(l);
                lines.CompleteAdding();
            }) { IsBackground = true }.Start();
            return () =>
            {
                string line;
                while (!lines.TryTake(out line, 20))
                {
                    if (lines.IsCompleted) return null;
                    if (WinForms.Application.OpenForms.Count > 0) WinForms.Application.DoEvents();
                    RunSent(Document);
                }
                return line;
            };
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
            var lines = new Queue<string>(script == null ? new string[0] : File.ReadAllLines(script));
            var input = ReadLines(Console.In);
            Run(() => lines.Count > 0 ? lines.Dequeue() : input());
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
