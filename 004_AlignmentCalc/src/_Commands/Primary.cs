/*
 * Exports the main geometry points of a selected alignment to a spreadsheet. Execute sorts the
 * alignment's entities by start station, and SubdivideEntities splits each grouped
 * spiral/curve/line entity into its parts. EnumerateMainPoints turns those parts into
 * MainPointLine, MainPointArc or MainPointSpiral rows while keeping a running counter for each
 * kind. The station increment and station equations are read once from the alignment and passed to
 * every row. The rows are saved under the alignment's name, and the transaction is committed only
 * afterwards.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using AlignmentCalc._Utils;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace AlignmentCalc._Commands;

internal class Primary
{
    private static List<string> EntityName { get; set; } = ["線形名", string.Empty];
    private static List<string> ListItemName { get; set; } =
        [
            "主要点名称", "測点", "累加距離標",
            "X 座標", "Y 座標", "接線角",
            "要素長", "始点半径", "終点半径",
            "パラメータ A"
        ];

    [CommandMethod("AeccJpPrimaryReport")]
    public static void Execute()
    {
        var doc = Application.DocumentManager.MdiActiveDocument;
        var civDoc = CivilApplication.ActiveDocument;
        var editor = doc.Editor;
        using var ts = doc.Database.TransactionManager.StartTransaction();
        // ユーザーが選択した線形の ObjectId を取得
        var alignId = Window.GetSelectedAlignmentId(civDoc, editor, ts);
        if (alignId == ObjectId.Null) return;
        var align = ts.GetObject(alignId, OpenMode.ForRead) as Alignment;
        // 線形の内部要素が格納された List を作る
        var entityCol
            = align.Entities
                .Cast<AlignmentCurve>()
                .OrderBy(item => item.StartStation);
        double stationIndex = align.StationIndexIncrement;
        var stationEquationsCol = align.StationEquations;
        // entityCol is sorted by StartStation, so the parts, and therefore the output rows, follow
        // the alignment regardless of the order in which Entities yields them.
        var subdividedEntityCol = SubdivideEntities(entityCol);
        var mainPoints
            = EnumerateMainPoints(subdividedEntityCol, stationIndex, stationEquationsCol);
        EntityName[1] = align.Name;
        IO.SaveToExcel("線形主要点", EntityName, ListItemName, mainPoints);
        ts.Commit();
    }

    /// <summary>
    /// Flattens compound entities into their parts in along-alignment order. The result is typed as
    /// object because it mixes whole entities with sub-entities; EnumerateMainPoints later tells
    /// them apart by runtime type name.
    /// </summary>
    private static List<object> SubdivideEntities(IEnumerable<AlignmentEntity> entityCol)
    {
        var result = new List<object>();
        foreach (var entity in entityCol)
            switch (entity.EntityType)
            {
                case AlignmentEntityType.Line:
                case AlignmentEntityType.Arc:
                case AlignmentEntityType.Spiral:
                    result.Add(entity);
                    break;
                // SCS, SC and CS are all read as AlignmentSCS. Each part sits in its own try, so a
                // part that cannot be read is skipped while the remaining parts are still added in
                // in-arc-out order.
                case AlignmentEntityType.SpiralCurveSpiral:
                case AlignmentEntityType.SpiralCurve:
                case AlignmentEntityType.CurveSpiral:
                var scs = entity as AlignmentSCS;
                try
                {
                    result.Add(scs.SpiralIn);
                }
                catch { }
                try
                {
                    result.Add(scs.Arc);
                }
                catch { }
                try
                {
                    result.Add(scs.SpiralOut);
                }
                catch { }
                break;
                // The four-spiral groups use the same per-part pattern, keeping the order Spiral1,
                // Spiral2, Arc, Spiral3, Spiral4.
                case AlignmentEntityType.SpiralSpiralCurveSpiralSpiral:
                case AlignmentEntityType.SpiralSpiralCurve:
                case AlignmentEntityType.CurveSpiralSpiral:
                var sscss = entity as AlignmentSSCSS;
                try
                {
                    result.Add(sscss.Spiral1);
                }
                catch { }
                try
                {
                    result.Add(sscss.Spiral2);
                }
                catch { }
                try
                {
                    result.Add(sscss.Arc);
                }
                catch { }
                try
                {
                    result.Add(sscss.Spiral3);
                }
                catch { }
                try
                {
                    result.Add(sscss.Spiral4);
                }
                catch { }
                break;
                // Spiral-line-spiral groups yield SpiralIn, Tangent and SpiralOut; SpiralSpiral is
                // read through the same type here.
                case AlignmentEntityType.SpiralLineSpiral:
                case AlignmentEntityType.SpiralLine:
                case AlignmentEntityType.LineSpiral:
                case AlignmentEntityType.SpiralSpiral:
                var sts = entity as AlignmentSTS;
                try
                {
                    result.Add(sts.SpiralIn);
                }
                catch { }
                try
                {
                    result.Add(sts.Tangent);
                }
                catch { }
                try
                {
                    result.Add(sts.SpiralOut);
                }
                catch { }
                break;
                // Any other entity type throws, which ends the command before export with the
                // transaction uncommitted.
                default:
                    throw new NotImplementedException
                        ("Line, Arc, Spiral, SCS, SC, CS, SSCSS, SSC, CSS, STS, ST, TS, SS 以外を含む線形には対応していません。");
            }
        return result;
    }

    /// <summary>
    /// Turns each part into a MainPoint row, with separate running counters for lines, arcs and
    /// spirals. The spiral counter is adjusted by MainPointSpiral helpers before and after each
    /// spiral, and MainPointLine also receives the current spiral counter.
    /// </summary>
    private static List<MainPoint> EnumerateMainPoints
        (List<object> subdividedEntityCol,
        double stationIndexIncrement,
        StationEquationCollection stationEquationCol)
    {
        var mainPointColumns = new List<MainPoint>();
        int lineIndex = 0;
        int arcIndex = 0;
        int spiralIndex = 0;
        foreach ((object entity, int index)
            in subdividedEntityCol.Select((entity, index) => (entity, index)))
        {
            // Dispatch is by type-name string, so a part of any other type adds no row and leaves
            // every counter unchanged.
            switch (entity.GetType().Name)
            {
                case "AlignmentLine":
                case "AlignmentSubEntityLine":
                mainPointColumns.Add
                    (new MainPointLine
                        (entity, lineIndex, spiralIndex, stationIndexIncrement, stationEquationCol));
                lineIndex++;
                break;
                case "AlignmentArc":
                case "AlignmentSubEntityArc":
                mainPointColumns.Add
                    (new MainPointArc(entity, arcIndex, stationIndexIncrement, stationEquationCol));
                arcIndex++;
                break;
                case "AlignmentSpiral":
                case "AlignmentSubEntitySpiral":
                spiralIndex = MainPointSpiral.GetSpiralIndexBeforeAdd(entity, spiralIndex);
                mainPointColumns.Add
                    (new MainPointSpiral
                        (entity, spiralIndex, stationIndexIncrement, stationEquationCol));
                spiralIndex = MainPointSpiral.GetSpiralIndexAfterAdd(entity, spiralIndex);
                break;
            }
            // After the first part, every counter is bumped once more, whatever that part's type.
            // Example: for line, arc, line, the first line gets lineIndex 0, the arc gets arcIndex
            // 1 and the second line gets lineIndex 2.
            if (index == 0)
            {
                lineIndex++;
                arcIndex++;
                spiralIndex++;
            }
            // The last part gets a second row of its own type, with -1 passed in place of the
            // counter. With a single part, both the index-0 block and this block run, so that part
            // produces two rows.
            if (index == subdividedEntityCol.Count - 1)
                switch (entity.GetType().Name)
                {
                    case "AlignmentLine":
                    case "AlignmentSubEntityLine":
                    mainPointColumns.Add
                        (new MainPointLine
                            (entity, -1, spiralIndex, stationIndexIncrement, stationEquationCol));
                    break;
                    case "AlignmentArc":
                    case "AlignmentSubEntityArc":
                    mainPointColumns.Add
                        (new MainPointArc(entity, -1, stationIndexIncrement, stationEquationCol));
                    break;
                    case "AlignmentSpiral":
                    case "AlignmentSubEntitySpiral":
                    mainPointColumns.Add
                        (new MainPointSpiral
                            (entity, -1, stationIndexIncrement, stationEquationCol));
                    break;
                }
        }
        return mainPointColumns;
    }
}
