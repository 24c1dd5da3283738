/*
 * Turns a COGO point of a point group into a width stake record: coordinates, elevation, the
 * group's description and closure flag, and the point's station and offset on a given alignment.
 */
using System.Text.RegularExpressions;
using Autodesk.Civil.DatabaseServices;
using static AlignmentCalc._Utils.OtherUtils;

namespace AlignmentCalc
{
    internal class WidthStakePoint : EachPoint
    {
        public string name;
        public string station;
        public double accumStation;
        public double pointX;
        public double pointY;
        public double? elevation;
        public double offset;
        public string description;
        public string closureType;
        public WidthStakePoint(PointGroup pg, CogoPoint cgPoint, Alignment align, double stationIndexIncrement, StationEquationCollection stationEquationCol)
        {
            name = cgPoint.PointName;
            pointX = System.Math.Round(cgPoint.Northing, 8);
            pointY = System.Math.Round(cgPoint.Easting, 8);
            // A NaN elevation becomes null; coordinates keep eight places, elevation six.
            elevation = double.IsNaN(cgPoint.Elevation) ? null : System.Math.Round(cgPoint.Elevation, 6);
            // Cuts the group description one character before the first newline; a description
            // with no newline is kept whole.
            description = pg.Description.Contains("\n") ? pg.Description[..(pg.Description.IndexOf("\n") - 1)] : pg.Description;
            // The flag is close only when 接合 is followed later on the same line by lowercase
            // close, e.g. "接合 close"; anything else is open.
            closureType = Regex.IsMatch(pg.Description, @"接合.*close.*") ? "close" : "open";
            try
            {
                // Tries the plain StationOffset first and, if it throws, retries with a 0.00005
                // tolerance. Both results are then rounded to four places, and the station string
                // is built from the rounded value.
                align.StationOffset(cgPoint.Easting, cgPoint.Northing, ref accumStation, ref offset);
            }
            catch
            {
                align.StationOffset(cgPoint.Easting, cgPoint.Northing, 0.00005, ref accumStation, ref offset);
            }
            accumStation = System.Math.Round(accumStation, 4);
            offset = System.Math.Round(offset, 4);
            station = FormatStation(accumStation, stationIndexIncrement, stationEquationCol);
        }
    }
}
