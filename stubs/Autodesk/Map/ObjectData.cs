// Plain stand-in of the CAD host's map extension API (object data tables), only what the add-ins call.
// A table is an object of the drawing's Database (no owner), so the runner's drawing print shows it with its records.
using System;
using System.Collections;
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Gis.Map.Constants;
using Autodesk.Gis.Map.Utilities;

namespace Autodesk.Gis.Map.Constants
{
    public enum OpenMode { OpenForRead = 0, OpenForWrite = 1 }
    public enum DataType { UnknownType = 0, Integer = 1, Real = 2, Character = 3, Point = 4 }
}

namespace Autodesk.Gis.Map.Utilities
{
    public class MapValue
    {
        public DataType Type { get; set; } = DataType.UnknownType;
        public string StrValue { get; set; } = "";
        public double DoubleValue { get; set; }
        public int Int32Value { get; set; }

        public MapValue Assign(string value) { Type = DataType.Character; StrValue = value ?? ""; return this; }
        public MapValue Assign(double value) { Type = DataType.Real; DoubleValue = value; return this; }
        public MapValue Assign(int value) { Type = DataType.Integer; Int32Value = value; return this; }

        public override string ToString()
        {
            switch (Type)
            {
                case DataType.Real: return DoubleValue.ToString(System.Globalization.CultureInfo.InvariantCulture);
                case DataType.Integer: return Int32Value.ToString();
                default: return StrValue;
            }
        }
    }
}

namespace Autodesk.Gis.Map.ObjectData
{
    public class FieldDefinition
    {
        public string Name { get; set; } = "";
        public string Description { get; set; } = "";
        public DataType Type { get; set; } = DataType.Character;

        public static FieldDefinition Create(string name, string description, DataType type)
        {
            return new FieldDefinition { Name = name, Description = description, Type = type };
        }
    }

    public class FieldDefinitions : IEnumerable<FieldDefinition>
    {
        internal readonly List<FieldDefinition> items = new List<FieldDefinition>();
        public int Count => items.Count;
        public FieldDefinition this[int index] => items[index];

        public FieldDefinition AddColumn(FieldDefinition def, int index)
        {
            items.Insert(Math.Min(Math.Max(index, 0), items.Count), def);
            return def;
        }

        public IEnumerator<FieldDefinition> GetEnumerator() => items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => items.GetEnumerator();
    }

    /// <summary>One row of a table, attached to one object.</summary>
    public class Record : IDisposable, IEnumerable<MapValue>
    {
        public ObjectId ObjectId { get; set; }
        public string TableName { get; set; } = "";
        public List<MapValue> Values { get; } = new List<MapValue>();

        public static Record Create() { return new Record(); }

        public int Count => Values.Count;
        public MapValue this[int index] => Values[index];

        public IEnumerator<MapValue> GetEnumerator() => Values.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => Values.GetEnumerator();
        public void Dispose() { }
    }

    /// <summary>The records of one table attached to one object.</summary>
    public class Records : IDisposable, IEnumerable<Record>
    {
        private readonly Table table;
        private readonly List<Record> items;

        internal Records(Table table, List<Record> items) { this.table = table; this.items = items; }

        public int Count => items.Count;
        public Record this[int index] => items[index];

        /// <summary>Writes the values of a record (one taken from this set) back into the table.</summary>
        public void UpdateRecord(Record record)
        {
            // This only checks that the record is stored in the table and writes nothing. Edits
            // already show because the records handed out are the stored objects themselves,
            // whereas the host copies the values back into the table.
            Record stored = table.AttachedRecords.Find(r => ReferenceEquals(r, record));
            if (stored == null)
                throw new InvalidOperationException("The record is not one of this table's records.");
        }

        public IEnumerator<Record> GetEnumerator() => items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => items.GetEnumerator();
        public void Dispose() { }
    }

    public class Table : DBObject
    {
        public string Name { get; set; } = "";
        public string Description { get; set; } = "";
        public List<FieldDefinition> Fields { get; } = new List<FieldDefinition>();
        public List<Record> AttachedRecords { get; } = new List<Record>();

        public FieldDefinitions FieldDefinitions
        {
            get { var defs = new FieldDefinitions(); defs.items.AddRange(Fields); return defs; }
        }

        /// <summary>Fills a record with one empty value per field, typed as the field is.</summary>
        public void InitRecord(Record record)
        {
            record.Values.Clear();
            record.TableName = Name;
            foreach (FieldDefinition f in Fields)
                record.Values.Add(new MapValue { Type = f.Type });
        }

        public void AddRecord(Record record, ObjectId id)
        {
            if (record.Values.Count != Fields.Count)
                throw new ArgumentException("The record does not fit table " + Name + ".");
            if (AttachedRecords.Contains(record))
                return;
            record.ObjectId = id;
            record.TableName = Name;
            AttachedRecords.Add(record);
        }

        public Records GetObjectTableRecords(uint filter, ObjectId id, Constants.OpenMode mode, bool openErasedRecords)
        {
            // filter, mode and openErasedRecords are ignored here, unlike the host, which opens
            // the records in the given mode.
            return new Records(this, AttachedRecords.FindAll(r => r.ObjectId == id));
        }
    }

    /// <summary>The object data tables of one drawing.</summary>
    public class Tables : IEnumerable<Table>
    {
        private readonly Database db;
        internal Tables(Database db) { this.db = db; }
        private List<Table> list => new List<Table>(System.Linq.Enumerable.OfType<Table>(db.Objects));

        public bool IsTableDefined(string name) => list.Exists(t => string.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase));

        public Table this[string name]
        {
            get
            {
                Table t = list.Find(x => string.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase));
                if (t == null) throw new KeyNotFoundException("No object data table " + name + ".");
                return t;
            }
        }

        public void Add(string name, FieldDefinitions fields, string description, bool xdataRecords)
        {
            if (IsTableDefined(name))
                throw new ArgumentException("Object data table " + name + " exists already.");
            // xdataRecords is ignored here, unlike the host, where it chooses whether records are
            // kept as extended data.
            var t = new Table { Name = name, Description = description };
            t.Fields.AddRange(fields);
            db.Register(t);
        }

        public IEnumerator<Table> GetEnumerator() => list.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => list.GetEnumerator();
    }
}
