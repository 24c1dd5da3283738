/*
 * Holds one intermediate point along an alignment, built either from a COGO point whose station
 * and angle sit in user-defined properties, or by sampling an alignment and profile at a station.
 * Each source has a chained constructor that also takes the previous point. It adds the along-line
 * length from the station difference, plus the chord direction and length between the two
 * coordinate pairs, so points are built in station order.
 */
using Autodesk.Civil.DatabaseServices;
using static AlignmentCalc._Utils.OtherUtils;

using static System.Convert;

namespace AlignmentCalc
{
    internal class MidPoint : EachPoint
    {
        public string mainPointName;
        public string station;
        public double accumStation;
        public double pointX;
        public double pointY;
        public double? elevation;
        public double direction;
        public double? length;
        public double? chordDirection;
        public double? chordLength;
        private double rawDirection;

        // トラバースポイントを基にするコンストラクタ //
        public MidPoint(CogoPoint cgPoint, UDPString udpSta, UDPDouble udpAngle, double stationIndexIncrement, StationEquationCollection stationEquationCol)
        {
            // A null name, or one starting with "no." in any letter case such as "No.3", becomes
            // empty; any other name, e.g. "BC", is kept.
            mainPointName = cgPoint.PointName is { } pName && pName.ToLower().StartsWith("no.") ? "" : cgPoint.PointName ?? "";
            accumStation = ToDouble(cgPoint.GetUDPValue(udpSta));
            station = FormatStation(accumStation, stationIndexIncrement, stationEquationCol);
            pointX = cgPoint.Northing;
            pointY = cgPoint.Easting;
            elevation = cgPoint.Elevation;
            // Multiplying by 180/π treats the stored angle as radians and hands degrees to
            // ConvertAngleUnit; unlike the alignment-based constructor, nothing here is rounded.
            direction = ConvertAngleUnit(cgPoint.GetUDPValue(udpAngle) * 180 / System.Math.PI);
        }
        public MidPoint(CogoPoint cgPoint, UDPString udpSta, UDPDouble udpAngle, MidPoint midPointBefore, double stationIndexIncrement, StationEquationCollection stationEquationCol)
            : this(cgPoint, udpSta, udpAngle, stationIndexIncrement, stationEquationCol)
        {
            // Length is the station difference, not the straight distance; the chord fields carry
            // the straight-line measure.
            length = ToDouble(cgPoint.GetUDPValue(udpSta)) - midPointBefore.accumStation;
            chordDirection = CalculateDirection(midPointBefore.pointY, midPointBefore.pointX, pointY, pointX);
            chordLength = CalculateLength(midPointBefore.pointY, midPointBefore.pointX, pointY, pointX);
        }
        // 線形・縦断を基にするコンストラクタ //
        public MidPoint(Autodesk.Civil.DatabaseServices.Alignment align, Autodesk.Civil.DatabaseServices.Profile prof, double station, double stationIndexIncrement, StationEquationCollection stationEquationCol)
        {
            // Reads easting, northing and direction in radians at offset zero on the alignment;
            // the raw values are rounded further down.
            align.PointLocation(station, 0, 0, ref pointY, ref pointX, ref rawDirection);

            mainPointName = "";
            this.station = FormatStation(station, stationIndexIncrement, stationEquationCol);
            accumStation = System.Math.Round(station, 6);
            // Any exception from ElevationAt leaves elevation null, so a point is still made where
            // the profile gives no height.
            try
            {
                elevation = System.Math.Round(prof.ElevationAt(accumStation), 6);
            }
            catch
            {
                elevation = null;
            }
            pointX = System.Math.Round(pointX, 6);
            pointY = System.Math.Round(pointY, 6);
            direction = System.Math.Round(rawDirection * 180 / System.Math.PI, 6);
        }
        public MidPoint(Autodesk.Civil.DatabaseServices.Alignment align, Autodesk.Civil.DatabaseServices.Profile prof, double station, double stationIndexIncrement, StationEquationCollection stationEquationCol, MidPoint midPointBefore)
            : this(align, prof, station, stationIndexIncrement, stationEquationCol)
        {
            // Subtracts the previous point's rounded accumStation from this unrounded station,
            // then rounds the result.
            length = System.Math.Round(station - midPointBefore.accumStation, 6);
            chordDirection = System.Math.Round(CalculateDirection(midPointBefore.pointY, midPointBefore.pointX, pointY, pointX), 6);
            chordLength = System.Math.Round(CalculateLength(midPointBefore.pointY, midPointBefore.pointX, pointY, pointX), 6);
        }
    }
}
