/*
 * Exports intermediate points of a selected alignment to a spreadsheet, either from COGO points
 * already stored in the drawing or by computing them from the alignment and its profile. Execute
 * picks the source from two counts: point groups whose name contains "IntermediatePnts", and, when
 * such a group exists alongside a "sta" UDP, COGO points with a non-empty sta value. Two or more
 * groups stop the command with a prompt. No group, or one group with no populated sta value, leads
 * to computation from the alignment; otherwise the stored points are read back. Either builder
 * chains each MidPoint to the one built before it.
 */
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

internal class Intermediate
{
    private static List<string> EntityName { get; set; } = ["線形名", string.Empty];
    private static List<string> ListItemName { get; set; } =
        [
            "主要点名称", "測点", "累加距離標",
            "X 座標", "Y 座標", "標高",
            "接線角", "単距離", "弦接線角", "区間弦長"
        ];

    /// <summary>
    ///     中間点を出力します。内容としては、OP 点レポートの拡張機能で出力される線形点が中間点です。
    /// </summary>
    [CommandMethod("AeccJpIntermediateReport")]
    public static void Execute()
    {
        var doc = Application.DocumentManager.MdiActiveDocument;
        var civDoc = CivilApplication.ActiveDocument;
        var editor = doc.Editor;
        using var ts = doc.Database.TransactionManager.StartTransaction();
        // ユーザーに線形選択させ、線形を取得します。
        var alignId = Window.GetSelectedAlignmentId(civDoc, editor, ts);
        if (alignId == ObjectId.Null) return;
        var align = ts.GetObject(alignId, OpenMode.ForRead) as Alignment;
        // 編集中の図面に PointGroup があるか
        double pntGroupCount
            = civDoc.PointGroups
                .Cast<ObjectId>()
                .Select(id => ts.GetObject(id, OpenMode.ForRead) as PointGroup)
                .Where(item => item.Name.Contains("IntermediatePnts"))
                .Count();
        double udpStationIndexCount = 0;
        var udpStaCol
            = civDoc.PointUDPs
                .Where(item => item.Name == "sta");
        // The imported path is taken only when the point group exists and the "sta" UDP is
        // present; udpStationIndexCount stays 0 otherwise, which sends a single-group drawing to the
        // raw-data path.
        if (pntGroupCount != 0 && udpStaCol != null && udpStaCol.Any())
        {
            // Scans every COGO point in the drawing, not only those in the group, and counts the
            // ones whose first "sta" UDP value is non-empty.
            udpStationIndexCount
                = civDoc.CogoPoints
                    .Cast<ObjectId>()
                    .Select(id => ts.GetObject(id, OpenMode.ForRead) as CogoPoint)
                    .Where
                        (item
                            => item.GetUDPValue(udpStaCol.First() as UDPString) != string.Empty)
                    .Count();
        }
        var midPointCol = new List<MidPoint>();
        // Example: two matching groups give a count of 2, so the command prompts and returns
        // before any export, leaving the transaction uncommitted.
        if (pntGroupCount >= 2)
        {
            // IntermediatePnts が複数ある場合、インポートした点群を交差評価した可能性が高い
            IO.UrgeImportWithJtool();
            return;
        }
        else if (pntGroupCount == 0)
        {
            // OP 点レポートの拡張機能初回出力時
            // IntermediatePnts がない場合、線形追加の際に導出点が追加されていない可能性が高い
            midPointCol = GetMidPointColFromRawData(civDoc, ts, align);
        }
        else if (udpStationIndexCount == 0)
        {
            // OP 点レポートの拡張機能時出力時の 2 回目以降
            IO.UrgeAddStation();
            // The prompt does not end the command; the export still falls back to values computed
            // from the alignment.
            midPointCol = GetMidPointColFromRawData(civDoc, ts, align);
        }
        else
        {
            // OP 点レポートの拡張機能の出力結果から取得
            midPointCol = GetMidPointColFromImportedData(civDoc, ts, align);
        }
        EntityName[1] = align.Name;
        IO.SaveToExcel("線形中間点", EntityName, ListItemName, midPointCol);
        ts.Commit();
    }

    /// <summary>
    /// Reads back points already placed in the drawing. UDPs named "sta" and
    /// "tangentDirectionAngle" must both exist, since First throws when nothing matches. Execute
    /// reaches this path only when exactly one matching point group exists.
    /// </summary>
    private static List<MidPoint> GetMidPointColFromImportedData(
        CivilDocument civDoc, Transaction ts, Alignment align)
    {
        // 宣言
        var staName
            = civDoc.PointUDPs
                .Where(item => item.Name == "sta")
                .First()
                as UDPString;
        var tangentDirectionAngle
            = civDoc.PointUDPs
                .Where(item => item.Name == "tangentDirectionAngle")
                .First()
                as UDPDouble;
        double stationIndex = align.StationIndexIncrement;
        var stationEquationCollection = align.StationEquations;
        var intermediatePntId
            = civDoc.PointGroups
                .Cast<ObjectId>()
                .Select(id => ts.GetObject(id, OpenMode.ForRead) as PointGroup)
                .Where(item => item.Name.Contains("IntermediatePnts"))
                .Select(item => item.ObjectId)
                .First();
        // Output order follows point number rather than station. Each MidPoint after the first
        // receives the one built before it, so the numbering decides which point counts as the
        // predecessor.
        var sortedIntermediatePnts
            = civDoc.CogoPoints
                .Cast<ObjectId>()
                .Select(id => ts.GetObject(id, OpenMode.ForRead) as CogoPoint)
                .Where(item => item.PrimaryPointGroupId == intermediatePntId)
                .OrderBy(item => item.PointNumber);
        // List に代入
        var midPointCol = new List<MidPoint>();
        foreach ((CogoPoint intermediatePnt, int index) in sortedIntermediatePnts
            .Select((intermediatePnt, index) => (intermediatePnt, index)))
        {
            if (index == 0) midPointCol.Add
                    (new MidPoint
                        (intermediatePnt,
                        staName,
                        tangentDirectionAngle,
                        stationIndex,
                        stationEquationCollection));
            else
            {
                var previousMidPoint = midPointCol.ElementAt(index - 1);
                midPointCol.Add
                    (new MidPoint
                        (intermediatePnt,
                        staName,
                        tangentDirectionAngle,
                        previousMidPoint,
                        stationIndex,
                        stationEquationCollection));
            }
        }
        return midPointCol;
    }

    /// <summary>
    /// Computes the intermediate points straight from the alignment geometry and its finished-grade
    /// profile instead of reading drawn points.
    /// </summary>
    private static List<MidPoint> GetMidPointColFromRawData
        (CivilDocument civDoc, Transaction ts, Alignment align)
    {
        double stationIndex = align.StationIndexIncrement;
        // The station list below asks GetStationSet for all station types at a 100 major and 20
        // minor interval and drops major curve stations. It merges the raw stations with the
        // equation-aware major/minor list, and Union removes exact duplicates before the ascending
        // sort. For example, 100.0 appearing in both lists is kept once.
        var stationEquationsCollection = align.StationEquations;
        // 要するに StationIndexIncrement で割った余りがゼロになる測点を求める
        var sortedStationColumns
            = align.GetStationSet(StationTypes.All, 100, 20)
                .Where(item => item.GeometryStationType != GeometryStationType.MajorCurveStation)
                .Select(item => item.RawStation)
                .Union(align.GetStationList_MajorMinorWithEquation
                    (stationEquationsCollection))
                .OrderBy(item => item);
        // Null when the alignment has no FG profile; it is passed to every MidPoint unchanged.
        var profile = GetProfile(ts, align);
        var midPointColumns = new List<MidPoint>();
        foreach ((double station, int index) in sortedStationColumns
            .Select((station, index) => (station, index)))
        {
            if (index == 0) midPointColumns.Add
                    (new MidPoint(align, profile, station, stationIndex, stationEquationsCollection));
            else
            {
                // Same predecessor chain as above: the list holds exactly index items here, so
                // index - 1 is the last one added.
                var previousMidPoint = midPointColumns.ElementAt(index - 1);
                midPointColumns.Add
                    (new MidPoint
                        (align,
                        profile,
                        station,
                        stationIndex,
                        stationEquationsCollection,
                        previousMidPoint));
            }
        }
        return midPointColumns;
    }

    /// <summary>
    /// Returns the first FG-type profile among the alignment's profiles, or null when the ID
    /// collection is null or contains no FG profile.
    /// </summary>
    private static Profile GetProfile(Transaction ts, Alignment align)
    {
        var profileIdCollection = align.GetProfileIds();
        Profile? profile = null;
        if (profileIdCollection != null)
        {
            var proGradeCol
                = profileIdCollection
                    .Cast<ObjectId>()
                    .Select(id => ts.GetObject(id, OpenMode.ForRead) as Profile)
                    .Where(item => item.ProfileType == ProfileType.FG);
            if (proGradeCol != null && proGradeCol.Any())
                profile = proGradeCol.First();
        }
        return profile;
    }
}
