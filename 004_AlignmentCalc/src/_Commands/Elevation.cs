/*
 * Produces a profile elevation report. After the user picks a profile from a list, it gathers the
 * parent alignment's stations that lie inside the profile, plus every PVI station, and builds one
 * AlignmentCalc.Elevation row per station. The rows go to IO.SaveToExcel. All reads share one
 * transaction, which is committed only after the save step returns.
 */
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Civil.ApplicationServices;
using AlignmentCalc._Utils;
using System.Collections.Generic;
using System.Linq;
using Document = Autodesk.AutoCAD.ApplicationServices.Document;

namespace AlignmentCalc._Commands
{
    // 縦断構成出力
    internal class Elevation
    {
        #region 出力ヘッダとボディの設定
        /// <summary>
        /// The blank second cell is replaced with the chosen profile's name on each run, before
        /// this header is written across row 1.
        /// </summary>
        private static List<string> EntityName { get; set; } = new List<string>() { "縦断名", "" };
        private static List<string> ListItemName { get; set; } = new List<string>()
            { "測点", "累加距離標", "計画高", "変化点高", "縦距", "縦断曲線長" };
        #endregion

        [CommandMethod("AeccJpElevationReport")]
        public static void Execute()
        {
            Document doc = Application.DocumentManager.MdiActiveDocument;
            CivilDocument civDoc = CivilApplication.ActiveDocument;
            Editor ed = doc.Editor;
            using (Transaction ts = doc.Database.TransactionManager.StartTransaction())
            {
                var profId = Window.GetSelectedProfileId(civDoc, ed, ts);
                if (profId == ObjectId.Null)
                {
                    // Leaving here disposes the transaction without committing it.
                    return;
                }
                Autodesk.Civil.DatabaseServices.Profile prof =
                    ts.GetObject(profId, OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.Profile;

                Autodesk.Civil.DatabaseServices.Alignment alig =
                    ts.GetObject(prof.AlignmentId, OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.Alignment;
                // 線形の距離標の計算間隔
                var stationIndexInc = alig.StationIndexIncrement;

                // The list keeps alignment stations lying more than 0.01 inside the profile's
                // ends, adds the PVI stations, and Union drops exact duplicates. For example, a
                // station 100 that is both an alignment station and a PVI gives one row. A station
                // at 0.005 on a profile starting at 0 is dropped unless a PVI sits there.
                var stationEquations = alig.StationEquations;

                // List 取得 (ハイイチでトリミングはしない)
                var stationList =
                    alig.GetStationList_MajorMinorWithEquation(stationEquations)
                        .Where(item => prof.StartingStation + 0.01 < item && item < prof.EndingStation - 0.01)
                        .Union(prof.PVIs.Select(item => item.Station))
                        .OrderBy(item => item);

                List<AlignmentCalc.Elevation> elevationList = new();

                // (測点だけでは一致箇所があるので)index を付ける
                foreach ((double station, int index) in stationList.Select((station, index) => (station, index)))
                {
                    elevationList.Add(new AlignmentCalc.Elevation(prof, station, stationIndexInc, stationEquations));
                }

                EntityName[1] = prof.Name;
                // This title is not one of the three that SaveToCsv exports, so no CSV is written.
                IO.SaveToExcel("縦断計画高", EntityName, ListItemName, elevationList);
                ts.Commit();
            }
        }
    }
}
