// Plain stand-in of the CAD host's API: drawable entities that keep their properties.
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum Poly3dType { SimplePoly = 0, QuadSplinePoly, CubicSplinePoly }
    public enum TextHorizontalMode { TextLeft = 0, TextCenter = 1, TextRight = 2, TextAlign = 3, TextMid = 4, TextFit = 5 }
    public enum TextVerticalMode { TextBase = 0, TextBottom = 1, TextVerticalMid = 2, TextTop = 3 }

    public abstract partial class Entity : DBObject
    {
        private Colors.Color color;
        public string Layer { get; set; } = "";
        [System.Xml.Serialization.XmlIgnore]
        public ObjectId LayerId
        {
            get => Database != null && Database.LayerTableId.GetObject(OpenMode.ForRead) is LayerTable t && t.Has(Layer) ? t[Layer] : ObjectId.Null;
            set => Layer = ((LayerTableRecord)value.GetObject(OpenMode.ForRead)).Name;
        }
        /// <summary>256 is ByLayer, 0 ByBlock.</summary>
        public int ColorIndex { get => color?.ColorIndex ?? 256; set => color = Colors.Color.FromColorIndex(Colors.ColorMethod.ByAci, (short)value); }
        public Colors.Color Color { get => color ?? Colors.Color.FromColorIndex(Colors.ColorMethod.ByLayer, 256); set => color = value; }
        public string Linetype { get; set; } = "ByLayer";
        public bool Visible { get; set; } = true;
        public void SetDatabaseDefaults() => SetDatabaseDefaults(HostApplicationServices.WorkingDatabase);
        public void SetDatabaseDefaults(Database db)
        {
            // Only the current layer is copied from the database. The host's SetDatabaseDefaults
            // also sets colour, linetype, linetype scale, lineweight and other settings from the
            // database's current values.
            if (db != null) Layer = ((LayerTableRecord)db.Clayer.GetObject(OpenMode.ForRead)).Name;
        }
    }

    public abstract partial class Curve : Entity
    {
        public virtual Point3d StartPoint { get; set; }
        public virtual Point3d EndPoint { get; set; }
        public virtual bool Closed { get; set; }
    }

    public partial class Line : Curve
    {
        public Line() { }
        public Line(Point3d start, Point3d end) { StartPoint = start; EndPoint = end; }
        public double Length => StartPoint.DistanceTo(EndPoint);
        public double Angle => StartPoint.GetVectorTo(EndPoint).Convert2d().Angle;
    }

    public partial class PolylineVertex
    {
        public Point2d Point { get; set; }
        public double Bulge { get; set; }
        public double StartWidth { get; set; }
        public double EndWidth { get; set; }
    }

    /// <summary>Lightweight polyline: 2D vertices at one elevation.</summary>
    public partial class Polyline : Curve
    {
        public Polyline() { }
        public Polyline(int vertices) { }
        public List<PolylineVertex> Vertices { get; set; } = new List<PolylineVertex>();
        public double Elevation { get; set; }
        public override bool Closed { get; set; }
        public int NumberOfVertices => Vertices.Count;
        public void AddVertexAt(int index, Point2d pt, double bulge, double startWidth, double endWidth) =>
            Vertices.Insert(index, new PolylineVertex { Point = pt, Bulge = bulge, StartWidth = startWidth, EndWidth = endWidth });
        public void RemoveVertexAt(int index) => Vertices.RemoveAt(index);
        public Point2d GetPoint2dAt(int index) => Vertices[index].Point;
        public Point3d GetPoint3dAt(int index) => new Point3d(Vertices[index].Point.X, Vertices[index].Point.Y, Elevation);
        public void SetPointAt(int index, Point2d pt) => Vertices[index].Point = pt;
        public double GetBulgeAt(int index) => Vertices[index].Bulge;
        [System.Xml.Serialization.XmlIgnore]
        public override Point3d StartPoint { get => GetPoint3dAt(0); set { } }
        [System.Xml.Serialization.XmlIgnore]
        public override Point3d EndPoint { get => GetPoint3dAt(Closed ? 0 : Vertices.Count - 1); set { } }
        /// <summary>Length of the path, arcs (bulges) included.</summary>
        public double Length
        {
            get
            {
                double len = 0;
                int n = Closed ? Vertices.Count : Vertices.Count - 1;
                for (int i = 0; i < n; i++)
                {
                    var a = Vertices[i]; var b = Vertices[(i + 1) % Vertices.Count];
                    double chord = a.Point.GetDistanceTo(b.Point), angle = 4 * Math.Atan(Math.Abs(a.Bulge));
                    len += a.Bulge == 0 ? chord : chord / 2 / Math.Sin(angle / 2) * angle;
                }
                return len;
            }
        }
        /// <summary>Area enclosed by the straight segments.</summary>
        public double Area
        {
            get
            {
                // Bulges are ignored here: the shoelace sum runs over vertex points only. The
                // host's Polyline.Area follows arc segments, so with any nonzero bulge the two
                // results differ.
                double s = 0;
                for (int i = 0; i < Vertices.Count; i++)
                {
                    var a = Vertices[i].Point; var b = Vertices[(i + 1) % Vertices.Count].Point;
                    s += a.X * b.Y - b.X * a.Y;
                }
                return Math.Abs(s) / 2;
            }
        }
    }

    public partial class PolylineVertex3d : Entity
    {
        public PolylineVertex3d() { }
        public PolylineVertex3d(Point3d position) { Position = position; }
        public Point3d Position { get; set; }
    }

    /// <summary>3D polyline; its vertices are objects of their own, enumerated by id.</summary>
    public partial class Polyline3d : Curve, IEnumerable<ObjectId>
    {
        public Polyline3d() { }
        public Polyline3d(Poly3dType type, Point3dCollection vertices, bool closed)
        {
            PolyType = type; Closed = closed;
            foreach (var p in vertices) Vertices.Add(new PolylineVertex3d(p));
        }
        public Poly3dType PolyType { get; set; }
        public override bool Closed { get; set; }
        public List<PolylineVertex3d> Vertices { get; set; } = new List<PolylineVertex3d>();
        public ObjectId AppendVertex(PolylineVertex3d vertex)
        {
            Vertices.Add(vertex);
            vertex.OwnerId = ObjectId;
            return Database == null ? ObjectId.Null : Database.Register(vertex);
        }
        [System.Xml.Serialization.XmlIgnore]
        public override Point3d StartPoint { get => Vertices[0].Position; set { } }
        [System.Xml.Serialization.XmlIgnore]
        public override Point3d EndPoint { get => Vertices[Closed ? 0 : Vertices.Count - 1].Position; set { } }
        /// <summary>
        /// Length is measured along the straight segments between vertices whatever PolyType is.
        /// The host measures QuadSplinePoly and CubicSplinePoly polylines along the fitted spline,
        /// which gives a different length.
        /// </summary>
        public double Length => Vertices.Zip(Vertices.Skip(1), (a, b) => a.Position.DistanceTo(b.Position)).Sum()
                                + (Closed && Vertices.Count > 1 ? Vertices[Vertices.Count - 1].Position.DistanceTo(Vertices[0].Position) : 0);
        protected internal override void OnAdded(Database db)
        {
            foreach (var v in Vertices) { db.Register(v); v.OwnerId = ObjectId; }
        }
        public IEnumerator<ObjectId> GetEnumerator() => Vertices.Select(v => v.ObjectId).ToList().GetEnumerator();
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public partial class Circle : Curve
    {
        public Circle() { }
        public Circle(Point3d center, Vector3d normal, double radius) { Center = center; Normal = normal; Radius = radius; }
        public Point3d Center { get; set; }
        public Vector3d Normal { get; set; } = Vector3d.ZAxis;
        public double Radius { get; set; }
        public double Diameter => 2 * Radius;
        public double Area => Math.PI * Radius * Radius;
        public double Circumference => 2 * Math.PI * Radius;
        [System.Xml.Serialization.XmlIgnore]
        public override Point3d StartPoint { get => new Point3d(Center.X + Radius, Center.Y, Center.Z); set { } }
        [System.Xml.Serialization.XmlIgnore]
        public override Point3d EndPoint { get => StartPoint; set { } }
    }

    /// <summary>Arc counter-clockwise from StartAngle to EndAngle (radians).</summary>
    public partial class Arc : Curve
    {
        public Arc() { }
        public Arc(Point3d center, double radius, double startAngle, double endAngle) { Center = center; Radius = radius; StartAngle = startAngle; EndAngle = endAngle; }
        public Arc(Point3d center, Vector3d normal, double radius, double startAngle, double endAngle) : this(center, radius, startAngle, endAngle) { Normal = normal; }
        public Point3d Center { get; set; }
        public Vector3d Normal { get; set; } = Vector3d.ZAxis;
        public double Radius { get; set; }
        public double StartAngle { get; set; }
        public double EndAngle { get; set; }
        public double TotalAngle { get { var a = EndAngle - StartAngle; while (a < 0) a += 2 * Math.PI; return a; } }
        public double Length => Radius * TotalAngle;
        [System.Xml.Serialization.XmlIgnore]
        public override Point3d StartPoint { get => At(StartAngle); set { } }
        [System.Xml.Serialization.XmlIgnore]
        public override Point3d EndPoint { get => At(EndAngle); set { } }
        private Point3d At(double angle) => new Point3d(Center.X + Radius * Math.Cos(angle), Center.Y + Radius * Math.Sin(angle), Center.Z);
    }

    public partial class DBPoint : Entity
    {
        public DBPoint() { }
        public DBPoint(Point3d position) { Position = position; }
        public Point3d Position { get; set; }
    }

    public partial class DBText : Entity
    {
        public Point3d Position { get; set; }
        public Point3d AlignmentPoint { get; set; }
        public string TextString { get; set; } = "";
        public double Height { get; set; }
        public double Rotation { get; set; }
        public double WidthFactor { get; set; } = 1;
        public ObjectId TextStyleId { get; set; }
        public TextHorizontalMode HorizontalMode { get; set; }
        public TextVerticalMode VerticalMode { get; set; }
    }
}

namespace Autodesk.AutoCAD.Colors
{
    public enum ColorMethod { ByLayer = 0xC0, ByBlock = 0xC1, ByColor = 0xC2, ByAci = 0xC3, None = 0xC8 }

    public partial class Color
    {
        public ColorMethod ColorMethod { get; private set; }
        public short ColorIndex { get; private set; }
        public byte Red { get; private set; }
        public byte Green { get; private set; }
        public byte Blue { get; private set; }
        public System.Drawing.Color ColorValue => System.Drawing.Color.FromArgb(Red, Green, Blue);
        public static Color FromColorIndex(ColorMethod method, short index) =>
            new Color { ColorMethod = index == 256 ? ColorMethod.ByLayer : index == 0 ? ColorMethod.ByBlock : method, ColorIndex = index };
        /// <summary>A true colour; its index is the nearest of the seven basic colours.</summary>
        public static Color FromRgb(byte red, byte green, byte blue) =>
            new Color { ColorMethod = ColorMethod.ByColor, Red = red, Green = green, Blue = blue, ColorIndex = NearestIndex(red, green, blue) };
        private static short NearestIndex(byte r, byte g, byte b)
        {
            var basic = new[] { (1, 255, 0, 0), (2, 255, 255, 0), (3, 0, 255, 0), (4, 0, 255, 255), (5, 0, 0, 255), (6, 255, 0, 255), (7, 255, 255, 255) };
            return (short)basic.OrderBy(c => Math.Pow(c.Item2 - r, 2) + Math.Pow(c.Item3 - g, 2) + Math.Pow(c.Item4 - b, 2)).First().Item1;
        }
        public override string ToString() => ColorMethod == ColorMethod.ByColor ? $"{Red},{Green},{Blue}" : ColorIndex.ToString();
    }
}
