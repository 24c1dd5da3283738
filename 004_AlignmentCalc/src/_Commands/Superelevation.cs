/*
 * Builds a cross-slope report for one alignment the user selects, and writes it to Excel. Within
 * one transaction it opens the selected alignment and merges the stations from
 * GetStationList_MajorMinorWithEquation with every superelevation curve's critical stations. It
 * sorts the merged stations, makes one AlignmentCalc.Superelevation row per station, and hands the
 * rows and the header lists to IO.SaveToExcel.
 */
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using Autodesk.AutoCAD.DatabaseServices;
using AlignmentCalc._Utils;

namespace AlignmentCalc._Commands
{
    class Superelevation
    {
        static List<string> EntityName { get; set; } = new List<string>
        { "線形名", "" };
        static List<string> ListItemName { get; set; } = new List<string>
        { "測点", "累加距離標", "横断勾配 (左側)", "横断勾配 (右側)" };
        [CommandMethod("AeccJpSuperelevationReport")]
        public static void Execute()
        {
            Autodesk.AutoCAD.ApplicationServices.Document doc =
                    Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            CivilDocument civDoc = CivilApplication.ActiveDocument;
            Editor edt = doc.Editor;

            using (Transaction ts = doc.Database.TransactionManager.StartTransaction())
            {
                var selectedId = Window.GetSelectedAlignmentId(civDoc, edt, ts);
                if (selectedId == ObjectId.Null)
                {
                    // Leaving here disposes the transaction without Commit, so no report is
                    // written.
                    return;
                }
                var align = ts.GetObject(selectedId, OpenMode.ForRead) as Alignment;

                var StationIndexIncrement = align.StationIndexIncrement;
                var StationEquations = align.StationEquations;

                // Union drops repeated station values, so a critical station equal to a listed
                // station gives one row. OrderBy then sorts the stations ascending.
                var CriticalStations = align
                    .GetStationList_MajorMinorWithEquation(StationEquations)
                    .Union(align.SuperelevationCurves
                    .SelectMany(curve => curve.CriticalStations)
                    .Select(station => station.Station))
                    .OrderBy(item => item);

                List<AlignmentCalc.Superelevation> superelevations = new List<AlignmentCalc.Superelevation>();
                foreach (var (station, index) in CriticalStations.Select((station, index) => (station, index)))
                {
                    superelevations.Add(new AlignmentCalc.Superelevation(align, station, StationIndexIncrement, StationEquations));
                }

                // EntityName is static and shared across runs, so slot 1 is overwritten each time
                // to hold the current alignment name beside its label.
                EntityName[1] = align.Name;
                IO.SaveToExcel("横断勾配", EntityName, ListItemName, superelevations);

                ts.Commit();
            }
        }
    }
}
