/*
 * Integration tests for the AeccJpLandXMLIn command inside the in-process host. Each Import call
 * opens a new drawing, runs the command on a data file and returns the captured console output. A
 * CommandWillStart hook fills the drawing from road-drawing.xml at the moment the host's own
 * -AECCLANDXMLIN starts. When a pick action is given, a Windows Forms timer finds the
 * DataSelectForm and answers it. Tests then inspect the resulting database objects, the shared
 * Stack.Instance lists and the extracted newlandxml.xml in the temp folder.
 */
using System;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using System.Xml.Linq;
using AcadHost;
using Autodesk.Aec.PropertyData.DatabaseServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.Settings;
using Autodesk.Gis.Map;
using LandXmlInEx;
using LandXmlInEx.Builder;
using LandXmlInEx.GeneralImport;
using LandXmlInEx.Import;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace LandXmlInEx.Tests
{
    public class LandXmlInExTests
    {
        /// <summary>
        /// Input XML files are read from a Data folder beside the test binaries.
        /// </summary>
        private static readonly string Data = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data");

        /// <summary>Opens an empty drawing that gets L1, L2 and L3 when the host's import starts, and runs the command
        /// on the file; returns the printed output.</summary>
        private static string Import(string file, Action<DataSelectForm> pick = null)
        {
            // The handler matches only the exact upper-case global name -AECCLANDXMLIN, and it
            // writes into whatever Db is current when that command starts.
            Host.Open().CommandWillStart += (s, e) =>
            {
                if (e.GlobalCommandName == "-AECCLANDXMLIN") DrawingXml.Read(Db, XDocument.Load(Path.Combine(Data, "road-drawing.xml")));
            };
            Host.Load(typeof(LandXmlImporter).Assembly);
            // The timer ticks every 50 ms on the UI thread, so it keeps firing while the dialog's
            // message loop runs. It stops itself before calling pick, so pick runs exactly once.
            var timer = new Timer { Interval = 50 };
            timer.Tick += (s, e) =>
            {
                var form = Application.OpenForms.OfType<DataSelectForm>().FirstOrDefault();
                if (form == null) return;
                timer.Stop();
                pick(form);
            };
            // Without a pick action the timer is never started, so the null pick is never called.
            if (pick != null) timer.Start();
            var old = Console.Out;
            var sw = new StringWriter();
            Console.SetOut(sw);
            // The finally block restores the console and disposes the timer even if the command
            // throws or the dialog never appeared.
            try { Host.Run(new[] { "AeccJpLandXMLIn", Path.Combine(Data, file) }); } finally { Console.SetOut(old); timer.Dispose(); }
            return sw.ToString();
        }

        /// <summary>
        /// Db is re-read on every use, so after another Import it refers to the newly opened
        /// drawing.
        /// </summary>
        private static Database Db => Host.Document.Database;
        private static T[] All<T>() => Db.Objects.OfType<T>().ToArray();
        /// <summary>
        /// Single throws when no alignment or more than one alignment has the name, so lookups also
        /// check that names are unique.
        /// </summary>
        private static Alignment Align(string name) => All<Alignment>().Single(a => a.Name == name);

        [Fact]
        public void Import_SetsDrawingSettingsAlignmentDataAndSuperelevation()
        {
            var output = Import("road.xml");
            Assert.DoesNotContain("Exception", output);
            // The output must echo the delegated -AeccLandXMLIn call with the data file's full
            // path in quotes.
            Assert.Contains("Command: .-AeccLandXMLIn \"" + Path.Combine(Data, "road.xml") + "\"", output);

            var s = CivilApplication.ActiveDocument.Settings.DrawingSettings;
            // The tuple compares the area, distance, volume, pressure and direction settings in
            // one assertion.
            Assert.Equal((AreaUnitType.SquareMeter, LinearUnitType.Meter, VolumeUnitType.CubicMeter, PressureUnitType.HPA, AngleFormatType.Decimal),
                (s.AreaUnit, s.DistanceUnit, s.VolumeUnit, s.PressureUnit, s.DirectionFormat));
            Assert.Equal("JGD2011-09", s.UnitZoneSettings.CoordinateSystemCode);
            Assert.Equal(("山田", "試験建設", true), (s.LandXMLCreator, s.LandXMLCompany, s.LandXMLWriteIdentificationElements));
            Assert.Equal("TestCAD", new DatabaseSummaryInfoBuilder(Db.SummaryInfo).CustomPropertyTable["Application.name"]);

            var l1 = Align("L1");
            // Description entries are "key = value" lines joined with CRLF.
            Assert.Contains("プロジェクト名 = 試験道路\r\n事業段階 = 詳細設計\r\n適用基準 = 道路構造令\r\n鉛直原子 = T.P.", l1.Description);
            Assert.Contains("規格・等級 = 第3種第2級\r\n設計交通量 = 4000", l1.Description);
            Assert.Equal((0.0, 60.0), (l1.DesignSpeeds[0].Station, l1.DesignSpeeds[0].Value));
            Assert.Equal("", Align("L2").Description);

            // Begin/end alignment, end normal crown, level crown, full super, level crown, begin normal crown;
            // the reverse crowns on the straight runoff are filtered out.
            var stations = l1.SuperelevationCurves.SelectMany(c => c.CriticalStations).ToList();
            Assert.Equal(new double[] { 0, 25, 30, 40, 80, 90, 95, 120 }, stations.Select(c => c.Station));
            var full = stations.Single(c => c.Station == 40);
            Assert.Equal(SuperelevationCriticalStationType.BeginFullSuper, full.StationType);
            // At full super the left and right outer lanes take equal slopes of opposite sign.
            Assert.Equal((0.06, -0.06), (full.GetSlope(SuperelevationCrossSegmentType.LeftOutLane), full.GetSlope(SuperelevationCrossSegmentType.RightOutLane)));
        }

        [Fact]
        public void Import_MakesWideningOffsetAlignment()
        {
            Import("road.xml");
            var offset = Align("Offset_Alignment-中央");
            Assert.Equal(Align("L1").ObjectId, offset.OffsetAlignmentInfo.ParentAlignmentId);
            Assert.Equal("拡幅タイプ=1", offset.Description);
            var regions = offset.OffsetAlignmentInfo.Regions;
            // EndStation is rounded to 6 decimals because it is compared to whole stations 20, 60
            // and 120.
            Assert.Equal(new[] { (0.0, 20.0), (20.0, 60.0), (60.0, 120.0) }, regions.Select(r => (r.StartStation, Math.Round(r.EndStation, 6))));
            var widened = regions[1];
            // Only the middle region, stations 20 to 60, carries the 0.5 m offset, with linear 10
            // m transitions in and out.
            Assert.Equal(0.5, widened.Offset, 6);
            Assert.Equal((10.0, 10.0, TransitionType.Linear, TransitionType.Linear),
                (widened.EntryTransition.TransitionDescription.Length, widened.ExitTransition.TransitionDescription.Length, widened.EntryTransition.TransitionType, widened.ExitTransition.TransitionType));
            Assert.Equal(10.0, regions[0].ExitTransition.TransitionDescription.EndStation);

            // Exactly one property set must be owned by the offset alignment, and it must hold the
            // widening type value "1".
            var set = All<PropertySet>().Single(p => p.Owner == offset.ObjectId);
            Assert.Equal("LandXMLの属性 [Widening]", set.PropertySetDefinitionName);
            Assert.Equal("1", set.Values.Single(v => v.Name == "[Alignment::WideningType]").Value);
        }

        [Fact]
        public void Import_BuildsSiteStationPointsAndCrossSections()
        {
            Import("road.xml");
            var site = All<Site>().Single();
            Assert.Equal(("CS1", "事業段階 = 詳細設計\r\n参照縦断線形 = "), (site.Name, site.Description));

            // One point and one group per station; the group takes that point by number.
            var points = All<CogoPoint>();
            foreach (var sta in new[] { 20, 60 })
            {
                var point = points.Single(p => p.PointName == $"sta{sta}_cl");
                // The point group is named by its station with six decimals; its IncludeNumbers is
                // just that point's number, as a string.
                var group = All<PointGroup>().Single(g => g.Name == $"{sta}.000000");
                Assert.Equal(point.PointNumber.ToString(), group.IncludeNumbers);
            }
            Assert.Equal(2, All<PointGroup>().Length);
            var l = points.Single(p => p.PointName == "CS1_60.000000_道路面_計画_L");
            // The plan distance from station 60 on L1 is measured with the point's Z set to 0, so
            // only the 4.0 m offset counts; the elevation is compared separately.
            Assert.Equal((10.88, 4.0), (l.Elevation, Math.Round(new Point3d(l.Easting, l.Northing, 0).DistanceTo(Align("L1").GetPointAtDist(60)), 6)));
            // Eight points in total: the two station points plus the section points.
            Assert.Equal(8, points.Length);

            // Each section's 3D polyline holds that section's points only, with its object data.
            var table = HostMapApplicationServices.Application.ActiveProject.ODTables.Single();
            foreach (var layer in new[] { "CS1_地盤_現況", "CS1_道路面_計画" })
            {
                var lines = All<Polyline3d>().Where(p => p.Layer == layer).ToArray();
                Assert.Equal(2, lines.Length);
                Assert.All(lines, p => Assert.Equal(3, p.Vertices.Count));
                // Each polyline's first object data record gives field 0 as the section name and
                // field 1 as the station.
                var stas = lines.Select(p => table.GetObjectTableRecords(0, p.ObjectId, Autodesk.Gis.Map.Constants.OpenMode.OpenForRead, true)[0])
                    .Select(r => (r[0].StrValue, r[1].DoubleValue));
                Assert.Equal(new[] { ("CS1", 20.0), ("CS1", 60.0) }, stas);
            }
            // Of the two road-surface polylines, the one whose first vertex is above 10 must start
            // exactly at 10.88.
            Assert.Equal(10.88, All<Polyline3d>().Single(p => p.Layer == "CS1_道路面_計画" && p.Vertices[0].Position.Z > 10).Vertices[0].Position.Z);

            var samples = All<SampleLine>();
            Assert.Equal(new[] { ("No.1", 20.0), ("No.2", 60.0) }, samples.Select(x => (x.Name, Math.Round(x.Station, 6))));
        }

        [Fact]
        public void Import_SectionAtNegativeStation()
        {
            Assert.DoesNotContain("Exception", Import("negative.xml"));
            var line = All<Polyline3d>().Single(p => p.Layer == "CS3_地盤_現況");
            // X and Y are rounded to 9 decimals to absorb floating error, while Z is compared
            // exactly.
            Assert.Equal(new[] { new Point3d(195, 5, 1), new Point3d(205, 5, 1) }, line.Vertices.Select(v => new Point3d(Math.Round(v.Position.X, 9), Math.Round(v.Position.Y, 9), v.Position.Z)));
        }

        [Fact]
        public void Import_DesignSectionPointsAndEndCrown()
        {
            Assert.DoesNotContain("Exception", Import("design.xml"));
            // The alignment ends on a clockwise curve: its end row keeps the normal crown.
            var end = Align("L4").SuperelevationCurves.SelectMany(c => c.CriticalStations).Single(c => c.Station == 50);
            Assert.Equal((-0.02, -0.02), (end.GetSlope(SuperelevationCrossSegmentType.LeftOutLane), end.GetSlope(SuperelevationCrossSegmentType.RightOutLane)));

            // The helper picks CS4 points at station 10 by the name suffix.
            CogoPoint Point(string name) => All<CogoPoint>().Single(p => p.PointName == "CS4_10.000000_" + name);
            // Profile-relative heights: the point keeps the profile elevation 100 too.
            Assert.Equal(99.94, Point("道路面_計画_L").Elevation, 9);
            // Slope-distance: a 50 % rise 2 m to the left, a 50 % fall 2 m to the right, each listed on its side.
            var left = Point("法面_計画_L");
            var right = Point("法面_計画_R");
            Assert.Equal((298.0, 10.0, 1.0), (Math.Round(left.Easting, 9), Math.Round(left.Northing, 9), left.Elevation));
            Assert.Equal((302.0, 10.0, -1.0), (Math.Round(right.Easting, 9), Math.Round(right.Northing, 9), right.Elevation));
            // Stack.Instance also records the plan positions of the left and right slope points;
            // the check uses a 1e-9 tolerance.
            Assert.Contains(Stack.Instance.LeftPnt, p => Math.Abs(p.X - 298) < 1e-9 && Math.Abs(p.Y - 10) < 1e-9);
            Assert.Contains(Stack.Instance.RightPnt, p => Math.Abs(p.X - 302) < 1e-9 && Math.Abs(p.Y - 10) < 1e-9);
        }

        [Fact]
        public void Import_WideningAtTheEndsOnBothSidesAndSecondRun()
        {
            Assert.DoesNotContain("Exception", Import("widening.xml"));
            // The width comes from the road surface (3.5 m), not from the classification (3.25 m),
            // though another surface follows it.
            var left = Align("Offset_Alignment-左");
            Assert.Equal(-3.5, left.OffsetAlignmentInfo.NominalOffset);
            // The widening ends at the alignment's end: its entry takes the in length (10 to 25).
            var regions = left.OffsetAlignmentInfo.Regions;
            Assert.Equal((15.0, 10.0), (regions[1].EntryTransition.TransitionDescription.Length, regions[0].ExitTransition.TransitionDescription.EndStation));

            // A second run in the same drawing reuses the widening style and names its site apart.
            Importer.Import(Path.Combine(Data, "widening.xml"));
            Assert.Equal(new[] { "CS2", "CS2(1)" }, All<Site>().Select(s => s.Name));
            // Four offset alignments means the second run added as many as the first.
            Assert.Equal(4, All<Alignment>().Count(a => a.IsOffsetAlignment));

            // A widening from the alignment's start leaves with its out length (20 to 30).
            Import("widening-start.xml");
            Assert.Equal(10.0, Align("Offset_Alignment-中央").OffsetAlignmentInfo.Regions[0].ExitTransition.TransitionDescription.Length);
        }

        [Fact]
        public void Import_CommaDecimalCultureReadsTheFileAlike()
        {
            var culture = System.Globalization.CultureInfo.CurrentCulture;
            // de-DE writes decimals with a comma. The expected values are the same as in the
            // road.xml tests, so number parsing must not depend on the current culture.
            System.Globalization.CultureInfo.CurrentCulture = new System.Globalization.CultureInfo("de-DE");
            try { Assert.DoesNotContain("Exception", Import("road.xml")); }
            finally { System.Globalization.CultureInfo.CurrentCulture = culture; }
            var stations = Align("L1").SuperelevationCurves.SelectMany(c => c.CriticalStations).ToList();
            Assert.Equal(new double[] { 0, 25, 30, 40, 80, 90, 95, 120 }, stations.Select(c => c.Station));
            Assert.Equal((SuperelevationCriticalStationType.BeginFullSuper, 0.06), (stations[3].StationType, stations[3].GetSlope(SuperelevationCrossSegmentType.LeftOutLane)));
            var widened = Align("Offset_Alignment-中央").OffsetAlignmentInfo.Regions[1];
            Assert.Equal((20.0, 60.0, 0.5), (widened.StartStation, Math.Round(widened.EndStation, 6), Math.Round(widened.Offset, 6)));
            Assert.Contains(All<Polyline3d>(), p => p.Layer == "CS1_道路面_計画" && p.Vertices[0].Position.Z == 10.88);
            Assert.Contains(All<Polyline3d>(), p => p.Layer == "CS1_地盤_現況" && p.Vertices[0].Position.Z == 9.5);
            // The value is written as 2 in the description, with no decimal separator.
            Assert.Contains("直線部横断勾配 = 2\r\n", Align("L1").Description);
        }

        [Fact]
        public void Extract_KeepsOnlyTheChosenAlignment()
        {
            // The pick selects L2 and confirms, so the extract written to newlandxml.xml in the
            // temp folder holds only L2.
            Import("two.xml", form =>
            {
                ((ListBox)form.Controls.Find("lineListBox", true)[0]).SelectedItem = "L2";
                ((Button)form.Controls.Find("okButton", true)[0]).PerformClick();
            });
            var extract = XDocument.Load(Path.Combine(Path.GetTempPath(), "newlandxml.xml"));
            XNamespace ns = "http://www.landxml.org/schema/LandXML-1.2";
            Assert.Equal(new[] { "L2" }, extract.Descendants(ns + "Alignment").Select(a => (string)a.Attribute("name")));
            // The root's date and time attributes must match the patterns yyyy-MM-dd and HH:mm:ss.
            Assert.Matches(new Regex(@"^\d{4}-\d{2}-\d{2}$"), (string)extract.Root.Attribute("date"));
            Assert.Matches(new Regex(@"^\d{2}:\d{2}:\d{2}$"), (string)extract.Root.Attribute("time"));
            Assert.Equal(40.0, Align("L2").DesignSpeeds[0].Value);
            // L1 still exists from road-drawing.xml but gets no design speed, because only L2 was
            // imported.
            Assert.Equal(0, Align("L1").DesignSpeeds.Count);
        }

        [Fact]
        public void Extract_CommaDecimalCultureKeepsXmlNumbers()
        {
            var culture = System.Globalization.CultureInfo.CurrentCulture;
            System.Globalization.CultureInfo.CurrentCulture = new System.Globalization.CultureInfo("de-DE");
            try
            {
                // X is 2.25, the second string, which is parsed with its point under the comma
                // culture.
                Assert.Equal(2.25, new Models.PI(new[] { "1.5", "2.25" }, "P").X);
                Import("two.xml", form =>
                {
                    ((ListBox)form.Controls.Find("lineListBox", true)[0]).SelectedItem = "L2";
                    ((Button)form.Controls.Find("okButton", true)[0]).PerformClick();
                });
            }
            finally { System.Globalization.CultureInfo.CurrentCulture = culture; }
            XNamespace ns = "http://www.landxml.org/schema/LandXML-1.2";
            var l2 = XDocument.Load(Path.Combine(Path.GetTempPath(), "newlandxml.xml")).Descendants(ns + "Alignment").Single();
            // staStart and length must be written with a point, and 0 without decimals.
            Assert.Equal(("0", "50.5"), ((string)l2.Attribute("staStart"), (string)l2.Attribute("length")));
        }

        [Fact]
        public void Extract_CancelEndsTheCommand()
        {
            // Cancel stops the command before -AeccLandXMLIn starts, so nothing is echoed. The
            // CommandWillStart hook never fires, and the drawing keeps no alignments.
            var output = Import("two.xml", form => ((Button)form.Controls.Find("cancelButton", true)[0]).PerformClick());
            Assert.DoesNotContain("AeccLandXMLIn", output);
            Assert.Empty(All<Alignment>());
        }

        [Fact]
        public void CgPoint_RepeatedStationSharesOneGroup()
        {
            // The drawing is opened directly, without running any command.
            // Stack.Instance.Initialize clears the shared state before points are built.
            Host.Open(Path.Combine(Data, "road-drawing.xml"));
            Stack.Instance.Initialize();
            var sta = new XAttribute("sta", "20");
            // The same station is added twice, so one group gets both point numbers and the second
            // point is named with a (2) suffix.
            CgPointBuilder.Instance.AddSta(sta);
            CgPointBuilder.Instance.AddSta(sta);
            using (var tr = Db.TransactionManager.StartTransaction())
            using (var provider = new DBProvider(tr))
            {
                // Build runs through a DBProvider over the open transaction, and the provider is
                // disposed before the transaction. The commit keeps the points in the drawing.
                CgPointBuilder.Instance.Build(provider, new XAttribute("name", "L1"), null);
                tr.Commit();
            }
            var group = Assert.Single(Stack.Instance.PointNumbersInPointGroup);
            Assert.Equal(2, group.Value.Count);
            Assert.Equal(new[] { "sta20_cl", "sta20_cl(2)" }, All<CogoPoint>().Select(p => p.PointName));
        }
    }
}
