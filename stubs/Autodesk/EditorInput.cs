// Plain stand-in of the CAD host's API: the command line, its messages and prompts.
// Prompt answers come from Editor.Input (the runner sets it): an object by name or handle,
// a point as x,y[,z], a string, a number; an empty line is Enter; no line (null) cancels.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.AutoCAD.EditorInput
{
    public enum PromptStatus { OK = 5100, None = 5000, Cancel = -5002, Error = -5001, Keyword = -5005, Other = -5006 }

    public partial class Keyword
    {
        public string GlobalName { get; set; }
        public string LocalName { get; set; }
        public string DisplayName { get; set; }
    }

    public partial class KeywordCollection : List<Keyword>
    {
        public string Default { get; set; }
        public void Add(string globalName) => Add(globalName, globalName, globalName);
        public void Add(string globalName, string localName) => Add(globalName, localName, localName);
        public void Add(string globalName, string localName, string displayName) =>
            Add(new Keyword { GlobalName = globalName, LocalName = localName, DisplayName = displayName });
    }

    public partial class PromptOptions
    {
        public PromptOptions(string message) { Message = message; }
        public string Message { get; set; }
        public KeywordCollection Keywords { get; } = new KeywordCollection();
        public bool AppendKeywordsToMessage { get; set; }
    }

    public partial class PromptEntityOptions : PromptOptions
    {
        internal readonly List<Type> Allowed = new List<Type>();
        internal string RejectMessage = "";
        public PromptEntityOptions(string message) : base(message) { }
        /// <summary>
        /// AllowNone is stored but never read. An empty answer always comes back as
        /// PromptStatus.None, whereas the host asks again when AllowNone is false.
        /// </summary>
        public bool AllowNone { get; set; }
        public void SetRejectMessage(string message) => RejectMessage = message;
        /// <summary>
        /// The exactMatch flag is ignored here. Any instance of the type or of a class derived from
        /// it passes the check in GetEntity, whereas the host, when exactMatch is true, accepts
        /// only that exact class. Unlike the host, this stub also does not demand that
        /// SetRejectMessage be called before AddAllowedClass; the host throws when it has not been.
        /// </summary>
        public void AddAllowedClass(Type type, bool exactMatch) => Allowed.Add(type);
    }

    public partial class PromptPointOptions : PromptOptions
    {
        public PromptPointOptions(string message) : base(message) { }
        /// <summary>
        /// AllowNone is never read, so an empty line still gives PromptStatus.None; the host asks
        /// again when AllowNone is false. UseBasePoint and BasePoint are also ignored, because the
        /// answer is taken as an absolute point.
        /// </summary>
        public bool AllowNone { get; set; }
        public bool UseBasePoint { get; set; }
        public Point3d BasePoint { get; set; }
    }

    public partial class PromptStringOptions : PromptOptions
    {
        public PromptStringOptions(string message) : base(message) { }
        /// <summary>
        /// AllowSpaces is never read. The whole trimmed answer line, inner spaces included, becomes
        /// the string, whereas the host ends the input at the first space when AllowSpaces is
        /// false.
        /// </summary>
        public bool AllowSpaces { get; set; }
        public string DefaultValue { get; set; } = "";
        public bool UseDefaultValue { get; set; }
    }

    public partial class PromptDoubleOptions : PromptOptions
    {
        public PromptDoubleOptions(string message) : base(message) { }
        /// <summary>
        /// AllowNone, AllowNegative and AllowZero are stored but never checked. An empty line gives
        /// None and a negative or zero number gives OK, where the host would ask again.
        /// </summary>
        public bool AllowNone { get; set; }
        public bool AllowNegative { get; set; } = true;
        public bool AllowZero { get; set; } = true;
        public double DefaultValue { get; set; }
        public bool UseDefaultValue { get; set; }
    }

    public partial class PromptIntegerOptions : PromptOptions
    {
        public PromptIntegerOptions(string message) : base(message) { }
        /// <summary>
        /// As with the double options, AllowNone, AllowNegative and AllowZero are never checked
        /// here. An empty line gives None and a negative or zero number gives OK, where the host
        /// would prompt again.
        /// </summary>
        public bool AllowNone { get; set; }
        public bool AllowNegative { get; set; } = true;
        public bool AllowZero { get; set; } = true;
        public int DefaultValue { get; set; }
        public bool UseDefaultValue { get; set; }
    }

    public partial class PromptKeywordOptions : PromptOptions
    {
        public PromptKeywordOptions(string message) : base(message) { }
        public bool AllowNone { get; set; }
    }

    public partial class PromptSelectionOptions
    {
        public string MessageForAdding { get; set; } = "";
        /// <summary>
        /// SingleOnly is never read. GetSelection takes every name or handle on the answer line,
        /// whereas the host ends selection after the first pick when SingleOnly is set.
        /// </summary>
        public bool SingleOnly { get; set; }
    }

    public partial class PromptResult
    {
        public PromptStatus Status { get; internal set; }
        public string StringResult { get; internal set; } = "";
    }
    public partial class PromptEntityResult : PromptResult
    {
        public ObjectId ObjectId { get; internal set; }
        public Point3d PickedPoint { get; internal set; }
    }
    public partial class PromptPointResult : PromptResult { public Point3d Value { get; internal set; } }
    public partial class PromptDoubleResult : PromptResult { public double Value { get; internal set; } }
    public partial class PromptIntegerResult : PromptResult { public int Value { get; internal set; } }
    public partial class PromptSelectionResult : PromptResult { public SelectionSet Value { get; internal set; } }

    public partial class SelectedObject
    {
        internal SelectedObject(ObjectId id) { ObjectId = id; }
        public ObjectId ObjectId { get; }
    }

    public partial class SelectionSet : List<SelectedObject>
    {
        public ObjectId[] GetObjectIds() => this.Select(s => s.ObjectId).ToArray();
    }

    public partial class Editor
    {
        private readonly Document document;
        internal Editor(Document document) { this.document = document; }
        public Document Document => document;

        /// <summary>Where prompt answers come from; given the prompt, returns the answer line or null.</summary>
        public static Func<string, string> Input { get; set; } = prompt => null;

        /// <summary>
        /// Messages go to the process console, not to the host's command line.
        /// </summary>
        public void WriteMessage(string message) => Console.Write(message);
        public void WriteMessage(string format, params object[] args) => Console.Write(args.Length == 0 ? format : string.Format(format, args));

        private string Ask(PromptOptions options)
        {
            var message = options.Message ?? "";
            // Keywords are appended to the prompt whenever any exist. AppendKeywordsToMessage is
            // not read here, whereas the host appends them only when it is set.
            if (options.Keywords.Count > 0) message += " [" + string.Join("/", options.Keywords.Select(k => k.DisplayName)) + "]";
            WriteMessage(message);
            var answer = Input(message);
            WriteMessage((answer ?? "*Cancel*") + "\n");
            return answer?.Trim();
        }

        private static T Result<T>(string answer, PromptOptions options, Func<string, T> parse) where T : PromptResult, new()
        {
            if (answer == null) return new T { Status = PromptStatus.Cancel };
            if (answer.Length == 0) return new T { Status = PromptStatus.None };
            var kw = options.Keywords.FirstOrDefault(k => string.Equals(k.GlobalName, answer, StringComparison.OrdinalIgnoreCase)
                                                        || string.Equals(k.LocalName, answer, StringComparison.OrdinalIgnoreCase));
            if (kw != null) return new T { Status = PromptStatus.Keyword, StringResult = kw.GlobalName };
            try { return parse(answer); }
            catch (FormatException) { return new T { Status = PromptStatus.Error, StringResult = answer }; }
        }

        internal static double Number(string s) => double.Parse(s, NumberStyles.Float, CultureInfo.InvariantCulture);

        /// <summary>Parses "x,y[,z]".</summary>
        public static Point3d ParsePoint(string s)
        {
            var v = s.Split(',').Select(Number).ToArray();
            if (v.Length < 2) throw new FormatException(s);
            return new Point3d(v[0], v[1], v.Length > 2 ? v[2] : 0);
        }

        /// <summary>An object of the document's drawing by handle (hex) or by its Name.</summary>
        public ObjectId FindObject(string text)
        {
            var db = document.Database;
            if (long.TryParse(text, NumberStyles.HexNumber, CultureInfo.InvariantCulture, out var h) && db.TryGetObjectId(new Handle(h), out var id))
                return id;
            var named = db.Objects.FirstOrDefault(o => !(o is SymbolTableRecord) &&
                string.Equals(o.GetType().GetProperty("Name")?.GetValue(o) as string, text, StringComparison.OrdinalIgnoreCase));
            return named?.ObjectId ?? ObjectId.Null;
        }

        public PromptEntityResult GetEntity(string message) => GetEntity(new PromptEntityOptions(message));
        public PromptEntityResult GetEntity(PromptEntityOptions options)
        {
            while (true)
            {
                var r = Result(Ask(options), options, a =>
                {
                    var id = FindObject(a);
                    if (id.IsNull) throw new FormatException(a);
                    // PickedPoint is left at its default, because an answer names an object rather
                    // than a point; the host reports the point where the user picked.
                    return new PromptEntityResult { Status = PromptStatus.OK, ObjectId = id };
                });
                if (r.Status == PromptStatus.OK && options.Allowed.Count > 0 && !options.Allowed.Any(t => t.IsInstanceOfType(r.ObjectId.GetObject(OpenMode.ForRead))))
                {
                    WriteMessage(options.RejectMessage + "\n");
                    continue;
                }
                if (r.Status == PromptStatus.Error) { WriteMessage("Nothing selected.\n"); continue; }
                return r;
            }
        }

        public PromptPointResult GetPoint(string message) => GetPoint(new PromptPointOptions(message));
        public PromptPointResult GetPoint(PromptPointOptions options) =>
            Result(Ask(options), options, a => new PromptPointResult { Status = PromptStatus.OK, Value = ParsePoint(a) });

        public PromptResult GetString(string message) => GetString(new PromptStringOptions(message));
        public PromptResult GetString(PromptStringOptions options)
        {
            var a = Ask(options);
            if (a == null) return new PromptResult { Status = PromptStatus.Cancel };
            if (a.Length == 0 && options.UseDefaultValue) a = options.DefaultValue;
            return new PromptResult { Status = PromptStatus.OK, StringResult = a };
        }

        public PromptDoubleResult GetDouble(string message) => GetDouble(new PromptDoubleOptions(message));
        public PromptDoubleResult GetDouble(PromptDoubleOptions options)
        {
            var r = Result(Ask(options), options, a => new PromptDoubleResult { Status = PromptStatus.OK, Value = Number(a) });
            return r.Status == PromptStatus.None && options.UseDefaultValue ? new PromptDoubleResult { Status = PromptStatus.OK, Value = options.DefaultValue } : r;
        }

        public PromptIntegerResult GetInteger(string message) => GetInteger(new PromptIntegerOptions(message));
        public PromptIntegerResult GetInteger(PromptIntegerOptions options)
        {
            var r = Result(Ask(options), options, a => new PromptIntegerResult { Status = PromptStatus.OK, Value = int.Parse(a, CultureInfo.InvariantCulture) });
            return r.Status == PromptStatus.None && options.UseDefaultValue ? new PromptIntegerResult { Status = PromptStatus.OK, Value = options.DefaultValue } : r;
        }

        public PromptResult GetKeywords(string message, params string[] globalKeywords)
        {
            var o = new PromptKeywordOptions(message);
            foreach (var k in globalKeywords) o.Keywords.Add(k);
            return GetKeywords(o);
        }
        public PromptResult GetKeywords(PromptKeywordOptions options)
        {
            // An answer that matches no keyword comes back as PromptStatus.Error, whereas the host
            // reports an invalid keyword and asks again.
            var r = Result(Ask(options), options, a => new PromptResult { Status = PromptStatus.Error, StringResult = a });
            if (r.Status == PromptStatus.Keyword) r.Status = PromptStatus.OK;
            if (r.Status == PromptStatus.None && options.Keywords.Default != null) { r.Status = PromptStatus.OK; r.StringResult = options.Keywords.Default; }
            return r;
        }

        /// <summary>Objects named or given by handle, separated by spaces or commas.</summary>
        public PromptSelectionResult GetSelection() => GetSelection(new PromptSelectionOptions());
        public PromptSelectionResult GetSelection(PromptSelectionOptions options)
        {
            var a = Ask(new PromptOptions(options.MessageForAdding));
            if (string.IsNullOrEmpty(a)) return new PromptSelectionResult { Status = a == null ? PromptStatus.Cancel : PromptStatus.Error };
            var set = new SelectionSet();
            set.AddRange(a.Split(new[] { ' ', ',' }, StringSplitOptions.RemoveEmptyEntries).Select(FindObject).Where(id => !id.IsNull).Select(id => new SelectedObject(id)));
            return new PromptSelectionResult { Status = set.Count > 0 ? PromptStatus.OK : PromptStatus.Error, Value = set };
        }

        /// <summary>
        /// Regen and UpdateScreen do nothing in this stub; in the host they regenerate and refresh
        /// the drawing display.
        /// </summary>
        public void Regen() { }
        public void UpdateScreen() { }
    }
}
