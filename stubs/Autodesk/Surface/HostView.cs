// Plain stand-in of the CAD host's API: what the as-built check calls besides surfaces: the document
// window and its preview image, the current view and zoom, file prompts, extents, curve geometry,
// and the COM application object the files reach through Application.AcadApplication.
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.AutoCAD.Windows
{
    public partial class Window
    {
        public enum State { Normal = 1, Minimized = 2, Maximized = 3 }
        public State WindowState { get; set; } = State.Maximized;
        public System.Windows.Point DeviceIndependentLocation { get; set; }
        public System.Windows.Size DeviceIndependentSize { get; set; } = new System.Windows.Size(800, 600);
    }
}

namespace Autodesk.AECC.Interop.Land
{
    public enum AeccSurfaceType { aeccTinSurface = 1, aeccGridSurface = 2, aeccTinVolumeSurface = 3, aeccGridVolumeSurface = 4 }
}

namespace Autodesk.AutoCAD.ApplicationServices
{
    public static partial class Application
    {
        public static object AcadApplication { get; } = new Interop.AcadApplication();
    }

    public partial class Document
    {
        private Windows.Window window;
        internal ViewTableRecord View = new ViewTableRecord { Height = 100, Width = 100 * 800 / 600.0 };
        public Windows.Window Window => window ?? (window = new Windows.Window());
        /// <summary>The drawing as the window shows it; the renderer is not rebuilt, so a blank image of the size asked.</summary>
        public PreviewImage CapturePreviewImage(uint width, uint height) => new PreviewImage((int)width, (int)height);
    }
}

namespace Autodesk.AutoCAD.ApplicationServices
{
    /// <summary>A captured image. Save takes the path as the managed file functions do here (backslashes as
    /// separators, which the native image encoder under Mono does not map).</summary>
    public partial class PreviewImage : IDisposable
    {
        private readonly System.Drawing.Bitmap bitmap;
        internal PreviewImage(int width, int height)
        {
            bitmap = new System.Drawing.Bitmap(width, height);
            using (var g = System.Drawing.Graphics.FromImage(bitmap)) g.Clear(System.Drawing.Color.White);
        }
        public void Save(string filename, System.Drawing.Imaging.ImageFormat format) =>
            bitmap.Save(System.IO.Path.DirectorySeparatorChar == '/' ? filename.Replace('\\', '/') : filename, format);
        public void Dispose() => bitmap.Dispose();
    }
}

namespace Autodesk.AutoCAD.EditorInput
{
    public partial class PromptSaveFileOptions : PromptOptions
    {
        public PromptSaveFileOptions(string message) : base(message) { }
        public string Filter { get; set; } = "";
        public string InitialDirectory { get; set; } = "";
    }

    public partial class PromptFileNameResult : PromptResult { }

    public partial class Editor
    {
        public PromptFileNameResult GetFileNameForSave(PromptSaveFileOptions options)
        {
            var a = Ask(options);
            return string.IsNullOrEmpty(a) ? new PromptFileNameResult { Status = PromptStatus.Cancel }
                                           : new PromptFileNameResult { Status = PromptStatus.OK, StringResult = a };
        }
        public ViewTableRecord GetCurrentView() => document.View.Copy();
        public void SetCurrentView(ViewTableRecord view) => document.View = view.Copy();
    }
}

namespace Autodesk.AutoCAD.DatabaseServices
{
    public partial class ViewTableRecord : DBObject
    {
        public Point2d CenterPoint { get; set; }
        public double Height { get; set; }
        public double Width { get; set; }
        public Point3d Target { get; set; }
        public Vector3d ViewDirection { get; set; } = Vector3d.ZAxis;
        public double ViewTwist { get; set; }
        internal ViewTableRecord Copy() => (ViewTableRecord)MemberwiseClone();
    }

    public partial class DBObjectCollection : List<DBObject> { }

    public partial class Database
    {
        /// <summary>
        /// Only this stub's own code can set these, where the host also lets callers set TileMode
        /// to switch between model and paper space.
        /// </summary>
        public bool TileMode { get; internal set; } = true;
        public Point3d Pextmin { get; internal set; }
        public Point3d Pextmax { get; internal set; }
        public Point2d Limmin { get; internal set; }
        public Point2d Limmax { get; internal set; } = new Point2d(420, 297);
        /// <summary>Extents of the model space entities.</summary>
        public Point3d Extmin => ModelExtents()?.MinPoint ?? Point3d.Origin;
        /// <summary>
        /// Worked out from the current space's entities on each read, where the host keeps stored
        /// EXTMIN and EXTMAX values that it updates on regeneration. An empty space gives the
        /// origin for both here, while the host gives 1e20 and -1e20.
        /// </summary>
        public Point3d Extmax => ModelExtents()?.MaxPoint ?? Point3d.Origin;
        private Extents3d ModelExtents()
        {
            var boxes = ((BlockTableRecord)CurrentSpaceId.GetObject(OpenMode.ForRead)).Cast<ObjectId>()
                .Select(id => ((Entity)id.GetObject(OpenMode.ForRead)).Bounds).Where(b => b != null).ToList();
            if (boxes.Count == 0) return null;
            var e = new Extents3d(boxes[0].MinPoint, boxes[0].MaxPoint);
            foreach (var b in boxes) { e.AddPoint(b.MinPoint); e.AddPoint(b.MaxPoint); }
            return e;
        }
    }

    public partial class Extents3d
    {
        /// <summary>The extents themselves (where the host gives a nullable value).</summary>
        public Extents3d Value => this;
        public void TransformBy(Matrix3d m)
        {
            var corners = new[] { MinPoint.X, MaxPoint.X }.SelectMany(x => new[] { MinPoint.Y, MaxPoint.Y }.SelectMany(y =>
                new[] { MinPoint.Z, MaxPoint.Z }.Select(z => new Point3d(x, y, z).TransformBy(m)))).ToList();
            MinPoint = MaxPoint = corners[0];
            foreach (var c in corners) AddPoint(c);
        }
    }

    public abstract partial class Entity
    {
        /// <summary>Points that bound the entity; none for one with no extents.</summary>
        internal virtual IEnumerable<Point3d> BoundPoints() => Enumerable.Empty<Point3d>();
        public Extents3d Bounds
        {
            get
            {
                var pts = BoundPoints().ToList();
                if (pts.Count == 0) return null;
                var e = new Extents3d(pts[0], pts[0]);
                foreach (var p in pts) e.AddPoint(p);
                return e;
            }
        }
    }

    public abstract partial class Curve
    {
        /// <summary>The curve as a chain of points (arcs and circles by 64 chords).</summary>
        internal virtual List<Point3d> Path() => new List<Point3d> { StartPoint, EndPoint };
        internal override IEnumerable<Point3d> BoundPoints() => Path();
        /// <summary>
        /// A curve counts as planar here only when all its points share one Z. A sloped line or a
        /// tilted flat polyline therefore gives false, unlike the host.
        /// </summary>
        public bool IsPlanar => Path().All(p => Math.Abs(p.Z - Path()[0].Z) < 1e-9);
        /// <summary>
        /// Always the horizontal plane through the first point, where the host gives the plane the
        /// curve lies in.
        /// </summary>
        public Plane GetPlane() => new Plane(Path()[0], Vector3d.ZAxis);

        private (Point3d point, Vector3d dir) Closest(Point3d p)
        {
            var path = Path();
            var best = (point: path[0], dir: path[0].GetVectorTo(path[Math.Min(1, path.Count - 1)]), d: double.MaxValue);
            for (int i = 0; i + 1 < path.Count; i++)
            {
                var v = path[i].GetVectorTo(path[i + 1]);
                if (v.Length == 0) continue;
                double t = Math.Max(0, Math.Min(1, path[i].GetVectorTo(p).DotProduct(v) / v.DotProduct(v)));
                var q = path[i] + v * t;
                if (q.DistanceTo(p) < best.d) best = (q, v, q.DistanceTo(p));
            }
            return (best.point, best.dir);
        }
        /// <summary>
        /// The extend flag is ignored. The nearest point is always taken on the chord chain of Path
        /// and never on an extension of the curve.
        /// </summary>
        public Point3d GetClosestPointTo(Point3d givenPoint, bool extend) => Closest(givenPoint).point;
        /// <summary>
        /// Gives the vector of the chord nearest the point, with that chord's length. For arcs and
        /// circles this is a 1/64 chord rather than the tangent derivative the host returns.
        /// </summary>
        public Vector3d GetFirstDerivative(Point3d point) => Closest(point).dir;
    }

    public partial class Polyline
    {
        internal override List<Point3d> Path()
        {
            // Bulges are ignored, so arc segments count as straight here, unlike the host.
            var pts = Enumerable.Range(0, NumberOfVertices).Select(GetPoint3dAt).ToList();
            if (Closed && pts.Count > 0) pts.Add(pts[0]);
            return pts;
        }

        /// <summary>The polyline offset by the distance, to the right of its direction for a positive one (straight segments).</summary>
        public DBObjectCollection GetOffsetCurves(double offsetDist)
        {
            var p = Vertices.Select(v => v.Point).ToList();
            int n = p.Count, segs = Closed ? n : n - 1;
            var lines = Enumerable.Range(0, segs).Select(i =>
            {
                var d = p[i].GetVectorTo(p[(i + 1) % n]).GetNormal();
                var off = new Vector2d(d.Y, -d.X) * offsetDist;
                return (a: p[i] + off, b: p[(i + 1) % n] + off);
            }).ToList();
            var result = new Polyline { Closed = Closed, Elevation = Elevation, Layer = Layer };
            for (int i = 0; i < n; i++)
            {
                Point2d q;
                if (!Closed && i == 0) q = lines[0].a;
                else if (!Closed && i == n - 1) q = lines[segs - 1].b;
                else q = Meet(lines[(i - 1 + segs) % segs], lines[i % segs]);
                result.AddVertexAt(i, q, 0, 0, 0);
            }
            return new DBObjectCollection { result };
        }

        private static Point2d Meet((Point2d a, Point2d b) l1, (Point2d a, Point2d b) l2)
        {
            var r = l1.a.GetVectorTo(l1.b); var s = l2.a.GetVectorTo(l2.b);
            double den = r.X * s.Y - r.Y * s.X;
            if (Math.Abs(den) < 1e-12) return l1.b;
            var qp = l1.a.GetVectorTo(l2.a);
            return l1.a + r * ((qp.X * s.Y - qp.Y * s.X) / den);
        }
    }

    public partial class Polyline3d
    {
        internal override List<Point3d> Path() => Vertices.Select(v => v.Position).Concat(Closed && Vertices.Count > 0 ? new[] { Vertices[0].Position } : new Point3d[0]).ToList();
    }

    public partial class Circle
    {
        internal override List<Point3d> Path() => Enumerable.Range(0, 65).Select(i => new Point3d(Center.X + Radius * Math.Cos(i * Math.PI / 32), Center.Y + Radius * Math.Sin(i * Math.PI / 32), Center.Z)).ToList();
    }

    public partial class Arc
    {
        internal override List<Point3d> Path() => Enumerable.Range(0, 65).Select(i => StartAngle + TotalAngle * i / 64)
            .Select(a => new Point3d(Center.X + Radius * Math.Cos(a), Center.Y + Radius * Math.Sin(a), Center.Z)).ToList();
    }

    public partial class DBPoint
    {
        internal override IEnumerable<Point3d> BoundPoints() => new[] { Position };
    }
}

namespace Autodesk.Civil.DatabaseServices
{
    public partial class TinSurface
    {
        internal override IEnumerable<Point3d> BoundPoints() => Vertices.Select(v => v.Location);
    }

    public partial class FeatureLine
    {
        internal override IEnumerable<Point3d> BoundPoints() => Points.Select(v => v.Location);
    }
}

namespace Autodesk.AutoCAD.Geometry
{
    public partial class Plane
    {
        public Point3d PointOnPlane => planeOrigin;
        public Vector3d Normal => planeNormal;
    }

    public partial struct Point3d
    {
        public Point3d TransformBy(Matrix3d m) => m.Apply(this);
        /// <summary>The point moved along the direction onto the plane.</summary>
        public Point3d Project(Plane plane, Vector3d projectDirection)
        {
            double t = GetVectorTo(plane.PointOnPlane).DotProduct(plane.Normal) / projectDirection.DotProduct(plane.Normal);
            return this + projectDirection * t;
        }
    }

    /// <summary>A 4x4 transformation, row-major.</summary>
    public partial struct Matrix3d
    {
        private double[] m;
        private Matrix3d(double[] values) { m = values; }
        private double[] M => m ?? (m = Identity.m);
        public static Matrix3d Identity => new Matrix3d(new double[] { 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1 });

        internal Point3d Apply(Point3d p) => new Point3d(
            M[0] * p.X + M[1] * p.Y + M[2] * p.Z + M[3],
            M[4] * p.X + M[5] * p.Y + M[6] * p.Z + M[7],
            M[8] * p.X + M[9] * p.Y + M[10] * p.Z + M[11]);

        public static Matrix3d Displacement(Vector3d v) => new Matrix3d(new double[] { 1, 0, 0, v.X, 0, 1, 0, v.Y, 0, 0, 1, v.Z, 0, 0, 0, 1 });

        /// <summary>From the plane with this normal (arbitrary axis rule) to the world.</summary>
        public static Matrix3d PlaneToWorld(Vector3d normal)
        {
            var n = normal.GetNormal();
            var ax = (Math.Abs(n.X) < 1.0 / 64 && Math.Abs(n.Y) < 1.0 / 64 ? Vector3d.YAxis : Vector3d.ZAxis).CrossProduct(n).GetNormal();
            var ay = n.CrossProduct(ax).GetNormal();
            return new Matrix3d(new double[] { ax.X, ay.X, n.X, 0, ax.Y, ay.Y, n.Y, 0, ax.Z, ay.Z, n.Z, 0, 0, 0, 0, 1 });
        }

        /// <summary>Rotation by the angle about the axis through the centre (right hand).</summary>
        public static Matrix3d Rotation(double angle, Vector3d axis, Point3d center)
        {
            var u = axis.GetNormal(); double c = Math.Cos(angle), s = Math.Sin(angle), t = 1 - c;
            var r = new Matrix3d(new double[] {
                t * u.X * u.X + c, t * u.X * u.Y - s * u.Z, t * u.X * u.Z + s * u.Y, 0,
                t * u.X * u.Y + s * u.Z, t * u.Y * u.Y + c, t * u.Y * u.Z - s * u.X, 0,
                t * u.X * u.Z - s * u.Y, t * u.Y * u.Z + s * u.X, t * u.Z * u.Z + c, 0, 0, 0, 0, 1 });
            var o = center - Point3d.Origin;
            return Displacement(o) * r * Displacement(-1 * o);
        }

        public static Matrix3d operator *(Matrix3d a, Matrix3d b)
        {
            var r = new double[16];
            for (int i = 0; i < 4; i++)
                for (int j = 0; j < 4; j++)
                    for (int k = 0; k < 4; k++) r[i * 4 + j] += a.M[i * 4 + k] * b.M[k * 4 + j];
            return new Matrix3d(r);
        }

        /// <summary>Gauss-Jordan inverse.</summary>
        public Matrix3d Inverse()
        {
            var a = (double[])M.Clone(); var r = (double[])Identity.m.Clone();
            for (int c = 0; c < 4; c++)
            {
                int p = Enumerable.Range(c, 4 - c).OrderByDescending(i => Math.Abs(a[i * 4 + c])).First();
                for (int j = 0; j < 4; j++) { (a[c * 4 + j], a[p * 4 + j]) = (a[p * 4 + j], a[c * 4 + j]); (r[c * 4 + j], r[p * 4 + j]) = (r[p * 4 + j], r[c * 4 + j]); }
                double d = a[c * 4 + c];
                for (int j = 0; j < 4; j++) { a[c * 4 + j] /= d; r[c * 4 + j] /= d; }
                for (int i = 0; i < 4; i++)
                {
                    if (i == c) continue;
                    double f = a[i * 4 + c];
                    for (int j = 0; j < 4; j++) { a[i * 4 + j] -= f * a[c * 4 + j]; r[i * 4 + j] -= f * r[c * 4 + j]; }
                }
            }
            return new Matrix3d(r);
        }
    }
}
