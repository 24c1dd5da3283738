/*
 * Samples a profile at one station, recording the profile elevation, the elevation on the straight
 * grade line and their difference, each rounded to six places.
 */
using System;
using System.Linq;
using Autodesk.Civil.DatabaseServices;
using static AlignmentCalc._Utils.OtherUtils;

namespace AlignmentCalc
{
    internal class Elevation : EachPoint
    {
        public string station;
        public double accumStation;
        public double elevationCircular;
        public double elevationTangent;
        public double elevationDelta;
        public double? curveLength;
        public Elevation(Profile prof, double station, double stationIndexIncrement, StationEquationCollection stationEquationCol)
        {
            this.station = FormatStation(station, stationIndexIncrement, stationEquationCol);
            accumStation = Math.Round(station, 6);
            elevationCircular = Math.Round(prof.ElevationAt(station), 6);
            elevationTangent = Math.Round(CalculateElevationTangent(prof, station), 6);
            elevationDelta = Math.Round(elevationCircular - elevationTangent, 6);
            // Exact match only: curveLength stays null unless the station equals a PVI's
            // RawStation, and also stays null when that PVI has no vertical curve.
            if (prof.PVIs.Select(item => item.RawStation).Contains(station))
            {
                curveLength = prof.PVIs.First(item => item.RawStation == station).VerticalCurve?.Length;
            }
        }
        private double CalculateElevationTangent(Profile prof, double station)
        {
            // Skipping the PVI at the ending station keeps the preceding PVI's grade in use there.
            // E.g. a PVI at 100 with elevation 50 and GradeOut 0.02 gives 51 at station 150. With
            // no PVI at or before the station, Last throws.
            var passedPVIs = prof.PVIs.Where(item => item.RawStation != prof.EndingStation).Where(item => item.RawStation <= station);
            ProfilePVI pviPassed = passedPVIs.Last();

            return pviPassed.Elevation + pviPassed.GradeOut * (station - pviPassed.RawStation);
        }
    }
}
