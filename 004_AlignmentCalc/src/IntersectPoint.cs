/*
 * Builds one named alignment point from a Civil 3D station, storing the northing (Location.Y) as
 * pointX and the easting as pointY. Points are built in sequence, each passing the one before, so
 * leg direction and length run from the previous point. A delta is added once that previous point
 * has a direction of its own.
 */
namespace AlignmentCalc
{
    internal class IntersectPoint : EachPoint
    {
        public string name;
        public double pointX;
        public double pointY;
        public double? length;
        public double? direction;
        public double? delta;
        public IntersectPoint(Autodesk.Civil.DatabaseServices.Station station, int index)
        {
            // Geometry type codes 270 and 271 both give an IP name carrying the index; any other
            // type gives BP at index 0 and EP at every other index.
            name = (int)station.GeometryStationType switch
            {
                270 => $"IP-{index}",
                271 => $"IP-{index}",
                _ => index == 0 ? "BP" : "EP"
            };
            pointX = System.Math.Round(station.Location.Y, 6);
            pointY = System.Math.Round(station.Location.X, 6);
        }
        public IntersectPoint(Autodesk.Civil.DatabaseServices.Station station, int index, IntersectPoint intersectPointBefore)
            : this(station, index)
        {
            double pointXBefore = intersectPointBefore.pointX;
            double pointYBefore = intersectPointBefore.pointY;
            double? directionBefore = intersectPointBefore.direction;

            direction = System.Math.Round(_Utils.OtherUtils.CalculateDirection(pointYBefore, pointXBefore, pointY, pointX), 6);
            length = System.Math.Round(_Utils.OtherUtils.CalculateLength(pointYBefore, pointXBefore, pointY, pointX), 6);
            // A predecessor built by the single-station constructor has no direction, so the point
            // right after it gets length and direction but no delta.
            if (directionBefore is not null)
            {
                // Delta is the absolute difference of the two leg directions, e.g. 30 and 75 give
                // 45, taken the short way round, so 350 and 10 give 20.
                delta = System.Math.Round(180 - System.Math.Abs(180 - System.Math.Abs((direction - directionBefore).Value)), 6);
            }
        }
    }
}
