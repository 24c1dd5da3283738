/*
 * Tests drive the DMOut command inside the in-process AutoCAD host. Each test opens a fresh
 * drawing and loads the command assembly. It then either runs command lines through Host.Run or
 * fills in and clicks FrmPara directly. Console output is captured by swapping Console.Out, and
 * the previous writer is restored in a finally block. Parallel test runs are disabled for the
 * assembly, so the swapped Console.Out and the host's current document are never shared between
 * two running tests.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using AcadHost;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using DMOut.Common;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace DMOut.Tests
{
    public class DMOutTests
    {
        /// <summary>
        /// Returns everything the host printed while it ran the given command lines. The finally
        /// block restores the previous writer even when a command throws, so later tests still
        /// print to the real console.
        /// </summary>
        private static string Run(params string[] lines)
        {
            var old = Console.Out;
            var sw = new StringWriter();
            Console.SetOut(sw);
            try { Host.Run(lines); } finally { Console.SetOut(old); }
            return sw.ToString();
        }

        /// <summary>
        /// Host.Open comes before Host.Load so the command assembly is loaded into the newly opened
        /// document. The method returns that document's database so callers can add entities to it.
        /// </summary>
        private static Database NewDrawing()
        {
            Host.Open();
            Host.Load(typeof(global::DMOut.DMOut).Assembly);
            return Host.Document.Database;
        }

        private static void Add(Database db, Entity e)
        {
            // Appends to whatever space db.CurrentSpaceId names, in its own transaction. The
            // commit makes the entity visible to the export's later, separate transaction;
            // disposing without Commit would roll the append back.
            using (var tr = db.TransactionManager.StartTransaction())
            {
                var ms = (BlockTableRecord)tr.GetObject(db.CurrentSpaceId, OpenMode.ForWrite);
                ms.AppendEntity(e);
                tr.AddNewlyCreatedDBObject(e, true);
                tr.Commit();
            }
        }

        /// <summary>Sets the file and base point in FrmPara and clicks 出力, as the user does.</summary>
        private static string Export(string file, string x, string y)
        {
            using (var form = new FrmPara())
            {
                // The form is shown before the button is clicked. PerformClick does nothing on a
                // button that cannot be selected, and a hidden form's button cannot be.
                form.Show();
                form.Controls.Find("txtFile", true)[0].Text = file;
                form.Controls.Find("txtX", true)[0].Text = x;
                form.Controls.Find("txtY", true)[0].Text = y;
                var old = Console.Out;
                var sw = new StringWriter();
                Console.SetOut(sw);
                try { ((Button)form.Controls.Find("btnExport", true)[0]).PerformClick(); } finally { Console.SetOut(old); }
                return sw.ToString();
            }
        }

        [Fact]
        public void DmtestPrintsItsBannerAndUnknownNamesAreReported()
        {
            // The returned database is not needed here; the call only opens a document with the
            // commands loaded.
            NewDrawing();
            // The unknown command is reported upper-cased, as the second assertion expects.
            var output = Run("dmtest", "nosuchcommand");
            Assert.Contains("** DMTEST **", output);
            Assert.Contains("Unknown command \"NOSUCHCOMMAND\"", output);
        }

        [Fact]
        public void DmoutResetsTheBasePoint()
        {
            NewDrawing();
            // A nonzero base point is preset so the assertions can show that dmout sets it back to
            // 0.
            FrameOrg.Xcor = 5;
            FrameOrg.Ycor = 6;
            var cmd = new global::DMOut.DMOut();
            // CloseDialog runs on Application.Idle and closes the FrmPara that dmout opens, so the
            // call can return. It is unhooked in finally so it cannot close forms opened by later
            // tests.
            Application.Idle += CloseDialog;
            try { cmd.dmout(); } finally { Application.Idle -= CloseDialog; }
            Assert.Equal(0, FrameOrg.Xcor);
            Assert.Equal(0, FrameOrg.Ycor);
        }

        private static void CloseDialog(object sender, EventArgs e)
        {
            // ToList takes a snapshot first, because closing a form removes it from OpenForms
            // while that collection is being enumerated.
            foreach (var f in Application.OpenForms.OfType<FrmPara>().ToList()) f.Close();
        }

        [Fact]
        public void ExportWritesTheLineCircleAnd3dPolylineRelativeToTheBasePoint()
        {
            var db = NewDrawing();
            // Worked example with base point (100, 200): the start (110, 220) gives survey X 20 m
            // and Y 10 m, written as 20000 and 10000. The end (130, 250) gives 50000 and 30000.
            // Each value is right-aligned in a 10-character field.
            Add(db, new Line(new Point3d(110, 220, 0), new Point3d(130, 250, 0)) { Layer = "2101" });
            // The vertex (101, 202, 3) becomes 2000 1000 3000 and the vertex (104, 206, 5) becomes
            // 6000 4000 5000.
            Add(db, new Polyline3d(Poly3dType.SimplePoly, new Point3dCollection(new[] { new Point3d(101, 202, 3), new Point3d(104, 206, 5) }), false) { Layer = "2102" });
            // The circle has no layer set, so its record's layer field reads 0000. Its radius of
            // 2.5 is written as 2500, and its centre (105, 205) becomes 5000 5000.
            Add(db, new Circle(new Point3d(105, 205, 0), Vector3d.ZAxis, 2.5));
            // A GUID-based name keeps runs from colliding; the finally block deletes the file.
            var file = Path.Combine(Path.GetTempPath(), "dmout_" + Guid.NewGuid().ToString("N") + ".dm");
            try
            {
                Export(file, "100", "200");
                var records = File.ReadAllLines(file, Encoding.GetEncoding("shift_jis"));
                Assert.StartsWith("H1", records[0]);
                Assert.StartsWith("M ", records[1]);
                // Every record, header and M record included, must be exactly 80 characters wide.
                Assert.All(records, r => Assert.Equal(80, r.Length));
                // E2 on layer 2101; survey X (north) = Y - 200, survey Y (east) = X - 100, in mm.
                var line = Array.FindIndex(records, r => r.StartsWith("E2"));
                Assert.Equal("2101", records[line].Substring(2, 4));
                Assert.Equal("     20000     10000     50000     30000", records[line + 1].Substring(0, 40));
                // The 3D polyline's vertices, read through the transaction: X Y Z of two points a record.
                var poly = Array.FindIndex(records, r => r.StartsWith("E22102"));
                Assert.Equal("      2000      1000      3000      6000      4000      5000", records[poly + 1].Substring(0, 60));
                var circle = Array.FindIndex(records, r => r.StartsWith("E3"));
                Assert.Equal("0000", records[circle].Substring(2, 4));
                Assert.Equal("2500", records[circle].Substring(35, 10).Trim());
                Assert.Equal("      5000      5000", records[circle + 1].Substring(0, 20));
            }
            finally { File.Delete(file); }
        }

        [Fact]
        public void ExportOfAnEmptyDrawingGivesAMessageAndNoFile()
        {
            NewDrawing();
            var file = Path.Combine(Path.GetTempPath(), "dmout_" + Guid.NewGuid().ToString("N") + ".dm");
            // Nothing was added to the drawing, so the export prints its nothing-to-output message
            // and creates no file.
            var output = Export(file, "0", "0");
            Assert.Contains("出力する図形がありません", output);
            Assert.False(File.Exists(file));
        }
    }
}
