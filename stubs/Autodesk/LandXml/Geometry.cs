// Plain stand-in of the CAD host's API: a plane, and points and vectors taken onto it.
using System;

namespace Autodesk.AutoCAD.Geometry
{
    /// <summary>A plane through a point, its X axis chosen from the normal by the arbitrary-axis rule.</summary>
    public partial class Plane
    {
        private readonly Point3d planeOrigin;
        private readonly Vector3d planeNormal, axisX, axisY;

        public Plane() : this(Point3d.Origin, Vector3d.ZAxis) { }
        public Plane(Point3d origin, Vector3d normal)
        {
            planeOrigin = origin;
            planeNormal = Unit(normal);
            var w = Math.Abs(planeNormal.X) < 1.0 / 64 && Math.Abs(planeNormal.Y) < 1.0 / 64 ? Vector3d.YAxis : Vector3d.ZAxis;
            axisX = Unit(Cross(w, planeNormal));
            axisY = Cross(planeNormal, axisX);
        }

        private static Vector3d Unit(Vector3d v) => new Vector3d(v.X / v.Length, v.Y / v.Length, v.Z / v.Length);
        private static Vector3d Cross(Vector3d a, Vector3d b) => new Vector3d(a.Y * b.Z - a.Z * b.Y, a.Z * b.X - a.X * b.Z, a.X * b.Y - a.Y * b.X);
        private static double Dot(Vector3d a, Vector3d b) => a.X * b.X + a.Y * b.Y + a.Z * b.Z;

        /// <summary>Coordinates of a vector along the plane's X and Y axes.</summary>
        internal Point2d InPlane(Vector3d v) => new Point2d(Dot(v, axisX), Dot(v, axisY));
        internal Vector3d FromOrigin(Point3d p) => p - planeOrigin;
    }

    public partial struct Point3d
    {
        public Point2d Convert2d(Plane plane) => plane.InPlane(plane.FromOrigin(this));
    }

    public partial struct Vector3d
    {
        /// <summary>The angle, 0 to 2π counterclockwise, from the plane's X axis to the vector projected onto the plane.</summary>
        public double AngleOnPlane(Plane plane)
        {
            var p = plane.InPlane(this);
            var a = Math.Atan2(p.Y, p.X);
            return a < 0 ? a + 2 * Math.PI : a;
        }
    }
}
