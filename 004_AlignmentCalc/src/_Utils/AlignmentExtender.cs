/*
 * Extension methods that list stations on an alignment. One builds raw stations every 20 units,
 * adjusting at station equations; the other picks key geometry stations entity by entity.
 */
using System.Collections.Generic;
using System.Linq;
using Autodesk.Civil.DatabaseServices;

namespace AlignmentCalc._Utils
{
    public static class AlignmentExtender
    {
        public static List<double> GetStationList_MajorMinorWithEquation(this Alignment align, StationEquationCollection stationEquationCol)
        {
            List<double> stationList = new();

            double station = align.StartingStation;
            // The ending station itself is never added, and a start at or past the end gives an
            // empty list.
            while (station < align.EndingStation)
            {
                stationList.Add(station);
                if (!stationEquationCol.Any())
                {
                    station += 20;
                    continue;
                }
                // An equation whose back station lies strictly inside the next 20 units becomes
                // the next station, so the equation point itself is listed.
                IEnumerable<double> enumAheadList = stationEquationCol.Where(item => item.RawStationBack - (station) > 0 && item.RawStationBack - (station) < 20).Select(item => item.RawStationBack);
                IEnumerable<double> enumNumList = stationEquationCol.Where(item => System.Math.Abs(item.RawStationBack - station) < 0.001).Select(item => item.StationAhead);
                if (enumAheadList.Any())
                {
                    station = enumAheadList.First();
                }
                else if (enumNumList.Any())
                {
                    // At an equation point, steps so the ahead numbering lands on a multiple of
                    // 20: e.g. StationAhead 1003 gives 1003 % 20 = 3 and a step of 17, so raw 150
                    // moves to 167, ahead 1020.
                    station += 20 - enumNumList.First() % 20;
                }
                else
                {
                    station += 20;
                }
            }
            return stationList;
        }
        public static List<Station> GetStationList_PIPoint(this Alignment align)
        {
            List<Station> stations = new();
            var alignmentPairs = align.Entities.Cast<AlignmentCurve>()
                .OrderBy(item => item.StartStation)
                .Select(item => new List<double> { item.StartStation, item.EndStation });

            // With no station of geometry type code 270 anywhere on the alignment, the result is
            // empty even if other codes exist.
            if (!align.GetStationSet(StationTypes.All, 100, 20).Any(item => (int)item.GeometryStationType == 270))
            {
                return stations;
            }
            foreach (var entityStartEndStation in alignmentPairs)
            {
                // Stations within 0.001 of an entity's ends are counted, so a station on a shared
                // boundary is seen by both neighbouring entities.
                var stationListEnt = align.GetStationSet(StationTypes.All, 100, 20).Where(item => entityStartEndStation[0] - 0.001 <= item.RawStation && item.RawStation <= entityStartEndStation[1] + 0.001);
                var stationListENDS = stationListEnt.Where(item => (int)item.GeometryStationType == 257 && item.StationType == StationTypes.Entity);
                var stationListBEGS = stationListEnt.Where(item => (int)item.GeometryStationType == 258 && item.StationType == StationTypes.Entity);
                var stationListIP = stationListEnt.Where(item => (int)item.GeometryStationType == 270);
                var stationListBEIP = stationListEnt.Where(item => (int)item.GeometryStationType == 271);

                // For each entity this adds at most one code-257 entity station, then a code-270
                // station or else a code-271 one, then a code-258 entity station, in that order.
                if (stationListENDS.Any())
                {
                    stations.Add(stationListENDS.First());
                }
                if (stationListIP.Any())
                {
                    stations.Add(stationListIP.First());
                }
                else if (stationListBEIP.Any())
                {
                    stations.Add(stationListBEIP.First());
                }
                if (stationListBEGS.Any())
                {
                    stations.Add(stationListBEGS.First());
                }
            }
            return stations;
        }
    }
}
