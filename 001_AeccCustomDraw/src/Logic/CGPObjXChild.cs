/*
 * Builds an annotation symbol from straight Line segments and two MText labels, laid out from
 * Position and scaled by a measured text width. It either adds them to a block table record inside
 * a transaction or draws them directly through a WorldDraw. Callers fill the public fields first
 * and then call one of the two Create overloads. Both overloads compute the same geometry and
 * differ only in where the entities go. Each picks one of two layouts by comparing Length with the
 * measured width plus 2 plus Radius, and IsLiftUp mirrors the bends and the label rotation in
 * both.
 */
using System;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;

namespace AeccCustomDraw.Logic
{
    internal class CGPObjXChild
    {
        private const string StyleNameStandard = "STANDARD";
        /// <summary>
        /// Passed with TextHeight as the first argument to FromAcDbTextStyleAndExtents; only the X
        /// span of the extents it returns is used, as the width unit of every layout.
        /// </summary>
        private const string StyleSizeStandard = "1000.000";

        /// <summary>
        /// Start point of the first segment; every point Create builds, including the Z of all
        /// segments and labels, is derived from it.
        /// </summary>
        public Point3d Position;
        /// <summary>
        /// Only compared against the measured width to choose the layout, and in the split layout
        /// it sets the X offset of both labels; it sets the length of no segment.
        /// </summary>
        public double Length;
        public double TextHeight;
        /// <summary>
        /// Create reads only elements 0 and 1, as the contents of the two labels, so a replacement
        /// array must have at least two elements.
        /// </summary>
        public string[] ShowString;
        /// <summary>
        /// Applied as ColorIndex to every line and both labels; the default 256 is the AutoCAD
        /// colour index for ByLayer.
        /// </summary>
        public ushort IneColor;
        /// <summary>
        /// Owner that the transaction overload appends to; it must be open for write in that same
        /// transaction, and the WorldDraw overload does not touch it.
        /// </summary>
        public BlockTableRecord BlockTableRecord;
        /// <summary>
        /// Adds to the width threshold that selects the one-line layout and, halved, raises the
        /// riser in that layout.
        /// </summary>
        public double Radius;
        /// <summary>
        /// Swaps the order of the two vertical steps in the split layout and the X direction of the
        /// flag in the one-line layout, and sets label rotation to 15° when true or 345° when
        /// false.
        /// </summary>
        public bool IsLiftUp;
        /// <summary>
        /// Assigned as Layer to each entity only when non-empty; a null or empty name leaves every
        /// entity on the layer its constructor gave it.
        /// </summary>
        public string LayerName;

        public CGPObjXChild()
        {
            this.Radius = 0.0;
            // Only slots 0 and 1 are filled; slots 2 and 3 stay null.
            ShowString = new string[4];
            Length = 0.0;
            TextHeight = 0.0;
            ShowString[0] = string.Empty;
            ShowString[1] = string.Empty;
            IneColor = 256;

            IsLiftUp = true;
            LayerName = string.Empty;
        }
        ~CGPObjXChild() { }

        /// <summary>
        /// Adds the symbol to BlockTableRecord through acTrans; it must run inside an open
        /// transaction and leaves committing to the caller.
        /// </summary>
        public void Create(Transaction acTrans)
        {
            Line[] lines = new Line[6];
            MText text1 = null, text2 = null;
            double LenlineBase = this.Length;
            Vector3d normal = new Vector3d(0, 0, 1);
            double hight = 0.0, step = 1.0;
            int i = 0;

            // exLenX, the X span of these extents, becomes the unit for the flag length, the half
            // step and the bend height.
            Extents2d exLine = AeccCustomDraw.Common.CADCommon.FromAcDbTextStyleAndExtents(StyleSizeStandard, this.TextHeight);
            bool isOneLine = false;
            double exLenX = exLine.MaxPoint.X - exLine.MinPoint.X,
                exLenY = exLine.MaxPoint.Y - exLine.MinPoint.Y;
            // step is still 1.0 here, so the test is Length < exLenX + 2 + Radius; with exLenX 10
            // and Radius 2, any Length under 14 picks the one-line layout and 14 or more the split
            // layout.
            if (exLenX + step * 2 + this.Radius - LenlineBase > 0) isOneLine = true;

            double x1 = 0.0, y1 = 0.0, z1 = 0.0;
            double x2 = 0.0, y2 = 0.0, z2 = 0.0;
            Point3d currentPnt = new Point3d(), lastPnt = new Point3d(), ptx = new Point3d();
            // Half the rise of a 15° slope across exLenX: for exLenX 10, hight = 10 × 0.2679 / 2 ≈
            // 1.34.
            hight = exLenX * Math.Tan(Math.PI / 12) / 2;
            // ptx must read Length before the next line overwrites LenlineBase with the measured
            // width; from here on LenlineBase and step derive only from exLenX.
            ptx = new Point3d(Position.X + LenlineBase, Position.Y, Position.Z);
            LenlineBase = exLenX;
            step = LenlineBase / 2.0;

            // Split layout. With exLenX 10, hight 1.34, Position at the origin and IsLiftUp true,
            // the points run (0,0)→(5,0)→(5,-1.34)→(5,1.34)→(15,1.34)→(15,0)→(20,0), so the path
            // spans 2 × exLenX whatever Length is.
            if (!isOneLine)
            {
                // Each segment starts where the one before ends (lastPnt), at the elevation of Position.
                x1 = this.Position.X; y1 = this.Position.Y; z1 = Position.Z;
                x2 = x1 + step; y2 = this.Position.Y; z2 = Position.Z;
                lines[0] = new Line(new Point3d(x1, y1, z1), new Point3d(x2, y2, z2));
                lastPnt = lines[0].EndPoint;

                currentPnt = new Point3d(lastPnt.X, lastPnt.Y, lastPnt.Z);
                x2 = currentPnt.X;
                // With IsLiftUp the first step drops below the base line and the next climbs above
                // it; otherwise the order is reversed.
                if (IsLiftUp) y2 = Position.Y - hight; else y2 = Position.Y + hight; z2 = Position.Z;
                lines[1] = new Line(currentPnt, new Point3d(x2, y2, z2));
                lastPnt = lines[1].EndPoint;

                currentPnt = new Point3d(lastPnt.X, lastPnt.Y, lastPnt.Z);
                x2 = currentPnt.X;
                if (IsLiftUp) y2 = Position.Y + hight; else y2 = Position.Y - hight; z2 = Position.Z;
                lines[2] = new Line(currentPnt, new Point3d(x2, y2, z2));
                lastPnt = lines[2].EndPoint;

                currentPnt = new Point3d(lastPnt.X, lastPnt.Y, lastPnt.Z);
                // This segment always ends at Position.Y + hight, so with IsLiftUp false it runs
                // diagonally from below the base line to above it instead of level.
                x2 = currentPnt.X + exLenX;
                y2 = Position.Y + hight; z2 = Position.Z;
                lines[3] = new Line(currentPnt, new Point3d(x2, y2, z2));
                lastPnt = lines[3].EndPoint;

                currentPnt = new Point3d(lastPnt.X, lastPnt.Y, lastPnt.Z);
                x2 = currentPnt.X;
                y2 = Position.Y; z2 = Position.Z;
                lines[4] = new Line(currentPnt, new Point3d(x2, y2, z2));
                lastPnt = lines[4].EndPoint;

                currentPnt = new Point3d(lastPnt.X, lastPnt.Y, lastPnt.Z);
                x2 = currentPnt.X + step;
                y2 = Position.Y; z2 = Position.Z;
                lines[5] = new Line(currentPnt, new Point3d(x2, y2, z2));

                text1 = new MText();
                text1.TextHeight = this.TextHeight;
                text1.Contents = this.ShowString[0];
                // Both labels share one point, Length along X from Position, while the segments
                // span 2 × exLenX from Position.
                text1.Location = ptx;
                // MText rotation is in radians: π/12 is 15°, and 23π/12 is 345°, the same slope
                // mirrored below the horizontal.
                if (IsLiftUp) text1.Rotation = Math.PI / 12; else text1.Rotation = Math.PI / 12 * 23;
                text1.Attachment = AttachmentPoint.BottomCenter;

                text2 = new MText();
                text2.TextHeight = this.TextHeight;
                text2.Contents = this.ShowString[1];
                text2.Location = ptx;
                // With IsLiftUp true only the rotation is set here, so text2 keeps the attachment
                // a new MText starts with, unlike text1.
                if (IsLiftUp) text2.Rotation = Math.PI / 12;
                else
                {
                    text2.Rotation = Math.PI / 12 * 23;
                    text2.Attachment = AttachmentPoint.TopCenter;
                }
            }
            else
            {
                // Both labels are placed at Position in this layout: text1 through ptx below,
                // text2 through ptLast.
                Point3d ptLast = Position;
                x1 = Position.X; x2 = Position.X + LenlineBase;
                y1 = Position.Y; y2 = Position.Y;
                z1 = Position.Z; z2 = Position.Z;
                lines[0] = new Line(new Point3d(x1, y1, z1), new Point3d(x2, y2, z2));
                ptx = new Point3d(x1, y1, z1);


                // The riser starts at the middle of the base line; with exLenX 10 at the origin it
                // stands at X 5.
                x1 = (x1 + x2) / 2; x2 = x1;
                // Top of the riser: with hight 1.34 and Radius 2, y2 = 1.34 + 1 = 2.34.
                y2 = Position.Y + hight + Radius / 2;
                lines[1] = new Line(new Point3d(x1, y1, z1), new Point3d(x2, y2, z2));


                // From the top of the riser each segment starts where the one before ends.
                if (IsLiftUp)
                {
                    y1 = y2;
                    x2 = x2 + 1;
                    // A stub of exactly one drawing unit out from the riser top toward +X, fixed
                    // regardless of text size.
                    lines[2] = new Line(new Point3d(x1, y1, z1), new Point3d(x2, y2, z2));

                    x1 = x2;
                    // Drops hight from the stub end; lines[4] then climbs to the riser top plus
                    // hight and lineLast falls hight again, so with the numbers above the points
                    // run (6,2.34)→(6,1.0)→(16,3.68)→(16,2.34).
                    y2 = y2 - hight;
                    lines[3] = new Line(new Point3d(x1, y1, z1), new Point3d(x2, y2, z2));

                    y1 = y2;
                    x2 = x2 + exLenX;
                    y2 = Position.Y + hight + Radius / 2 + hight;
                    lines[4] = new Line(new Point3d(x1, y1, z1), new Point3d(x2, y2, z2));

                    x1 = x2; y1 = y2;
                    y2 = y2 - hight;
                    // This sixth segment is added here, as the branch fills only five slots of the
                    // lines array. It gets the same layer and colour handling as the loop below.
                    Line lineLast = new Line(new Point3d(x1, y1, z1), new Point3d(x2, y2, z2));
                    if (!string.IsNullOrEmpty(this.LayerName)) lineLast.Layer = this.LayerName;
                    lineLast.ColorIndex = this.IneColor;
                    this.BlockTableRecord.AppendEntity(lineLast);
                    // Owner first, then transaction registration, the usual AutoCAD order for a
                    // new database object.
                    acTrans.AddNewlyCreatedDBObject(lineLast, true);
                }
                else
                {
                    y1 = y2;
                    // Mirror of the branch above toward -X: with the same numbers the points run
                    // (5,2.34)→(4,2.34)→(4,1.0)→(-6,3.68)→(-6,2.34).
                    x2 = x2 - 1;
                    lines[2] = new Line(new Point3d(x1, y1, z1), new Point3d(x2, y2, z2));

                    x1 = x2;
                    y2 = y2 - hight;
                    lines[3] = new Line(new Point3d(x1, y1, z1), new Point3d(x2, y2, z2));

                    y1 = y2;
                    x2 = x2 - exLenX;
                    y2 = Position.Y + hight + Radius / 2 + hight;
                    lines[4] = new Line(new Point3d(x1, y1, z1), new Point3d(x2, y2, z2));

                    x1 = x2; y1 = y2;
                    y2 = y2 - hight;
                    Line lineLast = new Line(new Point3d(x1, y1, z1), new Point3d(x2, y2, z2));
                    if (!string.IsNullOrEmpty(this.LayerName)) lineLast.Layer = this.LayerName;
                    lineLast.ColorIndex = this.IneColor;
                    this.BlockTableRecord.AppendEntity(lineLast);
                    acTrans.AddNewlyCreatedDBObject(lineLast, true);
                }

                text1 = new MText();
                text1.TextHeight = this.TextHeight;
                text1.Contents = this.ShowString[0];
                text1.Location = ptx;
                if (IsLiftUp) text1.Rotation = Math.PI / 12; else text1.Rotation = Math.PI / 12 * 23;
                text1.Attachment = AttachmentPoint.BottomCenter;

                text2 = new MText();
                text2.TextHeight = this.TextHeight;
                text2.Contents = this.ShowString[1];
                text2.Location = ptLast;
                if (IsLiftUp) text2.Rotation = Math.PI / 12; else text2.Rotation = Math.PI / 12 * 23;
                // text1 hangs BottomCenter and text2 TopCenter from the same point, so the first
                // string sits above Position and the second below it.
                text2.Attachment = AttachmentPoint.TopCenter;
            }
            // The split layout fills all six slots; the one-line layout fills the first five and
            // adds its sixth segment in its branch.
            for (i = 0; i < lines.Length && lines[i] != null; i++)
            {
                // Layer and colour are set before appending, so the entities are stored with those
                // values.
                if (!string.IsNullOrEmpty(this.LayerName)) lines[i].Layer = this.LayerName;
                lines[i].ColorIndex = this.IneColor;
                this.BlockTableRecord.AppendEntity(lines[i]);
                acTrans.AddNewlyCreatedDBObject(lines[i], true);
            }
            // text1 and text2 are created in both branches, so neither is null here.
            if (!string.IsNullOrEmpty(this.LayerName)) { text1.Layer = this.LayerName; text2.Layer = this.LayerName; }
            text1.ColorIndex = this.IneColor;
            text2.ColorIndex = this.IneColor;

            // Both labels are appended before either is registered, while each line was appended
            // and registered in turn; either way each object reaches its owner before the
            // transaction.
            this.BlockTableRecord.AppendEntity(text1);
            this.BlockTableRecord.AppendEntity(text2);
            acTrans.AddNewlyCreatedDBObject(text1, true);
            acTrans.AddNewlyCreatedDBObject(text2, true);
        }

        /// <summary>
        /// Draws the same symbol as the transaction overload but passes every entity to
        /// wd.Geometry.Draw, so nothing is added to a database and no transaction is needed.
        /// </summary>
        public void Create(WorldDraw wd)
        {
            Line[] lines = new Line[6];
            MText text1 = null, text2 = null;
            double LenlineBase = this.Length;
            Vector3d normal = new Vector3d(0, 0, 1);
            double hight = 0.0, step = 1.0;
            int i = 0;

            // The width is measured again on every call, so the drawn symbol follows changes to
            // TextHeight without any cached value.
            Extents2d exLine = AeccCustomDraw.Common.CADCommon.FromAcDbTextStyleAndExtents(StyleSizeStandard, this.TextHeight);
            bool isOneLine = false;
            double exLenX = exLine.MaxPoint.X - exLine.MinPoint.X,
                exLenY = exLine.MaxPoint.Y - exLine.MinPoint.Y;
            // Same threshold and geometry as the transaction overload, so a change to either
            // layout must be repeated here to keep both outputs identical.
            if (exLenX + step * 2 + this.Radius - LenlineBase > 0) isOneLine = true;

            double x1 = 0.0, y1 = 0.0, z1 = 0.0;
            double x2 = 0.0, y2 = 0.0, z2 = 0.0;
            Point3d currentPnt = new Point3d(), lastPnt = new Point3d(), ptx = new Point3d();
            hight = exLenX * Math.Tan(Math.PI / 12) / 2;
            ptx = new Point3d(Position.X + LenlineBase, Position.Y, Position.Z);
            LenlineBase = exLenX;
            step = LenlineBase / 2.0;

            if (!isOneLine)
            {
                // Each segment starts where the one before ends (lastPnt), at the elevation of Position.
                x1 = this.Position.X; y1 = this.Position.Y; z1 = Position.Z;
                x2 = x1 + step; y2 = this.Position.Y; z2 = Position.Z;
                lines[0] = new Line(new Point3d(x1, y1, z1), new Point3d(x2, y2, z2));
                lastPnt = lines[0].EndPoint;

                currentPnt = new Point3d(lastPnt.X, lastPnt.Y, lastPnt.Z);
                x2 = currentPnt.X;
                if (IsLiftUp) y2 = Position.Y - hight; else y2 = Position.Y + hight; z2 = Position.Z;
                lines[1] = new Line(currentPnt, new Point3d(x2, y2, z2));
                lastPnt = lines[1].EndPoint;

                currentPnt = new Point3d(lastPnt.X, lastPnt.Y, lastPnt.Z);
                x2 = currentPnt.X;
                if (IsLiftUp) y2 = Position.Y + hight; else y2 = Position.Y - hight; z2 = Position.Z;
                lines[2] = new Line(currentPnt, new Point3d(x2, y2, z2));
                lastPnt = lines[2].EndPoint;

                currentPnt = new Point3d(lastPnt.X, lastPnt.Y, lastPnt.Z);
                x2 = currentPnt.X + exLenX;
                y2 = Position.Y + hight; z2 = Position.Z;
                lines[3] = new Line(currentPnt, new Point3d(x2, y2, z2));
                lastPnt = lines[3].EndPoint;

                currentPnt = new Point3d(lastPnt.X, lastPnt.Y, lastPnt.Z);
                x2 = currentPnt.X;
                y2 = Position.Y; z2 = Position.Z;
                lines[4] = new Line(currentPnt, new Point3d(x2, y2, z2));
                lastPnt = lines[4].EndPoint;

                currentPnt = new Point3d(lastPnt.X, lastPnt.Y, lastPnt.Z);
                x2 = currentPnt.X + step;
                y2 = Position.Y; z2 = Position.Z;
                lines[5] = new Line(currentPnt, new Point3d(x2, y2, z2));

                text1 = new MText();
                text1.TextHeight = this.TextHeight;
                text1.Contents = this.ShowString[0];
                text1.Location = ptx;
                if (IsLiftUp) text1.Rotation = Math.PI / 12; else text1.Rotation = Math.PI / 12 * 23;
                text1.Attachment = AttachmentPoint.BottomCenter;

                text2 = new MText();
                text2.TextHeight = this.TextHeight;
                text2.Contents = this.ShowString[1];
                text2.Location = ptx;
                if (IsLiftUp) text2.Rotation = Math.PI / 12;
                else
                {
                    text2.Rotation = Math.PI / 12 * 23;
                    text2.Attachment = AttachmentPoint.TopCenter;
                }
            }
            else
            {
                Point3d ptLast = Position;
                x1 = Position.X; x2 = Position.X + LenlineBase;
                y1 = Position.Y; y2 = Position.Y;
                z1 = Position.Z; z2 = Position.Z;
                lines[0] = new Line(new Point3d(x1, y1, z1), new Point3d(x2, y2, z2));
                ptx = new Point3d(x1, y1, z1);


                x1 = (x1 + x2) / 2; x2 = x1;
                y2 = Position.Y + hight + Radius / 2;
                lines[1] = new Line(new Point3d(x1, y1, z1), new Point3d(x2, y2, z2));


                // From the top of the riser each segment starts where the one before ends.
                if (IsLiftUp)
                {
                    y1 = y2;
                    x2 = x2 + 1;
                    lines[2] = new Line(new Point3d(x1, y1, z1), new Point3d(x2, y2, z2));

                    x1 = x2;
                    y2 = y2 - hight;
                    lines[3] = new Line(new Point3d(x1, y1, z1), new Point3d(x2, y2, z2));

                    y1 = y2;
                    x2 = x2 + exLenX;
                    y2 = Position.Y + hight + Radius / 2 + hight;
                    lines[4] = new Line(new Point3d(x1, y1, z1), new Point3d(x2, y2, z2));

                    x1 = x2; y1 = y2;
                    y2 = y2 - hight;
                    Line lineLast = new Line(new Point3d(x1, y1, z1), new Point3d(x2, y2, z2));
                    if (!string.IsNullOrEmpty(this.LayerName)) lineLast.Layer = this.LayerName;
                    lineLast.ColorIndex = this.IneColor;
                    // The extra segment is drawn here instead of being stored in lines, matching
                    // the handling in the transaction overload.
                    wd.Geometry.Draw(lineLast);
                }
                else
                {
                    y1 = y2;
                    x2 = x2 - 1;
                    lines[2] = new Line(new Point3d(x1, y1, z1), new Point3d(x2, y2, z2));

                    x1 = x2;
                    y2 = y2 - hight;
                    lines[3] = new Line(new Point3d(x1, y1, z1), new Point3d(x2, y2, z2));

                    y1 = y2;
                    x2 = x2 - exLenX;
                    y2 = Position.Y + hight + Radius / 2 + hight;
                    lines[4] = new Line(new Point3d(x1, y1, z1), new Point3d(x2, y2, z2));

                    x1 = x2; y1 = y2;
                    y2 = y2 - hight;
                    Line lineLast = new Line(new Point3d(x1, y1, z1), new Point3d(x2, y2, z2));
                    if (!string.IsNullOrEmpty(this.LayerName)) lineLast.Layer = this.LayerName;
                    lineLast.ColorIndex = this.IneColor;
                    wd.Geometry.Draw(lineLast);
                }

                text1 = new MText();
                text1.TextHeight = this.TextHeight;
                text1.Contents = this.ShowString[0];
                text1.Location = ptx;
                if (IsLiftUp) text1.Rotation = Math.PI / 12; else text1.Rotation = Math.PI / 12 * 23;
                text1.Attachment = AttachmentPoint.BottomCenter;

                text2 = new MText();
                text2.TextHeight = this.TextHeight;
                text2.Contents = this.ShowString[1];
                text2.Location = ptLast;
                if (IsLiftUp) text2.Rotation = Math.PI / 12; else text2.Rotation = Math.PI / 12 * 23;
                text2.Attachment = AttachmentPoint.TopCenter;
            }
            // Drawn in array order and stopped at the first null, as in the other overload; in the
            // one-line layout lineLast has already been drawn before these.
            for (i = 0; i < lines.Length && lines[i] != null; i++)
            {
                if (!string.IsNullOrEmpty(this.LayerName)) lines[i].Layer = this.LayerName;
                lines[i].ColorIndex = this.IneColor;
                wd.Geometry.Draw(lines[i]);
            }
            if (!string.IsNullOrEmpty(this.LayerName)) { text1.Layer = this.LayerName; text2.Layer = this.LayerName; }
            text1.ColorIndex = this.IneColor;
            text2.ColorIndex = this.IneColor;

            // Labels are drawn last, after every segment.
            wd.Geometry.Draw(text1);
            wd.Geometry.Draw(text2);
        }
    }
}
