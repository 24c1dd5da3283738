/*
 * Report rows of AlignmentCalc are checked against a hand-made Drawing.xml opened through the
 * AcadHost runner. xUnit builds a new instance per test, so each test gets a freshly opened
 * document and its own transaction; Dispose ends that transaction without a commit. Some rows come
 * from public row constructors (IntersectPoint, Elevation, Superelevation). Others come from
 * non-public static builders of the command classes, invoked by name through Call. Alignments and
 * point groups are picked by name, and values are compared exactly or after rounding.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using AcadHost;
using ClosedXML.Excel;
using AlignmentCalc;
using AlignmentCalc._Commands;
using AlignmentCalc._Utils;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using Xunit;
using Elevation = AlignmentCalc.Elevation;
using Superelevation = AlignmentCalc.Superelevation;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace AlignmentCalc.Tests
{
    /// <summary>
    /// The rows each report command builds below its pick window and save dialog (WPF, which does
    /// not run here), on the hand-made drawing Drawing.xml opened as a fresh document per test.
    /// </summary>
    public class ReportTests : IDisposable
    {
        /// <summary>
        /// Every GetObject in a test goes through this one transaction, and nothing in it is ever
        /// committed.
        /// </summary>
        private readonly Transaction ts;
        private readonly CivilDocument civDoc;

        public ReportTests()
        {
            // CodeBase is a URI, and LocalPath turns it into a file path, so Drawing.xml is read
            // from beside the test assembly.
            Host.Open(Path.Combine(Path.GetDirectoryName(new Uri(typeof(ReportTests).Assembly.CodeBase).LocalPath), "Drawing.xml"));
            ts = Host.Document.Database.TransactionManager.StartTransaction();
            // This is read after Open, so it refers to the drawing just opened.
            civDoc = CivilApplication.ActiveDocument;
        }

        public void Dispose() => ts.Dispose();

        /// <summary>
        /// Single throws unless exactly one alignment has the name.
        /// </summary>
        private Alignment Align(string name) => civDoc.GetAlignmentIds().Cast<ObjectId>()
            .Select(id => (Alignment)ts.GetObject(id, OpenMode.ForRead)).Single(a => a.Name == name);

        /// <summary>
        /// Only non-public static methods are searched, and exceptions reach the test wrapped in
        /// TargetInvocationException.
        /// </summary>
        private static T Call<T>(Type type, string method, params object[] args) =>
            (T)type.GetMethod(method, BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, args);

        [Fact]
        public void IPReportGivesLegsDirectionsAndDeflection()
        {
            var rows = IPRows(Align("IP"));
            Assert.Equal(new[] { "BP", "IP-1", "EP" }, rows.Select(r => r.name));
            Assert.Equal((0.0, 100.0, 100.0, 90.0), (rows[1].pointX, rows[1].pointY, rows[1].length.Value, rows[1].direction.Value));
            // The direction turns from 90 to 0 at IP-1, and that deflection of 90 is reported on
            // the EP row.
            Assert.Equal((100.0, 0.0, 90.0), (rows[2].length.Value, rows[2].direction.Value, rows[2].delta.Value));
        }

        [Fact]
        public void IPDeflectionWrapsAt360()
        {
            var rows = IPRows(Align("Wrap"));
            Assert.Equal(new[] { 350.0, 10 }, rows.Skip(1).Select(r => Math.Round(r.direction.Value, 3)));
            // 10 - 350 = -340, which becomes 20 once wrapped by 360.
            Assert.Equal(20, rows[2].delta.Value, 3);
        }

        // As the AeccJpIPReport command builds its rows.
        private static List<IntersectPoint> IPRows(Alignment align)
        {
            var rows = new List<IntersectPoint>();
            foreach (var (station, index) in align.GetStationList_PIPoint().Select((s, i) => (s, i)))
                rows.Add(index == 0 ? new IntersectPoint(station, index) : new IntersectPoint(station, index, rows[index - 1]));
            return rows;
        }

        [Fact]
        public void ElevationReportGivesDesignTangentOffsetAndCurveLength()
        {
            var prof = (Profile)ts.GetObject(Align("IP").GetProfileIds()[0], OpenMode.ForRead);
            var align = (Alignment)ts.GetObject(prof.AlignmentId, OpenMode.ForRead);
            var row = new Elevation(prof, 100, align.StationIndexIncrement, align.StationEquations);
            Assert.Equal(("1+00.000000", 11.85, 12.0, -0.15, (double?)40),
                (row.station, row.elevationCircular, row.elevationTangent, row.elevationDelta, row.curveLength));
            // Here the increment is passed as 100 directly rather than read from the alignment.
            Assert.Null(new Elevation(prof, 120, 100, align.StationEquations).curveLength);
        }

        [Fact]
        public void SuperelevationReportInterpolatesBetweenCriticalStations()
        {
            var align = Align("IP");
            var rows = new[] { 90.0, 120, 150 }.Select(s => new Superelevation(align, s, 100, align.StationEquations)).ToList();
            Assert.Equal(new[] { -2.0, 1, 4 }, rows.Select(r => r.superelevationLeft));
            // Left runs linearly from -2 at 90 to 4 at 150, 6 over 60 stations, so 120 gives 1.
            // Right stays at -2.
            Assert.Equal(new[] { -2.0, -2, -2 }, rows.Select(r => r.superelevationRight));
        }

        [Fact]
        public void WideningReportGivesRegionOffsetBeyondNominal()
        {
            var one = Call<List<AlignmentCalc.Widening>>(typeof(_Commands.Widening), "GetWideningColFromAlignOffset", "Right", new AlignOffset(Align("Right 1"), 4.25));
            // 0.75 is the offset beyond the nominal 4.25 at accumulated stations 20 and 60.
            Assert.Equal(new[] { (20.0, 0.75), (60.0, 0.75) }, one.Select(w => (w.accumStation, w.wideningValue)));
            var three = Call<List<AlignmentCalc.Widening>>(typeof(_Commands.Widening), "GetWideningColFromAlignOffset", "Right", new AlignOffset(Align("Right 3"), 4.5));
            Assert.Equal(new[] { 0.0, 0, 1, 1, 0, 0 }, three.Select(w => w.wideningValue));
        }

        [Fact]
        public void WidthStakeReportTakesOneLineDescriptionAndStationOffset()
        {
            var align = Align("IP");
            // The point group is matched by part of its name, and Single requires exactly one
            // match.
            var pg = civDoc.PointGroups.Cast<ObjectId>().Select(id => (PointGroup)ts.GetObject(id, OpenMode.ForRead)).Single(g => g.Name.Contains("WidthStakePnts"));
            var rows = Call<List<WidthStakePoint>>(typeof(WidthStake), "GetWidthStakePointCol", civDoc, ts, align, pg);
            Assert.Equal(new[] { "W2", "W1" }, rows.Select(r => r.name));
            Assert.Equal(("close", "線形名=IP 接合 close"), (rows[0].closureType, rows[0].description));
            Assert.Equal((50.0, -3.0, "0+50.000000", 10.9), (rows[0].accumStation, rows[0].offset, rows[0].station, rows[0].elevation.Value));
            // W1 has no elevation, so its nullable elevation is null.
            Assert.Equal((3.5, (double?)null), (rows[1].offset, rows[1].elevation));
        }

        [Fact]
        public void PrimaryReportNamesSpiralAndCurvePoints()
        {
            var align = Align("Spiral");
            // Entities are put in station order before SubdivideEntities splits them into the
            // pieces that EnumerateMainPoints names.
            var entities = align.Entities.Cast<AlignmentCurve>().OrderBy(e => e.StartStation);
            var pieces = Call<List<object>>(typeof(Primary), "SubdivideEntities", entities);
            var rows = Call<List<MainPoint>>(typeof(Primary), "EnumerateMainPoints", pieces, 100.0, align.StationEquations);
            Assert.Equal(new[] { "BP", "KA1-1", "BC1", "KE1-2", "EP" }, rows.Select(r => r.name));
            Assert.Equal(new double?[] { 100, 30, 36, 30, null }, rows.Select(r => r.length));
            // The spiral's A of 60 matches R × L: 120 × 30 = 3600 = 60².
            Assert.Equal((null, 120.0, 60.0), (rows[1].radiusIn, rows[1].radiusOut.Value, rows[1].aValue.Value));
            Assert.Equal((120.0, 120.0, "1+30.000000"), (rows[2].radiusIn.Value, rows[2].radiusOut.Value, rows[2].station));
            // The clothoid's end: x = L - L^5/40A^4 + ..., y = L^3/6A^2 - L^7/336A^6 + ... (X is north).
            Assert.Equal(1.248606, rows[2].pointX, 6);
            // With L 30 and A 60, y ≈ 1.25 - 0.0014 = 1.2486 and x ≈ 30 - 0.0469 = 29.9531, and
            // that x is added to the 100 of tangent before the spiral.
            Assert.Equal(129.953159, rows[2].pointY, 6);
        }

        [Fact]
        public void IntermediateReportListsEvery20AndMainPointsWithEquations()
        {
            var rows = Call<List<MidPoint>>(typeof(Intermediate), "GetMidPointColFromRawData", civDoc, ts, Align("Equation"));
            var text = rows.ToDictionary(r => r.accumStation, r => r.station);
            Assert.Equal(new double[] { 0, 20, 40, 60, 80, 100, 120, 140, 150, 157, 177, 197, 217, 237, 250, 270, 290, 300 }, text.Keys);
            Assert.Equal("1+40.000000", text[140]);
            // From the equation at 150, shown as 10+13, the points fall on multiples of 20 of the
            // shown station. The next one is 157 (10+20), 7 further along.
            Assert.Equal("10+13.000000", text[150]);
            Assert.Equal("10+20.000000", text[157]);
            // From 250, shown as 11+00, counting restarts, so 270 shows 11+20.
            Assert.Equal("#11+00.000000", text[250]);
            Assert.Equal("11+20.000000", text[270]);
            // The 7 between 150 and 157 is both the length and the chord, and pointY follows the
            // accumulated station.
            Assert.Equal((7.0, 7.0, 157.0), (rows.Single(r => r.accumStation == 157).length.Value, rows.Single(r => r.accumStation == 157).chordLength.Value, rows.Single(r => r.accumStation == 157).pointY));
            // No row of this alignment carries an elevation.
            Assert.All(rows, r => Assert.Null(r.elevation));
        }

        [Fact]
        public void IntermediateReportTakesProfileElevations()
        {
            var rows = Call<List<MidPoint>>(typeof(Intermediate), "GetMidPointColFromRawData", civDoc, ts, Align("IP"));
            Assert.Equal((0.0, 10.0), (rows[0].accumStation, rows[0].elevation.Value));
            // 10 to 10.4 over 20 is a grade of 2 %.
            Assert.Equal((20.0, 10.4, 20.0), (rows[1].accumStation, rows[1].elevation.Value, rows[1].chordLength.Value));
        }

        /// <summary>
        /// The workbook lays each row's fields out as columns from A4, and the CSV copy writes each
        /// used row up to its last used cell (SaveToCsvSuccess's line builder; the method itself ends
        /// in a WPF message box).
        /// </summary>
        [Fact]
        public void SavedRowsBecomeWorkbookColumnsAndShortCsvLines()
        {
            using var wb = new XLWorkbook();
            var ws = wb.AddWorksheet("Sheet1");
            ws.Cell("A4").InsertData(new List<AlignmentCalc.Widening> { new("Right", 20, 0.75) });
            // The row-to-line function is the non-public instance method of one of IO's nested
            // types whose name contains SaveToCsvSuccess and whose first parameter is an IXLRow.
            // Single fails the test unless exactly one such method exists.
            var csvLine = typeof(IO).GetNestedTypes(BindingFlags.NonPublic)
                .SelectMany(t => t.GetMethods(BindingFlags.NonPublic | BindingFlags.Instance).Select(m => (t, m)))
                .Single(x => x.m.Name.Contains("SaveToCsvSuccess") && x.m.GetParameters()[0].ParameterType == typeof(IXLRow));
            // The method is invoked on the instance held in that nested type's static <>9 field.
            var closure = csvLine.t.GetField("<>9", BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Static).GetValue(null);
            // InsertData put the Widening's four fields into A4:D4, and the line joins them with
            // commas.
            Assert.Equal("Right,20,0.75,0", csvLine.m.Invoke(closure, new object[] { ws.Row(4) }));
        }

        [Fact]
        public void IntermediateReportFromImportedPointsReadsPackedDegreesMinutes()
        {
            var rows = Call<List<MidPoint>>(typeof(Intermediate), "GetMidPointColFromImportedData", civDoc, ts, Align("IP"));
            Assert.Equal(new[] { "BP", "" }, rows.Select(r => r.mainPointName));
            // 1.25 is one degree and fifteen minutes as decimal degrees.
            Assert.Equal((1.25, 60.0), (Math.Round(rows[0].direction, 9), Math.Round(rows[1].direction, 9)));
            Assert.Equal((20.0, 20.0, 90.0), (rows[1].length.Value, rows[1].chordLength.Value, rows[1].chordDirection.Value));
        }
    }
}
