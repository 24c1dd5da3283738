/*
 * Turns LandXML superelevation data for one alignment into a temporary CSV of stations and
 * outside-lane slopes, then imports it into a Civil alignment. SetAlignInfo must run first: it
 * fills the alignment start and end stations, the normal crown slope and the _distAndCcw map of
 * turning directions that IsCcw reads. The first Build emits rows for each transition station,
 * adds computed reverse-crown stations, sorts by station and drops reverse-crown rows that fail a
 * slope-rate test before writing. The second Build instead takes explicit station-and-slope
 * features, interpolates slopes at geometry boundaries and writes rows in the order gathered.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.Settings;
using LandXmlInEx.Import;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;
using System.Xml.Linq;
using System.Xml.XPath;

namespace LandXmlInEx.Builder;

public class SuperElevationBuilder : Builder<SuperElevationBuilder>
{
    /// <summary>
    /// Maps a station to true when the geometry element recorded there turns counterclockwise (any
    /// rot other than "cw"), false otherwise. SetAlignInfo only adds or overwrites entries, so an
    /// instance reused for a second alignment keeps the first alignment's stations.
    /// </summary>
    private readonly Dictionary<double, bool> _distAndCcw = new();

    /// <summary>
    /// Read from the first alignment element's staStart; a missing attribute converts to 0.
    /// </summary>
    private double AlignmentBegin { get; set; }
    /// <summary>
    /// Start plus the alignment's length attribute, e.g. staStart 100 and length 250 give 350.
    /// </summary>
    private double AlignmentEnd { get; set; }
    /// <summary>
    /// Normal crown slope as read from the SuperelevationConfig feature and written as a percent
    /// value; rows negate it for the normal downward crown.
    /// </summary>
    private double NormalCrown { get; set; }
    private bool SingleLaneRoad { get; set; }

    /// <summary>
    /// Only the first object in ali is read and it must be an XElement, or the XPath steps throw
    /// InvalidOperationException. The namespace manager must map "prefix" to the namespace the
    /// queries expect.
    /// </summary>
    public void SetAlignInfo(List<object> ali, XmlNamespaceManager namespaceManager)
    {
        AlignmentBegin = Convert.ToDouble((ali.First()
            as XElement)
            ?.Attribute("staStart")
            ?.Value, CultureInfo.InvariantCulture);
        AlignmentEnd = AlignmentBegin +
                       Convert.ToDouble((ali.First()
                           as XElement)
                           ?.Attribute("length")?.Value, CultureInfo.InvariantCulture);

        // Takes the first CoordGeom descendant; when there is none, the direction map gets no
        // entries and IsCcw returns false for every station.
        var coordGeom = ((ali.First()
                as XElement ?? throw new InvalidOperationException())
            .XPathEvaluate(".//prefix:CoordGeom", namespaceManager) as IEnumerable<object>)?.FirstOrDefault();

        // ループの前に、変数 currentPos が各 Element の始点を保持するように調整
        var currentPos = 0.0;


        // 直前に処理した要素名
        var previousElementName = "";

        // XPathEvaluate の結果を反復処理
        if (coordGeom != null)
            foreach (var element in ((XElement)coordGeom).Elements())
            {
                // 各要素から length, rot を取りだす
                var lengthStr = element.Attribute("length")
                    ?.Value;
                // Elements without a rot attribute, such as lines, count as clockwise.
                var rot = element.Attribute("rot")
                              ?.Value
                          ??
                          "cw";

                // 要素の開始位置を取得（なければ currentPos を使用
                var currentElementStart = double.TryParse(element.Attribute("staStart")
                    ?.Value, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out var startPos)
                    ? startPos
                    : currentPos;

                // Elements whose length is missing or unparsable are skipped entirely: they add no
                // entry, do not advance currentPos and do not become previousElementName.
                // currentPos starts at 0 rather than AlignmentBegin, so positions derived from it
                // match stations only when the geometry starts at 0.
                if (double.TryParse(lengthStr, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out var length))
                {
                    // A Line met while previousElementName is still empty only advances
                    // currentPos; because continue skips setting the name, every Line before the
                    // first non-Line element is passed over this way.
                    if (element.Name.LocalName == "Line")
                    {
                        // 先頭の Line はスキップ
                        if (string.IsNullOrEmpty(previousElementName))
                        {
                            currentPos += length;
                            continue; // 次の要素へ
                        }

                        _distAndCcw[currentElementStart] = 0 != string.Compare(rot, "cw",
                            StringComparison.OrdinalIgnoreCase);
                        if (previousElementName == "Curve")
                            _distAndCcw[currentElementStart + length] =
                                0 != string.Compare(rot, "cw", StringComparison.OrdinalIgnoreCase);
                    }
                    else
                    {
                        // Curves and any other non-Line element record only their start station.
                        _distAndCcw[currentElementStart] =
                            0 != string.Compare(rot, "cw", StringComparison.OrdinalIgnoreCase);
                    }

                    currentPos += length;

                    // Only elements with a parsed length update the name, which both the Line
                    // handling and the final flip test.
                    previousElementName = element.Name.LocalName;
                }
            }

        // 最後に処理した要素が 'Line' だった場合、ccw の値を反転
        if (previousElementName == "Line")
        {
            // 辞書をキー昇順に並べて最後のキーを取得
            var lastKey = _distAndCcw.OrderBy(kvp => kvp.Key)
                .Last()
                .Key;

            // The map cannot be empty here, since a Line that set the name also added an entry. In
            // the trace above the entry at 180 becomes true.
            _distAndCcw[lastKey] = !_distAndCcw[lastKey];
        }

        // "normalCrown" の値を取得
        var normalCrowwn = ((ali.First()
                as XElement ?? throw new InvalidOperationException())
            .XPathEvaluate(
                "./prefix:Feature[@name='SuperelevationConfig']/prefix:Property[@label='normalCrown']/@value",
                namespaceManager) as IEnumerable<object>)?.FirstOrDefault();
        // A property without a value attribute converts to 0; without the property at all
        // NormalCrown keeps its current value.
        if (normalCrowwn != null)
            NormalCrown = Convert.ToDouble((normalCrowwn as XAttribute)?.Value, CultureInfo.InvariantCulture);

        // "singleLaneRoad" の値を取得
        var singleLaneRoadObj = ((ali.First()
                as XElement ?? throw new InvalidOperationException())
            .XPathEvaluate(
                "./prefix:Feature[@name='SuperelevationConfig']/prefix:Property[@label='singleLaneRoad']/@value",
                namespaceManager) as IEnumerable<object>)?.FirstOrDefault();
        // True only for the exact lowercase value "true"; SingleLaneRoad keeps its current value
        // when the property is absent.
        if (singleLaneRoadObj != null)
            SingleLaneRoad = (singleLaneRoadObj as XAttribute)?.Value == "true";
    }

    /// <summary>
    /// Walks the entries in the dictionary's own enumeration order, not sorted by key, and keeps
    /// the value of the last one whose key is below pos + 0.00001, defaulting to false. With the
    /// traced map, pos 120 gives true, 160 gives false and 50 gives false; the tolerance lets a
    /// station just under a key count as at that key.
    /// </summary>
    private bool IsCcw(double pos)
    {
        // _distAndCcwは左回りの場合はtrueとする

        var ccw = false;
        foreach (var kvp in _distAndCcw)
            // 'pos' 以下のキーを持つ最後の要素の値を採用
            if (kvp.Key < pos + 0.00001)
                ccw = kvp.Value;

        return ccw;
    }

    private string convertToStaString(double value)
    {
        // Fixed eight decimals plus "m", e.g. 728.175 becomes "728.17500000m", which ParseStation
        // reads back.
        return string.Format(CultureInfo.InvariantCulture, "{0:F8}", value) + "m";
    }

    /// <summary>
    /// Splits a station into hundreds and remainder: 12345.678 is scaled to 123.45678, formatted
    /// "123.45678000" and rebuilt as "123+45.678000m". ParseStation cannot read the "+" form, so
    /// only the second Build, which never sorts or filters, uses it.
    /// </summary>
    private string convertToStaStringF2(double value)
    {
        // 指定された形式で文字列に変換するメソッド
        var valueAfter = value * 0.01;
        var parts = valueAfter.ToString("F8", CultureInfo.InvariantCulture).Split('.');

        return parts[0] + "+" + parts[1].Substring(0, 2) + "." + parts[1].Substring(2, 6) + "m";
    }

    private double ParseStation(string station)
    {
        // 数値部分と単位部分を分けて処理する
        // 例: "728.175m" から "728.175" を抽出
        if (station.EndsWith("m", StringComparison.OrdinalIgnoreCase))
        {
            // Removes one trailing m or M only; whatever is left must be readable by double.Parse
            // or a FormatException is thrown.
            station = station.Substring(0, station.Length - 1);
        }

        return double.Parse(station, CultureInfo.InvariantCulture);
    }

    private List<SuperElevationItem> SortItemsByStation(List<SuperElevationItem> items)
    {
        // OrderBy is stable, so rows at the same station keep the order in which Build added them.
        return items.OrderBy(item => ParseStation(item.Station))
            .ToList();
    }

    /// <summary>
    /// Keeps a reverse-crown row only when the slope changes at a different rate on either side of
    /// it, so a point lying on one straight ramp is rejected. Rows at either end of the list, and
    /// rows with no positive outside slope such as the 0/0 FlatSta rows, are rejected too.
    /// </summary>
    private bool CheckReverseCrownConditionAtIndex(List<SuperElevationItem> items, int index)
    {
        // 最初または最後の要素の場合は、前後の要素がないのでスキップ
        if (index == 0 || index == items.Count - 1)
            return false;

        var currentItem = items[index];

        // 現在の要素から有効な勾配値を取得
        var hasLeft = currentItem.LeftOutsideSlode > 0;
        var hasRight = currentItem.RightOutsideSlode > 0;
        double currentSlopeValue;

        // Only positive slopes count: the side holding the raised slope supplies the value, and
        // the larger one wins when both are positive.
        if (hasLeft && !hasRight)
            currentSlopeValue = currentItem.LeftOutsideSlode;
        else if (hasRight && !hasLeft)
            currentSlopeValue = currentItem.RightOutsideSlode;
        else if (hasLeft && hasRight)
            // 両方ある場合は大きい方を採用
            currentSlopeValue = Math.Max(currentItem.LeftOutsideSlode, currentItem.RightOutsideSlode);
        else
            // どちらの値も有効でない場合はスキップ
            return false;

        var prevItem = items[index - 1];
        var nextItem = items[index + 1];

        double prevSlope, nextSlope;
        // Neighbours are compared on the left side whenever the current left slope is positive,
        // including the case where both sides are.
        if (hasLeft)
        {
            prevSlope = prevItem.LeftOutsideSlode;
            nextSlope = nextItem.LeftOutsideSlode;
        }
        else
        {
            prevSlope = prevItem.RightOutsideSlode;
            nextSlope = nextItem.RightOutsideSlode;
        }

        // 現在の要素と前後の要素の勾配の差分
        var diffPrev = currentSlopeValue - prevSlope;
        var diffNext = nextSlope - currentSlopeValue;

        // 差分がゼロの場合は除外（逆クラウンではない可能性が高い）
        if (diffPrev == 0 || diffNext == 0)
            return false;

        // 現在の要素と前後の要素の Station 差分
        var currentStation = ParseStation(currentItem.Station);
        var prevStation = ParseStation(prevItem.Station);
        var nextStation = ParseStation(nextItem.Station);

        var stationDiffPrev = currentStation - prevStation;
        var stationDiffNext = nextStation - currentStation;

        // 差分と変化率を計算
        var changeRatePrev = stationDiffPrev / diffPrev;
        var changeRateNext = stationDiffNext / diffNext;

        // 変化率の差を求める
        var changeRateDifference = Math.Abs(changeRatePrev - changeRateNext);

        // 変化率の差のしきい値
        var changeRateThreshold = 0.01;

        return changeRateDifference >= changeRateThreshold;
    }

    /// <summary>
    /// Non-reverse-crown rows always pass. Neighbour checks use indexes into the full sorted list,
    /// so a reverse-crown row is judged against its neighbours before any of them are dropped.
    /// </summary>
    private List<SuperElevationItem> FilterReverseCrownItems(List<SuperElevationItem> sortedItems)
    {
        var filteredItems = new List<SuperElevationItem>();

        foreach (var tuple in sortedItems.Select(static (item, index) => new { item, index }))
        {
            var item = tuple.item;
            var index = tuple.index;

            // "Reverse Crown" でない場合は無条件に追加
            if (item.Desc != "Reverse Crown")
            {
                filteredItems.Add(item);
                continue;
            }

            // "Reverse Crown" の場合のみ追加条件を判定
            if (CheckReverseCrownConditionAtIndex(sortedItems, index))
                filteredItems.Add(item);
        }

        return filteredItems;
    }

    /// <summary>
    /// Rows start with a Begin Alignment row at -NormalCrown on both sides and end with an End
    /// Alignment row. Each XElement in superElevations adds one numbered group of transition rows
    /// in between; entries of other types are skipped without using a group number.
    /// </summary>
    public void Build(
        DBProvider provider,
        ObjectId alignmentId,
        List<object> superElevations,
        XmlNamespaceManager namespaceManager)
    {
        var items = new List<SuperElevationItem>();
        double fullSuperElevation = 0;
        short groupNo = 0;

        // 開始点の処理（最初のスーパーエレ開始前の通常クラウン末尾）
        items.Add(new SuperElevationItem
        {
            Grp = "",
            Desc = "Begin Alignment",
            Station = convertToStaString(AlignmentBegin),
            LeftOutsideSlode = -NormalCrown,
            RightOutsideSlode = -NormalCrown
        });

        foreach (var superElevation in superElevations)
        {
            if (superElevation is XElement seElement)
            {
                // 片勾配すりつけ時に逆クラウンを設けるか
                var isAdverse = true;
                foreach (var element in seElement.Elements())
                {
                    if (element.Name.LocalName == "AdverseSE" && element.Value == "non-adverse")
                    {
                        isAdverse = false;
                        break;
                    }
                }

                foreach (var element in seElement.Elements())
                {
                    // The last FullSuperelev child wins, and a group without one reuses the value
                    // from the previous group, 0 for the first.
                    if (element.Name.LocalName == "FullSuperelev")
                        fullSuperElevation = Convert.ToDouble(element.Value, CultureInfo.InvariantCulture);
                }

                // These reset per group; a station that never appears stays 0, and the
                // adverse-crown checks below compare against that 0.
                double fullSuperStart = 0;
                double fullSuperEnd = 0;
                double beginRunoffSta = 0;
                double startOfRunoutSta = 0;
                var reverseCrownStations = new List<double>();
                var hasBeginRunoff = false;
                var hasStartOfRunout = false;
                // Group numbers start at 1 and count only XElement entries.
                groupNo++;

                foreach (var element in seElement.Elements())
                {
                    var elementName = element.Name.LocalName;

                    // Each recognized child appends a row in document order; sorting happens only
                    // after all groups are read.
                    if (elementName == "BeginRunoutSta")
                    {
                        var station = Convert.ToDouble(element.Value, CultureInfo.InvariantCulture);
                        items.Add(new SuperElevationItem
                        {
                            Grp = groupNo.ToString(),
                            Desc = "End Normal Crown",
                            Station = convertToStaString(station),
                            LeftOutsideSlode = -NormalCrown,
                            RightOutsideSlode = -NormalCrown
                        });
                    }

                    // Both runoff-begin and runout-start stations give a level crown: at a
                    // counterclockwise station the right side goes to 0 and the left keeps
                    // -NormalCrown, and a clockwise station is the mirror.
                    if (elementName == "BeginRunoffSta" || elementName == "StartofRunoutSta")
                    {
                        var station = Convert.ToDouble(element.Value, CultureInfo.InvariantCulture);
                        var ccw = IsCcw(station);
                        items.Add(new SuperElevationItem
                        {
                            Grp = groupNo.ToString(),
                            Desc = "Level Crown",
                            Station = convertToStaString(station),
                            LeftOutsideSlode = ccw ? -NormalCrown : 0,
                            RightOutsideSlode = ccw ? 0 : -NormalCrown
                        });

                        if (elementName == "StartofRunoutSta")
                        {
                            hasStartOfRunout = true;
                            startOfRunoutSta = station;
                        }

                        if (elementName == "BeginRunoffSta")
                        {
                            hasBeginRunoff = true;
                            beginRunoffSta = station;
                        }
                    }

                    // Full super always raises the left side and lowers the right by FullSuperelev
                    // whatever the direction, e.g. 6 gives 6% and -6%; the sign of FullSuperelev
                    // in the data decides which side ends up high.
                    if (elementName == "FullSuperSta")
                    {
                        var station = Convert.ToDouble(element.Value, CultureInfo.InvariantCulture);
                        items.Add(new SuperElevationItem
                        {
                            Grp = groupNo.ToString(),
                            Desc = "Begin Full Super",
                            Station = convertToStaString(station),
                            LeftOutsideSlode = fullSuperElevation,
                            RightOutsideSlode = -fullSuperElevation
                        });
                        // Bounds the start of the full-super range used by the computed reverse
                        // crowns below.
                        fullSuperStart = station;
                    }

                    if (elementName == "RunoffSta")
                    {
                        var station = Convert.ToDouble(element.Value, CultureInfo.InvariantCulture);
                        items.Add(new SuperElevationItem
                        {
                            Grp = groupNo.ToString(),
                            Desc = "End Full Super",
                            Station = convertToStaString(station),
                            LeftOutsideSlode = fullSuperElevation,
                            RightOutsideSlode = -fullSuperElevation
                        });
                        fullSuperEnd = station;
                    }

                    if (elementName == "EndofRunoutSta")
                    {
                        var station = Convert.ToDouble(element.Value, CultureInfo.InvariantCulture);
                        items.Add(new SuperElevationItem
                        {
                            Grp = groupNo.ToString(),
                            Desc = "Begin Normal Crown",
                            Station = convertToStaString(station),
                            LeftOutsideSlode = -NormalCrown,
                            RightOutsideSlode = -NormalCrown
                        });
                    }

                    if (elementName == "Feature")
                    {
                        if (element.Attribute("name")?.Value == "ReverseCrown")
                        {
                            // Each sta property gives a reverse-crown row whose raised side
                            // follows IsCcw: counterclockwise gives left -NormalCrown and right
                            // +NormalCrown, clockwise the mirror. A property without a value
                            // converts to station 0.
                            var properties = ((IEnumerable<object>)element.XPathEvaluate(
                                "./prefix:Property[@label='sta']", namespaceManager)).ToList();
                            foreach (var property in properties)
                            {
                                var station = Convert.ToDouble((property as XElement)?.Attribute("value")?.Value, CultureInfo.InvariantCulture);
                                var ccw = IsCcw(station);
                                items.Add(new SuperElevationItem
                                {
                                    Grp = groupNo.ToString(),
                                    Desc = "Reverse Crown",
                                    Station = convertToStaString(station),
                                    LeftOutsideSlode = ccw ? -NormalCrown : NormalCrown,
                                    RightOutsideSlode = ccw ? NormalCrown : -NormalCrown
                                });
                                // Recorded so computed reverse crowns are added only on sides of
                                // the full-super range that have none.
                                reverseCrownStations.Add(station);
                            }
                        }

                        if (element.Attribute("name")?.Value == "FlatSta")
                        {
                            // FlatSta points become zero-slope rows labelled Reverse Crown; they
                            // are not added to reverseCrownStations, and FilterReverseCrownItems
                            // later rejects them because neither slope is positive.
                            var properties = ((IEnumerable<object>)element.XPathEvaluate(
                                "./prefix:Property[@label='sta']", namespaceManager)).ToList();
                            foreach (var property in properties)
                            {
                                var station = Convert.ToDouble((property as XElement)?.Attribute("value")?.Value, CultureInfo.InvariantCulture);
                                items.Add(new SuperElevationItem
                                {
                                    Grp = groupNo.ToString(),
                                    Desc = "Reverse Crown",
                                    Station = convertToStaString(station),
                                    LeftOutsideSlode = 0,
                                    RightOutsideSlode = 0
                                });
                            }
                        }
                    }
                }

                // 逆クラウン位置の指定がない場合は勾配比から算定
                if (isAdverse)
                {
                    // A given reverse crown counts as before only when strictly below
                    // fullSuperStart and as after only when strictly above fullSuperEnd.
                    var hasReverseCrownBefore = false;
                    var hasReverseCrownAfter = false;
                    foreach (var station in reverseCrownStations)
                    {
                        if (station < fullSuperStart)
                            hasReverseCrownBefore = true;
                        if (station > fullSuperEnd)
                            hasReverseCrownAfter = true;
                    }

                    if (!hasReverseCrownBefore && hasBeginRunoff)
                    {
                        // Places the crown where a linear ramp from level at beginRunoffSta to
                        // full super at fullSuperStart reaches NormalCrown: with NormalCrown 2,
                        // FullSuperelev 6, runoff at 100 and full super at 160, the station is 100
                        // + 2/6 × 60 = 120.
                        var station = beginRunoffSta +
                                      NormalCrown / Math.Abs(fullSuperElevation) * (fullSuperStart - beginRunoffSta);
                        var ccw = IsCcw(station);
                        items.Add(new SuperElevationItem
                        {
                            Grp = groupNo.ToString(),
                            Desc = "Reverse Crown",
                            Station = convertToStaString(station),
                            LeftOutsideSlode = ccw ? -NormalCrown : NormalCrown,
                            RightOutsideSlode = ccw ? NormalCrown : -NormalCrown
                        });
                    }

                    if (!hasReverseCrownAfter && hasStartOfRunout)
                    {
                        // Mirror of the runoff case measured back from the runout start: runout
                        // start 300, full super end 240 and the same slopes give 300 - 2/6 × 60 =
                        // 280.
                        var station = startOfRunoutSta -
                                      NormalCrown / Math.Abs(fullSuperElevation) * (startOfRunoutSta - fullSuperEnd);
                        var ccw = IsCcw(station);
                        items.Add(new SuperElevationItem
                        {
                            Grp = groupNo.ToString(),
                            Desc = "Reverse Crown",
                            Station = convertToStaString(station),
                            LeftOutsideSlode = ccw ? -NormalCrown : NormalCrown,
                            RightOutsideSlode = ccw ? NormalCrown : -NormalCrown
                        });
                    }
                }
            }
        }

        // 終点の処理（最後のスーパーエレ終了後の通常クラウン先頭）
        items.Add(new SuperElevationItem
        {
            Grp = "",
            Desc = "End Alignment",
            Station = convertToStaString(AlignmentEnd),
            LeftOutsideSlode = -NormalCrown,
            RightOutsideSlode = -NormalCrown
        });

        // Sorting must come before filtering, since the reverse-crown test finds neighbours by
        // position.
        var sortedItems = SortItemsByStation(items);
        var filteredItems = FilterReverseCrownItems(sortedItems);

        // More than two rows means at least one transition row survived besides the Begin and End
        // Alignment rows.
        if (filteredItems.Count > 2)
        {
            //csv作成
            var tempCsvPath = Path.Combine(Path.GetTempPath(), "landxmltemp.csv");
            // The CSV goes to a fixed file name in the temp folder, overwritten on each call, in
            // StreamWriter's default UTF-8. Each row writes its left slope to both left outside
            // columns and its right slope to both right outside columns, with the inside columns
            // at 0.00%.
            using (var writer = new StreamWriter(tempCsvPath))
            {
                writer.WriteLine(
                    "Superelevation Region,Station,Description,Smoothing Curve Length,Left Outside Shoulder,Left Outside Lane,Left Inside Lane,Left Inside Shoulder,Right Outside Shoulder,Right Outside Lane,Right Inside Lane,Right Inside Shoulder");

                foreach (var item in filteredItems)
                    writer.WriteLine(string.Format(CultureInfo.InvariantCulture,
                        "{0},{1},{2},0,{3:F6}%,{3:F6}%,0.00%,0.00%,{4:F6}%,{4:F6}%,0.00%,0.00%",
                        item.Grp,
                        item.Station,
                        item.Desc,
                        item.LeftOutsideSlode,
                        item.RightOutsideSlode
                    ));
            }

            // The alignment is opened for write in the provider's transaction and stays open until
            // the end of this block, after the import.
            using var alignment = provider.Transaction.GetObject(alignmentId, OpenMode.ForWrite) as Alignment;
            // Imports the CSV just written into the alignment given by alignmentId.
            SuperelevationCurveCollection.ImportSuperelevationDataFromFile(tempCsvPath, alignmentId, true);
        }
    }

    // csv作成
    public void Build(DBProvider provider,
        ObjectId alignmentId,
        List<object> slopeList,
        List<object> coordGeom,
        XmlNamespaceManager namespaceManager)
    {
        // Builds rows from slope features instead of transition stations: coordGeom supplies
        // element lengths that mark geometry nodes and group boundaries, slopeList supplies
        // station and slope values, and the merged rows are written in the order gathered, without
        // sorting or reverse-crown filtering.
        var items = new List<SuperElevationItem>();

        // 開始点の処理（最初のスーパーエレ開始前の通常クラウン末尾）
        items.Add(new SuperElevationItem
        {
            Grp = "",
            Desc = "Begin Alignment",
            Station = convertToStaStringF2(AlignmentBegin),
            LeftOutsideSlode = -NormalCrown,
            RightOutsideSlode = -NormalCrown
        });
        //line
        var normalToSuper = new List<double>();
        var nextStation = AlignmentBegin;
        var cnt = 0;
        var nodes = new List<double>();
        // 細分割対応
        nodes.Add(nextStation);
        // When set, the element after a Curve adds its end station to normalToSuper, so in the
        // example 180 is recorded; cnt counts Curves.
        bool elementFindFlag = false;
        foreach (var element in coordGeom)
        {
            if (element is XElement)
            {
                foreach (var item in (element as XElement).Elements())
                {
                    nextStation = nextStation + double.Parse(item.Attribute("length").Value, CultureInfo.InvariantCulture);
                    nodes.Add(nextStation);
                    if (elementFindFlag == true)
                    {
                        normalToSuper.Add(nextStation);
                    }
                    if (item.Name.LocalName == "Curve")
                    {
                        elementFindFlag = true;
                        cnt += 1;
                    }
                    else
                    {
                        elementFindFlag = false;
                    }

                }
                // AlignmentEnd is appended once per XElement in coordGeom, so with end 180 the
                // example gives normalToSuper 180, 180.
                normalToSuper.Add(AlignmentEnd);
            }
        }

        // 測点ごとの勾配の統合
        var merged = new Dictionary<double, double[]>();
        // preItemMove and preSlopeList hold the previous slope point, starting at station 0 with
        // slopes 0.
        double preItemMove = 0;
        double[] preSlopeList = new double[2];
        // A rounded copy of every node, kept because nodes itself is consumed below.
        var nodesRounded = new List<double>(nodes.Select(num => Math.Round(num, 3)));
        foreach (var item in slopeList)
        {
            if (item is XElement)
            {
                foreach (var featureElement in (item as XElement).Elements())
                {
                    // 距離以外に値2値ある場合
                    // [distance, slopeA, slopeB]
                    var match = Regex.Matches(featureElement.LastAttribute.Value, @"-?\d+(\.\d+)?");
                    var numbers = new List<double>();
                    foreach (Match m in match)
                    {
                        if (double.TryParse(m.Value, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out var num))
                        {
                            numbers.Add(num);
                        }
                    }
                    if (numbers.Count < 3)
                    {
                        numbers.Add(numbers[1]);
                    }

                    var distance = numbers[0];
                    var slopes = new double[] { numbers[1], numbers[2] };

                    // 区間内に線形の節点が入る場合があるので、按分して反映
                    while ((nodes.Count > 0 && Math.Round(nodes[0], 3) <= Math.Round(preItemMove, 3)))
                    {
                        nodes.RemoveAt(0);
                    }

                    // Each node strictly between the previous and the current slope point gets
                    // linearly interpolated slopes, but only when the geometry holds two or more
                    // Curves; otherwise the node is just discarded.
                    while ((nodes.Count > 0 && Math.Round(preItemMove, 3) < Math.Round(nodes[0], 3) && Math.Round(nodes[0], 3) < Math.Round(distance, 3)))
                    {
                        if (Math.Round(preItemMove, 3) != Math.Round(nodes[0], 3) && cnt >= 2)
                        {
                            double toNodeStation = 0;
                            double FromNodeStation = 0;
                            double[] merge = new double[2];
                            toNodeStation = nodes[0] - preItemMove;
                            FromNodeStation = distance - nodes[0];
                            // Weights are the distances to the opposite end: previous point 90
                            // with slope 2, current 110 with slope 6 and node 95 give (15×2 +
                            // 5×6)/20 = 3.
                            merge[0] = (FromNodeStation * preSlopeList[0] + toNodeStation * slopes[0]) / (toNodeStation + FromNodeStation);
                            merge[1] = (FromNodeStation * preSlopeList[1] + toNodeStation * slopes[1]) / (toNodeStation + FromNodeStation);
                            merged.Add(nodes[0], merge);
                            // The node is added twice, 0.000000001 apart, with the same slopes;
                            // Add throws if either key is already present.
                            merged.Add(nodes[0] + 0.000000001, merge);
                        }
                        nodes.RemoveAt(0);
                    }

                    preItemMove = distance;
                    preSlopeList = slopes;
                    // A repeated distance keeps the slopes stored first.
                    if (!merged.ContainsKey(distance))
                    {
                        merged.Add(distance, slopes);
                    }
                }
            }
        }

        int startGrp = 1;
        int localCnt = 1;
        // Rows follow merged's enumeration order and are not sorted afterwards.
        foreach (var item in merged)
        {
            // The left slope is written as given and the right slope negated, so slopes 2 and -3
            // become 2% and 3%. The description carries a counter that restarts at geometry nodes.
            items.Add(new SuperElevationItem
            {
                Desc = "手動測点(" + localCnt.ToString() + ")",
                Station = convertToStaStringF2(item.Key),
                Grp = startGrp.ToString(),
                LeftOutsideSlode = item.Value[0],
                RightOutsideSlode = -item.Value[1],
            });
            // Only the first pending normalToSuper entry is compared, at three decimals; a match
            // moves later rows into the next group and consumes that entry.
            if (normalToSuper.Count != 0 && Math.Round(normalToSuper[0], 3) == Math.Round(item.Key, 3))
            {
                startGrp += 1;
                normalToSuper.RemoveAt(0);
            }

            // The counter resets to 1 after a row at a geometry node unless it is already 1, and
            // otherwise increments. Rows at 90, 100 and 110 with a node at 100 are numbered 1, 2,
            // then 1.
            if (nodesRounded.Contains(Math.Round(item.Key, 3)) && localCnt != 1)
            {
                localCnt = 1;
            }
            else
            {
                localCnt += 1;
            }
        }


        // 終点の処理（最後のスーパーエレ終了後の通常クラウン先頭）
        items.Add(new SuperElevationItem
        {
            Grp = "",
            Desc = "End Alignment",
            Station = convertToStaStringF2(AlignmentEnd),
            LeftOutsideSlode = -NormalCrown,
            RightOutsideSlode = -NormalCrown
        });

        // Begin and End Alignment rows are always present, so this needs at least one slope row.
        if (items.Count > 2)
        {
            //csv作成
            var tempCsvPath = Path.Combine(Path.GetTempPath(), "landxmltemp.csv");
            // Registering the code-page provider makes shift_jis available to Encoding.GetEncoding
            // on .NET Core and later, where it is not built in; the file is written in that
            // encoding so the Japanese descriptions can be encoded.
            Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);
            using (var writer = new StreamWriter(tempCsvPath, false, Encoding.GetEncoding("shift_jis")))
            {
                writer.WriteLine(
                    "Superelevation Region,Station,Description,Smoothing Curve Length,Left Outside Shoulder,Left Outside Lane,Left Inside Lane,Left Inside Shoulder,Right Outside Shoulder,Right Outside Lane,Right Inside Lane,Right Inside Shoulder");

                foreach (var item in items)
                    writer.WriteLine(string.Format(CultureInfo.InvariantCulture,
                        "{0},{1},{2},0,{3:F6}%,{3:F6}%,0.00%,0.00%,{4:F6}%,{4:F6}%,0.00%,0.00%",
                        item.Grp,
                        item.Station,
                        item.Desc,
                        item.LeftOutsideSlode,
                        item.RightOutsideSlode
                    ));
            }

            // Same import as the first Build, from the same temp file name.
            using var alignment = provider.Transaction.GetObject(alignmentId, OpenMode.ForWrite) as Alignment;
            SuperelevationCurveCollection.ImportSuperelevationDataFromFile(tempCsvPath, alignmentId, true);
        }
    }


    /// <summary>
    /// Returns the value of every non-empty sta property under FlatSta features inside
    /// Superelevation descendants of the first alignment element, comma-joined in document order,
    /// or an empty string when there are none.
    /// </summary>
    public string CollectFlatStaValues(List<object> alignment, XmlNamespaceManager namespaceManager)
    {
        // CSV用の値リスト
        var allValues = new List<string>();

        // alignment から Feature[@name='FlatSta'] を検索
        var features = ((alignment.First() as XElement)
                        ?? throw new InvalidOperationException())
            .XPathEvaluate(".//prefix:Superelevation/prefix:Feature[@name='FlatSta']", namespaceManager) as IEnumerable<object>
                       ?? [];

        // A query result that is not a sequence was already replaced by an empty collection, and
        // non-element results are skipped here.
        foreach (var featureObj in features.ToList())
        {
            var featureElement = featureObj as XElement;
            if (featureElement == null) continue;

            // Feature 配下の Property[@label='sta'] を検索
            var properties = featureElement.XPathEvaluate("./prefix:Property[@label='sta']", namespaceManager) as
                IEnumerable<object> ?? [];

            foreach (var propertyObj in properties.ToList())
            {
                var propertyElement = propertyObj as XElement;
                if (propertyElement == null) continue;

                // value 属性から値取得
                var valueAttr = propertyElement.Attribute("value")?.Value;

                // Values are copied as written, without parsing or trimming.
                if (!string.IsNullOrEmpty(valueAttr))
                    allValues.Add(valueAttr);
            }
        }

        // CSVに出力（カンマ区切り）
        return string.Join(",", allValues);
    }
}
