/*
 * Gives the left and right superelevation slopes at a station in percent, interpolating linearly
 * between the critical stations of all the alignment's superelevation curves.
 */
using System.Linq;
using Autodesk.Civil;
using Autodesk.Civil.DatabaseServices;
using static AlignmentCalc._Utils.OtherUtils;

namespace AlignmentCalc
{
    internal class Superelevation : EachPoint
    {
        public string station;
        public double accumStation;
        public double superelevationLeft;
        public double superelevationRight;
        public Superelevation(Alignment align, double station, double stationIndexIncrement, StationEquationCollection stationEquationCol)
        {
            this.station = FormatStation(station, stationIndexIncrement, stationEquationCol);
            accumStation = System.Math.Round(station, 6);
            superelevationLeft = System.Math.Round(CalculateSuperelevationSlope(align, station, (SuperelevationCrossSegmentType)1), 6);
            superelevationRight = System.Math.Round(CalculateSuperelevationSlope(align, station, (SuperelevationCrossSegmentType)257), 6);
        }
        public double CalculateSuperelevationSlope(Alignment align, double station, SuperelevationCrossSegmentType type)
        {
            const double ratioPercentage = 100;

            // Critical stations are flattened in curve order. Last and First below pick by that
            // order, so they assume the stations rise through the sequence.
            var criticalStationList = align.SuperelevationCurves.SelectMany(curve => curve.CriticalStations);
            try
            {
                var stationCritLeft = criticalStationList.Last(item => item.Station <= station);
                try
                {
                    var stationCritRight = criticalStationList.First(item => item.Station > station);
                    // E.g. a slope of -0.02 at 100 and 0.02 at 140 give -0.02 + 0.04/40 × 10 =
                    // -0.01 at station 110, returned as -1.
                    return (stationCritLeft.GetSlope(type) + (stationCritRight.GetSlope(type) - stationCritLeft.GetSlope(type)) / (stationCritRight.Station - stationCritLeft.Station) * (station - stationCritLeft.Station)) * ratioPercentage;
                }
                catch
                {
                    // Past the last critical station First finds no match and throws, so the last
                    // station's slope is held.
                    return criticalStationList.Last().GetSlope(type) * ratioPercentage;
                }
            }
            catch
            {
                // Before the first critical station the first slope is held; with no critical
                // stations at all, First throws here too and the exception leaves the method.
                return criticalStationList.First().GetSlope(type) * ratioPercentage;
            }
        }
    }
}
