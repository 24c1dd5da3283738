/*
 * Draws a circular marker at Outpos through the graphics interface only: a long vertical line, a
 * circle, a diameter along it, one half of the circle filled with a solid hatch, and three labels
 * rotated a quarter turn. IsLeftHatch picks the filled half; the labels come from ShowTxt.
 * Initialize resets the fields but writes ShowTxt by index, so the list must already hold at least
 * three entries, the count Create also reads. Create disposes every entity it builds after drawing
 * it.
 */
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.GraphicsInterface;

namespace AeccCustomDraw.Logic
{
    class CGPCirLine
    {
        public string TextString;
        /// <summary>
        /// Circle radius; also sets the arc, the diameter line and the hatched half.
        /// </summary>
        public double Radius;
        public double TextHeight;
        /// <summary>
        /// Half the long line's length: it runs LineLength above and below Outpos.
        /// </summary>
        public double LineLength;
        public long HatchType;
        /// <summary>
        /// Label texts read by index 0 to 2 in Create, so it needs at least three entries.
        /// </summary>
        public List<string> ShowTxt = new List<string>();
        /// <summary>
        /// True fills the half left of the vertical diameter, false the right half.
        /// </summary>
        public bool IsLeftHatch;
        public string LayerName;
        public Point3d Outpos;
        public ushort Color;
        public BlockTableRecord BlockTableRecord;

        public CGPCirLine()
        {
            TextString = string.Empty;
            Radius = 0.00;
            TextHeight = 1;
            LineLength = 0.00;
            HatchType = 0;
            LayerName = "";
            // 256 is the AutoCAD colour index for ByLayer.
            Color = 256;
        }

        ~CGPCirLine() { }

        /// <summary>
        /// Resets labels and sizes to fixed values; TextHeight becomes 0 here while the constructor
        /// sets 1.
        /// </summary>
        public void Initialize()
        {
            ShowTxt[0] = "計算高";
            ShowTxt[1] = "Sta ?";
            ShowTxt[2] = string.Empty;

            Radius = 0.00;
            TextHeight = 0.00;
            LineLength = 0.00;
            IsLeftHatch = true;
            LayerName = string.Empty;
            Color = 256;
        }
        /// <summary>
        /// Draws the marker at Outpos; nothing is added to a database, the hatch included.
        /// </summary>
        public void Create(WorldDraw wd)
        {
            // Normal along +Z, so the circle lies in a plane parallel to XY.
            Vector3d vector = new Vector3d(0, 0, 1);
            Arc arc = null;
            MText[] acMText = new MText[3];
            for (int i = 0; i < 3; i++)
                acMText[i] = new MText();
            Line acLine1 = null;
            Line acLine2 = null;
            Circle acCir = new Circle(Outpos, vector, Radius);
            double x1, y1, z1, x2, y2, z2;
            double x, y, z;

            x1 = 0;
            y1 = 0;
            z1 = 0;
            x2 = 0;
            y2 = 0;
            z2 = 0;

            for (int i = 0; i < 3; i++)
            {
                acMText[i].TextHeight = TextHeight;
                acMText[i].Width = 0;
                // Rotation of 90° in radians makes the labels read along the vertical line.
                acMText[i].Rotation = 90.0 / 180.0 * Math.PI;
                acMText[i].Attachment = AttachmentPoint.BottomCenter;
            }

            // Label 0 sits halfway between the circle's top and the line's top: Outpos (0,0),
            // Radius 1, LineLength 5 gives y = (1 + 5) / 2 = 3.
            x1 = Outpos.X - TextHeight / 3;
            y1 = (Outpos.Y + Radius + Outpos.Y + LineLength) / 2;
            z1 = Outpos.Z;
            acMText[0].Location = new Point3d(x1, y1, z1);
            acMText[0].Contents = ShowTxt[0];

            x1 = Outpos.X - TextHeight / 3;
            // Labels 1 and 2 sit halfway between the circle's bottom and the line's bottom, y = -3
            // in the same example.
            y1 = (Outpos.Y - Radius + Outpos.Y - LineLength) / 2;
            z1 = Outpos.Z;
            acMText[1].Location = new Point3d(x1, y1, z1);
            acMText[1].Contents = ShowTxt[1];

            // Label 2 is shifted right of the line by TextHeight / 3 + TextHeight, placing it on
            // the side opposite labels 0 and 1.
            x1 = Outpos.X + TextHeight / 3 + TextHeight;
            y1 = (Outpos.Y - Radius + Outpos.Y - LineLength) / 2;
            z1 = Outpos.Z;
            acMText[2].Location = new Point3d(x1, y1, z1);
            acMText[2].Contents = ShowTxt[2];

            x1 = Outpos.X;
            y1 = Outpos.Y + LineLength;
            z1 = Outpos.Z;
            x2 = Outpos.X;
            y2 = Outpos.Y - LineLength;
            z2 = z1;
            acLine1 = new Line(new Point3d(x1, y1, z1), new Point3d(x2, y2, z2));

            x1 = Outpos.X;
            y1 = Outpos.Y - Radius;
            x2 = Outpos.X;
            y2 = Outpos.Y + Radius;
            acLine2 = new Line(new Point3d(x1, y1, z1), new Point3d(x2, y2, z2));

            // An AutoCAD arc runs counter-clockwise from start to end angle: π/2 to 3π/2 sweeps
            // from the top through the left to the bottom, while 3π/2 to 5π/2 sweeps from the
            // bottom through the right to the top.
            if (IsLeftHatch == true)
            {
                arc = new Arc(new Point3d(Outpos.X, Outpos.Y, Outpos.Z), Radius,
                    Math.PI / 2, Math.PI * 3 / 2);
            }
            else
            {
                arc = new Arc(new Point3d(Outpos.X, Outpos.Y, Outpos.Z), Radius,
                    Math.PI * 3 / 2, Math.PI * 5 / 2);
            }
            if (!String.IsNullOrEmpty(LayerName))
            {
                acLine2.Layer = LayerName;
                arc.Layer = LayerName;
            }

            acLine2.ColorIndex = Color;
            arc.ColorIndex = Color;

            wd.Geometry.Draw(acLine2);
            wd.Geometry.Draw(arc);

            {
                // The hatch is drawn only, so its loop is the half circle itself: from the first end
                // of the diameter a half turn counter-clockwise (bulge 1) to the other, then back
                // along the diameter. Nothing is added to a database while drawing.
                Point2dCollection acVertices = new Point2dCollection(new Point2d[] {
                    new Point2d(arc.StartPoint.X, arc.StartPoint.Y), new Point2d(arc.EndPoint.X, arc.EndPoint.Y) });
                DoubleCollection acBulges = new DoubleCollection(new double[] { 1, 0 });

                Hatch acHatch = new Hatch();

                acHatch.SetHatchPattern(HatchPatternType.PreDefined,
                    "SOLID");

                acHatch.SetDatabaseDefaults();

                acHatch.AppendLoop(
                            HatchLoopTypes.Polyline, acVertices, acBulges);

                acHatch.PatternScale = 1;
                acHatch.PatternAngle = 0;

                acHatch.SetHatchPattern(HatchPatternType.PreDefined, "SOLID");

                // Computes the fill from the loop so the hatch has geometry to draw.
                acHatch.EvaluateHatch(false);
                if (!String.IsNullOrEmpty(LayerName))
                {
                    acHatch.Layer = LayerName;
                }
                acHatch.ColorIndex = Color;
                wd.Geometry.Draw(acHatch);
                // The hatch was drawn only, so it is disposed at once after Draw.
                acHatch.Dispose();
            }

            for (int i = 0; i < 3; i++)
            {
                if (!String.IsNullOrEmpty(LayerName))
                {
                    acMText[i].Layer = LayerName;
                }
                acMText[i].ColorIndex = Color;
                wd.Geometry.Draw(acMText[i]);
            }
            if (!String.IsNullOrEmpty(LayerName))
            {
                acLine1.Layer = LayerName;
                acCir.Layer = LayerName;
            }
            acLine1.ColorIndex = Color;
            acCir.ColorIndex = Color;
            wd.Geometry.Draw(acLine1);
            wd.Geometry.Draw(acCir);
            // The entities were drawn only; none of them belongs to a database.
            foreach (Entity drawn in new Entity[] { acLine1, acLine2, arc, acCir, acMText[0], acMText[1], acMText[2] })
                drawn.Dispose();
        }
    }
}
