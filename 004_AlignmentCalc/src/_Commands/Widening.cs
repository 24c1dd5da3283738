/*
 * Produces the widening report for one selected alignment. It collects the offset alignments whose
 * parent is the selection, records each one's signed extreme offset and sorts them ascending. For
 * the right side (positive offsets) it takes the first entry, the smallest positive offset. For
 * the left side (negative offsets) it takes the last entry, the negative offset nearest zero. Rows
 * come from that alignment's regions. A side with no candidate gets zero widening at the
 * selection's start and end stations. Right rows come before left rows in the Excel output.
 */
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Civil;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Documents;
using AlignmentCalc._Windows;
using AlignmentCalc._Utils;


namespace AlignmentCalc._Commands
{
    class Widening
    {
        static List<string> EntityName { get; set; } = new List<string>
        { "線形名", "" };
        static List<string> ListItemName { get; set; } = new List<string>
        { "左右", "累加距離標", "拡幅量", "拡幅タイプ"};

        [CommandMethod("AeccJpWideningReport")]
        public static void Execute()
        {

            Autodesk.AutoCAD.ApplicationServices.Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            CivilDocument civDoc = CivilApplication.ActiveDocument;
            Editor edt = doc.Editor;

            using (Transaction ts = doc.Database.TransactionManager.StartTransaction())
            {
                var selectedId = _Utils.Window.GetSelectedAlignmentId(civDoc, edt, ts);
                if (selectedId == ObjectId.Null)
                {
                    return;
                }

                // 選択されたアラインメントにオフセットされている他のアラインメントを
                var alignOffsetList = GetAlignOffsetList(civDoc, ts, selectedId);
                // Null means no offset alignment was found and the user has already seen a
                // message. The command ends without committing.
                if(alignOffsetList == null)
                {
                    return;
                }

                List <AlignmentCalc.Widening> wideningCol = new List<AlignmentCalc.Widening>();

                var AlignOffsetFromRight = alignOffsetList
                    .Where(alignOffset => alignOffset.MaxOffset > 0);
                var AlignOffsetFromLeft = alignOffsetList
                    .Where(alignOffset => alignOffset.MaxOffset < 0);

                // 右オフセットの作成
                if (AlignOffsetFromRight != null && AlignOffsetFromRight.Any())
                {
                    // The list is sorted ascending. Of the positive offsets, First is the one
                    // nearest the centerline. For example, offsets 3.5 and 5.0 give 3.5.
                    var maxRightOffset = AlignOffsetFromRight.First();
                    wideningCol.AddRange(GetWideningColFromAlignOffset("Right", maxRightOffset));

                }
                else
                {
                    wideningCol.AddRange(GetWideningColFromAlignment("Right",
                        ts.GetObject(selectedId, OpenMode.ForRead) as Alignment));
                }

                // 左オフセットの作成
                if (AlignOffsetFromLeft != null && AlignOffsetFromLeft.Any())
                {
                    // Of the negative offsets in the ascending list, Last is the one nearest zero.
                    // For example, -5.0 and -3.5 give -3.5.
                    var maxLeftOffset = AlignOffsetFromLeft.Last();
                    wideningCol.AddRange(GetWideningColFromAlignOffset("Left", maxLeftOffset));
                }
                else
                {
                    wideningCol.AddRange(GetWideningColFromAlignment("Left",
                       ts.GetObject(selectedId, OpenMode.ForRead) as Alignment));
                }

                // The alignment is opened again here only to read its name for the header.
                EntityName[1] = (ts.GetObject(selectedId, OpenMode.ForRead) as Alignment).Name;
                IO.SaveToExcel("拡幅リスト", EntityName, ListItemName, wideningCol);

                ts.Commit();

            }
        }

        /// <summary>
        /// オフセットされた別のアラインメントを取得する
        /// </summary>
        static List<AlignOffset> GetAlignOffsetList(CivilDocument civDoc, Transaction ts, ObjectId alignId)
        {
            // The query is lazy: Count() below and the foreach each run it again, reopening every
            // alignment in the drawing. Only offset alignments created with CopyPrimaryBaseline
            // whose parent is alignId qualify.
            var allOffsetAligns = civDoc.GetAlignmentIds()
                .Cast<ObjectId>()
                .Select(id => ts.GetObject(id, OpenMode.ForRead) as Alignment)
                .Where(align => align.IsOffsetAlignment)
                .Where(align => align.CreationMode == AlignmentCreationType.CopyPrimaryBaseline)
                .Where(align => align.OffsetAlignmentInfo.ParentAlignmentId == alignId);

            if (allOffsetAligns.Count() == 0)
            {
                MessageBox.Show(
                "ファイル内にオフセット線形がありません。",
                "エラー",
                MessageBoxButton.OK);
                return null;
            }

            List<AlignOffset> alignOffsetCol = new List<AlignOffset>();
            foreach(var align in allOffsetAligns)
            {
                var offsetValues = align.OffsetAlignmentInfo.Regions
                    .Select(region => region.Offset);
                // Keeps the largest offset if it is positive, otherwise the smallest. For example,
                // {3.5, 4.0} gives 4.0, {-3.5, -4.0} gives -4.0 and {-2, 3} gives 3. All-zero
                // offsets give 0, which matches neither side filter. An alignment with no regions
                // makes Max throw InvalidOperationException.
                var maxOffset = offsetValues.Max() > 0 ? offsetValues.Max() : offsetValues.Min();
                alignOffsetCol.Add(new AlignOffset(align, maxOffset)); 
            }

            // Ascending order is what lets Execute use First for the right side and Last for the
            // left side.
            return alignOffsetCol.OrderBy(alignOffset => alignOffset.MaxOffset).ToList();
        }

        static List<AlignmentCalc.Widening> GetWideningColFromAlignOffset(string side, AlignOffset alignOffset)
        {
            var AlignOffsetRegions = alignOffset.Align.OffsetAlignmentInfo.Regions;
            // The widening amount is the distance of each region's offset from the nominal offset.
            // For example, nominal 3.0 and region 4.5 give 1.5. Nominal -3.0 and region -4.5 also
            // give 1.5.
            var NominalOffset = alignOffset.Align.OffsetAlignmentInfo.NominalOffset;

            var wideningCol = new List<AlignmentCalc.Widening>();
            // Each region adds two rows with the same amount, one at its start station and one at
            // its end station, kept in region order.
            foreach(var(region,  index) in AlignOffsetRegions.Select((region, index) => (region, index)))
            {
                // Every region's end row keeps the Widening constructor's default transition type.
                if(index == AlignOffsetRegions.Count - 1)
                {
                    wideningCol.Add(new AlignmentCalc.Widening(side, region.StartStation, Math.Abs(region.Offset - NominalOffset)));
                    wideningCol.Add(new AlignmentCalc.Widening(side, region.EndStation, Math.Abs(region.Offset - NominalOffset)));
                } else
                {
                    wideningCol.Add(new AlignmentCalc.Widening(side, region.StartStation, Math.Abs(region.Offset - NominalOffset)));
                    wideningCol.Add(new AlignmentCalc.Widening(side, region.EndStation, Math.Abs(region.Offset - NominalOffset)));
                }
                
            }

            return wideningCol;
        }

        static List<AlignmentCalc.Widening> GetWideningColFromAlignment(string side, Alignment align)
        {
            // Fallback for a side with no offset alignment: zero widening at the alignment's start
            // and end stations, so the side still appears in the report.
            return new List<AlignmentCalc.Widening>() {
                new AlignmentCalc.Widening(side, align.StartingStation, 0),
                new AlignmentCalc.Widening(side, align.EndingStation, 0)
            };
        }
    }
}
