// Plain stand-in of the CAD host's civil API: the civil view of a drawing (its alignments, COGO
// points, point groups, user-defined point properties) and the drawing settings it reads.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.Settings;

namespace Autodesk.Civil.ApplicationServices
{
    public static partial class CivilApplication
    {
        public static CivilDocument ActiveDocument =>
            CivilDocument.GetCivilDocument(Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument?.Database
                ?? HostApplicationServices.WorkingDatabase);
    }

    /// <summary>A view of one drawing: everything it lists is held by the drawing's database.</summary>
    public partial class CivilDocument
    {
        private CivilDocument(Database db) { Database = db; }
        public Database Database { get; }
        public static CivilDocument GetCivilDocument(Database db) => new CivilDocument(db);

        internal IEnumerable<T> All<T>() where T : DBObject => Database.Objects.OfType<T>();
        internal ObjectIdCollection Ids<T>() where T : DBObject => new ObjectIdCollection(All<T>().Select(o => o.ObjectId).ToArray());

        public ObjectIdCollection GetAlignmentIds() => Ids<Alignment>();
        public CogoPointCollection CogoPoints => new CogoPointCollection(this);
        public PointGroupCollection PointGroups => new PointGroupCollection(this);
        public IEnumerable<UDP> PointUDPs => All<UDP>();
        public SettingsRoot Settings => new SettingsRoot(Database);
    }
}

namespace Autodesk.Civil.Settings
{
    public enum AngleFormatType { Decimal = 0, DegreesMinutesSeconds = 1, Dms = 1, Radians = 2, Grads = 3 }
    public enum LandXMLAngularUnits { Radians = 0, Grads = 1, DecimalDegrees = 2, DegreesMinutesSeconds = 3, DecimalDms = 4 }

    public partial class PropertyEnum<T> where T : struct
    {
        private readonly Func<T> get;
        private readonly Action<T> set;
        internal PropertyEnum(Func<T> get, Action<T> set) { this.get = get; this.set = set; }
        public T Value { get => get(); set => set(value); }
    }

    /// <summary>The drawing's settings, held in the drawing as one object (made on first use).</summary>
    public partial class SettingsDrawing : DBObject
    {
        public AngleFormatType AngleFormat { get; set; } = AngleFormatType.DegreesMinutesSeconds;
        public LandXMLAngularUnits LandXMLExportAngleDirectionFormat { get; set; } = LandXMLAngularUnits.DegreesMinutesSeconds;

        public SettingsAmbient AmbientSettings => new SettingsAmbient(this);

        internal static SettingsDrawing Of(Database db) =>
            db.Objects.OfType<SettingsDrawing>().FirstOrDefault() ?? (SettingsDrawing)db.AddToDrawing(new SettingsDrawing()).GetObject(OpenMode.ForRead);
    }

    public partial class SettingsAmbient
    {
        private readonly SettingsDrawing s;
        internal SettingsAmbient(SettingsDrawing s) { this.s = s; }
        public SettingsAngle Angle => new SettingsAngle(s);

        public partial class SettingsAngle
        {
            private readonly SettingsDrawing s;
            internal SettingsAngle(SettingsDrawing s) { this.s = s; }
            public PropertyEnum<AngleFormatType> Format => new PropertyEnum<AngleFormatType>(() => s.AngleFormat, v => s.AngleFormat = v);
        }
    }

    public partial class SettingsRoot
    {
        private readonly Database db;
        internal SettingsRoot(Database db) { this.db = db; }
        public SettingsDrawing DrawingSettings => SettingsDrawing.Of(db);
        public SettingsLandXML LandXMLSettings => new SettingsLandXML(SettingsDrawing.Of(db));
    }

    public partial class SettingsLandXML
    {
        private readonly SettingsDrawing s;
        internal SettingsLandXML(SettingsDrawing s) { this.s = s; }
        public SettingsLandXMLExport Export => new SettingsLandXMLExport(s);

        public partial class SettingsLandXMLExport
        {
            private readonly SettingsDrawing s;
            internal SettingsLandXMLExport(SettingsDrawing s) { this.s = s; }
            public SettingsLandXMLExportData Data => new SettingsLandXMLExportData(s);
        }

        public partial class SettingsLandXMLExportData
        {
            private readonly SettingsDrawing s;
            internal SettingsLandXMLExportData(SettingsDrawing s) { this.s = s; }
            public LandXMLAngularUnits AngleDirectionFormat { get => s.LandXMLExportAngleDirectionFormat; set => s.LandXMLExportAngleDirectionFormat = value; }
        }
    }
}
