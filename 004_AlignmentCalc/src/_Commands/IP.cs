/*
 * Exports the intersection points of one user-selected alignment to a spreadsheet. Execute reads
 * the alignment inside a transaction and gets its PI stations. It builds one IntersectPoint per
 * station in order, giving each later entry the entry before it. The list is handed to
 * IO.SaveToExcel under the alignment's name.
 */
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using AlignmentCalc._Utils;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;
using Window = AlignmentCalc._Utils.Window;

namespace AlignmentCalc._Commands;

internal class IP
{
    /// <summary>
    /// Header pair for the sheet. Slot 1 is static state and is overwritten with the selected
    /// alignment's name on every run.
    /// </summary>
    private static List<string> EntityName { get; set; } = ["線形名", string.Empty];
    private static List<string> ListItemName { get; set; } =
        [
            "IP 点名", "X 座標", "Y 座標",
            "接線長", "接線角", "交角"
        ];

    [CommandMethod("AeccJpIPReport")]
    public static void Execute()
    {
        var doc = Application.DocumentManager.MdiActiveDocument;
        var civDoc = CivilApplication.ActiveDocument;
        var editor = doc.Editor;
        using var ts = doc.Database.TransactionManager.StartTransaction();
        var alignId = Window.GetSelectedAlignmentId(civDoc, editor, ts);
        // Returning here disposes the transaction without Commit, so it is aborted and nothing is
        // exported.
        if (alignId == ObjectId.Null) return;
        var align = ts.GetObject(alignId, OpenMode.ForRead) as Alignment;
        var ipStationColumns = align.GetStationList_PIPoint();
        // 線形始終点以外の IP 点がなかったらアウト
        if (ipStationColumns.Count() <= 2)
        {
            MessageBox.Show
                ("この線形には IP 点がありません。",
                "エラー",
                MessageBoxButton.OK);
            return;
        }
        var intersectPntColumns = new List<IntersectPoint>();
        // One entry is added per pass, so when index is n the list holds n items and
        // ElementAt(index - 1) is the entry built on the previous pass.
        foreach ((Station station, int index) in ipStationColumns
            .Select((station, index) => (station, index)))
        {
            if (index == 0) intersectPntColumns.Add(new IntersectPoint(station, index));
            else
            {
                var nMinus1IPpnt = intersectPntColumns.ElementAt(index - 1);
                intersectPntColumns.Add(new IntersectPoint(station, index, nMinus1IPpnt));
            }
        }
        EntityName[1] = align.Name;
        IO.SaveToExcel("IP 点", EntityName, ListItemName, intersectPntColumns);
        // Commit runs only after the export, so an exception from SaveToExcel leaves the
        // transaction to be aborted on disposal.
        ts.Commit();
    }
}
