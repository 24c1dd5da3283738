using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using AcadHost;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace AeccCustomDraw.Tests
{
    /// <summary>REGEN of a profile view through the runner: what the overrule draws, by view and band style.</summary>
    public partial class AeccCustomDrawTests
    {
        private static string Data(string name) => File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name));

        /// <summary>Opens the drawing (after the replacements) as a fresh document, loads the add-in and runs REGEN;
        /// gives back the primitives printed.</summary>
        private static List<XElement> Regen(string drawing, params string[] replace)
        {
            for (int i = 0; i < replace.Length; i += 2) drawing = drawing.Replace(replace[i], replace[i + 1]);
            string path = Path.GetTempFileName();
            File.WriteAllText(path, drawing);
            Host.Open(path);
            Host.Load(typeof(MyPlugin).Assembly);
            var old = Console.Out;
            var sw = new StringWriter();
            Console.SetOut(sw);
            try { Host.Run(new[] { "REGEN" }); } finally { Console.SetOut(old); }
            string output = sw.ToString();
            return XElement.Parse("<R>" + output.Substring(output.IndexOf('\n')) + "</R>").Elements().ToList();
        }

        /// <summary>Texts the banner added to the drawing.</summary>
        private static string[] Banner() =>
            Host.Document.Database.Objects.OfType<Autodesk.AutoCAD.DatabaseServices.MText>().Select(t => t.Contents).ToArray();

        /// <summary>A point attribute; the runner leaves out points at the origin.</summary>
        private static double[] Point(XElement e, string name) =>
            ((string)e.Attribute(name) ?? "0,0,0").Split(',').Select(s => double.Parse(s, CultureInfo.InvariantCulture)).ToArray();

        /// <summary>The texts drawn, without the Standard font wrapper, with their insertion point.</summary>
        private static List<(string Text, double X, double Y)> Texts(List<XElement> drawn) =>
            drawn.Where(e => e.Name == "MText").Select(e =>
            {
                string s = (string)e.Attribute("Contents");
                if (s.StartsWith(@"{\fStandard;")) s = s.Substring(12, s.Length - 13);
                var p = Point(e, "Location");
                return (s, p[0], p[1]);
            }).ToList();

        private static bool HasText(List<(string Text, double X, double Y)> texts, string text, double x) =>
            texts.Any(t => t.Text == text && Math.Abs(t.X - x) < 1e-6);

        private static bool HasLine(List<XElement> drawn, double x1, double y1, double x2, double y2) =>
            drawn.Where(e => e.Name == "Line").Any(e =>
            {
                var a = Point(e, "StartPoint");
                var b = Point(e, "EndPoint");
                return Math.Abs(a[0] - x1) < 1e-6 && Math.Abs(a[1] - y1) < 1e-6 && Math.Abs(b[0] - x2) < 1e-6 && Math.Abs(b[1] - y2) < 1e-6;
            });

        [Fact]
        public void JhView_DrawsAxisAndEveryBand()
        {
            var drawn = Regen(Data("profileview.xml"));
            var texts = Texts(drawn);
            // Left axis: a label every 5 from the datum line up, 50 apart at the vertical scale of 10.
            Assert.Contains(("DL=100.000", -1.5, 100.25), texts);
            Assert.Contains(("120.000", -1.5, 300.25), texts);
            // Station band: No.n every 20, the end of the curve between them.
            Assert.True(HasText(texts, "No.1", 20) && HasText(texts, "No.20", 400) && HasText(texts, "+10.000", 250));
            // Interval and cumulative distance bands.
            Assert.True(HasText(texts, "20.000", 20) && HasText(texts, "10.000", 250) && HasText(texts, "10.000", 260));
            Assert.True(HasText(texts, "250.000", 250));
            // Ground and design elevations (the design on its vertical curve at 180), fill heights.
            Assert.True(HasText(texts, "105.600", 20) && HasText(texts, "111.275", 180) && HasText(texts, "6.475", 180));
            // Curvature diagram: R=300 above the middle line of the curve, with its stations marked.
            Assert.True(HasText(texts, "R=300.000", 175) && HasText(texts, "No.5+0.000", 100 + 9.75 * Math.Sqrt(3) / 2));
            // Vertical geometry: grades, vertical curve.
            Assert.True(HasText(texts, "3.000%", 100) && HasText(texts, "-2.000%", 300));
            Assert.Contains(texts, t => t.Text == "VCL=80.000 R=1600.000");
            // Band frames and titles; the banner's scale triangle goes into the drawing.
            Assert.True(HasText(texts, "測点", -10));
            Assert.Equal(new[] { @"{\fStandard;1:1000}", @"{\fStandard;1:100}" }, Banner());
        }

        [Fact]
        public void UnknownViewAndBandStyles_DrawNothingOfTheirOwn()
        {
            var texts = Texts(Regen(Data("profileview.xml"), "JH_PFVSTYLE", "OTHER"));
            Assert.DoesNotContain(texts, t => t.Text.StartsWith("DL=") || t.Text.StartsWith("1:"));
            // The correction bands have no JH routine: no title, no values.
            Assert.DoesNotContain(texts, t => t.Text == "補正値" || t.Text == "仮施工基面高");
            Assert.True(HasText(texts, "No.1", 20));
        }

        [Fact]
        public void MlitView_DrawsItsCurvatureBand()
        {
            var texts = Texts(Regen(Data("profileview.xml"), "JH_", "MLIT_"));
            Assert.True(HasText(texts, "DL=100.000", -1.5) && HasText(texts, "No.1", 20));
            Assert.Contains(@"{\fStandard;S}", Banner());
            Assert.True(HasText(texts, "R=300.000", 175) && HasText(texts, "L=150.000", 325));
        }

        [Fact]
        public void HrdbView_DrawsCurveDataAndCorrectionBands()
        {
            var drawn = Regen(Data("profileview.xml"), "JH_CT", "HRDB_CUT", "JH_FL", "HRDB_FIL", "JH_", "HRDB_");
            var texts = Texts(drawn);
            Assert.True(HasText(texts, "DL=100.000", -1.5) && HasText(texts, "No.1", 20) && HasText(texts, "1.000", 20));
            Assert.Contains(texts, t => t.Text == "IP.1 (R)\nIA=0.500 R=300.000\nTL=76.603 CL=150.000 SL=9.626");
            Assert.True(HasText(texts, "BC=100.000", 100) && HasText(texts, "EC=250.000", 250));
            // Provisional level (second profile) and correction (first less second) at station 200.
            Assert.True(HasText(texts, "108.000", 200) && HasText(texts, "3.500", 200));
            // The PVI markers of the vertical geometry band are hatched half circles.
            Assert.Contains(drawn, e => e.Name == "Hatch" && (string)e.Attribute("PatternName") == "SOLID");
            Assert.Contains(texts, t => t.Text == "No.10");
        }

        [Fact]
        public void Style2009_DrawsValuesWithoutFramesOrAxis()
        {
            var texts = Texts(Regen(Data("profileview.xml"), "JH_PFVSTYLE", "JH_2009縦断図スタイル", "\"JH_", "\"JH_2009"));
            Assert.DoesNotContain(texts, t => t.Text == "測点" || t.Text.StartsWith("DL="));
            Assert.True(HasText(texts, "No.1", 20) && HasText(texts, "105.600", 20));
        }

        [Fact]
        public void Mlit2009CurvatureBand_StaysInItsBand()
        {
            var texts = Texts(Regen(Data("profileview.xml"), "JH_PFVSTYLE", "MLIT_2009縦断図スタイル", "\"JH_", "\"MLIT_2009"));
            // The HG band lies 120 to 150 below the graph origin (y 100): its R label is at y -21.4.
            Assert.Contains(texts, t => t.Text == "R=300.000" && Math.Abs(t.Y + 21.4166667) < 1e-6);
        }

        [Fact]
        public void IntervalBand_MeasuresFromTheFirstStation()
        {
            var texts = Texts(Regen(Data("profileview.xml"), "StartingStation=\"0\"", "StartingStation=\"100\"",
                "StationStart=\"0\" StationEnd=\"400\"", "StationStart=\"100\" StationEnd=\"500\""));
            Assert.True(HasText(texts, "20.000", 20));
            Assert.DoesNotContain(texts, t => t.Text == "120.000" && Math.Abs(t.Y - 67.5) < 1e-6);
        }

        [Fact]
        public void StationEquation_RenumbersTheStationsAfterIt()
        {
            var texts = Texts(Regen(Data("profileview.xml"), "<StationLabelSet ",
                "<StationEquation RawStationBack=\"100\" StationAhead=\"200\" EquationType=\"Increasing\" /><StationLabelSet ",
                "StationEnd=\"400\"", "StationEnd=\"500\""));
            // Raw 100 shows as 200 (No.10), raw 120 as 220; the view end 500 is raw 400.
            Assert.True(HasText(texts, "No.4", 80) && HasText(texts, "No.10", 100) && HasText(texts, "No.11", 120) && HasText(texts, "No.25", 400));
            Assert.DoesNotContain(texts, t => t.Text == "No.5");
        }

        [Fact]
        public void FreeSpirals_RiseFallAndClipOnTheCurvature()
        {
            var drawn = Regen(Data("spirals.xml"));
            // Middle line at y 85, curvature of R 300 at 85 + 1000 * 10 / 300.
            Assert.True(HasLine(drawn, 100, 85, 175, 85 + 100.0 / 3));
            Assert.True(HasLine(drawn, 175, 85 + 100.0 / 3, 250, 85));
            // View cut at 150, two thirds into the first spiral.
            Assert.True(HasLine(drawn, 100, 985, 150, 985 + 100.0 / 3 * 2 / 3));
            // Markers at the ends of the free spirals.
            Assert.Contains(Texts(drawn), t => t.Text == "No.12+10.000");
            // View cut at 200, a third into the spiral out of the curve: two thirds of the curvature are left there (JH, MLIT).
            foreach (string style in new[] { "JH_", "MLIT_" })
                Assert.True(HasLine(Regen(Data("spirals.xml"), "JH_", style, "StationEnd=\"150\"", "StationEnd=\"200\""), 175, 985 + 100.0 / 3, 200, 985 + 100.0 / 3 * 2 / 3));
        }

        [Fact]
        public void IntervalBand_TicksAndLabelsTheFirstStation()
        {
            var drawn = Regen(Data("profileview.xml"));
            // The interval band's text sits at y 67.5, its top tick from y 75 to 74; station 0 opens it with 0.000.
            Assert.Contains(Texts(drawn), t => t.Text == "0.000" && t.X == 0 && Math.Abs(t.Y - 67.5) < 1e-6);
            Assert.True(HasLine(drawn, 0, 75, 0, 74));
        }

        [Fact]
        public void MlitCurvatureBand_DrawsTheArcLevelAtItsOffset()
        {
            var drawn = Regen(Data("profileview.xml"), "JH_", "MLIT_");
            // Middle line at y -30, the R 300 arc (100-250) at -30 + 1000 * 2.5 / 300.
            Assert.True(HasLine(drawn, 100, -30 + 25 / 3.0, 250, -30 + 25 / 3.0));
        }

        [Fact]
        public void ScsGroupEndMarker_TakesTheEntityAfterTheGroup()
        {
            // Half-hatched (an arc) where a group meets a tangent, fully hatched where it meets the next group.
            var arcs = Regen(Data("scs.xml")).Where(e => e.Name == "Arc").Select(e => Math.Round(Point(e, "Center")[0], 6)).ToList();
            Assert.Contains(550.0, arcs);
            Assert.DoesNotContain(325.0, arcs);
        }
    }
}
