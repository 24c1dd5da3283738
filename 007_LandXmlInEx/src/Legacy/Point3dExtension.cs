using Autodesk.AutoCAD.Geometry;
using System;

namespace Legacy.Autocad.Lib
{
    public static class Point3dExtension
    {
        /// <summary>
        /// The point dist away in plan along angle (radians from the X axis), at the same height.
        /// </summary>
        public static Point3d Polar(this Point3d p, double dist, double angle)
        {
            return new Point3d(p.X + dist * Math.Cos(angle), p.Y + dist * Math.Sin(angle), p.Z);
        }

        /// <summary>
        /// As Polar(dist, angle), rising by slope (height per unit length) over dist.
        /// </summary>
        public static Point3d Polar(this Point3d p, double dist, double angle, double slope)
        {
            var q = p.Polar(dist, angle);
            return new Point3d(q.X, q.Y, p.Z + dist * slope);
        }
    }
}
