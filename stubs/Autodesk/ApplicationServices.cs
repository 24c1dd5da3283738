// Plain stand-in of the CAD host's API: the application, its documents and dialogs.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Windows.Forms;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;

namespace Autodesk.AutoCAD.ApplicationServices
{
    public static partial class Application
    {
        private static readonly Dictionary<string, object> systemVariables = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        public static DocumentCollection DocumentManager { get; } = new DocumentCollection();
        public static DialogResult ShowModalDialog(Form form) => form.ShowDialog();
        public static DialogResult ShowModalDialog(IWin32Window owner, Form form) => form.ShowDialog(owner);
        /// <summary>
        /// persistSizeAndPosition is ignored here and in the modeless overload below, where the
        /// host uses it to keep the dialog's size and position.
        /// </summary>
        public static DialogResult ShowModalDialog(IWin32Window owner, Form form, bool persistSizeAndPosition) => form.ShowDialog(owner);
        public static void ShowModelessDialog(Form form) => form.Show();
        public static void ShowModelessDialog(IWin32Window owner, Form form) => form.Show(owner);
        public static void ShowModelessDialog(IWin32Window owner, Form form, bool persistSizeAndPosition) => form.Show(owner);
        /// <summary>The host's alert box: shown on the command line here.</summary>
        public static void ShowAlertDialog(string message) => Console.WriteLine(message);
        /// <summary>
        /// An unknown name gives null here, and setting stores any name and value, whereas the host
        /// throws for a name it does not know.
        /// </summary>
        public static object GetSystemVariable(string name) => systemVariables.TryGetValue(name, out var v) ? v : null;
        public static void SetSystemVariable(string name, object value) => systemVariables[name] = value;
    }

    public partial class DocumentCollection : IEnumerable<Document>
    {
        private readonly List<Document> documents = new List<Document>();
        public Document MdiActiveDocument { get; set; }
        public int Count => documents.Count;
        /// <summary>Opens a new document on the database and makes it the active one.</summary>
        public Document Add(Database database, string name)
        {
            var doc = new Document(database, name);
            documents.Add(doc);
            MdiActiveDocument = doc;
            HostApplicationServices.WorkingDatabase = database;
            return doc;
        }
        public IEnumerator<Document> GetEnumerator() => documents.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public delegate void CommandEventHandler(object sender, CommandEventArgs e);

    public partial class CommandEventArgs : EventArgs
    {
        public CommandEventArgs(string globalCommandName) { GlobalCommandName = globalCommandName; }
        public string GlobalCommandName { get; }
    }

    public partial class Document
    {
        internal Document(Database database, string name)
        {
            Database = database;
            Name = name;
            Editor = new Editor(this);
        }
        public Database Database { get; }
        public Editor Editor { get; }
        public string Name { get; }
        public Hashtable UserData { get; } = new Hashtable();
        /// <summary>Command strings sent to the host, in order; the runner prints them after the command ends.</summary>
        public Queue<string> SentCommands { get; } = new Queue<string>();
        public event CommandEventHandler CommandWillStart;
        public event CommandEventHandler CommandEnded;
        public void RaiseCommandWillStart(string name) => CommandWillStart?.Invoke(this, new CommandEventArgs(name));
        public void RaiseCommandEnded(string name) => CommandEnded?.Invoke(this, new CommandEventArgs(name));
        /// <summary>
        /// The lock does nothing in this stub, whereas the host keeps the document locked until the
        /// lock is disposed.
        /// </summary>
        public DocumentLock LockDocument() => new DocumentLock();
        /// <summary>
        /// The string is only queued here and never run, and all three flags are ignored.
        /// </summary>
        public void SendStringToExecute(string command, bool activate, bool wrapUpInactiveDoc, bool echoCommand) => SentCommands.Enqueue(command);
    }

    public partial class DocumentLock : IDisposable
    {
        public void Dispose() { }
    }
}

namespace Autodesk.AutoCAD.ApplicationServices.Core
{
    public static partial class Application
    {
        public static DocumentCollection DocumentManager => ApplicationServices.Application.DocumentManager;
        public static void ShowAlertDialog(string message) => ApplicationServices.Application.ShowAlertDialog(message);
        public static object GetSystemVariable(string name) => ApplicationServices.Application.GetSystemVariable(name);
        public static void SetSystemVariable(string name, object value) => ApplicationServices.Application.SetSystemVariable(name, value);
    }
}
