// Plain stand-in of the CAD host's drawing file: a drawing as plain XML, read and written by reflection.
// Root <Drawing> (attributes: the Database's settable properties); each child element names a stand-in
// class, its attributes set properties (points as x,y[,z], object ids as the target's Handle or Name),
// and its child elements fill the object's public List<T> properties.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Xml.Linq;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.AutoCAD.DatabaseServices
{
    /// <summary>
    /// Drawings are kept here as XML built by reflection, unlike the host, which saves them in its
    /// binary DWG format. Only public settable properties of simple types and the non-simple items
    /// of public List&lt;T&gt; properties are written, so any other state an object holds is lost
    /// on a write and read back.
    /// </summary>
    public static class DrawingXml
    {
        private static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

        private static Type FindType(string name, Type baseType)
        {
            var types = typeof(DrawingXml).Assembly.GetTypes().Where(t => !t.IsAbstract && !t.IsInterface && baseType.IsAssignableFrom(t));
            return types.FirstOrDefault(t => t.FullName == name) ?? types.FirstOrDefault(t => t.Name == name)
                ?? throw new ArgumentException("No stand-in class " + name);
        }

        private static bool IsSimple(Type t) => t.IsPrimitive || t.IsEnum || t == typeof(string) || t == typeof(decimal)
            || t == typeof(Point2d) || t == typeof(Point3d) || t == typeof(Vector3d) || t == typeof(ObjectId);

        private static IEnumerable<PropertyInfo> Settable(Type t) => t.GetProperties(BindingFlags.Public | BindingFlags.Instance)
            .Where(p => p.CanRead && p.GetSetMethod() != null && p.GetIndexParameters().Length == 0 && IsSimple(p.PropertyType) && p.Name != "OwnerId"
                        && !p.IsDefined(typeof(System.Xml.Serialization.XmlIgnoreAttribute), true));

        private static IEnumerable<PropertyInfo> Lists(Type t) => t.GetProperties(BindingFlags.Public | BindingFlags.Instance)
            .Where(p => p.CanRead && p.GetIndexParameters().Length == 0 && p.PropertyType.IsGenericType
                        && p.PropertyType.GetGenericTypeDefinition() == typeof(List<>));

        private static string Format(object v)
        {
            switch (v)
            {
                case null: return null;
                case Point2d p: return string.Format(Inv, "{0},{1}", p.X, p.Y);
                case Point3d p: return string.Format(Inv, "{0},{1},{2}", p.X, p.Y, p.Z);
                case Vector3d p: return string.Format(Inv, "{0},{1},{2}", p.X, p.Y, p.Z);
                case ObjectId id: return id.IsNull ? null : id.Handle.ToString();
                case IFormattable f: return f.ToString(null, Inv);
                default: return v.ToString();
            }
        }

        private static object Parse(Type t, string s)
        {
            if (t == typeof(string)) return s;
            if (t.IsEnum) return Enum.Parse(t, s, true);
            if (t == typeof(bool)) return bool.Parse(s);
            var n = s.Split(',').Select(x => x.Trim()).ToArray();
            double D(int i) => i < n.Length ? double.Parse(n[i], Inv) : 0;
            if (t == typeof(Point2d)) return new Point2d(D(0), D(1));
            if (t == typeof(Point3d)) return new Point3d(D(0), D(1), D(2));
            if (t == typeof(Vector3d)) return new Vector3d(D(0), D(1), D(2));
            return Convert.ChangeType(s, t, Inv);
        }

        // ---- reading ----

        public static void Read(Database db, XDocument doc)
        {
            var byHandle = new Dictionary<string, DBObject>(StringComparer.OrdinalIgnoreCase);
            var refs = new List<Action>();
            Fill(db, doc.Root, refs, byHandle);
            foreach (var e in doc.Root.Elements())
            {
                var obj = (DBObject)Create(e, typeof(DBObject), refs, byHandle);
                long handle = 0;
                var h = (string)e.Attribute("Handle");
                if (h != null) long.TryParse(h, NumberStyles.HexNumber, Inv, out handle);
                if (obj is SymbolTableRecord rec && db.Objects.OfType<SymbolTable>().FirstOrDefault(t => t.RecordType.IsInstanceOfType(rec)) is SymbolTable table && table.Has(rec.Name))
                {
                    var existing = table[rec.Name].GetObject(OpenMode.ForWrite);
                    Fill(existing, e, refs, byHandle);
                    obj = existing;
                }
                else db.AddToDrawing(obj, handle);
                if (h != null) byHandle[h] = obj;
            }
            foreach (var r in refs) r();
        }

        private static object Create(XElement e, Type baseType, List<Action> refs, Dictionary<string, DBObject> byHandle)
        {
            var t = FindType(e.Name.LocalName, baseType);
            var obj = Activator.CreateInstance(t);
            Fill(obj, e, refs, byHandle);
            if (obj is DBObject o && e.Attribute("Handle") is XAttribute h) byHandle[h.Value] = o;
            return obj;
        }

        private static void Fill(object obj, XElement e, List<Action> refs, Dictionary<string, DBObject> byHandle)
        {
            var props = Settable(obj.GetType()).ToDictionary(p => p.Name, StringComparer.OrdinalIgnoreCase);
            foreach (var a in e.Attributes())
            {
                if (!props.TryGetValue(a.Name.LocalName, out var p)) continue;
                if (p.PropertyType == typeof(ObjectId))
                {
                    var key = a.Value;
                    refs.Add(() =>
                    {
                        var db = (obj as DBObject)?.Database ?? HostApplicationServices.WorkingDatabase;
                        var target = byHandle.TryGetValue(key, out var o) ? o
                            : db?.Objects.FirstOrDefault(x => string.Equals(x.GetType().GetProperty("Name")?.GetValue(x) as string, key, StringComparison.OrdinalIgnoreCase));
                        if (target != null) p.SetValue(obj, target.ObjectId);
                    });
                }
                else p.SetValue(obj, Parse(p.PropertyType, a.Value));
            }
            var lists = Lists(obj.GetType()).ToList();
            foreach (var c in e.Elements())
            {
                foreach (var lp in lists)
                {
                    var itemType = lp.PropertyType.GetGenericArguments()[0];
                    Type t;
                    try { t = FindType(c.Name.LocalName, itemType); } catch (ArgumentException) { continue; }
                    ((IList)lp.GetValue(obj)).Add(Create(c, itemType, refs, byHandle));
                    break;
                }
            }
        }

        // ---- writing ----

        public static XDocument Write(Database db)
        {
            var root = new XElement("Drawing");
            Attributes(db, root);
            var ms = db.CurrentSpaceId;
            foreach (var o in db.Objects)
            {
                if (o is SymbolTable || o is BlockTableRecord) continue;
                if (!o.OwnerId.IsNull && o.OwnerId != ms && !(o.OwnerId.GetObject(OpenMode.ForRead) is SymbolTable)) continue;
                root.Add(Element(o));
            }
            return new XDocument(root);
        }

        public static XElement Element(object o)
        {
            var e = new XElement(o.GetType().Name);
            if (o is DBObject d && d.Database != null) e.SetAttributeValue("Handle", d.Handle.ToString());
            Attributes(o, e);
            foreach (var lp in Lists(o.GetType()))
                foreach (var item in (IList)lp.GetValue(o) ?? new ArrayList())
                    if (item != null && !IsSimple(item.GetType())) e.Add(Element(item));
            return e;
        }

        /// <summary>Writes the properties whose values differ from a new object's.</summary>
        private static void Attributes(object o, XElement e)
        {
            object fresh = null;
            try { fresh = o is Database ? null : Activator.CreateInstance(o.GetType()); } catch (MissingMethodException) { }
            foreach (var p in Settable(o.GetType()))
            {
                string s;
                try { s = Format(p.GetValue(o)); } catch (TargetInvocationException) { continue; }
                string d = null;
                try { if (fresh != null) d = Format(p.GetValue(fresh)); } catch (TargetInvocationException) { }
                if (s != null && s != d && p.Name != "Handle") e.SetAttributeValue(p.Name, s);
            }
        }
    }
}
