/*
 * Builds a vertical scale from AutoCAD lines and MText, centred on Outpos: one long vertical line,
 * a "0" label at Outpos, and four labelled horizontal ticks at each Space step below and above it.
 * The two Create overloads build the same geometry from the public fields, which must be set
 * first. The Transaction overload appends every entity to BlockTableRecord and registers it with
 * the transaction. The WorldDraw overload only draws the entities through the graphics interface
 * and stores nothing.
 */
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;

namespace AeccCustomDraw.Logic
{
    /// <summary>
    /// Scale marker whose public fields are read by Create each time it runs, so changing a field
    /// and calling Create again redraws with the new values.
    /// </summary>
    class CAxis
    {
        public double Angle;
        /// <summary>
        /// Half the vertical line's length: the line runs from Outpos.Y + sLength down to Outpos.Y
        /// - sLength.
        /// </summary>
        public double sLength;
        /// <summary>
        /// Vertical distance between successive marks, so the outermost ticks sit 4 * Space from
        /// Outpos.
        /// </summary>
        public double Space;
        /// <summary>
        /// Full width of each tick, centred on Outpos.X.
        /// </summary>
        public double aLength;
        public double TextHeight;
        /// <summary>
        /// An empty string leaves each entity's layer as created, and otherwise the named layer is
        /// assigned to every entity.
        /// </summary>
        public string LayerName;
        public Point3d Outpos;
        /// <summary>
        /// Create builds its labels from i * 10 and does not read this list.
        /// </summary>
        public List<string> ShowTxt = new List<string>();
        /// <summary>
        /// AutoCAD colour index applied to every entity, where the default 0 is ByBlock.
        /// </summary>
        public ushort Color;
        /// <summary>
        /// Owner of the entities created by Create(Transaction), which must be set before that
        /// call.
        /// </summary>
        public BlockTableRecord BlockTableRecord;

        public CAxis()
        {
            ShowTxt.Add("40");
            ShowTxt.Add("30");
            ShowTxt.Add("20");
            ShowTxt.Add("10");
            ShowTxt.Add("0");
            ShowTxt.Add("10");
            ShowTxt.Add("20");
            ShowTxt.Add("30");
            ShowTxt.Add("40");
            sLength = 0.00;
            Space = 0.00;
            aLength = 0.00;
            TextHeight = 0.00;
            LayerName = "";
            Color = 0;
        }

        ~CAxis() { }

        /// <summary>
        /// Adds every entity to BlockTableRecord inside acTrans, so the caller commits or aborts
        /// them with the transaction. Worked example: Outpos (100,50), sLength 25, Space 5, aLength
        /// 2 gives a line from y=75 to y=25, ticks at y=45,40,35,30 and 55,60,65,70 from x=99 to
        /// x=101, labels ending at x=98.5.
        /// </summary>
        public void Create(Transaction acTrans)
        {
            Line acLine = null;
            MText acMText = null;
            string shtxt;
            int i;
            int idiv = 4;
            double x1, y1, z1, x2, y2, z2;
            double x, y, z;

            x1 = Outpos.X;
            y1 = Outpos.Y + sLength;
            x2 = Outpos.X;
            y2 = Outpos.Y - sLength;
            z1 = Outpos.Z;

            Point3d p1 = new Point3d(x1, y1, 0);
            Point3d p2 = new Point3d(x2, y2, z1);
            acLine = new Line(p1, p2);
            acLine.ColorIndex = Color;
            if (LayerName != string.Empty)
                acLine.Layer = LayerName;
            // AppendEntity makes the block record own the line, then AddNewlyCreatedDBObject with
            // true ties it to the transaction so a commit keeps it.
            BlockTableRecord.AppendEntity(acLine);
            acTrans.AddNewlyCreatedDBObject(acLine, true);

            // The label's right edge is placed 0.5 drawing units left of the tick's left end, so
            // text never overlaps a tick.
            x1 = Outpos.X - aLength / 2 - 0.5;
            y1 = Outpos.Y;
            z = Outpos.Z;
            acMText = new MText();
            acMText.ColorIndex = Color;
            acMText.TextHeight = TextHeight;
            acMText.Width = 0;
            // With MiddleRight the Location is the text's right-middle point, so the label ends at
            // x1 and is centred vertically on its mark.
            acMText.Attachment = AttachmentPoint.MiddleRight;
            p1 = new Point3d(x1, y1, z);
            acMText.Location = p1;
            acMText.Contents = "0";
            if (!String.IsNullOrEmpty(LayerName))
            {
                acMText.Layer = LayerName;
            }
            BlockTableRecord.AppendEntity(acMText);
            acTrans.AddNewlyCreatedDBObject(acMText, true);

            // Lower half: marks step down from Outpos by Space, with i from 1 to 4 giving offsets
            // of Space through 4 * Space.
            for (i = 1; i <= idiv; i++)
            {
                // The label is i * 10 ("10".."40") whatever Space is, so the numbers do not scale
                // with spacing.
                shtxt = (i * 10).ToString();
                x1 = Outpos.X - aLength / 2 - 0.5;
                y1 = Outpos.Y - i * Space;
                // Each label is an entity of its own in the block.
                acMText = new MText();
                p1 = new Point3d(x1, y1, z);
                acMText.ColorIndex = Color;
                acMText.TextHeight = TextHeight;
                acMText.Width = 0;
                acMText.Attachment = AttachmentPoint.MiddleRight;
                acMText.Location = p1;
                acMText.Contents = shtxt;
                if (!String.IsNullOrEmpty(LayerName))
                {
                    acMText.Layer = LayerName;
                }
                BlockTableRecord.AppendEntity(acMText);
                acTrans.AddNewlyCreatedDBObject(acMText, true);

                // The tick runs aLength wide at the label's height, centred on the vertical line.
                x1 = Outpos.X - aLength / 2;
                x2 = Outpos.X + aLength / 2;
                y2 = y1;
                p1 = new Point3d(x1, y1, z);
                p2 = new Point3d(x2, y2, z);
                acLine = new Line(p1, p2);
                acLine.ColorIndex = Color;
                if (!String.IsNullOrEmpty(LayerName))
                {
                    acLine.Layer = LayerName;
                }
                BlockTableRecord.AppendEntity(acLine);
                acTrans.AddNewlyCreatedDBObject(acLine, true);
            }

            for (i = 1; i <= idiv; i++)
            {
                shtxt = (i * 10).ToString();
                x1 = Outpos.X - aLength / 2 - 0.5;
                // The upper half mirrors the lower: marks step up by Space from Outpos.
                y1 = Outpos.Y + i * Space;
                acMText = new MText();
                p1 = new Point3d(x1, y1, z);
                acMText.ColorIndex = Color;
                acMText.TextHeight = TextHeight;
                acMText.Width = 0;
                acMText.Attachment = AttachmentPoint.MiddleRight;
                acMText.Location = p1;
                acMText.Contents = shtxt;
                if (!String.IsNullOrEmpty(LayerName))
                {
                    acMText.Layer = LayerName;
                }
                BlockTableRecord.AppendEntity(acMText);
                acTrans.AddNewlyCreatedDBObject(acMText, true);

                x1 = Outpos.X - aLength / 2;
                x2 = Outpos.X + aLength / 2;
                y2 = y1;
                p1 = new Point3d(x1, y1, z);
                p2 = new Point3d(x2, y2, z);
                acLine = new Line(p1, p2);
                acLine.ColorIndex = Color;
                if (!String.IsNullOrEmpty(LayerName))
                {
                    acLine.Layer = LayerName;
                }
                BlockTableRecord.AppendEntity(acLine);
                acTrans.AddNewlyCreatedDBObject(acLine, true);
            }
        }

        /// <summary>
        /// Builds the same geometry as Create(Transaction) but passes each entity to
        /// wd.Geometry.Draw, so nothing is appended to a database and BlockTableRecord is not read.
        /// </summary>
        public void Create(WorldDraw wd)
        {
            Line acLine = null;
            MText acMText = null;
            string shtxt;
            int i;
            int idiv = 4;
            double x1, y1, z1, x2, y2, z2;
            double x, y, z;

            x1 = Outpos.X;
            y1 = Outpos.Y + sLength;
            x2 = Outpos.X;
            y2 = Outpos.Y - sLength;
            z1 = Outpos.Z;

            Point3d p1 = new Point3d(x1, y1, 0);
            Point3d p2 = new Point3d(x2, y2, z1);
            acLine = new Line(p1, p2);
            acLine.ColorIndex = Color;
            if (LayerName != string.Empty)
                acLine.Layer = LayerName;
            wd.Geometry.Draw(acLine);

            x1 = Outpos.X - aLength / 2 - 0.5;
            y1 = Outpos.Y;
            z = Outpos.Z;
            acMText = new MText();
            acMText.ColorIndex = Color;
            acMText.TextHeight = TextHeight;
            acMText.Width = 0;
            acMText.Attachment = AttachmentPoint.MiddleRight;
            p1 = new Point3d(x1, y1, z);
            acMText.Location = p1;
            acMText.Contents = "0";
            if (!String.IsNullOrEmpty(LayerName))
            {
                acMText.Layer = LayerName;
            }
            wd.Geometry.Draw(acMText);

            // Unlike the Transaction overload, this loop reuses the MText drawn for "0", moving
            // and relabelling it before each draw.
            for (i = 1; i <= idiv; i++)
            {
                shtxt = (i * 10).ToString();
                x1 = Outpos.X - aLength / 2 - 0.5;
                y1 = Outpos.Y - i * Space;
                p1 = new Point3d(x1, y1, z);
                acMText.ColorIndex = Color;
                acMText.TextHeight = TextHeight;
                acMText.Width = 0;
                acMText.Attachment = AttachmentPoint.MiddleRight;
                acMText.Location = p1;
                acMText.Contents = shtxt;
                if (!String.IsNullOrEmpty(LayerName))
                {
                    acMText.Layer = LayerName;
                }
                wd.Geometry.Draw(acMText);

                x1 = Outpos.X - aLength / 2;
                x2 = Outpos.X + aLength / 2;
                y2 = y1;
                p1 = new Point3d(x1, y1, z);
                p2 = new Point3d(x2, y2, z);
                acLine = new Line(p1, p2);
                acLine.ColorIndex = Color;
                if (!String.IsNullOrEmpty(LayerName))
                {
                    acLine.Layer = LayerName;
                }
                // Each tick is a new Line, so the earlier tick already drawn keeps its own points.
                wd.Geometry.Draw(acLine);
            }

            for (i = 1; i <= idiv; i++)
            {
                shtxt = (i * 10).ToString();
                x1 = Outpos.X - aLength / 2 - 0.5;
                // The upper half mirrors the lower: marks step up by Space from Outpos.
                y1 = Outpos.Y + i * Space;
                p1 = new Point3d(x1, y1, z);
                acMText.ColorIndex = Color;
                acMText.TextHeight = TextHeight;
                acMText.Width = 0;
                acMText.Attachment = AttachmentPoint.MiddleRight;
                acMText.Location = p1;
                acMText.Contents = shtxt;
                if (!String.IsNullOrEmpty(LayerName))
                {
                    acMText.Layer = LayerName;
                }
                wd.Geometry.Draw(acMText);

                x1 = Outpos.X - aLength / 2;
                x2 = Outpos.X + aLength / 2;
                y2 = y1;
                p1 = new Point3d(x1, y1, z);
                p2 = new Point3d(x2, y2, z);
                acLine = new Line(p1, p2);
                acLine.ColorIndex = Color;
                if (!String.IsNullOrEmpty(LayerName))
                {
                    acLine.Layer = LayerName;
                }
                wd.Geometry.Draw(acLine);
            }
        }
    }
}
