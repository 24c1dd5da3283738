/*
 * Exports width stake points for one selected alignment to Excel. A point group qualifies when its
 * name contains "WidthStakePnts" and its description contains the alignment's name, and the groups
 * are taken in name order. For each group, the COGO points whose primary point group is that group
 * are taken in point-number order. Each point becomes a WidthStakePoint row measured against the
 * alignment. All rows go to IO.SaveToExcel in one list.
 */
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Runtime;
using System;
using Autodesk.Civil.ApplicationServices;
using System.Collections.Generic;
using Autodesk.Civil.DatabaseServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.ApplicationServices.Core;
using AlignmentCalc._Utils;
using System.Linq;
using System.Security;

namespace AlignmentCalc._Commands
{
    class WidthStake
    {
        static List<string> EntityName { get; set; } = new List<string>
        { "線形名", "" };
        static List<string> ListItemName { get; set; } = new List<string>
        { "名称", "測点", "累加距離標", "X 座標", "Y 座標", "標高", "離れ", "注記", "接合タイプ"};

        [CommandMethod("AeccJpWidthstakeReport")]
        public static void Execute()
        {
            Autodesk.AutoCAD.ApplicationServices.Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            CivilDocument civDoc = CivilApplication.ActiveDocument;
            Editor edt = doc.Editor;

            using (Transaction ts = doc.Database.TransactionManager.StartTransaction())
            {
                var selectedId = Window.GetSelectedAlignmentId(civDoc, edt, ts);
                if (selectedId == ObjectId.Null)
                {
                    return;
                }
                var align = ts.GetObject(selectedId, OpenMode.ForRead) as Alignment;

                // 各幅杭ポイントグループ
                var targetPointGroups = civDoc.PointGroups.Cast<ObjectId>()
                    .Select(id => ts.GetObject(id, OpenMode.ForRead) as PointGroup)
                    .Where(item => item.Name.Contains("WidthStakePnts"))
                    .Where(item => item.Description.Contains(align.Name))
                    .OrderBy(item => item.Name);

                List<WidthStakePoint> widthStakePointCol = new List<WidthStakePoint>();
                // With no qualifying group, IO.UrgeSetPointGroupsForWidthStake is shown and the
                // command ends without committing or writing a file.
                if (targetPointGroups.Count() == 0)
                {
                    IO.UrgeSetPointGroupsForWidthStake();
                    return;
                }

                foreach (var pointGroup in targetPointGroups)
                {
                    
                    // A point is matched only through PrimaryPointGroupId, so it appears under its
                    // primary group and not under other groups that also contain it.
                    widthStakePointCol.AddRange(GetWidthStakePointCol(civDoc, ts, align, pointGroup));
                }

                // EntityName is a shared static list. Slot 1 is overwritten with this run's
                // alignment name.
                EntityName[1] = align.Name;
                IO.SaveToExcel("幅杭リスト", EntityName, ListItemName, widthStakePointCol);

                ts.Commit();
            }
        }

        /// <summary>
        /// 幅杭ポイントグループから幅杭データを取得する
        /// </summary>
        static List<WidthStakePoint> GetWidthStakePointCol(
            CivilDocument civDoc, Transaction ts, Alignment align, PointGroup widthStakePg)
        {
            // 幅杭ポイント
            var orderedWidthStakePoints = civDoc.CogoPoints.Cast<ObjectId>()
                .Select(id => ts.GetObject(id, OpenMode.ForRead) as CogoPoint)
                .Where(item => item.PrimaryPointGroupId == widthStakePg.ObjectId)
                .OrderBy(item => item.PointNumber);

            // The increment and station equations are read once per group and passed to every
            // WidthStakePoint, so all points convert stations the same way.
            double StationIndexIncrement = align.StationIndexIncrement;
            StationEquationCollection StationEquations = align.StationEquations;

            List<WidthStakePoint> widthStakePointCol = new List<WidthStakePoint>();
            foreach (var (widthStakePnt, index) in orderedWidthStakePoints.Select((widthStakePnt, index) => (widthStakePnt, index)))
            {
                widthStakePointCol.Add(new WidthStakePoint(
                    widthStakePg,
                    widthStakePnt,
                    align,
                    StationIndexIncrement,
                    StationEquations));
            }
            return widthStakePointCol;
        }
    }
}
