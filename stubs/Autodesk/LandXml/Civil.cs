// Plain stand-in of the CAD host's civil API: what the LandXML import calls beyond the alignment
// basics: unit and LandXML settings, design speeds, offset alignments with widening regions and
// transitions, superelevation import from CSV, styles, sites, sample lines, COGO point and point
// group creation.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.DatabaseServices.Styles;

namespace Autodesk.Civil
{
    /// <summary>
    /// Imitates the civil host's settings, styles, sites, sample lines, offset alignments,
    /// superelevation import and point creation as plain objects registered in a Database. The
    /// settings objects are views built on each access: they hold a reference to one
    /// SettingsDrawing and read and write its fields, so a change made through any of them is kept
    /// there. Style collections and point groups find names without regard to case, and adding a
    /// name already in use throws ArgumentException. Alignment points, tangents and sample line
    /// stations all come from the alignment's PointLocation and StationOffset. An offset
    /// alignment's region list is split by AddWidening, and transitions find their neighbouring
    /// regions by position in that list.
    /// </summary>
    public enum AreaUnitType { SquareFoot = 0, SquareMeter = 1, Acre = 2, Hectare = 3 }
    public enum LinearUnitType { Foot = 0, Meter = 1 }
    public enum VolumeUnitType { CubicFoot = 0, CubicMeter = 1 }
    public enum PressureUnitType { PSI = 0, HPA = 1 }
    public enum AngleUnitType { DecimalDegrees = 0, Radians = 1, Grads = 2 }
}

namespace Autodesk.Civil.Settings
{
    public partial class SettingsDrawing
    {
        public AreaUnitType AreaUnit { get; set; } = AreaUnitType.SquareFoot;
        public LinearUnitType DistanceUnit { get; set; } = LinearUnitType.Foot;
        public VolumeUnitType VolumeUnit { get; set; } = VolumeUnitType.CubicFoot;
        public PressureUnitType PressureUnit { get; set; } = PressureUnitType.PSI;
        public AngleUnitType AngleUnit { get; set; } = AngleUnitType.DecimalDegrees;
        public AngleUnitType DirectionUnit { get; set; } = AngleUnitType.DecimalDegrees;
        public AngleFormatType DirectionFormat { get; set; } = AngleFormatType.DegreesMinutesSeconds;
        public string CoordinateSystemCode { get; set; } = "";
        public bool LandXMLWriteIdentificationElements { get; set; }
        public string LandXMLCreator { get; set; } = "";
        public string LandXMLCompany { get; set; } = "";

        public SettingsUnitZone UnitZoneSettings => new SettingsUnitZone(this);
    }

    public partial class SettingsUnitZone
    {
        private readonly SettingsDrawing s;
        internal SettingsUnitZone(SettingsDrawing s) { this.s = s; }
        public string CoordinateSystemCode { get => s.CoordinateSystemCode; set => s.CoordinateSystemCode = value; }
    }

    /// <summary>One ambient setting's unit (and, for angles, format).</summary>
    public partial class SettingsUnit<T> where T : struct
    {
        internal SettingsUnit(Func<T> get, Action<T> set) { Unit = new PropertyEnum<T>(get, set); }
        public PropertyEnum<T> Unit { get; }
    }

    public partial class SettingsDirection : SettingsUnit<AngleUnitType>
    {
        private readonly SettingsDrawing s;
        internal SettingsDirection(SettingsDrawing s) : base(() => s.DirectionUnit, v => s.DirectionUnit = v) { this.s = s; }
        public PropertyEnum<AngleFormatType> Format => new PropertyEnum<AngleFormatType>(() => s.DirectionFormat, v => s.DirectionFormat = v);
    }

    public partial class SettingsAmbient
    {
        public SettingsUnit<AreaUnitType> Area => new SettingsUnit<AreaUnitType>(() => s.AreaUnit, v => s.AreaUnit = v);
        public SettingsUnit<LinearUnitType> Distance => new SettingsUnit<LinearUnitType>(() => s.DistanceUnit, v => s.DistanceUnit = v);
        public SettingsUnit<VolumeUnitType> Volume => new SettingsUnit<VolumeUnitType>(() => s.VolumeUnit, v => s.VolumeUnit = v);
        public SettingsUnit<PressureUnitType> Pressure => new SettingsUnit<PressureUnitType>(() => s.PressureUnit, v => s.PressureUnit = v);
        public SettingsDirection Direction => new SettingsDirection(s);

        public partial class SettingsAngle
        {
            public PropertyEnum<AngleUnitType> Unit => new PropertyEnum<AngleUnitType>(() => s.AngleUnit, v => s.AngleUnit = v);
        }
    }

    public partial class SettingsLandXML
    {
        public partial class SettingsLandXMLExport
        {
            public SettingsLandXMLExportIdentification Identification => new SettingsLandXMLExportIdentification(s);
        }

        public partial class SettingsLandXMLExportIdentification
        {
            private readonly SettingsDrawing s;
            internal SettingsLandXMLExportIdentification(SettingsDrawing s) { this.s = s; }
            public bool WriteIdentificationElements { get => s.LandXMLWriteIdentificationElements; set => s.LandXMLWriteIdentificationElements = value; }
            public string Creator { get => s.LandXMLCreator; set => s.LandXMLCreator = value; }
            public string Company { get => s.LandXMLCompany; set => s.LandXMLCompany = value; }
        }
    }
}

namespace Autodesk.Civil.DatabaseServices.Styles
{
    public abstract partial class StyleBase : DBObject
    {
        public string Name { get; set; } = "";
    }
    public partial class AlignmentStyle : StyleBase { }
    public partial class SampleLineStyle : StyleBase { }

    /// <summary>The drawing's styles of one kind, by name; a drawing starts with one named "Standard".</summary>
    public partial class StyleCollectionBase<T> where T : StyleBase, new()
    {
        private readonly Database db;
        internal StyleCollectionBase(Database db)
        {
            this.db = db;
            if (!db.Objects.OfType<T>().Any()) db.Register(new T { Name = "Standard" });
        }
        private List<T> Styles => db.Objects.OfType<T>().ToList();
        public int Count => Styles.Count;
        public ObjectId this[int index] => Styles[index].ObjectId;
        public ObjectId this[string name] =>
            Styles.FirstOrDefault(s => string.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase))?.ObjectId ?? throw new ArgumentException(name);
        public bool Contains(string name) => Styles.Any(s => string.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase));
        /// <summary>Adds a style of that name; a name already used throws.</summary>
        public ObjectId Add(string name)
        {
            if (Contains(name)) throw new ArgumentException("A style named " + name + " exists.");
            return db.Register(new T { Name = name });
        }
    }

    public partial class StylesRoot
    {
        private readonly Database db;
        internal StylesRoot(Database db) { this.db = db; }
        public StyleCollectionBase<AlignmentStyle> AlignmentStyles => new StyleCollectionBase<AlignmentStyle>(db);
        public StyleCollectionBase<SampleLineStyle> SampleLineStyles => new StyleCollectionBase<SampleLineStyle>(db);
    }
}

namespace Autodesk.Civil.ApplicationServices
{
    public partial class CivilDocument
    {
        public StylesRoot Styles => new StylesRoot(Database);
        public ObjectIdCollection GetSiteIds() => Ids<Site>();
    }
}

namespace Autodesk.Civil.DatabaseServices
{
    public partial class DesignSpeed
    {
        public double Station { get; set; }
        public double Value { get; set; }
    }

    public partial class DesignSpeedCollection
    {
        private readonly List<DesignSpeed> list;
        internal DesignSpeedCollection(List<DesignSpeed> list) { this.list = list; }
        public int Count => list.Count;
        public DesignSpeed this[int index] => list[index];
        public DesignSpeed Add(double station, double value)
        {
            var speed = new DesignSpeed { Station = station, Value = value };
            list.Add(speed);
            list.Sort((a, b) => a.Station.CompareTo(b.Station));
            return speed;
        }
    }

    public partial class Alignment
    {
        /// <summary>The design speeds as a plain list, as the drawing holds them.</summary>
        public List<DesignSpeed> DesignSpeedData { get; set; } = new List<DesignSpeed>();
        public DesignSpeedCollection DesignSpeeds => new DesignSpeedCollection(DesignSpeedData);
        public ObjectId StyleId { get; set; }

        private Point3d PointAt(double station)
        {
            double e = 0, n = 0;
            PointLocation(station, 0, 1e-6, ref e, ref n, ref station);
            return new Point3d(e, n, 0);
        }
        public Point3d StartPoint => PointAt(StartingStation);
        public Point3d EndPoint => PointAt(EndingStation);
        /// <summary>The point at a distance along the alignment from its start.</summary>
        public Point3d GetPointAtDist(double dist) => PointAt(StartingStation + dist);

        /// <summary>The unit tangent at the point of the alignment nearest to the given one.</summary>
        public Vector3d GetFirstDerivative(Point3d point)
        {
            double station = 0, offset = 0, e = 0, n = 0, bearing = 0;
            StationOffset(point.X, point.Y, 1e-6, ref station, ref offset);
            PointLocation(station, 0, 1e-6, ref e, ref n, ref bearing);
            return new Vector3d(Math.Cos(bearing), Math.Sin(bearing), 0);
        }

        /// <summary>Makes an alignment that follows the parent at a constant offset (positive to the
        /// right): lines and arcs are offset, spirals become lines between their offset ends. It has
        /// one region over the parent's stations at that offset.</summary>
        public static ObjectId CreateOffsetAlignment(string alignmentName, ObjectId parentAlignmentId, double offset, ObjectId styleId)
        {
            var parent = (Alignment)parentAlignmentId.GetObject(OpenMode.ForRead);
            var align = new Alignment
            {
                Name = alignmentName, StyleId = styleId, StartingStation = parent.StartingStation, AlignmentType = AlignmentType.Offset,
                OffsetParentId = parentAlignmentId, OffsetNominal = offset, Layer = parent.Layer
            };
            Point2d At(double station)
            {
                double e = 0, n = 0;
                parent.PointLocation(station, offset, 1e-6, ref e, ref n, ref station);
                return new Point2d(e, n);
            }
            foreach (var piece in parent.Pieces)
            {
                AlignmentEntity copy;
                if (piece is AlignmentArc arc)
                    copy = new AlignmentArc { Radius = arc.Radius + (arc.Clockwise ? -offset : offset), Clockwise = arc.Clockwise, GreaterThan180 = arc.GreaterThan180, EndPoint = At(piece.EndStation) };
                else
                    copy = new AlignmentLine { EndPoint = At(piece.EndStation) };
                if (align.Entities.Count == 0) copy.StartPoint = At(piece.StartStation);
                align.Entities.Add(copy);
            }
            align.OffsetRegionCollection.Add(new AlignmentRegion { Owner = align, StartStation = parent.StartingStation, EndStation = parent.EndingStation, Offset = offset });
            return parent.Database.AddToDrawing(align);
        }
    }

    public partial class OffsetAlignmentInfo
    {
        /// <summary>Splits the region holding [startStation, endStation] so that stretch has its own region,
        /// widened away from the parent by the amount.</summary>
        public void AddWidening(double startStation, double endStation, double wideningAmount)
        {
            var regions = Regions;
            var host = regions.FirstOrDefault(r => r.StartStation <= startStation + 1e-9 && endStation <= r.EndStation + 1e-9)
                ?? throw new ArgumentException("The widening is not inside one region.");
            int i = regions.IndexOf(host);
            var widened = new AlignmentRegion { Owner = host.Owner, StartStation = startStation, EndStation = endStation, Offset = host.Offset + (NominalOffset < 0 ? -wideningAmount : wideningAmount) };
            var after = new AlignmentRegion { Owner = host.Owner, StartStation = endStation, EndStation = host.EndStation, Offset = host.Offset };
            host.EndStation = startStation;
            regions.Insert(i + 1, widened);
            regions.Insert(i + 2, after);
            regions.RemoveAll(r => r.EndStation - r.StartStation < 1e-9);
        }
    }

    public partial class AlignmentRegion
    {
        internal Alignment Owner;
        public TransitionType EntryTransitionType { get; set; } = TransitionType.NoTransition;
        public double EntryLength { get; set; }
        public double EntryEndStation { get; set; } = double.NaN;
        public TransitionType ExitTransitionType { get; set; } = TransitionType.NoTransition;
        public double ExitLength { get; set; }
        public double ExitEndStation { get; set; } = double.NaN;
        public AlignmentTransition EntryTransition => new AlignmentTransition(this, true);
        public AlignmentTransition ExitTransition => new AlignmentTransition(this, false);
    }

    /// <summary>A view of the transition at one end of a region, which the region keeps.</summary>
    public partial class AlignmentTransition
    {
        private readonly AlignmentRegion region;
        private readonly bool entry;
        internal AlignmentTransition(AlignmentRegion region, bool entry) { this.region = region; this.entry = entry; }
        public TransitionType TransitionType
        {
            get => entry ? region.EntryTransitionType : region.ExitTransitionType;
            set { if (entry) region.EntryTransitionType = value; else region.ExitTransitionType = value; }
        }
        public AlignmentTransitionDescription TransitionDescription => new AlignmentTransitionDescription(region, entry);
        private AlignmentRegion Neighbour(int step)
        {
            var regions = region.Owner?.OffsetRegionCollection;
            int i = regions?.IndexOf(region) ?? -1;
            return i < 0 || i + step < 0 || i + step >= regions.Count ? null : regions[i + step];
        }
        public AlignmentRegion PreviousRegion => Neighbour(-1);
        public AlignmentRegion NextRegion => Neighbour(1);
    }

    /// <summary>Length and end station of a transition; the end station defaults to the region's boundary.</summary>
    public partial class AlignmentTransitionDescription
    {
        private readonly AlignmentRegion region;
        private readonly bool entry;
        internal AlignmentTransitionDescription(AlignmentRegion region, bool entry) { this.region = region; this.entry = entry; }
        public double Length
        {
            get => entry ? region.EntryLength : region.ExitLength;
            set { if (entry) region.EntryLength = value; else region.ExitLength = value; }
        }
        public double EndStation
        {
            get
            {
                double s = entry ? region.EntryEndStation : region.ExitEndStation;
                return double.IsNaN(s) ? (entry ? region.StartStation : region.EndStation) : s;
            }
            set { if (entry) region.EntryEndStation = value; else region.ExitEndStation = value; }
        }
    }

    public partial class SuperelevationCurveCollection
    {
        private static readonly string[] Segments = { "LeftOutShoulder", "LeftOutLane", "LeftInLane", "LeftInShoulder", "RightOutShoulder", "RightOutLane", "RightInLane", "RightInShoulder" };

        /// <summary>Station text as the CSV writes it: "728.175m" or "7+28.175m".</summary>
        private static double ParseStation(string text)
        {
            var parts = text.Trim().TrimEnd('m', 'M').Split('+');
            return parts.Length == 2
                ? double.Parse(parts[0], CultureInfo.InvariantCulture) * 100 + double.Parse(parts[1], CultureInfo.InvariantCulture)
                : double.Parse(parts[0], CultureInfo.InvariantCulture);
        }

        /// <summary>Reads a superelevation CSV (UTF-8 or Shift_JIS): a header, then per row the region,
        /// station, description, smoothing length and eight slopes in percent. Each region becomes one
        /// curve; rows without a region (the alignment's begin and end) join the nearest curve.</summary>
        public static void ImportSuperelevationDataFromFile(string fileName, ObjectId alignmentId, bool replaceExisting)
        {
            var bytes = File.ReadAllBytes(fileName);
            string text;
            try { text = new UTF8Encoding(false, true).GetString(bytes); }
            catch (DecoderFallbackException) { text = Encoding.GetEncoding("shift_jis").GetString(bytes); }
            var rows = text.Split(new[] { "\r\n", "\n" }, StringSplitOptions.RemoveEmptyEntries).Skip(1).Select(l => l.Split(',')).ToList();
            var align = (Alignment)alignmentId.GetObject(OpenMode.ForWrite);
            if (replaceExisting) align.SuperelevationCurves.Clear();
            var curves = new Dictionary<string, SuperelevationCurve>();
            var loose = new List<SuperelevationCriticalStation>();
            foreach (var r in rows)
            {
                var cs = new SuperelevationCriticalStation { Station = ParseStation(r[1]) };
                var type = r[2].Replace(" ", "");
                cs.StationType = Enum.TryParse(type, out SuperelevationCriticalStationType t) ? t : SuperelevationCriticalStationType.Manual;
                for (int i = 0; i < Segments.Length; i++)
                    cs.SetSlope((SuperelevationCrossSegmentType)Enum.Parse(typeof(SuperelevationCrossSegmentType), Segments[i]),
                        double.Parse(r[4 + i].Trim().TrimEnd('%'), CultureInfo.InvariantCulture) / 100);
                if (r[0].Trim().Length == 0) { loose.Add(cs); continue; }
                if (!curves.TryGetValue(r[0], out var curve))
                {
                    curves[r[0]] = curve = new SuperelevationCurve { Name = "Curve." + r[0] };
                    align.SuperelevationCurves.Add(curve);
                }
                curve.CriticalStations.Add(cs);
            }
            foreach (var cs in loose)
            {
                var curve = align.SuperelevationCurves.OrderBy(c => Math.Min(Math.Abs(c.StartStation - cs.Station), Math.Abs(c.EndStation - cs.Station))).FirstOrDefault();
                if (curve == null) align.SuperelevationCurves.Add(curve = new SuperelevationCurve { Name = "Curve.1" });
                curve.CriticalStations.Add(cs);
            }
            foreach (var curve in align.SuperelevationCurves) curve.CriticalStations.Sort((a, b) => a.Station.CompareTo(b.Station));
        }
    }

    /// <summary>A site: a named container of parcels and feature lines.</summary>
    public partial class Site : DBObject
    {
        public string Name { get; set; } = "";
        public string Description { get; set; } = "";
        public static ObjectId Create(CivilDocument doc, string name) => doc.Database.Register(new Site { Name = name });
    }

    /// <summary>The sample lines along one alignment.</summary>
    public partial class SampleLineGroup : DBObject
    {
        public string Name { get; set; } = "";
        public ObjectId ParentAlignmentId { get; set; }
        public static ObjectId Create(string groupName, ObjectId parentAlignmentId) =>
            parentAlignmentId.Database.Register(new SampleLineGroup { Name = groupName, ParentAlignmentId = parentAlignmentId });
    }

    public partial class SampleLineVertex
    {
        public Point2d Location { get; set; }
    }

    /// <summary>A line across the group's alignment; its station is where it crosses the alignment.</summary>
    public partial class SampleLine : Entity
    {
        public string Name { get; set; } = "";
        public ObjectId GroupId { get; set; }
        public ObjectId StyleId { get; set; }
        public bool LockToStation { get; set; } = true;
        public List<SampleLineVertex> Vertices { get; set; } = new List<SampleLineVertex>();

        private Alignment Parent => (Alignment)((SampleLineGroup)GroupId.GetObject(OpenMode.ForRead)).ParentAlignmentId.GetObject(OpenMode.ForRead);

        /// <summary>Setting it moves and turns the line with the alignment to the new station.</summary>
        [System.Xml.Serialization.XmlIgnore]
        public double Station
        {
            get
            {
                var a = Parent;
                var so = Vertices.Select(v => { double s = 0, o = 0; a.StationOffset(v.Location.X, v.Location.Y, 1e-6, ref s, ref o); return (s, o); }).ToList();
                for (int i = 0; i + 1 < so.Count; i++)
                    if (so[i].o * so[i + 1].o <= 0 && so[i].o != so[i + 1].o)
                    {
                        double t = so[i].o / (so[i].o - so[i + 1].o);
                        double s = 0, o = 0;
                        var p0 = Vertices[i].Location; var p1 = Vertices[i + 1].Location;
                        a.StationOffset(p0.X + (p1.X - p0.X) * t, p0.Y + (p1.Y - p0.Y) * t, 1e-6, ref s, ref o);
                        return s;
                    }
                return so.OrderBy(x => Math.Abs(x.o)).First().s;
            }
            set
            {
                var a = Parent;
                double e0 = 0, n0 = 0, b0 = 0, e1 = 0, n1 = 0, b1 = 0, old = Station;
                a.PointLocation(old, 0, 1e-6, ref e0, ref n0, ref b0);
                a.PointLocation(value, 0, 1e-6, ref e1, ref n1, ref b1);
                double turn = b1 - b0, c = Math.Cos(turn), s = Math.Sin(turn);
                foreach (var v in Vertices)
                {
                    double dx = v.Location.X - e0, dy = v.Location.Y - n0;
                    v.Location = new Point2d(e1 + dx * c - dy * s, n1 + dx * s + dy * c);
                }
            }
        }

        public static ObjectId Create(string name, ObjectId groupId, Point2dCollection points)
        {
            var db = groupId.Database;
            var line = new SampleLine { Name = name, GroupId = groupId };
            line.Vertices.AddRange(points.Select(p => new SampleLineVertex { Location = p }));
            return db.AddToDrawing(line);
        }
    }

    public partial class CogoPointCollection
    {
        /// <summary>Adds a point at the location, numbered one past the highest number in use.</summary>
        public ObjectId Add(Point3d location, bool useNextPointNumber)
        {
            var number = doc.All<CogoPoint>().Select(p => p.PointNumber).DefaultIfEmpty(0u).Max() + 1;
            return doc.Database.AddToDrawing(new CogoPoint { PointNumber = number, Easting = location.X, Northing = location.Y, Elevation = location.Z });
        }
    }

    public partial class PointGroupCollection
    {
        public ObjectId Add(string name)
        {
            if (doc.All<PointGroup>().Any(g => string.Equals(g.Name, name, StringComparison.OrdinalIgnoreCase))) throw new ArgumentException("A point group named " + name + " exists.");
            return doc.Database.Register(new PointGroup { Name = name });
        }
    }

    /// <summary>Which points a group takes: numbers and ranges such as "1,3,5-7".</summary>
    public partial class StandardPointGroupQuery
    {
        public string IncludeNumbers { get; set; } = "";
    }

    public partial class PointGroup
    {
        public string IncludeNumbers { get; set; } = "";
        public void SetQuery(StandardPointGroupQuery query) => IncludeNumbers = query.IncludeNumbers;
        /// <summary>Brings the group's points up to date with its query.</summary>
        public void Update() { }
    }
}
