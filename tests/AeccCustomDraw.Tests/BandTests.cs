using System;
using Xunit;

namespace AeccCustomDraw.Tests
{
    /// <summary>The curvature bands (free spirals, spiral-curve-spiral groups) and the axis of a view.</summary>
    public partial class AeccCustomDrawTests
    {
        [Fact]
        public void HrdbFreeSpirals_RiseFallAndClipOnTheCurvature()
        {
            var drawn = Regen(Data("spirals.xml"), "JH_", "HRDB_");
            // Middle line at y 85, curvature of R 300 at 85 + 1000 * 10 / 300; the spiral out of the curve falls.
            Assert.True(HasLine(drawn, 100, 85, 175, 85 + 100.0 / 3));
            Assert.True(HasLine(drawn, 175, 85 + 100.0 / 3, 250, 85));
            // View cut at 150, two thirds into the first spiral.
            Assert.True(HasLine(drawn, 100, 985, 150, 985 + 100.0 / 3 * 2 / 3));
            // View cut at 200, a third into the second spiral: two thirds of the curvature are left there.
            drawn = Regen(Data("spirals.xml"), "JH_", "HRDB_", "StationEnd=\"150\"", "StationEnd=\"200\"");
            Assert.True(HasLine(drawn, 175, 985 + 100.0 / 3, 200, 985 + 100.0 / 3 * 2 / 3));
        }

        [Fact]
        public void LeftGroupWithoutIncomingSpiral_HangsBelowTheMiddleLine()
        {
            var drawn = Regen(Data("scsgroup.xml"));
            // R 300 at 1000 * 2.5 / 300 below the middle line (y 85).
            Assert.True(HasLine(drawn, 100, 85 - 25.0 / 3, 175, 85 - 25.0 / 3));
            Assert.Contains(Texts(drawn), t => t.Text.StartsWith("IP.1 (L)\n"));
            // The JH and MLIT bands hang it there too.
            foreach (string style in new[] { "JH_", "MLIT_" })
                Assert.True(HasLine(Regen(Data("scsgroup.xml"), "HRDB_", style), 100, 85 - 25.0 / 3, 175, 85 - 25.0 / 3));
        }

        [Fact]
        public void ViewOfALaterAlignment_GetsItsAxisAndBanner()
        {
            // The drawing's first alignment has no profile view, and the drawing has no site.
            var texts = Texts(Regen(Data("profileview.xml"), "<Alignment Name=\"A1\"",
                "<Alignment Name=\"A0\"><AlignmentLine StartPoint=\"0,50\" EndPoint=\"100,50\" /></Alignment><Alignment Name=\"A1\""));
            Assert.Contains(("DL=100.000", -1.5, 100.25), texts);
            Assert.Contains(@"{\fStandard;1:1000}", Banner());
        }
    }
}
