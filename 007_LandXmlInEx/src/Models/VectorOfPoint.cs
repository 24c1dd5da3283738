/*
 * Value type pairing a 3D position with a left and a right angle. Stack.VectorsInSTA stores these
 * by string key.
 */
using Autodesk.AutoCAD.Geometry;

namespace LandXmlInEx.Models
{
    public struct VectorOfPoint
    {
        public Point3d Position { get; set; }
        public double LeftAngle { get; set; }
        public double RightAngle { get; set; }
    }
}
