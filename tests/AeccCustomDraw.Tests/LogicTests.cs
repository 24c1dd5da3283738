/*
 * Each Logic drawing piece is built by reflection: its type is found by name in the add-in
 * assembly and its public fields are set by name. Its Create overload is then called either with a
 * Transaction, which appends entities to model space of a new Database, or with a WorldDraw, whose
 * collected geometry is read back. The same checks run on both outputs where a piece supports
 * both. The marker tests also confirm that drawing through WorldDraw leaves the database
 * unchanged.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Runtime.ExceptionServices;
using AeccCustomDraw.Logic;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using Xunit;

namespace AeccCustomDraw.Tests
{
    /// <summary>The drawing pieces of Logic (axis, leader, markers, line), each through its own Create.</summary>
    public class LogicTests
    {
        /// <summary>A piece of Logic with the given fields set.</summary>
        private static object Piece(string cls, params (string Field, object Value)[] fields)
        {
            // A wrong class name gives a null type, and CreateInstance then throws. The true
            // argument lets pieces with a non-public constructor be built.
            Type t = typeof(MyPlugin).Assembly.GetType("AeccCustomDraw.Logic." + cls);
            object o = Activator.CreateInstance(t, true);
            // GetField without binding flags finds public fields only, so each name given must be
            // a public field of the piece.
            foreach (var f in fields) t.GetField(f.Field).SetValue(o, f.Value);
            return o;
        }

        private static void Create(object piece, object arg)
        {
            // The Create overload is chosen by the argument's type. Reflection wraps any exception
            // in a TargetInvocationException; rethrowing the inner one through
            // ExceptionDispatchInfo keeps its own stack trace, so the piece's failure is what the
            // test reports.
            try { piece.GetType().GetMethod("Create", new[] { arg.GetType() }).Invoke(piece, new[] { arg }); }
            catch (TargetInvocationException e) { ExceptionDispatchInfo.Capture(e.InnerException).Throw(); }
        }

        /// <summary>Creates the piece into model space of a new working drawing, in a committed transaction;
        /// gives back the model space entities.</summary>
        private static List<Entity> IntoModelSpace(object piece)
        {
            var db = new Database();
            // Any code that reads HostApplicationServices.WorkingDatabase during Create sees this
            // new drawing, not one left over from an earlier test.
            HostApplicationServices.WorkingDatabase = db;
            using (var tr = db.TransactionManager.StartTransaction())
            {
                var ms = (BlockTableRecord)tr.GetObject(db.CurrentSpaceId, OpenMode.ForWrite);
                // The piece appends into whatever block record its BlockTableRecord field holds;
                // here that is the model space opened for write.
                piece.GetType().GetField("BlockTableRecord").SetValue(piece, ms);
                Create(piece, tr);
                tr.Commit();
                // The list is read after Commit, so it holds what the piece appended to model
                // space.
                return ms.Cast<ObjectId>().Select(id => (Entity)id.GetObject(OpenMode.ForRead)).ToList();
            }
        }

        private static List<Drawable> Drawn(object piece)
        {
            var wd = new WorldDraw();
            Create(piece, wd);
            // The geometry list collects every drawable the piece emitted during this one Create
            // call.
            return wd.Geometry.Drawn;
        }

        private static bool Near(Point3d p, double x, double y) => Math.Abs(p.X - x) < 1e-9 && Math.Abs(p.Y - y) < 1e-9;

        /// <summary>
        /// With these fields the tests expect marks one unit apart for four units on each side of y
        /// 100. Each tick is 2 long, centred on x 10 (9 to 11), and the labels sit at x 8.5.
        /// </summary>
        private static object Axis() => Piece("CAxis", ("Outpos", new Point3d(10, 100, 0)), ("sLength", 5.0), ("Space", 1.0), ("aLength", 2.0), ("TextHeight", 0.5));

        /// <summary>Ticks of 2 across the axis at x 10, every 1 above and below 100.</summary>
        private static void AssertTicks(IEnumerable<object> entities)
        {
            // Only horizontal lines count as ticks, so the vertical axis line itself is filtered
            // out.
            var ticks = entities.OfType<Line>().Where(l => l.StartPoint.Y == l.EndPoint.Y).ToList();
            // Eight ticks, none at 100 itself, where the "0" label stands.
            Assert.Equal(new double[] { 96, 97, 98, 99, 101, 102, 103, 104 }, ticks.Select(l => l.StartPoint.Y).OrderBy(y => y));
            Assert.All(ticks, l => Assert.True(l.StartPoint.X == 9 && l.EndPoint.X == 11));
        }

        [Fact]
        public void Axis_IntoABlock_LabelsAndTicksEachMark()
        {
            var ents = IntoModelSpace(Axis());
            var labels = ents.OfType<MText>().Select(t => (t.Contents, t.Location.X, t.Location.Y)).ToList();
            // Labels come downward first (99 to 96), then upward. The number grows by 10 per unit
            // of distance in both directions, so both halves read 10 to 40.
            Assert.Equal(new[] { ("0", 8.5, 100.0), ("10", 8.5, 99.0), ("20", 8.5, 98.0), ("30", 8.5, 97.0), ("40", 8.5, 96.0),
                                 ("10", 8.5, 101.0), ("20", 8.5, 102.0), ("30", 8.5, 103.0), ("40", 8.5, 104.0) }, labels);
            AssertTicks(ents);
        }

        [Fact]
        public void Axis_Drawn_TicksBothHalves() => AssertTicks(Drawn(Axis()));

        /// <summary>Text "1000.000" of height 1 is 4 wide: a length of 10 takes the split layout, 3 the one-line layout.</summary>
        private static object Leader(double length, bool liftUp) =>
            Piece("CGPObjXChild", ("Position", new Point3d(100, 50, 0)), ("Length", length), ("TextHeight", 1.0), ("IsLiftUp", liftUp));

        private static void AssertConnected(IList<Line> lines)
        {
            // Each segment must start exactly where the previous one ended, so the run has no
            // gaps.
            for (int i = 1; i < lines.Count; i++) Assert.Equal(lines[i - 1].EndPoint, lines[i].StartPoint);
        }

        [Theory]
        [InlineData(true)]
        [InlineData(false)]
        public void Leader_SplitLayout_RunsFromPositionToTwiceTheTextWidth(bool liftUp)
        {
            // Both the Transaction path and the WorldDraw path must give the same six-segment run.
            foreach (var lines in new[] { IntoModelSpace(Leader(10, liftUp)).OfType<Line>().ToList(), Drawn(Leader(10, liftUp)).OfType<Line>().ToList() })
            {
                Assert.Equal(6, lines.Count);
                AssertConnected(lines);
                Assert.Equal(new Point3d(100, 50, 0), lines[0].StartPoint);
                // The end is the position plus twice the text width of 4: 100 + 8 = 108, on the
                // same y for either lift setting.
                Assert.Equal(new Point3d(108, 50, 0), lines[5].EndPoint);
            }
        }

        [Theory]
        [InlineData(true)]
        [InlineData(false)]
        public void Leader_OneLineLayout_BendIsConnected(bool liftUp)
        {
            // Here the segments are not in chain order. The check links segments 3 to 6 and then
            // segment 1, and leaves segment 2 out of the chain.
            foreach (var lines in new[] { IntoModelSpace(Leader(3, liftUp)).OfType<Line>().ToList(), Drawn(Leader(3, liftUp)).OfType<Line>().ToList() })
            {
                // The sixth segment comes first, then the base line and the riser.
                AssertConnected(lines.Skip(2).Concat(lines.Take(1)).ToList());
                Assert.Equal(new Point3d(102, 50, 0), lines[2].StartPoint);
                // The sloped segment rises at the labels' 15 degrees across the text width.
                Assert.Equal(Math.Tan(Math.PI / 12), Math.Abs((lines[5].EndPoint.Y - lines[5].StartPoint.Y) / (lines[5].EndPoint.X - lines[5].StartPoint.X)), 9);
            }
        }

        /// <summary>The loop of the one hatch drawn, as vertex and bulge.</summary>
        private static IEnumerable<(double, double, double)> HatchLoop(object marker) =>
            Drawn(marker).OfType<Hatch>().Single().Loops.Single().Polyline.Select(v => (Math.Round(v.Vertex.X, 9), Math.Round(v.Vertex.Y, 9), v.Bulge));

        [Fact]
        public void CirLineMarker_FillsTheLeftHalfWithoutTouchingTheDrawing()
        {
            var db = new Database();
            HostApplicationServices.WorkingDatabase = db;
            int before = db.Objects.Count();
            // ShowTxt is a list already held by the marker, so it is filled in place rather than
            // assigned through Piece.
            var marker = Piece("CGPCirLine", ("Outpos", new Point3d(10, 20, 0)), ("Radius", 2.0), ("LineLength", 5.0), ("IsLeftHatch", true));
            ((List<string>)marker.GetType().GetField("ShowTxt").GetValue(marker)).AddRange(new[] { "112.000", "No.9", "+10.000" });
            // The loop starts at the top (10, 22) with bulge 1, a half circle turning
            // counter-clockwise about (10, 20), which passes x 8. It then closes straight down x
            // 10 from (10, 18), so the left half is filled.
            Assert.Equal(new[] { (10.0, 22.0, 1.0), (10.0, 18.0, 0.0) }, HatchLoop(marker));
            // An unchanged object count shows that drawing through WorldDraw adds nothing to the
            // database.
            Assert.Equal(before, db.Objects.Count());
        }

        [Theory]
        [InlineData(0L, 10, 18, 0)]
        [InlineData(2L, 10, 22, 0)]
        [InlineData(1L, 12, 20, 1)]
        public void HatchedCircleMarker_FillsItsPartWithoutAddingToTheDrawing(long type, double x, double y, double secondBulge)
        {
            var db = new Database();
            HostApplicationServices.WorkingDatabase = db;
            using (var tr = db.TransactionManager.StartTransaction())
            {
                var ms = (BlockTableRecord)tr.GetObject(db.CurrentSpaceId, OpenMode.ForWrite);
                var marker = Piece("HatchedCircleMarker", ("Outpos", new Point3d(10, 20, 0)), ("Radius", 2.0), ("LineLength", 5.0),
                                   ("HatchType", type), ("TextString", "No.5"), ("BlockTableRecord", ms));
                // The second vertex is the first reflected through the centre (10, 20). Type 0
                // runs from the bottom up through x 12, filling the right half. Type 2 runs from
                // the top down through x 8, filling the left half. Type 1 goes from (12, 20) to
                // (8, 20) with two bulges of 1, two half circles that fill the whole disc.
                Assert.Equal(new[] { (x, y, 1.0), (2 * 10 - x, 2 * 20 - y, secondBulge) }, HatchLoop(marker));
                tr.Commit();
                // Even though the marker holds model space, it appended nothing to it.
                Assert.Empty(ms.Cast<ObjectId>());
            }
        }

        [Fact]
        public void DashedLine_TakesItsLinetypeOnEveryDraw()
        {
            HostApplicationServices.WorkingDatabase = new Database();
            var line = new CLine(new Point3d(0, 0, 0), new Point3d(10, 0, 0)) { Color = 1, LineStyle = 1 };
            // The same line is drawn twice, so the linetype must be set on every draw, not only on
            // the first.
            var drawn = Drawn(line).Concat(Drawn(line)).Cast<Line>();
            Assert.All(drawn, l => Assert.Equal("DASHED", l.Linetype));
        }
    }
}
