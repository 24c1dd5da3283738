// Plain stand-in of the CAD host's API: the drawing database, its objects, tables and transactions.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Runtime;
using AcEx = Autodesk.AutoCAD.Runtime.Exception;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum OpenMode { ForRead = 0, ForWrite = 1, ForNotify = 2 }

    public partial struct Handle
    {
        public Handle(long value) { Value = value; }
        public long Value { get; }
        public override string ToString() => Value.ToString("X");
    }

    /// <summary>Refers to one object of a database; the null id refers to none.</summary>
    public partial struct ObjectId : IEquatable<ObjectId>
    {
        internal ObjectId(DBObject obj) { Target = obj; }
        internal DBObject Target { get; }
        public static ObjectId Null => default;
        public bool IsNull => Target == null;
        public bool IsValid => Target != null && Target.Database != null;
        public bool IsErased => Target != null && Target.IsErased;
        public Handle Handle => Target?.Handle ?? default;
        public Database Database => Target?.Database;
        public RXClass ObjectClass => Target == null ? null : RXClass.GetClass(Target.GetType());
        public DBObject GetObject(OpenMode mode) => GetObject(mode, false);
        public DBObject GetObject(OpenMode mode, bool openErased)
        {
            if (Target == null) throw new AcEx(ErrorStatus.NullObjectId);
            if (Target.IsErased && !openErased) throw new AcEx(ErrorStatus.WasErased);
            Target.Database?.TransactionManager.Open(Target, mode);
            return Target;
        }
        public bool Equals(ObjectId other) => ReferenceEquals(Target, other.Target);
        public override bool Equals(object obj) => obj is ObjectId id && Equals(id);
        public override int GetHashCode() => Target?.GetHashCode() ?? 0;
        public static bool operator ==(ObjectId a, ObjectId b) => a.Equals(b);
        public static bool operator !=(ObjectId a, ObjectId b) => !a.Equals(b);
        public override string ToString() => "(" + Handle + ")";
    }

    public partial class ObjectIdCollection : List<ObjectId>
    {
        public ObjectIdCollection() { }
        public ObjectIdCollection(ObjectId[] ids) : base(ids) { }
    }

    public partial class DBObject : IDisposable
    {
        public Database Database { get; internal set; }
        public Handle Handle { get; internal set; }
        public ObjectId ObjectId => Database == null ? ObjectId.Null : new ObjectId(this);
        public ObjectId Id => ObjectId;
        public ObjectId OwnerId { get; set; }
        public bool IsErased { get; private set; }
        public bool IsWriteEnabled { get; internal set; } = true;
        /// <summary>Opened by a transaction that has ended, and not opened since.</summary>
        internal bool IsClosed { get; set; }
        public void AssertReadEnabled() { if (IsClosed) throw new AcEx(ErrorStatus.NotOpenForRead); }
        public void AssertWriteEnabled() { if (IsClosed || !IsWriteEnabled) throw new AcEx(ErrorStatus.NotOpenForWrite); }
        public bool IsNewObject => Database == null;
        public void UpgradeOpen() => IsWriteEnabled = true;
        /// <summary>
        /// Does nothing in this stub, so an object opened for write stays write-enabled, unlike
        /// AutoCAD, where DowngradeOpen reopens the object for read.
        /// </summary>
        public void DowngradeOpen() { }
        /// <summary>
        /// Erasing here only sets the flag, with no open-for-write check, unlike AutoCAD, which
        /// throws when the object is not open for write.
        /// </summary>
        public void Erase() => Erase(true);
        public void Erase(bool erasing) => IsErased = erasing;
        /// <summary>
        /// Close and Dispose do nothing in this stub, unlike AutoCAD, where they close the object
        /// or release it.
        /// </summary>
        public void Close() { }
        public void Dispose() { }
        /// <summary>Called when the object joins a database, so it can register the objects it holds.</summary>
        protected internal virtual void OnAdded(Database db) { }
    }

    public partial class Extents3d
    {
        public Extents3d() { }
        public Extents3d(Geometry.Point3d min, Geometry.Point3d max) { MinPoint = min; MaxPoint = max; }
        public Geometry.Point3d MinPoint { get; set; }
        public Geometry.Point3d MaxPoint { get; set; }
        public void AddPoint(Geometry.Point3d p)
        {
            MinPoint = new Geometry.Point3d(Math.Min(MinPoint.X, p.X), Math.Min(MinPoint.Y, p.Y), Math.Min(MinPoint.Z, p.Z));
            MaxPoint = new Geometry.Point3d(Math.Max(MaxPoint.X, p.X), Math.Max(MaxPoint.Y, p.Y), Math.Max(MaxPoint.Z, p.Z));
        }
    }

    public partial class Database : IDisposable
    {
        private readonly SortedDictionary<long, DBObject> objects = new SortedDictionary<long, DBObject>();
        private long nextHandle = 1;

        public Database() : this(true, true) { }
        /// <summary>
        /// Both arguments are ignored: every database gets the block, layer and text style tables
        /// with their default records, unlike AutoCAD, where passing false for buildDefaultDrawing
        /// gives an empty database.
        /// </summary>
        public Database(bool buildDefaultDrawing, bool noDocument)
        {
            BlockTableId = Register(new BlockTable());
            var blocks = (BlockTable)BlockTableId.Target;
            blocks.Add(new BlockTableRecord { Name = BlockTableRecord.ModelSpace });
            blocks.Add(new BlockTableRecord { Name = BlockTableRecord.PaperSpace });
            LayerTableId = Register(new LayerTable());
            Clayer = ((LayerTable)LayerTableId.Target).Add(new LayerTableRecord { Name = "0" });
            TextStyleTableId = Register(new TextStyleTable());
            Textstyle = ((TextStyleTable)TextStyleTableId.Target).Add(new TextStyleTableRecord { Name = "Standard", FileName = "txt" });
            TransactionManager = new TransactionManager(this);
        }

        public ObjectId BlockTableId { get; }
        public ObjectId LayerTableId { get; }
        public ObjectId TextStyleTableId { get; }
        public ObjectId Clayer { get; set; }
        public ObjectId Textstyle { get; set; }
        public string Filename { get; set; } = "";
        public TransactionManager TransactionManager { get; }
        public ObjectId CurrentSpaceId => ((BlockTable)BlockTableId.Target)[BlockTableRecord.ModelSpace];

        /// <summary>Every live object of the drawing, in handle order.</summary>
        public IEnumerable<DBObject> Objects => objects.Values.Where(o => !o.IsErased);

        /// <summary>Gives the object a handle in this database (the one asked for where it is free).</summary>
        public ObjectId Register(DBObject obj, long handle = 0)
        {
            if (obj.Database == this) return obj.ObjectId;
            if (handle <= 0 || objects.ContainsKey(handle)) handle = nextHandle;
            nextHandle = Math.Max(nextHandle, handle + 1);
            obj.Database = this;
            obj.Handle = new Handle(handle);
            objects[handle] = obj;
            TransactionManager?.TopTransaction?.Created.Add(obj);
            obj.OnAdded(this);
            return obj.ObjectId;
        }

        internal void Drop(DBObject obj)
        {
            objects.Remove(obj.Handle.Value);
            obj.Erase();
        }

        /// <summary>
        /// The createIfNotFound flag and the identifier are ignored, so an unknown handle always
        /// gives the null id, unlike AutoCAD, where asking to create makes an id for the handle.
        /// </summary>
        public ObjectId GetObjectId(bool createIfNotFound, Handle objHandle, int identifier) =>
            objects.TryGetValue(objHandle.Value, out var o) ? o.ObjectId : ObjectId.Null;

        public bool TryGetObjectId(Handle objHandle, out ObjectId id)
        {
            id = GetObjectId(false, objHandle, 0);
            return !id.IsNull;
        }

        /// <summary>Adds a stand-alone object the way the drawing file holds it: entities to model space,
        /// table records to their table, anything else without owner.</summary>
        public virtual ObjectId AddToDrawing(DBObject obj, long handle = 0)
        {
            if (obj is Entity ent)
            {
                var ms = (BlockTableRecord)CurrentSpaceId.Target;
                Register(ent, handle);
                return ms.AppendEntity(ent);
            }
            if (obj is SymbolTableRecord rec)
            {
                var table = objects.Values.OfType<SymbolTable>().FirstOrDefault(t => t.RecordType.IsInstanceOfType(rec));
                if (table != null)
                {
                    Register(rec, handle);
                    return table.Add(rec);
                }
            }
            return Register(obj, handle);
        }

        /// <summary>
        /// Does nothing in this stub, unlike AutoCAD, where disposing a database frees it.
        /// </summary>
        public void Dispose() { }
    }

    public static partial class HostApplicationServices
    {
        public static Database WorkingDatabase { get; set; }
    }

    public partial class TransactionManager
    {
        private readonly Database db;
        private readonly Stack<Transaction> open = new Stack<Transaction>();
        internal TransactionManager(Database db) { this.db = db; }
        public Transaction TopTransaction => open.Count > 0 ? open.Peek() : null;
        public int NumberOfActiveTransactions => open.Count;
        public Transaction StartTransaction() { var t = new Transaction(this, db); open.Push(t); return t; }
        /// <summary>
        /// Gives an ordinary stacked Transaction, unlike AutoCAD, which returns a separate
        /// OpenCloseTransaction.
        /// </summary>
        public Transaction StartOpenCloseTransaction() => StartTransaction();
        public DBObject GetObject(ObjectId id, OpenMode mode) => id.GetObject(mode);
        public DBObject GetObject(ObjectId id, OpenMode mode, bool openErased) => id.GetObject(mode, openErased);
        public void AddNewlyCreatedDBObject(DBObject obj, bool add) => TopTransaction?.AddNewlyCreatedDBObject(obj, add);
        internal void End(Transaction t)
        {
            if (open.Count > 0 && open.Peek() == t) open.Pop();
        }
        private bool Holds(DBObject obj, bool forWrite) => open.Any(t => t.Opened.TryGetValue(obj, out var m) && (!forWrite || m == OpenMode.ForWrite));
        /// <summary>The top transaction (if any) holds the object open; it can be changed while one holds it for write.</summary>
        internal void Open(DBObject obj, OpenMode mode)
        {
            var top = TopTransaction;
            if (top != null && (mode == OpenMode.ForWrite || !top.Opened.ContainsKey(obj))) top.Opened[obj] = mode;
            obj.IsClosed = false;
            obj.IsWriteEnabled = mode == OpenMode.ForWrite || Holds(obj, true);
        }
        /// <summary>An ended transaction's objects pass to the one around it when it committed, else they close.</summary>
        internal void Close(Transaction t, bool committed)
        {
            foreach (var o in t.Opened)
                if (committed && TopTransaction != null) Open(o.Key, o.Value);
                else if (Holds(o.Key, false)) o.Key.IsWriteEnabled = Holds(o.Key, true);
                else o.Key.IsClosed = true;
        }
    }

    /// <summary>Opens objects and adds new ones; Commit keeps what was added, Dispose without Commit drops it.</summary>
    public partial class Transaction : IDisposable
    {
        private readonly TransactionManager manager;
        internal readonly List<DBObject> Created = new List<DBObject>();
        internal readonly Dictionary<DBObject, OpenMode> Opened = new Dictionary<DBObject, OpenMode>();
        private bool ended;
        internal Transaction(TransactionManager manager, Database db) { this.manager = manager; Database = db; }
        public Database Database { get; }
        public TransactionManager TransactionManager => manager;
        public DBObject GetObject(ObjectId id, OpenMode mode) => id.GetObject(mode);
        public DBObject GetObject(ObjectId id, OpenMode mode, bool openErased) => id.GetObject(mode, openErased);
        /// <summary>
        /// The forceOpenOnLockedLayer flag is ignored and locked layers never block opening for
        /// write, unlike AutoCAD, which throws when an entity on a locked layer is opened for write
        /// without forcing.
        /// </summary>
        public DBObject GetObject(ObjectId id, OpenMode mode, bool openErased, bool forceOpenOnLockedLayer) => id.GetObject(mode, openErased);
        public void AddNewlyCreatedDBObject(DBObject obj, bool add)
        {
            if (!add) return;
            if (obj.Database == null) Database.Register(obj);
            if (!Created.Contains(obj)) Created.Add(obj);
        }
        public void Commit()
        {
            if (ended) throw new AcEx(ErrorStatus.NotTopTransaction);
            ended = true;
            manager.End(this);
            manager.TopTransaction?.Created.AddRange(Created);
            manager.Close(this, true);
        }
        public void Abort()
        {
            if (ended) return;
            ended = true;
            manager.End(this);
            foreach (var o in Created) Database.Drop(o);
            manager.Close(this, false);
        }
        public void Dispose() => Abort();
    }

    // ---- symbol tables ----

    public abstract partial class SymbolTableRecord : DBObject
    {
        public string Name { get; set; } = "";
    }

    public abstract partial class SymbolTable : DBObject, IEnumerable<ObjectId>
    {
        protected readonly List<ObjectId> records = new List<ObjectId>();
        internal abstract Type RecordType { get; }
        public bool Has(string name) => Find(name) != null;
        public bool Has(ObjectId id) => records.Contains(id) && !id.IsErased;
        public ObjectId this[string name] => Find(name)?.ObjectId ?? throw new AcEx(ErrorStatus.KeyNotFound, name);
        public ObjectId Add(SymbolTableRecord record)
        {
            if (Find(record.Name) is SymbolTableRecord old && old != record) throw new AcEx(ErrorStatus.DuplicateRecordName, record.Name);
            var id = Database.Register(record);
            record.OwnerId = ObjectId;
            if (!records.Contains(id)) records.Add(id);
            return id;
        }
        private SymbolTableRecord Find(string name) =>
            records.Where(r => !r.IsErased).Select(r => (SymbolTableRecord)r.Target)
                   .FirstOrDefault(r => string.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase));
        public IEnumerator<ObjectId> GetEnumerator() => records.Where(r => !r.IsErased).ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public partial class BlockTable : SymbolTable { internal override Type RecordType => typeof(BlockTableRecord); }

    public partial class BlockTableRecord : SymbolTableRecord, IEnumerable<ObjectId>
    {
        public const string ModelSpace = "*Model_Space";
        public const string PaperSpace = "*Paper_Space";
        private readonly List<ObjectId> entities = new List<ObjectId>();
        public bool IsLayout => Name.StartsWith("*");
        public ObjectId AppendEntity(Entity entity)
        {
            if (Database == null) return ObjectId.Null; // a record outside any drawing gives its entities no id
            var id = Database.Register(entity);
            entity.OwnerId = ObjectId;
            if (string.IsNullOrEmpty(entity.Layer)) entity.Layer = "0";
            if (!entities.Contains(id)) entities.Add(id);
            return id;
        }
        public IEnumerator<ObjectId> GetEnumerator() => entities.Where(e => !e.IsErased).ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public partial class LayerTable : SymbolTable { internal override Type RecordType => typeof(LayerTableRecord); }

    public partial class LayerTableRecord : SymbolTableRecord
    {
        public Colors.Color Color { get; set; } = Colors.Color.FromColorIndex(Colors.ColorMethod.ByAci, 7);
        public short ColorIndex { get => Color.ColorIndex; set => Color = Colors.Color.FromColorIndex(Colors.ColorMethod.ByAci, value); }
        public bool IsOff { get; set; }
        public bool IsFrozen { get; set; }
        public bool IsLocked { get; set; }
    }

    public partial class TextStyleTable : SymbolTable { internal override Type RecordType => typeof(TextStyleTableRecord); }

    public partial class TextStyleTableRecord : SymbolTableRecord
    {
        public string FileName { get; set; } = "";
        public string BigFontFileName { get; set; } = "";
        public double TextSize { get; set; }
        public double XScale { get; set; } = 1;
    }
}
